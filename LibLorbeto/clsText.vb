Imports System.Text.RegularExpressions

' String helpers for counts, imports and exports.
Public Class clsText
	Private Shared ReadOnly CRLF() As Char = {ControlChars.Cr, ControlChars.Lf}

	' Words are runs of text between white space that hold at least one letter or digit, so a
	' lone dash or "* * *" is not counted. With IgnoreMarkup, formatting codes ([b], [/i], [h1],
	' [ScID:n] ...) and /* comments */ left in the text are not counted either.
	Public Function Wordcount(Text As String, Optional IgnoreMarkup As Boolean = False) As Integer
		If String.IsNullOrEmpty(Text) Then Return 0
		If IgnoreMarkup Then Text = Regex.Replace(Text, "/\*.*?\*/|\[/?(b|i|u|s|c|r|l|h\d?|pb|ScID|ChID)(:[^\]]*)?\]", " ", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
		Dim N As Integer = 0
		For Each W As String In Text.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
			If W.Any(Function(c) Char.IsLetterOrDigit(c)) Then N += 1
		Next
		Return N
	End Function

	' A double quote inside Text is escaped with a backslash, so the result stays one argument of a command line.
	Public Function AddDoubleQuotes(Text As String) As String
		Return ChrW(34) & Text.Replace(ChrW(34), "\" & ChrW(34)) & ChrW(34)
	End Function

	' Non-overlapping occurrences of Find in Text.
	Public Function CountStringInString(Text As String, Find As String, Optional Compare As Compat.CompatStd.CompareMethod = Compat.CompatStd.CompareMethod.Binary) As Integer
		If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Find) Then Return 0
		Dim SC As StringComparison = If(Compare = Compat.CompatStd.CompareMethod.Text, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
		Dim N As Integer = 0
		Dim P As Integer = Text.IndexOf(Find, SC)
		While P >= 0
			N += 1
			P = Text.IndexOf(Find, P + Find.Length, SC)
		End While
		Return N
	End Function

	Public Function EatJunkFromBothEnds(Text As String) As String
		Return If(Text, "").Trim(" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)
	End Function

	Public Function RemoveCRLFFromEndF(Text As String) As String
		Return If(Text, "").TrimEnd(CRLF)
	End Function

	Public Function StripCRLFFromEnd(Text As String) As String
		Return RemoveCRLFFromEndF(Text)
	End Function

	Public Function StripCRLF(Text As String) As String
		Return If(Text, "").Replace(vbCr, "").Replace(vbLf, "")
	End Function

	' Drops everything up to and including the first line break; unchanged when there is none.
	Public Function StripToFirstCRLF(Text As String) As String
		Dim P As Integer = If(Text, "").IndexOf(ControlChars.Lf)
		Return If(P < 0, Text, Text.Substring(P + 1))
	End Function

	' Drops everything up to and including the first Find; unchanged when it is absent.
	Public Function StripToFirstMatch(Text As String, Find As String) As String
		Dim P As Integer = If(Text, "").IndexOf(Find, StringComparison.Ordinal)
		Return If(P < 0, Text, Text.Substring(P + Find.Length))
	End Function

	Public Function RemoveDblSpaces(Text As String) As String
		Return Regex.Replace(If(Text, ""), " {2,}", " ")
	End Function

	Public Function RemoveNonAlphaNumericF(Text As String, Optional KeepSpaces As Boolean = False) As String
		Return New String(If(Text, "").Where(Function(c) Char.IsLetterOrDigit(c) OrElse (KeepSpaces AndAlso c = " "c)).ToArray())
	End Function

	' Odd occurrences of Marker become OpenRepl, even ones CloseRepl ("hi" -> ``hi'').
	Public Function ReplaceAlternatingMarkers(Text As String, Marker As String, OpenRepl As String, CloseRepl As String) As String
		If String.IsNullOrEmpty(Text) OrElse String.IsNullOrEmpty(Marker) Then Return Text
		Dim Parts() As String = Text.Split({Marker}, StringSplitOptions.None)
		Dim sb As New StringBuilder(Parts(0))
		For i As Integer = 1 To Parts.Length - 1
			sb.Append(If(i Mod 2 = 1, OpenRepl, CloseRepl)).Append(Parts(i))
		Next
		Return sb.ToString()
	End Function

	' Splits on Delimiter (the delimiter is dropped); piece 0 is the text before the first one.
	Public Function Split(Text As String, Delimiter As String, Optional IgnoreCase As Boolean = False) As String()
		If String.IsNullOrEmpty(Delimiter) Then Return {If(Text, "")}
		Return Regex.Split(If(Text, ""), Regex.Escape(Delimiter), If(IgnoreCase, RegexOptions.IgnoreCase, RegexOptions.None))
	End Function

	' Titles compared without regard to case or surrounding spaces.
	Public Function StringsEqual(A As String, B As String) As Boolean
		Return String.Equals(If(A, "").Trim(), If(B, "").Trim(), StringComparison.OrdinalIgnoreCase)
	End Function
End Class
