' Builds a table of scene notes for the picked chapters, skipping scenes with empty notes. Unless
' WithUnused is set, it also skips unused chapters and scenes. Each listed scene takes three rows:
' its position and viewpoint character, its title, then its notes. The chapter short title is
' shown once, beside the first listed scene of each chapter. If no scene has notes, the method
' throws instead of writing a report.
Option Explicit On
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Public Class clsPrintSceneNotes
    Implements IReport

    Public Event PrintProgress(ProgressString As String) Implements IReport.PrintProgress

    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
        Dim sReportFile As String
        Dim colChIDs As clsCollection(Of Integer)
        Dim Ch As clsChapter
        Dim Sc As clsScene
        Dim cVP As clsCharacter
        Dim rep As clsReport
        Dim i As Integer
        Dim ChID As Integer
        Dim Anyinchap As Boolean
        Dim ScenesListed As Boolean
        Dim nScenes As Integer

        sReportFile = cOpts.ReportFile
        colChIDs = cOpts.colPickedChIDs

        Try
            If cProject.ChapterCount = 0 Then Exit Sub
            BusyMouse()
            rep = New clsReport("Scene Notes from " & cProject.Title)
            rep.AddTitle()

            rep.AddBR(2)
            rep.OpenTable("cellpadding=5")

            For Each ChID In colChIDs
                Ch = cProject.Chapters.ChapterByID(ChID)
                ' Reset for each chapter so that the chapter title is printed beside that
                ' chapter's first scene with notes.
                Anyinchap = False

                If cOpts.WithUnused = False And Ch.Unused = True Then Continue For

                nScenes = Ch.SceneCount

                For i = 1 To nScenes
                    Sc = cProject.SceneByID(Ch(i))

                    If cOpts.WithUnused = False And Sc.Unused = True Then Continue For
                    ' Only an empty notes value is skipped; notes holding only spaces or line
                    ' breaks still produce rows.
                    If Sc.Notes = "" Then Continue For

                    rep.OpenRow()

                    If Not Anyinchap Then
                        rep.AddCell(Ch.ShortTitle, "width=10%")
                        Anyinchap = True
                    Else
                        rep.AddCell("")
                    End If

                    rep.OpenCell()
                    ' i is the scene's position within the chapter, counting scenes skipped for
                    ' being unused or having no notes.
                    rep.AddText("Scene <B>" & i & "</B>, ", True)
                    cVP = cProject.CharByID(Sc.ViewPointID)
                    rep.AddText("Viewpoint: <B>" & cVP.Title & "</B>", True)
                    rep.CloseCell()

                    rep.CloseRow()

                    rep.OpenRow()
                    rep.AddCell("")
                    rep.AddCell("Title: " & Sc.Title)
                    rep.CloseRow()

                    rep.OpenRow()
                    rep.AddCell("")
                    ' Trailing line breaks are stripped from the notes so the cell does not end in
                    ' blank lines.
                    rep.AddCell("Notes: " & cText.StripCRLFFromEnd(Sc.Notes))
                    rep.CloseRow()

                    ScenesListed = True
                Next
            Next

            rep.CloseCell()
            rep.CloseRow()

            rep.CloseTable()
            rep.AddFooter(App.Title)

            If ScenesListed Then
                rep.CreateAndShow(sReportFile)

                RaiseEvent PrintProgress("Printing Complete")
            Else
                Throw New Exception("There are no scene notes to print")
            End If

            NormalMouse()

        Catch ex As Exception
            Throw ex
        End Try

    End Sub
End Class
