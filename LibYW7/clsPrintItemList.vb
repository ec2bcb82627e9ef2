' Produces an item catalogue with one two-cell table row per project item. The left cell holds the
' title, AKA, description, notes and tags, and the right cell holds the item's image from the
' project images folder. The cells are built with OpenCell and AddText rather than AddCell, so
' that several pieces of text can go into one cell. Each OpenCell needs its CloseCell before
' CloseRow.
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Public Class clsPrintItemList
    Implements IReport

    Public Event PrintProgress(sProgress As String) Implements IReport.PrintProgress

    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
        ' When no report filename is given, the failure is logged and thrown before the busy
        ' cursor is shown.
        If cOpts.ReportFile.Length = 0 Then
            cLog.Add("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod.Name)
            Throw New Exception("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod.Name)
        End If
        Dim sFilename As String = cOpts.ReportFile
        Dim colChIDs As clsCollection(Of Integer) = cOpts.colPickedChIDs

        Dim cItem As clsItem, cReport As clsReport

        Try
            BusyMouse()
            cReport = New clsReport("Item List for " & cProject.Title)
            cReport.AddTitle()
            cReport.AddCentered(cProject.Title & " by " & cProject.AuthorName)
            cReport.AddBR(2)
            cReport.SetTableBorder(1)
            cReport.OpenTable("cellpadding=5")
            cReport.OpenRow("")
            cReport.AddCell("<b>Details</b>", cReport.Class_Header)
            cReport.AddCell("<b>Image</b>", cReport.Class_Header)
            cReport.CloseRow()
            For Each cItem In cProject.Items
                cReport.OpenRow("")
                cReport.OpenCell("")
                cReport.AddText(cReport.Bold(cItem.Title), True)
                ' Either branch ends the title line: the AKA text carries its own break, and
                ' otherwise AddBR supplies one, so "Desc" always starts on a new line.
                If cItem.AKA <> "" Then
                    cReport.AddText(" (AKA: " & cItem.AKA & ")<br />", True)
                Else
                    cReport.AddBR(1)
                End If
                cReport.AddText("Desc: " & cItem.DescText & "<br />", True)
                cReport.AddText("Notes: " & cItem.Notes & "<br />", True)
                cReport.AddText("Tags: " & cItem.Tags & "<br />", True)
                cReport.CloseCell()
                cReport.OpenCell("")
                cReport.AddText("", True)
                ' The image is looked up by the item's file name inside the project's images
                ' folder.
                cReport.AddImage(cProject.ImagesFolder, cItem.ImageFile, False)
                cReport.CloseCell()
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
