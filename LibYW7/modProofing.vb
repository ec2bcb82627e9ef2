Imports System.IO
Imports System.Text
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals.modGlobals

Public Module modProofing

    Public Function ExtractProofedChapters(P As clsProject, strRTF As String) As Integer

        ' Returns the number of scenes extracted
        Try
            Dim R As clsRTF
            R = New clsRTF

            Dim Start As Integer
            Dim Finish As Integer
            Dim Bit As String
            Dim Crumbs() As String
            Dim strScID As String
            Dim SceneContent As String
            Dim ScID As Integer
            Dim sScene As clsScene

            Dim strMarkup As String = ""
            R.DebugPath = P.TempFolder
            strMarkup = R.RTFToMarkup(strRTF)

            ' Look for the next scene section
            Start = strMarkup.IndexOf("[ScID:", Globals.modGlobals.IgnoreCase)
            If Start <= 0 Then
                cLog.AddAction("Error in RTF - no scene IDs present. You can only import chapters created with 'Export Chapter', and they must be from the current project.")
                Throw New Exception("Error in RTF - no scene IDs present. You can only import chapters created with 'Export Chapter', and they must be from the current project.")
            End If

            Dim InjectCount As Integer = 0
            While (Start > 0)
                Finish = strMarkup.IndexOf("]", Start)
                Bit = strMarkup.Substring(Start, (Finish - Start + 1))
                ' Looks like [ScID:###]
                Crumbs = CompatStd.Split(Bit, ":", False)
                If Crumbs.Length >= 2 Then
                    strScID = Crumbs(1)
                    strScID = CompatStd.Replace(strScID, ":", "")
                    strScID = CompatStd.Replace(strScID, "]", "")
                    If CompatStd.IsNumeric(strScID) Then
                        ScID = CInt(CompatStd.Val(strScID))
                        If P.SceneByID(ScID).ID > 0 Then
                            sScene = P.SceneByID(ScID)
                            Start = Finish
                            Finish = strMarkup.IndexOf("[/ScID]", Start, Globals.modGlobals.IgnoreCase)
                            If Finish <= 0 Then
                                Throw New Exception("Closing scene tag not found in imported chapters file. Cannot import content for " & sScene.Title)
                            End If
                            SceneContent = strMarkup.Substring(Start + 1, (Finish - Start - 1))
                            'Trim off any EOLs at the start of SceneContent
                            If SceneContent.StartsWith(vbCrLf) Then
                                SceneContent = SceneContent.Substring(2)
                            ElseIf SceneContent.StartsWith(vbLf) Then
                                SceneContent = SceneContent.Substring(1)
                            End If
                            'And strip any CR/LF (but not CRCRLFLF) from the end
                            SceneContent = cText.StripCRLFFromEnd(SceneContent)
                            ' Make sure we get one EOL, but only one, at the end
                            SceneContent &= vbCrLf
                            sScene.Markup = SceneContent
                            InjectCount = InjectCount + 1
                            sScene.TriggerSaveEvent()
                        Else    ' Invalid scene ID
                            Throw New Exception("Unknown Scene ID in the import file - this can happen if you deleted a scene from your project " &
                                             "since exporting for proofing, OR if the scene tags in the exported file were altered.")
                        End If
                    Else ' SceneID was not a number
                        Throw New Exception("Import cancelled - Scene ID was not a number in the import file. Please do not edit or alter the [ScID] tags " &
                                         "in the exported chapter file.")
                    End If
                End If
                ' Now search for the next scene break which is the start of another scene
                Start = strMarkup.IndexOf("[ScID:", Finish, Globals.modGlobals.IgnoreCase)
            End While

            Return InjectCount

        Catch ex As Exception
            Throw ex
        End Try

    End Function


    Public Function ChapterProofAsMarkup(P As clsProject, ChID As Integer, IncludeUnused As Boolean) As String

        ' Store the data in non-RTF markup
        Try
            Dim sm As New StringBuilder
            Dim sc As clsScene
            Dim ch As clsChapter

            ch = P.ChapterByID(ChID)
            If IncludeUnused Or ch.RegularChapter Then
                sm.AppendLine("[ChID:" & ChID & "]")
                For scnum As Integer = 1 To ch.SceneCount
                    sc = P.SceneByID(ch(scnum))
                    If IncludeUnused Or Not sc.Unused Then
                        sm.AppendLine("[ScID:" & sc.ID & "]")
                        sm.AppendLine(sc.Markup)
                        sm.AppendLine("[/ScID]")
                    End If
                Next
                sm.AppendLine("[/ChID]")
            End If
            Return sm.ToString
        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Module
