' Writes a copy of the project text in which every letter A to Z becomes N, every a to z becomes n
' and underscores become spaces, so word lengths and layout remain but the words do not;
' Hello_World becomes Nnnnn Nnnnn. Scenes are converted to plain text and joined per chapter,
' following the unused setting. The saved path reaches the caller as the message of a thrown
' exception, which the catch passes on.
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat
Imports System.IO
Imports System.Text.RegularExpressions

Public Module modExportToNano

    Public Sub ExportNano(cProject As clsProject, cOpts As clsPickOpts)
        Try
            Dim rgLowerCase As New Regex("[a-z]")
            Dim rgTitleCase As New Regex("[A-Z]")
            Dim ChapterText As String
            Dim intSceneID As Integer
            Dim strFName As String = Path.Combine(cProject.ProjectPath, "Exported Nano Text.txt")
            Dim ExportString As New Text.StringBuilder

            For Each CurChapter As clsChapter In cProject.AllChapters
                If cOpts.WithUnused = True Or CurChapter.Unused = False Then
                    ChapterText = ""
                    For intScene = 1 To CurChapter.SceneCount
                        intSceneID = CurChapter.SceneIDByIndex(intScene)
                        If cOpts.WithUnused = True Or cProject.SceneByID(intSceneID).Unused = False Then
                            ChapterText &= cProject.SceneByID(intSceneID).ConvertedToPlainText & vbCrLf
                        End If
                    Next
                    ChapterText = rgLowerCase.Replace(ChapterText, "n")
                    ChapterText = rgTitleCase.Replace(ChapterText, "N")
                    ChapterText = CompatStd.Replace(ChapterText, "_", " ")
                    ExportString.AppendLine(ChapterText)
                End If
            Next
            cFile.WriteUnicodeForced(strFName, ExportString.ToString)

            cSubs.NormalMouse()
            Throw New Exception("Your Nano-obfuscated file has been saved to " & strFName)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

End Module
