' Manages the project's characters: lookup, adding and removal, reading and writing the CHARACTERS
' block, and reordering. Adding a character hooks its Saved event, so its saves are re-raised as
' one DidSomething event from the collection; removal unhooks it first. Loading splits the block
' into chunks, builds a clsCharacter from each and adds it through AddChar, so loaded characters
' are hooked as well. Reordering moves characters by remove-and-insert on the base collection's
' 1-based indexes until the order holds, then renumbers SortOrder from 1.
Option Strict On
Option Explicit On

Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals
Imports LibLorbeto.XMLClasses

Public Class clsCharacters
    Inherits clsGenericBase(Of clsCharacter)

    '================================================================================
    'Variables
    '================================================================================
    Private cXml As New XMLClasses.clsXml
    '================================================================================
    'Objects
    '================================================================================

    '================================================================================
    'Events
    '================================================================================
    Public Event DidSomething(DidWhat As eDidWhat, ToWhat As eRecord, ID As Integer)

    '================================================================================
    'Methods
    '================================================================================
    Public Function CharByID(ID As Integer) As clsCharacter
        CharByID = MyBase.ByID(ID)
    End Function
    Public Function CharByIndex(Index As Integer) As clsCharacter
        CharByIndex = MyBase.ByIndex(Index)
    End Function

    ''' <summary>
    ''' The Saved handler is attached and AddedToProject set only when the base accepts the
    ''' character, so a rejected one stays unhooked and unmarked.
    ''' </summary>
    Public Function AddChar(ByRef Character As clsCharacter) As Boolean
        If MyBase.Added(Character) Then
            AddHandler Character.Saved, AddressOf Handle_DidSomething
            Character.AddedToProject = True
            AddChar = True
        Else
            AddChar = False
        End If
    End Function

    ''' <summary>
    ''' Checking the ID first lets CharByID return a character to unhook, and the handler is removed
    ''' before the record leaves the collection. An unknown ID is only logged.
    ''' </summary>
    Public Sub RemoveCharByID(ID As Integer)
        If MyBase.IDUsed(ID) Then
            RemoveHandler CharByID(ID).Saved, AddressOf Handle_DidSomething
            MyBase.RemoveByID(ID)
        Else
            cLog.AddAction("Tried to remove character ID " & CStr(ID) & " but it's not in the project.")
        End If
    End Sub
    ''' <summary>
    ''' There is no range check: a bad index surfaces as an exception from the lookup, which is
    ''' logged, and nothing is removed.
    ''' </summary>
    Public Sub RemoveCharByIndex(Index As Integer)
        Try
            RemoveHandler CharByIndex(Index).Saved, AddressOf Handle_DidSomething
            MyBase.RemoveByIndex(Index)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    ''' <summary>
    ''' Emits characters in collection order, not colIDS order, testing membership with each ID's
    ''' string form. Returns an empty string if an exception is logged.
    ''' </summary>
    Public Function SelectedCharsAsXML(colIDS As clsCollection(Of Integer)) As String
        SelectedCharsAsXML = ""
        Dim SBP As New System.Text.StringBuilder

        Try
            SBP.AppendLine(vbTab & "<CHARACTERS>")
            For Each cCharacter As clsCharacter In MyBase.colObjects
                If colIDS.Contains(CStr(cCharacter.ID)) Then
                    SBP.AppendLine(cCharacter.DataAsXML)
                End If
            Next
            SBP.AppendLine(vbTab & "</CHARACTERS>")
            SelectedCharsAsXML = SBP.ToString
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try

    End Function
    ''' <summary>
    ''' Appends to the caller's builder; after an exception, text already appended stays in SBP and
    ''' False is returned.
    ''' </summary>
    Public Function WriteXML(ByRef SBP As System.Text.StringBuilder) As Boolean
        Dim ThisChar As clsCharacter

        Try
            WriteXML = True

            SBP.AppendLine(vbTab & "<CHARACTERS>")
            For Each ThisChar In MyBase.colObjects
                SBP.AppendLine(ThisChar.DataAsXML)
            Next
            SBP.AppendLine(vbTab & "</CHARACTERS>")
        Catch ex As Exception
            WriteXML = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    Public Function CreateFromXML(XMLData As String) As Boolean
        MyBase.Clear()
        CreateFromXML = UpdateFromXML(XMLData, False, False)
    End Function
    ''' <summary>
    ''' Adds the characters in XMLData to whatever the collection already holds. CreateFromXML
    ''' empties it first.
    ''' </summary>
    Public Function UpdateFromXML(XMLData As String, ResetID As Boolean, TriggerSaveEvent As Boolean) As Boolean
        Dim ThisChar As clsCharacter
        Dim ChunkArray() As String
        Dim Chunk As Integer

        UpdateFromXML = True

        Try
            ReDim ChunkArray(1)
            cXml.ExtractXMLArray(XMLData, "<CHARACTERS>", "</CHARACTERS>", "</CHARACTER>", ChunkArray)

            For Chunk = 0 To ChunkArray.Length - 1
                ' Only chunks containing a character opening tag, found in text comparison mode,
                ' become records.
                If CompatStd.Instr(1, ChunkArray(Chunk), "<Character>", CompatStd.CompareMethod.Text) > 0 Then
                    ThisChar = New clsCharacter
                    ThisChar.CreateFromXML(ChunkArray(Chunk))

                    ' A character stored without a sort order takes its 1-based chunk position, so
                    ' the third chunk gets 3.
                    If ThisChar.SortOrder = 0 Then
                        ThisChar.SortOrder = (Chunk + 1)
                    End If
                    ' Importing as new zeroes the ID and places the character after everything
                    ' present. With 4 characters loaded, two imports get SortOrder 5 then 6,
                    ' because Count grows after each add.
                    If ResetID Then
                        ThisChar.ID = 0
                        ThisChar.SortOrder = (MyBase.Count + 1)
                    End If
                    ' The first failed add stops the load and returns False; characters added
                    ' before it stay in the collection.
                    If Not AddChar(ThisChar) Then
                        cLog.AddAction("Unable to add character " & ThisChar.Title & " to project.")
                        UpdateFromXML = False
                        Exit Function
                    End If
                    If TriggerSaveEvent Then ThisChar.TriggerSaveEvent()
                End If
            Next
            ChunkArray = Nothing

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            UpdateFromXML = False
        End Try
    End Function

    ''' <summary>
    ''' Each pass compares adjacent pairs. A character with a lower SortOrder than its predecessor
    ''' is removed and reinserted at the predecessor's index, swapping the two, and passes repeat
    ''' until one moves nothing. Example: orders 3,1,2 become 1,3,2 then 1,2,3 in the first pass,
    ''' the second pass confirms the order, and gaps are closed by the renumbering.
    ''' </summary>
    Public Function Resort() As Boolean
        Dim cChar1 As clsCharacter
        Dim cChar2 As clsCharacter
        Dim OK As Boolean
        Dim I As Integer
        Dim ThisChar As clsCharacter

        Try
            If MyBase.Count <= 1 Then
                Resort = True
                Exit Function
            End If

            Do
                OK = True
                For I = 1 To MyBase.Count - 1
                    cChar1 = MyBase.ByIndex(I)
                    cChar2 = MyBase.ByIndex(I + 1)
                    If cChar2.SortOrder < cChar1.SortOrder Then
                        OK = False
                        MyBase.RemoveByID(cChar2.ID)
                        ' If reinsertion fails, the character is appended so it is not lost, and
                        ' the method exits returning False with the order unfinished.
                        If Not MyBase.Inserted(cChar2, I) Then
                            MyBase.Added(cChar2)
                            cLog.AddAction("Error while sorting characters - could not put " & cChar2.Title & " back.")
                            Exit Function
                        End If
                    End If
                Next I
            Loop Until OK
            I = 0
            For Each ThisChar In MyBase.colObjects
                I = I + 1
                ThisChar.SortOrder = I
            Next
            Resort = True
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' The character's Saved event supplies only the ID; the record kind and action are added here.
    ''' </summary>
    Private Sub Handle_DidSomething(ID As Integer)
        RaiseEvent DidSomething(eDidWhat.Saved, eRecord.eCharacter, ID)
    End Sub
    ''' <summary>
    ''' Orders major characters first and minor ones after, each group alphabetical. After the title
    ''' sort numbers everyone 1..n, each minor character gets Count+1 added, lifting it above every
    ''' major one while keeping its relative order. Resort then reorders and renumbers. Example with
    ''' Count 3: A(minor)=1, B(major)=2, C(minor)=3 become 5, 2, 7, giving B, A, C numbered 1, 2, 3.
    ''' </summary>
    Public Function AlphaSortMajorMinor() As Boolean
        Dim cCharacter As clsCharacter
        Dim MaxSortOrder As Integer

        AlphaSortMajorMinor = False

        Try
            If MyBase.Count <= 1 Then
                AlphaSortMajorMinor = True
                Exit Function
            End If

            If AlphaSortHidden() Then
                MaxSortOrder = (MyBase.Count + 1)
                For Each cCharacter In MyBase.colObjects
                    If Not cCharacter.Major Then
                        cCharacter.SortOrder += MaxSortOrder
                    End If
                Next
                Resort()
                AlphaSortMajorMinor = True
            End If

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
    ''' <summary>
    ''' Uses the same pass-and-swap loop as Resort but compares Title, then numbers SortOrder 1..n.
    ''' Returns False, with the order only partly sorted, if a character cannot be reinserted.
    ''' </summary>
    Private Function AlphaSortHidden() As Boolean
        Dim cChar1 As clsCharacter
        Dim cChar2 As clsCharacter
        Dim OK As Boolean
        Dim I As Integer
        Dim ThisChar As clsCharacter

        Try
            Do
                OK = True
                For I = 1 To MyBase.Count - 1
                    cChar1 = MyBase.ByIndex(I)
                    cChar2 = MyBase.ByIndex(I + 1)
                    If cChar2.Title < cChar1.Title Then
                        OK = False
                        MyBase.RemoveByID(cChar2.ID)
                        If Not MyBase.Inserted(cChar2, I) Then
                            MyBase.Added(cChar2)
                            cLog.AddAction("Error while sorting characters - could not put " & cChar2.Title & " back.")
                            Exit Function
                        End If
                    End If
                Next I
            Loop Until OK
            I = 0
            For Each ThisChar In MyBase.colObjects
                I = I + 1
                ThisChar.SortOrder = I
            Next
            AlphaSortHidden = True
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    '================================================================================
    'Properties
    '================================================================================
    Public ReadOnly Property colChars() As clsCollection(Of clsCharacter)
        Get
            colChars = MyBase.colObjects
        End Get
    End Property
End Class
