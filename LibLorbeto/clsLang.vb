' UI-string translation. No translation tables ship, so every text is its own translation.
Public Class clsLang
	Public Function GetTranslation(Text As String) As String
		Return Text
	End Function
End Class
