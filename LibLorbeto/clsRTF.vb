Imports System.Text.RegularExpressions

' Converts the program's markup to RTF, HTML and plain text and back.
' Markup is text with CRLF between paragraphs and the codes [b] [i] [u] [s] (character), [h1] [h]
' (headings), [c] [r] [l] (paragraph alignment) and [pb] (page break), each closed by [/x] except
' [pb]. Anything else in brackets ([ScID:n], variables, placeholders) is plain text.
Public Class clsRTF
	''' <summary>
	''' Written only by MarkupToHTMLExport, which clears it first, so it holds the problems of the
	''' most recent export.
	''' </summary>
	Public cErrors As New List(Of String)
	Public DebugPath As String = ""

	''' <summary>
	''' Every name is at most three characters, so a tag with its brackets spans at most five; that
	''' is why Paragraphs only looks for a ']' within four characters of the '['.
	''' </summary>
	Private Shared ReadOnly MarkupTags As String() = {"b", "/b", "i", "/i", "u", "/u", "s", "/s", "c", "/c", "l", "/l", "r", "/r", "h", "/h", "h1", "/h1", "pb"}
	''' <summary>
	''' Tokens are told apart by their first character: tags start with this, and text tokens are
	''' taken not to.
	''' </summary>
	Private Const TagMarker As Char = ChrW(0)

	' Formatting in force in an RTF group, saved when a group opens and restored when it closes.
	Private Structure RTFGroupState
		''' <summary>
		''' SkipDestination is set inside groups whose content is not document text (font table,
		''' pictures, \* groups); because it lives in the group state it ends when that group
		''' closes.
		''' </summary>
		Dim Bold, Italic, Underline, Strike, SkipDestination As Boolean
		Dim FontSize, UnicodeFallbackCount As Integer
		''' <summary>
		''' The markup alignment letter "l", "c" or "r", or "" for none.
		''' </summary>
		Dim Alignment As String
	End Structure
	''' <summary>
	''' These fields hold the state of one ReadRTF run and are reset at its start; ReadControlWord,
	''' Sync, AddText, EndParagraph and FlushBytes all share them, so one instance reads one
	''' document at a time.
	''' </summary>
	Private mvarPlainText As Boolean
	''' <summary>
	''' Set by the first \fs read outside skipped destinations; HeadingLevel measures against it,
	''' and 0 means no headings are detected.
	''' </summary>
	Private mvarBaseFontSize As Integer
	''' <summary>
	''' The formatting the markup written so far already shows; Sync writes codes only where the
	''' current state differs from it.
	''' </summary>
	Private mvarWrittenState As RTFGroupState
	Private mvarWrittenHeadingLevel As Integer
	Private mvarParagraph As StringBuilder
	''' <summary>
	''' One entry per finished paragraph: {text, alignment letter}.
	''' </summary>
	Private mvarParagraphs As List(Of String())
	''' <summary>
	''' \'hh bytes are gathered rather than decoded one at a time, so a character that a double-byte
	''' code page set by \ansicpg stores in two bytes is decoded whole.
	''' </summary>
	Private mvarPendingBytes As List(Of Byte)
	Private mvarEncoding As Encoding

	Shared Sub New()
		' Registers the code-page encodings so Encoding.GetEncoding can return 1252, 437, 850 and
		' 10000, which .NET Core and later do not provide by default.
		Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
	End Sub

	Public Sub New()
	End Sub

#Region "Markup"
	' Paragraphs of markup, each split into text and tags (a tag is TagMarker & name, e.g. TagMarker & "/b").
	Private Function Paragraphs(Markup As String) As List(Of List(Of String))
		Dim colParagraphs As New List(Of List(Of String))
		' CRLF, a lone CR and a lone LF all split paragraphs; empty or null markup gives one
		' paragraph with no tokens.
		For Each strLine As String In If(Markup, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
			Dim colTokens As New List(Of String)
			Dim strText As New StringBuilder
			Dim intPosition As Integer = 0
			While intPosition < strLine.Length
				If strLine(intPosition) = "["c Then
					Dim intClose As Integer = strLine.IndexOf("]"c, intPosition)
					' Only a ']' close enough to end a known tag is considered: in '[ScID:5]' the
					' ']' is seven characters on, and '[x]' is not in MarkupTags, so both stay
					' text.
					If intClose > intPosition AndAlso intClose - intPosition <= 4 Then
						' Lower-cased so [B] and [b] are the same code.
						Dim strTag As String = strLine.Substring(intPosition + 1, intClose - intPosition - 1).ToLower
						If MarkupTags.Contains(strTag) Then
							' The text gathered so far becomes its own token first, so text and
							' tags keep their order.
							If strText.Length > 0 Then colTokens.Add(strText.ToString) : strText.Clear()
							colTokens.Add(TagMarker & strTag)
							intPosition = intClose + 1
							Continue While
						End If
					End If
				End If
				' A '[' that starts no known tag is kept as an ordinary character.
				strText.Append(strLine(intPosition))
				intPosition += 1
			End While
			If strText.Length > 0 Then colTokens.Add(strText.ToString)
			colParagraphs.Add(colTokens)
		Next
		Return colParagraphs
	End Function

	' The alignment of a paragraph is the one in force at its first text (or at its end when it has
	' none); strOpenAlignment carries the open alignment code from paragraph to paragraph.
	Private Function ParagraphAlignment(colTokens As List(Of String), ByRef strOpenAlignment As String) As String
		Dim strAlignment As String = Nothing
		For Each strToken As String In colTokens
			Select Case strToken
				Case TagMarker & "c", TagMarker & "l", TagMarker & "r" : strOpenAlignment = strToken.Substring(1)
				Case TagMarker & "/c", TagMarker & "/l", TagMarker & "/r" : strOpenAlignment = ""
				Case Else
					' Character and heading tags do not decide the alignment, so '[b][c]Title' is
					' centered; a [pb] counts as content.
					If strAlignment Is Nothing AndAlso (strToken(0) <> TagMarker OrElse strToken = TagMarker & "pb") Then strAlignment = strOpenAlignment
			End Select
		Next
		' With no text, the alignment open at the paragraph end applies: a line holding only '[r]'
		' is right-aligned and leaves r open for the following lines.
		Return If(strAlignment, strOpenAlignment)
	End Function

	' Plain text of markup: the formatting codes are removed.
	Public Function StripMarkupFormatting(Markup As String) As String
		If String.IsNullOrEmpty(Markup) Then Return ""
		' Codes are matched in any case; other bracketed text such as [ScID:1] is kept.
		Return Regex.Replace(Markup, "\[(/?(b|i|u|s|c|l|r|h|h1)|pb)\]", "", RegexOptions.IgnoreCase)
	End Function
#End Region

#Region "Markup to RTF"
	' RTF document for markup, in the given base font. The RTF is pure ASCII (anything else is
	' written as \uN?). Flag is not read.
	Public Function MarkupToRTF(Markup As String, Optional Font As RTB.Font = Nothing, Optional Flag As Boolean = True) As String
		Try
			Dim strFontName As String = "Times New Roman"
			Dim intHalfPoints As Integer = 24
			If Font IsNot Nothing Then
				If Not String.IsNullOrEmpty(Font.Name) Then strFontName = Font.Name
				' RTF sizes are in half-points, so a 10.5 pt font gives \fs21.
				If Font.Size > 0 Then intHalfPoints = CInt(Font.Size * 2)
			End If
			Dim strRTF As New StringBuilder
			strRTF.Append("{\rtf1\ansi\ansicpg1252\deff0\uc1{\fonttbl{\f0\fnil\fcharset0 " & RtfEscape(strFontName) & ";}}" & vbCrLf)
			strRTF.Append("\pard\plain\f0\fs" & intHalfPoints & " ")
			' Heading sizes are derived from the base: with 24 half-points [h1] is \fs48 and [h]
			' is \fs36, (72 + 1) \ 2. Both closing codes return to the base size. HeadingLevel
			' reads these sizes back as levels 2 and 1. Alignment codes have no entry because they
			' are written per paragraph.
			Dim colRTFCodes As New Dictionary(Of String, String) From {
				{"b", "\b "}, {"/b", "\b0 "}, {"i", "\i "}, {"/i", "\i0 "}, {"u", "\ul "}, {"/u", "\ulnone "},
				{"s", "\strike "}, {"/s", "\strike0 "}, {"pb", "\page "},
				{"h1", "\fs" & intHalfPoints * 2 & " "}, {"h", "\fs" & (intHalfPoints * 3 + 1) \ 2 & " "}, {"/h1", "\fs" & intHalfPoints & " "}, {"/h", "\fs" & intHalfPoints & " "}}
			Dim colParagraphs As List(Of List(Of String)) = Paragraphs(Markup)
			Dim strOpenAlignment As String = ""
			Dim strLastAlignment As String = ""
			For intParagraph As Integer = 0 To colParagraphs.Count - 1
				Dim strAlignment As String = ParagraphAlignment(colParagraphs(intParagraph), strOpenAlignment)
				' \pard is written only when the alignment changes: for alignments c, c, "" the
				' output has \pard\qc before the first paragraph, nothing before the second and a
				' bare \pard before the third.
				If strAlignment <> strLastAlignment Then
					strRTF.Append("\pard" & If(strAlignment = "", "", "\q" & strAlignment) & " ")
					strLastAlignment = strAlignment
				End If
				For Each strToken As String In colParagraphs(intParagraph)
					If strToken(0) <> TagMarker Then
						strRTF.Append(RtfEscape(strToken))
					ElseIf colRTFCodes.ContainsKey(strToken.Substring(1)) Then
						strRTF.Append(colRTFCodes(strToken.Substring(1)))
					End If
				Next
				' No \par after the last paragraph, so N paragraphs give N-1 \par and ReadRTF
				' reads N paragraphs back.
				If intParagraph < colParagraphs.Count - 1 Then strRTF.Append("\par" & vbCrLf)
			Next
			strRTF.Append("}")
			Return strRTF.ToString
		Catch ex As Exception
			Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			' Logged, then rethrown, so the caller still gets the exception.
			Throw
		End Try
	End Function

	Private Function RtfEscape(Text As String) As String
		Dim strEscaped As New StringBuilder
		For Each chrCharacter As Char In Text
			Dim intCode As Integer = AscW(chrCharacter)
			Select Case chrCharacter
				Case "\"c, "{"c, "}"c : strEscaped.Append("\" & chrCharacter)
				Case ControlChars.Tab : strEscaped.Append("\tab ")
				Case Else
					If intCode >= 128 Then
						strEscaped.Append("\u" & If(intCode > 32767, intCode - 65536, intCode) & "?")
					ElseIf intCode >= 32 Then
						strEscaped.Append(chrCharacter)
					End If
			End Select
		Next
		Return strEscaped.ToString
	End Function
#End Region

#Region "RTF to markup and text"
	' Markup from an RTF document. Text that is not RTF is returned as is.
	Public Function RTFToMarkup(RTF As String) As String
		Try
			Return ReadRTF(RTF, False)
		Catch ex As Exception
			Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Throw
		End Try
	End Function

	' Plain text of an RTF string. Flag is not read.
	Public Function RtfToPlainText(RTF As String, Optional Flag As Boolean = False) As String
		Return ReadRTF(RTF, True)
	End Function

	Public Function RtfToTxt(RTF As String) As String
		Return RtfToPlainText(RTF)
	End Function

	Private Function ReadRTF(RTF As String, Plain As Boolean) As String
		' Input that, after leading whitespace, does not begin with '{\rtf' is returned unchanged,
		' with null becoming "".
		If RTF Is Nothing OrElse Not RTF.TrimStart.StartsWith("{\rtf") Then Return If(RTF, "")
		mvarPlainText = Plain
		mvarBaseFontSize = 0
		mvarWrittenHeadingLevel = 0
		' The written state starts as plain 24 half-points with no alignment, so codes appear only
		' once the document departs from that.
		mvarWrittenState = New RTFGroupState With {.FontSize = 24, .Alignment = ""}
		mvarParagraph = New StringBuilder
		mvarParagraphs = New List(Of String())
		mvarPendingBytes = New List(Of Byte)
		mvarEncoding = GetCodePageEncoding(1252)
		Dim CurrentState As RTFGroupState = mvarWrittenState
		CurrentState.UnicodeFallbackCount = 1
		Dim colSavedStates As New Stack(Of RTFGroupState)
		Dim intSkipChars As Integer = 0
		' The alignment when the outermost group closes, which the last paragraph uses, because
		' after the final '}' the state has gone back to the one from before the document.
		Dim strEndAlignment As String = Nothing
		Dim intPosition As Integer = 0
		Dim intLength As Integer = RTF.Length
		Do While intPosition < intLength
			Dim chrCharacter As Char = RTF(intPosition)
			intPosition += 1
			Select Case chrCharacter
				Case "{"c
					FlushBytes()
					' RTFGroupState is a structure, so the push stores a copy, and changes inside
					' the group do not touch it.
					colSavedStates.Push(CurrentState)
					intSkipChars = 0
				Case "}"c
					FlushBytes()
					' A count of 1 means this brace closes the outermost (document) group.
					If colSavedStates.Count = 1 Then strEndAlignment = CurrentState.Alignment
					' The count check lets an unmatched '}' pass without popping.
					If colSavedStates.Count > 0 Then CurrentState = colSavedStates.Pop()
					' Writes closing codes for formatting that ended with the group: '{\b bold}
					' plain' gives '[b]bold[/b] plain'.
					Sync(CurrentState)
					intSkipChars = 0
				' Raw line breaks in RTF are not text.
				Case ControlChars.Cr, ControlChars.Lf
				Case "\"c
					If intPosition >= intLength Then Exit Do
					chrCharacter = RTF(intPosition)
					If (chrCharacter >= "a"c AndAlso chrCharacter <= "z"c) OrElse (chrCharacter >= "A"c AndAlso chrCharacter <= "Z"c) Then
						Dim intWordEnd As Integer = intPosition
						While intWordEnd < intLength AndAlso Char.IsAsciiLetter(RTF(intWordEnd))
							intWordEnd += 1
						End While
						Dim strWord As String = RTF.Substring(intPosition, intWordEnd - intPosition)
						Dim intParameterEnd As Integer = intWordEnd
						If intParameterEnd < intLength AndAlso RTF(intParameterEnd) = "-"c Then intParameterEnd += 1
						While intParameterEnd < intLength AndAlso Char.IsAsciiDigit(RTF(intParameterEnd))
							intParameterEnd += 1
						End While
						' A lone '-' with no digits is not a parameter, so reading resumes right
						' after the letters.
						Dim blnHasParameter As Boolean = intParameterEnd > intWordEnd AndAlso Char.IsAsciiDigit(RTF(intParameterEnd - 1))
						Dim intParameter As Integer = 0
						' For '\fs28 ' the word is fs and the parameter 28. A parameter too large
						' for Integer leaves 0.
						If blnHasParameter Then Integer.TryParse(RTF.Substring(intWordEnd, intParameterEnd - intWordEnd), intParameter) Else intParameterEnd = intWordEnd
						intPosition = intParameterEnd
						' One space after a control word is its delimiter, not text.
						If intPosition < intLength AndAlso RTF(intPosition) = " "c Then intPosition += 1
						If strWord = "bin" Then
							' \bin N is followed by N bytes of binary data, which are skipped
							' whatever the state.
							intPosition += Math.Max(intParameter, 0)
						ElseIf intSkipChars > 0 Then
							intSkipChars -= 1
						ElseIf Not CurrentState.SkipDestination Then
							ReadControlWord(strWord, blnHasParameter, intParameter, CurrentState, intSkipChars)
						End If
					ElseIf chrCharacter = "'"c Then
						Dim intByte As Integer
						' Both hex digits must lie inside the string; otherwise strHex is "",
						' TryParse fails and the byte is dropped.
						Dim strHex As String = If(intPosition + 2 < intLength, RTF.Substring(intPosition + 1, 2), "")
						intPosition += 3
						If intSkipChars > 0 Then
							intSkipChars -= 1
						ElseIf Not CurrentState.SkipDestination AndAlso Integer.TryParse(strHex, Globalization.NumberStyles.HexNumber, Nothing, intByte) Then
							mvarPendingBytes.Add(CByte(intByte))
						End If
					Else
						intPosition += 1
						If chrCharacter = "*"c Then
							' \* makes the rest of the current group an ignorable destination.
							CurrentState.SkipDestination = True
						ElseIf intSkipChars > 0 Then
							intSkipChars -= 1
						Else
							Select Case chrCharacter
								Case "\"c, "{"c, "}"c : AddText(chrCharacter, CurrentState)
								Case "~"c : AddText(ChrW(160), CurrentState)
								Case "_"c : AddText(ChrW(&H2011), CurrentState)
								' A backslash before a raw line break ends the paragraph, like
								' \par; other symbols such as \- are dropped.
								Case ControlChars.Cr, ControlChars.Lf : EndParagraph(CurrentState)
							End Select
						End If
					End If
				Case Else
					If intSkipChars > 0 Then intSkipChars -= 1 Else AddText(chrCharacter, CurrentState)
			End Select
		Loop
		FlushBytes()
		' Whatever text is left is the last paragraph, even when empty; without a closing outer
		' brace the current alignment applies.
		mvarParagraphs.Add({mvarParagraph.ToString, If(strEndAlignment, CurrentState.Alignment)})

		Dim strMarkup As New StringBuilder
		For intParagraph As Integer = 0 To mvarParagraphs.Count - 1
			Dim strAlignment As String = If(Plain, "", mvarParagraphs(intParagraph)(1))
			If intParagraph > 0 Then strMarkup.Append(vbCrLf)
			' Alignment codes open at the first of a run of equally aligned paragraphs and close
			' at its last: alignments c, c, "" give '[c]A', 'B[/c]', 'C'. Plain text never gets
			' them.
			If strAlignment <> "" AndAlso (intParagraph = 0 OrElse mvarParagraphs(intParagraph - 1)(1) <> strAlignment) Then strMarkup.Append("[" & strAlignment & "]")
			strMarkup.Append(mvarParagraphs(intParagraph)(0))
			If strAlignment <> "" AndAlso (intParagraph = mvarParagraphs.Count - 1 OrElse mvarParagraphs(intParagraph + 1)(1) <> strAlignment) Then strMarkup.Append("[/" & strAlignment & "]")
		Next
		Return strMarkup.ToString
	End Function

	Private Sub ReadControlWord(strWord As String, blnHasParameter As Boolean, intParameter As Integer, ByRef CurrentState As RTFGroupState, ByRef intSkipChars As Integer)
		' A word with no parameter or a non-zero one switches on, so \b and \b1 set bold and \b0
		' clears it.
		Dim blnOn As Boolean = Not blnHasParameter OrElse intParameter <> 0
		Select Case strWord
			' These destinations hold no document text. Field instructions are skipped but a
			' field's result text is read.
			Case "fonttbl", "colortbl", "stylesheet", "info", "pict", "object", "header", "headerl", "headerr", "headerf",
				"footer", "footerl", "footerr", "footerf", "footnote", "annotation", "listtable", "listoverridetable",
				"revtbl", "rsidtbl", "xmlnstbl", "themedata", "colorschememapping", "datastore", "latentstyles", "fldinst"
				CurrentState.SkipDestination = True
			' An unknown code page falls back to 1252 through GetCodePageEncoding.
			Case "ansicpg" : mvarEncoding = GetCodePageEncoding(intParameter)
			Case "mac" : mvarEncoding = GetCodePageEncoding(10000)
			Case "pc" : mvarEncoding = GetCodePageEncoding(437)
			Case "pca" : mvarEncoding = GetCodePageEncoding(850)
			Case "b" : CurrentState.Bold = blnOn
			Case "i" : CurrentState.Italic = blnOn
			Case "strike" : CurrentState.Strike = blnOn
			Case "ul" : CurrentState.Underline = blnOn
			Case "ulnone" : CurrentState.Underline = False
			Case "fs"
				CurrentState.FontSize = intParameter
				' For RTF from MarkupToRTF the first is the \fs of the opening \plain, the base
				' size.
				If mvarBaseFontSize = 0 Then mvarBaseFontSize = intParameter
			Case "plain"
				' Resets character formatting to 12 pt but leaves the alignment.
				CurrentState.Bold = False : CurrentState.Italic = False : CurrentState.Underline = False : CurrentState.Strike = False : CurrentState.FontSize = 24
			Case "pard" : CurrentState.Alignment = ""
			Case "ql" : CurrentState.Alignment = "l"
			Case "qc" : CurrentState.Alignment = "c"
			Case "qr" : CurrentState.Alignment = "r"
			' Justified text has no markup code, so it reads as unaligned.
			Case "qj" : CurrentState.Alignment = ""
			Case "uc" : CurrentState.UnicodeFallbackCount = intParameter
			Case "par", "sect" : EndParagraph(CurrentState)
			' Becomes CRLF in the text, which markup reads as a paragraph break.
			Case "line" : AddText(vbCrLf, CurrentState)
			Case "page" : If Not mvarPlainText Then AddText("[pb]", CurrentState)
			Case "tab" : AddText(vbTab, CurrentState)
			Case "emdash" : AddText(ChrW(&H2014), CurrentState)
			Case "endash" : AddText(ChrW(&H2013), CurrentState)
			Case "lquote" : AddText(ChrW(&H2018), CurrentState)
			Case "rquote" : AddText(ChrW(&H2019), CurrentState)
			Case "ldblquote" : AddText(ChrW(&H201C), CurrentState)
			Case "rdblquote" : AddText(ChrW(&H201D), CurrentState)
			Case "bullet" : AddText(ChrW(&H2022), CurrentState)
			Case "u"
				AddText(ChrW(If(intParameter < 0, intParameter + 65536, intParameter) And &HFFFF), CurrentState)
				intSkipChars = CurrentState.UnicodeFallbackCount
		End Select
		' Run after every control word, so a formatting change is written before the next text.
		Sync(CurrentState)
	End Sub

	' Heading level of a font size against the document's base size: 2 = [h1], 1 = [h].
	Private Function HeadingLevel(intFontSize As Integer) As Integer
		If mvarBaseFontSize <= 0 Then Return 0
		If intFontSize >= mvarBaseFontSize * 2 Then Return 2
		' Integer form of 1.5 times: with base 24, sizes from 48 are level 2, 36 to 47 level 1 (72
		' >= 72), and 35 level 0 (70 < 72).
		If intFontSize * 2 >= mvarBaseFontSize * 3 Then Return 1
		Return 0
	End Function

	' Writes the markup codes for the character formatting that changed since the last codes.
	Private Sub Sync(CurrentState As RTFGroupState)
		If mvarPlainText OrElse CurrentState.SkipDestination Then Exit Sub
		' Bytes gathered earlier belong before the codes written here.
		FlushBytes()
		Dim intHeadingLevel As Integer = HeadingLevel(CurrentState.FontSize)
		' A heading that ends is closed before the other codes and a new one opened after them, in
		' a fixed order.
		If mvarWrittenHeadingLevel <> intHeadingLevel AndAlso mvarWrittenHeadingLevel > 0 Then mvarParagraph.Append(If(mvarWrittenHeadingLevel = 2, "[/h1]", "[/h]"))
		If CurrentState.Strike <> mvarWrittenState.Strike Then mvarParagraph.Append(If(CurrentState.Strike, "[s]", "[/s]"))
		If CurrentState.Underline <> mvarWrittenState.Underline Then mvarParagraph.Append(If(CurrentState.Underline, "[u]", "[/u]"))
		If CurrentState.Italic <> mvarWrittenState.Italic Then mvarParagraph.Append(If(CurrentState.Italic, "[i]", "[/i]"))
		If CurrentState.Bold <> mvarWrittenState.Bold Then mvarParagraph.Append(If(CurrentState.Bold, "[b]", "[/b]"))
		If mvarWrittenHeadingLevel <> intHeadingLevel AndAlso intHeadingLevel > 0 Then mvarParagraph.Append(If(intHeadingLevel = 2, "[h1]", "[h]"))
		mvarWrittenState = CurrentState
		mvarWrittenHeadingLevel = intHeadingLevel
	End Sub

	Private Sub AddText(Text As String, CurrentState As RTFGroupState)
		If CurrentState.SkipDestination Then Exit Sub
		' Flushing first keeps earlier \'hh bytes ahead of this text.
		FlushBytes()
		mvarParagraph.Append(Text)
	End Sub

	Private Sub EndParagraph(CurrentState As RTFGroupState)
		If CurrentState.SkipDestination Then Exit Sub
		FlushBytes()
		' The alignment recorded is the one in force at the paragraph's end, as RTF applies
		' paragraph properties at \par.
		mvarParagraphs.Add({mvarParagraph.ToString, CurrentState.Alignment})
		mvarParagraph.Clear()
	End Sub

	Private Sub FlushBytes()
		If mvarPendingBytes.Count = 0 Then Exit Sub
		mvarParagraph.Append(mvarEncoding.GetString(mvarPendingBytes.ToArray))
		mvarPendingBytes.Clear()
	End Sub

	Private Shared Function GetCodePageEncoding(CodePage As Integer) As Encoding
		Try
			Return Encoding.GetEncoding(CodePage)
		Catch ex As Exception
			' A code page number the platform cannot provide falls back to 1252.
			Return Encoding.GetEncoding(1252)
		End Try
	End Function
#End Region

#Region "HTML"
	' HTML body for markup: one <p> per paragraph, [pb] kept for the caller to replace, text encoded
	' for an ASCII file. Unbalanced codes are listed in cErrors. Flag is not read.
	Public Function MarkupToHTMLExport(Markup As String, Optional Flag As Boolean = True) As String
		cErrors.Clear()
		Try
			' The span sizes match the RTF heading ratios, and HtmlCodes reads these exact style
			' strings back as [h1] and [h].
			Dim colOpenCodes As New Dictionary(Of String, String) From {
				{"b", "<b>"}, {"i", "<i>"}, {"u", "<u>"}, {"s", "<s>"},
				{"h1", "<span style='font-size:2em'>"}, {"h", "<span style='font-size:1.5em'>"}}
			Dim colCloseCodes As New Dictionary(Of String, String) From {
				{"b", "</b>"}, {"i", "</i>"}, {"u", "</u>"}, {"s", "</s>"}, {"h1", "</span>"}, {"h", "</span>"}}
			Dim colAlignmentNames As New Dictionary(Of String, String) From {{"c", "center"}, {"l", "left"}, {"r", "right"}}
			' Codes still open, in order; they carry across paragraphs, so each <p> reopens them
			' at its start and closes them at its end.
			Dim colOpenTags As New List(Of String)
			Dim strOpenAlignment As String = ""
			Dim colLines As New List(Of String)
			For Each colTokens As List(Of String) In Paragraphs(Markup)
				Dim strAlignment As String = ParagraphAlignment(colTokens, strOpenAlignment)
				' A line that is only [pb], with nothing open, becomes a bare [pb] line outside
				' any <p>.
				If colTokens.Count = 1 AndAlso colTokens(0) = TagMarker & "pb" AndAlso colOpenTags.Count = 0 Then
					colLines.Add("[pb]")
					Continue For
				End If
				Dim strParagraph As New StringBuilder
				For Each strOpenTag As String In colOpenTags
					strParagraph.Append(colOpenCodes(strOpenTag))
				Next
				Dim blnHasText As Boolean = False
				For Each strToken As String In colTokens
					Dim strName As String = strToken.Substring(1)
					If strToken(0) <> TagMarker Then
						strParagraph.Append(clsHTML.Encode(strToken, False))
						blnHasText = blnHasText OrElse strToken.Trim <> ""
					ElseIf strName = "pb" Then
						strParagraph.Append("[pb]")
						blnHasText = True
					ElseIf colOpenCodes.ContainsKey(strName) Then
						colOpenTags.Add(strName)
						strParagraph.Append(colOpenCodes(strName))
					ElseIf strName.StartsWith("/") AndAlso colOpenCodes.ContainsKey(strName.Substring(1)) Then
						strName = strName.Substring(1)
						' The innermost open code of that name is the one closed.
						Dim intOpenIndex As Integer = colOpenTags.LastIndexOf(strName)
						If intOpenIndex < 0 Then
							cErrors.Add("[/" & strName & "] without [" & strName & "]")
						Else
							' Overlapping codes stay well nested: with b then i open, [/b] writes
							' </i></b> and then reopens <i>.
							For intIndex As Integer = colOpenTags.Count - 1 To intOpenIndex Step -1
								strParagraph.Append(colCloseCodes(colOpenTags(intIndex)))
							Next
							colOpenTags.RemoveAt(intOpenIndex)
							For intIndex As Integer = intOpenIndex To colOpenTags.Count - 1
								strParagraph.Append(colOpenCodes(colOpenTags(intIndex)))
							Next
						End If
					End If
				Next
				For intIndex As Integer = colOpenTags.Count - 1 To 0 Step -1
					strParagraph.Append(colCloseCodes(colOpenTags(intIndex)))
				Next
				' A paragraph without visible text gets a non-breaking space, so the <p> is not
				' empty.
				If Not blnHasText Then strParagraph.Append("&nbsp;")
				colLines.Add("<p" & If(strAlignment = "", "", " style='text-align:" & colAlignmentNames(strAlignment) & "'") & ">" & strParagraph.ToString & "</p>")
			Next
			' Codes left open at the end are reported; the output already closed them paragraph by
			' paragraph.
			For Each strOpenTag As String In colOpenTags
				cErrors.Add("[" & strOpenTag & "] not closed")
			Next
			Return String.Join(vbCrLf, colLines)
		Catch ex As Exception
			Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Throw
		End Try
	End Function

	' HTML from RTF, by way of markup.
	Public Function RTFToHTMLNew(RTF As String) As String
		' Problems found in the markup land in cErrors.
		Return MarkupToHTMLExport(RTFToMarkup(RTF), True)
	End Function

	' Markup from HTML: bold, italic, underline, strike, headings and alignment become codes,
	' paragraphs and line breaks become CRLF, all other tags are dropped and entities decoded.
	Public Function HTMLToMarkupNew(HTML As String) As String
		Try
			Dim strMarkup As New StringBuilder
			Dim colOpenElements As New List(Of String()) ' {tag name, closing codes}
			' While set, everything up to that tag's closing tag is ignored; nested tags of the
			' same name are not counted.
			Dim strSkipTag As String = ""
			' Comments go first, matched lazily and across lines.
			HTML = Regex.Replace(If(HTML, ""), "<!--.*?-->", "", RegexOptions.Singleline)
			' Each match is a tag, a run of text, or a lone '<' that starts no tag, which is taken
			' as text.
			For Each HtmlPart As Match In Regex.Matches(HTML, "<(/?)([A-Za-z][A-Za-z0-9]*)([^>]*)>|[^<]+|<")
				If Not HtmlPart.Groups(2).Success Then
					If strSkipTag <> "" Then Continue For
					' Whitespace runs shrink to one space before entities are decoded, so &nbsp;
					' survives as U+00A0.
					Dim strText As String = Net.WebUtility.HtmlDecode(Regex.Replace(HtmlPart.Value, "[ \t\r\n\f]+", " "))
					' A line does not start with a space.
					If strMarkup.Length = 0 OrElse strMarkup(strMarkup.Length - 1) = ControlChars.Lf Then strText = strText.TrimStart(" "c)
					strMarkup.Append(strText)
					Continue For
				End If
				Dim blnClosing As Boolean = HtmlPart.Groups(1).Value = "/"
				Dim strName As String = HtmlPart.Groups(2).Value.ToLower
				If strSkipTag <> "" Then
					If blnClosing AndAlso strName = strSkipTag Then strSkipTag = ""
					Continue For
				End If
				Dim blnBlock As Boolean = Regex.IsMatch(strName, "^(p|div|h[1-6]|li|ul|ol|blockquote|center|table|tr|body)$")
				Select Case strName
					Case "script", "style", "head", "title"
						' A self-closing <script/> starts no skipping.
						If Not blnClosing AndAlso Not HtmlPart.Groups(3).Value.EndsWith("/") Then strSkipTag = strName
					Case "br"
						strMarkup.Append(vbCrLf)
					Case Else
						If blnClosing Then
							' The last open element of that name supplies its closing codes; a
							' closing tag with no matching open element writes no codes.
							Dim intOpenIndex As Integer = colOpenElements.FindLastIndex(Function(OpenElement) OpenElement(0) = strName)
							If intOpenIndex >= 0 Then
								strMarkup.Append(colOpenElements(intOpenIndex)(1))
								colOpenElements.RemoveAt(intOpenIndex)
							End If
							' </p> always ends the line: '<p>A</p><p>B</p>' gives 'A', CRLF, 'B',
							' CRLF, since the second <p> finds the line already ended, and the
							' final CRLF is removed further down.
							If strName = "p" OrElse Regex.IsMatch(strName, "^h[1-6]$") Then
								strMarkup.Append(vbCrLf)
							ElseIf blnBlock Then
								EnsureLine(strMarkup)
							End If
						Else
							If blnBlock Then EnsureLine(strMarkup)
							Dim straCodes As String() = HtmlCodes(strName, HtmlPart.Groups(3).Value)
							' Elements that give no codes are not tracked, so their closing tags
							' write no codes.
							If straCodes(0) <> "" Then
								strMarkup.Append(straCodes(0))
								colOpenElements.Add({strName, straCodes(1)})
							End If
						End If
				End Select
			Next
			' A paragraph holding only spaces or &nbsp; is an empty line.
			Dim straLines As String() = strMarkup.ToString.Split({vbCrLf}, StringSplitOptions.None)
			For intLine As Integer = 0 To straLines.Length - 1
				' The codes are kept but spaces and non-breaking spaces go, so '<p>&nbsp;</p>'
				' from MarkupToHTMLExport reads back as an empty line.
				If StripMarkupFormatting(straLines(intLine)).Trim(" "c, ChrW(160)) = "" Then straLines(intLine) = straLines(intLine).Replace(ChrW(160), "").Trim
			Next
			Dim strResult As String = String.Join(vbCrLf, straLines)
			' Only one trailing CRLF goes, the one the last </p> added.
			If strResult.EndsWith(vbCrLf) Then strResult = strResult.Substring(0, strResult.Length - 2)
			Return strResult
		Catch ex As Exception
			Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Throw
		End Try
	End Function

	Private Sub EnsureLine(strText As StringBuilder)
		' Nothing is added at the very start or right after a line end, so consecutive blocks
		' never leave blank lines.
		If strText.Length > 0 AndAlso strText(strText.Length - 1) <> ControlChars.Lf Then strText.Append(vbCrLf)
	End Sub

	' Opening and closing markup codes for an HTML tag and its attributes.
	Private Function HtmlCodes(strName As String, strAttributes As String) As String()
		Dim colCodes As New List(Of String)
		Dim strLowerAttributes As String = strAttributes.ToLower
		' Matches align="center", align=right and text-align: left alike; the first letter of the
		' value is the code.
		Dim AlignMatch As Match = Regex.Match(strLowerAttributes, "(text-align\s*:|align\s*=\s*['""]?)\s*(center|right|left)")
		' Alignment comes first so it encloses the other codes: <h1 style='text-align:center'>
		' opens '[c][h1]' and closes '[/h1][/c]'.
		If strName = "center" Then colCodes.Add("c") Else If AlignMatch.Success Then colCodes.Add(AlignMatch.Groups(2).Value.Substring(0, 1))
		If strName = "h1" OrElse strLowerAttributes.Contains("font-size:2em") Then
			colCodes.Add("h1")
		ElseIf Regex.IsMatch(strName, "^h[2-6]$") OrElse strLowerAttributes.Contains("font-size:1.5em") Then
			colCodes.Add("h")
		End If
		If strName = "b" OrElse strName = "strong" OrElse strLowerAttributes.Contains("font-weight:bold") Then colCodes.Add("b")
		If strName = "i" OrElse strName = "em" OrElse strLowerAttributes.Contains("font-style:italic") Then colCodes.Add("i")
		' Any attribute text containing "underline", such as text-decoration:underline, counts.
		If strName = "u" OrElse strLowerAttributes.Contains("underline") Then colCodes.Add("u")
		If strName = "s" OrElse strName = "strike" OrElse strName = "del" OrElse strLowerAttributes.Contains("line-through") Then colCodes.Add("s")
		Dim strOpen As String = ""
		Dim strClose As String = ""
		For Each strCode As String In colCodes
			strOpen &= "[" & strCode & "]"
			strClose = "[/" & strCode & "]" & strClose
		Next
		Return {strOpen, strClose}
	End Function
#End Region

End Class
