' Writes an expanded synopsis with a chapter row (word count and notes) for each picked chapter
' ID, then two rows for each scene that passes the unused, viewpoint and tag filters in the
' options. Header lines above the table state which filters are active. A chapter with no scenes
' still gets a grey placeholder row. A chapter whose scenes are all filtered out produces no rows,
' because its row is only written when its first passing scene is reached.
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Public Class clsPrintFullSynopsis
    Implements IReport

    Public Event PrintProgress(sProgress As String) Implements IReport.PrintProgress

    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
        If cOpts.ReportFile.Length = 0 Then
            cLog.Add("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod.Name)
            Throw New Exception("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod.Name)
        End If
        Dim sFilename As String = cOpts.ReportFile
        Dim colChIDs As clsCollection(Of Integer) = cOpts.colPickedChIDs

        Dim nCh As Integer, cCh As clsChapter, sLastCh As String
        Dim cSc As clsScene, cVP As clsCharacter
        Dim nSc As Integer, nCount As Integer, cReport As clsReport

        Try
            ' A project with no chapters returns before the cursor changes, so no report file is
            ' produced.
            If cProject.ChapterCount = 0 Then Exit Sub
            BusyMouse()
            cReport = New clsReport("Expanded Synopsis of " & cProject.Title)
            sLastCh = ""
            cReport.AddTitle()
            If cOpts.WithUnused = False Then cReport.AddCentered("Does not include any scenes or chapters marked as 'Unused'")
            If cOpts.VPID > 0 Then cReport.AddCentered("Only includes scenes with '" & cProject.CharByID(cOpts.VPID).Title & "' as viewpoint character")
            If cOpts.Tags.Trim <> "" Then cReport.AddCentered("Only includes scenes tagged with '" & cOpts.Tags & "'")
            cReport.AddBR(2)
            cReport.OpenTable("cellpadding=5")
            ' Chapters are visited in the order the picked-ID collection holds them.
            For Each nCh In colChIDs
                cCh = cProject.Chapters.ChapterByID(nCh)
                If cCh.SceneCount = 0 Then
                    ' no scenes in chapter, so say so
                    cReport.OpenRow("")
                    cReport.AddCell(cCh.ShortTitle)
                    cReport.AddCell("")
                    cReport.AddGreyCell(cReport.Italic("No scenes in this chapter"))
                    cReport.CloseRow()
                Else
                    For nSc = 1 To cCh.SceneCount
                        ' Scene IDs are read from the chapter by 1-based position and then looked
                        ' up through the project.
                        cSc = cProject.SceneByID(cCh(nSc))
                        ' only include if all of the filter criteria are met
                        If (cOpts.WithUnused Or (cSc.Unused = False)) AndAlso (cOpts.VPID <= 0 Or cOpts.VPID = cSc.ViewPointID) AndAlso (cOpts.Tags.Trim = "" Or cSc.PassesTagFilter(cOpts.Tags)) Then
                            cVP = cProject.CharByID(cSc.ViewPointID)
                            ' print the chapter row only if it is not the same as the previous chapter
                            If sLastCh <> cCh.Title Then
                                cReport.OpenRow("")
                                cReport.AddCell(cCh.ShortTitle)
                                cReport.AddCell(cProject.ChapterWordcount(cCh.ID, False) & " words<br />" & cCh.Notes)
                                cReport.AddCell("")
                                sLastCh = cCh.Title
                                cReport.CloseRow()
                            End If
                            cReport.OpenRow("")
                            cReport.AddCell("")
                            ' The scene label uses the scene's position in the chapter, so Sc3
                            ' marks the third scene even when scenes 1 and 2 were filtered out.
                            cReport.AddCell(cReport.Bold("Sc" & nSc) & "<br />" & StatusNames(cSc.Status))
                            cReport.AddCell(cSc.Title & "<br />" & cReport.Bold(cVP.Title) & " (" & cSc.Wordcount & " words)")
                            cReport.CloseRow()
                            cReport.OpenRow("")
                            cReport.AddCell("")
                            cReport.AddCell("")
                            If cSc.DescText <> "" Then
                                cReport.AddCell(cSc.DescText)
                            Else
                                cReport.AddGreyCell(cReport.Italic("No Description"))
                            End If
                            cReport.CloseRow()
                        End If
                    Next
                End If
            Next
            cReport.CloseTable()
            cReport.AddFooter(App.Title)
            cReport.CreateAndShow(sFilename)
            RaiseEvent PrintProgress("Printing Complete")
            NormalMouse()
        Catch e As Exception
            ' The cursor is reset before rethrowing, so a failed report does not leave it busy.
            NormalMouse()
            Throw e
        End Try
    End Sub

End Class
