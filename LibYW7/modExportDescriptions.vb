' Writes a numbered list of chapter and scene titles for the picked chapters to
' Auto_Descriptions.txt in the export folder and returns that path. The file starts with the
' project title and then grows one appended line at a time. A project with no chapters raises an
' error before anything is written.
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports System.IO

Public Module modExportDescriptions

    Public Function ExportDescriptionsByChapter(ByRef cProject As clsProject, cOpt As clsPickOpts) As String
        Dim strReturn As String = ""

        Try
            Dim strLine As String
            Dim SceneCounter As Integer
            Dim intChapter As Integer
            Dim strOut As String
            Dim strSynFile As String
            Dim CurChapter As clsChapter
            Dim CurScene As clsScene

            If cProject.ChapterCount = 0 Then
                Throw New Exception("No chapters in project")
            End If

            strSynFile = Path.Combine(cProject.ExportFolder, "Auto_Descriptions.txt")
            cFile.WriteUnicodeForced(strSynFile, cProject.Title & vbCrLf & vbCrLf)
            For Each intChapterID As Integer In cOpt.colPickedChIDs
                CurChapter = cProject.ChapterByID(intChapterID)
                ' The chapter number counts only chapters actually written, while the scene number
                ' is the scene's position in its chapter, skipped scenes included: if the second
                ' written chapter has an unused second scene, its third scene appears as 2.3.
                If cOpt.WithUnused = True Or CurChapter.Unused = False Then
                    intChapter += 1
                    strLine = CurChapter.Title
                    cFile.AppendToTextFile(strSynFile, strLine & vbCrLf, False)
                    For SceneCounter = 1 To CurChapter.SceneCount
                        CurScene = cProject.SceneByChIDAndIndex(CurChapter.ID, SceneCounter)
                        If cOpt.WithUnused = True Or CurScene.Unused = False Then
                            strOut = " " & intChapter & "." & SceneCounter & " " & CurScene.Title
                            strOut = cText.RemoveCRLFFromEndF(strOut)
                            cFile.AppendToTextFile(strSynFile, strOut & vbCrLf, False)
                        End If
                    Next
                End If
            Next

            strReturn = strSynFile
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Throw ex
        End Try

        Return strReturn
    End Function

End Module
