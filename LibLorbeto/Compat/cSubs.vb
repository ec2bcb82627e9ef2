Namespace Compat

' Cursor helpers; the library has no UI, so they do nothing.
Public Module cSubs
	Public Sub BusyMouse()
	End Sub

	Public Sub NormalMouse()
	End Sub
End Module

End Namespace
