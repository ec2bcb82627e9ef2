' Produces a one-day writing worksheet as an hourly table. It has blank columns for words written,
' running total and net difference, plus a cumulative target for each hour. Rows start one hour
' after the start time and continue until the cumulative target reaches the day's total word goal.
' The finished report is written to the chosen file and shown.
Option Explicit On
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Public Class clsPrintOneDayWorksheet
    Implements IReport

    Public Event PrintProgress(ProgressString As String) Implements IReport.PrintProgress

    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
        Dim sReportFile As String
        Dim colChIDs As clsCollection(Of Integer)
        Dim rReport As clsReport
        Dim dHour As DateTime

        If cOpts.ReportFile.Length = 0 Then
            cLog.Add("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod().Name)
            Throw New Exception("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod().Name)
        End If

        sReportFile = cOpts.ReportFile
        colChIDs = cOpts.colPickedChIDs
        Dim progressiveTgt As Integer
        progressiveTgt = 0

        ' A start time of exactly 00:00 is treated as unset, and the method returns without
        ' building a report or raising progress.
        If cOpts.StartTime.Hour = 0 And cOpts.StartTime.Minute = 0 Then
            Return
        End If

        BusyMouse()
        Try
            rReport = New clsReport("One day writing worksheet")
            rReport.AddTitle()
            rReport.AddBR(2)

            rReport.SetTableBorder(1)
            rReport.OpenTable("cellpadding=5")

            rReport.OpenRow()

            rReport.AddCell("End Time")
            rReport.AddCell("New words written")
            rReport.AddCell("Running Total")
            rReport.AddCell("Progressive Target")
            rReport.AddCell("Net +/-")
            rReport.CloseRow()

            dHour = cOpts.StartTime
            ' The loop body runs at least once. For example, start 09:00 with PerHour 500 and
            ' TotalWords 1200 gives rows 10:00, 11:00 and 12:00 with targets 500, 1000 and 1500.
            Do
                dHour = dHour.AddHours(1)
                rReport.OpenRow()
                ' AddHours carries past midnight, so the row after 23:00 shows 00:00.
                rReport.AddCell(dHour.Hour.ToString("00") & ":00")
                rReport.AddCell("")
                rReport.AddCell("")
                progressiveTgt += cOpts.PerHour ' projected wordcount target for each hour elapsed.
                rReport.AddCell(progressiveTgt)
                rReport.AddCell("")
                rReport.CloseRow()
            Loop Until progressiveTgt >= cOpts.TotalWords

            rReport.CloseTable()

            rReport.AddFooter(App.Title)
            rReport.CreateAndShow(cOpts.ReportFile)

            RaiseEvent PrintProgress("Printing Complete")

        Catch ex As Exception
            Throw ex
        Finally
            NormalMouse()
        End Try

    End Sub

End Class
