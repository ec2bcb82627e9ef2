' Builds a report that lists, for each tag in the options' tag collection, the project's
' characters whose tag filter accepts that tag. The content goes into a clsReport in order: a
' title and author heading, then a bordered table with a bold row for each tag followed by one row
' per matching character, then the footer. CreateAndShow then renders the report to the chosen
' file.
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Public Class clsPrintCharPerTag
    Implements IReport

    Public Event PrintProgress(sProgress As String) Implements IReport.PrintProgress

    Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
        ' An empty report filename is logged and then thrown before any report is built, so
        ' nothing is written.
        If cOpts.ReportFile.Length = 0 Then
            cLog.Add("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod.Name)
            Throw New Exception("Report filename not specified in " & Reflection.MethodBase.GetCurrentMethod.Name)
        End If
        Dim sFilename As String = cOpts.ReportFile
        Dim colChIDs As clsCollection(Of Integer) = cOpts.colPickedChIDs
        Dim colTags As clsCollection(Of String) = cOpts.colTags

        Dim nCount As Integer, sTag As String
        Dim cReport As clsReport, cCharacter As clsCharacter

        Try
            BusyMouse()
            cReport = New clsReport("Chars per Tag")
            cReport.AddTitle()
            cReport.AddCentered(cProject.Title & " by " & cProject.AuthorName)
            cReport.AddBR(2)
            cReport.SetTableBorder(1)
            cReport.OpenTable("cellpadding=5")
            For Each sTag In colTags
                nCount = 0
                cReport.OpenRow("")
                cReport.AddCell(cReport.Bold(sTag), "align=left")
                cReport.CloseRow()
                ' A character that matches several tags is listed once under each of them, and a
                ' tag that matches no character leaves only its header row.
                For Each cCharacter In cProject.Chars
                    If cCharacter.PassesTagFilter(sTag) Then
                        nCount += 1
                        cReport.OpenRow("")
                        cReport.AddCell(cCharacter.Title, "")
                        cReport.CloseRow()
                    End If
                Next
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
