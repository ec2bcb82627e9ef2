Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Public Class clsPrintDailyWritingTarget
    Implements IReport

    ''' <summary>
    ''' Raised once per Print, and only after the report has been created and shown.
    ''' </summary>
    Public Event PrintProgress(sProgress As String) Implements IReport.PrintProgress

    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
        If cOpts.ReportFile.Length = 0 Then
            cLog.Add("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod.Name)
            Throw New Exception("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod.Name)
        End If
        Dim sFilename As String = cOpts.ReportFile
        Dim colChIDs As clsCollection(Of Integer) = cOpts.colPickedChIDs

        Dim nDays As Integer, nWordsToGo As Integer, nWordsWritten As Integer, nPct As Single
        Dim nDailyTarget As Integer, nTargetCum As Integer
        Dim cReport As clsReport, nDay As Integer

        Try
            Dim nWC As Integer = cProject.Wordcount
            Dim dTargetDate As Date = cProject.WordTargetEndDate, dStartDate As Date = cProject.WordTargetStartDate
            Dim nWordTarget As Integer = cProject.WordTarget, nWordStart As Integer = cProject.WordCountStart
            BusyMouse()
            cReport = New clsReport("Daily Writing Target")
            cReport.AddTitle()
            cReport.AddCentered(cProject.Title & " by " & cProject.AuthorName)
            cReport.AddBR(2)
            cReport.SetTableBorder(1)
            cReport.OpenTable("cellpadding=5")
            cReport.OpenRow("")
            cReport.AddCell("Date")
            cReport.AddCell("Daily target")
            cReport.AddCell("Cumulative Target")
            cReport.AddCell("Written")
            cReport.AddCell("Cumulative")
            cReport.CloseRow()

            ' number of days
            If Now.Date > dStartDate Then
                ' Both ends count: today the 3rd and target the 10th gives 8, as start the 5th
                ' and target the 10th gives 6.
                nDays = (dTargetDate - Now.Date).Days + 1
                ' Rows are then dated from today rather than from the stored start date.
                dStartDate = Now.Date
            Else
                nDays = (dTargetDate - dStartDate).Days + 1
            End If
            ' words written since the start
            nWordsWritten = nWC - nWordStart
            ' words we have to write in total
            nWordsToGo = nWordTarget
            ' % done so far
            nPct = nWordsWritten / (nWordsToGo + 0.0001)
            ' words we need to write per day
            nDailyTarget = CInt((nWordsToGo - nWordsWritten) / Math.Max(nDays, 1))
            ' One row a day, nDays rows. Example: a target of 5000 with 1000 written over 10 days
            ' gives CInt(4000 / 10) = 400 per day. The daily target goes negative once the words
            ' written exceed the target.
            For nDay = 0 To nDays - 1
                ' cumulative target by this day
                nTargetCum += nDailyTarget
                ' nTargetCum is increased before its row is written, so the first row already
                ' shows one day's target (400, then 800, and so on).
                cReport.OpenRow("")
                cReport.AddCell(dStartDate.AddDays(nDay).Date)
                cReport.AddCell(CStr(nDailyTarget))
                cReport.AddCell(CStr(nTargetCum))
                cReport.AddCell("")
                cReport.AddCell("")
                cReport.CloseRow()
            Next

            cReport.CloseTable()
            cReport.AddFooter(App.Title)
            cReport.CreateAndShow(sFilename)
            RaiseEvent PrintProgress("Printing Complete")
            NormalMouse()
        Catch e As Exception
            Throw e
        End Try
    End Sub


End Class
