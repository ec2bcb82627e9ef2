Namespace XMLClasses

Public Module modDateTime

	''' <summary>
	''' The day as yyyy-MM-dd in any culture: the same text for every time of one day, and safe in file names.
	''' </summary>
	Public Function DateToStringNoTime(D As Date) As String
		Return D.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
	End Function
End Module

End Namespace
