''' <summary>
''' Helpers that build or reorder clsCollection lists.
''' </summary>
Public Class clsCollections

	Public Sub New()
	End Sub

	''' <summary>
	''' One unkeyed item per array entry, in array order; blank entries are kept.
	''' </summary>
	Public Function ArrayToCollection(Arr() As String) As clsCollection(Of String)
		Dim Result As New clsCollection(Of String)
		If Arr IsNot Nothing Then
			For Each s As String In Arr
				Result.Add(s)
			Next
		End If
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
