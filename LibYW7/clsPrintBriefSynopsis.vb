' Builds an HTML synopsis table of the picked chapters, with a header row and a description row
' for each scene that passes the unused, viewpoint and tag filters, then writes it to
' cOpts.ReportFile and shows it. The chapter list is cOpts.colPickedChIDs, filled beforehand by
' clsPickOpts.ApplySettings or the caller. The busy cursor is set after the empty-project check
' and restored both on success and in the error handler, which logs the failure and rethrows it.
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Public Class clsPrintBriefSynopsis
    Implements IReport

    Public Event PrintProgress As IReport.PrintProgressEventHandler Implements IReport.PrintProgress

    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print

        ' This check sits before the Try, so a missing name is logged and thrown here without
        ' passing through the error handler.
        If cOpts.ReportFile.Length = 0 Then
            cLog.Add("Report filename not specified in " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw New Exception("Report filename not specified in " & System.Reflection.MethodBase.GetCurrentMethod.Name)
        End If
        Dim ReportFilename As String = cOpts.ReportFile
        Dim colChapters As clsCollection(Of Integer) = cOpts.colPickedChIDs
        Dim OutputText As String
        Dim iSc As Integer
        Dim DescText As String = ""

        Try
            OutputText = ""

            ' A project with no chapters returns quietly, with no file and no completion event.
            If cProject.ChapterCount = 0 Then
                Exit Sub
            End If

            Dim cReport As New clsReport("Synopsis of " & cProject.Title)
            Dim PrevChapter As String = ""
            BusyMouse()
            cReport.AddTitle()
            cReport.AddCentered("Does not include any scenes or chapters marked as 'Unused'")
            If cOpts.VPID > 0 Then
                cReport.AddCentered("Only includes scenes with '" & cProject.CharByID(cOpts.VPID).Title & "' as viewpoint character")
            End If
            If cOpts.colTags.Count > 0 Then
                cReport.AddCentered("Only includes scenes tagged with '" & cOpts.Tags & "'")
            End If
            cReport.AddBR(2)
            cReport.OpenTable("cellpadding=5")
            cReport.OpenRow()
            cReport.AddCell(cReport.Bold(cLang.GetTranslation("Chapter")))
            cReport.AddCell(cReport.Bold(cLang.GetTranslation("Scene")))
            cReport.AddCell(cReport.Bold(cLang.GetTranslation("Desc")))
            cReport.CloseRow()
            Dim iCh As Integer
            For Each iCh In colChapters
                Dim cChapter As clsChapter
                cChapter = cProject.Chapters.ChapterByID(iCh)
                ' A chapter without scenes still gets a grey row, so it shows in the synopsis.
                If cChapter.SceneCount = 0 Then
                    cReport.OpenRow()
                    cReport.AddGreyCell(cChapter.Title)
                    cReport.AddCell("-")
                    cReport.AddCell(cReport.Italic("No scenes in this chapter"))
                    cReport.CloseRow()
                End If
                For iSc = 1 To cChapter.SceneCount
                    Dim cScene As clsScene
                    cScene = cProject.SceneByID(cChapter.SceneIDByIndex(iSc))
                    If cOpts.WithUnused Or cScene.Unused = False Then
                        ' A VPID of zero or less turns off the viewpoint filter; otherwise only
                        ' scenes with that viewpoint character are kept.
                        If cOpts.VPID <= 0 Or cOpts.VPID = cScene.ViewPointID Then
                            If cOpts.colTags.Count = 0 Or cScene.PassesTagFilter(cOpts.Tags) Then
                                cReport.OpenRow()
                                ' PrevChapter remembers the last title printed, so the grey title
                                ' cell appears on the first shown scene of a chapter and the cell
                                ' is blank on the rest.
                                If PrevChapter = cChapter.Title Then
                                    cReport.AddCell("&nbsp;")
                                Else
                                    cReport.AddGreyCell(cChapter.Title)
                                    PrevChapter = cChapter.Title
                                End If
                                ' iSc is the scene's position in the chapter, not a count of the
                                ' scenes shown, so if scene 2 is filtered out the next row still
                                ' reads 3.
                                cReport.AddCell(iSc & " (" & cProject.CharByID(cScene.ViewPointID).Title & ")")
                                If cScene.Title = "" Then
                                    cReport.AddCell(cReport.Italic("No title"))
                                Else
                                    cReport.AddCell(cReport.Italic(cScene.Title))
                                End If
                                cReport.CloseRow()
                                cReport.OpenRow()
                                cReport.AddCell("&nbsp;")
                                ' The description row leaves the first column blank and spans the
                                ' other two columns.
                                cReport.OpenCell("colspan=2 valign=top")
                                DescText = cScene.DescText
                                DescText = cText.RemoveCRLFFromEndF(DescText)
                                ' A description that is empty or only whitespace after
                                ' RemoveCRLFFromEndF gets an italic placeholder instead.
                                If DescText.Trim = "" Then
                                    cReport.AddText(cReport.Italic("No description"), True)
                                Else
                                    cReport.AddText(DescText, True)
                                    cReport.AddBR()
                                End If
                                cReport.CloseCell()
                                cReport.CloseRow()
                            End If
                        End If
                    End If
                Next
            Next
            cReport.CloseTable()
            cReport.AddFooter(App.Title)
            cReport.CreateAndShow(ReportFilename)
            RaiseEvent PrintProgress("Printing Complete")
            NormalMouse()

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            NormalMouse()
            Throw ex
        End Try
    End Sub

End Class
