' Writes a synopsis of the picked chapters to Auto_Synopsis.txt in the project folder: each
' chapter title followed by its scenes' descriptions, numbered by chapter count and scene
' position, with an indented separator between scenes. A project without chapters writes nothing
' and returns quietly; success is logged.
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat
Imports System.IO

Public Module modSaveSynopsis

    Public Sub SaveSynopsis(cProject As clsProject, cOpt As clsPickOpts)
        Dim strSynopsisFile As String = "Auto_Synopsis.txt"
        Dim intChapter As Integer
        Dim intScene As Integer
        Dim CurChapter As clsChapter
        Dim CurScene, NextScene As clsScene

        If cProject.ChapterCount = 0 Then Exit Sub

        strSynopsisFile = Path.Combine(cProject.ProjectPath, strSynopsisFile)
        Dim strText As New Text.StringBuilder

        strText.AppendLine(cProject.Title & " synopsis")
        strText.AppendLine("")
        ' Chapters are not filtered by their unused flag, so every picked chapter's title appears
        ' and advances the chapter number.
        For Each ChID As Integer In cOpt.colPickedChIDs
            CurChapter = cProject.ChapterByID(ChID)
            intChapter += 1
            strText.AppendLine("")
            strText.AppendLine(CurChapter.Title)
            strText.AppendLine("")
            For intScene = 1 To CurChapter.SceneCount
                CurScene = cProject.SceneByID(CurChapter.SceneIDByIndex(intScene))
                If cOpt.WithUnused = True Or CurScene.Unused = False Then
                    strText.AppendLine("  " & intChapter & "." & intScene & " " & CurScene.DescText)
                    ' Only the immediately following scene is checked: with scenes 1 and 3 used
                    ' and scene 2 unused, no separator appears between 1 and 3.
                    If intScene < CurChapter.SceneCount Then
                        NextScene = cProject.SceneByID(CurChapter.SceneIDByIndex(intScene + 1))
                        If cOpt.WithUnused = True Or NextScene.Unused = False Then
                            strText.AppendLine("")
                            strText.AppendLine(CompatStd.Space(40) & "* * *")
                            strText.AppendLine("")
                        End If
                    End If
                End If
            Next
        Next
        cFile.WriteUnicodeForced(strSynopsisFile, strText.ToString)
        ' Success is logged with the file path.
        cLog.AddAction("Synopsis saved to " & strSynopsisFile)
    End Sub

End Module
