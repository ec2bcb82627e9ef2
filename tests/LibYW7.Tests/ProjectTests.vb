Imports LibYW7

Public Class ProjectTests
	Friend Shared Function NewProjectFile(Name As String) As String
		' A new folder is made for each call, so projects never share files. The .yw7 path is
		' returned but not created here.
		Dim Folder As String = Path.Combine(Path.GetTempPath(), "yw7test_" & Guid.NewGuid().ToString("N"))
		Directory.CreateDirectory(Folder)
		Return Path.Combine(Folder, Name & ".yw7")
	End Function

	Friend Shared Function SavedSample() As clsProject
		Dim P As clsProject = LibYW7.modGlobals.SampleProject()
		P.FileWithPath = NewProjectFile("Sample")
		Dim N As New clsNote
		N.Title = "Research"
		' The angle brackets and & in the note test escaping on save and load.
		N.DescText = "Read up on <castles> & moats"
		P.AddNote(N)
		Dim V As New clsVar
		V.Title = "HeroName"
		V.Value = "Edmund"
		P.cVars.Added(V)
		' This records a word-count log entry, which the reload test compares.
		P.UpdateWCLog()
		Assert.True(P.CriticalSave())
		Return P
	End Function

	<Fact>
	Public Sub SavedProjectLoadsBackTheSame()
		Dim P As clsProject = SavedSample()
		' Saving leaves the project locked, so the lock is released before a second instance loads
		' the file.
		P.UnlockProject(P.FileWithPath)
		Dim Q As New clsProject
		Assert.True(Q.LoadProjV7(P.FileWithPath))

		Assert.Equal(P.Title, Q.Title)
		Assert.Equal(P.AuthorName, Q.AuthorName)
		Assert.Equal(P.ChapterCount, Q.ChapterCount)
		Assert.Equal(P.SceneCount, Q.SceneCount)
		For i As Integer = 1 To P.ChapterCount
			Dim A As clsChapter = P.Chapters.ChapterByIndex(i), B As clsChapter = Q.Chapters.ChapterByIndex(i)
			Assert.Equal(A.Title, B.Title)
			Assert.Equal(A.DescText, B.DescText)
			Assert.Equal(A.SceneCount, B.SceneCount)
			For s As Integer = 1 To A.SceneCount
				Dim SA As clsScene = P.SceneByID(A(s)), SB As clsScene = Q.SceneByID(B(s))
				Assert.Equal(SA.Title, SB.Title)
				Assert.Equal(SA.DescText, SB.DescText)
				Assert.Equal(SA.Markup, SB.Markup)
				Assert.Equal(SA.ViewPointID, SB.ViewPointID)
				' Only the first linked location and item of each scene are compared.
				Assert.Equal(SA.LocationIDByIndex(1), SB.LocationIDByIndex(1))
				Assert.Equal(SA.ItemIDByIndex(1), SB.ItemIDByIndex(1))
			Next
		Next
		Assert.Equal(P.CharCount, Q.CharCount)
		Assert.Equal("Edmund the First", Q.CharByID(P.Chars.ByIndex(1).ID).FullName)
		Assert.Equal(P.LocationCount, Q.LocationCount)
		Assert.Equal("A place where things happen", Q.LocationByIndex(1).Title)
		Assert.Equal("A magic thingummy", Q.ItemByID(P.Items.ByIndex(1).ID).Title)
		Assert.Equal("Read up on <castles> & moats", Q.Notes.ByIndex(1).DescText)
		Assert.Equal("Edmund", Q.cVars.ByIndex(1).Value)
		Assert.Equal(P.WordLogs.Col.Count, Q.WordLogs.Col.Count)
		Assert.Equal(P.WordLogs.Col(1).WordCount, Q.WordLogs.Col(1).WordCount)

		' The project stays locked while it is open, so a second load is refused.
		Assert.ThrowsAny(Of Exception)(Function() New clsProject().LoadProjV7(P.FileWithPath))
	End Sub

	<Fact>
	Public Sub Version5SaveFailsWhenASceneFileCannotBeWritten()
		Dim P As clsProject = SavedSample()
		' The project is switched to version 5, which keeps scene text in the RTF5 folder.
		P.ChangeProjectVersion(5)
		Dim Rtf As String = Path.Combine(P.ProjectPath, "RTF5")
		Directory.Delete(Rtf, True)
		' A plain file now stands where the RTF5 folder was, so writing a scene file fails.
		File.WriteAllText(Rtf, "")
		P.SceneByID(1).Markup = "Changed text"
		' The changed markup forces a scene write, and the failure makes CriticalSave return
		' False.
		Assert.False(P.CriticalSave())
		' The lock is released even though the save failed.
		P.UnlockProject(P.FileWithPath)
	End Sub
End Class
