' Keeps the project's chapters in order in a generic keyed collection and relays their events.
' Every add or insert attaches handlers for each chapter's Saved and DidSomething events, and
' every removal detaches them first. The handlers re-raise both events as this collection's own
' DidSomething. XML output wraps each chapter's DataAsXML in a CHAPTERS block. Parsing splits that
' block into CHAPTER pieces and adds each one in turn. Resort reorders the chapters by SortOrder,
' then renumbers them.
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals
Imports LibLorbeto.XMLClasses
Imports System.Text

Public Class clsChapters
    Inherits clsGenericBase(Of clsChapter)

    Public Event DidSomething(DidWhat As eDidWhat, ToWhat As eRecord, ID As Integer)
    ''' <summary>
    ''' This collection's own XML helper, used to split a CHAPTERS block into single-chapter pieces.
    ''' </summary>
    Private cXml As New clsXml

    ''' <summary>
    ''' Handlers are detached before removal so the removed chapter stops sending events here. Any
    ''' error, such as a bad index, is swallowed.
    ''' </summary>
    Public Sub RemoveChapterByIndex(ByVal Index As Integer)
        Try
            RemoveHandler ChapterByIndex(Index).Saved, AddressOf Handle_Saved
            RemoveHandler ChapterByIndex(Index).DidSomething, AddressOf Handle_DidSomething
            MyBase.RemoveByIndex(Index)
        Catch
        End Try
    End Sub

    Public Function ChapterID(ByVal Index As Integer) As Integer
        Return MyBase.IDFromIndex(Index)
    End Function

    Public Shadows Function ChapterByID(ByVal ID As Integer) As clsChapter
        Return MyBase.ByID(ID)
    End Function

    Public Shadows Function ChapterByIndex(ByVal Index As Integer) As clsChapter
        Return MyBase.ByIndex(Index)
    End Function

    ''' <summary>
    ''' Only a chapter the base collection accepts gets wired to Handle_Saved and
    ''' Handle_DidSomething and marked AddedToProject.
    ''' </summary>
    Public Function AddChapter(ByRef Chapter As clsChapter) As Boolean
        If MyBase.Added(Chapter) Then
            AddHandler Chapter.Saved, AddressOf Handle_Saved
            AddHandler Chapter.DidSomething, AddressOf Handle_DidSomething
            Chapter.AddedToProject = True
            AddChapter = True
        Else
            AddChapter = False
        End If
    End Function

    ''' <summary>
    ''' colIDS is looked up by string keys, and output follows this collection's order, not colIDS
    ''' order. On an error the result is "".
    ''' </summary>
    Public Function SelectedChaptersAsXML(colIDS As clsCollection(Of Integer)) As String
        Dim SBP As New StringBuilder
        SelectedChaptersAsXML = ""
        Try
            SBP.AppendLine(vbTab & "<CHAPTERS>")

            For Each Chapter As clsChapter In MyBase.colObjects
                If colIDS.Contains(CStr(Chapter.ID)) Then
                    SBP.AppendLine(Chapter.DataAsXML)
                End If
            Next
            SBP.AppendLine(vbTab & "</CHAPTERS>")
            SelectedChaptersAsXML = SBP.ToString
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Appends to the caller's builder; if a chapter fails part-way, the builder keeps what was
    ''' written before the failure and the result is False.
    ''' </summary>
    Public Function WriteXML(ByRef SBP As StringBuilder) As Boolean
        Dim CurChapter As clsChapter

        Try
            WriteXML = True
            SBP.AppendLine(vbTab & "<CHAPTERS>")

            For Each CurChapter In MyBase.colObjects
                SBP.AppendLine(CurChapter.DataAsXML)
            Next
            SBP.AppendLine(vbTab & "</CHAPTERS>")
        Catch ex As Exception
            WriteXML = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Empties the collection first, so the XML replaces the current chapters rather than adding to
    ''' them.
    ''' </summary>
    Public Function CreateFromXML(ByVal XMLData As String) As Boolean
        MyBase.Clear()
        Return UpdateFromXML(XMLData)
    End Function

    ''' <summary>
    ''' Adds to the chapters already present. One chapter that cannot be added makes the result
    ''' False, but the rest are still processed.
    ''' </summary>
    Public Function UpdateFromXML(ByVal XMLData As String) As Boolean
        Dim i As Integer
        UpdateFromXML = True

        Try
            Dim ChapsArray As String() = New String(1) {}
            cXml.ExtractXMLArray(XMLData, "<CHAPTERS>", "</CHAPTERS>", "</CHAPTER>", ChapsArray)

            Dim NewChapter As clsChapter
            For i = 0 To ChapsArray.Length - 1
                ' Only pieces containing an opening CHAPTER tag, compared without regard to case,
                ' become chapters.
                If ChapsArray(i).IndexOf("<CHAPTER>", 0, IgnoreCase) >= 0 Then
                    NewChapter = New clsChapter
                    NewChapter.CreateFromXML(ChapsArray(i))
                    ' A chapter without a positive SortOrder takes its 1-based place in the array,
                    ' e.g. the third piece gets 3.
                    If NewChapter.SortOrder <= 0 Then
                        NewChapter.SortOrder = i + 1
                    End If

                    If Not AddChapter(NewChapter) Then
                        cLog.AddAction("Unable to add chapter " & NewChapter.Title & " to project.")
                        UpdateFromXML = False
                    End If
                End If
            Next

            ChapsArray = Nothing
        Catch ex As Exception
            UpdateFromXML = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Unknown IDs are logged and nothing is removed; known ones lose their handlers before
    ''' removal, as in RemoveChapterByIndex.
    ''' </summary>
    Public Shadows Sub RemoveChapterByID(ByVal ID As Integer)
        If MyBase.IDUsed(ID) Then
            RemoveHandler ChapterByID(ID).Saved, AddressOf Handle_Saved
            RemoveHandler ChapterByID(ID).DidSomething, AddressOf Handle_DidSomething

            MyBase.RemoveByID(ID)
        Else
            cLog.AddAction("Tried to remove chapter ID " & ID & " but it's not in the project.")
        End If
    End Sub

    Public Function ChapterIndex(ByVal ChID As Integer) As Integer
        ChapterIndex = MyBase.IndexFromID(ChID)
    End Function

    ''' <summary>
    ''' Wires events and sets AddedToProject only when the base accepts the insert, as AddChapter
    ''' does.
    ''' </summary>
    Public Function InsertChapterBefore(ByRef Chapter As clsChapter, ByVal BeforeIndex As Integer) As Boolean
        If MyBase.Inserted(Chapter, BeforeIndex) Then
            AddHandler Chapter.Saved, AddressOf Handle_Saved
            AddHandler Chapter.DidSomething, AddressOf Handle_DidSomething
            Chapter.AddedToProject = True
            InsertChapterBefore = True
        Else
            InsertChapterBefore = False
        End If
    End Function

    Public Function InsertChapterAfter(ByRef Chapter As clsChapter, ByVal AfterIndex As Integer) As Boolean
        If MyBase.InsertedAfter(Chapter, AfterIndex) Then
            AddHandler Chapter.Saved, AddressOf Handle_Saved
            AddHandler Chapter.DidSomething, AddressOf Handle_DidSomething
            Chapter.AddedToProject = True
            InsertChapterAfter = True
        Else
            InsertChapterAfter = False
        End If
    End Function

    ''' <summary>
    ''' Each pass moves a chapter one place left when its SortOrder is lower than its neighbour's,
    ''' and passes repeat until none moves. Orders 3,1,2 become 1,3,2 and then 1,2,3 in the first
    ''' pass. Equal values keep their current order. If a reinsert fails, the chapter is re-added at
    ''' the end and the method exits without renumbering.
    ''' </summary>
    Public Sub Resort()
        Dim AllOK As Boolean
        Dim chapter1 As clsChapter
        Dim chapter2 As clsChapter
        Dim i As Integer
        Dim newsort As Integer

        Do
            AllOK = True
            For i = 1 To MyBase.Count - 1
                chapter1 = MyBase.ByIndex(i)
                chapter2 = MyBase.ByIndex(i + 1)

                If chapter2.SortOrder < chapter1.SortOrder Then
                    'flipflop
                    AllOK = False
                    ' The base methods are used directly, so the event handlers on the chapter
                    ' object stay attached through the move.
                    MyBase.RemoveByID(chapter2.ID)
                    If Not MyBase.Inserted(chapter2, i) Then
                        'darn!
                        MyBase.Added(chapter2)
                        cLog.AddAction("Error while sorting Chapters - could not put " & chapter2.Title & " back.")
                        Exit Sub
                    End If
                End If
            Next
        Loop While Not AllOK

        'Now...give each Chapter a nice
        'neat sort order.
        newsort = 0
        ' Renumbering from 1 removes gaps and duplicates, e.g. 5,5,10 becomes 1,2,3.
        For Each chapter1 In MyBase.colObjects
            newsort += 1
            chapter1.SortOrder = newsort
        Next
    End Sub

    ''' <summary>
    ''' Saved carries only the ID, so it is relayed as a Saved action on a chapter record.
    ''' </summary>
    Private Sub Handle_Saved(ByVal ID As Integer)
        RaiseEvent DidSomething(eDidWhat.Saved, eRecord.eChapter, ID)
    End Sub

    Private Sub Handle_DidSomething(ByVal DidWhat As eDidWhat, ByVal ToWhat As eRecord, ByVal ID As Integer)
        RaiseEvent DidSomething(DidWhat, ToWhat, ID)
    End Sub
End Class
