Imports LibLorbetosReplace.SJRTF

' Markup <-> RTF <-> HTML <-> text. In the cases "|" stands for a CRLF paragraph break.
Public Class RtfTests
	''' <summary>
	''' Each test gets a new class instance and so a new clsRTF. Errors gathered in cErrors
	''' therefore never carry into another test's count.
	''' </summary>
	Private ReadOnly cRTF As New clsRTF

	''' <summary>
	''' Example: "a|b" becomes "a", CRLF, "b".
	''' </summary>
	Private Shared Function L(s As String) As String
		Return s.Replace("|", vbCrLf)
	End Function

	''' <summary>
	''' The cases cover empty input, nested styles, italics spanning a paragraph break, alignment,
	''' page breaks, headings and non-ASCII characters. They also cover RTF-special characters ({,
	''' }, \ and tab) and bracket codes that are not formatting, which must come back unchanged.
	''' </summary>
	<Theory>
	<InlineData("")>
	<InlineData("Plain text|second paragraph|")>
	<InlineData("[b]bold[/b] [i]italic[/i] [u]under[/u] [s]strike[/s] [b][i]both[/i][/b]")>
	<InlineData("[i]one|two[/i]")>
	<InlineData("[c][b]Chapter 1[/b][/c]||[c]* * *[/c]|[r]right[/r]|[l]left|too[/l]|normal")>
	<InlineData("before|[pb]|after")>
	<InlineData("[h1]Title[/h1]|[h]Sub[/h]|body")>
	<InlineData("Caf" & ChrW(233) & " " & ChrW(8220) & "q" & ChrW(8221) & " {x} \y	tab [ScID:3] [include=a]")>
	Public Sub MarkupSurvivesRtfRoundTrip(Markup As String)
		Dim sRTF As String = cRTF.MarkupToRTF(L(Markup), New RTB.Font("Palatino", 14))
		' Characters above 127 must be written as RTF escapes, never as raw text.
		Assert.True(sRTF.All(Function(c) AscW(c) < 128), "RTF must be ASCII")
		Assert.Equal(L(Markup), cRTF.RTFToMarkup(sRTF))
		' The strip routine, called with True, must yield the same markup as RTFToMarkup.
		Assert.Equal(L(Markup), modStripRTF_New.StripRichTextFormat(cRTF, sRTF, True))
	End Sub

	<Fact>
	Public Sub RtfUsesTheGivenFontAndSurrogatePairs()
		' The emoji arrives as the surrogate pair D83D DE00.
		Dim sRTF As String = cRTF.MarkupToRTF("x" & ChrW(&HD83D) & ChrW(&HDE00), New RTB.Font("Palatino", 14))
		Assert.Contains("Palatino;", sRTF)
		' RTF font sizes are in half-points, so 14 pt is written as \fs28.
		Assert.Contains("\fs28 ", sRTF)
		Assert.Contains("\u-10179?\u-8704?", sRTF)
	End Sub

	<Theory>
	<InlineData("{\rtf1\ansi{\fonttbl{\f0 Arial;}}{\colortbl;\red0\green0\blue0;}{\*\generator W;}{\stylesheet{\s1\fs48 Heading;}}\pard\qc {\b Bold} \'e9\u8364?\par \pard plain\i it\i0\line x\page}",
		"[c][b]Bold[/b] " & "é€" & "[/c]|plain[i]it[/i]|x[pb]")>
	<InlineData("{\rtf1\ansi\ansicpg1252\cocoartf2580" & vbLf & "{\fonttbl\f0\fswiss Helvetica;}" & vbLf & "\pard\pardirnatural\f0\fs24 \cf0 a \ul u\ulnone  \strike s\strike0\" & vbLf & "\qr b}",
		"a [u]u[/u] [s]s[/s]|[r]b[/r]")>
	<InlineData("not rtf \b {x}", "not rtf \b {x}")>
	Public Sub RtfReadsToMarkup(sRTF As String, Expected As String)
		Assert.Equal(L(Expected), cRTF.RTFToMarkup(sRTF))
	End Sub

	<Theory>
	<InlineData("{\rtf1{\fonttbl{\f0 Arial;}}\pard\qc\b Hello\b0\par\pard World\page}", "Hello|World")>
	<InlineData("C:\path", "C:\path")>
	Public Sub RtfToPlainText(sRTF As String, Expected As String)
		' Both plain-text routines must agree. The bold and center codes and \page leave no trace,
		' and a non-RTF path passes through untouched.
		Assert.Equal(L(Expected), cRTF.RtfToTxt(sRTF))
		Assert.Equal(L(Expected), cRTF.RtfToPlainText(sRTF, False))
	End Sub

	<Fact>
	Public Sub MarkupToHtmlExport()
		' < and & are escaped, and é becomes &#233;. Italics that span a paragraph break are
		' closed and reopened in each <p>. An empty paragraph becomes &nbsp;, and [pb] is kept as
		' written.
		Dim sHtml As String = cRTF.MarkupToHTMLExport(L("[c][b]T[/b][/c]|a < b & [i]" & ChrW(233) & "|x[/i]||[pb]"), True)
		Assert.Equal(L("<p style='text-align:center'><b>T</b></p>|<p>a &lt; b &amp; <i>&#233;</i></p>|<p><i>x</i></p>|<p>&nbsp;</p>|[pb]"), sHtml)
		Assert.Empty(cRTF.cErrors)
	End Sub

	<Fact>
	Public Sub MarkupToHtmlReportsUnbalancedCodes()
		' The stray [/b] and the unclosed [i] each add one error, giving 2.
		cRTF.MarkupToHTMLExport("x[/b] [i]y", True)
		Assert.Equal(2, cRTF.cErrors.Count)
	End Sub

	<Fact>
	Public Sub HtmlAndRtfImportToMarkup()
		Dim sHtml As String = "<html><head><title>t</title><style>p{}</style></head><body>" & vbLf &
			"<h1>Chapter 1</h1>" & vbLf & "<p align=""center"">x</p><p>a <strong>b</strong>&amp;<br>c</p><p>&nbsp;</p><p>d</p></body></html>"
		' The head is dropped, h1 maps to [h1], align=center maps to [c], and strong maps to [b].
		' &amp; is decoded, <br> becomes a line break, and an &nbsp;-only paragraph becomes an
		' empty line.
		Assert.Equal(L("[h1]Chapter 1[/h1]|[c]x[/c]|a [b]b[/b]&|c||d"), cRTF.HTMLToMarkupNew(sHtml))
		Dim sMarkup As String = L("[c][b]T[/b][/c]|a [i]b[/i]||c")
		' Markup survives the full chain from markup to RTF to HTML and back to markup.
		Assert.Equal(sMarkup, cRTF.HTMLToMarkupNew(cRTF.RTFToHTMLNew(cRTF.MarkupToRTF(sMarkup))))
	End Sub

	<Fact>
	Public Sub StripMarkupFormattingAndTextToHtml()
		' Formatting codes are removed regardless of case ([B] is closed by [/b]). [ScID:2] is
		' kept, and [pb] is removed without leaving a space.
		Assert.Equal("Title [ScID:2] x", cRTF.StripMarkupFormatting("[c][B]Title[/b][/c] [ScID:2] [pb]x"))
		' &, " and the angle brackets become named entities, and é becomes a numeric entity.
		Assert.Equal("Tom &amp; &quot;J&quot; &lt;&#233;&gt;", New clsHTML().TextToHtmlConst("Tom & ""J"" <" & ChrW(233) & ">"))
	End Sub
End Class
