' Builds a report listing project notes as a two-column table of title and description, then
' writes it to the report file and shows it. Print gathers the ID of every note in the project, in
' collection order, and passes them to PrintNotes. Callers can also use PrintNotes directly with a
' chosen subset of IDs. Both entry points reject an empty report filename by logging and throwing
' before any output is produced.
Option Explicit On
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Public Class clsPrintNotes
    Implements IReport

    Public Event PrintProgress(ProgressString As String) Implements IReport.PrintProgress

    ' Customize your print code as needed.
    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
        Dim colNoteIDs As clsCollection(Of Integer)


        If cOpts.ReportFile.Length = 0 Then
            ' GetCurrentMethod reports the method running here, so the log entry and the exception
            ' name Print rather than PrintNotes.
            cLog.Add("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod().Name)
            Throw New Exception("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod().Name)
        End If

        colNoteIDs = New clsCollection(Of Integer)
        For Each Note As clsNote In cProject.Notes
            colNoteIDs.Add(Note.ID)
        Next

        PrintNotes(cProject, colNoteIDs, cOpts.ReportFile)
    End Sub

    Public Sub PrintNotes(cProject As clsProject, NoteIDs As clsCollection(Of Integer), ReportFile As String)
        Dim rReport As clsReport
        Dim cNote As clsNote
        Dim NoteID As Integer

        If ReportFile.Length = 0 Then
            cLog.Add("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod().Name)
            Throw New Exception("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod().Name)
        End If

        Try
            BusyMouse()

            rReport = New clsReport("Project Notes")
            rReport.AddTitle()
            rReport.AddCentered(cProject.Title & " by " & cProject.AuthorName)
            rReport.AddBR(2)

            rReport.SetTableBorder(1)
            rReport.OpenTable("cellpadding=5")

            rReport.OpenRow()
            rReport.AddCell("<b>Title</b>", rReport.Class_Header)
            rReport.AddCell("<b>Description</b>", rReport.Class_Header)

            rReport.CloseRow()
            For Each NoteID In NoteIDs
                ' An ID with no matching note yields Nothing and is skipped, so stale IDs drop out
                ' of the table without an error.
                cNote = cProject.NoteByID(NoteID)
                If cNote IsNot Nothing Then
                    rReport.OpenRow()
                    rReport.AddCell(cNote.Title)
                    rReport.AddCell(cNote.DescText) ' May need to parse here
                    rReport.CloseRow()
                End If
            Next
            rReport.CloseTable()
            rReport.AddFooter(App.Title)
            rReport.CreateAndShow(ReportFile)

            RaiseEvent PrintProgress("Printing Complete")

            NormalMouse()
        Catch ex As Exception
            ' The busy cursor is reset before rethrowing so that a failure does not leave it set.
            cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod())
            NormalMouse()
            Throw ex
        End Try

    End Sub

End Class
