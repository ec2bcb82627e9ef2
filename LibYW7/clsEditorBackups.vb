' Saves snapshots of a scene's text into the project's dated Autobackups folder while it is
' edited. AutoBackup writes the text to an .rtf file, then moves it into a shared zip in the same
' folder, deleting the loose file once the zip accepts it. The instance keeps the last written
' text, a first-call flag and a call counter between calls, so the same object must be reused for
' the skip and frequency rules to work.
Option Explicit On 
Option Strict On

Imports System.IO
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals.modGlobals

Public Class clsEditorBackups
  Public Event Progress(Message As String)
  ''' <summary>
  ''' Counts changed saves since the last sequential write; public, so it can be read or set from
  ''' outside.
  ''' </summary>
  Public SequentialBackupTimer As Integer = 0
  ''' <summary>
  ''' Updated only when a file was written, so skipped sequential calls still compare against the
  ''' last written text.
  ''' </summary>
  Private strPreviousContent As String = ""
  Private FirstBackup As Boolean = True

  Public Function AutoBackup(cProject As clsProject, strContent As String, SceneTitle As String, SceneID As Integer, ForceIt As Boolean) As Boolean
    Dim bReturn As Boolean
    Dim bAutoSaveOK As Boolean
    Dim DestinationFolder As String = ""
    Dim BackupFile As String = ""
    Dim cAutoBackups As New clsBackupProject

    Try
      'Check to see if we have any words...
      If strContent.Trim.Length = 0 Then
        bReturn = True
        Return bReturn
      End If

      'If Scene content unchanged, don't make a backup
      If ForceIt = False Then
        If strPreviousContent = strContent Then
          bReturn = True
          Return bReturn
        End If
      End If

      Dim CleanSceneTitle As String = SceneTitle
      'Trim scene title to 50 chars
      If CleanSceneTitle <> "" Then
        CleanSceneTitle = cFile.StripBadFileChar(CleanSceneTitle).Trim
        If CleanSceneTitle.Length > 50 Then CleanSceneTitle = CleanSceneTitle.Substring(0, 50)
      End If

      Dim cZip As New clsZip
      Dim CurrentTime As String = Format(Now, "HH.mm.ss")
      Dim FullScid As String

      FullScid = "Sc" & SceneID


      cAutoBackups.MakeAutoBackupFolder(cProject.ProjectPath)
      DestinationFolder = cAutoBackups.TodaysBackupFolder(cProject.ProjectPath)
      cFile.MkMissingDir(DestinationFolder)

      If cSettings.sGet("AutoBackupSequential", True) Then
        'If SEQUENTIAL backups
        SequentialBackupTimer += 1
        ' With the default frequency of 5, the first call writes because FirstBackup is set, calls
        ' two to five raise the counter to 4, and the sixth reaches 5 and writes.
        If SequentialBackupTimer >= cSettings.sGet("SequentialFrequency", 5) Or FirstBackup = True Then
          SequentialBackupTimer = 0
          BackupFile = Path.Combine(DestinationFolder, cFile.FileOnly(cFile.FileWithoutExt(cProject.FileWithPath)))
          BackupFile = BackupFile & " [ID-" & SceneID
          BackupFile = BackupFile & "] " & CurrentTime & " " & CleanSceneTitle & ".rtf"

          bAutoSaveOK = cFile.WriteTextFile(BackupFile, strContent, False)
          If bAutoSaveOK = False Then
            ' If the name with the title cannot be written, one retry is made with the title
            ' removed.
            BackupFile = Replace(BackupFile, " " & CleanSceneTitle, "")
            bAutoSaveOK = cFile.WriteTextFile(BackupFile, strContent, False)
          End If
          FirstBackup = False
        End If
      Else
        ' This name has no time in it, so each scene maps to one file name per day.
        BackupFile = Path.Combine(DestinationFolder, FullScid & " " & CleanSceneTitle & ".rtf")
        bAutoSaveOK = cFile.WriteTextFile(BackupFile, strContent, False)
        If bAutoSaveOK = False Then
          BackupFile = Replace(BackupFile, " " & CleanSceneTitle, "")
          bAutoSaveOK = cFile.WriteTextFile(BackupFile, strContent, False)
        End If
      End If

      If bAutoSaveOK = True Then
        RaiseEvent Progress("Last Autosave: " & Format(Now, "HH:mm:ss"))
        If cZip.AddFileToZip(Path.Combine(DestinationFolder,
                               ZIPPED_SCENES_FILENAME), BackupFile) = True Then
          cFile.EraseFile(BackupFile)
        End If
      End If
      If bAutoSaveOK Then strPreviousContent = strContent
      bReturn = True
    Catch ex As Exception
      cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
      bReturn = False
    End Try

    Return bReturn
  End Function

  Public Function ReadBackupsOn(OnDate As Date, ScID As Integer) As clsCollection(Of String)
    Dim cReturn As New clsCollection(Of String)

    Return cReturn
  End Function

  Public Function ReadAllBackups(ScID As Integer) As clsCollection(Of String)
    Dim cReturn As New clsCollection(Of String)

    Return cReturn
  End Function

End Class
