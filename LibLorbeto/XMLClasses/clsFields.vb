Namespace XMLClasses

''' <summary>
''' Open-ended bag of named values kept with a record or project. Field, Str and Bool share one store of
''' strings; Collection holds named string lists. Names match whatever their case. Written as
''' &lt;Fields&gt; with one &lt;Field&gt; (Name, Value) or &lt;List&gt; (Name, Item…) per entry.
''' </summary>
Public Class clsFields

	Private mvarValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
	Private mvarLists As New Dictionary(Of String, clsCollection(Of String))(StringComparer.OrdinalIgnoreCase)
	Private cXml As New clsXml

	Public Sub New()
	End Sub

	''' <summary>
	''' Named string; "" when missing.
	''' </summary>
	Public Property Field(Name As String) As String
		Get
			Dim Result As String = Nothing
			If mvarValues.TryGetValue(Name, Result) Then Return Result
			Return ""
		End Get
		Set(value As String)
			mvarValues(Name) = If(value, "")
		End Set
	End Property

	''' <summary>
	''' Same store as Field.
	''' </summary>
	Public Property Str(Name As String) As String
		Get
			Return Field(Name)
		End Get
		Set(value As String)
			Field(Name) = value
		End Set
	End Property

	''' <summary>
	''' Named Boolean; False when missing.
	''' </summary>
	Public Property Bool(Name As String) As Boolean
		Get
			Return Field(Name).Equals("True", StringComparison.OrdinalIgnoreCase)
		End Get
		Set(value As Boolean)
			Field(Name) = If(value, "True", "False")
		End Set
	End Property

	''' <summary>
	''' The named string list; a missing name gets a new empty list, kept in the bag.
	''' </summary>
	Public ReadOnly Property Collection(Name As String) As clsCollection(Of String)
		Get
			If Not mvarLists.ContainsKey(Name) Then mvarLists(Name) = New clsCollection(Of String)
			Return mvarLists(Name)
		End Get
	End Property

	Public Sub Clear()
		mvarValues.Clear()
		mvarLists.Clear()
	End Sub

	''' <summary>
	''' The &lt;Fields&gt; block, indented two tabs, without a final line break; "" when the bag is empty.
	''' </summary>
	Public Function DataAsXML() As String
		Dim SB As New StringBuilder
		Dim Indent As String = vbTab & vbTab

		For Each kv In mvarValues
			SB.AppendLine(Indent & vbTab & "<Field>" & cXml.EncloseString(kv.Key, "Name") & cXml.EncloseString(kv.Value, "Value") & "</Field>")
		Next
		For Each kv In mvarLists
			If kv.Value.Count() > 0 Then
				SB.Append(Indent & vbTab & "<List>" & cXml.EncloseString(kv.Key, "Name"))
				For Each s As String In kv.Value
					SB.Append(cXml.EncloseString(s, "Item"))
				Next
				SB.AppendLine("</List>")
			End If
		Next
		If SB.Length = 0 Then Return ""
		Return Indent & "<Fields>" & Environment.NewLine & SB.ToString() & Indent & "</Fields>"
	End Function

	''' <summary>
	''' Reads the first &lt;Fields&gt; block found in XMLData (a record or project fragment). ClearFirst
	''' empties the bag before reading. Returns False when there is no such block.
	''' </summary>
	Public Function CreateFromXML(XMLData As String, Optional ClearFirst As Boolean = True) As Boolean
		Dim Pieces() As String = Nothing
		Dim Items() As String = Nothing
		Dim Name As String
		Dim ListXML As String

		If ClearFirst Then Clear()
		If Not cXml.ExtractXMLArray(XMLData, "<Fields>", "</Fields>", "</Field>", Pieces) Then Return False
		For Each Piece As String In Pieces
			If Piece.IndexOf("<Field>", StringComparison.OrdinalIgnoreCase) >= 0 Then
				mvarValues(cXml.ExtractString(Piece, "Name")) = cXml.ExtractString(Piece, "Value")
			End If
		Next
		cXml.ExtractXMLArray(XMLData, "<Fields>", "</Fields>", "</List>", Pieces)
		For Each Piece As String In Pieces
			ListXML = cXml.ExtractWithTags(Piece, "<List>", "</List>")
			If ListXML.Length > 0 Then
				Name = cXml.ExtractString(ListXML, "Name")
				Collection(Name).Clear()
				cXml.ExtractXMLArray(ListXML, "<List>", "</List>", "</Item>", Items)
				For Each Item As String In Items
					If Item.IndexOf("<Item>", StringComparison.OrdinalIgnoreCase) >= 0 Then Collection(Name).Add(cXml.ExtractString(Item, "Item"))
				Next
			End If
		Next
		Return True
	End Function
End Class

End Namespace
