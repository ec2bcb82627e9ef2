''' <summary>
''' Typed list with the rules of a VB6 Collection: positions run from 1 to Count, an item may carry a
''' string key (case-insensitive, unique), and For Each walks the items in position order.
''' </summary>
Public Class clsCollection(Of T)
	Implements IEnumerable(Of T)

	Private mvarItems As New List(Of T)
	Private mvarKeys As New List(Of String)
	Private mvarByKey As New Dictionary(Of String, T)(StringComparer.OrdinalIgnoreCase)

	Public Sub New()
	End Sub

	''' <summary>
	''' Appends Item, or inserts it before position Before or after position After (1-based).
	''' Returns False, without adding, for a key already present or a position out of range.
	''' </summary>
	Public Function Add(Item As T, Optional Key As String = Nothing, Optional Before As Object = Nothing, Optional After As Object = Nothing) As Boolean
		Dim Index As Integer = mvarItems.Count

		If String.IsNullOrEmpty(Key) Then
			Key = Nothing
		ElseIf mvarByKey.ContainsKey(Key) Then
			Return False
		End If
		If Before IsNot Nothing Then
			Index = CInt(Before) - 1
		ElseIf After IsNot Nothing Then
			Index = CInt(After)
		End If
		If Index < 0 OrElse Index > mvarItems.Count Then Return False

		mvarItems.Insert(Index, Item)
		mvarKeys.Insert(Index, Key)
		If Key IsNot Nothing Then mvarByKey.Add(Key, Item)
		Return True
	End Function

	Public Function Count() As Integer
		Return mvarItems.Count
	End Function

	Public Function Contains(Key As String) As Boolean
		Return Key IsNot Nothing AndAlso mvarByKey.ContainsKey(Key)
	End Function

	''' <summary>
	''' Item at a 1-based position; out of range throws.
	''' </summary>
	Default Public ReadOnly Property Item(Index As Integer) As T
		Get
			Return mvarItems(Index - 1)
		End Get
	End Property

	''' <summary>
	''' Item stored under Key; a missing key throws.
	''' </summary>
	Default Public ReadOnly Property Item(Key As String) As T
		Get
			Return mvarByKey(Key)
		End Get
	End Property

	Public Function ByIndex(Index As Integer) As T
		Return Item(Index)
	End Function

	''' <summary>
	''' Same as ByIndex, under the name C# callers use.
	''' </summary>
	Public Function get_ByIndex(Index As Integer) As T
		Return Item(Index)
	End Function

	''' <summary>
	''' Item stored under Key, or Nothing when the key is missing.
	''' </summary>
	Public ReadOnly Property ByKey(Key As String) As T
		Get
			Dim Result As T = Nothing
			If Key IsNot Nothing Then mvarByKey.TryGetValue(Key, Result)
			Return Result
		End Get
	End Property

	Public Sub Remove(Index As Integer)
		If mvarKeys(Index - 1) IsNot Nothing Then mvarByKey.Remove(mvarKeys(Index - 1))
		mvarItems.RemoveAt(Index - 1)
		mvarKeys.RemoveAt(Index - 1)
	End Sub

	''' <summary>
	''' Removes the item stored under Key; a missing key is ignored.
	''' </summary>
	Public Sub Remove(Key As String)
		If Not Contains(Key) Then Exit Sub
		Remove(mvarKeys.FindIndex(Function(k) k IsNot Nothing AndAlso String.Equals(k, Key, StringComparison.OrdinalIgnoreCase)) + 1)
	End Sub

	Public Sub Clear()
		mvarItems.Clear()
		mvarKeys.Clear()
		mvarByKey.Clear()
	End Sub

	''' <summary>
	''' Walks a copy, so the loop body may add or remove items.
	''' </summary>
	Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
		Return New List(Of T)(mvarItems).GetEnumerator()
	End Function

	Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
		Return GetEnumerator()
	End Function
End Class
