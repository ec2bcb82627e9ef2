Imports LibYW7

Public Class ModelRulesTests
	''' <summary>
	''' C(i) is the ID of the chapter's i-th scene, counting from 1. For example, a chapter holding
	''' scenes 2 then 1 gives "2,1".
	''' </summary>
	Private Shared Function Order(P As clsProject, ChID As Integer) As String
		Dim C As clsChapter = P.ChapterByID(ChID)
		Dim Ids As New List(Of String)
		For i As Integer = 1 To C.SceneCount
			Ids.Add(CStr(C(i)))
		Next
		Return String.Join(",", Ids)
	End Function

	<Fact>
	Public Sub ScenesMoveUpAndDownWithinAndAcrossChapters()
		Dim P As clsProject = LibYW7.modGlobals.SampleProject()
		Dim Ch1 As Integer = P.Chapters.ChapterByIndex(1).ID
		' AddNewChapter returns the ID of the new chapter, which becomes the last one.
		Dim Ch2 As Integer = P.AddNewChapter()
		' The argument is a scene ID: scene 1 moves below scene 2.
		P.MoveSceneDown(1)
		Assert.Equal("2,1", Order(P, Ch1))
		P.MoveSceneUp(1)
		Assert.Equal("1,2", Order(P, Ch1))
		' The first scene moving up leaves the first chapter for the last one.
		P.MoveSceneUp(1)
		Assert.Equal("2", Order(P, Ch1))
		Assert.Equal(Ch2, P.SceneByID(1).BelongsToChID)
	End Sub

	<Fact>
	Public Sub SceneIDsChangeInPlaceAndInsertedScenesJoinTheirChapter()
		Dim P As clsProject = LibYW7.modGlobals.SampleProject()
		Dim Ch1 As clsChapter = P.Chapters.ChapterByIndex(1)
		Dim Ch2 As Integer = P.AddNewChapter()
		' The ID is changed where it stands, so the scene keeps its position in the chapter.
		Assert.True(Ch1.ChangeSceneID(1, 7))
		Assert.Equal("7,2", Order(P, Ch1.ID))
		modChapterScenes.RemoveSceneFromChapter(P, Ch1, 2)
		' The removed scene 2 is placed before index 1 of the new chapter, and its BelongsToChID
		' follows.
		Assert.True(modChapterScenes.InsertSceneIDBeforeIndex(P, P.ChapterByID(Ch2), 2, 1))
		Assert.Equal(Ch2, P.SceneByID(2).BelongsToChID)
	End Sub

	<Fact>
	Public Sub RemovingAChapterMovesEverySceneToTheTrash()
		Dim P As clsProject = LibYW7.modGlobals.SampleProject()
		Dim Ch1 As Integer = P.Chapters.ChapterByIndex(1).ID
		' The added scene 3 gives chapter 1 three scenes.
		P.AddNewScene(Ch1)
		' Removing the chapter frees its ID and moves its scenes to the trash in their order,
		' marking each one unused.
		P.RemoveChapterANDScenesByID(Ch1)
		Assert.False(P.Chapters.IDUsed(Ch1))
		Assert.Equal("1,2,3", Order(P, P.TrashID))
		For i As Integer = 1 To 3
			Assert.True(P.SceneByID(i).Unused)
			Assert.Equal(P.TrashID, P.SceneByID(i).BelongsToChID)
		Next
		' A scene in the trash is deleted for good.
		P.RemoveSceneByID(1)
		Assert.Null(P.SceneByID(1))
		Assert.Equal(2, P.TrashChapter.SceneCount)
	End Sub

	<Fact>
	Public Sub ChaptersResortBySortOrderAndRenumber()
		Dim P As New clsProject
		Dim Ids As New List(Of Integer)
		' The SortOrders 5, 2 and 9 go to chapters created in that order. Resorting therefore puts
		' the second chapter first, and the SortOrders are then rewritten as 1, 2, 3.
		For Each S As Integer In {5, 2, 9}
			Dim Id As Integer = P.AddNewChapter()
			P.ChapterByID(Id).SortOrder = S
			Ids.Add(Id)
		Next
		P.ResortChapters()
		Assert.Equal({Ids(1), Ids(0), Ids(2)}, {P.Chapters.ChapterByIndex(1).ID, P.Chapters.ChapterByIndex(2).ID, P.Chapters.ChapterByIndex(3).ID})
		Assert.Equal({1, 2, 3}, {P.Chapters.ChapterByIndex(1).SortOrder, P.Chapters.ChapterByIndex(2).SortOrder, P.Chapters.ChapterByIndex(3).SortOrder})
	End Sub

	<Fact>
	Public Sub WordCountsIgnoreMarkupAndUnusedScenes()
		Dim P As clsProject = LibYW7.modGlobals.SampleProject()
		P.SceneByID(1).Markup = "[b]Three[/b] [i]short[/i] words"
		P.SceneByID(2).Markup = "Two more"
		' The markup codes are not counted, so "Three short words" gives 3.
		Assert.Equal(3, P.SceneByID(1).Wordcount)
		Assert.Equal(5, P.Wordcount)
		P.SceneByID(2).Unused = True
		Assert.Equal(3, P.Wordcount)
		Assert.Equal(5, P.WordcountWithUnused)
	End Sub
	<Fact>
	Public Sub ChapterTypeReachesItsScenesAndIsSaved()
		Dim P As clsProject = ProjectTests.SavedSample()
		Dim ChID As Integer = P.Chapters.ChapterByIndex(1).ID
		' The type is set on the chapter and also on its scenes, which the check on scene 2 after
		' reload confirms.
		P.SetChapterTypeWithScenes(ChID, ChapterOrSceneType.Todo)
		Assert.False(P.ChapterByID(ChID).RegularChapter)
		Assert.True(P.CriticalSave())
		' The lock must be released before the file can be loaded into a second project.
		P.UnlockProject(P.FileWithPath)
		Dim Q As New clsProject
		Assert.True(Q.LoadProjV7(P.FileWithPath))
		Assert.Equal(ChapterOrSceneType.Todo, Q.ChapterByID(ChID).Type)
		Assert.Equal(ChapterOrSceneType.Todo, Q.SceneByID(2).Type)
		Q.UnlockProject(P.FileWithPath)
	End Sub
End Class
