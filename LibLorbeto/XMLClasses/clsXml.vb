Imports System.Globalization

Namespace XMLClasses

''' <summary>
''' String-level XML: each EncloseX writes &lt;Tag&gt;value&lt;/Tag&gt; and ExtractX reads the first such
''' element back. Tags match whatever their case, CDATA sections are skipped when looking for tags, and a
''' missing element gives the empty value (0, False, "", Date.MinValue, no bytes). The two-argument forms
''' take a bare tag name, the three-argument forms the literal opening and closing tags.
''' </summary>
Public Class clsXml

	Private Const CDataOpen As String = "<![CDATA["
	Private Const CDataClose As String = "]]>"
	Private Const DateFormat As String = "yyyy-MM-dd HH:mm:ss"
	Private Const TimeFormat As String = "HH:mm:ss"

	Public Sub New()
	End Sub

	Public Function XMLHeaderUTF() As String
		Return "<?xml version=""1.0"" encoding=""utf-8""?>"
	End Function

	Public Function XMLHeaderV5() As String
		Return "<?xml version=""1.0""?>"
	End Function

	Public Function XMLHeaderV6() As String
		Return "<?xml version=""1.0"" encoding=""utf-8""?>"
	End Function

#Region "Enclose"
	Public Function EncloseInt(Value As Integer, Tag As String) As String
		Return EncloseInt(Value, "<" & Tag & ">", "</" & Tag & ">")
	End Function

	Public Function EncloseInt(Value As Integer, OpenTag As String, CloseTag As String) As String
		Return OpenTag & Value.ToString(CultureInfo.InvariantCulture) & CloseTag
	End Function

	Public Function EncloseBool(Value As Boolean, Tag As String) As String
		Return EncloseBool(Value, "<" & Tag & ">", "</" & Tag & ">")
	End Function

	Public Function EncloseBool(Value As Boolean, OpenTag As String, CloseTag As String) As String
		Return OpenTag & If(Value, "True", "False") & CloseTag
	End Function

	Public Function EncloseDate(Value As Date, Tag As String) As String
		Return EncloseDate(Value, "<" & Tag & ">", "</" & Tag & ">")
	End Function

	Public Function EncloseDate(Value As Date, OpenTag As String, CloseTag As String) As String
		Return OpenTag & Value.ToString(DateFormat, CultureInfo.InvariantCulture) & CloseTag
	End Function

	''' <summary>
	''' Time of day only.
	''' </summary>
	Public Function EncloseTime(Value As Date, OpenTag As String, CloseTag As String) As String
		Return OpenTag & Value.ToString(TimeFormat, CultureInfo.InvariantCulture) & CloseTag
	End Function

	''' <summary>
	''' Free text in a CDATA section; a "]]&gt;" inside it is split over two sections.
	''' </summary>
	Public Function EncloseCData(Value As String, Tag As String) As String
		Return EncloseCData(Value, "<" & Tag & ">", "</" & Tag & ">")
	End Function

	Public Function EncloseCData(Value As String, OpenTag As String, CloseTag As String) As String
		Return OpenTag & CDataOpen & If(Value, "").Replace(CDataClose, "]]" & CDataClose & CDataOpen & ">") & CDataClose & CloseTag
	End Function

	''' <summary>
	''' Text with &amp;, &lt; and &gt; escaped.
	''' </summary>
	Public Function EncloseString(Value As String, Tag As String) As String
		Return "<" & Tag & ">" & Escape(Value) & "</" & Tag & ">"
	End Function

	''' <summary>
	''' Base64 of the ASCII bytes of Value.
	''' </summary>
	Public Function EncloseBase64(Value As String, OpenTag As String, CloseTag As String) As String
		Return OpenTag & Convert.ToBase64String(Encoding.ASCII.GetBytes(If(Value, ""))) & CloseTag
	End Function
#End Region

#Region "Extract"
	Public Function ExtractInt(XMLData As String, Tag As String) As Integer
		Return ExtractInt(XMLData, "<" & Tag & ">", "</" & Tag & ">")
	End Function

	Public Function ExtractInt(XMLData As String, OpenTag As String, CloseTag As String) As Integer
		Dim Result As Integer
		Integer.TryParse(InnerText(XMLData, OpenTag, CloseTag).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, Result)
		Return Result
	End Function

	Public Function ExtractBool(XMLData As String, Tag As String) As Boolean
		Return ExtractBool(XMLData, "<" & Tag & ">", "</" & Tag & ">")
	End Function

	''' <summary>
	''' True for "True" in any case or a non-zero number.
	''' </summary>
	Public Function ExtractBool(XMLData As String, OpenTag As String, CloseTag As String) As Boolean
		Dim s As String = InnerText(XMLData, OpenTag, CloseTag).Trim()
		Dim n As Integer
		If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return n <> 0
		Return s.Equals("True", StringComparison.OrdinalIgnoreCase)
	End Function

	Public Function ExtractDate(XMLData As String, Tag As String) As Date
		Return ExtractDate(XMLData, "<" & Tag & ">", "</" & Tag & ">")
	End Function

	Public Function ExtractDate(XMLData As String, OpenTag As String, CloseTag As String) As Date
		Dim Result As Date
		Date.TryParse(InnerText(XMLData, OpenTag, CloseTag).Trim(), CultureInfo.InvariantCulture, DateTimeStyles.None, Result)
		Return Result
	End Function

	''' <summary>
	''' The stored time of day on Date.MinValue's day.
	''' </summary>
	Public Function ExtractTime(XMLData As String, OpenTag As String, CloseTag As String) As Date
		Dim Result As TimeSpan
		TimeSpan.TryParse(InnerText(XMLData, OpenTag, CloseTag).Trim(), CultureInfo.InvariantCulture, Result)
		Return Date.MinValue.Add(Result)
	End Function

	Public Function ExtractCData(XMLData As String, Tag As String) As String
		Return ExtractCData(XMLData, "<" & Tag & ">", "</" & Tag & ">")
	End Function

	''' <summary>
	''' Accepts CDATA-wrapped and escaped plain content alike.
	''' </summary>
	Public Function ExtractCData(XMLData As String, OpenTag As String, CloseTag As String) As String
		Return InnerText(XMLData, OpenTag, CloseTag)
	End Function

	Public Function ExtractString(XMLData As String, Tag As String) As String
		Return InnerText(XMLData, "<" & Tag & ">", "</" & Tag & ">")
	End Function

	Public Function ExtractBase64(XMLData As String, OpenTag As String, CloseTag As String) As Byte()
		Try
			Return Convert.FromBase64String(InnerText(XMLData, OpenTag, CloseTag).Trim())
		Catch ex As FormatException
			Return New Byte() {}
		End Try
	End Function

	''' <summary>
	''' The first OpenTag…CloseTag block with both tags, or "".
	''' </summary>
	Public Function ExtractWithTags(Text As String, OpenTag As String, CloseTag As String) As String
		Dim StartPos As Integer = FindTag(Text, OpenTag, 0)
		If StartPos < 0 Then Return ""
		Dim EndPos As Integer = FindTag(Text, CloseTag, StartPos + OpenTag.Length)
		If EndPos < 0 Then Return ""
		Return Text.Substring(StartPos, EndPos + CloseTag.Length - StartPos)
	End Function

	''' <summary>
	''' Text between the first OpenTag and the next CloseTag, or "". Plain text search (for HTML and markup).
	''' </summary>
	Public Function ExtractBetweenTags(Text As String, OpenTag As String, CloseTag As String) As String
		If String.IsNullOrEmpty(Text) Then Return ""
		Dim StartPos As Integer = Text.IndexOf(OpenTag, StringComparison.OrdinalIgnoreCase)
		If StartPos < 0 Then Return ""
		StartPos += OpenTag.Length
		Dim EndPos As Integer = Text.IndexOf(CloseTag, StartPos, StringComparison.OrdinalIgnoreCase)
		If EndPos < 0 Then Return ""
		Return Text.Substring(StartPos, EndPos - StartPos)
	End Function

	''' <summary>
	''' Splits the content of the OpenTag…CloseTag container after each ItemCloseTag. Every piece keeps its
	''' own tags; what follows the last ItemCloseTag is the final piece. Result is replaced; returns False
	''' (and no pieces) when the container is missing.
	''' </summary>
	Public Function ExtractXMLArray(XMLData As String, OpenTag As String, CloseTag As String, ItemCloseTag As String, ByRef Result() As String) As Boolean
		Dim Inner As String = InnerRaw(XMLData, OpenTag, CloseTag)
		Dim Pieces As New List(Of String)
		Dim Pos As Integer = 0
		Dim EndPos As Integer

		If Inner IsNot Nothing Then
			Do
				EndPos = FindTag(Inner, ItemCloseTag, Pos)
				If EndPos < 0 Then Exit Do
				EndPos += ItemCloseTag.Length
				Pieces.Add(Inner.Substring(Pos, EndPos - Pos))
				Pos = EndPos
			Loop
			Pieces.Add(Inner.Substring(Pos))
		End If
		Result = Pieces.ToArray()
		Return Inner IsNot Nothing
	End Function

	''' <summary>
	''' Text with every OpenTag…CloseTag span removed, delimiters included; an OpenTag without CloseTag is left.
	''' </summary>
	Public Function StripBetweenTagsF(Text As String, OpenTag As String, CloseTag As String) As String
		If String.IsNullOrEmpty(Text) Then Return ""
		Dim StartPos As Integer = Text.IndexOf(OpenTag, StringComparison.OrdinalIgnoreCase)
		Dim EndPos As Integer
		Do While StartPos >= 0
			EndPos = Text.IndexOf(CloseTag, StartPos + OpenTag.Length, StringComparison.OrdinalIgnoreCase)
			If EndPos < 0 Then Exit Do
			Text = Text.Remove(StartPos, EndPos + CloseTag.Length - StartPos)
			StartPos = Text.IndexOf(OpenTag, StartPos, StringComparison.OrdinalIgnoreCase)
		Loop
		Return Text
	End Function
#End Region

	''' <summary>
	''' Position of Tag (any case) at or after Start, outside CDATA sections; -1 if none.
	''' </summary>
	Private Function FindTag(Text As String, Tag As String, Start As Integer) As Integer
		If String.IsNullOrEmpty(Text) OrElse Start >= Text.Length Then Return -1
		Dim Found As Integer = Text.IndexOf(Tag, Start, StringComparison.OrdinalIgnoreCase)
		Dim CStart As Integer
		Dim CEnd As Integer

		Do While Found >= 0
			CStart = Text.IndexOf(CDataOpen, Start, Found - Start, StringComparison.Ordinal)
			If CStart < 0 Then Return Found
			CEnd = Text.IndexOf(CDataClose, CStart + CDataOpen.Length, StringComparison.Ordinal)
			If CEnd < 0 Then Return -1
			Start = CEnd + CDataClose.Length
			If Found < Start Then Found = If(Start >= Text.Length, -1, Text.IndexOf(Tag, Start, StringComparison.OrdinalIgnoreCase))
		Loop
		Return -1
	End Function

	''' <summary>
	''' Raw content of the first element, or Nothing when it is missing.
	''' </summary>
	Private Function InnerRaw(XMLData As String, OpenTag As String, CloseTag As String) As String
		Dim StartPos As Integer = FindTag(XMLData, OpenTag, 0)
		If StartPos < 0 Then Return Nothing
		StartPos += OpenTag.Length
		Dim EndPos As Integer = FindTag(XMLData, CloseTag, StartPos)
		If EndPos < 0 Then Return Nothing
		Return XMLData.Substring(StartPos, EndPos - StartPos)
	End Function

	''' <summary>
	''' Text of the first element: CDATA sections taken as they are, the rest unescaped; "" when missing.
	''' </summary>
	Private Function InnerText(XMLData As String, OpenTag As String, CloseTag As String) As String
		Dim Inner As String = InnerRaw(XMLData, OpenTag, CloseTag)
		If Inner Is Nothing Then Return ""
		Dim Result As New StringBuilder
		Dim Pos As Integer = 0
		Dim CStart As Integer
		Dim CEnd As Integer

		Do
			CStart = Inner.IndexOf(CDataOpen, Pos, StringComparison.Ordinal)
			If CStart < 0 Then Exit Do
			Result.Append(Unescape(Inner.Substring(Pos, CStart - Pos)))
			CStart += CDataOpen.Length
			CEnd = Inner.IndexOf(CDataClose, CStart, StringComparison.Ordinal)
			If CEnd < 0 Then CEnd = Inner.Length
			Result.Append(Inner, CStart, CEnd - CStart)
			Pos = Math.Min(CEnd + CDataClose.Length, Inner.Length)
		Loop
		Result.Append(Unescape(Inner.Substring(Pos)))
		Return Result.ToString()
	End Function

	Private Function Escape(Value As String) As String
		Return If(Value, "").Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
	End Function

	Private Function Unescape(Value As String) As String
		If Value.IndexOf("&"c) < 0 Then Return Value
		Return Value.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", """").Replace("&apos;", "'").Replace("&amp;", "&")
	End Function
End Class

End Namespace
