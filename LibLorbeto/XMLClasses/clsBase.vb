Namespace XMLClasses

''' <summary>
''' Fields common to every record (ID, Title, DescText, Notes, Tags, AKA, ImageFile, SortOrder, Unused,
''' Invisible and the cFields bag), written and read as XML by BaseDataAsXML/BaseCreateFromXML.
''' </summary>
Public Class clsBase

	Public Event Saved(ID As Integer)

	Protected mvarID As Integer
	Protected mvarAKA As String = ""
	Protected cFields As New clsFields
	''' <summary>
	''' AKA split on ";". Setting AKA rebuilds it; callers may change entries in place.
	''' </summary>
	Public AKAArray() As String = New String() {}

	Private mvarTitle As String = ""
	Private mvarDescText As String = ""
	Private mvarNotes As String = ""
	Private mvarTags As String = ""
	Private mvarImageFile As String = ""
	Private mvarSortOrder As Integer
	Private mvarUnused As Boolean
	Private mvarInvisible As Boolean
	Private Shared cBaseXml As New clsXml

	Public Sub New()
	End Sub

	Public Property ID As Integer
		Get
			Return mvarID
		End Get
		Set(value As Integer)
			mvarID = value
		End Set
	End Property

	Public Property Title As String
		Get
			Return mvarTitle
		End Get
		Set(value As String)
			mvarTitle = If(value, "")
		End Set
	End Property

	Public Property DescText As String
		Get
			Return mvarDescText
		End Get
		Set(value As String)
			mvarDescText = If(value, "")
		End Set
	End Property

	Public Property Notes As String
		Get
			Return mvarNotes
		End Get
		Set(value As String)
			mvarNotes = If(value, "")
		End Set
	End Property

	''' <summary>
	''' Tags separated by ";".
	''' </summary>
	Public Property Tags As String
		Get
			Return mvarTags
		End Get
		Set(value As String)
			mvarTags = If(value, "")
		End Set
	End Property

	Public Property AKA As String
		Get
			Return mvarAKA
		End Get
		Set(value As String)
			mvarAKA = If(value, "")
			AKAArray = If(mvarAKA.Length = 0, New String() {}, mvarAKA.Split(";"c))
		End Set
	End Property

	Public Property ImageFile As String
		Get
			Return mvarImageFile
		End Get
		Set(value As String)
			mvarImageFile = If(value, "")
		End Set
	End Property

	Public Property SortOrder As Integer
		Get
			Return mvarSortOrder
		End Get
		Set(value As Integer)
			mvarSortOrder = value
		End Set
	End Property

	Public Property Unused As Boolean
		Get
			Return mvarUnused
		End Get
		Set(value As Boolean)
			mvarUnused = value
		End Set
	End Property

	Public Property Invisible As Boolean
		Get
			Return mvarInvisible
		End Get
		Set(value As Boolean)
			mvarInvisible = value
		End Set
	End Property

	''' <summary>
	''' Named string kept in cFields; "" when missing.
	''' </summary>
	Public Property Fields(Name As String) As String
		Get
			Return cFields.Field(Name)
		End Get
		Set(value As String)
			cFields.Field(Name) = value
		End Set
	End Property

	''' <summary>
	''' Named flag kept in cFields; False when missing.
	''' </summary>
	Public Property Bools(Name As String) As Boolean
		Get
			Return cFields.Bool(Name)
		End Get
		Set(value As Boolean)
			cFields.Bool(Name) = value
		End Set
	End Property

	Public Function SplitTags() As String()
		Return mvarTags.Split(";"c)
	End Function

	''' <summary>
	''' True for an empty filter, or when one of the record's tags equals the whole filter or one of its
	''' space-separated words, whatever the case.
	''' </summary>
	Public Function PassesTagFilter(Filter As String) As Boolean
		If Filter Is Nothing OrElse Filter.Trim().Length = 0 Then Return True
		Dim Wanted As New List(Of String)(Filter.Split(" "c))
		Wanted.Add(Filter)
		For Each Tag As String In SplitTags()
			If Tag.Trim().Length > 0 AndAlso Wanted.Any(Function(w) String.Equals(w.Trim(), Tag.Trim(), StringComparison.OrdinalIgnoreCase)) Then Return True
		Next
		Return False
	End Function

	''' <summary>
	''' Raises Saved with the record's ID.
	''' </summary>
	Public Sub Save()
		TriggerSaveEvent()
	End Sub

	Public Sub TriggerSaveEvent()
		RaiseEvent Saved(mvarID)
	End Sub

	''' <summary>
	''' Resets every base field, the ID and the cFields bag.
	''' </summary>
	Public Sub BaseClear()
		mvarID = 0
		mvarTitle = ""
		mvarDescText = ""
		mvarNotes = ""
		mvarTags = ""
		AKA = ""
		mvarImageFile = ""
		mvarSortOrder = 0
		mvarUnused = False
		mvarInvisible = False
		cFields.Clear()
	End Sub

	''' <summary>
	''' One element per line, indented two tabs, each line ending in a line break. ID and Title are always
	''' written; the other fields only when not empty, zero or False.
	''' </summary>
	Public Function BaseDataAsXML() As String
		Dim SB As New StringBuilder
		Dim Indent As String = vbTab & vbTab

		SB.AppendLine(Indent & cBaseXml.EncloseInt(mvarID, "ID"))
		SB.AppendLine(Indent & cBaseXml.EncloseCData(mvarTitle, "Title"))
		If mvarDescText.Length > 0 Then SB.AppendLine(Indent & cBaseXml.EncloseCData(mvarDescText, "Desc"))
		If mvarNotes.Length > 0 Then SB.AppendLine(Indent & cBaseXml.EncloseCData(mvarNotes, "Notes"))
		If mvarTags.Length > 0 Then SB.AppendLine(Indent & cBaseXml.EncloseCData(mvarTags, "Tags"))
		If mvarAKA.Length > 0 Then SB.AppendLine(Indent & cBaseXml.EncloseCData(mvarAKA, "AKA"))
		If mvarImageFile.Length > 0 Then SB.AppendLine(Indent & cBaseXml.EncloseCData(mvarImageFile, "ImageFile"))
		If mvarSortOrder <> 0 Then SB.AppendLine(Indent & cBaseXml.EncloseInt(mvarSortOrder, "SortOrder"))
		If mvarUnused Then SB.AppendLine(Indent & cBaseXml.EncloseBool(True, "Unused"))
		If mvarInvisible Then SB.AppendLine(Indent & cBaseXml.EncloseBool(True, "Invisible"))
		Dim FieldsXML As String = cFields.DataAsXML()
		If FieldsXML.Length > 0 Then SB.AppendLine(FieldsXML)
		Return SB.ToString()
	End Function

	''' <summary>
	''' Reads the base fields from a record's XML; a missing element gives the empty value. False when XMLData
	''' is empty.
	''' </summary>
	Public Function BaseCreateFromXML(XMLData As String) As Boolean
		If String.IsNullOrEmpty(XMLData) Then Return False
		mvarID = cBaseXml.ExtractInt(XMLData, "ID")
		mvarTitle = cBaseXml.ExtractCData(XMLData, "Title")
		mvarDescText = cBaseXml.ExtractCData(XMLData, "Desc")
		mvarNotes = cBaseXml.ExtractCData(XMLData, "Notes")
		mvarTags = cBaseXml.ExtractCData(XMLData, "Tags")
		AKA = cBaseXml.ExtractCData(XMLData, "AKA")
		mvarImageFile = cBaseXml.ExtractCData(XMLData, "ImageFile")
		mvarSortOrder = cBaseXml.ExtractInt(XMLData, "SortOrder")
		mvarUnused = cBaseXml.ExtractBool(XMLData, "Unused")
		mvarInvisible = cBaseXml.ExtractBool(XMLData, "Invisible")
		cFields.CreateFromXML(XMLData, True)
		Return True
	End Function
End Class

End Namespace
