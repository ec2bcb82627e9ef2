Namespace Compat

Public Module modCompatGlobals
	''' <summary>
	''' Carriage return plus line feed, whatever the platform's own newline.
	''' </summary>
	Public Const vbCrLf As String = ControlChars.CrLf
End Module

End Namespace
