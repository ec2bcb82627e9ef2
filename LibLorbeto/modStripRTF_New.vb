Namespace Global.LibLorbetosReplace.SJRTF

Public Module modStripRTF_New
	' Removes RTF codes and replaces their values with markup codes, using the given converter.
	' Flag is not read.
	Public Function StripRichTextFormat(Converter As LibLorbeto.clsRTF, RTF As String, Flag As Boolean) As String
		Return Converter.RTFToMarkup(RTF)
	End Function
End Module

End Namespace
