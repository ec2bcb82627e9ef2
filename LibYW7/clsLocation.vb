' Models story locations and the project-level list that holds them, and reads and writes them as
' XML text. clsLocation wraps the shared clsBase fields in a LOCATION element. clsLocations owns
' the collection: it loads a LOCATIONS block by splitting it into elements, builds one clsLocation
' per element, and writes the list back in collection order. Adding a location subscribes to its
' Saved event, so a save is re-raised as DidSomething with the location's ID, and removal
' unsubscribes first. Both sorts reorder by moving neighbours until a pass makes no move, then
' renumber SortOrder from 1.
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.XMLClasses
Imports LibLorbeto.Globals

Public Class clsLocation
   Inherits clsBase
   Public Const ObjectName As String = "Location"

   Public AddedToProject As Boolean
   ''' <summary>
   ''' Set and read by callers; no method here changes it.
   ''' </summary>
   Private mvarSceneCount As Integer

   Public Property SceneCount() As Integer
      Get
         Return (mvarSceneCount)
      End Get
      Set(value As Integer)
         mvarSceneCount = value
      End Set
   End Property

   Public Sub Clear()
      MyBase.BaseClear()
   End Sub

   ''' <summary>
   ''' Returns the base fields wrapped in tab-indented LOCATION tags; on an exception it logs and
   ''' returns an empty string.
   ''' </summary>
   Public Function DataAsXML() As String
      Dim SB As New Text.StringBuilder

      DataAsXML = ""
      Try
         SB.AppendLine(vbTab & "<LOCATION>")
         SB.Append(MyBase.BaseDataAsXML)

         SB.AppendLine(vbTab & "</LOCATION>")
         DataAsXML = SB.ToString
      Catch ex As Exception
         cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
      End Try

   End Function

   ''' <summary>
   ''' Clears first so no field from a previous load survives, then returns the base parser's
   ''' result; an exception is logged and gives False.
   ''' </summary>
   Public Function CreateFromXML(ByVal XMLData As String) As Boolean
      Dim Result As Boolean

      Result = False
      Try
         Me.Clear()
         Result = BaseCreateFromXML(XMLData)
      Catch ex As Exception
         cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
      End Try

      Return Result
   End Function

End Class

Public Class clsLocations
   Inherits clsGenericBase(Of clsLocation)

   Public ReadOnly Property colLocations() As clsCollection(Of clsLocation)
      Get
         Return (colObjects)
      End Get
   End Property
   Private cXml As New clsXml

   Public Event DidSomething(DidWhat As eDidWhat, ToWhat As eRecord, ID As Integer)

   Public Function LocationByID(ByVal ID As Integer) As clsLocation
      LocationByID = MyBase.ByID(ID)
   End Function

   Public Function LocationByIndex(ByVal Index As Integer) As clsLocation
      LocationByIndex = MyBase.ByIndex(Index)
   End Function

   ''' <summary>
   ''' Only when the base accepts the object is its Saved event hooked and AddedToProject set; a
   ''' rejected location is left untouched and False is returned.
   ''' </summary>
   Public Function AddLocation(ByRef Location As clsLocation) As Boolean

      If MyBase.Added(Location) Then
         AddHandler Location.Saved, AddressOf Handle_DidSomething
         Location.AddedToProject = True
         Return (True)
      Else
         Return (False)
      End If
   End Function

   Public Sub RemoveLocationByID(ID As Integer)
      If MyBase.IDUsed(ID) Then
         ' The handler is detached before removal because LocationByID can no longer find the
         ' object once RemoveByID has run.
         RemoveHandler Me.LocationByID(ID).Saved, AddressOf Handle_DidSomething
         MyBase.RemoveByID(ID)
      Else
         cLog.AddAction("Tried to remove location ID " & ID & " but it's not in the project.")
      End If
   End Sub

   Public Sub RemoveLocationByIndex(Index As Integer)
      Try
         ' An index with no location makes this line throw, which is logged and leaves the
         ' collection as it was.
         RemoveHandler LocationByIndex(Index).Saved, AddressOf Handle_DidSomething
         MyBase.RemoveByIndex(Index)
      Catch ex As Exception
         cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
      End Try
   End Sub
   ''' <summary>
   ''' Walks the collection rather than the ID list, so output follows collection order, IDs with no
   ''' location are ignored, a repeated ID yields one element, and no match still yields the wrapper
   ''' tags.
   ''' </summary>
   Public Function SelectedLocationsAsXML(colIDS As clsCollection(Of Integer)) As String
      Dim SB As New Text.StringBuilder
      SelectedLocationsAsXML = ""
      Try
         SB.AppendLine(vbTab & "<LOCATIONS>")
         For Each cLoc As clsLocation In Me.colObjects
            If colIDS.Contains(cLoc.ID) Then
               SB.AppendLine(cLoc.DataAsXML())
            End If
         Next
         SB.AppendLine(vbTab & "</LOCATIONS>")
         SelectedLocationsAsXML = SB.ToString
      Catch ex As Exception
         cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
      End Try
   End Function
   ''' <summary>
   ''' Appends to the caller's builder; if an exception stops it partway, what was already appended
   ''' stays and False is returned.
   ''' </summary>
   Public Function WriteXML(ByRef SBP As Text.StringBuilder) As Boolean
      Dim cLoc As clsLocation
      WriteXML = True
      Try
         SBP.AppendLine(vbTab & "<LOCATIONS>")
         For Each cLoc In Me.colObjects
            SBP.AppendLine(cLoc.DataAsXML)
         Next
         SBP.AppendLine(vbTab & "</LOCATIONS>")
      Catch ex As Exception
         WriteXML = False
         cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
      End Try
   End Function

   ''' <summary>
   ''' Empties the list, then loads with stored IDs kept and no save events.
   ''' </summary>
   Public Function CreateFromXML(ByVal XMLData As String) As Boolean
      MyBase.Clear()
      Return (Me.UpdateFromXML(XMLData, False, False))
   End Function

   Public Function UpdateFromXML(ByVal XMLData As String, ResetID As Boolean, TriggerSaveEvent As Boolean) As Boolean
      Dim arXML(1) As String
      Dim cLoc As clsLocation
      Dim i As Integer

      'Given an array of locations, if they have an ID already then
      'update them. Any that don't, give 'em one and add them

      UpdateFromXML = True
      Try
         ' ExtractXMLArray fills arXML with the pieces between the LOCATIONS tags, cut at each
         ' closing LOCATION tag.
         cXml.ExtractXMLArray(XMLData, "<LOCATIONS>", "</LOCATIONS>", "</LOCATION>", arXML)

         For i = 0 To arXML.Length - 1
            ' The case-insensitive search skips pieces with no opening tag; Instr returns 0 when
            ' the tag is absent.
            If Instr(1, arXML(i), "<LOCATION>", CompareMethod.Text) > 0 Then
               cLoc = New clsLocation
               cLoc.CreateFromXML(arXML(i))
               ' A zero order falls back to the piece's 1-based position, so the third piece gets
               ' 3.
               If cLoc.SortOrder = 0 Then cLoc.SortOrder = i + 1
               ' With ResetID the stored ID is zeroed and the order is replaced by the next slot
               ' at the end, such as 6 when 5 locations are already held.
               If ResetID Then
                  cLoc.ID = 0
                  cLoc.SortOrder = MyBase.Count + 1
               End If
               ' The first rejected location stops the load, and locations added before it stay in
               ' the list.
               If Not AddLocation(cLoc) Then
                  cLog.AddAction("Unable to add location " & cLoc.Title & " to project.")
                  UpdateFromXML = False
                  GoTo Exitit
               Else
                  ' Firing after AddLocation lets the newly attached Saved handler turn this into
                  ' a DidSomething event.
                  If TriggerSaveEvent Then cLoc.TriggerSaveEvent()
               End If
            End If
         Next
         arXML = Nothing
         XMLData = ""
      Catch ex As Exception
         cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
         UpdateFromXML = False
      End Try
Exitit:
   End Function

   ''' <summary>
   ''' When a location's title sorts before its left neighbour's, the location is removed and
   ''' Inserted is asked to put it at the neighbour's position. Passes repeat until none makes a
   ''' move; with titles B, A the first pass moves A to position 1 and the second finds nothing to
   ''' change.
   ''' </summary>
   Public Function AlphaSort() As Boolean
      Dim booSorted As Boolean
      Dim I As Integer
      Dim cLoc1, cLoc2 As clsLocation

      AlphaSort = False
      Try
         Do
            booSorted = True
            For I = 1 To Me.Count - 1
               cLoc1 = Me.ByIndex(I)
               cLoc2 = Me.ByIndex(I + 1)
               If cLoc2.Title < cLoc1.Title Then
                  booSorted = False
                  'It was out of order
                  Me.RemoveByID(cLoc2.ID)
                  If Not Me.Inserted(cLoc2, I) Then 'It was out of order
                     ' If reinsertion fails, the location is appended so it is not lost, and the
                     ' sort stops with False and SortOrder unchanged.
                     MyBase.Added(cLoc2)
                     cLog.AddAction("Error while sorting Locs - could not put " & cLoc2.Title & " back.")
                     GoTo Exitit
                  End If
               End If
            Next

         Loop Until booSorted
         ' Once ordered, SortOrder is rewritten as 1, 2, 3 in collection order so it matches the
         ' new positions.
         I = 0
         For Each cLoc2 In Me.colObjects
            I += 1
            cLoc2.SortOrder = I
         Next
         AlphaSort = True
      Catch ex As Exception
         cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
      End Try
Exitit:
   End Function

   ''' <summary>
   ''' Uses the same pass-until-stable reordering as AlphaSort but keyed on SortOrder, and only a
   ''' strictly lower value moves, so equal values keep their relative order. The final loop closes
   ''' gaps, so orders 2, 5, 9 become 1, 2, 3.
   ''' </summary>
   Public Sub Resort()
      Dim booSorted As Boolean
      Dim I As Integer
      Dim cLoc1, cLoc2 As clsLocation

      Do
         booSorted = True
         For I = 1 To Me.Count - 1
            cLoc1 = Me.ByIndex(I)
            cLoc2 = Me.ByIndex(I + 1)
            If cLoc2.SortOrder < cLoc1.SortOrder Then
               booSorted = False
               'It was out of order
               Me.RemoveByID(cLoc2.ID)
               If Not Me.Inserted(cLoc2, I) Then 'It was out of order
                  MyBase.Added(cLoc2)
                  cLog.AddAction("Error while sorting Locations - could not put " & cLoc2.Title & " back.")
                  GoTo Exitit
               End If
            End If
         Next
      Loop Until booSorted
      I = 0
      For Each cLoc2 In Me.colObjects
         I += 1
         cLoc2.SortOrder = I
      Next
Exitit:
   End Sub

   ''' <summary>
   ''' Saved supplies only the ID; the action and record kind are fixed here.
   ''' </summary>
   Private Sub Handle_DidSomething(ID As Integer)
      RaiseEvent DidSomething(eDidWhat.Saved, eRecord.eLocation, ID)
   End Sub
End Class
