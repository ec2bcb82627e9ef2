' Prints the full text of the picked chapters, one after another, into a single HTML report
' written to cOpts.ReportFile. Print opens the report and loops over cOpts.colPickedChIDs. It
' hands each ID to LocalPrintChapter, which appends a heading and those scenes of the chapter that
' pass the tag and viewpoint filters, printing each through the shared clsPrintScene. PrintChapter
' is a single-chapter entry point that reuses Print by overwriting the chapter list in the
' options.
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Public Class clsPrintChapter
    Implements IReport

    Public Event PrintProgress As IReport.PrintProgressEventHandler Implements IReport.PrintProgress

    Private cPrintScene As New clsPrintScene

    Public Sub Print(ProjectClass As clsProject, cOpts As clsPickOpts) Implements IReport.Print
        If cOpts.ReportFile.Length = 0 Then
            cLog.Add("Report filename not specified in " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw New Exception("Report filename not specified in " & System.Reflection.MethodBase.GetCurrentMethod.Name)
        End If
        Dim ReportFilename As String = cOpts.ReportFile
        Dim colChapters As clsCollection(Of Integer)
        colChapters = cOpts.colPickedChIDs
        Dim cReport As New clsReport(ProjectClass.Title & " by " & ProjectClass.AuthorName)
        Try
            cReport.AddTitle()
            ' Tags is the space-joined form of colTags, so an empty collection gives an empty
            ' string and no notice line.
            If cOpts.Tags <> "" Then
                cReport.AddCentered("Only scenes with the following tag: " & cOpts.Tags)
            End If
            cReport.AddBR()
            For Each ChID In cOpts.colPickedChIDs
                LocalPrintChapter(ProjectClass, cReport, ChID, cOpts)
            Next
            cReport.AddFooter(App.Title)
            cReport.CreateAndShow(cOpts.ReportFile)
            RaiseEvent PrintProgress("Printing Complete")
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' This clears and replaces the caller's colPickedChIDs, so afterwards the options object holds
    ''' only this chapter.
    ''' </summary>
    Public Sub PrintChapter(ProjectClass As clsProject, ChID As Integer, cOpts As clsPickOpts)
        cOpts.colPickedChIDs.Clear()
        cOpts.colPickedChIDs.Add(ChID)
        Me.Print(ProjectClass, cOpts)
    End Sub

    ''' <summary>
    ''' An error inside one chapter is logged and not rethrown, so Print carries on with the next
    ''' chapter.
    ''' </summary>
    Private Sub LocalPrintChapter(ProjectClass As clsProject, ByRef Report As clsReport, ChID As Integer, cOpts As clsPickOpts)
        'prints the chapter to the Report object but does not create the
        'report, just adds it to existing report

        Try
            Dim cChapter As clsChapter
            Dim cScene As clsScene
            Dim SID As Integer

            cChapter = ProjectClass.ChapterByID(ChID)
            RaiseEvent PrintProgress("Printing " & cChapter.Title)
            Report.AddCentered(vbCrLf & vbCrLf & "<h1>" & cChapter.Title & "</h1>" & vbCrLf)
            ' Unused chapters are still printed, with a marker under the heading; scenes are not
            ' checked for Unused here.
            If cChapter.Unused Then
                Report.AddCentered("<h2>(Unused Chapter)</h2>" & vbCrLf)
            End If
            ' blnBreak starts False and turns True after the first printed scene, so a separator
            ' goes only between printed scenes, never before the first one.
            Dim blnBreak As Boolean
            Report.OpenTable()
            Report.OpenRow()
            Report.OpenCell()
            For i = 1 To cChapter.SceneCount()
                SID = cChapter.SceneIDByIndex(i)
                cScene = ProjectClass.SceneByID(SID)
                If cScene.PassesTagFilter(cOpts.Tags) Then
                    If cOpts.VPID <= 0 Or cScene.ViewPointID = cOpts.VPID Then
                        If blnBreak Then
                            ' In text-only mode, scenes are split by a centred "* * *" unless the
                            ' scene joins the previous one; otherwise each scene starts on a new
                            ' page.
                            If cOpts.SceneTextOnly Then
                                If cScene.AppendToPrevious = False Then
                                    Report.AddCentered(vbCrLf & "* * *" & vbCrLf & vbCrLf)
                                End If
                            Else
                                Report.PageBreak()
                            End If
                        End If
                        Dim sTxt As String

                        sTxt = cScene.ConvertedToPlainText
                        sTxt = sTxt.Trim
                        ' In text-only mode an empty scene gets only the placeholder. In full mode
                        ' clsPrintScene still prints it, and the placeholder follows.
                        If sTxt = "" And cOpts.SceneTextOnly Then
                            Report.AddCentered("No scene content")
                        Else
                            cPrintScene.PrintScene(ProjectClass, cOpts, SID, Report)
                            If sTxt = "" Then
                                Report.AddCentered("No scene content")
                            End If
                        End If
                        blnBreak = True
                    End If
                End If
            Next
            Report.CloseCell()
            Report.CloseRow()
            Report.CloseTable()
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

End Class
