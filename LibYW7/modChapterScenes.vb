' Keeps a chapter's ordered scene list and each scene's owning chapter in step. The list is keyed
' by the scene ID as a string and indexed from 1. Changes to the list are reported through
' P.NotifyChanged. Adding a scene also copies a special chapter type onto it. CreateNewScene
' builds on these helpers: it creates a scene, then moves it next to an anchor scene by removing
' it and inserting it again.
Imports System.Text
Imports LibLorbeto
Imports LibLorbeto.Globals.modGlobals

Public Module modChapterScenes

    ''' <summary>
    ''' Drops the ID from this chapter's list and points the scene at the trash chapter. It does not
    ''' add the ID to the trash chapter's own list. It returns False and changes nothing if the ID
    ''' was not in the list.
    ''' </summary>
    Public Function RemoveSceneFromChapter(P As clsProject, cCh As clsChapter, ScID As Integer) As Boolean
        Dim strScID As String
        Dim Sc As clsScene

        strScID = ScID.ToString
        ' Membership is tested by string key, so ScID 42 is looked up as "42", the same key the
        ' Add calls store.
        If cCh.SceneIDs.Contains(strScID) Then
            cCh.SceneIDs.Remove(strScID)
            Sc = P.SceneByID(ScID)
            Sc.BelongsToChID = P.TrashChapter.ID
            P.NotifyChanged(eRecord.eChapter, cCh.ID)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Add the ScID to the Chapter's SceneList, IF the Scene is NOT already in the chapters's scenelist.
    ''' </summary>
    ''' <param name="P"></param>
    ''' <param name="cCh"></param>
    ''' <param name="ScID"></param>
    ''' <returns>TRUE - Function is succesful. Scene that was adding to chapter is now in the chapter</returns>
    '''   <returns>FALSE - Scene WAS NOT added to chapter because it was ALREADY in the chapter.</returns>
    Public Function AddSceneToChapter(P As clsProject, cCh As clsChapter, ScID As Integer) As Boolean

        Dim strScID As String

        strScID = ScID.ToString
        Try
            If cCh.SceneIDs.Contains(strScID) Then
                Return False
            Else
                ' add sceneid to collection
                If cCh.SceneIDs.Add(ScID, strScID, Nothing, Nothing) Then
                    ' Change scene's BelongsToId value
                    SetBelongsTo(P, cCh.ID, ScID)
                    ' Set scene's type to be the same as the chapter's
                    SetSceneToParentType(P, cCh.ID, ScID)
                    ' The owner and the type are set before listeners are told, so handlers see
                    ' the scene already updated.
                    P.NotifyChanged(eRecord.eChapter, cCh.ID)
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            ' An exception gives the same False as a duplicate ID, so callers cannot tell the two
            ' cases apart.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets only the scene's owner field and leaves every chapter list alone. It returns False if
    ''' the lookup or the assignment throws.
    ''' </summary>
    Public Function SetBelongsTo(P As clsProject, ChID As Integer, ScID As Integer) As Boolean

        Try
            ' Change scene's BelongsToId value
            P.SceneByID(ScID).BelongsToChID = ChID
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks up both objects by ID and hands them to the object overload.
    ''' </summary>
    Public Function SetSceneToParentType(P As clsProject, ChID As Integer, ScID As Integer) As Boolean

        Dim cCh As clsChapter
        Dim cSc As clsScene
        cCh = P.ChapterByID(ChID)
        cSc = P.SceneByID(ScID)
        Return SetSceneToParentType(P, cCh, cSc)

    End Function

    Public Function SetSceneToParentType(P As clsProject, cCh As clsChapter, Scene As clsScene) As Boolean
        If Not cCh.Type = ChapterOrSceneType.Normal Then
            If Scene.Type = ChapterOrSceneType.Normal Then
                Scene.Type = cCh.Type
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Walks every chapter's scene list by 1-based position and applies the parent-type rule to
    ''' each scene.
    ''' </summary>
    Public Sub UpdateAllTypes(P As clsProject)

        For Each ch As clsChapter In P.Chapters
            For cnt As Integer = 1 To ch.SceneCount
                Dim cS As clsScene = P.SceneByID(ch(cnt))
                ' Scenes whose lookup yields an ID of 0 or less are skipped.
                If cS.ID > 0 Then
                    SetSceneToParentType(P, ch.ID, cS.ID)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Rejects and logs an ID that is already present. An empty chapter or index 0 appends. With 3
    ''' scenes, index 2 makes the new scene second, while index 5 appends it as the fourth.
    ''' </summary>
    Public Function InsertSceneIDBeforeIndex(P As clsProject, cCh As clsChapter, ScID As Integer, BeforeSceneIndex As Integer) As Boolean

        Dim strScID As String

        Try
            InsertSceneIDBeforeIndex = False
            strScID = ScID.ToString
            If cCh.SceneIDs.Contains(strScID) Then
                cLog.AddAction("Tried to add sceneid " & strScID & " to chapter " & cCh.ID & " but it's already there!")
                Return False
            End If
            ' add sceneid to collection according to BeforeSceneIndex
            If (cCh.SceneCount = 0) Or (BeforeSceneIndex = 0) Then
                InsertSceneIDBeforeIndex = cCh.SceneIDs.Add(ScID, strScID, Nothing, Nothing)
            Else
                If BeforeSceneIndex <= cCh.SceneCount Then
                    InsertSceneIDBeforeIndex = cCh.SceneIDs.Add(ScID, strScID, BeforeSceneIndex, Nothing)
                Else
                    ' If the BeforeSceneIndex is > the number of scenes now in the collection,
                    ' means we're just appending..
                    InsertSceneIDBeforeIndex = cCh.SceneIDs.Add(ScID, strScID, Nothing, Nothing)
                End If
            End If

            ' Change scene's BelongsToId value
            SetBelongsTo(P, cCh.ID, ScID)

            ' The owner was set whether or not Add succeeded. Listeners are told only on success,
            ' and that path returns the True already held in the function name.
            If InsertSceneIDBeforeIndex Then
                P.NotifyChanged(eRecord.eChapter, cCh.ID)
            Else
                Return False
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' With 3 scenes, AfterSceneIndex 2 places the new ID third, and 0 or anything above 3 appends.
    ''' Unlike the insert variant, it does not test for an existing ID first, and it notifies the
    ''' project whether Add succeeded or not.
    ''' </summary>
    Public Function AppendSceneIDAfterIndex(P As clsProject, cCh As clsChapter, ScID As Integer, AfterSceneIndex As Integer) As Boolean

        Dim strScID As String

        AppendSceneIDAfterIndex = False
        Try

            strScID = ScID.ToString
            ' add sceneid to collection according to AfterSceneIndex
            If (cCh.SceneCount = 0) Or (AfterSceneIndex = 0) Then
                AppendSceneIDAfterIndex = cCh.SceneIDs.Add(ScID, strScID, Nothing, Nothing)
            ElseIf AfterSceneIndex <= cCh.SceneCount Then
                AppendSceneIDAfterIndex = cCh.SceneIDs.Add(ScID, strScID, Nothing, AfterSceneIndex)
            Else
                ' If the AfterSceneIndex is > the number of scenes now in the collection,
                ' means we're just appending..
                AppendSceneIDAfterIndex = cCh.SceneIDs.Add(ScID, strScID, Nothing, Nothing)
            End If

            ' Change scene's BelongsToId value
            SetBelongsTo(P, cCh.ID, ScID)

            P.NotifyChanged(eRecord.eChapter, cCh.ID)
            Return AppendSceneIDAfterIndex
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the new scene ID, or -1 if anything throws. When both anchors are given, only
    ''' InsertBeforeScID is used. An anchor that is not in the chapter leaves the scene wherever
    ''' AddNewScene put it.
    ''' </summary>
    Public Function CreateNewScene(P As clsProject, cCh As clsChapter,
                Optional ByVal InsertBeforeScID As Integer = -1, Optional ByVal InsertAfterScID As Integer = -1) As Integer

        Dim newScID As Integer
        Dim InsIDx As Integer

        Try
            newScID = -1
            newScID = P.AddNewScene(cCh.ID)
            If InsertBeforeScID > 0 Then
                InsIDx = cCh.SceneIndex(InsertBeforeScID)
                If InsIDx > 0 Then
                    ' Removing the scene also points it at the trash chapter; the insert call then
                    ' sets the owner back to this chapter.
                    RemoveSceneFromChapter(P, cCh, newScID)
                    ' The anchor's index is read again after the removal, because taking out the
                    ' new ID can shift the anchor's position.
                    InsIDx = cCh.SceneIndex(InsertBeforeScID)
                    InsertSceneIDBeforeIndex(P, cCh, newScID, InsIDx)
                End If
                ' This also sets the owner when the anchor was not found and no move happened.
                SetBelongsTo(P, cCh.ID, newScID)
            ElseIf InsertAfterScID > 0 Then
                InsIDx = cCh.SceneIndex(InsertAfterScID)
                If InsIDx > 0 Then
                    RemoveSceneFromChapter(P, cCh, newScID)
                    InsIDx = cCh.SceneIndex(InsertAfterScID)
                    AppendSceneIDAfterIndex(P, cCh, newScID, InsIDx)
                End If
                SetBelongsTo(P, cCh.ID, newScID)
            End If
            Return newScID
        Catch ex As Exception
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Builds "Scene: n" headings with each description, separated by two blank lines. An exception
    ''' stops the loop and returns the text built so far.
    ''' </summary>
    Public Function MakeSceneSummary(P As clsProject, cCh As clsChapter) As String
        Dim Sb As New StringBuilder
        Dim cnt As Integer

        Try
            For cnt = 1 To cCh.SceneCount
                Sb.AppendLine("Scene: " & cnt)
                Sb.AppendLine(P.SceneByChIDAndIndex(cCh.ID, cnt).DescText)
                If cnt < cCh.SceneCount Then
                    Sb.AppendLine()
                    Sb.AppendLine()
                End If
            Next
        Catch ex As Exception
            ' do nothing
        End Try

        Return Sb.ToString
    End Function
End Module
