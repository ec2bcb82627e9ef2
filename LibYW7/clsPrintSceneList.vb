' Lists the scenes of the picked chapters as a table, with the chapter short title in the first
' column and numbered scene titles in the second. Chapters and scenes flagged unused are left out
' unless WithUnused is set. The report is written and shown only when at least one scene row was
' produced; otherwise an exception is thrown.
Option Explicit On
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Public Class clsPrintSceneList
    Implements IReport

    Public Event PrintProgress(ProgressString As String) Implements IReport.PrintProgress

    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
        Dim sReportFile As String
        Dim colChIDs As clsCollection(Of Integer)
        Dim Ch As clsChapter
        Dim Sc As clsScene
        Dim rep As clsReport
        Dim s As Integer
        Dim ChID As Integer
        Dim FirstTitle As Boolean
        Dim ScenesListed As Boolean
        Dim nScenes As Integer

        If cOpts.ReportFile.Length = 0 Then
            cLog.Add("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod().Name)
            Throw New Exception("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod().Name)
        End If

        sReportFile = cOpts.ReportFile
        colChIDs = cOpts.colPickedChIDs

        Try
            ' A project with no chapters returns quietly, without raising the "no scenes"
            ' exception.
            If cProject.ChapterCount = 0 Then
                Return
            End If

            BusyMouse()

            rep = New clsReport("Scene List from " & cProject.Title)
            rep.AddTitle()

            rep.AddBR(2)
            rep.OpenTable("cellpadding=5")

            For Each ChID In colChIDs

                Ch = cProject.Chapters.ChapterByID(ChID)

                If cOpts.WithUnused = False And Ch.Unused = True Then Continue For

                ' Reset per chapter, so each chapter's title appears once, on its first listed
                ' row, even when earlier scenes were skipped as unused.
                FirstTitle = False
                nScenes = Ch.SceneCount

                For s = 1 To nScenes
                    ' Ch(s) gives the scene ID at position s within the chapter.
                    Sc = cProject.SceneByID(Ch(s))

                    If cOpts.WithUnused = False And Sc.Unused = True Then Continue For

                    rep.OpenRow()

                    If FirstTitle = False Then
                        rep.AddCell(Ch.ShortTitle, "width=10%")
                        FirstTitle = True
                    Else
                        rep.AddCell("")
                    End If

                    rep.OpenCell()
                    ' The number is the scene's position in the chapter, counting skipped scenes.
                    ' For example, if scene 1 is unused and hidden, the first row reads "2)".
                    rep.AddText("<B>" & s & ")</B> ", True)
                    rep.AddText(Sc.Title & "<br />", True)
                    rep.CloseCell()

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
                Throw New Exception("There are no scenes to print")
            End If

            NormalMouse()

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

End Class
