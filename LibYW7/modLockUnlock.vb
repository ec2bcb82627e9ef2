' Marks a project as in use with a companion file, the project file name plus ".lock". LockProject
' writes this file, then keeps it open with no sharing through the stream stored on P.
' UnlockProject must close that stream before it can delete the file. ProjectIsLocked also deletes
' a lock file that nobody holds open.
Option Explicit On
Imports System.IO
Imports LibLorbeto.Globals.modGlobals

Public Module modLockUnlock
    Public Function LockProject(P As clsProject, ProjectFilename As String) As Boolean

        Try
            LockProject = False
            If ProjectFilename.Length = 0 Then
                Throw New Exception("Projectfile is blank in LockProject")
            End If
            ' If another holder already has the lock, the result is False and nothing is thrown.
            If Not ProjectIsLocked(P, ProjectFilename) Then
                Try
                    cFile.WriteTextFile(LockFile(P, ProjectFilename), "Project locked " & DateTime.Now, False)
                    ' Opening with FileShare.None keeps the file open, so other processes cannot
                    ' delete it while this project holds the stream.
                    P.LockStream = File.Open(LockFile(P, ProjectFilename), FileMode.Open, FileAccess.Read, FileShare.None)
                    LockProject = True
                    cLog.AddAction("Locked project " & ProjectFilename)
                Catch ex As Exception
                    Throw ex
                End Try
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function UnlockProject(P As clsProject, ProjectFilename As String) As Boolean

        UnlockProject = False
        Try
            If P.LockStream IsNot Nothing Then
                ' The stream is closed first, because a file held with no sharing cannot be
                ' erased.
                P.LockStream.Close()
            End If
            If cFile.EraseFile(LockFile(P, ProjectFilename)) Then
                UnlockProject = True
                cLog.AddAction("Unlocked project " & ProjectFilename)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Private Function LockFile(P As clsProject, ProjectFilename As String) As String
        Try
            If ProjectFilename = "" Then
                Throw New Exception("Projectfilename empty in LockFile")
            End If
            Return ProjectFilename & ".lock"
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' A lock file that can be erased is treated as stale and removed. Only a file that cannot be
    ''' deleted counts as locked, so this check changes the disk.
    ''' </summary>
    Public Function ProjectIsLocked(P As clsProject, ProjectFilename As String) As Boolean

        Try
            Dim bRet As Boolean = False
            If cFile.FileExists(LockFile(P, ProjectFilename)) Then
                If Not cFile.EraseFile(LockFile(P, ProjectFilename)) Then
                    bRet = True
                End If
            End If
            Return bRet
        Catch ex As Exception
            Throw ex
        End Try
    End Function


End Module
