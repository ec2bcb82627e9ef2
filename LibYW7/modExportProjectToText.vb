' Flattens the project into one plain-text manuscript, with markers such as [PB] for breaks and
' <center> for centred lines.
Imports System.IO
Imports System.Text
Imports LibLorbeto
Imports LibLorbeto.Globals.modGlobals

Public Module modExportProjectToText

    Public Function ProjectAsText(P As clsProject, SaveSummaries As Boolean, SaveUnused As Boolean) As String

        Dim nScene As Integer
        Dim ScID As Integer
        Dim sCh As clsChapter
        Dim sSc As clsScene


        Try
            Dim sb As New StringBuilder


            For Each sCh In P.Chapters
                ' A chapter is written if it is a regular chapter, or if SaveUnused asks for
                ' everything.
                If sCh.RegularChapter Or SaveUnused Then
                    sb.AppendLine("")
                    sb.AppendLine("")
                    sb.AppendLine("[PB]")
                    sb.AppendLine("")
                    sb.AppendLine("")
                    sb.AppendLine("")
                    sb.AppendLine("")
                    sb.AppendLine("")
                    sb.AppendLine("")
                    sb.AppendLine("<center>*" & sCh.Title & "*")
                    sb.AppendLine("")
                    sb.AppendLine("")
                    sb.AppendLine("")
                    For nScene = 1 To sCh.SceneCount
                        ScID = sCh(nScene)
                        sSc = P.SceneByID(ScID)
                        ' A scene flagged for conditional export with ExportWhenText off is
                        ' skipped outright, even when SaveUnused is set.
                        If sSc.ExportCondSpecific = True And sSc.ExportWhenText = False Then
                            ' Ignore this one completely - we want a blank final file
                        Else
                            If SaveUnused Or Not sSc.Unused Then
                                ' With summaries on, each scene gets its title, then its
                                ' description, and then its plain text.
                                If SaveSummaries Then
                                    sb.AppendLine(sSc.Title)
                                    sb.AppendLine("")
                                End If
                                If SaveSummaries Then
                                    sb.AppendLine(sSc.DescText())
                                    sb.AppendLine("")
                                    sb.AppendLine("")
                                End If
                                sb.AppendLine(sSc.ConvertedToPlainText)
                                sb.AppendLine("")
                                ' This gets the "* * *" between scenes
                                ' when the next scene is not unused.
                                If nScene < sCh.SceneCount Then
                                    If Not P.SceneByChIDAndIndex(sCh.ID, nScene + 1).Unused Then
                                        sb.AppendLine("<center>* * *")
                                        sb.AppendLine("")
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            Return sb.ToString

        Catch ex As Exception
            Throw ex
        End Try

    End Function

End Module
