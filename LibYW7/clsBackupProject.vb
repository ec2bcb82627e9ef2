' Builds backup locations and zip archives for a project. Paths hang off the project folder: an
' Autobackups subfolder, then a per-day subfolder inside it. Full-backup zip names carry the date
' and the current quarter hour. The two-argument BackupProject and BackupProjectToAltfolder only
' choose a folder and a name, then hand off to the four-argument BackupProject, which gathers the
' settings file, matching project files, the log and the project file into one zip and records the
' result on the project.
Option Explicit On
Option Strict On

Imports System.IO
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals.modGlobals
Imports LibLorbeto.XMLClasses.modDateTime

Public Class clsBackupProject

#Region "Event Handler"

  Public Event Progress(ProgressString As String)

#End Region

#Region "Properties" 'Auto-created 9/12/2019 6:57:26 AM

  ''' <summary>
  ''' Default indexed property, so an instance can be indexed directly with a project path; it only
  ''' joins the path with "Autobackups" and neither checks nor creates the folder.
  ''' </summary>
  Default Public ReadOnly Property AutobackupsFolder(ProjectPath As String) As String
    Get
      Dim sPath As String

      sPath = Path.Combine(ProjectPath, "Autobackups")
      Return sPath

    End Get
  End Property
#End Region

  ''' <summary>
  ''' Failures are logged, not thrown, so callers go on even if the folder could not be made.
  ''' </summary>
  Public Sub MakeAutoBackupFolder(ProjectPath As String)
    Try
      cFile.MkMissingDir(AutobackupsFolder(ProjectPath))
    Catch ex As Exception
      Call cLog.AddAction(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the Autobackups path joined with today's date text, or an empty string if building it
  ''' raised a logged error; the folder is not created here.
  ''' </summary>
  Public Function TodaysBackupFolder(ProjectPath As String) As String
    Dim sPath As String = ""

    Try
      sPath = Path.Combine(AutobackupsFolder(ProjectPath), DateToStringNoTime(CompatStd.Now.Date))
    Catch ex As Exception
      Call cLog.AddAction(ex)
    End Try

    Return sPath
  End Function

  ''' <summary>
  ''' Adds Filename to an existing Zipfile, or creates Zipfile holding it when none exists. Any
  ''' failure is raised as an exception, so a normal return is always True.
  ''' </summary>
  Public Function BackupThisFile(Filename As String, Zipfile As String) As Boolean
    Dim bReturn As Boolean = False
    Dim cZip As clsZip

    Try
      cZip = New clsZip

      If cFile.FileExists(Zipfile) Then
        If cZip.AddFileToZip(Zipfile, Filename) Then
          bReturn = True
        End If
      Else
        If cZip.Zip(Zipfile, Filename) Then
          bReturn = True
        End If
      End If

      If bReturn = False Then Throw New Exception("Error making backup of " & Filename)

    Catch ex As Exception
      Throw ex
    End Try

    Return bReturn
  End Function

  ''' <summary>
  ''' Reads a per-computer folder from the "AltBackupFolder_" setting for that computer name and
  ''' adds a yyyy-MM-dd subfolder; errors are logged and yield an empty string.
  ''' </summary>
  Public Function TodaysAltBackupFolder(ComputerName As String) As String
    Dim sPath = ""
    Try
      sPath = Path.Combine(cSettings.sGet("AltBackupFolder_" & ComputerName, ""), Format(Now.Date, "yyyy-MM-dd"))
    Catch ex As Exception
      Call cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
    End Try
    Return sPath
  End Function


  ''' <summary>
  ''' Returns True and stamps LastFullBackup and LastFullBackupFilename only when MakeZipFile
  ''' reports 0. A nonzero result throws. A destination file still open is only logged, and False is
  ''' returned.
  ''' </summary>
  Public Function BackupProject(cProject As clsProject, CurrentSettingsFile As String, Destfolder As String, DestFile As String) As Boolean
    Dim bReturn As Boolean = False

    Try
      RaiseEvent Progress("Creating project backup")
      cFile.MkMissingDir(Destfolder)

      Dim sBackupWithPath As String = Path.Combine(Destfolder, DestFile)

      Dim cZip As New clsZip

      cZip.Setup()
      cZip.ZipFilename = sBackupWithPath
      cZip.AddSingleFile(CurrentSettingsFile)
      cZip.AddMatchingFiles(cProject.ProjectPath, "*.ybebk;*.css", True)

      ' Flushes pending log actions so the log file added below is current; a failed flush must
      ' not stop the backup.
      Try
        cLog.WriteActionsToLog()
      Catch ex As Exception

      End Try

      ' The log is left out once its reported size reaches 5000000.
      If cFile.Filesize(cLog.CurrentLogFilename) < 5000000 Then
        cZip.AddSingleFile(cLog.CurrentLogFilename)
      End If

      cZip.AddSingleFile(cProject.FileWithPath)

      If cFile.FileIsClosed(sBackupWithPath) Then
        If cZip.MakeZipFile = 0 Then
          cLog.AddAction("Backup to " & sBackupWithPath & " complete")
          RaiseEvent Progress("Backup to " & cFile.FileOnly(sBackupWithPath) & " complete")
          bReturn = True
          cProject.LastFullBackup = DateTime.Now
          cProject.LastFullBackupFilename = sBackupWithPath
        Else
          bReturn = False
          Throw New Exception("Backup to " & sBackupWithPath & " failed")
        End If
      Else
        cLog.AddAction("Backup file " & sBackupWithPath & " already in use. Could not back up to this file.")
      End If

    Catch ex As Exception
      Throw ex
    End Try

    Return bReturn
  End Function

  ''' <summary>
  ''' Keeps a single rolling copy: any earlier "_Latest.zip" for the same file name is erased before
  ''' the new zip is made.
  ''' </summary>
  Public Function ZipCurrentProject(ProjectFilewithpath As String, BackupFolder As String) As Boolean
    Dim bReturn As Boolean = False

    Try
      cFile.MkMissingDir(BackupFolder)
      Dim cZip As New clsZip
      Dim sZipfile As String

      sZipfile = Path.Combine(BackupFolder, cFile.FileOnly(ProjectFilewithpath) & "_Latest.zip")
      If cFile.FileExists(sZipfile) Then cFile.EraseFile(sZipfile)

      cZip.Setup()
      cZip.ZipFilename = sZipfile
      cZip.AddSingleFile(ProjectFilewithpath)
      If cZip.MakeZipFile = 0 Then
        cLog.AddAction("Project file zipped to " & sZipfile)
      Else
        Throw New Exception("Error zipping previous copy of project file to " & sZipfile)
      End If
      bReturn = True

    Catch ex As Exception
      Throw ex
    End Try


    Return bReturn
  End Function

  Public Function TodaysBackupFilename(ProjectFilename As String, WithSceneContent As Boolean) As String

    Try
      Return BackupFilename(ProjectFilename, TodaysBackupFolder(cFile.PathOnly(ProjectFilename)))
    Catch ex As Exception
      Throw ex
    End Try

  End Function

  Public Function BackupFilename(ProjectFilename As String, Destfolder As String) As String
    Dim sReturn As String

    ' Rounds the minute down to its quarter hour, so 14:37 gives "14.30" and every call within one
    ' quarter hour yields the same name, e.g. "Novel yyyy-MM-dd 14.30 Full Backup.zip" for
    ' Novel.yw7.
    Try
      'Create new backup here
      Dim iMinute As Integer = Now.Minute
      If iMinute < 15 Then
        iMinute = 0
      ElseIf iMinute < 30 Then
        iMinute = 15
      ElseIf iMinute < 45 Then
        iMinute = 30
      ElseIf iMinute < 60 Then
        iMinute = 45
      End If

      Dim sTime As String = Format(Now, "yyyy-MM-dd HH.") & Format(iMinute, "00")
      sReturn = Path.Combine(Destfolder, cFile.FileWithoutExt(cFile.FileOnly(ProjectFilename)) & " " & sTime & " Full Backup.zip")
    Catch ex As Exception
      Throw ex
    End Try

    Return sReturn
  End Function

  Public Function BackupProject(cProject As clsProject, CurrentSettingsFile As String) As Boolean
    Dim bReturn As Boolean = False

    Try
      Dim sDestfolder As String = TodaysBackupFolder(cProject.ProjectPath)
      Dim sBackupfile As String = BackupFilename(cProject.FileWithPath, sDestfolder)

      bReturn = BackupProject(cProject, CurrentSettingsFile, sDestfolder, sBackupfile)


    Catch ex As Exception
      Throw ex
    End Try

    Return bReturn
  End Function

  Public Function BackupProjectToAltfolder(cProject As clsProject, CurrentSettingsFile As String,
                                           WithSceneContent As Boolean, DestFolder As String) As Boolean
    Dim bReturn As Boolean = False

    Try
      ' An empty folder is refused before any name is built.
      If DestFolder = "" Then Throw New Exception("Cannot perform Alternate backup, as the Alt Backup Folder has not been specified")

      Dim sBackupfile As String = BackupFilename(cProject.FileWithPath, DestFolder)
      bReturn = BackupProject(cProject, CurrentSettingsFile, DestFolder, sBackupfile)

    Catch ex As Exception
      Throw ex
    End Try

    Return bReturn
  End Function
End Class
