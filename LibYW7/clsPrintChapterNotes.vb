' Prints each picked chapter's title in bold, followed by its description, into one HTML report
' that is written to cOpts.ReportFile and shown. Chapters come from cOpts.colPickedChIDs, and no
' scene data or filters are used. An empty project returns without output, and an empty pick list
' raises an exception instead of writing a file.
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Public Class clsPrintChapterNotes
    Implements IReport

    Public Event PrintProgress As IReport.PrintProgressEventHandler Implements IReport.PrintProgress

    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print

        If cOpts.ReportFile.Length = 0 Then
            cLog.Add("Report filename not specified in " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw New Exception("Report filename not specified in " & System.Reflection.MethodBase.GetCurrentMethod.Name)
        End If
        Dim ReportFilename As String
        ReportFilename = cOpts.ReportFile
        Dim colChapters As clsCollection(Of Integer)
        colChapters = cOpts.colPickedChIDs
        Dim buf As String
        Dim cCh As clsChapter

        Try
            ' This check comes before BusyMouse, so leaving here needs no cursor reset.
            If cProject.ChapterCount = 0 Then
                Exit Sub
            End If
            BusyMouse()
            Dim rep As New clsReport("Chapter Notes from " & cProject.Title)
            ' PrintedAny becomes True once any chapter is written. With an empty picked list it stays
            ' False, and the exception below is thrown instead of creating a file.
            Dim PrintedAny As Boolean
            rep.AddTitle()
            rep.AddBR(2)
            rep.OpenTable("cellpadding=5")
            rep.OpenRow()
            rep.OpenCell()
            For Each iCh As Integer In colChapters
                cCh = cProject.Chapters.ChapterByID(iCh)
                buf = cCh.DescText.Trim
                ' A blank or whitespace-only description is replaced with a placeholder, so every
                ' picked chapter still gets an entry.
                If buf = "" Then
                    buf = "No description"
                End If
                rep.AddText("<B>" & cCh.Title.Trim & "</B>", True)
                rep.AddBR()
                rep.AddText(buf, True)
                rep.AddBR(2)
                PrintedAny = True
            Next
            rep.CloseCell()
            rep.CloseRow()
            rep.CloseTable()
            rep.AddFooter(App.Title)
            If PrintedAny Then
                rep.CreateAndShow(ReportFilename)
                RaiseEvent PrintProgress("Printing Complete")
            Else
                Throw New Exception("There are no chapter notes to print")
            End If

            NormalMouse()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
