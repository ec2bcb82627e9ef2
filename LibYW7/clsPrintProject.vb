' Prints the whole project by delegating to the chapter report and relaying its progress messages
' through this object's own PrintProgress event. A project without chapters produces nothing.
Option Explicit On
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Public Class clsPrintProject
    Implements IReport

    Public Event PrintProgress(ProgressString As String) Implements IReport.PrintProgress

    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
        Dim sReportFile As String
        Dim colChIDs As clsCollection(Of Integer)

        sReportFile = cOpts.ReportFile
        colChIDs = cOpts.colPickedChIDs

        If cProject.ChapterCount = 0 Then Exit Sub

        Dim rpChapters As New clsPrintChapter

        AddHandler rpChapters.PrintProgress, AddressOf Progress

        RaiseEvent PrintProgress("Printing project ...")
        rpChapters.Print(cProject, cOpts)

        ' The handler is detached once printing returns, so later events from that printer no
        ' longer reach this object.
        RemoveHandler rpChapters.PrintProgress, AddressOf Progress

    End Sub

    Private Sub Progress(ProgressString As String)
        RaiseEvent PrintProgress(ProgressString)
    End Sub
End Class
