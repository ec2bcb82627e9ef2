Namespace RTB

' The base font handed to clsRTF.MarkupToRTF: a name and a size in points.
Public Class Font
	Private mvarName As String
	Private mvarSize As Single

	Public Sub New(Name As String, Size As Single)
		mvarName = Name
		mvarSize = Size
	End Sub

	Public ReadOnly Property Name As String
		Get
			Return mvarName
		End Get
	End Property

	Public ReadOnly Property Size As Single
		Get
			Return mvarSize
		End Get
	End Property
End Class

End Namespace
