Imports System.Globalization
Imports System.Reflection
Imports LibLorbeto.Globals

' Typed settings kept as an ini file: a [Settings] section of Key=Value lines. Values are written
' culture-invariant; backslash, CR and LF in values are written as \\, \r and \n.
Public Class clsSettings
	''' <summary>
	''' Keys are compared without regard to case, so "Width" and "width" are one setting, and a key
	''' repeated in a file keeps its last value.
	''' </summary>
	Private colValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
	''' <summary>
	''' Empty until LoadSettings or SaveSettings runs; each of them records the name even when
	''' reading or writing then fails.
	''' </summary>
	Private mvarCurrentSettingsFile As String = ""

	Public ReadOnly Property CurrentSettingsFile As String
		Get
			Return mvarCurrentSettingsFile
		End Get
	End Property

	Public Sub DeleteAllSettings()
		' Clears memory only; the file keeps its contents until SaveSettings writes it again.
		colValues.Clear()
	End Sub

	' Replaces the contents with the file's; False (and no settings) when it cannot be read.
	Public Function LoadSettings(Filename As String) As Boolean
		colValues.Clear()
		mvarCurrentSettingsFile = Filename
		Try
			If Not File.Exists(Filename) Then Return False
			For Each L As String In File.ReadAllLines(Filename)
				Dim Eq As Integer = L.IndexOf("="c)
				' A line needs at least one character before '='. Lines starting with ';' or '['
				' are skipped, so keys from every section end up in one set.
				If Eq > 0 AndAlso Not L.StartsWith(";") AndAlso Not L.StartsWith("[") Then
					' Only the key is trimmed: "Width = 5" stores key "Width" with value " 5",
					' spaces included.
					colValues(L.Substring(0, Eq).Trim()) = Unescape(L.Substring(Eq + 1))
				End If
			Next
			Return True
		Catch ex As Exception
			cLog.AddAction(ex, MethodBase.GetCurrentMethod())
			Return False
		End Try
	End Function

	Public Function SaveSettings(Filename As String) As Boolean
		mvarCurrentSettingsFile = Filename
		Try
			Dim sb As New StringBuilder
			sb.AppendLine("[Settings]")
			For Each kv As KeyValuePair(Of String, String) In colValues
				sb.AppendLine(kv.Key & "=" & Escape(kv.Value))
			Next
			' Keys are written in dictionary order, with the default UTF-8 encoding of
			' File.WriteAllText.
			File.WriteAllText(Filename, sb.ToString())
			Return True
		Catch ex As Exception
			cLog.AddAction(ex, MethodBase.GetCurrentMethod())
			Return False
		End Try
	End Function

	Private Shared Function Escape(Value As String) As String
		' Backslashes must be doubled first, or the backslashes added for \r and \n would be
		' doubled too. For example, a\b followed by CR LF is written as a\\b\r\n.
		Return Value.Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n")
	End Function

	Private Shared Function Unescape(Value As String) As String
		Dim sb As New StringBuilder
		Dim i As Integer = 0
		While i < Value.Length
			' A backslash as the last character is copied as it is. Any escaped character other
			' than r or n is kept without its backslash, so \\ gives \ and \x gives x.
			If Value(i) = "\"c AndAlso i + 1 < Value.Length Then
				i += 1
				Select Case Value(i)
					Case "r"c : sb.Append(vbCr)
					Case "n"c : sb.Append(vbLf)
					Case Else : sb.Append(Value(i))
				End Select
			Else
				sb.Append(Value(i))
			End If
			i += 1
		End While
		Return sb.ToString()
	End Function

	' Each sGet returns the stored value in the type of its default, or the default when the key
	' is missing or its value does not convert.
	Public Function sGet(Key As String, DefaultValue As String) As String
		Dim V As String = Nothing
		Return If(colValues.TryGetValue(Key, V), V, DefaultValue)
	End Function

	Public Function sGet(Key As String, DefaultValue As Boolean) As Boolean
		Dim V As String = Nothing, R As Boolean
		Return If(colValues.TryGetValue(Key, V) AndAlso Boolean.TryParse(V.Trim(), R), R, DefaultValue)
	End Function

	Public Function sGet(Key As String, DefaultValue As Integer) As Integer
		Dim V As String = Nothing, D As Double
		' The value is read as a Double, so "12.6" gives 13. Math.Round rounds halves to even:
		' "2.5" gives 2 and "3.5" gives 4.
		If Not colValues.TryGetValue(Key, V) OrElse Not Double.TryParse(V, NumberStyles.Float, CultureInfo.InvariantCulture, D) Then Return DefaultValue
		' A value outside the Integer range returns the default instead of overflowing in CInt.
		If D < Integer.MinValue OrElse D > Integer.MaxValue Then Return DefaultValue
		Return CInt(Math.Round(D))
	End Function

	Public Function sGet(Key As String, DefaultValue As Single) As Single
		Dim V As String = Nothing, R As Single
		Return If(colValues.TryGetValue(Key, V) AndAlso Single.TryParse(V, NumberStyles.Float, CultureInfo.InvariantCulture, R), R, DefaultValue)
	End Function

	Public Function sGet(Key As String, DefaultValue As Date) As Date
		Dim V As String = Nothing, R As Date
		Return If(colValues.TryGetValue(Key, V) AndAlso Date.TryParse(V, CultureInfo.InvariantCulture, DateTimeStyles.None, R), R, DefaultValue)
	End Function

	Public Sub sSet(Key As String, Value As String)
		' Nothing is stored as an empty string.
		colValues(Key) = If(Value, "")
	End Sub

	Public Sub sSet(Key As String, Value As Boolean)
		colValues(Key) = Value.ToString()
	End Sub

	Public Sub sSet(Key As String, Value As Integer)
		colValues(Key) = Value.ToString(CultureInfo.InvariantCulture)
	End Sub

	Public Sub sSet(Key As String, Value As Single)
		' "R" keeps enough digits that the Single read back by sGet equals the one saved.
		colValues(Key) = Value.ToString("R", CultureInfo.InvariantCulture)
	End Sub

	Public Sub sSet(Key As String, Value As Date)
		' Fractional seconds are dropped, so a reloaded Date can differ from the saved one below
		' one second.
		colValues(Key) = Value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
	End Sub
End Class
