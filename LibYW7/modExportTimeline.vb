' Builds an HTML table with one column per selected character, in the order given, and one row per
' scene whose viewpoint character is among them. Rows sit under a full-width row for each chapter
' from AllChaptersUsedNoInfoType. The scene's cell sits in its viewpoint character's column,
' showing its description or, when that is empty, its title. The page goes to Timeline.html in the
' project folder and is opened, or an error is raised if the write fails.
Imports LibLorbeto
Imports LibLorbeto.Globals

Public Module modExportTimeline

    Public Sub ExportTimeline(cProject As clsProject, colCharIDs As clsCollection(Of Integer))
        Try
            Dim strTimeline As String
            Dim CharSpacer As Integer
            Dim ColNumber As Integer
            Dim NumColumns As Integer
            Dim EmptyCol As Integer
            Dim CurChapter As clsChapter
            Dim CurScene As clsScene
            Dim OutFile As New Text.StringBuilder
            NumColumns = colCharIDs.Count

            ' ProjectPath has no trailing separator, so the name is joined with Path.Combine.
            strTimeline = IO.Path.Combine(cProject.ProjectPath, "Timeline.html")

            'Print Heading and column headers
            OutFile.AppendLine("<HTML><HEAD>")
            OutFile.AppendLine("<Title>" & cProject.Title & " by " & cProject.AuthorName & " (Exported " & Date.Now & ")</title>")
            OutFile.AppendLine("</HEAD><BODY>")
            OutFile.AppendLine("<font size=+2><br /><center>")
            OutFile.AppendLine(cProject.Title & " by " & cProject.AuthorName)
            OutFile.AppendLine("</font></center>")
            OutFile.AppendLine("<br /><br />")

            OutFile.AppendLine("<table width=100% border=1 cellspacing=2 cellpadding=5>")
            OutFile.AppendLine("<TR>")

            For Each intCharID As Integer In colCharIDs
                OutFile.AppendLine("<TD align=center><B>" & cProject.CharByID(intCharID).Title & "</b></TD>")
            Next
            OutFile.AppendLine("</TR>")
            For Each CurChapter In cProject.AllChaptersUsedNoInfoType
                ' The chapter row spans as many columns as there are characters, so it covers the
                ' whole table width.
                OutFile.AppendLine("<TR><TD align=center colspan = " & colCharIDs.Count & "> " & CurChapter.Title & "</TD></TR>")
                For intCurScene As Integer = 1 To CurChapter.SceneCount
                    CurScene = cProject.SceneByChIDAndIndex(CurChapter.ID, intCurScene)
                    CharSpacer = 0
                    ' Finds the 1-based column of the scene's viewpoint character; CharSpacer
                    ' stays 0 when that character is not selected, and such scenes get no row.
                    For ColNumber = 1 To colCharIDs.Count
                        If colCharIDs.ByIndex(ColNumber) = CurScene.ViewPointID Then
                            CharSpacer = ColNumber
                            Exit For
                        End If
                    Next
                    If CharSpacer > 0 Then
                        OutFile.AppendLine("<TR>")
                        ' Padding keeps the scene in its column: with three characters and the
                        ' viewpoint in column 2, one empty cell goes before the scene cell and one
                        ' after, three cells in all.
                        For EmptyCol = 1 To CharSpacer - 1
                            OutFile.AppendLine("<td>&nbsp;</td>")
                        Next

                        If cProject.SceneByChIDAndIndex(CurChapter.ID, intCurScene).DescText = "" Then
                            OutFile.AppendLine("<td>" & CurScene.Title & "</td>")
                        Else
                            OutFile.AppendLine("<td>" & CurScene.DescText & "</td>")
                        End If

                        For EmptyCol = CharSpacer + 1 To NumColumns
                            OutFile.AppendLine("<td>&nbsp;</td>")
                        Next
                        OutFile.AppendLine("</TR>")
                    End If
                Next
            Next

            'Print footer
            OutFile.AppendLine("</BODY></HTML>")

            ' A False result from WriteTextFile becomes an error suggesting that the file may be
            ' open elsewhere.
            If cFile.WriteTextFile(strTimeline, OutFile.ToString, False) = False Then
                Throw New Exception("Could not create output file. Already open in another program?")
            Else
                cFile.RunFile(strTimeline)
            End If

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Throw ex
        End Try

    End Sub

End Module
