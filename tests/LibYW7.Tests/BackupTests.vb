Imports LibYW7
Imports G = LibLorbeto.Globals.modGlobals

' Scene backups made from the editor. Kept in one class so the shared backup counter is used by one test at a time.
Public Class BackupTests
	Private Shared Function Backups(P As clsProject) As String
		Dim Zip As String = Path.Combine(New clsBackupProject().TodaysBackupFolder(P.ProjectPath), "SequentialSceneBackups.zip")
		Using A = IO.Compression.ZipFile.OpenRead(Zip)
			Return String.Join("|", A.Entries.Select(Function(E) E.Name))
		End Using
	End Function

	' An edit that lands on a call the counter skips is written on a later call with the same text.
	<Fact>
	Public Sub SequentialBackupWritesTheLastEditOnALaterCall()
		Dim P As clsProject = ProjectTests.SavedSample()
		G.cSettings.sSet("SequentialFrequency", 1)
		EditorBackups.AutoBackup(P, "Old text", "One", 1, False)
		G.cSettings.sSet("SequentialFrequency", 2)
		EditorBackups.AutoBackup(P, "New text", "Two", 1, False)
		EditorBackups.AutoBackup(P, "New text", "Two", 1, False)
		G.cSettings.sSet("SequentialFrequency", 5)
		Assert.Contains(" Two.rtf", Backups(P))
	End Sub

	' When neither backup name can be written, no autosave is reported.
	<Theory, InlineData(True), InlineData(False)>
	Public Sub FailedBackupIsNotReportedAsSaved(Sequential As Boolean)
		Dim P As New clsProject, Shown As String = ""
		P.FileWithPath = ProjectTests.NewProjectFile(New String("x"c, 240))
		Dim Folder As String = New clsBackupProject().TodaysBackupFolder(P.ProjectPath)
		Directory.CreateDirectory(Path.Combine(Folder, "Sc1 T.rtf"))
		Directory.CreateDirectory(Path.Combine(Folder, "Sc1.rtf"))
		G.cSettings.sSet("AutoBackupSequential", Sequential)
		G.cSettings.sSet("SequentialFrequency", 1)
		AddHandler P.Progress, Sub(M) Shown &= M
		EditorBackups.AutoBackup(P, "Text", "T", 1, True)
		Dim C As New clsEditorBackups
		AddHandler C.Progress, Sub(M) Shown &= M
		C.AutoBackup(P, "Text", "T", 1, True)
		G.cSettings.sSet("AutoBackupSequential", True)
		G.cSettings.sSet("SequentialFrequency", 5)
		Assert.DoesNotContain("Last Autosave", Shown)
	End Sub
End Class
