Imports System.Text.RegularExpressions

' Converts the program's markup to RTF, HTML and plain text and back.
' Markup is text with CRLF between paragraphs and the codes [b] [i] [u] [s] (character), [h1] [h]
' (headings), [c] [r] [l] (paragraph alignment) and [pb] (page break), each closed by [/x] except
' [pb]. Anything else in brackets ([ScID:n], variables, placeholders) is plain text.
Public Class clsRTF
	Public cErrors As New List(Of String)
	Public DebugPath As String = ""

	Private Shared ReadOnly MarkupTags As String() = {"b", "/b", "i", "/i", "u", "/u", "s", "/s", "c", "/c", "l", "/l", "r", "/r", "h", "/h", "h1", "/h1", "pb"}
	Private Const TAG As Char = ChrW(0)

	' RTF reader state
	Private Structure RState
		Dim B, I, U, S, Skip As Boolean
		Dim Fs, Uc As Integer
		Dim Al As String
	End Structure
	Private mvarPlain As Boolean
	Private mvarBase As Integer
	Private mvarE As RState
	Private mvarH As Integer
	Private mvarPara As StringBuilder
	Private mvarParas As List(Of String())
	Private mvarBytes As List(Of Byte)
	Private mvarEnc As Encoding

	Shared Sub New()
		Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
	End Sub

	Public Sub New()
	End Sub

#Region "Markup"
	' Paragraphs of markup, each split into text and tags (a tag is TAG & name, e.g. TAG & "/b").
	Private Function Paragraphs(Markup As String) As List(Of List(Of String))
		Dim res As New List(Of List(Of String))
		For Each Line As String In If(Markup, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
			Dim toks As New List(Of String)
			Dim sb As New StringBuilder
			Dim i As Integer = 0
			While i < Line.Length
				If Line(i) = "["c Then
					Dim j As Integer = Line.IndexOf("]"c, i)
					If j > i AndAlso j - i <= 4 Then
						Dim t As String = Line.Substring(i + 1, j - i - 1).ToLower
						If MarkupTags.Contains(t) Then
							If sb.Length > 0 Then toks.Add(sb.ToString) : sb.Clear()
							toks.Add(TAG & t)
							i = j + 1
							Continue While
						End If
					End If
				End If
				sb.Append(Line(i))
				i += 1
			End While
			If sb.Length > 0 Then toks.Add(sb.ToString)
			res.Add(toks)
		Next
		Return res
	End Function

	' The alignment of a paragraph is the one in force at its first text (or at its end when it has
	' none); State carries the open alignment code from paragraph to paragraph.
	Private Function ParaAlign(Toks As List(Of String), ByRef State As String) As String
		Dim res As String = Nothing
		For Each t As String In Toks
			Select Case t
				Case TAG & "c", TAG & "l", TAG & "r" : State = t.Substring(1)
				Case TAG & "/c", TAG & "/l", TAG & "/r" : State = ""
				Case Else
					If res Is Nothing AndAlso (t(0) <> TAG OrElse t = TAG & "pb") Then res = State
			End Select
		Next
		Return If(res, State)
	End Function

	' Plain text of markup: the formatting codes are removed.
	Public Function StripMarkupFormatting(Markup As String) As String
		If String.IsNullOrEmpty(Markup) Then Return ""
		Return Regex.Replace(Markup, "\[(/?(b|i|u|s|c|l|r|h|h1)|pb)\]", "", RegexOptions.IgnoreCase)
	End Function
#End Region

#Region "Markup to RTF"
	' RTF document for markup, in the given base font. The RTF is pure ASCII (anything else is
	' written as \uN?). Flag: passed by 001's editor (False); not read.
	Public Function MarkupToRTF(Markup As String, Optional Font As RTB.Font = Nothing, Optional Flag As Boolean = True) As String
		Try
			Dim sName As String = "Times New Roman"
			Dim fs As Integer = 24
			If Font IsNot Nothing Then
				If Not String.IsNullOrEmpty(Font.Name) Then sName = Font.Name
				If Font.Size > 0 Then fs = CInt(Font.Size * 2)
			End If
			Dim sb As New StringBuilder
			sb.Append("{\rtf1\ansi\ansicpg1252\deff0\uc1{\fonttbl{\f0\fnil\fcharset0 " & RtfEscape(sName) & ";}}" & vbCrLf)
			sb.Append("\pard\plain\f0\fs" & fs & " ")
			Dim Words As New Dictionary(Of String, String) From {
				{"b", "\b "}, {"/b", "\b0 "}, {"i", "\i "}, {"/i", "\i0 "}, {"u", "\ul "}, {"/u", "\ulnone "},
				{"s", "\strike "}, {"/s", "\strike0 "}, {"pb", "\page "},
				{"h1", "\fs" & fs * 2 & " "}, {"h", "\fs" & (fs * 3 + 1) \ 2 & " "}, {"/h1", "\fs" & fs & " "}, {"/h", "\fs" & fs & " "}}
			Dim Paras As List(Of List(Of String)) = Paragraphs(Markup)
			Dim State As String = ""
			Dim LastAlign As String = ""
			For p As Integer = 0 To Paras.Count - 1
				Dim Align As String = ParaAlign(Paras(p), State)
				If Align <> LastAlign Then
					sb.Append("\pard" & If(Align = "", "", "\q" & Align) & " ")
					LastAlign = Align
				End If
				For Each t As String In Paras(p)
					If t(0) <> TAG Then
						sb.Append(RtfEscape(t))
					ElseIf Words.ContainsKey(t.Substring(1)) Then
						sb.Append(Words(t.Substring(1)))
					End If
				Next
				If p < Paras.Count - 1 Then sb.Append("\par" & vbCrLf)
			Next
			sb.Append("}")
			Return sb.ToString
		Catch ex As Exception
			Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Throw
		End Try
	End Function

	Private Function RtfEscape(Text As String) As String
		Dim sb As New StringBuilder
		For Each c As Char In Text
			Dim n As Integer = AscW(c)
			Select Case c
				Case "\"c, "{"c, "}"c : sb.Append("\" & c)
				Case ControlChars.Tab : sb.Append("\tab ")
				Case Else
					If n >= 128 Then
						sb.Append("\u" & If(n > 32767, n - 65536, n) & "?")
					ElseIf n >= 32 Then
						sb.Append(c)
					End If
			End Select
		Next
		Return sb.ToString
	End Function
#End Region

#Region "RTF to markup and text"
	' Markup from an RTF document (scene files, the editor). Text that is not RTF is returned as is.
	Public Function RTFToMarkup(RTF As String) As String
		Try
			Return ReadRTF(RTF, False)
		Catch ex As Exception
			Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Throw
		End Try
	End Function

	' Plain text of an RTF string (variable values, descriptions). Flag: not read.
	Public Function RtfToPlainText(RTF As String, Optional Flag As Boolean = False) As String
		Return ReadRTF(RTF, True)
	End Function

	Public Function RtfToTxt(RTF As String) As String
		Return RtfToPlainText(RTF)
	End Function

	Private Function ReadRTF(RTF As String, Plain As Boolean) As String
		If RTF Is Nothing OrElse Not RTF.TrimStart.StartsWith("{\rtf") Then Return If(RTF, "")
		mvarPlain = Plain
		mvarBase = 0
		mvarH = 0
		mvarE = New RState With {.Fs = 24, .Al = ""}
		mvarPara = New StringBuilder
		mvarParas = New List(Of String())
		mvarBytes = New List(Of Byte)
		mvarEnc = GetEnc(1252)
		Dim st As RState = mvarE
		st.Uc = 1
		Dim Stack As New Stack(Of RState)
		Dim SkipChars As Integer = 0
		Dim EndAl As String = Nothing
		Dim i As Integer = 0
		Dim n As Integer = RTF.Length
		Do While i < n
			Dim c As Char = RTF(i)
			i += 1
			Select Case c
				Case "{"c
					FlushBytes()
					Stack.Push(st)
					SkipChars = 0
				Case "}"c
					FlushBytes()
					If Stack.Count = 1 Then EndAl = st.Al
					If Stack.Count > 0 Then st = Stack.Pop()
					Sync(st)
					SkipChars = 0
				Case ControlChars.Cr, ControlChars.Lf
				Case "\"c
					If i >= n Then Exit Do
					c = RTF(i)
					If (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "A"c AndAlso c <= "Z"c) Then
						Dim j As Integer = i
						While j < n AndAlso Char.IsAsciiLetter(RTF(j))
							j += 1
						End While
						Dim Word As String = RTF.Substring(i, j - i)
						Dim k As Integer = j
						If k < n AndAlso RTF(k) = "-"c Then k += 1
						While k < n AndAlso Char.IsAsciiDigit(RTF(k))
							k += 1
						End While
						Dim HasParam As Boolean = k > j AndAlso Char.IsAsciiDigit(RTF(k - 1))
						Dim Param As Integer = 0
						If HasParam Then Integer.TryParse(RTF.Substring(j, k - j), Param) Else k = j
						i = k
						If i < n AndAlso RTF(i) = " "c Then i += 1
						If Word = "bin" Then
							i += Math.Max(Param, 0)
						ElseIf SkipChars > 0 Then
							SkipChars -= 1
						ElseIf Not st.Skip Then
							DoWord(Word, HasParam, Param, st, SkipChars)
						End If
					ElseIf c = "'"c Then
						Dim b As Integer
						Dim Hex As String = If(i + 2 < n, RTF.Substring(i + 1, 2), "")
						i += 3
						If SkipChars > 0 Then
							SkipChars -= 1
						ElseIf Not st.Skip AndAlso Integer.TryParse(Hex, Globalization.NumberStyles.HexNumber, Nothing, b) Then
							mvarBytes.Add(CByte(b))
						End If
					Else
						i += 1
						If c = "*"c Then
							st.Skip = True
						ElseIf SkipChars > 0 Then
							SkipChars -= 1
						Else
							Select Case c
								Case "\"c, "{"c, "}"c : AddText(c, st)
								Case "~"c : AddText(ChrW(160), st)
								Case "_"c : AddText(ChrW(&H2011), st)
								Case ControlChars.Cr, ControlChars.Lf : Par(st)
							End Select
						End If
					End If
				Case Else
					If SkipChars > 0 Then SkipChars -= 1 Else AddText(c, st)
			End Select
		Loop
		FlushBytes()
		mvarParas.Add({mvarPara.ToString, If(EndAl, st.Al)})

		Dim sb As New StringBuilder
		For p As Integer = 0 To mvarParas.Count - 1
			Dim Al As String = If(Plain, "", mvarParas(p)(1))
			If p > 0 Then sb.Append(vbCrLf)
			If Al <> "" AndAlso (p = 0 OrElse mvarParas(p - 1)(1) <> Al) Then sb.Append("[" & Al & "]")
			sb.Append(mvarParas(p)(0))
			If Al <> "" AndAlso (p = mvarParas.Count - 1 OrElse mvarParas(p + 1)(1) <> Al) Then sb.Append("[/" & Al & "]")
		Next
		Return sb.ToString
	End Function

	Private Sub DoWord(Word As String, HasParam As Boolean, Param As Integer, ByRef st As RState, ByRef SkipChars As Integer)
		Dim OnOff As Boolean = Not HasParam OrElse Param <> 0
		Select Case Word
			Case "fonttbl", "colortbl", "stylesheet", "info", "pict", "object", "header", "headerl", "headerr", "headerf",
				"footer", "footerl", "footerr", "footerf", "footnote", "annotation", "listtable", "listoverridetable",
				"revtbl", "rsidtbl", "xmlnstbl", "themedata", "colorschememapping", "datastore", "latentstyles", "fldinst"
				st.Skip = True
			Case "ansicpg" : mvarEnc = GetEnc(Param)
			Case "mac" : mvarEnc = GetEnc(10000)
			Case "pc" : mvarEnc = GetEnc(437)
			Case "pca" : mvarEnc = GetEnc(850)
			Case "b" : st.B = OnOff
			Case "i" : st.I = OnOff
			Case "strike" : st.S = OnOff
			Case "ul" : st.U = OnOff
			Case "ulnone" : st.U = False
			Case "fs"
				st.Fs = Param
				If mvarBase = 0 Then mvarBase = Param
			Case "plain"
				st.B = False : st.I = False : st.U = False : st.S = False : st.Fs = 24
			Case "pard" : st.Al = ""
			Case "ql" : st.Al = "l"
			Case "qc" : st.Al = "c"
			Case "qr" : st.Al = "r"
			Case "qj" : st.Al = ""
			Case "uc" : st.Uc = Param
			Case "par", "sect" : Par(st)
			Case "line" : AddText(vbCrLf, st)
			Case "page" : If Not mvarPlain Then AddText("[pb]", st)
			Case "tab" : AddText(vbTab, st)
			Case "emdash" : AddText(ChrW(&H2014), st)
			Case "endash" : AddText(ChrW(&H2013), st)
			Case "lquote" : AddText(ChrW(&H2018), st)
			Case "rquote" : AddText(ChrW(&H2019), st)
			Case "ldblquote" : AddText(ChrW(&H201C), st)
			Case "rdblquote" : AddText(ChrW(&H201D), st)
			Case "bullet" : AddText(ChrW(&H2022), st)
			Case "u"
				AddText(ChrW(If(Param < 0, Param + 65536, Param) And &HFFFF), st)
				SkipChars = st.Uc
		End Select
		Sync(st)
	End Sub

	' Heading level of a font size against the document's base size: 2 = [h1], 1 = [h].
	Private Function HeadLevel(Fs As Integer) As Integer
		If mvarBase <= 0 Then Return 0
		If Fs >= mvarBase * 2 Then Return 2
		If Fs * 2 >= mvarBase * 3 Then Return 1
		Return 0
	End Function

	' Writes the markup codes for the character formatting that changed since the last codes.
	Private Sub Sync(st As RState)
		If mvarPlain OrElse st.Skip Then Exit Sub
		FlushBytes()
		Dim HNew As Integer = HeadLevel(st.Fs)
		If mvarH <> HNew AndAlso mvarH > 0 Then mvarPara.Append(If(mvarH = 2, "[/h1]", "[/h]"))
		If st.S <> mvarE.S Then mvarPara.Append(If(st.S, "[s]", "[/s]"))
		If st.U <> mvarE.U Then mvarPara.Append(If(st.U, "[u]", "[/u]"))
		If st.I <> mvarE.I Then mvarPara.Append(If(st.I, "[i]", "[/i]"))
		If st.B <> mvarE.B Then mvarPara.Append(If(st.B, "[b]", "[/b]"))
		If mvarH <> HNew AndAlso HNew > 0 Then mvarPara.Append(If(HNew = 2, "[h1]", "[h]"))
		mvarE = st
		mvarH = HNew
	End Sub

	Private Sub AddText(Text As String, st As RState)
		If st.Skip Then Exit Sub
		FlushBytes()
		mvarPara.Append(Text)
	End Sub

	Private Sub Par(st As RState)
		If st.Skip Then Exit Sub
		FlushBytes()
		mvarParas.Add({mvarPara.ToString, st.Al})
		mvarPara.Clear()
	End Sub

	Private Sub FlushBytes()
		If mvarBytes.Count = 0 Then Exit Sub
		mvarPara.Append(mvarEnc.GetString(mvarBytes.ToArray))
		mvarBytes.Clear()
	End Sub

	Private Shared Function GetEnc(CodePage As Integer) As Encoding
		Try
			Return Encoding.GetEncoding(CodePage)
		Catch ex As Exception
			Return Encoding.GetEncoding(1252)
		End Try
	End Function
#End Region

#Region "HTML"
	' HTML body for markup (HTML and ebook exports, printing): one <p> per paragraph, [pb] kept for
	' the caller to replace, text encoded for an ASCII file. Unbalanced codes are listed in cErrors.
	' Flag: always True at the callers; not read.
	Public Function MarkupToHTMLExport(Markup As String, Optional Flag As Boolean = True) As String
		cErrors.Clear()
		Try
			Dim Opens As New Dictionary(Of String, String) From {
				{"b", "<b>"}, {"i", "<i>"}, {"u", "<u>"}, {"s", "<s>"},
				{"h1", "<span style='font-size:2em'>"}, {"h", "<span style='font-size:1.5em'>"}}
			Dim Closes As New Dictionary(Of String, String) From {
				{"b", "</b>"}, {"i", "</i>"}, {"u", "</u>"}, {"s", "</s>"}, {"h1", "</span>"}, {"h", "</span>"}}
			Dim AlignNames As New Dictionary(Of String, String) From {{"c", "center"}, {"l", "left"}, {"r", "right"}}
			Dim OpenTags As New List(Of String)
			Dim State As String = ""
			Dim Lines As New List(Of String)
			For Each Toks As List(Of String) In Paragraphs(Markup)
				Dim Align As String = ParaAlign(Toks, State)
				If Toks.Count = 1 AndAlso Toks(0) = TAG & "pb" AndAlso OpenTags.Count = 0 Then
					Lines.Add("[pb]")
					Continue For
				End If
				Dim sb As New StringBuilder
				For Each t As String In OpenTags
					sb.Append(Opens(t))
				Next
				Dim HasText As Boolean = False
				For Each t As String In Toks
					Dim Name As String = t.Substring(1)
					If t(0) <> TAG Then
						sb.Append(clsHTML.Encode(t, False))
						HasText = HasText OrElse t.Trim <> ""
					ElseIf Name = "pb" Then
						sb.Append("[pb]")
						HasText = True
					ElseIf Opens.ContainsKey(Name) Then
						OpenTags.Add(Name)
						sb.Append(Opens(Name))
					ElseIf Name.StartsWith("/") AndAlso Opens.ContainsKey(Name.Substring(1)) Then
						Name = Name.Substring(1)
						Dim k As Integer = OpenTags.LastIndexOf(Name)
						If k < 0 Then
							cErrors.Add("[/" & Name & "] without [" & Name & "]")
						Else
							For x As Integer = OpenTags.Count - 1 To k Step -1
								sb.Append(Closes(OpenTags(x)))
							Next
							OpenTags.RemoveAt(k)
							For x As Integer = k To OpenTags.Count - 1
								sb.Append(Opens(OpenTags(x)))
							Next
						End If
					End If
				Next
				For x As Integer = OpenTags.Count - 1 To 0 Step -1
					sb.Append(Closes(OpenTags(x)))
				Next
				If Not HasText Then sb.Append("&nbsp;")
				Lines.Add("<p" & If(Align = "", "", " style='text-align:" & AlignNames(Align) & "'") & ">" & sb.ToString & "</p>")
			Next
			For Each t As String In OpenTags
				cErrors.Add("[" & t & "] not closed")
			Next
			Return String.Join(vbCrLf, Lines)
		Catch ex As Exception
			Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Throw
		End Try
	End Function

	' HTML from RTF (import of RTF files goes RTF -> HTML -> markup).
	Public Function RTFToHTMLNew(RTF As String) As String
		Return MarkupToHTMLExport(RTFToMarkup(RTF), True)
	End Function

	' Markup from HTML: bold, italic, underline, strike, headings and alignment become codes,
	' paragraphs and line breaks become CRLF, all other tags are dropped and entities decoded.
	Public Function HTMLToMarkupNew(HTML As String) As String
		Try
			Dim sb As New StringBuilder
			Dim Stack As New List(Of String()) ' {tag name, closing codes}
			Dim SkipTag As String = ""
			HTML = Regex.Replace(If(HTML, ""), "<!--.*?-->", "", RegexOptions.Singleline)
			For Each m As Match In Regex.Matches(HTML, "<(/?)([A-Za-z][A-Za-z0-9]*)([^>]*)>|[^<]+|<")
				If Not m.Groups(2).Success Then
					If SkipTag <> "" Then Continue For
					Dim t As String = Net.WebUtility.HtmlDecode(Regex.Replace(m.Value, "[ \t\r\n\f]+", " "))
					If sb.Length = 0 OrElse sb(sb.Length - 1) = ControlChars.Lf Then t = t.TrimStart(" "c)
					sb.Append(t)
					Continue For
				End If
				Dim Closing As Boolean = m.Groups(1).Value = "/"
				Dim Name As String = m.Groups(2).Value.ToLower
				If SkipTag <> "" Then
					If Closing AndAlso Name = SkipTag Then SkipTag = ""
					Continue For
				End If
				Dim Block As Boolean = Regex.IsMatch(Name, "^(p|div|h[1-6]|li|ul|ol|blockquote|center|table|tr|body)$")
				Select Case Name
					Case "script", "style", "head", "title"
						If Not Closing AndAlso Not m.Groups(3).Value.EndsWith("/") Then SkipTag = Name
					Case "br"
						sb.Append(vbCrLf)
					Case Else
						If Closing Then
							Dim k As Integer = Stack.FindLastIndex(Function(e) e(0) = Name)
							If k >= 0 Then
								sb.Append(Stack(k)(1))
								Stack.RemoveAt(k)
							End If
							If Name = "p" OrElse Regex.IsMatch(Name, "^h[1-6]$") Then
								sb.Append(vbCrLf)
							ElseIf Block Then
								EnsureLine(sb)
							End If
						Else
							If Block Then EnsureLine(sb)
							Dim Codes As String() = HtmlCodes(Name, m.Groups(3).Value)
							If Codes(0) <> "" Then
								sb.Append(Codes(0))
								Stack.Add({Name, Codes(1)})
							End If
						End If
				End Select
			Next
			' A paragraph holding only spaces or &nbsp; is an empty line.
			Dim Lines As String() = sb.ToString.Split({vbCrLf}, StringSplitOptions.None)
			For x As Integer = 0 To Lines.Length - 1
				If StripMarkupFormatting(Lines(x)).Trim(" "c, ChrW(160)) = "" Then Lines(x) = Lines(x).Replace(ChrW(160), "").Trim
			Next
			Dim res As String = String.Join(vbCrLf, Lines)
			If res.EndsWith(vbCrLf) Then res = res.Substring(0, res.Length - 2)
			Return res
		Catch ex As Exception
			Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Throw
		End Try
	End Function

	Private Sub EnsureLine(sb As StringBuilder)
		If sb.Length > 0 AndAlso sb(sb.Length - 1) <> ControlChars.Lf Then sb.Append(vbCrLf)
	End Sub

	' Opening and closing markup codes for an HTML tag and its attributes.
	Private Function HtmlCodes(Name As String, Attrs As String) As String()
		Dim Codes As New List(Of String)
		Dim a As String = Attrs.ToLower
		Dim m As Match = Regex.Match(a, "(text-align\s*:|align\s*=\s*['""]?)\s*(center|right|left)")
		If Name = "center" Then Codes.Add("c") Else If m.Success Then Codes.Add(m.Groups(2).Value.Substring(0, 1))
		If Name = "h1" OrElse a.Contains("font-size:2em") Then
			Codes.Add("h1")
		ElseIf Regex.IsMatch(Name, "^h[2-6]$") OrElse a.Contains("font-size:1.5em") Then
			Codes.Add("h")
		End If
		If Name = "b" OrElse Name = "strong" OrElse a.Contains("font-weight:bold") Then Codes.Add("b")
		If Name = "i" OrElse Name = "em" OrElse a.Contains("font-style:italic") Then Codes.Add("i")
		If Name = "u" OrElse a.Contains("underline") Then Codes.Add("u")
		If Name = "s" OrElse Name = "strike" OrElse Name = "del" OrElse a.Contains("line-through") Then Codes.Add("s")
		Dim sOpen As String = ""
		Dim sClose As String = ""
		For Each c As String In Codes
			sOpen &= "[" & c & "]"
			sClose = "[/" & c & "]" & sClose
		Next
		Return {sOpen, sClose}
	End Function
#End Region

End Class
