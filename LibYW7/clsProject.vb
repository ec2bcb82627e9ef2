' Holds a whole writing project in memory: chapters, scenes, characters, locations, items, notes,
' variables, custom exports and word-count logs. It moves the project to and from one tagged XML
' file in format versions 5 to 7. Loading runs LoadProjV7, then LoadProjectFromXML, then
' ExtractEntireProjectFromXML, which clears everything, reads the project block and each
' collection in turn, and reconciles scene-to-chapter links. Saving runs Save, SaveProject and
' EntireProjectAsXML; non-critical saves only queue a token, which a five-minute timer turns into
' a critical save. Chapters keep ordered scene-ID lists while each scene names its chapter in
' BelongsToChID, and the move, trash and paste methods update both sides. Changes surface through
' DidSomething, and a lock file is held open while a project is loaded.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Threading
Imports System.Text
Imports System.Timers
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Public Class clsProject
	' Encapsulates everything in a yWriter project --
	' Scenes, Chapters, Trash, Characters, Locations,
	' Items, Project notes, Word progress logs
	
	Private mvarXMLFilename As String = "" ' XML file, not rtf filename
	''' <summary>
	''' Bounds used by ChangeProjectVersion and UpdateFromXML; a version outside 5 to 7 is rejected
	''' there. The root tag written on save is built from the current version, so version 6 gives
	''' &lt;YWRITER6&gt;.
	''' </summary>
	Private Const MinYWFileVersion As Integer = 5
	Private Const MaxYWFileVersion As Integer = 7
	''' <summary>
	''' The format the loaded project uses. It picks the XML header and root tag, the extension
	''' returned by ProjectExtension (".yw7" for 7), and whether scene text is also written to
	''' separate files (version 5). Clear resets it to 7.
	''' </summary>
	Private mvarUsingYWVersion As Integer = MaxYWFileVersion
	
	' Handling auto saves
	Private colSaveTokens As New clsCollection(Of String)
	''' <summary>
	''' System.Timers.Timer raises Elapsed on a thread-pool thread, so SaveTimer_Tick can run a full
	''' save off the caller's thread; WithEvents wires Elapsed to SaveTimer_Tick.
	''' </summary>
	Private WithEvents SaveTimer As System.Timers.Timer
	''' <summary>
	''' Each queued save adds this value to colSaveTokens. SaveTimer_Tick only checks whether the
	''' count is above zero, and SaveProject empties the collection after a critical save attempt.
	''' </summary>
	Private strSaveToken As String = "Token"
	' To track any lock file we have open
	Friend LockStream As Stream
	
	''' <summary>
	''' Sub-collections saved and loaded with the rest of the project. cFields is written inside the
	''' PROJECT block and backs several properties below, such as DragLocked, ExporterName and
	''' StartBackmatterChID, so those values round-trip without private fields of their own.
	''' </summary>
	Public cVars As New clsVars
	Public cExports As New clsExports
	Public cFields As New LibLorbeto.XMLClasses.clsFields
	
	Public Event Progress(ByVal ProgressString As String)
	''' <summary>
	''' Raised directly by this class and also re-raised from every child collection by
	''' Record_DidSomething, so a listener sees one stream of add, change, remove and save notices.
	''' </summary>
	Public Event DidSomething(ByVal DidWhat As eDidWhat, ByVal ToWhat As eRecord, ByVal ID As Integer)
	''' <summary>
	''' DoEdit, ShowCharLocItemListEvent and FinishedEditingEvent are raised only by their one-line
	''' wrapper methods below, which relay requests to whatever handles them.
	''' </summary>
	Public Event DoEdit(ByVal EditedWhat As eRecord, ByVal ID As Integer)
	Public Event ShowCharLocItemListEvent(ByVal DisplayList As eRecord)
	Public Event FinishedEditingEvent(ByVal EditingWhat As eRecord, ByVal ID As Integer)
	Public Event HideSplash()

	''' <summary>
	''' WithEvents lets Record_DidSomething and the scene progress handlers receive these
	''' collections' events. Clear empties the instances rather than replacing them, so the event
	''' wiring survives a reload.
	''' </summary>
	Private WithEvents cChapters As New clsChapters
	Private WithEvents cLocations As New clsLocations
	Private WithEvents cItems As New clsItems
	Private WithEvents cChars As New clsCharacters
	Private WithEvents cNotes As New clsNotes
	Private WithEvents cScenes As New clsScenes
	
	Private mvarTitle As String = ""
	Private mvarAuthorName As String = ""
	Private mvarBio As String = ""
	Private mvarDesc As String = ""
	
	''' <summary>
	''' Word-target settings, written to and read from the PROJECT block as plain values; nothing
	''' here checks that the start date precedes the end date.
	''' </summary>
	Private mvarWordTargetStartDate As Date
	Private mvarWordTargetEndDate As Date
	Private mvarWordTarget As Integer
	Private mvarWordCountStart As Integer
	''' <summary>
	''' Chapter IDs marking section boundaries. They are stored as plain integers and nothing in
	''' this class checks that the chapters exist.
	''' </summary>
	Private mvarEndFrontMatterChID As Integer
	Private mvarEndMiddleChID As Integer
	Private mvarEndBeginningChID As Integer
	
	Private mvarLatexSingleQuotes As Boolean
	Private mvarLatexSuppressChapterTitles As Boolean
	Private mvarLatexSceneDivider As String = ""
	Private mvarLatexHeaderFile As String = ""
	Private mvarHtmlSceneDivider As String = ""
	Private mvarHTMLEncoding As String = ""
	Private mvarHTMLUnicode As Boolean
	
	''' <summary>
	''' Declared with upper bound 6, so indices 0 to 6 exist, but the XML read and write loops use
	''' only 1 to 5 for deadlines and 1 to 4 for field titles; the other slots keep their defaults.
	''' </summary>
	Private mvarDeadlineDate(6) As Date
	Private mvarDeadlineStartDate(6) As Date
	Private mvarFieldTitle(5) As String
	''' <summary>
	''' Held as plain text in memory; DataAsXML writes it through EncloseBase64 only when
	''' mvarUsePassword is True, and CreateFromXML reads it back as ASCII.
	''' </summary>
	Private mvarPassword As String = ""
	Private mvarUsePassword As Boolean
	Private mvarLastViewedScID As Integer
	Private mvarLastFullBackup As Date
	Private mvarMRUSpecificDate As Date
	Private mvarMRUSpecificTime As Date
	Private mvarLastFullBackupFilename As String = ""
	
	''' <summary>
	''' Word-count history; UpdateWCLog feeds it both counts, and it is written last inside the root
	''' element.
	''' </summary>
	Private mvarWordLogs As New clsWordLogs

	''' <summary>
	''' True while a critical save is running; SaveProject refuses to start a second critical save
	''' while it is set, which matters because the timer can fire on another thread.
	''' </summary>
	Private mvarSaving As Boolean
	Private mvarLoading As Boolean	
	
	''' <summary>
	''' Starts the autosave timer at once: 1000 ms × 60 × 5 = 300000 ms, five minutes. Ticks do
	''' nothing until RequestSave or QuickSave has queued a token.
	''' </summary>
	Public Sub New()
		SaveTimer = New System.Timers.Timer
		Me.SaveTimer.Interval = 1000 * 60 * 5
		Me.SaveTimer.Start()
	End Sub
	
	Public ReadOnly Property LoadedProjectVersion() As Integer
		Get
			LoadedProjectVersion = mvarUsingYWVersion
		End Get
	End Property

	''' <summary>
	''' Kept in cFields rather than a private field, so it is saved with the project fields and goes
	''' back to its default when Clear empties cFields.
	''' </summary>
	Public Property DragLocked() As Boolean
		Get
			DragLocked = cFields.Bool(ProjectFieldNames.DragLocked)
		End Get
		Set(ByVal Value As Boolean)
			cFields.Bool(ProjectFieldNames.DragLocked) = Value
		End Set
	End Property
	
	''' <summary>
	''' Raises a Changed notice with the ID passed unchanged; RenumberChapters passes 0 to mean the
	''' chapters as a whole.
	''' </summary>
	Public Sub NotifyChanged(ByVal What As eRecord, ByVal ChID As Integer)
		RaiseEvent DidSomething(eDidWhat.Changed, What, ChID)
	End Sub
	
	Public Sub RaiseProgress(ByVal ProgressString As String)
		RaiseEvent Progress(ProgressString)
	End Sub
	
	''' <summary>
	''' Switching format releases the lock, saves at once in the new format, then locks again. Save
	''' swaps the extension to match the new version, so "Book.yw7" becomes "Book.yw6" and the new
	''' lock file follows the new name, while the old file stays on disk.
	''' </summary>
	Public Sub ChangeProjectVersion(ByVal NewVersion As Integer)
		If NewVersion = mvarUsingYWVersion Then
			cLog.AddAction("Tried to change yWriter project format to same format. Ignoring.")
		Else
			' The version 5 scene-text folder is made before the range check, so a request for
			' version 5 always has the folder in place before the save writes scene files.
			If NewVersion = 5 Then cFile.MkMissingDir(modSubs.RTFPathV5(ProjectPath))
			' A request outside 5 to 7 is only logged and leaves the version unchanged.
			If (NewVersion >= MinYWFileVersion) And (NewVersion <= MaxYWFileVersion) Then
				UnlockProject(FileWithPath)
				mvarUsingYWVersion = NewVersion
				CriticalSave()
				LockProject(FileWithPath)
			Else
				cLog.AddAction("Tried to change yWriter project format to " & NewVersion & ". Ignoring.")
			End If
		End If
	End Sub
	
	Public ReadOnly Property Saving() As Boolean
		Get
			Saving = mvarSaving
		End Get
	End Property
	
	Public ReadOnly Property Loading() As Boolean
		Get
			Loading = mvarLoading
		End Get
	End Property
	
	Public ReadOnly Property WordLogs() As clsWordLogs
		Get
			WordLogs = mvarWordLogs
		End Get
	End Property
	
	''' <summary>
	''' Returns IDs in chapter collection order, each keyed by its own string form so callers can
	''' test membership by key.
	''' </summary>
	Public Function AllChapterIDs() As clsCollection(Of Integer)
		Dim ChID As Integer
		AllChapterIDs = New clsCollection(Of Integer)
		For intIDX As Integer = 1 To Me.ChapterCount
			ChID = Me.Chapters.ByIndex(intIDX).ID
			AllChapterIDs.Add(ChID, CStr(ChID))
		Next
	End Function
    
	Public Property LastFullBackup() As Date
		Get
			LastFullBackup = mvarLastFullBackup
		End Get
		Set(ByVal value As Date)
			mvarLastFullBackup = value
		End Set
	End Property
    
	Public Property LastFullBackupFilename() As String
		Get
			LastFullBackupFilename = mvarLastFullBackupFilename
		End Get
		Set(ByVal value As String)
			mvarLastFullBackupFilename = value
		End Set
	End Property

	''' <summary>
	''' True as soon as a project file name is set, whether or not the file exists; IsEmpty gives
	''' the inverse answer.
	''' </summary>
	Public Function NotBlank() As Boolean
		If mvarXMLFilename <> "" Then
			NotBlank = True
		Else
			NotBlank = False
		End If
	End Function
	
	''' <summary>
	''' Returns the live collection, so changes a caller makes affect the project directly.
	''' </summary>
	Public ReadOnly Property Scenes() As clsScenes
		Get
			Scenes = cScenes
		End Get
	End Property
	
	Public ReadOnly Property Chapters() As clsChapters
		Get
			Chapters = cChapters
		End Get
	End Property
	
	Public ReadOnly Property Locations() As clsLocations
		Get
			Locations = cLocations
		End Get
	End Property
	
	Public ReadOnly Property Items() As clsItems
		Get
			Items = cItems
		End Get
	End Property
	
	Public ReadOnly Property Chars() As clsCharacters
		Get
			Chars = cChars
		End Get
	End Property
	
	Public ReadOnly Property Notes() As clsNotes
		Get
			Notes = cNotes
		End Get
	End Property
	
	'Public Properties ---------------------------------
	Public Property WordTargetStartDate() As Date
		Get
			WordTargetStartDate = mvarWordTargetStartDate
		End Get
		Set(ByVal Value As Date)
			mvarWordTargetStartDate = Value
		End Set
	End Property
	
	Public Property LastViewedScID() As Integer
		Get
			LastViewedScID = mvarLastViewedScID
		End Get
		Set(ByVal Value As Integer)
			mvarLastViewedScID = Value
		End Set
	End Property
	
	Public Property Title() As String
		Get
			Title = mvarTitle
		End Get
		Set(ByVal Value As String)
			mvarTitle = Value
		End Set
	End Property
	
	Public Property AuthorName() As String
		Get
			AuthorName = mvarAuthorName
		End Get
		Set(ByVal Value As String)
			mvarAuthorName = Value
		End Set
	End Property
	
	Public Property DescText() As String
		Get
			DescText = mvarDesc
		End Get
		Set(ByVal Value As String)
			mvarDesc = Value
		End Set
	End Property
	
	Public Property AuthorBio() As String
		Get
			AuthorBio = mvarBio
		End Get
		Set(ByVal Value As String)
			mvarBio = Value
		End Set
	End Property
	
	Public Property EndFrontmatterChID() As Integer
		Get
			EndFrontmatterChID = mvarEndFrontMatterChID
		End Get
		Set(ByVal Value As Integer)
			mvarEndFrontMatterChID = Value
		End Set
	End Property
	
	Public Property EndBeginningChID() As Integer
		Get
			EndBeginningChID = mvarEndBeginningChID
		End Get
		Set(ByVal Value As Integer)
			mvarEndBeginningChID = Value
		End Set
	End Property
	
	Public Property EndMiddleChID() As Integer
		Get
			EndMiddleChID = mvarEndMiddleChID
		End Get
		Set(ByVal Value As Integer)
			mvarEndMiddleChID = Value
		End Set
	End Property
	
	Public Property UsePassword() As Boolean
		Get
			UsePassword = mvarUsePassword
		End Get
		Set(ByVal Value As Boolean)
			mvarUsePassword = Value
		End Set
	End Property
	
	Public Property LatexSingleQuotes() As Boolean
		Get
			LatexSingleQuotes = mvarLatexSingleQuotes
		End Get
		Set(ByVal Value As Boolean)
			mvarLatexSingleQuotes = Value
		End Set
	End Property
	
	Public Property LatexSuppressChapterTitles() As Boolean
		Get
			LatexSuppressChapterTitles = mvarLatexSuppressChapterTitles
		End Get
		Set(ByVal Value As Boolean)
			mvarLatexSuppressChapterTitles = Value
		End Set
	End Property
	
	Public Property LatexSceneDivider() As String
		Get
			LatexSceneDivider = mvarLatexSceneDivider
		End Get
		Set(ByVal Value As String)
			mvarLatexSceneDivider = Value
		End Set
	End Property
	
	Public Property HtmlSceneDivider() As String
		Get
			HtmlSceneDivider = mvarHtmlSceneDivider
		End Get
		Set(ByVal Value As String)
			mvarHtmlSceneDivider = Value
		End Set
	End Property
	
	Public Property HtmlEncoding() As String
		Get
			HtmlEncoding = mvarHTMLEncoding
		End Get
		Set(ByVal Value As String)
			mvarHTMLEncoding = Value
		End Set
	End Property
	
	Public Property HtmlUnicode() As Boolean
		Get
			HtmlUnicode = mvarHTMLUnicode
		End Get
		Set(ByVal Value As Boolean)
			mvarHTMLUnicode = Value
		End Set
	End Property
	
	Public Property WordTargetEndDate() As Date
		Get
			WordTargetEndDate = mvarWordTargetEndDate
		End Get
		Set(ByVal Value As Date)
			mvarWordTargetEndDate = Value
		End Set
	End Property
	
	Public Property WordTarget() As Integer
		Get
			WordTarget = mvarWordTarget
		End Get
		Set(ByVal Value As Integer)
			mvarWordTarget = Value
		End Set
	End Property
	
	Public Property WordCountStart() As Integer
		Get
			WordCountStart = mvarWordCountStart
		End Get
		Set(ByVal Value As Integer)
			mvarWordCountStart = Value
		End Set
	End Property
	
	Public Property MRUSpecificDate() As Date
		Get
			MRUSpecificDate = mvarMRUSpecificDate
		End Get
		Set(ByVal Value As Date)
			mvarMRUSpecificDate = Value
		End Set
	End Property
	
	Public Property MRUSpecificTime() As Date
		Get
			MRUSpecificTime = mvarMRUSpecificTime
		End Get
		Set(ByVal Value As Date)
			mvarMRUSpecificTime = Value
		End Set
	End Property
	
	''' <summary>
	''' Default property, so project(3) reads deadline 3. An index outside the array makes the
	''' getter return today's date instead of throwing, and the setter silently ignores the value.
	''' </summary>
	Default Public Property DeadlineDate(ByVal Index As Integer) As Date
		Get
			Try
				DeadlineDate = mvarDeadlineDate(Index)
			Catch ex As Exception
				DeadlineDate = System.DateTime.Now.Date
			End Try
		End Get
		Set(ByVal Value As Date)
			Try
				mvarDeadlineDate(Index) = Value
			Catch ex As Exception
			End Try
		End Set
	End Property
	
	''' <summary>
	''' Same rules as DeadlineDate: an out-of-range index reads as today's date and writes are
	''' ignored.
	''' </summary>
	Public Property DeadlineStartDate(ByVal Index As Integer) As Date
		Get
			Try
				DeadlineStartDate = mvarDeadlineStartDate(Index)
			Catch ex As Exception
				DeadlineStartDate = System.DateTime.Now.Date
			End Try
		End Get
		Set(ByVal Value As Date)
			Try
				mvarDeadlineStartDate(Index) = Value
			Catch ex As Exception
			End Try
		End Set
	End Property
	
	''' <summary>
	''' An empty stored title falls back to the translated default from FieldDefault. If anything in
	''' the lookup throws, including an out-of-range index, the getter returns today's date as text.
	''' </summary>
	Public Property FieldTitle(ByVal Index As Integer) As String
		Get
			Try
				FieldTitle = mvarFieldTitle(Index)
				If FieldTitle = "" Then FieldTitle = cLang.GetTranslation(FieldDefault(Index))
			Catch ex As Exception
				FieldTitle = CStr(System.DateTime.Now.Date)
			End Try
		End Get
		Set(ByVal Value As String)
			Try
				mvarFieldTitle(Index) = Value
			Catch ex As Exception
			End Try
		End Set
	End Property
    
	''' <summary>
	''' Like the other cFields-backed properties, this is saved inside the PROJECT block and reset
	''' by Clear.
	''' </summary>
	Public Property ExporterName() As String
		Get
			ExporterName = cFields.Field(ProjectFieldNames.ExporterName)
		End Get
		Set(ByVal Value As String)
			cFields.Field(ProjectFieldNames.ExporterName) = Value
		End Set
	End Property
    
	Public Property EpubExport() As Boolean
		Get
			EpubExport = cFields.Bool(ProjectFieldNames.EpubExport)
		End Get
		Set(ByVal Value As Boolean)
			cFields.Bool(ProjectFieldNames.EpubExport) = Value
		End Set
	End Property
    
	Public Property MobiExport() As Boolean
		Get
			MobiExport = cFields.Bool(ProjectFieldNames.MobiExport)
		End Get
		Set(ByVal Value As Boolean)
			cFields.Bool(ProjectFieldNames.MobiExport) = Value
		End Set
	End Property
    
	Public Property MobiEpubEnabled() As Boolean
		Get
			MobiEpubEnabled = cFields.Bool(ProjectFieldNames.MobiEpubEnabled)
		End Get
		Set(ByVal value As Boolean)
			cFields.Bool(ProjectFieldNames.MobiEpubEnabled) = value
		End Set
	End Property
	
	Public Property Password() As String
		Get
			Password = mvarPassword
		End Get
		Set(ByVal Value As String)
			mvarPassword = Value
		End Set
	End Property
	
	''' <summary>
	''' Sums ChapterWordcount(ID, False) over every chapter, so unused chapters, chapters of a
	''' non-normal type and unused scenes add nothing. For example, a normal chapter with scenes of
	''' 1000 and 500 words, where the 500-word scene is unused, adds 1000.
	''' </summary>
	Public Function Wordcount() As Integer
		Dim ch As clsChapter
		Wordcount = 0
		For Each ch In cChapters
			Wordcount = Wordcount + _
			    Me.ChapterWordcount(ch.ID, False)
		Next
	End Function
	
	''' <summary>
	''' With WithUnused True every scene in every chapter counts, including the trash chapter and
	''' chapters of any type.
	''' </summary>
	Public Function WordcountWithUnused() As Integer
		Dim ch As clsChapter
		WordcountWithUnused = 0
		For Each ch In cChapters
			WordcountWithUnused = WordcountWithUnused + _
			   Me.ChapterWordcount(ch.ID, True)
		Next
	End Function
	
	' Promote scene up one
	Public Sub MoveSceneUp(ByVal ScID As Integer)
		' Moving up inside a chapter swaps the scene with the one above. The first scene of a
		' chapter goes to the end of the previous chapter, and the first scene of the first
		' chapter wraps to the end of the last chapter. With only one chapter, a first scene stays
		' where it is.
		Dim blnLastBubble As Boolean
		blnLastBubble = False
		
		Dim cScene As clsScene
		cScene = Me.SceneByID(ScID)
		
		Dim lngThisChapterID As Integer
		lngThisChapterID = Me.SceneByID(ScID).BelongsToChID
		
		Dim cThisChapter As clsChapter
		cThisChapter = Me.ChapterByID(lngThisChapterID)
		
		Dim lngThisSceneIndex As Integer
		lngThisSceneIndex = cThisChapter.SceneIndex(ScID)
		
		Dim lngThisChapterIndex As Integer
		lngThisChapterIndex = ChapterIndex(lngThisChapterID)
		
		' blnLastBubble marks the wrap-around case, where the scene is in the first chapter.
		If lngThisChapterIndex = 1 Then
			blnLastBubble = True
		End If
		
		If lngThisSceneIndex = 1 Then
			If Me.ChapterCount > 1 Then
				If blnLastBubble Then
					Dim newChID As Integer
					newChID = Me.ChapterByIndex(Me.ChapterCount).ID
					cScene.BelongsToChID = newChID
					cThisChapter.RemoveSceneByID(ScID)
					cScene.BelongsToChID = newChID
					Me.ChapterByID(newChID).AddSceneID(ScID)
					Return
				Else
					' The scene is appended to the previous chapter, so it becomes that chapter's
					' last scene, and BelongsToChID is pointed at it.
					cThisChapter.RemoveSceneByID(ScID)
					Me.ChapterByIndex(lngThisChapterIndex - 1).AddSceneID(ScID)
					cScene.BelongsToChID = Me.ChapterByIndex(lngThisChapterIndex - 1).ID
					Return
				End If
			End If
		Else
			' Remove, then reinsert before the scene that was above. For example, with A, B, C,
			' moving C gives A, B after removal and A, C, B after the insert.
			Dim AboveScene As Integer
			AboveScene = cThisChapter.SceneIDByIndex(lngThisSceneIndex - 1)
			cThisChapter.RemoveSceneByID(ScID)
			cThisChapter.InsertSceneBeforeID(ScID, AboveScene)
		End If
	End Sub
	
	' Demote scene down one
	Public Sub MoveSceneDown(ByVal ScID As Integer)
		' Mirror of MoveSceneUp. The last scene of a chapter moves to the front of the next
		' chapter, the last scene of the last chapter wraps to the front of the first chapter, and
		' with one chapter it stays put.
		Dim blnFirstBubble As Boolean
		blnFirstBubble = False
		
		Dim cScene As clsScene
		cScene = Me.SceneByID(ScID)

		Dim lngThisChapterID As Integer
		lngThisChapterID = Me.SceneByID(ScID).BelongsToChID
		
		Dim cThisChapter As clsChapter
		cThisChapter = Me.ChapterByID(lngThisChapterID)
		
		Dim lngThisSceneIndex As Integer
		lngThisSceneIndex = cThisChapter.SceneIndex(ScID)
		
		Dim lngThisChapterIndex As Integer
		lngThisChapterIndex = Me.ChapterIndex(lngThisChapterID)

		' blnFirstBubble marks the wrap-around case, where the scene is in the last chapter.
		If lngThisChapterIndex = Me.ChapterCount Then
			blnFirstBubble = True
		End If
		
		If lngThisSceneIndex = cThisChapter.SceneCount Then
			If Me.ChapterCount > 1 Then
				If blnFirstBubble Then
					Dim newChID As Integer
					newChID = Me.ChapterByIndex(1).ID
					cScene.BelongsToChID = newChID
					cThisChapter.RemoveSceneByID(ScID)
					cScene.BelongsToChID = newChID
					Me.ChapterByID(newChID).InsertSceneIDBeforeIndex(ScID, 1)
					Return
				Else
					cThisChapter.RemoveSceneByID(ScID)
					Me.ChapterByIndex(lngThisChapterIndex + 1).InsertSceneIDBeforeIndex(ScID, 1)
					cScene.BelongsToChID = Me.ChapterByIndex(lngThisChapterIndex + 1).ID
					Return
				End If
			End If
		Else
			' Remove, then put back after the scene that was below. For example, with A, B, C,
			' moving A gives B, C after removal and B, A, C after the append.
			Dim BelowScene As Integer
			BelowScene = cThisChapter.SceneIDByIndex(lngThisSceneIndex + 1)
			cThisChapter.RemoveSceneByID(ScID)
			cThisChapter.AppendSceneAfterID(ScID, BelowScene)
		End If
	End Sub
	
	''' <summary>
	''' Returns the 1-based position of the chapter in collection order, or -1 when no chapter has
	''' that ID. It scans linearly on every call.
	''' </summary>
	Public Function ChapterIndex(ByVal ChID As Integer) As Integer
		Dim i As Integer
		ChapterIndex = -1
		For i = 1 To Me.ChapterCount
			If Me.Chapters.ChapterByIndex(i).ID = ChID Then
				ChapterIndex = i
				Exit For
			End If
		Next
	End Function
 	
	''' <summary>
	''' Parses a list such as "12;7;;3", drops empty entries and IDs of zero or less, and returns
	''' the chosen IDs in project chapter order rather than the order given. If chapter 7 comes
	''' before chapter 12 in the project, "12;7" gives 7, 12. CInt throws on a non-numeric entry.
	''' </summary>
	Public Function SelectedChapterIDs(ByVal ChIDsSemiColonSeparated As String, ByVal WithUnused As Boolean) As clsCollection(Of Integer)
		Dim chapterID As Integer
		Dim strChIDs() As String
		Dim lngIDX As Integer
		
		Dim ChapterIDList As New clsCollection(Of Integer)
		Dim SelectedChIDs As New clsCollection(Of Integer)
		strChIDs = ChIDsSemiColonSeparated.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
		For lngIDX = 0 To strChIDs.Length - 1
			chapterID = CInt(strChIDs(lngIDX))
			If chapterID > 0 Then
				' VB's Or does not short-circuit, so ChapterByID is evaluated for each ID even
				' when WithUnused is True.
				If WithUnused Or Not Me.ChapterByID(chapterID).Unused Then
					ChapterIDList.Add(chapterID, CStr(chapterID))
				End If
			End If
		Next lngIDX
		For Each ch As clsChapter In Me.Chapters
			If ChapterIDList.Contains(ch.ID) Then
				SelectedChIDs.Add(ch.ID, CStr(ch.ID))
			End If
		Next
		SelectedChapterIDs = SelectedChIDs
	End Function
	
	''' <summary>
	''' With WithUnused True the raw scene count is returned. Otherwise only the scenes' own Unused
	''' flags are tested; the chapter's Unused flag and type are not, unlike in ChapterWordcount.
	''' </summary>
	Public ReadOnly Property ChapterSceneCount(ByVal ChID As Integer, ByVal WithUnused As Boolean) As Integer
		Get
			Dim cChapter As clsChapter
			Dim lngIDX As Integer
			Dim ThisSceneID As Integer
			cChapter = Me.ChapterByID(ChID)
			
			If WithUnused Then
				ChapterSceneCount = cChapter.SceneCount
			Else
				ChapterSceneCount = 0
				For lngIDX = 1 To cChapter.SceneCount
					ThisSceneID = cChapter.SceneIDByIndex(lngIDX)
					
					If Not Me.SceneByID(ThisSceneID).Unused Then
						ChapterSceneCount = ChapterSceneCount + 1
					End If
				Next
			End If
		End Get
	End Property
	
	''' <summary>
	''' When WithUnused is False, a scene's words count only if the chapter is used, the chapter is
	''' of normal type and the scene is used. An unused or non-normal chapter therefore returns 0
	''' even though its scenes are still visited.
	''' </summary>
	Public ReadOnly Property ChapterWordcount(ByVal ChID As Integer, ByVal WithUnused As Boolean) As Integer
		Get
			Dim cChapter As clsChapter
			Dim cScene As clsScene
			Dim lngIDX As Integer
			
			cChapter = Me.ChapterByID(ChID)
			ChapterWordcount = 0
			For lngIDX = 1 To cChapter.SceneCount
				cScene = SceneByChIDAndIndex(ChID, lngIDX)
				If WithUnused Then
					ChapterWordcount = ChapterWordcount + cScene.Wordcount
				Else
					If Not cChapter.Unused Then
						If cChapter.Type = ChapterTypes.ChapterNormal Then
							If Not cScene.Unused Then
								ChapterWordcount = ChapterWordcount + _
								   cScene.Wordcount
							End If
						End If
					End If
				End If
			Next
		End Get
	End Property
	
	''' <summary>
	''' Overload taking the chapter object, which skips the lookup by ID; RecalcProgressive uses it
	''' while walking the chapters. It applies the same rules as the ID version.
	''' </summary>
	Public ReadOnly Property ChapterWordcount(ByVal Chapter As clsChapter, ByVal WithUnused As Boolean) As Integer
		Get
			Dim cScene As clsScene
			Dim lngIDX As Integer
			ChapterWordcount = 0
			For lngIDX = 1 To Chapter.SceneCount
				cScene = Me.SceneByID(Chapter.SceneIDByIndex(lngIDX))
				If WithUnused Then
					ChapterWordcount = ChapterWordcount + cScene.Wordcount
				Else
					If Not Chapter.Unused Then
						If Chapter.Type = ChapterTypes.ChapterNormal Then
							If Not cScene.Unused Then
								ChapterWordcount = ChapterWordcount + _
								   cScene.Wordcount
							End If
						End If
					End If
				End If
			Next
		End Get
	End Property
	
	''' <summary>
	''' Adds every scene's letter count regardless of unused flags or chapter type; the total is a
	''' Long.
	''' </summary>
	Public ReadOnly Property ChapterLetterCount(ByVal ChID As Integer) As Long
		Get
			Dim cChapter As clsChapter
			Dim cScene As clsScene
			Dim lngIDX As Integer
			
			cChapter = Me.ChapterByID(ChID)
			ChapterLetterCount = 0
			For lngIDX = 1 To cChapter.SceneCount
				cScene = SceneByChIDAndIndex(ChID, lngIDX)
				ChapterLetterCount = ChapterLetterCount + _
				   cScene.Lettercount
			Next
		End Get
	End Property
	
	Public ReadOnly Property ChapterCount() As Integer
		Get
			ChapterCount = cChapters.Count
		End Get
	End Property
	
	Public ReadOnly Property SceneCount() As Integer
		Get
			SceneCount = cScenes.Count
		End Get
	End Property
	
	''' <summary>
	''' A scene counts only when neither it nor its chapter is unused and the chapter is not of the
	''' notes type. Other chapter types still count here, unlike in Wordcount. Or does not
	''' short-circuit, so ChapterByID runs twice for every scene.
	''' </summary>
	Public ReadOnly Property UsedSceneCount() As Integer
		Get
			UsedSceneCount = 0
			For Each cScene As clsScene In Scenes
				If Not (cScene.Unused Or Me.ChapterByID(cScene.BelongsToChID).Unused Or (Me.ChapterByID(cScene.BelongsToChID).Type = ChapterTypes.ChapterNotes)) Then
					UsedSceneCount = UsedSceneCount + 1
				End If
			Next
		End Get
	End Property
	
	Public ReadOnly Property LocationCount() As Integer
		Get
			LocationCount = cLocations.Count
		End Get
	End Property
	
	Public ReadOnly Property ItemCount() As Integer
		Get
			ItemCount = cItems.Count
		End Get
	End Property
	
	Public ReadOnly Property NoteCount() As Integer
		Get
			NoteCount = cNotes.Count
		End Get
	End Property
	
	''' <summary>
	''' Positions are 1-based, as in every index loop in this class.
	''' </summary>
	Private ReadOnly Property ChapterByIndex(ByVal Index As Integer) As clsChapter
		Get
			ChapterByIndex = cChapters.ChapterByIndex(Index)
		End Get
	End Property
	
	Public ReadOnly Property ChapterByID(ByVal ID As Integer) As clsChapter
		Get
			ChapterByID = cChapters.ChapterByID(ID)
		End Get
	End Property
	
	Public ReadOnly Property LocationByIndex(ByVal Index As Integer) As clsLocation
		Get
			LocationByIndex = cLocations.LocationByIndex(Index)
		End Get
	End Property
	
	Public ReadOnly Property LocationByID(ByVal ID As Integer) As clsLocation
		Get
			LocationByID = cLocations.LocationByID(ID)
		End Get
	End Property
	
	Private ReadOnly Property ItemByIndex(ByVal Index As Integer) As clsItem
		Get
			ItemByIndex = cItems.ItemByIndex(Index)
		End Get
	End Property
	
	Public ReadOnly Property ItemByID(ByVal ID As Integer) As clsItem
		Get
			ItemByID = cItems.ItemByID(ID)
		End Get
	End Property
	
	Private ReadOnly Property SceneByIndex(ByVal Index As Integer) As clsScene
		Get
			Return cScenes.SceneByIndex(Index)
		End Get
	End Property
	
	Public ReadOnly Property SceneByID(ByVal ID As Integer) As clsScene
		Get
			Return cScenes.SceneByID(ID)
		End Get
	End Property
	
	''' <summary>
	''' Resolves the chapter's scene ID at the 1-based position, then the scene; ChapterWordcount,
	''' ChapterLetterCount and ExportAsText use it.
	''' </summary>
	Public Function SceneByChIDAndIndex(ByVal ChID As Integer, ByVal IDX As Integer) As clsScene
		Return Me.SceneByID(Me.ChapterByID(ChID).SceneIDByIndex(IDX))
	End Function

	Public ReadOnly Property NoteByID(ByVal ID As Integer) As clsNote
		Get
			NoteByID = cNotes.NoteByID(ID)
		End Get
	End Property
	
	''' <summary>
	''' ID 0 yields a fresh character titled "N/A" that is not added to cChars, so callers showing
	''' "no character" get a placeholder. ProjectIsSane treats a result whose ID is 0 as a missing
	''' character.
	''' </summary>
	Public ReadOnly Property CharByID(ByVal ID As Integer) As clsCharacter
		Get
			If ID = 0 Then
				CharByID = New clsCharacter
				CharByID.Title = "N/A"
			Else
				CharByID = cChars.CharByID(ID)
			End If
		End Get
	End Property
	
	Public ReadOnly Property CharCount() As Integer
		Get
			CharCount = cChars.Count
		End Get
	End Property
	
	Private ReadOnly Property CharByIndex(ByVal Index As Integer) As clsCharacter
		Get
			CharByIndex = cChars.CharByIndex(Index)
		End Get
	End Property
	
	''' <summary>
	''' Tested on the file name only, not on the collections, so a named project with no chapters is
	''' not empty.
	''' </summary>
	Public ReadOnly Property IsEmpty() As Boolean
		Get
			If FileWithPath = "" Then
				IsEmpty = True
			Else
				IsEmpty = False
			End If
		End Get
	End Property
	
	''' <summary>
	''' Setting the name neither locks nor unlocks anything; the lock calls take the name
	''' explicitly.
	''' </summary>
	Public Property FileWithPath() As String
		Get
			FileWithPath = mvarXMLFilename
		End Get
		Set(ByVal Value As String)
			mvarXMLFilename = Value
		End Set
	End Property
	
	Public Property LatexHeaderFile() As String
		Get
			LatexHeaderFile = mvarLatexHeaderFile
		End Get
		Set(ByVal Value As String)
			mvarLatexHeaderFile = Value
		End Set
	End Property
	
	''' <summary>
	''' The title of the LaTeX profile saved last.
	''' </summary>
	Public Property CurrentLatexExporter() As String = ""
	
	''' <summary>
	''' Returns the collection stored in cFields, so changes made through it are saved with the
	''' project fields.
	''' </summary>
	Public ReadOnly Property LatexExporters() As clsCollection(Of String)
		Get
			Return cFields.Collection(ProjectFieldNames.LatexExporters)
		End Get
	End Property
	
	Public Property AppendToEbookPath() As String
		Get
			Return cFields.Field(ProjectFieldNames.AppendToEbookPath)
		End Get
		Set(ByVal Value As String)
			cFields.Field(ProjectFieldNames.AppendToEbookPath) = Value
		End Set
	End Property
	
	''' <summary>
	''' Kept in cFields, so it is saved with the project fields.
	''' </summary>
	Public Property StartBackmatterChID() As Integer
		Get
			' Stored as text in cFields; Val returns 0 for a missing or non-numeric field.
			Return Val(cFields.Field("StartBackmatterChID"))
		End Get
		Set(ByVal Value As Integer)
			cFields.Field("StartBackmatterChID") = CStr(Value)
		End Set
	End Property
	
	''' <summary>
	''' Gives the chapter the type and hands it on to each of its scenes.
	''' </summary>
	Public Sub SetChapterTypeWithScenes(ByVal ChID As Integer, ByVal NewType As ChapterOrSceneType)
		' The chapter's own type is set first, then each scene it lists gets the same type by
		' walking its 1-based scene positions.
		Dim cCh As clsChapter = ChapterByID(ChID)
		cCh.Type = NewType
		For i As Integer = 1 To cCh.SceneCount
			SceneByID(cCh(i)).Type = NewType
		Next
	End Sub
	
	''' <summary>
	''' Regular chapters whose titles start with "Chapter" are numbered again in project order,
	''' as AddMultipleChaptersToProject names them.
	''' </summary>
	Public Sub RenumberChapters()
		' Only regular chapters advance the counter, and only those whose titles start with
		' clsChapter.ObjectName are retitled. For example, with three regular chapters where the
		' middle title doesn't start with that name, the first and third become number 1 and
		' number 3.
		Dim intNum As Integer = 0
		For Each ch As clsChapter In cChapters
			If ch.RegularChapter Then
				intNum += 1
				If ch.Title.StartsWith(clsChapter.ObjectName) Then ch.Title = clsChapter.ObjectName & " " & intNum
			End If
		Next
		' ID 0 tells listeners that the chapter list as a whole changed, not one chapter.
		NotifyChanged(eRecord.eChapter, 0)
	End Sub
	
	''' <summary>
	''' A scene already in the trash stays there. The trash chapter is created on demand
	''' by TrashChapter, and Unused keeps the scene out of word counts.
	''' </summary>
	Public Sub MoveSceneToTrash(ByVal ScID As Integer)
		Dim cScene As clsScene
		cScene = Me.SceneByID(ScID)
		Dim cChapter As clsChapter
		
		' The scene's current chapter comes from BelongsToChID, so that link must be correct
		' before trashing.
		cChapter = ChapterByID(cScene.BelongsToChID)
		'Remove from current chap and add to trash chap
		If cChapter.ID <> Me.TrashID Then
			' TrashChapter is called twice here: the first call creates the trash chapter if none
			' exists, and later calls find and return the same one.
			cChapter.RemoveSceneByID(ScID)
			Me.TrashChapter.AddSceneID(ScID)
			cScene.BelongsToChID = Me.TrashChapter.ID
			cScene.Unused = True
		End If
	End Sub
	
	''' <summary>
	''' Returns the ID of the first chapter flagged IsTrash, or -1 when there is none; it rescans
	''' the chapters on every call.
	''' </summary>
	Public Function TrashID() As Integer
		For Each ch As clsChapter In cChapters
			If ch.IsTrash Then
				TrashID = ch.ID
				Exit Function
			End If
		Next
		TrashID = -1
	End Function
	
	''' <summary>
	''' Creates the trash chapter on first use. It is flagged unused so word counts skip it and
	''' given a high SortOrder of 10000, and the Added event is raised only when the collection
	''' accepts it.
	''' </summary>
	Public Function TrashChapter() As clsChapter
		If TrashID() = -1 Then
			Dim TChapter As New clsChapter
			TChapter.IsTrash = True
			TChapter.Unused = True
			TChapter.Title = "Trash"
			TChapter.DescText = "This chapter was created automatically to hold deleted scenes."
			TChapter.SortOrder = 10000
			
			If cChapters.AddChapter(TChapter) = True Then
				RaiseEvent DidSomething(eDidWhat.Added, eRecord.eChapter, TChapter.ID)
			End If
		End If
		TrashChapter = Me.ChapterByID(TrashID)
	End Function
	
	''' <summary>
	''' Removes only the chapter; scenes it listed stay in cScenes with BelongsToChID still naming
	''' it, so callers must rehome them first.
	''' </summary>
	Public Sub RemoveChapterOnlyByID(ByVal ID As Integer)
		cChapters.RemoveChapterByID(ID)
		RaiseEvent DidSomething(eDidWhat.Removed, eRecord.eChapter, ID)
	End Sub

	''' <summary>
	''' Ordinary chapters send their scenes to the trash; the trash chapter's own scenes are only
	''' unlinked from it. SceneCount is read once at loop start and each pass removes the scene at
	''' position 1, so three scenes give three passes that empty the list from the front.
	''' </summary>
	Public Sub RemoveChapterANDScenesByID(ByVal ChapterID As Integer)
		' Remove scenes
		Dim cChapter As clsChapter
		Dim lngIDX As Integer
		Dim SceneID As Integer
		
		cChapter = cChapters.ChapterByID(ChapterID)
		
		For lngIDX = 1 To cChapter.SceneCount
			SceneID = cChapter.SceneIDByIndex(1)
			
			' Remove the scene unless if it is in the trash already
			If ChapterID <> TrashID() Then
				MoveSceneToTrash(SceneID)
			Else
				cChapter.RemoveSceneByID(SceneID)
			End If
		Next
		' Remove chapter
		cChapters.RemoveChapterByID(ChapterID)
		RaiseEvent DidSomething(eDidWhat.Removed, eRecord.eChapter, ChapterID)
	End Sub
	
	''' <summary>
	''' Detaches the character from every scene before deleting it, so no scene keeps a dangling ID.
	''' An exception is logged, and the Removed event is skipped if it occurs first.
	''' </summary>
	Public Sub RemoveCharByID(ByVal ID As Integer)
		Dim cScene As clsScene
		Try
			Dim lngIDX As Integer
			For lngIDX = 1 To Me.SceneCount
				cScene = SceneByIndex(lngIDX)
				cScene.RemoveCharByID(ID)
			Next
			cChars.RemoveCharByID(ID)
			RaiseEvent DidSomething(eDidWhat.Removed, eRecord.eCharacter, ID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	''' <summary>
	''' Only a scene already in the trash is deleted from cScenes. Any other scene is moved to the
	''' trash, so a full delete takes two calls. The Removed event is raised in both cases.
	''' </summary>
	Public Sub RemoveSceneByID(ByVal ScID As Integer)
		Dim cChapter As clsChapter
		Dim cTrash As clsChapter
		Try
			If Me.SceneByID(ScID).BelongsToChID = Me.TrashID Then
				cTrash = Me.TrashChapter
				cTrash.RemoveSceneByID(ScID)
				Me.Scenes.RemoveSceneByID(ScID)
			Else
				For Each cChapter In Me.Chapters
					If cChapter.ContainsSceneID(ScID) = True Then
						Me.MoveSceneToTrash(ScID)
					End If
				Next
			End If
			RaiseEvent DidSomething(eDidWhat.Removed, eRecord.eScene, ScID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	''' <summary>
	''' Clears the location from every scene first, then deletes it; errors are logged and not
	''' rethrown.
	''' </summary>
	Public Sub RemoveLocationByID(ByVal ID As Integer)
		Dim cScene As clsScene
		Try
			Dim lngIDX As Integer
			For lngIDX = 1 To Me.SceneCount
				cScene = SceneByIndex(lngIDX)
				cScene.RemoveLocationByID(ID)
			Next

			cLocations.RemoveLocationByID(ID)
			RaiseEvent DidSomething(eDidWhat.Removed, eRecord.eLocation, ID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	''' <summary>
	''' Same order as RemoveLocationByID: detach from all scenes, then delete and raise Removed.
	''' </summary>
	Public Sub RemoveItemByID(ByVal ID As Integer)
		Dim cScene As clsScene
		Try
			Dim lngIDX As Integer
			For lngIDX = 1 To Me.SceneCount
				cScene = SceneByIndex(lngIDX)
				cScene.RemoveItemByID(ID)
			Next
			cItems.RemoveByID(ID)
			RaiseEvent DidSomething(eDidWhat.Removed, eRecord.eItem, ID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	''' <summary>
	''' Unlike the other removals this raises no DidSomething event, and no scene is touched.
	''' </summary>
	Public Sub RemoveNoteByID(ByVal ID As Integer)
		cNotes.RemoveNoteByID(ID)
	End Sub
	
	''' <summary>
	''' The folder of the project file; every subfolder property and the test-write probe derive
	''' from it.
	''' </summary>
	Public Function ProjectPath() As String
		ProjectPath = cFile.PathOnly(mvarXMLFilename)
	End Function

	Public ReadOnly Property ExportFolder() As String
		Get
			Return System.IO.Path.Combine(cFile.PathOnly(mvarXMLFilename), "Export")
		End Get
	End Property

	''' <summary>
	''' Clears, extracts, then checks references with ProjectIsSane. A failed extraction or an
	''' indexing problem becomes an exception that is logged and rethrown, so callers get True or an
	''' exception, never False.
	''' </summary>
	Public Function LoadProjectFromXML(ByVal strProjectPath As String, ByVal XMLData As String) As Boolean
		Dim blnOK As Boolean
		Dim ex As Exception
		blnOK = True

		Try
			Me.Clear(False, False)
			cLog.AddAction("Extracting project from xml")
			blnOK = ExtractEntireProjectFromXML(strProjectPath, XMLData)
			If blnOK Then 
				RaiseEvent Progress("Loading Complete")
				If Not Me.ProjectIsSane Then
					Throw New Exception("Indexing error in project file")
				End If
			End If
			If blnOK Then
				cLog.AddAction("Project extracted")
			Else
				cLog.AddAction("Project extraction failed")
				Throw New Exception("Project extraction failed")
			End If
		Catch ex
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Throw ex
		End Try

		Return blnOK
	End Function
	
	''' <summary>
	''' Reads a whole project from XML text. The version comes from the root tag, checked newest
	''' first, and text with none of the three tags throws. Chapters, scenes, locations, characters
	''' and items must each parse, or blnOK goes False and the remaining sections are skipped.
	''' Notes, variables, custom exports and word logs only log a failure.
	''' </summary>
	Public Function ExtractEntireProjectFromXML(ByVal strProjectPath As String, ByVal XMLData As String) As Boolean
		
		Dim blnOK As Boolean
		Dim strData As String
		blnOK = True
		strData = ""
		Me.Clear(False, False)
		Dim lngProjectVer As Integer
		
		Try
			' Make sure it is a valid project file
			If XMLData.Contains("<YWRITER7>") Then
				lngProjectVer = 7
				cLog.Add("Version 7 project")
			ElseIf XMLData.Contains("<YWRITER6>") Then
				lngProjectVer = 6
				cLog.Add("Version 6 project")
			ElseIf XMLData.Contains("<YWRITER5>") Then
				lngProjectVer = 5
				cLog.Add("Version 5 project")
			Else
				Throw New Exception("Unrecognised Project. Only versions " & MinYWFileVersion & " to " & MaxYWFileVersion & " are supported.")
			End If
            
			'Load Project data
			strData = cXML.ExtractWithTags(XMLData, "<PROJECT>", "</PROJECT>")
			' CreateFromXML sets mvarUsingYWVersion through UpdateFromXML, and the scene load
			' below depends on that version.
			If Not CreateFromXML(strData, lngProjectVer) Then
				cLog.AddError("Load failed ... unable to extract project data from " & Me.FileWithPath(), _
				    System.Reflection.MethodBase.GetCurrentMethod())
				blnOK = False
			End If
            
			If blnOK Then
				Dim bPersistPasswords As Boolean
				bPersistPasswords = UsePassword
			End If
            
			' Load Chapter data
			If blnOK Then
				RaiseEvent Progress("Loading Chapters")
				strData = cXML.ExtractWithTags(XMLData, "<CHAPTERS>", "</CHAPTERS>")
				' Chapters are loaded before scenes; the reconciliation pass at the end walks
				' chapter scene lists, so both must be in place first.
				If Not cChapters.CreateFromXML(strData) Then
					cLog.AddAction("Load failed ... unable to extract chapter data from " & Me.FileWithPath())
					blnOK = False
				End If
			End If
			' Load Scene data
			If blnOK Then
				RaiseEvent Progress("Loading Scenes")
				strData = cXML.ExtractWithTags(XMLData, "<SCENES>", "</SCENES>")
				' Scenes get the version and the project folder, which version 5 needs because its
				' scene text lives in separate files.
				If Not cScenes.CreateFromXML(strData, mvarUsingYWVersion, strProjectPath) Then
					cLog.AddAction("Load failed ... unable to extract scene data / load scenes from " & Me.FileWithPath())
					blnOK = False
				End If
			End If
			' Load Location data
			If blnOK Then
				RaiseEvent Progress("Loading Locations")
				strData = cXML.ExtractWithTags(XMLData, "<LOCATIONS>", "</LOCATIONS>")
				If Not cLocations.CreateFromXML(strData) Then
					cLog.AddAction("Load failed ... unable to extract location data from " & Me.FileWithPath())
					blnOK = False
				End If
			End If
			' Load Character data
			If blnOK Then
				RaiseEvent Progress("Loading Characters")
				strData = cXML.ExtractWithTags(XMLData, "<CHARACTERS>", "</CHARACTERS>")
				If Not cChars.CreateFromXML(strData) Then
					cLog.AddAction("Load failed ... unable to extract character data from " & Me.FileWithPath())
					blnOK = False
				End If
			End If
			' Load Items data
			If blnOK Then
				RaiseEvent Progress("Loading Items")
				strData = cXML.ExtractWithTags(XMLData, "<ITEMS>", "</ITEMS>")
				If Not cItems.CreateFromXML(strData) Then
					cLog.AddAction("Load failed ... unable to extract items data from " & Me.FileWithPath())
					blnOK = False
				End If
			End If

			'project notes
			If blnOK Then
				RaiseEvent Progress("Loading Notes")
				strData = cXML.ExtractWithTags(XMLData, "<PROJECTNOTES>", "</PROJECTNOTES>")
				' Failures from here on are only logged and leave blnOK True, so a project with
				' damaged notes, variables, exports or logs still loads.
				If Not cNotes.CreateFromXML(strData) Then
					cLog.AddAction("Unable to extract notes data from " & Me.FileWithPath())
				End If
			End If

			'project vars
			If blnOK Then
				RaiseEvent Progress("Loading Variables")
				strData = cXML.ExtractWithTags(XMLData, "<PROJECTVARS>", "</PROJECTVARS>")
				If Not cVars.CreateFromXML(strData) Then
					cLog.AddAction("Unable to extract variables from " & Me.FileWithPath())
				End If
			End If

			'project custom exports
			If blnOK Then
				RaiseEvent Progress("Loading Custom Exports")
				strData = cXML.ExtractWithTags(XMLData, "<PROJECTEXPS>", "</PROJECTEXPS>")
				If Not cExports.CreateFromXML(strData) Then
					cLog.AddAction("Unable to extract Custom Exports from " & Me.FileWithPath())
				End If
			End If

			' Load WordLogs data
			If blnOK Then
				RaiseEvent Progress("Loading Wordcount Logs")
				strData = cXML.ExtractWithTags(XMLData, "<WCLog>", "</WCLog>")
				If Not mvarWordLogs.CreateFromXML(strData) Then
					cLog.AddAction("Unable to extract wordcount log data from " & Me.FileWithPath())
				End If
			End If
			' Check each scene points back to its chapter
			If blnOK Then
				' The chapter lists win over BelongsToChID. For example, a scene listed by chapter
				' 4 that claims chapter 9 is set to 4 and logged. A scene with ID 0 or less is
				' skipped, the same test ProjectIsSane uses for a scene that doesn't exist.
				Dim cCH As clsChapter
				Dim cSc As clsScene
				For Each cCH In Me.Chapters
					For lngSceneIDX As Integer = 1 To cCH.SceneCount()
						cSc = Me.SceneByID(cCH.SceneIDByIndex(lngSceneIDX))
						If cSc.ID > 0 Then
							If cSc.BelongsToChID <> cCH.ID Then
								cLog.AddAction("Scene ID " & cSc.ID & " says it belongs to chapter ID " & cSc.BelongsToChID & " but should be " & cCH.ID & ". Fixed")
								cSc.BelongsToChID = cCH.ID
							End If
						End If
					Next
				Next
			End If
		Catch ex As Exception
			' Logged and rethrown, so LoadProjectFromXML and its callers see the exception.
			blnOK = False
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Throw ex
		End Try
        
		Return blnOK
	End Function
    
	''' <summary>
	''' Writes immediately, subject to the overlapping-save guard in SaveProject.
	''' </summary>
	Public Function CriticalSave() As Boolean
		Return Save(True)
	End Function
    
	''' <summary>
	''' RequestSave and QuickSave only queue a token and return True; the timer does the writing
	''' later.
	''' </summary>
	Public Function RequestSave() As Boolean
		Return Save(False)
	End Function
    
	Public Function QuickSave() As Boolean
		Return Save(False)
	End Function
    
	''' <summary>
	''' Forces the extension to match the current version before saving. For example, "Book.yw6"
	''' under version 7 becomes "Book.yw7" and is written under that name. The empty-name check runs
	''' again in SaveProject.
	''' </summary>
	Private Function Save(ByVal CriticalSave As Boolean) As Boolean
		Try
			If mvarXMLFilename = "" Then
				Throw New System.Exception("Project file name cannot be empty in SaveProject")
			End If
			mvarXMLFilename = cFile.FileWithoutExt(mvarXMLFilename) & Me.ProjectExtension
			Return SaveProject(CriticalSave)
		Catch ex As Exception
			Throw ex
		End Try
	End Function
	
	Private Function SaveProject(ByVal CriticalSave As Boolean) As Boolean

		Try
			If mvarXMLFilename.Length = 0 Then
				' No filename yet
				Throw New Exception("Project file name cannot be empty in SaveProject")
			End If

			' A non-critical call only queues a token and reports success without touching the
			' disk.
			If Not CriticalSave Then
				colSaveTokens.Add(strSaveToken)
				Return True
			End If

			' A critical save during another one returns False before the token collection is
			' cleared, so SaveTimer_Tick can try again on its next tick.
			If mvarSaving Then
				cLog.AddAction("Project save cancelled - another save is already in progress", System.Reflection.MethodBase.GetCurrentMethod())
				Return False
			Else
				mvarSaving = True
			End If

			' Stopped so no autosave starts mid-write; it is restarted after the write attempt,
			' whatever its outcome.
			SaveTimer.Stop()

			Dim strSaveError As String
			Dim strXMLData As String = ""

			' Get latest word count for the info file
			UpdateWCLog()

			' The previous file is copied to a ".bak" name before it is overwritten. A failure is
			' only logged, so the save still goes ahead.
			Try
				If Not CopyCurrentProjectFile(Me) Then
					cLog.AddAction("Unable to rename current project to a .bak file")
				End If
			Catch ex As Exception
				cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			End Try

			Try
				' Check we have a directory
				Dim strNewFilename As String
				' The project folder and its standard subfolders are made on every critical save,
				' so a project moved to a new folder gets them back.
				cFile.MkMissingDir(Me.ProjectPath)

				MakeSubFolders()

				' Check we can write
				strNewFilename = System.IO.Path.Combine(Me.ProjectPath, "TestWrite.dat")
				' A scratch file probes whether the folder is writable before the project file is
				' touched; it is erased again on success.
				If cFile.WriteTextFile(strNewFilename, "Test data", False) = False Then
					strSaveError = "The folder you have chosen appears to be read-only. Please specify a new folder."
					cLog.AddAction(strSaveError, System.Reflection.MethodBase.GetCurrentMethod())
					Throw New System.IO.IOException("ErrMsg", 23001)
				End If
				cFile.EraseFile(strNewFilename)

				RaiseEvent Progress("Saving project")
				cLog.AddAction("Saving project to " & Me.FileWithPath)
				Dim dStart As System.DateTime
				dStart = System.DateTime.Now
				cLog.AddAction("Packing project into XML data")
				' The whole project is built as one string before any write, so a packing failure
				' leaves the existing file untouched.
				strXMLData = Me.EntireProjectAsXML
				Try
					cLog.AddAction("Took " & System.DateTime.Now.Subtract(dStart).TotalMilliseconds & " ms")
				Catch oops As Exception
				End Try

				Dim blnSaved As Boolean = False
				blnSaved = cFile.WriteUnicodeForced(Me.FileWithPath, strXMLData)
				If blnSaved = False Then
					' Possible lock file on the file
					cLog.AddAction("Project file in use while trying to save. Waiting " & "3" & " seconds.")
					blnSaved = cFile.WriteUnicodeForced(Me.FileWithPath, strXMLData)
					If blnSaved = False Then
						' Still no good. Save it to a different name and ask
						blnSaved = cFile.WriteUnicodeForced(Me.FileWithPath + "_retry." + cFile.ExtOnly(Me.FileWithPath), strXMLData)
						cLog.AddAction("Project file STILL in use while trying to save. Displaying dialog to user.")
					End If
				End If

				' Version 5 keeps scene text in separate files, so these are written after the XML
				' whether or not the XML write succeeded. A scene file not written fails the save.
				If mvarUsingYWVersion = 5 Then
					If Not Me.Scenes.SaveScenesText(Me.ProjectPath) Then blnSaved = False
				End If

				' Success clears the save flag. Failure throws an IOException that the catch below
				' logs, returning False and also clearing the flag.
				If blnSaved Then
					cLog.AddAction("Project save complete", System.Reflection.MethodBase.GetCurrentMethod())
					SaveProject = True

					mvarSaving = False
				Else
					Throw New System.IO.IOException("Error saving your project", 23000)
				End If

			Catch ex As Exception
				cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
				SaveProject = False
				mvarSaving = False
			End Try

			' Reached after any write attempt, successful or not, so queued tokens are dropped and
			' the timer restarts. Only the early return for an overlapping save leaves tokens in
			' place.
			colSaveTokens.Clear()
			SaveTimer.Start()

			Try
				' Flushing the action log must not turn a finished save into a failure, so its
				' errors are ignored.
				cLog.WriteActionsToLog()
			Catch ex As Exception

			End Try

		Catch ex As Exception
			' Only exceptions from outside the inner write block arrive here, such as an empty
			' file name; they are logged and rethrown.
			cLog.AddAction(ex.Message, System.Reflection.MethodBase.GetCurrentMethod())
			Throw ex
		End Try
	End Function
	
	''' <summary>
	''' Output order is header, root open, PROJECT block, locations, items, characters, notes,
	''' variables, exports, scenes, chapters, word logs and root close. Version 5 gets its own
	''' header and 6 and 7 share the UTF header. Errors in the smaller collections are only logged,
	''' but scene or word-log errors propagate, so SaveProject writes nothing.
	''' </summary>
	Public Function EntireProjectAsXML() As String
		Dim strData As System.Text.StringBuilder
		strData = New System.Text.StringBuilder
		
		Try
			If mvarUsingYWVersion = 5 Then
				strData.AppendLine(cXML.XMLHeaderV5)
			Else
				strData.AppendLine(cXML.XMLHeaderUTF)
			End If
			
			strData.AppendLine("<YWRITER" & mvarUsingYWVersion & ">")
			strData.AppendLine(DataAsXML)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
		
		' A project with no chapters is still written; this is only logged.
		If cChapters.Count = 0 Then
			cLog.AddAction("No chapters in project")
		End If

		Try
			' Pack up the data
			If Not cLocations.WriteXML(strData) Then
				cLog.AddAction("Error packing locations into project")
			End If
			If Not cItems.WriteXML(strData) Then
				cLog.AddAction("Error packing items into project")
			End If
			If Not cChars.WriteXML(strData) Then
				cLog.AddAction("Error packing characters into project")
			End If
			If Not cNotes.WriteXML(strData) Then
				cLog.AddAction("Error packing notes into project")
			End If
			If Not cVars.WriteXML(strData) Then
				cLog.AddAction("Error packing vars into project")
			End If
			If Not cExports.WriteXML(strData) Then
				cLog.AddAction("Error packing exports into project")
			End If
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try

		Try
			strData.Append(cScenes.DataAsXML(mvarUsingYWVersion))
		Catch ex As Exception
			Throw ex
		End Try
		
		Try
			If Not cChapters.WriteXML(strData) Then
				cLog.AddAction("Error packing chapters into project")
			End If
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try

		Try
			strData.Append(mvarWordLogs.DataAsXML)
		Catch ex As Exception
			Throw ex
		End Try
        
		strData.AppendLine("</YWRITER" & mvarUsingYWVersion & ">")
        
		Return strData.ToString
	End Function
	
	Public Sub EditChar(ByVal ID As Integer)
		' The Edit methods only raise DoEdit with the record kind and ID; the handler decides what
		' editing means.
		RaiseEvent DoEdit(eRecord.eCharacter, ID)
	End Sub
	
	Public Sub EditItem(ByVal ID As Integer)
		RaiseEvent DoEdit(eRecord.eItem, ID)
	End Sub
	
	Public Sub EditLoc(ByVal ID As Integer)
		RaiseEvent DoEdit(eRecord.eLocation, ID)
	End Sub
	
	Public Sub EditChapter(ByVal ID As Integer)
		RaiseEvent DoEdit(eRecord.eChapter, ID)
	End Sub
	
	Public Sub EditScene(ByVal ID As Integer)
		RaiseEvent DoEdit(eRecord.eScene, ID)
	End Sub
	
	''' <summary>
	''' The Added event is raised after cChars.AddChar, so it carries the ID the collection gave;
	''' AddNewChar and PasteChars read that ID back the same way.
	''' </summary>
	Public Sub AddChar(ByRef cChr As clsCharacter)
		Try
			cChars.AddChar(cChr)
			RaiseEvent DidSomething(eDidWhat.Added, eRecord.eCharacter, cChr.ID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	Public Function AddNewChar() As Integer
		Dim NewChar As New clsCharacter
		NewChar.Title = "New Character"
		AddChar(NewChar)
		AddNewChar = NewChar.ID
	End Function
	
	''' <summary>
	''' The new scene is appended to the end of the chapter and its new ID returned.
	''' </summary>
	Public Function AddNewScene(ByVal BelongsToChID As Integer) As Integer
		Dim NewScene As New clsScene
		NewScene.Title = "New Scene"
		Me.AddSceneToProjectAndChapter(NewScene, BelongsToChID)
		AddNewScene = NewScene.ID
	End Function
	
	''' <summary>
	''' BeforeSceneIndex 0 appends; any other value is a 1-based position to insert before.
	''' </summary>
	Public Function AddNewScene(ByVal BelongsToChID As Integer, ByVal BeforeSceneIndex As Integer) As Integer
		Dim NewScene As New clsScene
		NewScene.Title = "New Scene"
		Me.AddSceneToProjectAndChapter(NewScene, BelongsToChID, BeforeSceneIndex)
		AddNewScene = NewScene.ID
	End Function
	
	''' <summary>
	''' Scans titles from last to first, strips every "Chapter" and converts the rest. A title that
	''' fails to convert keeps the previous value of intChapterNum, which cannot raise the maximum.
	''' For example, "Chapter 3", "Prologue", "Chapter 7" give 7, so the new title is "Chapter 8".
	''' </summary>
	Public Function AddNewChapter() As Integer
		Dim intChapterNum As Integer
		Dim intNextChapterNumber As Integer
		Dim intChapterIDX As Integer
	
		intChapterNum = 0
		intNextChapterNumber = 0
		intChapterIDX = Me.ChapterCount

		While intChapterIDX > 0
			Try
				intChapterNum = CInt(Replace(ChapterByIndex(intChapterIDX).Title, "Chapter", ""))
			Catch ex As Exception
			End Try
			If intChapterNum > intNextChapterNumber Then intNextChapterNumber = intChapterNum
			intChapterIDX -= 1
		End While

		intNextChapterNumber = intNextChapterNumber + 1

		Dim NewChapter As New clsChapter
		NewChapter.Title = "Chapter " & intNextChapterNumber
		Me.AddChapter(NewChapter)
		AddNewChapter = NewChapter.ID
	End Function
	
	''' <summary>
	''' Inserts after the chapter's current position, then renumbers every chapter's SortOrder 1 to
	''' n in collection order, so the provisional newNum + 1 only matters until that pass. Returns
	''' the new chapter's ID.
	''' </summary>
	Public Function InsertChapterAfter(ByVal ChID As Integer) As Integer
		Dim newNum As Integer
		Dim oldpos As Integer
		newNum = Me.ChapterByID(ChID).SortOrder
		oldpos = Me.ChapterIndex(ChID)
		Dim newChap As New clsChapter
		newChap.Title = "New Chapter"
		newChap.SortOrder = newNum + 1
		' Calls the overload taking a chapter object and a position, which raises the Added event.
		Me.InsertChapterAfter(newChap, oldpos)
		Dim ch As clsChapter
		Dim intCount As Integer
		intCount = 0
		For Each ch In cChapters
			intCount = intCount + 1
			ch.SortOrder = intCount
		Next
		Return newChap.ID
	End Function
	
	''' <summary>
	''' Invisible is set before adding, so the Added event already sees the final flag.
	''' </summary>
	Public Function AddNewItem(ByVal Invisible As Boolean) As Integer
		Dim NewItem As New clsItem
		NewItem.Title = "New Item"
		NewItem.Invisible = Invisible
		AddItem(NewItem)
		AddNewItem = NewItem.ID
	End Function
	
	Public Function AddNewLocation(ByVal Invisible As Boolean) As Integer
		Dim NewLoc As New clsLocation
		NewLoc.Title = "New Location"
		NewLoc.Invisible = Invisible
		AddLocation(NewLoc)
		AddNewLocation = NewLoc.ID
	End Function
	
	Public Sub AddChapter(ByRef cChapter As clsChapter)
		Try
			cChapters.AddChapter(cChapter)
			RaiseEvent DidSomething(eDidWhat.Added, eRecord.eChapter, cChapter.ID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	''' <summary>
	''' Unlock errors are swallowed so clearing always proceeds. After every collection is emptied,
	''' CreateFromXML on an empty string resets the project-level fields to what the XML extractors
	''' give for missing tags, and the version is fixed at 7.
	''' </summary>
	Public Sub Clear(ByVal FilenameToo As Boolean, ByVal Unlock As Boolean)
		Try
			If Unlock Then
				If Me.FileWithPath.Length > 0 Then
					UnlockProject(Me.FileWithPath)
				End If
			End If
		Catch
		End Try
		' Loads call Clear with FilenameToo False, so the name set just before loading survives.
		If FilenameToo Then mvarXMLFilename = ""
		cChapters.Clear()
		cChars.Clear()
		cLocations.Clear()
		cScenes.Clear()
		cItems.Clear()
		cNotes.Clear()
		cVars.Clear()
		cFields.Clear()
		ClearWordLogs()
		CreateFromXML("", 7)
		mvarUsingYWVersion = 7
	End Sub
	
	Public Sub ClearWordLogs()
		mvarWordLogs.Clear()
	End Sub

	''' <summary>
	''' Same steps as AddChar: add to cChars, then raise Added with the assigned ID.
	''' </summary>
	Public Sub InsertCharacter(ByRef Character As clsCharacter)
		Try
			cChars.AddChar(Character)
			RaiseEvent DidSomething(eDidWhat.Added, eRecord.eCharacter, Character.ID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	''' <summary>
	''' Before is passed straight to the chapter collection; its meaning as an index or an ID is
	''' that collection's rule.
	''' </summary>
	Public Sub InsertChapterBefore(ByRef Chapter As clsChapter, ByVal Before As Integer)
		Try
			cChapters.InsertChapterBefore(Chapter, Before)
			RaiseEvent DidSomething(eDidWhat.Added, eRecord.eChapter, Chapter.ID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	Public Sub InsertChapterAfter(ByRef Chapter As clsChapter, ByVal After As Integer)
		Try
			cChapters.InsertChapterAfter(Chapter, After)
			RaiseEvent DidSomething(eDidWhat.Added, eRecord.eChapter, Chapter.ID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	''' <summary>
	''' BelongsToChID is set before AddScene, and the chapter link is made after it, so the scene
	''' already has its ID when the chapter lists it. Errors are logged, not rethrown.
	''' </summary>
	Public Sub AddSceneToProjectAndChapter(ByRef Scene As clsScene, ByVal BelongsToChID As Integer)
		Try
			Scene.BelongsToChID = BelongsToChID
			cScenes.AddScene(Scene)
			Me.ChapterByID(BelongsToChID).AddSceneID(Scene.ID)
			cLog.AddAction("Added scene ID: " & Scene.ID & " Title: " & Scene.Title)
			RaiseEvent DidSomething(eDidWhat.Added, eRecord.eScene, Scene.ID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	''' <summary>
	''' BeforeSceneIndex 0 appends; otherwise the scene is inserted before that 1-based position in
	''' the chapter.
	''' </summary>
	Public Sub AddSceneToProjectAndChapter(ByRef Scene As clsScene, ByVal BelongsToChID As Integer, ByVal BeforeSceneIndex As Integer)
		Try
			Scene.BelongsToChID = BelongsToChID
			cScenes.AddScene(Scene)
			If BeforeSceneIndex = 0 Then
				Me.ChapterByID(BelongsToChID).AddSceneID(Scene.ID)
			Else
				Me.ChapterByID(BelongsToChID).InsertSceneIDBeforeIndex(Scene.ID, BeforeSceneIndex)
			End If
			RaiseEvent DidSomething(eDidWhat.Added, eRecord.eScene, Scene.ID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	Public Sub AddLocation(ByRef Location As clsLocation)
		Try
			cLocations.AddLocation(Location)
			RaiseEvent DidSomething(eDidWhat.Added, eRecord.eLocation, Location.ID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	Public Sub AddItem(ByRef Item As clsItem)
		Try
			cItems.AddItem(Item)
			RaiseEvent DidSomething(eDidWhat.Added, eRecord.eItem, Item.ID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	''' <summary>
	''' Raises Added with eNote, unlike RemoveNoteByID, which raises nothing.
	''' </summary>
	Public Sub AddNote(ByRef cNote As clsNote)
		Try
			cNotes.AddNote(cNote)
			RaiseEvent DidSomething(eDidWhat.Added, eRecord.eNote, cNote.ID)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	''' <summary>
	''' Turns the scene collection's numeric progress into Progress text, e.g. "Loading Scene 12".
	''' </summary>
	Private Sub cScenes_LoadingNum(ByVal Scenenum As Integer) Handles cScenes.LoadingNum
		RaiseEvent Progress("Loading Scene " & Scenenum)
	End Sub
	
	Private Sub cScenes_SavingNum(ByVal Scenenum As Integer) Handles cScenes.SavingNum
		RaiseEvent Progress("Saving Scene " & Scenenum)
	End Sub
	
	''' <summary>
	''' Builds the PROJECT block from the project-level fields and cFields. It returns Nothing on an
	''' exception, which the caller's AppendLine writes as an empty line.
	''' </summary>
	Private Function DataAsXML() As String
		Dim strData As System.Text.StringBuilder
		Dim strIndent As String
		Dim strLine As String
		Dim ex As Exception
		Dim intIDX As Integer
		
		strData = New System.Text.StringBuilder
		strIndent = vbTab & vbTab
		strLine = ""
		
		Try
			strData.AppendLine(vbTab & "<PROJECT>")
			' Ver is written as 7 for version 7 and as 5 for both 5 and 6. Loading takes the
			' version from the root tag, not from Ver.
			If mvarUsingYWVersion = 7 Then
				strLine = strIndent & cXML.EncloseInt(7, "Ver")
			Else
				strLine = strIndent & cXML.EncloseInt(5, "Ver")
			End If
			strData.AppendLine(strLine)

			strLine = strIndent & cXML.EncloseCData(mvarTitle, "<Title>", "</Title>")
			strData.AppendLine(strLine)

			strLine = strIndent & cXML.EncloseCData(mvarAuthorName, "<AuthorName>", "</AuthorName>")
			strData.AppendLine(strLine)

			strLine = strIndent & cXML.EncloseCData(mvarBio, "<Bio>", "</Bio>")
			strData.AppendLine(strLine)

			strLine = strIndent & cXML.EncloseCData(mvarDesc, "<Desc>", "</Desc>")
			strData.AppendLine(strLine)

			' Only field titles 1 to 4 are saved, matching the read loop in UpdateFromXML.
			For intIDX = 1 To 4
				strLine = strIndent & cXML.EncloseCData(mvarFieldTitle(intIDX), "<FieldTitle" & intIDX & ">", "</FieldTitle" & intIDX & ">")
				strData.AppendLine(strLine)
			Next
			
			' Both tags are written only when a password is in use; when they are absent,
			' CreateFromXML reads UsePassword as False.
			If mvarUsePassword = True Then
				strLine = strIndent & cXML.EncloseBase64(mvarPassword, "<Password>", "</Password>")
				strData.AppendLine(strLine)
				strLine = strIndent & cXML.EncloseBool(mvarUsePassword, "<UsePassword>", "</UsePassword>")
				strData.AppendLine(strLine)
			End If
			
			' Only the date part is stored, so the time of the last full backup is lost on reload.
			strLine = strIndent & cXML.EncloseDate(mvarLastFullBackup.Date, "LastFullBackup")
			strData.AppendLine(strLine)
            
			strLine = strIndent & cXML.EncloseInt(mvarWordTarget, "WordTarget")
			strData.AppendLine(strLine)
			strLine = strIndent & cXML.EncloseDate(mvarWordTargetStartDate, "WordTargetStartDate")
			strData.AppendLine(strLine)
			strLine = strIndent & cXML.EncloseDate(mvarWordTargetEndDate, "WordTargetEndDate")
			strData.AppendLine(strLine)
			strLine = strIndent & cXML.EncloseInt(mvarWordCountStart, "WordCountStart")
			strData.AppendLine(strLine)
			
			strLine = strIndent & cXML.EncloseInt(mvarEndFrontMatterChID, "<EndFrontMatterChID>", "</EndFrontMatterChID>")
			strData.AppendLine(strLine)
			strLine = strIndent & cXML.EncloseInt(mvarEndMiddleChID, "<EndMiddleChID>", "</EndMiddleChID>")
			strData.AppendLine(strLine)
			strLine = strIndent & cXML.EncloseInt(mvarEndBeginningChID, "<EndBeginningChID>", "</EndBeginningChID>")
			strData.AppendLine(strLine)
			
			strLine = strIndent & cXML.EncloseBool(mvarLatexSingleQuotes, "LatexSingleQuotes")
			strData.AppendLine(strLine)
			strLine = strIndent & cXML.EncloseBool(mvarLatexSuppressChapterTitles, "LatexSuppressChapterTitles")
			strData.AppendLine(strLine)
			
			strLine = strIndent & cXML.EncloseString(mvarLatexSceneDivider, "LatexSceneDivider")
			strData.AppendLine(strLine)
			strLine = strIndent & cXML.EncloseString(mvarHtmlSceneDivider, "HtmlSceneDivider")
			strData.AppendLine(strLine)
			
			strLine = strIndent & cXML.EncloseString(mvarHTMLEncoding, "HtmlEncoding")
			strData.AppendLine(strLine)
			
			strLine = strIndent & cXML.EncloseBool(mvarHTMLUnicode, "HtmlUnicode")
			strData.AppendLine(strLine)
			
			strLine = strIndent & cXML.EncloseCData(mvarLatexHeaderFile, "LaTeXHeaderFile")
			strData.AppendLine(strLine)
			
			strLine = strIndent & cXML.EncloseDate(mvarMRUSpecificDate, "MRUSpecificDate")
			strData.AppendLine(strLine)
			strLine = strIndent & cXML.EncloseTime(mvarMRUSpecificTime, "<MRUSpecificTime>", "</MRUSpecificTime>")
			strData.AppendLine(strLine)

			strLine = strIndent & cXML.EncloseInt(mvarLastViewedScID, "<LastViewedScID>", "</LastViewedScID>")
			strData.AppendLine(strLine)
			
			' Deadlines 1 to 5 and their start dates are written; the array slots 0 and 6 never
			' reach the file.
			For intIDX = 1 To 5
				strLine = strIndent & cXML.EncloseDate(mvarDeadlineDate(intIDX), "DeadlineDate" & intIDX)
				strData.AppendLine(strLine)
			Next
			For intIDX = 1 To 5
				strLine = strIndent & cXML.EncloseDate(mvarDeadlineStartDate(intIDX), "DeadlineStartDate" & intIDX)
				strData.AppendLine(strLine)
			Next
			' cFields goes inside PROJECT, so UpdateFromXML finds it in the same block when
			' loading.
			strData.AppendLine(cFields.DataAsXML)
			strData.AppendLine(vbTab & "</PROJECT>")
			DataAsXML = strData.ToString
		Catch ex
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Function
	 
	 
	''' <summary>
	''' Reads the fields UpdateFromXML leaves alone: last viewed scene, password, backup date, MRU
	''' date and time, and the LaTeX and HTML options. Exceptions are rethrown to the loader.
	''' </summary>
	Private Function CreateFromXML(ByVal XMLData As String, ByVal ProjectVer As Integer) As Boolean
		Dim blnOK As Boolean
		Dim bytNewPass() As Byte
		Dim ex As Exception
		
		blnOK = True
		
		Try
			UpdateFromXML(XMLData, ProjectVer)
			
			mvarLastViewedScID = cXML.ExtractInt(XMLData, "LastViewedScID")
			
			mvarUsePassword = cXML.ExtractBool(XMLData, "UsePassword")
			' The stored password is replaced only when the flag is set; otherwise mvarPassword
			' keeps its previous value, even across Clear.
			If mvarUsePassword Then
				bytNewPass = cXML.ExtractBase64(XMLData, "<Password>", "</Password>")
				mvarPassword = System.Text.Encoding.ASCII.GetString(bytNewPass)
			End If
			mvarLastFullBackup = cXML.ExtractDate(XMLData, "LastFullBackup")
			mvarMRUSpecificDate = cXML.ExtractDate(XMLData, "<MRUSpecificDate>", "</MRUSpecificDate>")
			mvarMRUSpecificTime = cXML.ExtractTime(XMLData, "<MRUSpecificTime>", "</MRUSpecificTime>")
			
			mvarLatexHeaderFile = cXML.ExtractCData(XMLData, "<LaTeXHeaderFile>", "</LaTeXHeaderFile>")
			
			mvarLatexSingleQuotes = cXML.ExtractBool(XMLData, "LatexSingleQuotes")
			mvarLatexSuppressChapterTitles = cXML.ExtractBool(XMLData, "LatexSuppressChapterTitles")
			
			mvarLatexSceneDivider = cXML.ExtractString(XMLData, "LatexSceneDivider")
			mvarHtmlSceneDivider = cXML.ExtractString(XMLData, "HtmlSceneDivider")
			
			mvarHTMLEncoding = cXML.ExtractString(XMLData, "HtmlEncoding")
			mvarHTMLUnicode = cXML.ExtractBool(XMLData, "HtmlUnicode")
			
		Catch ex
			blnOK = False
			Throw ex
		End Try
		
		CreateFromXML = blnOK
	End Function
	
	''' <summary>
	''' Sets the version, then reads title, author, bio, description, field titles, word targets,
	''' section chapter IDs, deadlines and finally cFields. An empty block forces version 7, which
	''' lets Clear pass the range check.
	''' </summary>
	Function UpdateFromXML(ByVal XMLData As String, ByVal ProjectVer As Integer) As Boolean
		Dim blnOK As Boolean
		Dim strSearches(1) As String
		Dim f As Integer
		Dim ex As Exception

		blnOK = True

		Try
			mvarUsingYWVersion = ProjectVer
			If XMLData.Length = 0 Then mvarUsingYWVersion = 7
			' A non-empty block claiming a version outside 5 to 7 throws before any field is
			' overwritten.
			If mvarUsingYWVersion < MinYWFileVersion Or mvarUsingYWVersion > MaxYWFileVersion Then
				Throw New Exception("Version " & mvarUsingYWVersion & " invalid. Only yWriter " & MinYWFileVersion & " to " & MaxYWFileVersion & " projects are supported.")
			End If

			mvarTitle = cXML.ExtractCData(XMLData, "<Title>", "</Title>")
			mvarAuthorName = cXML.ExtractCData(XMLData, "<AuthorName>", "</AuthorName>")
			mvarBio = cXML.ExtractCData(XMLData, "<Bio>", "</Bio>")
			mvarDesc = cXML.ExtractCData(XMLData, "<Desc>", "</Desc>")

			For f = 1 To 4
				mvarFieldTitle(f) = cXML.ExtractCData(XMLData, "<FieldTitle" & f & ">", "</FieldTitle" & f & ">")
			Next
			
			mvarWordTarget = cXML.ExtractInt(XMLData, "<WordTarget>", "</WordTarget>")
			mvarWordTargetStartDate = cXML.ExtractDate(XMLData, "<WordTargetStartDate>", "</WordTargetStartDate>")
			mvarWordTargetEndDate = cXML.ExtractDate(XMLData, "<WordTargetEndDate>", "</WordTargetEndDate>")
			mvarWordCountStart = cXML.ExtractInt(XMLData, "<WordCountStart>", "</WordCountStart>")
			
			mvarEndMiddleChID = cXML.ExtractInt(XMLData, "<EndMiddleChID>", "</EndMiddleChID>")
			mvarEndBeginningChID = cXML.ExtractInt(XMLData, "<EndBeginningChID>", "</EndBeginningChID>")
			mvarEndFrontMatterChID = cXML.ExtractInt(XMLData, "<EndFrontMatterChID>", "</EndFrontMatterChID>")

			' Deadline and start dates are read in the same loop, for slots 1 to 5 only.
			For f = 1 To 5
				mvarDeadlineDate(f) = cXML.ExtractDate(XMLData, "<DeadlineDate" & f & ">", "</DeadlineDate" & f & ">")
				mvarDeadlineStartDate(f) = cXML.ExtractDate(XMLData, "<DeadlineStartDate" & f & ">", "</DeadlineStartDate" & f & ">")
			Next

			cFields.CreateFromXML(XMLData, True)

		Catch ex
			blnOK = False
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Throw ex
		End Try

		Return blnOK
	End Function

	' Folder functions
	Public ReadOnly Property EBKFolder() As String
		Get
			' Subfolders of the project folder; MakeSubFolders makes all of them on each critical
			' save and after a load.
			Return System.IO.Path.Combine(Me.ProjectPath, "YWebk")
		End Get
	End Property
    
	Public ReadOnly Property LatexFolder() As String
		Get
			Return System.IO.Path.Combine(Me.ProjectPath, "Latex")
		End Get
	End Property
	
	Public ReadOnly Property TempFolder() As String
		Get
			Return System.IO.Path.Combine(Me.ProjectPath, "YWTemp")
		End Get
	End Property
	
	Public ReadOnly Property LogsFolder() As String
		Get
			Return System.IO.Path.Combine(Me.ProjectPath, "Logs")
		End Get
	End Property
	
	Public ReadOnly Property ImagesFolder() As String
		Get
			Return System.IO.Path.Combine(Me.ProjectPath, "Images")
		End Get
	End Property

	''' <summary>
	''' Errors are logged rather than thrown, so callers can go on when the folder can't be made.
	''' </summary>
	Public Sub MakeImagesFolder()
		Try
			cFile.MkMissingDir(Me.ImagesFolder)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub

	''' <summary>
	''' Counts every scene whose viewpoint is that character, including unused and trashed scenes.
	''' It returns 0 when none match.
	''' </summary>
	Public Function VPUsedCount(ByVal CharID As Integer) As Integer
		Dim lngIDX As Integer
		Dim cScene As clsScene

		Try
			For lngIDX = 1 To SceneCount
				cScene = SceneByIndex(lngIDX)
				If cScene.ViewPointID = CharID Then VPUsedCount = VPUsedCount + 1
			Next
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Function

	''' <summary>
	''' Stops at the first match and returns False, the default, when no scene uses the character as
	''' viewpoint.
	''' </summary>
	Public Function IsViewpointSomewhere(ByVal CharID As Integer) As Boolean
		Dim cScene As clsScene
		Try
			For Each cScene In Me.Scenes
				If cScene.ViewPointID = CharID Then
					IsViewpointSomewhere = True
					Exit Function
				End If
			Next
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Function
	
	''' <summary>
	''' Missing scenes, locations or items make the result False. A missing character is removed
	''' from the scene and logged, so it never fails the check. Trash chapter entries are not
	''' checked, and the inner loops run backwards so a removal doesn't shift positions still to
	''' visit.
	''' </summary>
	Private Function ProjectIsSane() As Boolean
		Dim lngItemCount, lngCount, lngSceneIDX, lngChapterIDX, lngLoopIDX As Integer
		Dim lngItemID, lngCharID, lngSceneID, lngLocationID As Integer
		' Checks for missing / invalid data
		Try
			ProjectIsSane = True
			
			For lngChapterIDX = 1 To cChapters.Count
				lngCount = Me.ChapterByIndex(lngChapterIDX).SceneCount
				For lngSceneIDX = 1 To lngCount
					lngSceneID = Me.ChapterByIndex(lngChapterIDX).SceneIDByIndex(lngSceneIDX)
					If Me.ChapterByIndex(lngChapterIDX).IsTrash Then
						'skip trash check
					Else
						If Me.SceneByID(lngSceneID).ID <= 0 Then
							cLog.AddAction("Scene ID " & lngSceneID & " is referenced by '" & Me.ChapterByIndex(lngChapterIDX).Title & "', but doesn't exist in the project")
							ProjectIsSane = False
						End If
					End If
				Next
			Next
			
			For lngSceneIDX = 1 To cScenes.Count
				lngCount = Me.SceneByIndex(lngSceneIDX).CharCount
				For lngLoopIDX = lngCount To 1 Step -1
					lngCharID = Me.SceneByIndex(lngSceneIDX).CharID(lngLoopIDX)
					If Me.CharByID(lngCharID).ID = 0 Then
						cLog.AddAction("Character ID " & lngCharID & " is referenced by '" & Me.SceneByIndex(lngSceneIDX).Title & "', but doesn't exist in the project")
						Me.SceneByIndex(lngSceneIDX).RemoveCharByID(lngCharID)
					End If
				Next
			Next
			For lngSceneIDX = 1 To cScenes.Count
				lngCount = Me.SceneByIndex(lngSceneIDX).LocationCount
				For lngLoopIDX = lngCount To 1 Step -1
					lngLocationID = Me.SceneByIndex(lngSceneIDX).LocationID(lngLoopIDX)
					If Me.LocationByID(lngLocationID).ID = 0 Then
						cLog.AddAction("Location ID " & lngLocationID & " is referenced by '" & Me.SceneByIndex(lngSceneIDX).Title & "', but doesn't exist in the project")
						ProjectIsSane = False
					End If
				Next
			Next
			
			For lngSceneIDX = 1 To cScenes.Count
				lngItemCount = Me.SceneByIndex(lngSceneIDX).ItemCount
				For lngLoopIDX = lngItemCount To 1 Step -1
					lngItemID = Me.SceneByIndex(lngSceneIDX).ItemID(lngLoopIDX)
					If Me.ItemByID(lngItemID).ID = 0 Then
						cLog.AddAction("Item ID " & lngItemID & " is referenced by '" & Me.SceneByIndex(lngSceneIDX).Title & "', but doesn't exist in the project")
						ProjectIsSane = False
					End If
				Next
			Next
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Function
	
	''' <summary>
	''' Joins titles with Separator only between entries, so characters A, B and C with ", " give
	''' "A, B, C"; a scene with none gives "".
	''' </summary>
	Public Function CharacterList(ByVal ScID As Integer, ByVal Separator As String) As String
		Dim lngCharIDX As Integer
		Dim cScene As clsScene
		Dim lngCharID As Integer
		CharacterList = ""
		
		Try
			CharacterList = ""
			
			cScene = Me.SceneByID(ScID)
			
			' Returning early avoids reading position 0 when there are no characters.
			If cScene.CharCount = 0 Then Exit Function
			For lngCharIDX = 1 To (cScene.CharCount - 1)
				lngCharID = cScene.CharID(lngCharIDX)
				CharacterList = CharacterList & _
				    Me.CharByID(lngCharID).Title & Separator
			Next
			lngCharID = cScene.CharID(cScene.CharCount)
			CharacterList = CharacterList & _
			    Me.CharByID(lngCharID).Title
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Function
	
	''' <summary>
	''' Same joining rule as CharacterList, without the error trap, so a bad scene ID throws to the
	''' caller.
	''' </summary>
	Public Function ItemList(ByVal ScID As Integer, ByVal Separator As String) As String
		
		Dim lngItemIDX As Integer
		Dim cScene As clsScene
		Dim lngItemID As Integer
		ItemList = ""
		
		cScene = Me.SceneByID(ScID)
		
		If cScene.ItemCount = 0 Then Exit Function
		For lngItemIDX = 1 To (cScene.ItemCount - 1)
			lngItemID = cScene.ItemID(lngItemIDX)
			ItemList = ItemList & _
			    Me.ItemByID(lngItemID).Title & Separator
		Next
		lngItemID = cScene.ItemID(cScene.ItemCount)
		ItemList = ItemList & Me.ItemByID(lngItemID).Title
	End Function
	
	''' <summary>
	''' Same joining rule for locations; errors reach the caller.
	''' </summary>
	Public Function LocationList(ByVal ScID As Integer, ByVal Separator As String) As String
		
		Dim intLocIDX As Integer
		Dim cScene As clsScene
		Dim intLocID As Integer
		LocationList = ""
		
		cScene = Me.SceneByID(ScID)
		
		If cScene.LocationCount = 0 Then Exit Function
		For intLocIDX = 1 To (cScene.LocationCount - 1)
			intLocID = cScene.LocationID(intLocIDX)
			LocationList = LocationList & _
			    Me.LocationByID(intLocID).Title & Separator
		Next
		intLocID = cScene.LocationID(cScene.LocationCount)
		LocationList = LocationList & Me.LocationByID(intLocID).Title
	End Function
	
	''' <summary>
	''' Bumps every SortOrder above the destination, then places the source. With A1, B2, C3, D4,
	''' dropping A on C bumps D to 5 and sets A to 4, giving B, C, A, D. Dropping D on B bumps C to
	''' 4 and D to 5, then sets D to 2 and B to 3, giving A, D, B, C. Equal orders change nothing,
	''' and ResortCharacters applies the new order.
	''' </summary>
	Public Function ChangeCharSortOrder(ByVal SourceID As Integer, ByVal DestID As Integer) As Boolean
		Dim oldpos As Integer
		Dim newpos As Integer
		
		Try
			oldpos = Me.CharByID(SourceID).SortOrder
			newpos = Me.CharByID(DestID).SortOrder
			
			For Each cTemp As clsCharacter In cChars
				If cTemp.SortOrder > Me.CharByID(DestID).SortOrder Then
					cTemp.SortOrder = cTemp.SortOrder + 1
				End If
			Next cTemp
			If Me.CharByID(SourceID).SortOrder < Me.CharByID(DestID).SortOrder Then
				Me.CharByID(SourceID).SortOrder = newpos + 1
			ElseIf Me.CharByID(SourceID).SortOrder > Me.CharByID(DestID).SortOrder Then 
				Me.CharByID(SourceID).SortOrder = newpos 
				Me.CharByID(DestID).SortOrder = newpos + 1
			End If
			ChangeCharSortOrder = True
		Catch ex As Exception
			ChangeCharSortOrder = False
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Function
	
	''' <summary>
	''' Same placement rule as ChangeCharSortOrder: moving down lands after the destination, moving
	''' up lands before it.
	''' </summary>
	Public Function ChangeItemSortOrder(ByVal SourceID As Integer, ByVal DestID As Integer) As Boolean
		Dim oldpos As Integer
		Dim newpos As Integer
		
		Try
			oldpos = Me.ItemByID(SourceID).SortOrder
			newpos = Me.ItemByID(DestID).SortOrder
			
			For Each cTemp As clsItem In cItems
				If cTemp.SortOrder > Me.ItemByID(DestID).SortOrder Then
					cTemp.SortOrder = cTemp.SortOrder + 1
				End If
			Next cTemp
			If Me.ItemByID(SourceID).SortOrder < Me.ItemByID(DestID).SortOrder Then
				Me.ItemByID(SourceID).SortOrder = newpos + 1
			ElseIf Me.ItemByID(SourceID).SortOrder > Me.ItemByID(DestID).SortOrder Then 
				Me.ItemByID(SourceID).SortOrder = newpos 
				Me.ItemByID(DestID).SortOrder = newpos + 1
			End If
			ChangeItemSortOrder = True
		Catch ex As Exception
			ChangeItemSortOrder = False
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Function
	
	''' <summary>
	''' Uses the values cached before the bump pass; the dest itself is never above newpos, so the
	''' result matches the character and item versions.
	''' </summary>
	Public Function ChangeLocationSortOrder(ByVal SourceID As Integer, ByVal DestID As Integer) As Boolean
		Dim oldpos As Integer
		Dim newpos As Integer
		
		Try
			oldpos = Me.LocationByID(SourceID).SortOrder
			newpos = Me.LocationByID(DestID).SortOrder
			
			For Each cTemp As clsLocation In cLocations
				If cTemp.SortOrder > newpos Then
					cTemp.SortOrder = cTemp.SortOrder + 1
				End If
			Next cTemp
			If oldpos < newpos Then
				Me.LocationByID(SourceID).SortOrder = newpos + 1
			ElseIf oldpos > newpos Then 
				Me.LocationByID(SourceID).SortOrder = newpos 
				Me.LocationByID(DestID).SortOrder = newpos + 1
			End If
			ChangeLocationSortOrder = True
		Catch ex As Exception
			ChangeLocationSortOrder = False
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Function
	
	''' <summary>
	''' Same placement rule as the other sort-order methods, with no success flag returned.
	''' </summary>
	Public Sub ChangeNoteSortOrder(ByVal SourceID As Integer, ByVal DestID As Integer)
		Dim oldpos As Integer
		Dim newpos As Integer
		
		Try
			oldpos = Me.NoteByID(SourceID).SortOrder
			newpos = Me.NoteByID(DestID).SortOrder
			
			For Each cNote As clsNote In cNotes
				If cNote.SortOrder > Me.NoteByID(DestID).SortOrder Then
					cNote.SortOrder = cNote.SortOrder + 1
				End If
			Next
			If Me.NoteByID(SourceID).SortOrder < Me.NoteByID(DestID).SortOrder Then
				Me.NoteByID(SourceID).SortOrder = newpos + 1
			ElseIf Me.NoteByID(SourceID).SortOrder > Me.NoteByID(DestID).SortOrder Then 
				Me.NoteByID(SourceID).SortOrder = newpos 
				Me.NoteByID(DestID).SortOrder = newpos + 1
			End If
			
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	Public Sub ChangeChapterSortOrder(ByVal SourceID As Integer, ByVal DestID As Integer)
		Dim cDest As clsChapter
		Dim cSource As clsChapter
		Dim oldpos As Integer
		Dim newpos As Integer
		
		Try
			' Chapters added or loaded without a sort order of their own share one, so each
			' first takes its place in the list; the list takes the new order at the end.
			For Each cCh As clsChapter In cChapters
				oldpos += 1
				cCh.SortOrder = oldpos
			Next cCh
			cDest = Me.ChapterByID(DestID)
			cSource = Me.ChapterByID(SourceID)
			
			oldpos = cSource.SortOrder
			newpos = cDest.SortOrder
			
			For Each cCh As clsChapter In cChapters
				If cCh.SortOrder > newpos Then
					cCh.SortOrder = cCh.SortOrder + 1
				End If
			Next cCh
			
			If cSource.SortOrder < newpos Then
				cSource.SortOrder = newpos + 1
			ElseIf cSource.SortOrder > cDest.SortOrder Then 
				cSource.SortOrder = newpos 
				cDest.SortOrder = newpos + 1
			Else
				cSource.SortOrder = newpos 
				cDest.SortOrder = newpos + 1
			End If
			' Unlike the other sort-order methods, this one reorders the collection itself.
			cChapters.Resort()
			
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub

	Public Sub ResortCharacters()
		Me.Chars.Resort()
	End Sub
	
	Public Sub ResortLocations()
		Me.Locations.Resort()
	End Sub
	
	Public Sub ResortItems()
		Me.Items.Resort()
	End Sub
	
	Public Sub ResortNotes()
		Me.Notes.Resort()
	End Sub
	
	Public Sub ResortChapters()
		Me.Chapters.Resort()
	End Sub
	
	''' <summary>
	''' Child collections' notices are passed on unchanged, so listeners only subscribe to this
	''' class.
	''' </summary>
	Private Sub Record_DidSomething(ByVal DidWhat As eDidWhat, ByVal ToWhat As eRecord, ByVal ID As Integer) Handles cNotes.DidSomething, _
		cScenes.DidSomething, _
		cLocations.DidSomething, _
		cItems.DidSomething, _
		cChapters.DidSomething, _
		cChars.DidSomething
		' We need to bubble this up..
		RaiseEvent DidSomething(DidWhat, ToWhat, ID)
	End Sub
    
	Public Function LatestWCDiff(ByVal WithUnused As Boolean) As Integer
		Return mvarWordLogs.LatestDiff(WithUnused)
	End Function
    
	''' <summary>
	''' Passes both the used-only and the all-scenes totals; it runs before each critical save and
	''' from RecalcProgressive.
	''' </summary>
	Public Sub UpdateWCLog()
		Try
			mvarWordLogs.UpdateCount(Wordcount, WordcountWithUnused)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
	
	Public Function AllChapters() As clsCollection(Of clsChapter)
		' AllChapters returns everything. AllChaptersUsedAllTypes returns used chapters of any
		' type. AllChaptersUsedNoInfoType returns used chapters of normal type only.
		Return FilteredChapters(True, True)
	End Function
	
	Public Function AllChaptersUsedAllTypes() As clsCollection(Of clsChapter)
		Return FilteredChapters(False, True)
	End Function
	
	Public Function AllChaptersUsedNoInfoType() As clsCollection(Of clsChapter)
		Return FilteredChapters(False, False)
	End Function
	
	Public Function FilteredChapters(ByVal WithUnused As Boolean, ByVal WithInfoType As Boolean) As clsCollection(Of clsChapter)
		
		Dim AllColChaps As New clsCollection(Of clsChapter)
		For Each ch As clsChapter In Me.Chapters
			' Keyed by the chapter ID as text, in collection order; a chapter passes if it is used
			' or WithUnused is set, and is normal or WithInfoType is set.
			If ((Not ch.Unused) Or WithUnused) AndAlso ((ch.Type = ChapterTypes.ChapterNormal) _
				Or WithInfoType) Then
				AllColChaps.Add(ch, CStr(ch.ID))
			End If
		Next
		Return AllColChaps
	End Function
	
	Public Function SceneIDsInOrder(ByVal WithUnused As Boolean) As clsCollection(Of Integer)
		Return SceneIDsInOrder(Me.Chapters.colObjects, WithUnused)
	End Function
	
	''' <summary>
	''' With WithUnused, every scene of every given chapter is returned. Otherwise unused chapters
	''' are skipped, and so are unused scenes in used chapters. Chapter type isn't checked, and IDs
	''' are added without keys.
	''' </summary>
	Public Function SceneIDsInOrder(ByVal colChapters As clsCollection(Of clsChapter), ByVal WithUnused As Boolean) As clsCollection(Of Integer)
		
		SceneIDsInOrder = New clsCollection(Of Integer)
		Dim intID As Integer
		
		For Each ch As clsChapter In colChapters
			If WithUnused = True Then
				For lngID As Integer = 1 To ch.SceneCount()
					intID = ch.SceneIDByIndex(lngID)
					SceneIDsInOrder.Add(intID)
				Next
			ElseIf ch.Unused = False Then 
				For lngID As Integer = 1 To ch.SceneCount()
					intID = ch.SceneIDByIndex(lngID)
					If Me.SceneByID(intID).Unused = False Then
						SceneIDsInOrder.Add(intID)
					End If
				Next
			End If
		Next
		
	End Function
	
	Private Sub MakeSubFolders()
		Try
			cFile.MkMissingDir(Me.ExportFolder)
			cFile.MkMissingDir(Me.LatexFolder)
			cFile.MkMissingDir(Me.EBKFolder)
			cFile.MkMissingDir(Me.LogsFolder)
			cFile.MkMissingDir(Me.ImagesFolder)
			cFile.MkMissingDir(Me.TempFolder)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
    
	''' <summary>
	''' The static Running flag makes a re-entrant call return 0. Each chapter gets the running
	''' total up to and including itself; chapters that don't count receive the total so far. For
	''' example, normal chapters of 1000 and 2000 words with a notes chapter between give 1000,
	''' 1000, 3000.
	''' </summary>
	Public Function RecalcProgressive() As Integer
		Static Running As Boolean
		If Running Then Return 0
		Running = True
		Try
			Dim lngWordCount As Integer
			Dim ch As clsChapter
			lngWordCount = 0
			For Each ch In Chapters
				If ch.Type = ChapterTypes.ChapterNormal AndAlso Not ch.Unused Then
					lngWordCount = lngWordCount + ChapterWordcount(ch, False)
				End If
				ch.ProgressiveCount = lngWordCount
			Next
			RecalcProgressive = lngWordCount
			UpdateWCLog()
			Running = False
		Catch ex As Exception
			RecalcProgressive = 0
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Function
	
	''' <summary>
	''' Clears everything, including the file name and any lock, then saves at once. Clear set
	''' version 7, so Save forces a ".yw7" extension; "Novel.txt" becomes "Novel.yw7". No lock is
	''' taken here.
	''' </summary>
	Public Function CreateEmptyProject(ByVal strFilenameWithPath As String) As Boolean
		Me.Clear(True, True)
		mvarXMLFilename = strFilenameWithPath

		If Me.CriticalSave Then
			CreateEmptyProject = True
		Else
			CreateEmptyProject = False
		End If
	End Function
	
	''' <summary>
	''' Walks scenes in chapter order. An item not yet attached is attached when its title appears
	''' in the scene's plain text, or else when any non-empty AKA entry does, both tested by
	''' TextContainsTitle.
	''' </summary>
	Public Sub AutoAttachItems()
		Dim lngSceneIDX As Integer
		Dim cItem As clsItem
		Dim strText As String
		Try
			For Each ch As clsChapter In Me.Chapters
				For lngSceneIDX = 1 To ch.SceneCount()
					With Me.SceneByID(ch.SceneIDByIndex(lngSceneIDX))
						strText = .ConvertedToPlainText
						For Each cItem In Me.Items
							If Not .ContainsItemID(cItem.ID) Then
								If TextContainsTitle(strText, cItem.Title) Then
									.AddItemByID(cItem.ID)
								Else
									For Each strAKA As String In cItem.AKAArray
										If strAKA <> "" Then
											If TextContainsTitle(strText, strAKA) Then
												.AddItemByID(cItem.ID)
											End If
										End If
									Next
								End If
							End If
						Next
					End With
				Next
			Next

		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
    
	''' <summary>
	''' Same matching as AutoAttachItems, applied to locations.
	''' </summary>
	Public Sub AutoAttachLocations()
		Dim lngSceneIDX As Integer
		Dim cLocation As clsLocation
		Dim strText As String
		Try
			For Each ch As clsChapter In Me.Chapters
				For lngSceneIDX = 1 To ch.SceneCount()
					With Me.SceneByID(ch.SceneIDByIndex(lngSceneIDX))
						strText = .ConvertedToPlainText
						For Each cLocation In Me.Locations
							If Not .ContainsLocID(cLocation.ID) Then
								If TextContainsTitle(strText, cLocation.Title) Then
									.AddLocationByID(cLocation.ID)
								Else
									For Each strAKA As String In cLocation.AKAArray
										If strAKA <> "" Then
											If TextContainsTitle(strText, strAKA) Then
												.AddLocationByID(cLocation.ID)
											End If
										End If
									Next
								End If
							End If
						Next
					End With
				Next
			Next
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub
    
	''' <summary>
	''' Characters are tried by title, then full name, then each non-empty AKA entry.
	''' </summary>
	Public Sub AutoAttachCharacters()
		Dim lngSceneIDX As Integer
		Dim cCharacter As clsCharacter
		Dim strText As String
		Try
			For Each ch As clsChapter In Me.Chapters
				For lngSceneIDX = 1 To ch.SceneCount()
					With Me.SceneByID(ch.SceneIDByIndex(lngSceneIDX))
						strText = .ConvertedToPlainText
						For Each cCharacter In Me.Chars
							If Not .ContainsCharID(cCharacter.ID) Then
								If TextContainsTitle(strText, cCharacter.Title) Then
									.AddCharByID(cCharacter.ID)
								ElseIf TextContainsTitle(strText, cCharacter.FullName) Then
									.AddCharByID(cCharacter.ID)
								Else
									For Each strAKA As String In cCharacter.AKAArray
										If strAKA <> "" Then
											If TextContainsTitle(strText, strAKA) Then
												.AddCharByID(cCharacter.ID)
											End If
										End If
									Next
								End If
							End If
						Next
					End With
				Next
			Next
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub

	''' <summary>
	''' A case-sensitive substring test is tried first; a title containing a space gets a second,
	''' case-insensitive try. So "old mill" matches "Old Mill", but "anna" doesn't match "Anna".
	''' Matching is by substring, so "Ann" matches inside "Anna", and a blank title never matches.
	''' </summary>
	Private Function TextContainsTitle(ByVal PlainText As String, ByVal Title As String) As Boolean
		TextContainsTitle = False
		If Title.Trim <> "" Then
			If PlainText.Contains(Title) Then
				TextContainsTitle = True
			ElseIf Title.Contains(" ") Then
				If InStr(PlainText, Title, CompareMethod.Text) > 0 Then TextContainsTitle = True
			End If
		End If
	End Function
	
	''' <summary>
	''' Exact, case-sensitive equality; Nothing or an empty array gives False.
	''' </summary>
	Public Function AKAContains(ByRef AKAArray() As String, ByVal StringToFind As String) As Boolean
		Dim AKA As String
		
		AKAContains = False
		
		Try
			If Not AKAArray Is Nothing Then
				If AKAArray.Length <> 0 Then
					For Each AKA In AKAArray
						If AKA = StringToFind Then
							AKAContains = True
							Exit Function
						End If
					Next AKA
				End If
			End If
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Function
	
	''' <summary>
	''' Collects distinct non-blank tags keyed by their own text, keeping the first spelling met.
	''' Scenes in unused chapters and unused scenes are skipped unless WithUnused is set.
	''' </summary>
	Public Function SceneTags(ByVal WithUnused As Boolean) As clsCollection(Of String)
		Dim thisSceneTag As String
		Dim MyCol As New clsCollection(Of String)
        
		For Each cScene As clsScene In Scenes
			If WithUnused Or (Not Me.ChapterByID(cScene.BelongsToChID).Unused) Then
				If WithUnused Or (Not cScene.Unused) Then
					For Each thisSceneTag In cScene.SplitTags
						If thisSceneTag.Trim <> "" Then
							If Not MyCol.Contains(thisSceneTag) Then
								MyCol.Add(thisSceneTag, thisSceneTag)
							End If
						End If
					Next thisSceneTag
				End If
			End If
		Next cScene
		SceneTags = MyCol
	End Function
    
	''' <summary>
	''' Distinct non-blank tags from all locations, keyed by their own text.
	''' </summary>
	Public Function LocationTags() As clsCollection(Of String)
		Dim thisLocationTag As String
		Dim MyCol As New clsCollection(Of String)
        
		For Each cLocation As clsLocation In Locations
			For Each thisLocationTag In cLocation.SplitTags
				If thisLocationTag.Trim <> "" Then
					If Not MyCol.Contains(thisLocationTag) Then
						MyCol.Add(thisLocationTag, thisLocationTag)
					End If
				End If
			Next thisLocationTag
		Next cLocation
		LocationTags = MyCol
	End Function
    
	''' <summary>
	''' Distinct non-blank tags from all items, keyed by their own text.
	''' </summary>
	Public Function ItemTags() As clsCollection(Of String)
		Dim thisItemTag As String
		Dim MyCol As New clsCollection(Of String)
        
		For Each cItem As clsItem In Items
			For Each thisItemTag In cItem.SplitTags
				If thisItemTag.Trim <> "" Then
					If Not MyCol.Contains(thisItemTag) Then
						MyCol.Add(thisItemTag, thisItemTag)
					End If
				End If
			Next thisItemTag
		Next cItem
		ItemTags = MyCol
	End Function
    
	''' <summary>
	''' Distinct non-blank tags from all characters, keyed by their own text.
	''' </summary>
	Public Function CharTags() As clsCollection(Of String)
		Dim thisCharTag As String
		Dim MyCol As New clsCollection(Of String)
        
		For Each [cChar] As clsCharacter In Chars
			For Each thisCharTag In [cChar].SplitTags
				If thisCharTag.Trim <> "" Then
					If Not MyCol.Contains(thisCharTag) Then
						MyCol.Add(thisCharTag, thisCharTag)
					End If
				End If
			Next thisCharTag
		Next [cChar]
		CharTags = MyCol
	End Function
	
	''' <summary>
	''' After the alphabetical sort, a Saved notice carrying the first character's ID tells
	''' listeners to refresh; nothing is written to disk.
	''' </summary>
	Public Sub SortCharAlpha()
		cChars.AlphaSortMajorMinor()
		If cChars.Count > 0 Then
			RaiseEvent DidSomething(eDidWhat.Saved, eRecord.eCharacter, cChars.CharByIndex(1).ID)
		End If
	End Sub
    
	''' <summary>
	''' True as soon as one scene is locked or open in an external editor.
	''' </summary>
	Public Function AnyScenesLocked() As Boolean
		For Each cScene As clsScene In Scenes
			If cScene.Locked Or cScene.EditingExternal Then
				AnyScenesLocked = True
				Exit Function
			End If
		Next
		AnyScenesLocked = False
	End Function

	''' <summary>
	''' Maps an ID found in pasted data to the ID it ends up with in this project, keyed by the old
	''' ID as text.
	''' </summary>
	Private Class clsPair
		Public OldID As Integer
		Public NewID As Integer
	End Class

	''' <summary>
	''' Output order is locations, items, characters, scenes, then chapters. Each chapter's scene
	''' IDs are gathered so PackageScenes pulls in exactly the objects those scenes reference.
	''' </summary>
	Public Function PackageChapters(ByVal colChIDs As clsCollection(Of Integer)) As String
		Dim strRet As New System.Text.StringBuilder
		Dim strChapters As New System.Text.StringBuilder
		Dim cCh As clsChapter
		Dim colSc As New clsCollection(Of Integer)
		Try
			strChapters.AppendLine("<CHAPTERS>")
			For Each intChID As Integer In colChIDs
				cCh = Me.ChapterByID(intChID)
				cCh.DataAsXML()
				For lngSceneIDX As Integer = 1 To cCh.SceneCount
					colSc.Add(cCh.SceneIDByIndex(lngSceneIDX))
				Next
				strChapters.AppendLine(cCh.DataAsXML)
			Next
			strChapters.AppendLine("</CHAPTERS>")
			strRet.AppendLine(PackageScenes(colSc))
			strRet.AppendLine(strChapters.ToString)
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
		Return strRet.ToString
	End Function

	''' <summary>
	''' Collects the characters, items and locations the scenes use, each once thanks to string
	''' keys, and emits them before the SCENES block.
	''' </summary>
	Public Function PackageScenes(ByVal colScIDs As clsCollection(Of Integer)) As String
		Dim strRet As New System.Text.StringBuilder
		Dim strScenes As New System.Text.StringBuilder
		Dim sc As String
		Dim cSc As clsScene
		Dim colChars As New clsCollection(Of Integer)
		Dim colItems As New clsCollection(Of Integer)
		Dim colLocs As New clsCollection(Of Integer)
		Dim intCharCount As Integer
		Dim intItemCount As Integer
		Dim intLocCount As Integer
		Dim intChar As Integer
		Dim intItem As Integer
		Dim intLoc As Integer

		sc = ""
		strScenes.AppendLine("<SCENES>")
		For Each lngSceneID As Integer In colScIDs
			cSc = Me.SceneByID(lngSceneID)
			sc = cSc.DataAsXML(mvarUsingYWVersion)
			intCharCount = cSc.CharCount
			For intCharIDX As Integer = 1 To intCharCount
				intChar = cSc.CharIDByIndex(intCharIDX)
				If Not colChars.Contains(CStr(intChar)) Then
					colChars.Add(intChar, CStr(intChar))
				End If
			Next
			intItemCount = cSc.ItemCount
			For intItemIDX As Integer = 1 To intItemCount
				intItem = cSc.ItemIDByIndex(intItemIDX)
				If Not colItems.Contains(CStr(intItem)) Then
					colItems.Add(intItem, CStr(intItem))
				End If
			Next
			intLocCount = cSc.LocationCount
			For intLocIDX As Integer = 1 To intLocCount
				intLoc = cSc.LocationIDByIndex(intLocIDX)
				If Not colLocs.Contains(CStr(intLoc)) Then
					colLocs.Add(intLoc, CStr(intLoc))
				End If
			Next
			strScenes.AppendLine(sc)
		Next
		strScenes.AppendLine("</SCENES>")
		strRet.AppendLine(PackageLocations(colLocs))
		strRet.AppendLine(PackageItems(colItems))
		strRet.AppendLine(PackageChars(colChars))
		strRet.Append(strScenes.ToString)
		Return strRet.ToString
	End Function

	''' <summary>
	''' Writes one DataAsXML entry per ID in the order given, wrapped in LOCATIONS tags.
	''' </summary>
	Public Function PackageLocations(ByVal colLocIDs As clsCollection(Of Integer)) As String
		Dim strRet As New System.Text.StringBuilder
		strRet.AppendLine("<LOCATIONS>")
		For Each intLocID As Integer In colLocIDs
			strRet.AppendLine(Me.LocationByID(intLocID).DataAsXML)
		Next
		strRet.AppendLine("</LOCATIONS>")
		Return strRet.ToString
	End Function

	''' <summary>
	''' Writes one entry per item ID in the order given, wrapped in ITEMS tags.
	''' </summary>
	Public Function PackageItems(ByVal colItemIDs As clsCollection(Of Integer)) As String
		Dim strRet As New System.Text.StringBuilder
		strRet.AppendLine("<ITEMS>")
		For Each intItemID As Integer In colItemIDs
			strRet.AppendLine(Me.ItemByID(intItemID).DataAsXML)
		Next
		strRet.AppendLine("</ITEMS>")
		Return strRet.ToString
	End Function

	''' <summary>
	''' Writes one entry per character ID in the order given, wrapped in CHARACTERS tags.
	''' </summary>
	Public Function PackageChars(ByVal colCharIDs As clsCollection(Of Integer)) As String
		Dim strRet As New System.Text.StringBuilder
		strRet.AppendLine("<CHARACTERS>")
		For Each intCharID As Integer In colCharIDs
			strRet.AppendLine(Me.CharByID(intCharID).DataAsXML)
		Next
		strRet.AppendLine("</CHARACTERS>")
		Return strRet.ToString
	End Function

	''' <summary>
	''' Items, locations and characters are pasted first to build old-to-new ID maps. Each pasted
	''' chapter is then added with ID 0 so it gets a fresh ID, its scene list is emptied and rebuilt
	''' from the pasted scenes, and a listed scene missing from the data is logged and dropped.
	''' </summary>
	Public Sub PasteChapters(ByVal strData As String, ByVal Merge As Boolean)
		Dim colItemChanges As New clsCollection(Of clsPair)
		Dim colLocationChanges As New clsCollection(Of clsPair)
		Dim colCharChanges As New clsCollection(Of clsPair)
		Dim cScs As New clsScenes
		Dim cChaps As clsChapters
		Dim lngNewSceneID As Integer
		Dim cSc As clsScene
		Dim colSceneIDs As New clsCollection(Of Integer)

		PasteItems(strData, colItemChanges, Merge)
		PasteLocs(strData, colLocationChanges, Merge)
		PasteChars(strData, colCharChanges, Merge)
		If cScs.CreateFromXML(strData, mvarUsingYWVersion, Me.ProjectPath) Then
			cChaps = New clsChapters
			If cChaps.CreateFromXML(strData) Then
				For Each cC As clsChapter In cChaps
					cC.ID = 0
					Me.AddChapter(cC)
					colSceneIDs.Clear()
					For lngSceneIDX As Integer = 1 To cC.SceneCount
						colSceneIDs.Add(cC.SceneIDByIndex(lngSceneIDX))
					Next
					cC.RemoveAllScenes()

					For Each intSceneID As Integer In colSceneIDs
						If cScs.Contains(intSceneID) Then
							cSc = cScs.SceneByID(intSceneID)
							' Each scene is pointed at the new chapter and given ID 0 before
							' AddScene, so it gets a fresh ID and its references are remapped
							' afterwards.
							cSc.BelongsToChID = cC.ID
							cSc.ID = 0
							cScenes.AddScene(cSc)
							Me.UpdateObjectIDs(cSc, colLocationChanges, colItemChanges, colCharChanges)
							lngNewSceneID = cSc.ID
							cC.AddSceneID(lngNewSceneID)
						Else
							cLog.AddAction("Scene ID " & intSceneID & " not found during chapter paste")
						End If
					Next

				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Every scene in the data is appended to chapter ChID in data order, after its references are
	''' remapped and its ID reset to 0 for a fresh one.
	''' </summary>
	Public Sub PasteScenes(ByVal ChID As Integer, ByVal strData As String, ByVal Merge As Boolean)
		Dim colItemChanges As New clsCollection(Of clsPair)
		Dim colLocationChanges As New clsCollection(Of clsPair)
		Dim colCharChanges As New clsCollection(Of clsPair)
		Dim cScs As New clsScenes

		PasteItems(strData, colItemChanges, Merge)
		PasteLocs(strData, colLocationChanges, Merge)
		PasteChars(strData, colCharChanges, Merge)
		If cScs.CreateFromXML(strData, mvarUsingYWVersion, Me.ProjectPath) Then
			For Each cSc As clsScene In cScs
				UpdateObjectIDs(cSc, colLocationChanges, colItemChanges, colCharChanges)
				cSc.ID = 0
				Me.AddSceneToProjectAndChapter(cSc, ChID)
			Next
		End If
	End Sub

	''' <summary>
	''' Old IDs are looked up by their text key in the maps from PasteItems, PasteChars and
	''' PasteLocs. New IDs are gathered first and the lists rebuilt afterwards, so no list changes
	''' while it is read by position.
	''' </summary>
	Private Sub UpdateObjectIDs(ByRef Sc As clsScene, _
		ByVal colNewLocIDs As clsCollection(Of clsPair), _
		ByVal colNewItemIDs As clsCollection(Of clsPair), _
		ByVal colNewCharIDs As clsCollection(Of clsPair))
		Dim intOldObjID As Integer
		Dim colNewIDs As New clsCollection(Of Integer)

		colNewIDs.Clear()
		For intIDX As Integer = 1 To Sc.ItemCount
			intOldObjID = Sc.ItemIDByIndex(intIDX)
			colNewIDs.Add(colNewItemIDs(CStr(intOldObjID)).NewID)
		Next
		Sc.RemoveAllItems()
		For Each intID As Integer In colNewIDs
			Sc.AddItemByID(intID)
		Next

		colNewIDs.Clear()
		For intIDX As Integer = 1 To Sc.CharCount
			intOldObjID = Sc.CharIDByIndex(intIDX)
			colNewIDs.Add(colNewCharIDs(CStr(intOldObjID)).NewID)
		Next
		Sc.RemoveAllChar()
		For Each intID As Integer In colNewIDs
			Sc.AddCharByID(intID)
		Next

		colNewIDs.Clear()
		For intIDX As Integer = 1 To Sc.LocationCount
			intOldObjID = Sc.LocationIDByIndex(intIDX)
			colNewIDs.Add(colNewLocIDs(CStr(intOldObjID)).NewID)
		Next
		Sc.RemoveAllLoc()
		For Each intID As Integer In colNewIDs
			Sc.AddLocationByID(intID)
		Next
	End Sub

	''' <summary>
	''' With Merge, a pasted item whose title matches an existing one, by cText.StringsEqual, reuses
	''' that item's ID instead of being added. Otherwise it is added with ID 0 to get a new ID. For
	''' example, old ID 3 merged onto existing 8 stores key "3" mapping to 8.
	''' </summary>
	Private Sub PasteItems(ByVal strData As String, ByRef colChanges As clsCollection(Of clsPair), ByVal Merge As Boolean)
		Dim colItems As New clsItems
		Dim Pair As clsPair
		Dim strTitle As String
		Dim lngNewID As Integer

		If colItems.CreateFromXML(strData) Then
			For Each cItem As clsItem In colItems
				strTitle = cItem.Title
				lngNewID = -1
				If Merge Then
					For Each i As clsItem In Me.Items
						If cText.StringsEqual(i.Title, strTitle) Then
							lngNewID = i.ID
							Exit For
						End If
					Next
				End If
				Pair = New clsPair
				Pair.OldID = cItem.ID
				If lngNewID = -1 Then
					cItem.ID = 0
					Me.AddItem(cItem)
					Pair.NewID = cItem.ID
				Else
					Pair.NewID = lngNewID
				End If
				colChanges.Add(Pair, CStr(Pair.OldID))
			Next
		End If
	End Sub

	''' <summary>
	''' Same merge-or-add rule as PasteItems, for characters, matched by title only.
	''' </summary>
	Private Sub PasteChars(ByVal strData As String, ByRef colChanges As clsCollection(Of clsPair), ByVal Merge As Boolean)
		Dim colChars As New clsCharacters
		Dim Pair As clsPair
		Dim strTitle As String
		Dim lngNewID As Integer

		If colChars.CreateFromXML(strData) Then
			For Each [cChar] As clsCharacter In colChars
				strTitle = [cChar].Title
				lngNewID = -1
				If Merge Then
					For Each c As clsCharacter In Me.Chars
						If cText.StringsEqual(c.Title, strTitle) Then
							lngNewID = c.ID
							Exit For
						End If
					Next
				End If
				Pair = New clsPair
				Pair.OldID = [cChar].ID
				If lngNewID = -1 Then
					[cChar].ID = 0
					Me.AddChar([cChar])
					Pair.NewID = [cChar].ID
				Else
					Pair.NewID = lngNewID
				End If
				colChanges.Add(Pair, CStr(Pair.OldID))
			Next
		End If
	End Sub

	''' <summary>
	''' Same merge-or-add rule as PasteItems, for locations.
	''' </summary>
	Private Sub PasteLocs(ByVal strData As String, ByRef colChanges As clsCollection(Of clsPair), ByVal Merge As Boolean)
		Dim colLocs As New clsLocations
		Dim Pair As clsPair
		Dim strTitle As String
		Dim lngNewID As Integer

		If colLocs.CreateFromXML(strData) Then
			For Each cLoc As clsLocation In colLocs
				strTitle = cLoc.Title
				lngNewID = -1
				If Merge Then
					For Each c As clsLocation In Me.Locations
						If cText.StringsEqual(c.Title, strTitle) Then
							lngNewID = c.ID
							Exit For
						End If
					Next
				End If
				Pair = New clsPair
				Pair.OldID = cLoc.ID
				If lngNewID = -1 Then
					cLoc.ID = 0
					Me.AddLocation(cLoc)
					Pair.NewID = cLoc.ID
				Else
					Pair.NewID = lngNewID
				End If
				colChanges.Add(Pair, CStr(Pair.OldID))
			Next
		End If
	End Sub

	''' <summary>
	''' The export's AKA entries hold chapter IDs as text. The result lists this project's chapters
	''' whose ID is among them, in project order, and an unknown title gives an empty collection.
	''' </summary>
	Public Function ReadCustomExport(ByVal ExportTitle As String) As clsCollection(Of Integer)
		Dim expID As Integer
		Dim strAKAs As clsCollection(Of String)
		Dim colChIDs As clsCollection(Of Integer)
		Dim cExp As clsExport

		expID = cExports.IDByTitle(ExportTitle, False)

		If expID > 0 Then
			cExp = cExports.ByID(expID)
			strAKAs = New clsCollection(Of String)
			colChIDs = New clsCollection(Of Integer)
			For Each strAKA As String In cExp.AKAArray
				If strAKA.Length > 0 Then
					strAKAs.Add(strAKA, strAKA)
				End If
			Next
			For Each c As clsChapter In Me.Chapters
				If strAKAs.Contains(c.ID) Then
					colChIDs.Add(c.ID, CStr(c.ID))
				End If
			Next
			Return colChIDs
		Else
			Return New clsCollection(Of Integer)
		End If
	End Function

	''' <summary>
	''' Returns the exporter file name, or "" when no export has that title.
	''' </summary>
	Public Function ReadCustomExportFilename(ByVal ExportTitle As String) As String
		Dim expID As Integer
		expID = cExports.IDByTitle(ExportTitle, False)
		If expID > 0 Then
			Return cExports.ByID(expID).ExporterFilename
		Else
			Return ""
		End If
	End Function

	''' <summary>
	''' An export with the same title is removed first, so adding acts as a replace; the change is
	''' then queued for autosave.
	''' </summary>
	Public Sub AddExport(ByRef cExp As clsExport)
		DeleteCustomExport(cExp.Title)
		cExports.Added(cExp)
		QuickSave()
	End Sub

	''' <summary>
	''' Returns True whether or not an export with that title existed.
	''' </summary>
	Public Function DeleteCustomExport(ByVal ExportTitle As String) As Boolean
		Dim expID As Integer
		expID = cExports.IDByTitle(ExportTitle, False)
		If expID > 0 Then
			cExports.RemoveByID(expID)
		End If
		Return True
	End Function

	''' <summary>
	''' Writes the V6 header plus the characters' XML. Any failure is logged and thrown, so True is
	''' the only value it returns.
	''' </summary>
	Public Function ExportCharacters(ByVal Filename As String) As Boolean
		Dim blnOK As Boolean
		Dim strXML As System.Text.StringBuilder
		Dim ex As Exception
		blnOK = False
		Try
			strXML = New System.Text.StringBuilder
			strXML.AppendLine(cXML.XMLHeaderV6)
			If Not cChars.WriteXML(strXML) Then
				blnOK = False
			Else
				blnOK = cFile.WriteUnicodeForced(Filename, strXML.ToString)
			End If
			If Not blnOK Then
				Throw New Exception("Unable to save file.")
			End If
		Catch ex
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Throw ex
		End Try
		Return blnOK
	End Function

	''' <summary>
	''' Unlike ExportCharacters, a packing or write failure returns False instead of throwing.
	''' </summary>
	Public Function ExportItems(ByVal Filename As String) As Boolean
		Dim blnOK As Boolean
		Dim strXML As System.Text.StringBuilder
		Dim ex As Exception
		blnOK = False
		Try
			strXML = New System.Text.StringBuilder
			strXML.AppendLine(cXML.XMLHeaderV6)
			If Not cItems.WriteXML(strXML) Then
				blnOK = False
			Else
				blnOK = cFile.WriteUnicodeForced(Filename, strXML.ToString)
			End If
		Catch ex
			Throw ex
		End Try
		Return blnOK
	End Function

	''' <summary>
	''' Returns False on failure without throwing, like ExportItems.
	''' </summary>
	Public Function ExportLocations(ByVal Filename As String) As Boolean
		Dim blnOK As Boolean
		Dim strXML As System.Text.StringBuilder
		Dim ex As Exception
		blnOK = False
		Try
			strXML = New System.Text.StringBuilder
			strXML.AppendLine(cXML.XMLHeaderV6)
			If Not cLocations.WriteXML(strXML) Then
				blnOK = False
			Else
				blnOK = cFile.WriteUnicodeForced(Filename, strXML.ToString)
			End If
		Catch ex
			Throw ex
		End Try
		Return blnOK
	End Function

	''' <summary>
	''' Characters past the count taken before the import are treated as new, and each gets an Added
	''' event. For example, 10 before and 13 after raise events for positions 11 to 13. The file is
	''' read with ReadUnicodeForced, while locations and items use ReadTextAuto.
	''' </summary>
	Public Function ImportCharacters(ByVal Filename As String) As Boolean
		Dim blnOK As Boolean
		Dim i As Integer
		Dim strXML As String
		Dim ex As Exception
		blnOK = False
		Try
			Dim intCrossOverIDX As Integer
			intCrossOverIDX = cChars.Count
			strXML = ""
			cFile.ReadUnicodeForced(Filename, strXML)
			cChars.UpdateFromXML(strXML, True, True)
			For i = intCrossOverIDX + 1 To cChars.Count
				RaiseEvent DidSomething(eDidWhat.Added, eRecord.eCharacter, cChars.IDFromIndex(i))
			Next
		Catch ex
			Throw ex
		End Try
		Return blnOK
	End Function

	''' <summary>
	''' Same crossover rule as ImportCharacters: only entries past the old count raise Added.
	''' </summary>
	Public Function ImportLocations(ByVal Filename As String) As Boolean
		Dim blnOK As Boolean
		Dim i As Integer
		Dim strXML As String
		Dim ex As Exception
		blnOK = False
		Try
			Dim intCrossOverIDX As Integer
			intCrossOverIDX = cLocations.Count
			strXML = ""
			cFile.ReadTextAuto(Filename, strXML, True)
			cLocations.UpdateFromXML(strXML, True, True)
			For i = intCrossOverIDX + 1 To cLocations.Count
				RaiseEvent DidSomething(eDidWhat.Added, eRecord.eLocation, cLocations.IDFromIndex(i))
			Next
		Catch ex
			Throw ex
		End Try
		Return blnOK
	End Function

	''' <summary>
	''' Same crossover rule for items.
	''' </summary>
	Public Function ImportItems(ByVal Filename As String) As Boolean
		Dim blnOK As Boolean
		Dim i As Integer
		Dim strXML As String
		Dim ex As Exception
		blnOK = False
		Try
			Dim intCrossOverIDX As Integer
			intCrossOverIDX = cItems.Count
			strXML = ""
			cFile.ReadTextAuto(Filename, strXML, True)
			cItems.UpdateFromXML(strXML, True, True)
			For i = intCrossOverIDX + 1 To cItems.Count
				RaiseEvent DidSomething(eDidWhat.Added, eRecord.eItem, cItems.IDFromIndex(i))
			Next
		Catch ex
			Throw ex
		End Try
		Return blnOK
	End Function

	''' <summary>
	''' A chapter is written only when it is used and of normal type, unless SaveUnused
	''' is set. A scene is skipped when ExportCondSpecific is set without ExportWhenText.
	''' </summary>
	Public Function ExportAsText(ByVal SaveSummaries As Boolean, ByVal SaveUnused As Boolean) As String
		Dim strText As System.Text.StringBuilder
		Dim intSceneID As Integer
		Dim cChapter As clsChapter
		Dim cScene As clsScene

		strText = New System.Text.StringBuilder
		For Each cChapter In Me.Chapters
			If cChapter.RegularChapter Or SaveUnused Then
				strText.AppendLine("")
				strText.AppendLine("")
				' Each chapter starts with a "[PB]" marker and a centred, starred title, padded
				' with blank lines.
				strText.AppendLine("[PB]")
				strText.AppendLine("")
				strText.AppendLine("")
				strText.AppendLine("")
				strText.AppendLine("")
				strText.AppendLine("")
				strText.AppendLine("")
				strText.AppendLine("<center>*" & cChapter.Title & "*")
				strText.AppendLine("")
				strText.AppendLine("")
				strText.AppendLine("")
				For lngSceneIDX As Integer = 1 To cChapter.SceneCount()
					intSceneID = cChapter.SceneIDByIndex(lngSceneIDX)
					cScene = Me.SceneByID(intSceneID)
					' A scene is written when it is not export-conditional without ExportWhenText,
					' and is either used or SaveUnused is set.
					If (Not (cScene.ExportCondSpecific And Not cScene.ExportWhenText)) _
					 AndAlso (SaveUnused Or (Not cScene.Unused)) Then
						If SaveSummaries Then
							strText.AppendLine(cScene.Title)
							strText.AppendLine("")
							If SaveSummaries Then
								strText.AppendLine(cScene.DescText)
								strText.AppendLine("")
								strText.AppendLine("")
							End If
						End If
						strText.AppendLine(cScene.ConvertedToPlainText)
						strText.AppendLine("")
						' A divider follows a scene only when the next scene in the chapter is
						' used; the next scene's export condition is not checked.
						If lngSceneIDX < cChapter.SceneCount Then
							If Not SceneByChIDAndIndex(cChapter.ID, lngSceneIDX + 1).Unused Then
								strText.AppendLine("<center>* * *")
								strText.AppendLine("")
							End If
						End If
					End If
				Next
			End If
		Next
		ExportAsText = strText.ToString
	End Function
	
	''' <summary>
	''' A lock file counts as live only if it can't be erased. A stale one that can be deleted is
	''' removed and the project reported unlocked. While this object holds LockStream open with
	''' FileShare.None, the erase fails, so a second load of the same file is refused.
	''' </summary>
	Public Function ProjectIsLocked(ByVal ProjectFilename As String) As Boolean
		Try
			ProjectIsLocked = False
			If cFile.FileExists(LockFile(ProjectFilename)) Then
				If (Not cFile.EraseFile(LockFile(ProjectFilename))) Then
					ProjectIsLocked = True
				End If
			End If
		Catch ex As Exception
			Throw ex
		End Try
	End Function
	
	''' <summary>
	''' Numbers continue from GetHighestChapterNum. For example, if the highest is 5, adding 3 gives
	''' titles 6, 7 and 8 with SortOrder 7, 8 and 9. The title prefix is the translated word for
	''' "Chapter", falling back to English. The project is then saved at once.
	''' </summary>
	Public Sub AddMultipleChaptersToProject(ByVal NumberToAdd As Integer)
		Dim strChStart As String
		Dim intIDX As Integer
		Dim cCh As clsChapter
		Dim intChapNum As Integer
		Dim ex As Exception
		Try
			Try
				strChStart = cLang.GetTranslation("Chapter") & " "
			Catch ex
				cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
				strChStart = "Chapter "
			End Try
			intChapNum = 1
			intChapNum = Me.GetHighestChapterNum

			Try
				For intIDX = 1 To NumberToAdd
					cCh = New clsChapter
					cCh.Title = strChStart & intChapNum + intIDX
					cCh.SortOrder = intIDX + intChapNum + 1

					Me.AddChapter(cCh)
				Next
			Catch ex
				cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			End Try
			Me.CriticalSave()

		Catch ex
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			Throw ex
		End Try
	End Sub
	
	''' <summary>
	''' The new scenes are titled "New Scene 1" to "New Scene N" in order, and the project save is
	''' queued rather than written.
	''' </summary>
	Public Sub AddMultipleScenesToChapter(ByVal ChID As Integer, ByVal NumberSc As Integer)
		Dim intIDX As Integer
		Dim intScID As Integer
		Dim cScene As clsScene
		Try
			Dim cCh As clsChapter
			cCh = Me.ChapterByID(ChID)
			For intIDX = 1 To NumberSc
				intScID = Me.AddNewScene(ChID)
				cScene = Me.SceneByID(intScID)
				cScene.Title = "New Scene " & intIDX
				cCh.AddSceneID(intScID)
				cScene.Save()
			Next
			cCh.Save()
			Me.QuickSave()
		Catch ex As Exception
			Throw ex
		End Try
	End Sub
	
	''' <summary>
	''' Takes the text after the last space of each trimmed title, so "Chapter 12" gives 12, and
	''' titles without a space are skipped. CInt on non-numeric text throws outside the inner Try,
	''' so one title like "Part One" makes the result the chapter count + 1.
	''' </summary>
	Public Function GetHighestChapterNum() As Integer
		Dim strChTitle As String
		Dim intSpacePos As Integer
		Dim intTitleNum As Integer
		Dim intHighestNum As Integer
		
		Try
			For Each ch As Object In Me.Chapters
				strChTitle = ch.Title.Trim & ""
				intSpacePos = InStrRev(strChTitle, " ")
				If intSpacePos > 0 Then
					intTitleNum = CInt(Mid(strChTitle, intSpacePos + 1))
					Try
						If IsNumeric(intTitleNum) Then
							If Val(intTitleNum) > intHighestNum Then
								intHighestNum = Val(intTitleNum)
							End If
						End If
					Catch ex As Exception
						cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
					End Try
				End If
			Next
			GetHighestChapterNum = intHighestNum
		Catch ex As Exception
			GetHighestChapterNum = Me.Chapters.Count + 1
		End Try
	End Function

	Public Function LockProject(ByVal ProjectFilename As String) As Boolean
		' Returns false if project is not locked and we are unable to lock it
		' Returns TRUE if we locked it
		If ProjectFilename.Length = 0 Then
			Throw New Exception("Projectfile is blank in LockProject")
		End If
		If Not ProjectIsLocked(ProjectFilename) Then
			Try
				cFile.WriteTextFile(LockFile(ProjectFilename), "Project locked " & System.DateTime.Now, False)
				LockStream = File.Open(LockFile(ProjectFilename), FileMode.Open, FileAccess.Read, FileShare.None)
				LockProject = True
				cLog.AddAction("Locked project " & ProjectFilename)
			Catch ex As Exception
				Throw ex
			End Try
		End If
	End Function

	''' <summary>
	''' The stream is closed first because the lock file can't be erased while it is held open; True
	''' only when the erase succeeds.
	''' </summary>
	Public Function UnlockProject(ByVal ProjectFilename As String) As Boolean
		Try
			If Me.LockStream IsNot Nothing Then Me.LockStream.Close()
			If cFile.EraseFile(LockFile(ProjectFilename)) Then
				UnlockProject = True
				cLog.AddAction("Unlocked project " & ProjectFilename)
			End If
		Catch ex As Exception
			Throw ex
		End Try
	End Function
	
	''' <summary>
	''' The lock file sits beside the project with ".lock" added, so "Book.yw7" gives
	''' "Book.yw7.lock"; an empty name throws.
	''' </summary>
	Private Function LockFile(ByVal ProjectFilename As String) As String
		Try
			If ProjectFilename = "" Then
				Throw New Exception("Projectfilename empty in LockFile")
			End If
			LockFile = ProjectFilename & ".lock"
		Catch ex As Exception
			Throw ex
		End Try
	End Function
	
	''' <summary>
	''' Scenes in the chapter's order; unused scenes are included unless WithUnused is False.
	''' </summary>
	Public Function ScenesInChapter(ByVal ChID As Integer, Optional ByVal WithUnused As Boolean = True) As clsCollection(Of clsScene)
		Dim cSC As clsScene
		Dim colReturn As New clsCollection(Of clsScene)
		For Each intScID As Integer In Me.ChapterByID(ChID).SceneIDs
			cSC = Me.SceneByID(intScID)
			If WithUnused Or Not cSC.Unused Then colReturn.Add(cSC)
		Next
		ScenesInChapter = colReturn
	End Function

	''' <summary>
	''' The backup name replaces the extension with ".V&lt;version&gt;.bak", so "Book.yw7" gives
	''' "Book.V7.bak", and any old backup is erased first. It returns False when the project file is
	''' itself that name or doesn't exist yet, as on a first save.
	''' </summary>
	Public Function CopyCurrentProjectFile(ByVal cProject As clsProject) As Boolean
		Dim strExtension As String
		Dim strNewFilename As String
		' Returns TRUE only when the file was copied

		Try
			' We should make a '.bak' copy before we save the new file because we've had reports of
			' projects "disappearing" when a save failure occurs
			strExtension = ".V" & mvarUsingYWVersion & ".bak"
			strNewFilename = cFile.FileWithoutExt(cProject.FileWithPath) & strExtension
			If strNewFilename = cProject.FileWithPath Then
				cLog.AddAction("User has been editing their project BAK file instead of the project file")
				Exit Function
			End If
			cFile.EraseFile(strNewFilename)
			If cFile.FileExists(cProject.FileWithPath) Then
				' Copy may not work if file is marked read only
				If cFile.CopyFile(cProject.FileWithPath, strNewFilename) Then
					cLog.AddAction("Previous project file copied to: " & strNewFilename)
					CopyCurrentProjectFile = True
				Else
					cLog.AddAction("Unable to rename project to: " & strNewFilename)
				End If
			End If
		Catch ex As Exception
			Throw ex
		End Try
	End Function


	''' <summary>
	''' Locks before reading and throws when the lock can't be taken or the read fails. A ".yw5"
	''' file is read with ReadTextAuto and any other extension with ReadUnicodeForced. The file name
	''' is set before LoadProjectFromXML so ProjectPath and log messages use it, and the lock is
	''' kept after a successful load.
	''' </summary>
	Public Function LoadProjV7(ByVal FileWithPath As String) As Boolean
		
		Dim strData As String
		Dim blnOK As Boolean
		
		strData = ""
		Try
			If ProjectIsLocked(FileWithPath) Then
				Throw New Exception("Cannot open project, already locked.")
			End If
			If LockProject(FileWithPath) Then
				Dim ext As String = cFile.ExtOnly(FileWithPath).ToLower()
				If ext = "yw5" Then
					blnOK = cFile.ReadTextAuto(FileWithPath, strData, True)
				Else
					blnOK = cFile.ReadUnicodeForced(FileWithPath, strData)
				End If
				If blnOK Then
					mvarXMLFilename = FileWithPath
					If LoadProjectFromXML(Me.ProjectPath(), strData) Then
						mvarXMLFilename = FileWithPath
						MakeSubFolders()
						mvarXMLFilename = FileWithPath
						LoadProjV7 = True
					End If
				Else
					Throw New Exception("Could not load project file " & FileWithPath)
				End If
			Else
				Throw New Exception("Could not lock project file " & FileWithPath)
			End If
		Catch ex As Exception
			Throw ex
		End Try
		
	End Function
    
	''' <summary>
	''' Only relays the request as an event; the handler decides what to show.
	''' </summary>
	Public Sub ShowCharLocItemList(ByVal Displaylist As eRecord)
		RaiseEvent ShowCharLocItemListEvent(Displaylist)
	End Sub

	Public Sub FinishedEditing(ByVal EditingWhat As eRecord, ByVal ID As Integer)
		RaiseEvent FinishedEditingEvent(EditingWhat, ID)
	End Sub
	
	''' <summary>
	''' Writes only when a save was queued since the last critical save. It runs on a timer thread,
	''' so exceptions are logged here rather than left unobserved.
	''' </summary>
	Private Sub SaveTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveTimer.Elapsed
		Try
			If colSaveTokens.Count > 0 Then ' If there is something needing to save
				cLog.AddAction("Triggering auto save. Token count: " & colSaveTokens.Count)
				RaiseEvent Progress("Autosaving project")
				If Save(True) = False Then
					RaiseEvent Progress("Autosave failed")
					cLog.AddAction("Auto save failed, keeping save tokens")
				End If
			End If
		Catch Ex As Exception
			cLog.AddAction(Ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub

	''' <summary>
	''' Only SaveProject restarts the timer, after its next critical save attempt.
	''' </summary>
	Public Sub StopAutoSaveTimer()
		Me.SaveTimer.Stop()
	End Sub

	''' <summary>
	''' Built from the current version, so version 5 gives ".yw5"; Save uses it to rename the file
	''' before writing.
	''' </summary>
	Public Function ProjectExtension() As String
		Return ".yw" & mvarUsingYWVersion
	End Function

End Class
