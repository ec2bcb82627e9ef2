Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat
Imports LibLorbeto.XMLClasses

''' <summary>
''' The used scenes of regular chapters whose status is cOpts.OnlyThisStatus, with the deadline the
''' project settings give that status.
''' </summary>
Public Class clsPrintWorkSchedule
    Implements IReport

    Public Event PrintProgress(ProgressString As String) Implements IReport.PrintProgress

    ''' <summary>
    ''' Checks the report file before the busy cursor is set, then builds a table of chapter, scene
    ''' and word count for every scene in a regular chapter whose status equals
    ''' cOpts.OnlyThisStatus, followed by a totals line.
    ''' </summary>
    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
        If cOpts.ReportFile.Length = 0 Then
            cLog.Add("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod().Name)
            Throw New Exception("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod().Name)
        End If
        ' The same status value picks the report title from StatusNames and both ends of the date
        ' range on the next lines.
        Dim nStatus As Integer = cOpts.OnlyThisStatus
        ' Both counters start at zero and count only the rows actually written, so they match the
        ' table.
        Dim nScenes As Integer, nWords As Integer
        Dim Sc As clsScene
        Try
            BusyMouse()
            Dim rep As New clsReport("Work Schedule: " & StatusNames(nStatus))
            rep.AddTitle()
            rep.AddCentered(cProject.Title & " by " & cProject.AuthorName)
            rep.AddCentered("From " & DateToStringNoTime(cProject.DeadlineStartDate(nStatus)) & " to " & DateToStringNoTime(cProject(nStatus)))
            rep.AddBR(2)
            rep.SetTableBorder(1)
            rep.OpenTable("cellpadding=5")
            rep.OpenRow()
            rep.AddCell("Chapter")
            rep.AddCell("Scene")
            rep.AddCell("Words")
            rep.CloseRow()
            For Each Ch As clsChapter In cProject.Chapters
                If Not Ch.RegularChapter Then Continue For
                ' Scene positions within a chapter run from 1 to SceneCount, and Ch(s) gives the
                ' scene ID at that position.
                For s As Integer = 1 To Ch.SceneCount
                    Sc = cProject.SceneByID(Ch(s))
                    ' Unused scenes and scenes with any other status are skipped and add nothing
                    ' to the totals.
                    If Sc.Unused Or Sc.Status <> nStatus Then Continue For
                    rep.OpenRow()
                    rep.AddCell(Ch.Title)
                    rep.AddCell(Sc.Title)
                    rep.AddCell(CStr(Sc.Wordcount))
                    rep.CloseRow()
                    nScenes += 1
                    ' For example, two matching scenes of 1200 and 800 words give the line "2
                    ' scenes, 2000 words".
                    nWords += Sc.Wordcount
                Next
            Next
            rep.CloseTable()
            rep.AddBR()
            rep.AddCentered(nScenes & " scenes, " & nWords & " words")
            rep.CreateAndShow(cOpts.ReportFile)
            RaiseEvent PrintProgress("Work schedule printed")
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod())
            ' A bare Throw rethrows the logged exception with its original stack trace.
            Throw
        Finally
            ' Runs on success and on failure, so the cursor is restored either way.
            NormalMouse()
        End Try
    End Sub
End Class
