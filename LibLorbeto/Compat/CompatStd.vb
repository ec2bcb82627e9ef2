Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace Compat

' VB-runtime look-alikes. Files importing LibLorbeto.Compat reach these before Microsoft.VisualBasic,
' so each behaves like the runtime's function of the same name, except where a comment says otherwise.
Public Module CompatStd

	Public Enum CompareMethod
		Binary = 0
		Text = 1
	End Enum

	''' <summary>
	''' Text maps to an ordinal case-insensitive comparison, not a culture-aware one; Binary
	''' compares character codes exactly.
	''' </summary>
	Private Function Comparison(Compare As CompareMethod) As StringComparison
		Return If(Compare = CompareMethod.Text, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
	End Function

	Public ReadOnly Property Now As Date
		Get
			Return DateTime.Now
		End Get
	End Property

	' Codes above 127 are read in code page 1252, as the runtime does on a Western system.
	Public Function Chr(CharCode As Integer) As Char
		' Codes 0 to 127 are the same in code page 1252 and UTF-16, so ChrW gives them directly.
		If CharCode < 128 Then Return ChrW(CharCode)
		' On .NET, code page 1252 is available only after the code-pages provider is registered;
		' without it GetEncoding throws.
		Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
		' CByte throws OverflowException for codes above 255.
		Return Encoding.GetEncoding(1252).GetChars({CByte(CharCode)})(0)
	End Function

	Public Function Space(Number As Integer) As String
		Return New String(" "c, Number)
	End Function

	Public Function Len(Expression As String) As Integer
		Return If(Expression Is Nothing, 0, Expression.Length)
	End Function

	Public Function Left(Str As String, Length As Integer) As String
		If Length < 0 Then Throw New ArgumentException("Length must be >= 0")
		If Str Is Nothing Then Return ""
		' Length past the end is clamped: Left("abc", 5) gives "abc".
		Return Str.Substring(0, Math.Min(Length, Str.Length))
	End Function

	' 1-based; Length omitted (or -1) means to the end.
	Public Function Mid(Str As String, Start As Integer, Optional Length As Integer = -1) As String
		If Start < 1 Then Throw New ArgumentException("Start must be >= 1")
		If Str Is Nothing OrElse Start > Str.Length Then Return ""
		Dim Avail As Integer = Str.Length - Start + 1
		' Mid("abcdef", 3, 2): Avail = 6 - 3 + 1 = 4, so Substring(2, 2) gives "cd"; with Length
		' omitted it gives "cdef".
		Return Str.Substring(Start - 1, If(Length < 0, Avail, Math.Min(Length, Avail)))
	End Function

	' 1-based position of String2 in String1, 0 when absent.
	Public Function InStr(String1 As String, String2 As String, Optional Compare As CompareMethod = CompareMethod.Binary) As Integer
		Return InStr(1, String1, String2, Compare)
	End Function

	Public Function InStr(Start As Integer, String1 As String, String2 As String, Optional Compare As CompareMethod = CompareMethod.Binary) As Integer
		If Start < 1 Then Throw New ArgumentException("Start must be >= 1")
		If String1 Is Nothing OrElse Start > String1.Length Then Return 0
		' An empty String2 is found at Start itself, so InStr(3, "abc", "") gives 3.
		If String2 Is Nothing OrElse String2.Length = 0 Then Return Start
		' IndexOf gives -1 when absent, which the +1 turns into 0; InStr("hello", "l") finds index
		' 2 and returns 3.
		Return String1.IndexOf(String2, Start - 1, Comparison(Compare)) + 1
	End Function

	' Unlike the runtime: Start <= 0 means from the beginning (callers pass -1), and an empty or
	' missing Expression gives "" rather than Nothing.
	Public Function Replace(Expression As String, Find As String, Replacement As String, Optional Start As Integer = 1, Optional Count As Integer = -1, Optional Compare As CompareMethod = CompareMethod.Binary) As String
		If Expression Is Nothing Then Return ""
		' A Start above 1 drops the text before it, so the result begins there.
		If Start > 1 Then Expression = Mid(Expression, Start)
		If Find Is Nothing OrElse Find.Length = 0 OrElse Count = 0 Then Return Expression
		If Replacement Is Nothing Then Replacement = ""
		Dim sb As New StringBuilder
		Dim Pos As Integer = 0
		Dim Done As Integer = 0
		Dim Hit As Integer = Expression.IndexOf(Find, Comparison(Compare))
		While Hit >= 0 AndAlso (Count < 0 OrElse Done < Count)
			sb.Append(Expression, Pos, Hit - Pos).Append(Replacement)
			' Searching resumes after the matched text, so matches never overlap and Replacement
			' is never rescanned: Replace("aaa", "aa", "b") gives "ba".
			Pos = Hit + Find.Length
			Done += 1
			Hit = If(Pos < Expression.Length, Expression.IndexOf(Find, Pos, Comparison(Compare)), -1)
		End While
		sb.Append(Expression, Pos, Expression.Length - Pos)
		Return sb.ToString()
	End Function

	' The third argument is not the runtime's Limit: True drops empty pieces.
	Public Function Split(Expression As String, Delimiter As String, Optional RemoveEmpty As Boolean = False) As String()
		If Expression Is Nothing Then Expression = ""
		If Delimiter Is Nothing OrElse Delimiter.Length = 0 Then Return {Expression}
		' Split("a;;b", ";", True) gives {"a", "b"}; with False it gives {"a", "", "b"}.
		Return Expression.Split({Delimiter}, If(RemoveEmpty, StringSplitOptions.RemoveEmptyEntries, StringSplitOptions.None))
	End Function

	' True as third argument skips empty entries (so no ";;" appears).
	Public Function Join(SourceArray() As String, Delimiter As String, Optional SkipEmpty As Boolean = False) As String
		If SourceArray Is Nothing Then Return ""
		' Join({"a", "", "b"}, ";", True) gives "a;b"; Nothing entries are dropped too.
		If SkipEmpty Then SourceArray = SourceArray.Where(Function(s) Not String.IsNullOrEmpty(s)).ToArray()
		Return String.Join(Delimiter, SourceArray)
	End Function

	Public Function Format(Expression As Object, Optional Style As String = "") As String
		If Expression Is Nothing Then Return ""
		' Style is applied only to IFormattable values, in the current culture; other values
		' ignore it.
		If Style <> "" AndAlso TypeOf Expression Is IFormattable Then
			Return DirectCast(Expression, IFormattable).ToString(Style, CultureInfo.CurrentCulture)
		End If
		Return Convert.ToString(Expression, CultureInfo.CurrentCulture)
	End Function

	' The leading number of a string (spaces, tabs and line feeds skipped), 0 if none: "41.rtf" gives 41.
	Public Function Val(Expression As String) As Double
		If Expression Is Nothing Then Return 0
		' Blanks inside the text are removed as well, so "1 2 3" reads as 123.
		Dim S As String = Expression.Replace(" ", "").Replace(vbTab, "").Replace(vbLf, "").Replace(vbCr, "")
		If S.StartsWith("&H", StringComparison.OrdinalIgnoreCase) OrElse S.StartsWith("&O", StringComparison.OrdinalIgnoreCase) Then
			Dim B As Integer = If(Char.ToUpper(S(1)) = "H"c, 16, 8)
			' Takes digits up to the first invalid one; for octal, 8, 9 and letters stop it.
			' "&H1FZ" gives 31.
			Dim Digits As String = New String(S.Substring(2).TakeWhile(Function(c) Uri.IsHexDigit(c) AndAlso (B = 16 OrElse c < "8"c)).ToArray())
			Return If(Digits = "", 0, Convert.ToInt64(Digits, B))
		End If
		' An optional sign, digits with an optional point and fraction (or a point and fraction),
		' then an optional E or D exponent; "41.rtf" matches "41.".
		Dim M = Regex.Match(S, "^[+-]?(\d+\.?\d*|\.\d+)([ED][+-]?\d+)?", RegexOptions.IgnoreCase)
		If Not M.Success Then Return 0
		' Double.Parse knows only E exponents, so D is rewritten: "1d3" becomes "1E3", giving
		' 1000.
		Return Double.Parse(M.Value.ToUpperInvariant().Replace("D", "E"), CultureInfo.InvariantCulture)
	End Function

	Public Function IsNumeric(Expression As Object) As Boolean
		If Expression Is Nothing Then Return False
		If TypeOf Expression Is String OrElse TypeOf Expression Is Char Then
			Dim S As String = CStr(Expression).Trim()
			If S.StartsWith("&H", StringComparison.OrdinalIgnoreCase) Then
				' Needs at least one character after &H, all of them hex; &O text gets no special
				' handling here and goes to TryParse below.
				Return S.Length > 2 AndAlso S.Substring(2).All(Function(c) Uri.IsHexDigit(c))
			End If
			Dim D As Double
			' NumberStyles.Any admits signs, currency symbols, thousands separators, parentheses
			' and exponents of the current culture.
			Return Double.TryParse(S, NumberStyles.Any, CultureInfo.CurrentCulture, D)
		End If
		Dim Code As TypeCode = Type.GetTypeCode(Expression.GetType())
		' TypeCodes SByte through Decimal cover the integer types, Single, Double and Decimal;
		' Boolean counts too, while Date and other objects do not.
		Return Code = TypeCode.Boolean OrElse (Code >= TypeCode.SByte AndAlso Code <= TypeCode.Decimal)
	End Function

End Module

End Namespace
