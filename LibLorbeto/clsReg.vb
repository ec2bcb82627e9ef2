Public Class clsReg

	Public ReadOnly Property IsTrial As Boolean = False

	' The project holds no key algorithm, so every name and serial is refused and the program runs unregistered.
	Public Function PassedReg(ProgramPrefix As String, Name As String, Serial As String) As Boolean
		Return False
	End Function

End Class
