' HTML helpers behind the global cHTML.
Public Class clsHTML

	' Plain text as HTML text, quotes included. Anything outside ASCII becomes a numeric entity, so the
	' result is pure ASCII.
	Public Function TextToHtmlConst(Text As String) As String
		Return Encode(Text, True)
	End Function

	Friend Shared Function Encode(Text As String, Quotes As Boolean) As String
		If String.IsNullOrEmpty(Text) Then Return ""
		Dim sb As New StringBuilder
		Dim i As Integer = 0
		While i < Text.Length
			Dim c As Char = Text(i)
			Select Case c
				Case "&"c : sb.Append("&amp;")
				Case "<"c : sb.Append("&lt;")
				Case ">"c : sb.Append("&gt;")
				Case """"c : sb.Append(If(Quotes, "&quot;", """"))
				Case Else
					If AscW(c) < 128 Then
						sb.Append(c)
					ElseIf Char.IsHighSurrogate(c) AndAlso i + 1 < Text.Length AndAlso Char.IsLowSurrogate(Text(i + 1)) Then
						sb.Append("&#" & Char.ConvertToUtf32(c, Text(i + 1)) & ";")
						i += 1
					Else
						sb.Append("&#" & AscW(c) & ";")
					End If
			End Select
			i += 1
		End While
		Return sb.ToString
	End Function
End Class
