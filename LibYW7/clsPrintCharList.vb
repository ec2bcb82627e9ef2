' Prints every character in the project, not only the picked ones, into an HTML report written to
' cOpts.ReportFile; the filename is the only value taken from the options. Each character becomes
' one row of an outer borderless table. The left cell holds a nested table of name, AKA, full
' name, bio, goals, notes and description, and the right cell holds a nested table with the
' character image. A full-width row with a horizontal rule follows. Errors are rethrown to the
' caller.
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Public Class clsPrintCharList
    Implements IReport

    Public Event PrintProgress As IReport.PrintProgressEventHandler Implements IReport.PrintProgress

    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print

        If cOpts.ReportFile.Length = 0 Then
            cLog.Add("Report filename not specified in " & System.Reflection.MethodBase.GetCurrentMethod.Name)
            Throw New Exception("Report filename not specified in " & System.Reflection.MethodBase.GetCurrentMethod.Name)
        End If

        Dim ReportFilename As String
        ReportFilename = cOpts.ReportFile

        Try
            BusyMouse()
            Dim cReport As New clsReport("Character List")

            cReport.AddTitle()
            cReport.AddCentered(cProject.Title & " by " & cProject.AuthorName)
            cReport.AddBR(2)
            cReport.SetTableBorder(0)
            cReport.OpenTable()
            cReport.SetTableWidth(cReport.TableWidth / 2)
            Dim [cChar] As clsCharacter
            For Each [cChar] In cProject.Chars
                cReport.OpenRow()
                ' The text cell is marked maxwidth 70% and the image cell below is marked 30%,
                ' splitting each character row between text and picture.
                cReport.OpenCell("maxwidth=70%")

                cReport.OpenTable("cellpadding=5")
                cReport.OpenRow()
                ' Each field cell is a header-class cell at half the nested table's width, giving
                ' three rows of two fields each.
                cReport.AddCell("Name: <b>" & [cChar].Title & "</b> (AKA: " & [cChar].AKA & ")", cReport.Class_Header & " width=50%")
                cReport.AddCell("Full Name: <b>" & [cChar].FullName & "</b>", cReport.Class_Header & " width=50%")
                cReport.CloseRow()
                cReport.OpenRow()
                cReport.AddCell("Bio: " & [cChar].Bio, cReport.Class_Header & " width=50%")
                cReport.AddCell("Goals: " & [cChar].Goals, cReport.Class_Header & " width=50%")
                cReport.CloseRow()
                cReport.OpenRow()
                cReport.AddCell("Notes: " & [cChar].Notes, cReport.Class_Header & " width=50%")
                cReport.AddCell("Desc: " & [cChar].DescText, cReport.Class_Header & " width=50%")
                cReport.CloseRow()

                cReport.CloseTable()

                cReport.CloseCell()
                cReport.OpenCell("maxwidth=30%")
                cReport.OpenTable("cellpadding=5")
                cReport.OpenRow()
                cReport.OpenCell()
                ' AddImage receives the project's images folder and the character's image file
                ' name separately.
                cReport.AddImage(cProject.ImagesFolder, [cChar].ImageFile)
                cReport.CloseCell()
                cReport.CloseRow()
                cReport.CloseTable()

                cReport.CloseCell()
                cReport.CloseRow()
                cReport.OpenRow()
                ' The rule row spans both cells to separate one character from the next.
                cReport.OpenCell("colspan=2")
                cReport.AddText("<hr>", True)
                cReport.CloseCell()
                cReport.CloseRow()
            Next
            cReport.CloseTable()
            cReport.AddFooter(App.Title)
            cReport.CreateAndShow(ReportFilename)
            RaiseEvent PrintProgress("Printing Complete")
            NormalMouse()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
