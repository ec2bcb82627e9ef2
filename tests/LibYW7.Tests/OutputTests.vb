Imports LibYW7
Imports LibLorbeto

Public Class OutputTests
	' The sample project, with bold and italic text, blocks meant for other outputs, an unused
	' scene at the end of chapter 1, an unused chapter and a Note chapter.
	Private Shared Function Sample() As clsProject
		' The scene text mixes formatting, a comment and blocks meant for ePub, Mobi and LaTeX
		' output. Each export test can then show what it keeps and what it drops.
		Dim P As clsProject = ProjectTests.SavedSample()
		Dim Ch1 As Integer = P.Chapters.ChapterByIndex(1).ID
		P.SceneByID(P.ChapterByID(Ch1)(1)).Markup = "Plain [b]bold words[/b] and [i]italic words[/i] end. /*A comment*/<epub EpubOnly /epub><mobi MobiOnly /mobi><TEX TexOnly /TEX>"
		' AddNewScene returns the ID of the new scene, which is placed at the end of the chapter.
		Dim S As Integer = P.AddNewScene(Ch1)
		P.SceneByID(S).Markup = "UnusedSceneText"
		P.SceneByID(S).Unused = True
		Dim C As Integer = P.AddNewChapter
		P.ChapterByID(C).Title = "Unused Chapter"
		P.ChapterByID(C).Unused = True
		P.SceneByID(P.AddNewScene(C)).Markup = "UnusedChapterText"
		C = P.AddNewChapter
		P.ChapterByID(C).Title = "Notes Chapter"
		P.ChapterByID(C).Type = ChapterOrSceneType.Note
		P.SceneByID(P.AddNewScene(C)).Markup = "NoteChapterText"
		' A distinctive divider lets the HTML output be searched for scene breaks.
		P.HtmlSceneDivider = "~DIV~"
		' Saving gives the project its folder on disk, where the exports write their files.
		Assert.True(P.CriticalSave())
		Return P
	End Function

	' The chapters as the picker or a preset gives them: unused ones only WithUnused.
	Private Shared Function Opts(P As clsProject, Optional WithUnused As Boolean = False) As clsPickOpts
		Dim O As New clsPickOpts With {.WithUnused = WithUnused}
		' Every chapter ID is offered as a semicolon list. SelectedChapterIDs then drops the
		' unused ones unless WithUnused is set.
		Dim IDs As String = ""
		For Each C As clsChapter In P.Chapters
			IDs &= C.ID & ";"
		Next
		O.colPickedChIDs = P.SelectedChapterIDs(IDs, WithUnused)
		Return O
	End Function

	Private Shared Function Rtf(P As clsProject, O As clsPickOpts) As String
		O.ExportFilename = Path.Combine(P.ProjectPath, "Book.rtf")
		Call New clsExportToRTFNew().ExportToRTF(P, O)
		' The RTF is read back as markup, so the assertions compare markup instead of RTF codes.
		Return New clsRTF().RTFToMarkup(File.ReadAllText(O.ExportFilename))
	End Function

	Private Shared Function Text(P As clsProject, WithUnused As Boolean) As String
		Dim F As String = Path.Combine(P.ProjectPath, "Book.txt")
		Call New clsExportToText().ExportToText(P, F, False, WithUnused)
		Return File.ReadAllText(F)
	End Function

	Private Shared Function Html(P As clsProject, O As clsPickOpts) As String
		O.ExportFilename = Path.Combine(P.ProjectPath, "Book.html")
		Call New clsExportToHTML().ExportToHTML(P, O)
		Return File.ReadAllText(O.ExportFilename)
	End Function

	Private Shared Function Ebook(P As clsProject, O As clsPickOpts) As String
		Call New clsExportToEbook().ExportToEbook(P, New clsEbookExportSettings, O, P.ProjectPath)
		' The ebook file takes its name from the project file, "Sample".
		Return File.ReadAllText(Path.Combine(P.ExportFolder, "Sample.html"))
	End Function

	<Fact>
	Public Sub RtfExportKeepsHeadingsAndMarkup()
		Dim P As clsProject = Sample()
		Dim M As String = Rtf(P, Opts(P))
		Assert.Contains("[c][b]Chapter 1[/b][/c]", M)
		Assert.Contains("Plain [b]bold words[/b] and [i]italic words[/i] end.", M)
		Assert.Contains("[c]* * *[/c]", M)
		Assert.Contains("And the content of scene 2", M)
		' Comments are dropped unless SaveComments is set.
		Assert.DoesNotContain("A comment", M)
		Dim O As clsPickOpts = Opts(P)
		O.SaveComments = True
		Assert.Contains("/*A comment*/", Rtf(P, O))
	End Sub

	' A title with a character that file names can't hold still gets its own file.
	<Fact>
	Public Sub RtfByChapterWritesAFilePerChapter()
		Dim P As clsProject = Sample()
		P.Chapters.ChapterByIndex(1).Title = "Part 1/2"
		Call New clsExportToRTFNew().ExportToRTF(P, New clsPickOpts With {.ByChapter = True, .colPickedChIDs = Opts(P).colPickedChIDs})
		' The "/" is removed from the file name, so "Part 1/2" gives "Part 12.rtf".
		Assert.True(File.Exists(Path.Combine(P.ExportFolder, "Part 12.rtf")))
	End Sub

	<Fact>
	Public Sub TextExportWritesPlainText()
		Dim T As String = Text(Sample(), False)
		' The plain-text export marks centered lines with "<center>" and bold text with asterisks.
		Assert.Contains("<center>*Chapter 1*", T)
		Assert.Contains("Plain bold words and italic words end.", T)
		Assert.Contains("<center>* * *", T)
	End Sub

	<Fact>
	Public Sub LatexExportWritesChaptersAndCommands()
		Dim P As clsProject = Sample()
		Dim F As String = New clsExportToLaTeX().Export(P, Opts(P))
		' The .tex file is written to LatexFolder under the name "Sample ().tex".
		Assert.Equal(Path.Combine(P.LatexFolder, "Sample ().tex"), F)
		Dim T As String = File.ReadAllText(F)
		Assert.Contains("\title{Sample Project}", T)
		Assert.Contains("\chapter{Chapter 1}", T)
		' [b] becomes \textbf and [i] becomes \emph.
		Assert.Contains("Plain \textbf{bold words} and \emph{italic words} end.", T)
		Assert.EndsWith("\end{document}", T.TrimEnd)
	End Sub

	<Fact>
	Public Sub LatexEscapesTitlesAndJoinsAppendedScene()
		Dim P As clsProject = Sample()
		P.Title = "Tom & Jerry"
		P.Chapters.ChapterByIndex(1).Title = "Cats & Dogs"
		Dim S As Integer = P.AddNewScene(P.Chapters.ChapterByIndex(1).ID)
		P.SceneByID(S).Markup = "Appended"
		P.SceneByID(S).AppendToPrevious = True
		Dim T As String = File.ReadAllText(New clsExportToLaTeX().Export(P, Opts(P)))
		Assert.Contains("\title{Tom \& Jerry}", T)
		Assert.Contains("\chapter{Cats \& Dogs}", T)
		' Splitting yields two parts, meaning the text holds exactly one "\subsection*{}". The
		' appended scene joins the one before it without adding another.
		Assert.Equal(2, T.Split("\subsection*{}").Length)
	End Sub

	' Chapters are numbered in the order they are picked.
	<Fact>
	Public Sub SynopsisDescriptionsAndNotesAreWritten()
		Dim P As clsProject = Sample()
		' Scenes are labelled chapter.scene, so " 1.1" is the first scene of the first picked
		' chapter.
		Assert.Contains(" 1.1 Scene 1 Title", File.ReadAllText(ExportDescriptionsByChapter(P, Opts(P))))
		SaveSynopsis(P, Opts(P))
		Assert.Contains("  1.1 A longer description", File.ReadAllText(Path.Combine(P.ProjectPath, "Auto_Synopsis.txt")))
		Assert.True(New clsExportNotes().Export(P))
		' The notes file starts with the title of the note added by SavedSample.
		Assert.StartsWith("Research", File.ReadAllText(Path.Combine(P.ExportFolder, "auto_project_notes.txt")))
		ExportTimeline(P, New clsCollection(Of Integer) From {1, 2})
		' The timeline is written to the project folder, not the export folder.
		Assert.True(File.Exists(Path.Combine(P.ProjectPath, "Timeline.html")))
	End Sub

	<Fact>
	Public Sub HtmlExportWritesChaptersAndMarkup()
		Dim P As clsProject = Sample()
		Dim H As String = Html(P, Opts(P))
		Assert.Contains("<p class='chapter'><b>Chapter 1</b></p>", H)
		Assert.Contains("Plain <b>bold words</b> and <i>italic words</i> end.", H)
		Assert.Contains("<style>span.sup {", H)
		Assert.EndsWith("</html>", H.TrimEnd)
	End Sub

	' An include tag brings in a scene or a chapter of a project file, or a file's text between two markers.
	<Theory>
	<InlineData("[include=Sample.yw7,SCID=2]", "Second")>
	<InlineData("[include=Sample.yw7,CHID=1]", "First" & vbCrLf & "Second")>
	<InlineData("[include=Part.txt,between=(START,E2)]", " one E1 two ")>
	Public Sub IncludeTagsBringInTheNamedText(Tag As String, Included As String)
		Dim P As clsProject = ProjectTests.SavedSample()
		P.SceneByID(1).Markup = "First"
		P.SceneByID(2).Markup = "Second"
		Assert.True(P.CriticalSave())
		' Only the text strictly between START and E2 is brought in, spaces included. The earlier
		' E1 does not end it.
		File.WriteAllText(Path.Combine(P.ProjectPath, "Part.txt"), "START one E1 two E2 rest")
		Dim Sc As New clsScene With {.Markup = "<" & Tag & ">"}
		' The angle brackets around the tag show that the tag is replaced in place and the text
		' around it is left alone.
		Assert.Equal("<" & Included & ">", New clsParseScene().MarkupWithParsedVars(P, Sc, eFinalExportType.Html))
	End Sub

	<Fact>
	Public Sub SummaryReportIsWrittenAsHtml()
		Dim P As clsProject = Sample()
		Dim O As clsPickOpts = Opts(P)
		O.ReportFile = Path.Combine(P.ProjectPath, "Summary.html")
		Call New clsPrintSummary().Print(P, O)
		Dim H As String = File.ReadAllText(O.ReportFile)
		Assert.Contains("<title>Summary of Sample Project</title>", H)
		Assert.Contains("Scene 1 Title", H)
		' The tag case in the summary is mixed, just as the assertion expects.
		Assert.Contains("Sc 2<br /><I>Bob</i>", H)
		' Opts leaves the unused chapter out, so the summary leaves it out too.
		Assert.DoesNotContain("Unused Chapter", H)
	End Sub

	' Text before the first heading becomes the Prologue; without any, no Prologue is made.
	<Theory, InlineData("Opening words" & vbCrLf, "Prologue|Chapter 1|Chapter 2"), InlineData("", "Chapter 1|Chapter 2")>
	Public Sub WorkInProgressIsSplitIntoChaptersAndScenes(Before As String, Titles As String)
		Dim P As New clsProject
		P.FileWithPath = ProjectTests.NewProjectFile("Wip")
		Dim F As String = Path.Combine(P.ProjectPath, "Draft.txt")
		' "* * *" separates the two scenes of Chapter 1.
		File.WriteAllText(F, Before & Join({"Chapter 1", "First scene text.", "* * *", "Second [b]scene[/b] text.", "Chapter 2", "Third scene."}, vbCrLf))
		Assert.True(New clsImportWorkInProgress().ImportWorkInProgress(P, F, "Chapter"))
		Assert.Equal(Titles, String.Join("|", P.Chapters.Cast(Of clsChapter).Select(Function(C) C.Title)))
		If Before <> "" Then Assert.Equal("Opening words", P.SceneByID(P.Chapters.ChapterByIndex(1)(1)).Markup)
		' The second-to-last chapter is "Chapter 1" whether or not a Prologue was made.
		Dim Ch1 As clsChapter = P.Chapters.ChapterByIndex(P.ChapterCount - 1)
		Assert.Equal(2, Ch1.SceneCount)
		Assert.Equal("First scene text.", P.SceneByID(Ch1(1)).Markup)
		Assert.Equal("Second [b]scene[/b] text.", P.SceneByID(Ch1(2)).Markup)
		Assert.Equal("Third scene.", P.SceneByID(P.Chapters.ChapterByIndex(P.ChapterCount)(1)).Markup)
	End Sub

	' With the "Book " heading each chapter takes its title from its first line, also when the file ends on that line.
	<Fact>
	Public Sub BookHeadingsTitleTheChaptersFromTheirFirstLine()
		Dim P As New clsProject
		P.FileWithPath = ProjectTests.NewProjectFile("Wip")
		Dim F As String = Path.Combine(P.ProjectPath, "Saga.txt")
		File.WriteAllText(F, Join({"Book One", "It began.", "Book Two"}, vbCrLf))
		' The heading text includes a trailing space.
		Assert.True(New clsImportWorkInProgress().ImportWorkInProgress(P, F, "Book "))
		Assert.Equal("Book One|Book Two", String.Join("|", P.Chapters.Cast(Of clsChapter).Select(Function(C) C.Title)))
	End Sub

	<Theory, InlineData(False), InlineData(True)>
	Public Sub UnusedScenesAndChaptersFollowTheOption(WithUnused As Boolean)
		Dim P As clsProject = Sample()
		For Each Out As String In {Rtf(P, Opts(P, WithUnused)), Text(P, WithUnused), Html(P, Opts(P, WithUnused))}
			Assert.Equal(WithUnused, Out.Contains("UnusedSceneText"))
			Assert.Equal(WithUnused, Out.Contains("UnusedChapterText"))
		Next
		' No divider is left before a scene that is skipped.
		Assert.Equal(If(WithUnused, 2, 1), Html(P, Opts(P, WithUnused)).Split("~DIV~").Length - 1)
	End Sub

	' A Note chapter is left out unless unused and other chapters are asked for; the ebook always leaves it out.
	<Theory, InlineData(False), InlineData(True)>
	Public Sub NoteChapterIsLeftOutOfExports(WithUnused As Boolean)
		Dim P As clsProject = Sample()
		Assert.Equal(WithUnused, Rtf(P, Opts(P, WithUnused)).Contains("NoteChapterText"))
		Assert.Equal(WithUnused, Text(P, WithUnused).Contains("NoteChapterText"))
		Assert.Equal(WithUnused, File.ReadAllText(New clsExportToLaTeX().Export(P, Opts(P, WithUnused))).Contains("NoteChapterText"))
		Assert.DoesNotContain("NoteChapterText", Ebook(P, Opts(P, WithUnused)))
	End Sub

	<Fact>
	Public Sub BlocksForOtherOutputsAreStripped()
		Dim P As clsProject = Sample()
		' The rtfimg and rtf blocks are dropped from the text output, while the words between them
		' are kept.
		P.SceneByID(P.Chapters.ChapterByIndex(1)(2)).Markup = "<rtfimg a.png /rtfimg>KeptWords<rtf x /rtf>"
		Assert.Contains("KeptWords", Text(P, False))
		For Each Out As String In {Rtf(P, Opts(P)), Html(P, Opts(P)), Ebook(P, Opts(P))}
			Assert.DoesNotContain("EpubOnly", Out)
			Assert.DoesNotContain("MobiOnly", Out)
			Assert.DoesNotContain("TexOnly", Out)
		Next
		Dim T As String = File.ReadAllText(New clsExportToLaTeX().Export(P, Opts(P)))
		' LaTeX keeps its own TEX block but still drops the ePub one.
		Assert.Contains("TexOnly", T)
		Assert.Contains("KeptWords", T)
		Assert.DoesNotContain("EpubOnly", T)
	End Sub

	' Each preset writes its own book; an "epub" tag turns into the preset's epub flag.
	<Fact>
	Public Sub AllPresetsEbookExportWritesEachPreset()
		Dim P As clsProject = Sample()
		' The "epub" tag sets the preset's ExportEpub flag, and ExporterFilename names the output
		' MyBook.html.
		Dim E As New clsExport With {.Title = "Book", .Tags = "epub", .ExporterFilename = "MyBook"}
		E.ChIDsSemiColonSeparated = P.Chapters.ChapterByIndex(1).ID & ";"
		P.cExports.Added(E)
		Call New clsExportToEbook().ExportToEbook(P, New clsEbookExportSettings, New clsPickOpts With {.UseAllPresets = True}, P.ProjectPath)
		Assert.True(E.ExportEpub)
		Assert.Contains("<p class='chapter'>Chapter 1</p>", File.ReadAllText(Path.Combine(P.ExportFolder, "MyBook.html")))
	End Sub
End Class
