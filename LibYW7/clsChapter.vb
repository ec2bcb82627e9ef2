' Holds one chapter's ordered list of scene IDs and its chapter-level settings, and turns them to
' and from a tab-indented CHAPTER XML block. Scene placement goes through SceneIndex, which gives
' 1-based positions or -1, and through the before/after insert methods, which fall back to
' appending at the end. Most changes raise DidSomething with the chapter's own ID, so a listener
' can react to any edit. Clear and CreateFromXML write the backing fields directly and raise no
' event. CreateNewScene has the project create the scene, then moves it within SceneIDs when a
' neighbour is given.
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals
Imports LibLorbeto.XMLClasses

Public Class clsChapter
    Inherits clsBase

    ''' <summary>
    ''' Scene IDs in reading order, keyed by the string form of the ID; the loops in this class
    ''' index it from 1 to Count.
    ''' </summary>
    Public SceneIDs As New clsCollection(Of Integer)
    Public Const ObjectName As String = "Chapter"
    ''' <summary>
    ''' Set through the Type property so a change event is raised; Clear and CreateFromXML assign it
    ''' directly.
    ''' </summary>
    Private mvarType As ChapterOrSceneType
    Private mvarSectionStart As Boolean
    ''' <summary>
    ''' Set to True by clsChapters once the chapter has been added to or inserted into its
    ''' collection.
    ''' </summary>
    Public AddedToProject As Boolean
    Public ProgressiveCount As Integer
    ''' <summary>
    ''' Kept in the base field store under the "IsTrash" key rather than in a field of this class.
    ''' </summary>
    Public Property IsTrash As Boolean
        Get
            Return cFields.Bool("IsTrash")
        End Get
        Set(value As Boolean)
            cFields.Bool("IsTrash") = value
        End Set
    End Property

    Public Property SuppressChapterBreak As Boolean
        Get
            Return Bools(ChapterFieldNames.SuppressChapterBreak)
        End Get
        Set(value As Boolean)
            Bools(ChapterFieldNames.SuppressChapterBreak) = value
        End Set
    End Property

    Public Property SuppressChapterTitle As Boolean
        Get
            Return Bools(ChapterFieldNames.SuppressChapterTitle)
        End Get
        Set(value As Boolean)
            Bools(ChapterFieldNames.SuppressChapterTitle) = value
        End Set
    End Property

    ''' <summary>
    ''' A used chapter of normal type: the one the exports write.
    ''' </summary>
    Public Function RegularChapter() As Boolean
        Return Not Unused And Type = ChapterOrSceneType.Normal
    End Function

    ''' <summary>
    ''' Raised with this chapter's ID after Type, SectionStart or the scene list changes;
    ''' clsChapters passes it on to its own listeners.
    ''' </summary>
    Public Event DidSomething(DidWhat As eDidWhat, ToWhat As eRecord, ID As Integer)

    Public Property Type As ChapterOrSceneType
        Get
            Return mvarType
        End Get
        Set(value As ChapterOrSceneType)
            mvarType = value
            RaiseEvent DidSomething(eDidWhat.Changed, eRecord.eChapter, mvarID)
        End Set
    End Property

    ''' <summary>
    ''' Keeps the scene's position. With scenes 4,7,9, changing 7 to 12 adds 12 before index 2,
    ''' giving 4,12,7,9, then removes "7", leaving 4,12,9. An unknown OldID is logged and gives
    ''' False.
    ''' </summary>
    Public Function ChangeSceneID(ByVal OldID As Integer, ByVal NewID As Integer) As Boolean
        If SceneIDs.Contains(OldID) Then
            SceneIDs.Add(NewID, CStr(NewID), SceneIndex(OldID))
            SceneIDs.Remove(CStr(OldID))
            ChangeSceneID = True
            RaiseEvent DidSomething(eDidWhat.Changed, eRecord.eChapter, mvarID)
        Else
            ChangeSceneID = False
            cLog.AddAction("Tried to change scene id from " & OldID & " to " & NewID & " in chapter " & ID & " but oldID unknown.", System.Reflection.MethodBase.GetCurrentMethod)
        End If
    End Function

    Public ReadOnly Property SceneCount As Integer
        Get

            SceneCount = SceneIDs.Count
        End Get
    End Property

    Public Property SectionStart As Boolean
        Get
            SectionStart = mvarSectionStart
        End Get
        Set(value As Boolean)
            mvarSectionStart = value
            RaiseEvent DidSomething(eDidWhat.Changed, eRecord.eChapter, mvarID)
        End Set
    End Property

    ''' <summary>
    ''' Default property, so chapter(2) gives the second scene ID; an index the collection rejects
    ''' gives -1 instead of an exception.
    ''' </summary>
    Default Public ReadOnly Property SceneIDByIndex(ByVal Index As Integer) As Integer
        Get
            Try
                SceneIDByIndex = SceneIDs(Index)
            Catch e As Exception
                SceneIDByIndex = -1
            End Try
        End Get
    End Property

    ''' <summary>
    ''' A scene already in the chapter is ignored and raises no event.
    ''' </summary>
    Public Sub AddSceneID(ByVal ScID As Integer)
        Dim key As String
        key = CStr(ScID)
        If Not SceneIDs.Contains(key) Then
            SceneIDs.Add(ScID, key)
            RaiseEvent DidSomething(eDidWhat.Changed, eRecord.eChapter, mvarID)
        End If
    End Sub

    ''' <summary>
    ''' Every case-sensitive "Chapter" in the title becomes "Ch", e.g. "Chapter 3" gives "Ch 3".
    ''' </summary>
    Public Function ShortTitle() As String
        ShortTitle = Title.Replace(ObjectName, "Ch")
    End Function

    ''' <summary>
    ''' Unlike RemoveAllScenes, this raises no DidSomething event.
    ''' </summary>
    Public Sub ClearScenes()
        SceneIDs.Clear()
    End Sub

    ''' <summary>
    ''' If BeforeScID is not in this chapter, SceneIndex gives -1 and that value is passed on
    ''' unchanged, so the scene is appended.
    ''' </summary>
    Public Sub InsertSceneBeforeID(ByVal ScID As Integer, ByVal BeforeScID As Integer)
        Dim BeforeSceneIndex As Integer

        BeforeSceneIndex = SceneIndex(BeforeScID)
        InsertSceneIDBeforeIndex(ScID, BeforeSceneIndex)
    End Sub

    Public Sub InsertSceneIDBeforeIndex(ByVal ScID As Integer, ByVal BeforeSceneIndex As Integer)
        Dim key As String

        Try
            key = CStr(ScID)
            ' A duplicate ID is logged and nothing changes, so a scene never appears twice through
            ' this path.
            If SceneIDs.Contains(key) Then
                cLog.AddAction("Tried to add sceneid " & key & " to chapter " & ID & " but it's already there!")
                Exit Sub
            End If

            ' An index of 0 or less, or one beyond SceneCount, appends at the end. With 3 scenes,
            ' index 5 puts the new scene in position 4.
            If SceneCount = 0 Or BeforeSceneIndex <= 0 Then
                SceneIDs.Add(ScID, key)
            ElseIf BeforeSceneIndex <= SceneCount Then
                SceneIDs.Add(ScID, key, BeforeSceneIndex)
            Else
                SceneIDs.Add(ScID, key)
            End If

            RaiseEvent DidSomething(eDidWhat.Changed, eRecord.eChapter, mvarID)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub

    Public Sub AppendSceneAfterID(ByRef ScID As Integer, ByVal AfterID As Integer)
        Dim AfterSceneIndex As Integer

        AfterSceneIndex = SceneIndex(AfterID)
        AppendSceneIDAfterIndex(ScID, AfterSceneIndex)
    End Sub

    ''' <summary>
    ''' ScID's key is its string form. An index of 0, or one past SceneCount, appends at the end;
    ''' otherwise the ID goes right after that position. Any exception is caught and logged.
    ''' </summary>
    Public Sub AppendSceneIDAfterIndex(ByRef ScID As Integer, ByVal AfterSceneIndex As Integer)
        Dim key As String

        Try
            key = CStr(ScID)
            If SceneCount = 0 Or AfterSceneIndex = 0 Then
                SceneIDs.Add(ScID, key)
            ElseIf AfterSceneIndex <= SceneCount Then
                SceneIDs.Add(ScID, key, , AfterSceneIndex)
            Else
                SceneIDs.Add(ScID, key)
            End If

            RaiseEvent DidSomething(eDidWhat.Changed, eRecord.eChapter, mvarID)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub


    Public Sub RemoveSceneByID(ByVal ScID As Integer)
        Dim key As String
        key = CStr(ScID)
        If SceneIDs.Contains(key) Then
            SceneIDs.Remove(key)
            RaiseEvent DidSomething(eDidWhat.Changed, eRecord.eChapter, mvarID)
        End If
    End Sub

    Public Function ContainsSceneID(ByVal ScID As Integer) As Boolean
        Dim key As String

        key = CStr(ScID)
        Return SceneIDs.Contains(key)
    End Function

    ''' <summary>
    ''' Resets to an empty normal chapter without raising DidSomething; CreateFromXML relies on this
    ''' before parsing.
    ''' </summary>
    Public Overloads Sub Clear()
        BaseClear()
        mvarType = ChapterTypes.ChapterNormal
        mvarSectionStart = False

        SceneIDs.Clear()
    End Sub

    ''' <summary>
    ''' Linear search from position 1; gives the first matching position, or -1 when the ID is
    ''' absent or the chapter has no scenes.
    ''' </summary>
    Public Function SceneIndex(ByVal ScID As Integer) As Integer
        Dim CurIndex As Integer

        SceneIndex = -1
        For CurIndex = 1 To SceneCount
            If SceneIDs(CurIndex) = ScID Then
                SceneIndex = CurIndex
                Exit For
            End If
        Next CurIndex
    End Function

    ''' <summary>
    ''' SectionStart is written only when True, Type is always written, and the Scenes element only
    ''' when there is at least one scene. On an exception the error is logged and "" is returned.
    ''' </summary>
    Public Function DataAsXML() As String
        Dim SBP As New System.Text.StringBuilder
        Dim CurIndex As Integer
        Dim CurSceneID As Integer
        Dim XMLData As String
        Dim Indent As String

        DataAsXML = ""
        Try
            Indent = vbTab & vbTab
            SBP.AppendLine(vbTab & "<CHAPTER>")
            SBP.Append(BaseDataAsXML())

            If mvarSectionStart Then
                XMLData = Indent & cXml.EncloseBool(mvarSectionStart, "<SectionStart>", "</SectionStart>")
                SBP.AppendLine(XMLData)
            End If
            XMLData = Indent & cXml.EncloseInt(mvarType, "<Type>", "</Type>")
            SBP.AppendLine(XMLData)

            If SceneIDs.Count > 0 Then
                XMLData = Indent & "<Scenes>"
                SBP.AppendLine(XMLData)
                For CurIndex = 1 To SceneIDs.Count
                    CurSceneID = SceneIDs(CurIndex)
                    XMLData = Indent & vbTab & cXml.EncloseInt(CurSceneID, "<ScID>", "</ScID>")
                    SBP.AppendLine(XMLData)
                Next CurIndex
                XMLData = Indent & "</Scenes>"
                SBP.AppendLine(XMLData)
            End If

            SBP.AppendLine(vbTab & "</CHAPTER>")
            DataAsXML = SBP.ToString
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Gives True only when the base fields parse and no exception follows; any exception is
    ''' swallowed and the result stays False.
    ''' </summary>
    Public Function CreateFromXML(ByVal XMLData As String) As Boolean
        Try
            ' Clears old scenes and settings first, so a chapter object reused for parsing keeps
            ' nothing from before.
            Clear()

            If BaseCreateFromXML(XMLData) Then
                mvarType = cXml.ExtractInt(XMLData, "<Type>", "</Type>")
                mvarSectionStart = cXml.ExtractBool(XMLData, "<SectionStart>", "</SectionStart>")
                Dim ScenesList As String() = New String(1) {}
                Dim i As Integer
                Dim NewSceneID As Integer
                ' Tags are given in upper case while DataAsXML writes "<Scenes>" and "<ScID>"; the
                ' IgnoreCase test below shows matching is done without regard to case.
                If cXml.ExtractXMLArray(XMLData, "<SCENES>", "</SCENES>", "</SCID>", ScenesList) Then
                    For i = 0 To ScenesList.Length - 1
                        If ScenesList(i).IndexOf("<SCID>", 0, IgnoreCase) >= 0 Then
                            NewSceneID = cXml.ExtractInt(ScenesList(i), "<SCID>", "</SCID>")
                            ' Only positive IDs are kept, so a zero or negative ScID in the data
                            ' is dropped.
                            If NewSceneID > 0 Then SceneIDs.Add(NewSceneID, NewSceneID)
                        End If
                    Next
                End If

                CreateFromXML = True
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' The optional IDs default to 0, so a value above 0 means a neighbour was given, and
    ''' InsertBeforeScID wins if both are set.
    ''' </summary>
    Public Function CreateNewScene(ByRef cProject As clsProject, Optional InsertBeforeScID As Integer = Nothing, Optional InsertAfterScID As Integer = Nothing) As Integer
        Dim scID As Integer
        Dim idx As Integer
        Try
            scID = -1

            scID = cProject.AddNewScene(Me.mvarID)

            ' idx is read before the new ID is removed. With 4,7,9 and new scene 12 placed at the
            ' end, inserting before 7 gives idx 2, then 4,7,9, then 4,12,7,9.
            If InsertBeforeScID > 0 Then
                idx = Me.SceneIndex(InsertBeforeScID)
                If idx > 0 Then
                    'move scene before this one
                    Me.RemoveSceneByID(scID)
                    Me.InsertSceneIDBeforeIndex(scID, idx)
                    ' Saved only when the scene was actually moved; DidSomething below is raised
                    ' either way.
                    Me.Save()
                End If
            ElseIf InsertAfterScID > 0 Then
                idx = Me.SceneIndex(InsertAfterScID)
                If idx > 0 Then
                    'move scene after this one
                    Me.RemoveSceneByID(scID)
                    Me.AppendSceneIDAfterIndex(scID, idx)
                    Me.Save()
                End If
            End If

            RaiseEvent DidSomething(eDidWhat.Changed, eRecord.eChapter, mvarID)
            Return scID
        Catch ex As Exception
            ' Errors from the project or the moves reach the caller rather than being logged here.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Each scene gets a "Scene: n" line and its description, with two blank lines between scenes
    ''' but none after the last. Scenes are fetched from the project by this chapter's ID and
    ''' 1-based position.
    ''' </summary>
    Public Function MakeSceneSummary(ByVal cProject As clsProject) As String
        Dim SBP As New System.Text.StringBuilder
        Dim j As Integer
        Dim chScene As clsScene

        For j = 1 To SceneCount
            SBP.AppendLine("Scene: " & j)
            chScene = cProject.SceneByChIDAndIndex(mvarID, j)
            SBP.AppendLine(chScene.DescText)
            If j < SceneCount Then
                SBP.AppendLine()
                SBP.AppendLine()
            End If
        Next
        Return SBP.ToString
    End Function

    ''' <summary>
    ''' Same as ClearScenes but raises DidSomething, so listeners learn that the chapter is now
    ''' empty.
    ''' </summary>
    Public Sub RemoveAllScenes()
        SceneIDs.Clear()
        RaiseEvent DidSomething(eDidWhat.Changed, eRecord.eChapter, mvarID)
    End Sub
End Class
