' Writes every chapter and scene of the project, with no unused filtering, as tagged lines
' followed by each scene's description, to auto_outline.txt in the project folder, and opens it. A
' scene that fails to load is logged and skipped so the rest of the outline still builds, while a
' failed save is logged and reported as a generic error.
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports System.IO

Public Module modExportOutline

    Public Sub ExportOutline(ByRef cProject As clsProject)

        Dim OutFile As New Text.StringBuilder
        Dim strFile As String = Path.Combine(cProject.ProjectPath, "auto_outline.txt")

        Try
            Dim CurChapter As clsChapter
            Dim CurScene As clsScene

            For Each CurChapter In cProject.Chapters
                OutFile.AppendLine("[chapter] " & CurChapter.Title & ".")
                For intScene = 1 To CurChapter.SceneCount
                    Try
                        CurScene = cProject.SceneByChIDAndIndex(CurChapter.ID, intScene)
                        OutFile.AppendLine("[scene] " & CurScene.Title & ".")
                        OutFile.AppendLine(CurScene.DescText)
                        OutFile.AppendLine("")
                    Catch ex As Exception
                        cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                    End Try
                Next
            Next

            Try
                cFile.WriteUnicodeForced(strFile, OutFile.ToString)
                cFile.RunFile(strFile)
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                Throw New Exception("Unable to save output file")
            End Try

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

End Module
