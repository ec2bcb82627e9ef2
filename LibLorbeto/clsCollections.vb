''' <summary>
''' Helpers that build or reorder clsCollection lists.
''' </summary>
Public Class clsCollections

	Public Sub New()
	End Sub

	''' <summary>
	''' One unkeyed item per non-blank array entry, in array order.
	''' </summary>
	Public Function ArrayToCollection(Arr() As String) As clsCollection(Of String)
		Dim Result As New clsCollection(Of String)
		For Each s As String In Arr
			If s.Trim <> "" Then Result.Add(s)
		Next
		Return Result
	End Function

	''' <summary>
	''' Sorts the strings in place, ascending and ignoring case. The items are re-added without their keys.
	''' </summary>
	Public Sub SortSimpleCollection_DeletesKeys(Col As clsCollection(Of String))
		Dim Items As List(Of String) = Col.ToList()
		Items.Sort(StringComparer.OrdinalIgnoreCase)
		Col.Clear()
		For Each s As String In Items
			Col.Add(s)
		Next
	End Sub
End Class
