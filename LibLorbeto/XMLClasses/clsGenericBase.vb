Namespace XMLClasses

''' <summary>
''' List of records kept in colObjects in position order (1-based), each keyed by CStr(ID).
''' </summary>
Public Class clsGenericBase(Of T As clsBase)
	Implements IEnumerable(Of T)

	Public ReadOnly colObjects As New clsCollection(Of T)

	Public Sub New()
	End Sub

	Public ReadOnly Property Count As Integer
		Get
			Return colObjects.Count()
		End Get
	End Property

	''' <summary>
	''' Appends the record. An ID of 0 (or less) is first replaced by the highest ID held plus one; a record
	''' whose ID is already used is refused (False).
	''' </summary>
	Public Function Added(Item As T) As Boolean
		Return Prepared(Item) AndAlso colObjects.Add(Item, CStr(Item.ID))
	End Function

	''' <summary>
	''' As Added, but puts the record before the given position.
	''' </summary>
	Public Function Inserted(Item As T, Index As Integer) As Boolean
		Return Prepared(Item) AndAlso colObjects.Add(Item, CStr(Item.ID), Index)
	End Function

	''' <summary>
	''' As Added, but puts the record after the given position.
	''' </summary>
	Public Function InsertedAfter(Item As T, Index As Integer) As Boolean
		Return Prepared(Item) AndAlso colObjects.Add(Item, CStr(Item.ID), , Index)
	End Function

	Private Function Prepared(Item As T) As Boolean
		If Item.ID <= 0 Then
			Dim NewID As Integer = 0
			For Each Existing As T In colObjects
				NewID = Math.Max(NewID, Existing.ID)
			Next
			Item.ID = NewID + 1
		End If
		Return Not IDUsed(Item.ID)
	End Function

	''' <summary>
	''' The record with that ID, or Nothing.
	''' </summary>
	Public Function ByID(ID As Integer) As T
		Return colObjects.ByKey(CStr(ID))
	End Function

	Public Function get_ByID(ID As Integer) As T
		Return ByID(ID)
	End Function

	''' <summary>
	''' The record at a 1-based position; out of range throws.
	''' </summary>
	Public Function ByIndex(Index As Integer) As T
		Return colObjects(Index)
	End Function

	Public Function get_ByIndex(Index As Integer) As T
		Return colObjects(Index)
	End Function

	Public Function IDUsed(ID As Integer) As Boolean
		Return colObjects.Contains(CStr(ID))
	End Function

	Public Function Contains(ID As Integer) As Boolean
		Return IDUsed(ID)
	End Function

	Public Function IDFromIndex(Index As Integer) As Integer
		Return ByIndex(Index).ID
	End Function

	''' <summary>
	''' 1-based position of the record with that ID; 0 when there is none.
	''' </summary>
	Public Function IndexFromID(ID As Integer) As Integer
		For Index As Integer = 1 To colObjects.Count()
			If colObjects(Index).ID = ID Then Return Index
		Next
		Return 0
	End Function

	Public Sub RemoveByID(ID As Integer)
		colObjects.Remove(CStr(ID))
	End Sub

	Public Sub RemoveByIndex(Index As Integer)
		colObjects.Remove(Index)
	End Sub

	Public Sub Clear()
		colObjects.Clear()
	End Sub

	Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
		Return colObjects.GetEnumerator()
	End Function

	Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
		Return colObjects.GetEnumerator()
	End Function
End Class

End Namespace
