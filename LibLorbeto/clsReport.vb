Imports System.Net
Imports LibLorbeto.Globals

''' <summary>
''' Builds an HTML report page piece by piece; CreateAndShow writes it and opens it in the viewer.
''' Text passed to cells, rows and AddText is HTML; only the title and footer are encoded.
''' </summary>
Public Class clsReport
	Private mvarTitle As String
	Private mvarContent As New StringBuilder
	Private mvarBorder As Integer = 0
	Private mvarTableWidth As Integer

	Public ReadOnly Property Class_Header As String = "class='header'"
	Public ReadOnly Property PageBreakCode As String = "<div style='page-break-after:always'></div>"

	Public Sub New(Title As String)
		mvarTitle = Title
		' The 'ReportWidth' setting (790 when missing) is the width of the tables.
		mvarTableWidth = CInt(cSettings.sGet("ReportWidth", 790))
	End Sub

	Public ReadOnly Property ReportContent As String
		Get
			Return mvarContent.ToString
		End Get
	End Property

	Public ReadOnly Property TableWidth As Integer
		Get
			Return mvarTableWidth
		End Get
	End Property

	Public Sub SetTableWidth(Width As Integer)
		mvarTableWidth = Width
	End Sub

	Public Sub SetTableBorder(Width As Integer)
		mvarBorder = Width
	End Sub

	Private Shared Function Attr(Attributes As String) As String
		If String.IsNullOrEmpty(Attributes) Then Return ""
		Return " " & Attributes
	End Function

	Private Shared Function Encode(Text As String) As String
		Return WebUtility.HtmlEncode(Text)
	End Function

	Public Sub AddTitle()
		mvarContent.AppendLine("<h1 align='center'>" & Encode(mvarTitle) & "</h1>")
	End Sub

	Public Sub AddCentered(Text As String)
		mvarContent.AppendLine("<div align='center'>" & Text & "</div>")
	End Sub

	''' <summary>NoLineBreak True (inline pieces) appends the text as it is; False ends it with a new line.</summary>
	Public Sub AddText(Text As String, Optional NoLineBreak As Boolean = False)
		mvarContent.Append(Text)
		If Not NoLineBreak Then mvarContent.AppendLine()
	End Sub

	Public Sub AddBR(Optional Count As Integer = 1)
		For i = 1 To Count
			mvarContent.Append("<br />")
		Next
		mvarContent.AppendLine()
	End Sub

	Public Sub PageBreak()
		mvarContent.AppendLine(PageBreakCode)
	End Sub

	Public Function Bold(Text As String) As String
		Return "<b>" & Text & "</b>"
	End Function

	Public Function Italic(Text As String) As String
		Return "<i>" & Text & "</i>"
	End Function

	''' <summary>Adds the image Folder/Filename; nothing when the file is missing. LineBreak adds a break after it.</summary>
	Public Sub AddImage(Folder As String, Filename As String, Optional LineBreak As Boolean = True)
		If String.IsNullOrEmpty(Filename) Then Exit Sub
		Dim sFile As String = Path.Combine(Folder, Filename)
		If Not File.Exists(sFile) Then Exit Sub
		mvarContent.Append("<img src='" & Encode(New Uri(Path.GetFullPath(sFile)).AbsoluteUri) & "' style='max-width:100%' />")
		If LineBreak Then mvarContent.Append("<br />")
		mvarContent.AppendLine()
	End Sub

	Public Sub OpenTable(Optional Attributes As String = "")
		mvarContent.AppendLine("<table border=" & mvarBorder & " width=" & mvarTableWidth & Attr(Attributes) & ">")
	End Sub

	Public Sub CloseTable()
		mvarContent.AppendLine("</table>")
	End Sub

	Public Sub OpenRow(Optional Attributes As String = "")
		mvarContent.AppendLine("<tr" & Attr(Attributes) & ">")
	End Sub

	Public Sub CloseRow()
		mvarContent.AppendLine("</tr>")
	End Sub

	Public Sub OpenCell(Optional Attributes As String = "")
		mvarContent.Append("<td" & Attr(Attributes) & ">")
	End Sub

	Public Sub CloseCell()
		mvarContent.AppendLine("</td>")
	End Sub

	Public Sub AddCell(Text As String, Optional Attributes As String = "")
		mvarContent.AppendLine("<td" & Attr(Attributes) & ">" & Text & "</td>")
	End Sub

	Public Sub AddGreyCell(Text As String, Optional Attributes As String = "")
		mvarContent.AppendLine("<td class='grey'" & Attr(Attributes) & ">" & Text & "</td>")
	End Sub

	Public Sub AddFooter(Text As String)
		mvarContent.AppendLine("<br /><hr /><div align='center'><small>" & Encode(Text) & "</small></div>")
	End Sub

	''' <summary>Writes the whole page (head with title and style, then the content) to Filename and opens it.</summary>
	Public Sub CreateAndShow(Filename As String)
		Dim sb As New StringBuilder
		sb.AppendLine("<!DOCTYPE html>")
		sb.AppendLine("<html><head><meta charset='utf-8' />")
		sb.AppendLine("<title>" & Encode(mvarTitle) & "</title>")
		sb.AppendLine("<style>body{font-family:sans-serif;} td{vertical-align:top;} .header{background-color:#E8E8E8;} .grey{background-color:#D0D0D0;}</style>")
		sb.AppendLine("</head><body>")
		sb.Append(mvarContent.ToString)
		sb.AppendLine("</body></html>")
		File.WriteAllText(Filename, sb.ToString, New UTF8Encoding(False))
		cFile.RunFile(Filename)
	End Sub
End Class
