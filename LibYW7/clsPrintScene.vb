' Renders scenes as HTML through the shared report builder, either as bare parsed scene text or as
' a table block with metadata above the text. Print walks the picked scene IDs and appends each
' scene to one report. PrintScene handles a single scene, either standalone or into a report
' supplied by the caller. PrintSceneToFile writes one scene's text to a file without a footer or
' display step. All scene text goes through LocalPrintSceneText, which substitutes variables and
' converts the markup to HTML; LocalPrintScene adds the metadata block and then calls it.
Option Explicit On
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Public Class clsPrintScene
    Implements IReport

    Public Event PrintProgress(ProgressString As String) Implements IReport.PrintProgress

    ''' <summary>
    ''' Returns True only when the scene text was written. Any exception is logged and leaves the
    ''' result False, so callers must check the return value rather than catch.
    ''' </summary>
    Public Function PrintSceneToFile(cProject As clsProject, ExportFilename As String, ScID As Integer) As Boolean
        Dim cScene As clsScene
        Dim cReport As clsReport

        PrintSceneToFile = False

        Try
            cScene = cProject.SceneByID(ScID)
            cReport = New clsReport("")

            LocalPrintSceneText(cProject, cScene, cReport)

            cFile.WriteTextFile(ExportFilename, cReport.ReportContent, False)

            PrintSceneToFile = True
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function

    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
        Dim rReport As clsReport
        Dim Cnt As Integer
        Dim id As Integer
        Dim cSc As clsScene

        rReport = New clsReport("Selected Scenes in " & cProject.Title)
        Cnt = 0

        For Each id In cOpts.colPickedScIDs
            Cnt += 1

            If cOpts.SceneTextOnly Then
                cSc = cProject.SceneByID(id)
                LocalPrintSceneText(cProject, cSc, rReport)
            Else
                LocalPrintScene(cProject, id, rReport)

                ' Cnt counts the scenes visited, so a page break goes between full-layout scenes
                ' but never after the last one. Text-only scenes are appended with no separator.
                If Cnt < cOpts.colPickedScIDs.Count Then
                    rReport.AddText(rReport.PageBreakCode, True)
                End If
            End If

        Next

        rReport.AddFooter(App.Title)
        rReport.CreateAndShow(cOpts.ReportFile)

        RaiseEvent PrintProgress("Printing Complete")
    End Sub

    ''' <summary>
    ''' Standalone form: titles the report after the scene, fills it through the overload below,
    ''' then adds the footer and shows it.
    ''' </summary>
    Public Sub PrintScene(cProject As clsProject, cOpts As clsPickOpts, ScID As Integer)
        Dim rReport As clsReport

        rReport = New clsReport(cProject.SceneByID(ScID).Title)
        PrintScene(cProject, cOpts, ScID, rReport)

        rReport.AddFooter(App.Title)
        rReport.CreateAndShow(cOpts.ReportFile)

        RaiseEvent PrintProgress("Printing Complete")
    End Sub

    ''' <summary>
    ''' Appends to a caller-owned report without adding a footer or showing it, so a caller can
    ''' gather several scenes into one document.
    ''' </summary>
    Public Sub PrintScene(cProject As clsProject, cOpts As clsPickOpts, ScID As Integer, ByRef Report As clsReport)
        Dim cSc As clsScene

        If cOpts.SceneTextOnly Then
            cSc = cProject.SceneByID(ScID)
            LocalPrintSceneText(cProject, cSc, Report)
        Else
            LocalPrintScene(cProject, ScID, Report)
        End If
    End Sub

#Region "Print functions"

    Private Sub LocalPrintScene(cProject As clsProject, ScID As Integer, ByRef Report As clsReport)
        Dim cSc As clsScene
        Dim i As Integer
        Dim cCharacter As clsCharacter
        Dim cCh As clsChapter

        ' Exceptions are logged and not rethrown, so Print goes on to the next scene even when one
        ' scene fails partway.
        Try
            cSc = cProject.SceneByID(ScID)
            cCh = cProject.ChapterByID(cSc.BelongsToChID)

            RaiseEvent PrintProgress("Printing Scene ID " & ScID)
            Report.OpenTable()
            Report.OpenRow()
            Report.OpenCell()

            Report.AddBR()

            Report.AddText("<i><font color='gray'>", True)
            Report.AddText("<hr>", True)

            ' A scene counts as unused here if either the scene itself or its owning chapter is
            ' flagged unused.
            If cSc.Unused Or cProject.ChapterByID(cSc.BelongsToChID).Unused Then
                Report.AddText("UNUSED Scene: " & Report.Bold(cSc.Title), True)
            Else
                Report.AddText("Title: " & Report.Bold(cSc.Title), True)
            End If

            Report.AddBR()
            Report.AddText("Chapter: " & Report.Bold(cCh.Title) & ", Scene # " & Report.Bold(cCh.SceneIndex(cSc.ID)), True)

            Report.AddBR()
            Report.AddText("Viewpoint: " & Report.Bold(cProject.CharByID(cSc.ViewPointID).Title), True)

            ' Character entries are listed from position 2, so the first entry is never shown
            ' under Also Present. Commas go between names only.
            If cSc.CharCount > 1 Then
                Report.AddText(".  Also Present: ", True)
                For i = 2 To cSc.CharCount
                    cCharacter = cProject.CharByID(cSc.CharID(i))
                    Report.AddText(cCharacter.Title, True)

                    If i < cSc.CharCount Then
                        Report.AddText(", ", True)
                    End If
                Next
            End If


            Report.AddBR()

            If cSc.LocationCount > 0 Then
                Report.AddText("Location(s): ", True)

                ' The comma goes between entries, never after the last.
                For i = 1 To cSc.LocationCount
                    Report.AddText(cProject.LocationByID(cSc.LocationID(i)).Title, True)

                    If i < cSc.LocationCount Then
                        Report.AddText(", ", True)
                    End If
                Next

                Report.AddBR()
            End If

            If cSc.ItemCount > 0 Then
                Report.AddText("Item(s): ", True)

                For i = 1 To cSc.ItemCount
                    Report.AddText(cProject.ItemByID(cSc.ItemID(i)).Title, True)

                    If i < cSc.ItemCount Then
                        Report.AddText(", ", True)
                    End If
                Next

                Report.AddBR()
            End If

            ' Every custom field up to MAX_FIELD_COUNT is printed on one comma-separated line,
            ' even when its value is empty. Each value is the scene's value paired with
            ' FieldTitle(i).
            For i = 1 To YW7Const.MAX_FIELD_COUNT
                Report.AddText(cProject.FieldTitle(i) & ": " & cSc(i).ToString, True)

                If i < YW7Const.MAX_FIELD_COUNT Then
                    Report.AddText(", ", True)
                End If
            Next

            Report.AddBR()

            ' Reaction scenes reuse the Goal, Conflict and Outcome values under the labels
            ' Reaction, Dilemma and Decision. Empty values are left out in both branches.
            If cSc.ReactionScene Then
                If cSc.Goal <> "" Then
                    Report.AddText(cLang.GetTranslation("Reaction: ") & Report.Bold(cSc.Goal), True)
                    Report.AddBR()
                End If

                If cSc.Conflict <> "" Then
                    Report.AddText(cLang.GetTranslation("Dilemma: ") & Report.Bold(cSc.Conflict), True)
                    Report.AddBR()
                End If

                If cSc.Outcome <> "" Then
                    Report.AddText(cLang.GetTranslation("Decision: ") & Report.Bold(cSc.Outcome), True)
                    Report.AddBR()
                End If
            Else
                If cSc.Goal <> "" Then
                    Report.AddText(cLang.GetTranslation("Goal: ") & Report.Bold(cSc.Goal), True)
                    Report.AddBR()
                End If

                If cSc.Conflict <> "" Then
                    Report.AddText(cLang.GetTranslation("Conflict: ") & Report.Bold(cSc.Conflict), True)
                    Report.AddBR()
                End If

                If cSc.Outcome <> "" Then
                    Report.AddText(cLang.GetTranslation("Outcome: ") & Report.Bold(cSc.Outcome), True)
                    Report.AddBR()
                End If
            End If

            ' A description holding only whitespace is skipped.
            If cSc.DescText.Trim <> "" Then
                Report.AddBR()
                Report.AddText("Desc: " & cSc.DescText, True)
                Report.AddBR(2)
            End If

            Report.AddText("</i></font>", True)
            Report.AddText("<hr><br />", True)

            ' The scene text is added inside the same table cell, below the gray metadata block.
            LocalPrintSceneText(cProject, cSc, Report)

            Report.AddBR(2)
            Report.CloseCell()
            Report.CloseRow()
            Report.CloseTable()
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' The scene markup has its parsed variables substituted for HTML export and is converted to
    ''' HTML. Trailing line breaks and surrounding whitespace are then removed, so appended scenes
    ''' gain no extra blank space.
    ''' </summary>
    Private Sub LocalPrintSceneText(cProject As clsProject, ByRef cScene As clsScene, ByRef Report As clsReport)
        Dim cP As New clsParseScene
        Dim cRTF As New clsRTF
        Dim sSceneText As String

        sSceneText = cP.MarkupWithParsedVars(cProject, cScene, eFinalExportType.Html)
        sSceneText = cRTF.MarkupToHTMLExport(sSceneText, True)
        sSceneText = cText.RemoveCRLFFromEndF(sSceneText)
        sSceneText = sSceneText.Trim

        Report.AddText(sSceneText, False)
    End Sub

#End Region

End Class
