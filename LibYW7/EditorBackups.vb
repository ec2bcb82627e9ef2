Imports System.IO
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals.modGlobals


Public Module EditorBackups

    ''' <summary>
    ''' These fields are shared by every call, whatever the project or scene, so text from a
    ''' different scene always counts as changed.
    ''' </summary>
    Friend SequentialBackupTimer As Integer = 0
    Friend strPreviousContent As String = ""
    Friend FirstBackup As Boolean = True

    ''' <summary>
    ''' Save strRTF to the AutoBackup folder. Also, add this file to the \Auto Backups\SequentialSceneBackups.zip file
    ''' </summary>
    ''' <param name="strRTF">Contents of RTB to be saved</param>
    ''' <param name="SceneTitle">Title of this scene - will become part of file name</param>
    ''' <param name="SceneID">ScID for the file name</param>
    ''' <param name="ForceIt">If true, forces the save even if Auto-Backup is turned off. If false, save only when auto-backups=on and the content is actually different from the last save</param>
    ''' <returns>TRUE - Saved. False - not saved</returns>
    Public Function AutoBackup(P As clsProject, strRTF As String, SceneTitle As String, SceneID As Integer, ForceIt As Boolean) As Boolean

        Dim strDir As String = ""
        Dim strFile As String = ""
        Dim bOK As Boolean

        Dim BUp As New clsBackupProject

        Try

            ' ###############################################################################
            ' # Don't back up scene if there is NO text
            ' # That's how we can tell it's a new chapter being created (they come with a blank scene).
            If strRTF.Trim.Length = 0 Then Return True

            ' ###############################################################################
            ' # Don't back up a scene unless it has actually changed.
            ' # This enables us to set the timer relatively often and forget about it.
            If Not ForceIt Then
                If strPreviousContent = strRTF Then Return True
            End If

            ' ###############################################################################
            ' # Okay, so the scene HAS changed. Let's strip out filename-illegal 
            ' # characters to append to our backup file when we save it in a moment.
            Dim CleanSceneTitle As String = SceneTitle
            If CleanSceneTitle <> "" Then
                CleanSceneTitle = cFile.StripBadFileChar(CleanSceneTitle).Trim
                ' The cleaned title is cut to 50 characters to keep the backup file name short.
                If CleanSceneTitle.Length > 50 Then CleanSceneTitle = CleanSceneTitle.Substring(0, 50)
            End If

            Dim strTimeNow As String
            strTimeNow = CompatStd.Format(CompatStd.Now, "HH.mm.ss")
            Dim strSc = "Sc" & SceneID

            BUp.MakeAutoBackupFolder(P.ProjectPath())
            strDir = BUp.TodaysBackupFolder(P.ProjectPath)

            cFile.MkMissingDir(strDir)

            ' ###############################################################################
            ' # Sequentially saved files
            ' # By default, "Create sequential saved files" is enabled and it zips ALL scene
            ' # backups as ONE zip file.

            If cSettings.sGet("AutoBackupSequential", True) Then
                SequentialBackupTimer += 1
                ' Each changed call counts. With the default frequency of 5, files are written on
                ' calls 1, 6, 11 and so on, because the very first call always writes.
                If SequentialBackupTimer >= cSettings.sGet("SequentialFrequency", 5) Or FirstBackup Then
                    SequentialBackupTimer = 0
                    strFile = Path.Combine(strDir, cFile.FileOnly(cFile.FileWithoutExt(P.FileWithPath)))
                    strFile &= " [ID-" & SceneID
                    strFile &= "] " & strTimeNow & " " & CleanSceneTitle & ".rtf"
                    ' If the name with the title cannot be written, the write is retried once with
                    ' the title dropped from the name.
                    bOK = cFile.WriteAsciiForced(strFile, strRTF)
                    If bOK = False Then
                        strFile = CompatStd.Replace(strFile, " " & CleanSceneTitle, "")
                        bOK = cFile.WriteAsciiForced(strFile, strRTF)
                    End If
                    FirstBackup = False
                End If

            Else

                ' ###############################################################################
                ' # Separate save files
                ' # If you disable "Create sequential saved files", a backup is still saved using
                ' # the same filename each time - in this case *** "ScX <Title>.rtf" ***


                strFile = Path.Combine(strDir, strSc & " " & CleanSceneTitle & ".rtf")
                ' In this mode the same file name is reused, so each save overwrites the last.
                bOK = cFile.WriteTextFile(strFile, strRTF, False)
                If bOK = False Then
                    strFile = CompatStd.Replace(strFile, " " & CleanSceneTitle, "")
                    bOK = cFile.WriteTextFile(strFile, strRTF, False)
                End If
            End If

            ' If we saved, add to the zipfile and update the timestamp
            If bOK Then
                P.RaiseProgress("Last Autosave: " & CompatStd.Format(CompatStd.Now, "HH:mm:ss"))
                Dim Z As New clsZipFile
                Dim ZipFilename = Path.Combine(strDir, ZIPPED_SCENES_FILENAME)
                ' Both modes zip into the same archive. The loose file is left on disk if zipping
                ' fails.
                If Z.Zip(ZipFilename, strFile, cFile.PathOnly(strFile)) Then
                    ' ONLY delete the source if we succesfully pushed it to a zip file
                    cFile.EraseFile(strFile)
                End If
            End If


            ' Once we've said yes to backup, record that this is what we ended up saving.
            If bOK Then strPreviousContent = strRTF

            ' True is also returned when the counter skipped writing, so callers cannot tell a
            ' skip from a save.
            Return True

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            ' Errors are logged here and then passed on to the caller.
            Throw ex
        End Try

    End Function


End Module
