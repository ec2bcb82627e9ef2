' Models project notes and their list, and reads and writes them as PROJECTNOTE elements inside a
' PROJECTNOTES block. clsNote wraps the clsBase fields in its own element. clsNotes owns the
' collection, builds one clsNote per extracted element and hooks each added note's Saved event.
' Unlike the location list, adding and removing notes also raise DidSomething with Added and
' Removed, alongside the Saved relay. Option Strict Off permits implicit narrowing conversions and
' late binding in this file.
Option Strict Off
Option Explicit On

Imports LibLorbeto.Compat
Imports LibLorbeto.XMLClasses
Imports LibLorbeto.Globals

Public Class clsNote
   Inherits clsBase
   Public Const ObjectName As String = "Note"

   Public AddedToProject As Boolean

   Public Sub Clear()
      MyBase.BaseClear()
   End Sub

   ''' <summary>
   ''' Wraps the base fields in tab-indented PROJECTNOTE tags; an exception is logged and an empty
   ''' string returned.
   ''' </summary>
   Public Function DataAsXML() As String
      Dim SB As New Text.StringBuilder

      DataAsXML = ""
      Try
         SB.AppendLine(vbTab & "<PROJECTNOTE>")
         SB.Append(MyBase.BaseDataAsXML)

         SB.AppendLine(vbTab & "</PROJECTNOTE>")
         DataAsXML = SB.ToString
      Catch ex As Exception
         cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
      End Try
   End Function

   ''' <summary>
   ''' Clearing before parsing stops a reused note from carrying old fields into a partial load; the
   ''' base parser's result is returned, or False after a logged exception.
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

Public Class clsNotes
   Inherits clsGenericBase(Of clsNote)

   Public Event DidSomething(DidWhat As eDidWhat, ToWhat As eRecord, ID As Integer)
   Private cXml As New clsXml

   Public Function NoteByID(ByVal ID As Integer) As clsNote
      Return (MyBase.ByID(ID))
   End Function

   Public Function NoteByIndex(ByVal Index As Integer) As clsNote
      Return (MyBase.ByIndex(Index))
   End Function

   ''' <summary>
   ''' The Added event is raised only after the handler is attached, so listeners see a note already
   ''' wired for Saved relays.
   ''' </summary>
   Public Function AddNote(ByRef Note As clsNote) As Boolean
      If MyBase.Added(Note) Then
         Note.AddedToProject = True
         AddNote = True

         AddHandlers(Note)
         RaiseEvent DidSomething(eDidWhat.Added, eRecord.eNote, Note.ID)
      Else
         AddNote = False
      End If
   End Function

   Public Sub RemoveNoteByID(ID As Integer)
      Dim Note As clsNote

      If MyBase.IDUsed(ID) Then
         Note = NoteByID(ID)
         RemoveHandlers(Note)
         MyBase.RemoveByID(ID)
         ' Note.ID is read from the object still held after removal, so the event carries the
         ' removed note's ID.
         RaiseEvent DidSomething(eDidWhat.Removed, eRecord.eNote, Note.ID)
      Else
         cLog.AddAction("Tried to remove note ID " & ID & " but it's not in the project.")
      End If
   End Sub

   ''' <summary>
   ''' Any exception from unhooking is swallowed so that removal carries on.
   ''' </summary>
   Private Sub RemoveHandlers(ByRef Note As clsNote)
      Try
         RemoveHandler Note.Saved, AddressOf Handle_Saved
      Catch ex As Exception

      End Try
   End Sub

   Private Sub AddHandlers(ByRef Note As clsNote)
      Try
         AddHandler Note.Saved, AddressOf Handle_Saved
      Catch ex As Exception

      End Try
   End Sub
   Private Sub Handle_Saved(ID As Integer)
      RaiseEvent DidSomething(eDidWhat.Saved, eRecord.eNote, ID)
   End Sub

   Public Function CreateFromXML(ByVal XMLData As String) As Boolean
      MyBase.Clear()
      ' Clears the list, then loads without firing save events.
      Return (Me.UpdateFromXML(XMLData, False))
   End Function

   Public Function UpdateFromXML(ByVal XMLData As String, TriggerSaveEvent As Boolean) As Boolean
      Dim arXML(1) As String
      Dim Note As clsNote
      Dim i As Integer

      'Given an array of notes, if they have an ID already then
      'update them. Any that don't, give 'em one and add them

      UpdateFromXML = True
      Try
         ' Splits the PROJECTNOTES block into pieces, each ending at a closing PROJECTNOTE tag;
         ' pieces without the opening tag are skipped below.
         cXml.ExtractXMLArray(XMLData, "<PROJECTNOTES>", "</PROJECTNOTES>", "</PROJECTNOTE>", arXML)

         For i = 0 To arXML.Length - 1
            If Instr(1, arXML(i), "<PROJECTNOTE>", CompareMethod.Text) > 0 Then
               Note = New clsNote
               Note.CreateFromXML(arXML(i))
               ' A zero order becomes the piece's 1-based position, such as 2 for the second
               ' piece.
               If Note.SortOrder = 0 Then Note.SortOrder = i + 1
               ' The first rejected note stops the load with False, and notes already added are
               ' kept.
               If Not AddNote(Note) Then
                  UpdateFromXML = False
                  cLog.AddAction("Unable to add note " & Note.Title & " to project.")
                  GoTo Exitit
               Else
                  If TriggerSaveEvent Then Note.TriggerSaveEvent()

               End If
            End If
         Next
         arXML = Nothing
      Catch ex As Exception
         ' Exceptions give False without a log entry.
         UpdateFromXML = False
      End Try
Exitit:
   End Function

   Public Function WriteXML(ByRef SBP As Text.StringBuilder) As Boolean
      Dim cNote As clsNote
      WriteXML = True
      Try
         SBP.AppendLine(vbTab & "<PROJECTNOTES>")
         For Each cNote In Me.colObjects
            SBP.AppendLine(cNote.DataAsXML)
         Next
         SBP.AppendLine(vbTab & "</PROJECTNOTES>")
      Catch ex As Exception
         WriteXML = False
         cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
      End Try

   End Function

   ''' <summary>
   ''' Moves each note whose SortOrder is lower than its left neighbour's into that position until a
   ''' pass makes no move. Unlike the location version, SortOrder is not renumbered afterwards, so
   ''' gaps such as 2, 5, 9 remain.
   ''' </summary>
   Public Sub Resort()
      Dim booSorted As Boolean
      Dim I As Integer
      Dim cNote1, cNote2 As clsNote

      Do
         booSorted = True
         For I = 1 To Me.Count - 1
            cNote1 = Me.ByIndex(I)
            cNote2 = Me.ByIndex(I + 1)
            If cNote2.SortOrder < cNote1.SortOrder Then
               booSorted = False
               'It was out of order
               Me.RemoveByID(cNote2.ID)
               If Not Me.Inserted(cNote2, I) Then 'It was out of order
                  ' On a failed reinsertion the note is re-added through AddNote, which also hooks
                  ' Saved again and raises an Added event, and sorting stops.
                  Me.AddNote(cNote2)
                  cLog.AddAction("Error while sorting Notes - could not put " & cNote2.Title & " back.")
                  Exit Sub
               End If
            End If
         Next
      Loop Until booSorted
   End Sub

End Class
