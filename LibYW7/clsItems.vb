' Defines a set of export-destination flags and the project's items, with each item a clsItem
' record held in a clsItems collection. Adding an item hooks its Saved event, so saves reappear as
' the collection's DidSomething event. Loading splits the ITEMS block into chunks and adds one
' record per ITEM chunk, and writing wraps each item's own tagged output. Sorting by title or by
' SortOrder moves items with remove-and-insert passes on 1-based indexes, then renumbers SortOrder
' from 1.
Option Strict On
Option Explicit On

Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals
Imports LibLorbeto.XMLClasses


''' <summary>
''' Six independent flags, with no rule tying Never to the others; Clear resets every one to False.
''' </summary>
Public Class clsExportWhen
    Public Never As Boolean
    Public WhenRTF As Boolean
    Public WhenRTFChapters As Boolean
    Public WhenHTML As Boolean
    Public WhenText As Boolean
    Public WhenLaTeX As Boolean

    Public Sub Clear()
        Me.Never = False
        Me.WhenRTF = False
        Me.WhenRTFChapters = False
        Me.WhenHTML = False
        Me.WhenText = False
        Me.WhenLaTeX = False
    End Sub
End Class

Public Class clsItem
    Inherits clsBase

    ''' <summary>
    ''' Held in this class's own field rather than through the base, and DataAsXML emits only the
    ''' base output.
    ''' </summary>
    Private mvarSceneCount As Integer
    ''' <summary>
    ''' Set by clsItems.AddItem once the item is accepted into the collection.
    ''' </summary>
    Public AddedToProject As Boolean

    Public Property SceneCount() As Integer
        Get
            SceneCount = mvarSceneCount
        End Get
        Set(ByVal Value As Integer)
            mvarSceneCount = Value
        End Set
    End Property
    Public Sub Clear()
        'Clear Properties
        MyBase.BaseClear()

    End Sub

    ''' <summary>
    ''' The closing tag is appended without a line break, because WriteXML and SelectedItemsAsXML
    ''' end each item with AppendLine. Returns an empty string on a logged exception.
    ''' </summary>
    Public Function DataAsXML() As String
        DataAsXML = ""
        Try
            Dim SBP As New System.Text.StringBuilder

            SBP.AppendLine(vbTab & "<ITEM>")
            SBP.Append(MyBase.BaseDataAsXML())
            SBP.Append(vbTab & "</ITEM>")

            DataAsXML = SBP.ToString

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Clears first so a reused record keeps no base values from an earlier load.
    ''' </summary>
    Public Function CreateFromXML(XMLData As String) As Boolean
        CreateFromXML = False
        Try
            Me.Clear()
            CreateFromXML = MyBase.BaseCreateFromXML(XMLData)

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

End Class

Public Class clsItems
    Inherits clsGenericBase(Of clsItem)
    '================================================================================
    'Variables
    '================================================================================
    Private cXml As New XMLClasses.clsXml

    '================================================================================
    'Events
    '================================================================================
    Public Event DidSomething(DidWhat As eDidWhat, ToWhat As eRecord, ID As Integer)

    '================================================================================
    'Methods
    '================================================================================
    Public Function ItemByID(ID As Integer) As clsItem
        ItemByID = MyBase.ByID(ID)
    End Function

    Public Function ItemByIndex(Index As Integer) As clsItem
        ItemByIndex = MyBase.ByIndex(Index)
    End Function

    ''' <summary>
    ''' Hooks Saved and marks AddedToProject only when the base accepts the item.
    ''' </summary>
    Public Function AddItem(ByRef Item As clsItem) As Boolean
        If MyBase.Added(Item) Then
            AddHandler Item.Saved, AddressOf Handle_DidSomething
            Item.AddedToProject = True
            AddItem = True
        Else
            AddItem = False
        End If
    End Function

    ''' <summary>
    ''' Replaces the contents: empties the collection, then loads with stored IDs kept and no save
    ''' events raised.
    ''' </summary>
    Public Function CreateFromXML(XMLData As String) As Boolean
        MyBase.Clear()
        CreateFromXML = UpdateFromXML(XMLData, False, False)
    End Function

    ''' <summary>
    ''' Adds on top of the current contents. An item without a sort order takes its 1-based chunk
    ''' position. With ResetID, the ID is zeroed and SortOrder set to Count+1, so importing into 10
    ''' items gives 11, 12 and so on. The first failed add stops the load with False, and items
    ''' already added stay.
    ''' </summary>
    Public Function UpdateFromXML(XMLData As String, ResetID As Boolean, TriggerSaveEvent As Boolean) As Boolean
        Dim ItemRecord As clsItem
        Dim ChunkArray() As String
        Dim Chunk As Integer

        UpdateFromXML = True

        Try
            ReDim ChunkArray(1)
            cXml.ExtractXMLArray(XMLData, "<ITEMS>", "</ITEMS>", "</ITEM>", ChunkArray)

            For Chunk = 0 To ChunkArray.Length - 1
                If CompatStd.Instr(1, ChunkArray(Chunk), "<ITEM>", CompatStd.CompareMethod.Text) > 0 Then
                    ItemRecord = New clsItem
                    ItemRecord.CreateFromXML(ChunkArray(Chunk))

                    If ItemRecord.SortOrder = 0 Then
                        ItemRecord.SortOrder = (Chunk + 1)
                    End If
                    If ResetID Then
                        ItemRecord.ID = 0
                        ItemRecord.SortOrder = MyBase.Count + 1
                    End If
                    If Not AddItem(ItemRecord) Then
                        cLog.AddAction("Unable to add item " & ItemRecord.Title & " to project.")
                        UpdateFromXML = False
                        Exit Function
                    End If
                    If TriggerSaveEvent Then ItemRecord.TriggerSaveEvent()
                End If
            Next
            ChunkArray = Nothing

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            UpdateFromXML = False
        End Try
    End Function

    ''' <summary>
    ''' Output follows collection order; membership is tested with each ID's string form.
    ''' </summary>
    Public Function SelectedItemsAsXML(colIDS As clsCollection(Of Integer)) As String
        SelectedItemsAsXML = ""

        Dim SBP As New System.Text.StringBuilder

        Try
            SBP.AppendLine(vbTab + "<ITEMS>")
            For Each cItem As clsItem In MyBase.colObjects
                If colIDS.Contains(CStr(cItem.ID)) Then
                    SBP.AppendLine(cItem.DataAsXML())
                End If
            Next
            SBP.AppendLine(vbTab + "</ITEMS>")
            SelectedItemsAsXML = SBP.ToString
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
    ''' <summary>
    ''' Writes into the caller's builder; after an exception, partial output stays in SBP and False
    ''' is returned.
    ''' </summary>
    Public Function WriteXML(ByRef SBP As System.Text.StringBuilder) As Boolean
        Dim cItem As clsItem

        Try
            WriteXML = True

            SBP.AppendLine(vbTab + "<ITEMS>")
            For Each cItem In MyBase.colObjects
                SBP.AppendLine(cItem.DataAsXML())
            Next
            SBP.AppendLine(vbTab + "</ITEMS>")
        Catch ex As Exception
            WriteXML = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Compares adjacent titles and reinserts a smaller title at its predecessor's index, repeating
    ''' passes until none moves anything. With 0 or 1 items the inner loop never runs and only the
    ''' renumbering happens. Example: Pen, Key, Map become Key, Pen, Map, then Key, Map, Pen,
    ''' numbered 1, 2, 3.
    ''' </summary>
    Public Function AlphaSort() As Boolean
        Dim ThisItem As clsItem
        Dim ThisItem2 As clsItem
        Dim OK As Boolean
        Dim I As Integer

        AlphaSort = False

        Try
            Do
                OK = True
                For I = 1 To MyBase.Count - 1
                    ThisItem = MyBase.ByIndex(I)
                    ThisItem2 = MyBase.ByIndex(I + 1)
                    If ThisItem2.Title < ThisItem.Title Then
                        OK = False
                        MyBase.RemoveByID(ThisItem2.ID)
                        ' On failure the item is put back through AddItem, and False is returned
                        ' with the sort unfinished.
                        If Not MyBase.Inserted(ThisItem2, I) Then
                            AddItem(ThisItem2)
                            cLog.AddAction("Error while sorting Items - could not put " & ThisItem2.Title & " back.")
                            Exit Function
                        End If
                    End If
                Next I
            Loop Until OK
            I = 0
            For Each ThisItem In MyBase.colObjects
                I = I + 1
                ThisItem.SortOrder = I
            Next
            AlphaSort = True
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same pass-and-swap loop ordered by SortOrder, then renumbers consecutively, so
    ''' orders 4, 9, 2 end as the items ordered 2, 4, 9 and numbered 1, 2, 3. There is no exception
    ''' handler, so any exception reaches the caller.
    ''' </summary>
    Public Sub Resort()
        Dim OK As Boolean
        Dim I As Integer
        Dim ItemRecord1 As clsItem
        Dim ItemRecord2 As clsItem
        Dim ThisItem As clsItem

        Do
            OK = True
            For I = 1 To MyBase.Count - 1
                ItemRecord1 = MyBase.ByIndex(I)
                ItemRecord2 = MyBase.ByIndex(I + 1)
                If ItemRecord2.SortOrder < ItemRecord1.SortOrder Then
                    OK = False
                    MyBase.RemoveByID(ItemRecord2.ID)
                    If Not MyBase.Inserted(ItemRecord2, I) Then
                        AddItem(ItemRecord2)
                        cLog.AddAction("Error while sorting - could not put " & ItemRecord2.Title & " back.")
                        Exit Sub
                    End If
                End If
            Next I
        Loop Until OK
        I = 0
        For Each ThisItem In MyBase.colObjects
            I = I + 1
            ThisItem.SortOrder = I
        Next
    End Sub

    ''' <summary>
    ''' Adds the record kind and action to the ID supplied by an item's Saved event.
    ''' </summary>
    Private Sub Handle_DidSomething(ID As Integer)
        RaiseEvent DidSomething(eDidWhat.Saved, eRecord.eItem, ID)
    End Sub
    '================================================================================
    'Properties
    '================================================================================
    Public ReadOnly Property colItems() As clsCollection(Of clsItem)
        Get
            colItems = MyBase.colObjects
        End Get
    End Property

End Class
