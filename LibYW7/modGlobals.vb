Imports LibLorbeto

Public Module modGlobals
    ''' <summary>
    ''' Semicolon-separated wildcard patterns.
    ''' </summary>
    Public Const ImageExtensions As String = "*.jpg;*.gif;*.bmp;*.png"
    ''' <summary>
    ''' These four paths start empty and are not given values in this module.
    ''' </summary>
    Public INCLUDES_PATH As String = ""
    Public EBOOK_EXPORT_PATH As String = ""
    Public SERVERS_FILE As String = ""
    Public GLOBALS_FILE As String = ""
    ''' <summary>
    ''' Shared instances are created once, when the module is first used, and every caller sees the
    ''' same objects.
    ''' </summary>
    Public ProjectFieldNames As New clsProjectFieldNames
    Public ChapterFieldNames As New clsChapterFieldNames
    Public cVarsGlobal As New clsVars
    ''' <summary>
    ''' Extensions run together with no separator between them.
    ''' </summary>
    Public ValidYWExtensions As String = ".yw7.yw6.yw5"
    ''' <summary>
    ''' This font name and size are the editor defaults.
    ''' </summary>
    Public Const DEFAULT_EDITOR_FONT As String = "Segoe UI"
    Public Const DEFAULT_EDITOR_FONT_SIZE As Single = 10.0F

    ''' <summary>
    ''' Lowercase and without a leading dot. The importers lower-case the extension before
    ''' comparing.
    ''' </summary>
    Public AllowedImportTypes() As String = {"rtf", "txt", "html", "htm"}

    ''' <summary>
    ''' These are file names only, with no folder part.
    ''' </summary>
    Public Const ZIPPED_SCENES_FILENAME As String = "SequentialSceneBackups.zip"
    Public Const Default_Latex_File As String = "LaTeXDefaultHeader.txt"
    ''' <summary>
    ''' The CSS comes from the embedded resources when the program runs, so it must be ReadOnly
    ''' rather than Const.
    ''' </summary>
    Public ReadOnly DEFAULT_PROJECT_CSS As String = My.Resources.CSSEbook

    ''' <summary>
    ''' Builds an in-memory sample. The chapter comes first because AddNewScene needs its ID, and
    ''' the location, item and character exist before scenes refer to them.
    ''' </summary>
    Public Function SampleProject() As clsProject
        Dim cProject As New clsProject
        cProject.Title = "Sample Project"
        cProject.AuthorName = "Author Name"
        cProject.DescText = "A sample project you can modify. Or you can delete all the chapters, characters, etc, and start fresh."

        ' The returned chapter ID is reused for both AddNewScene calls and for naming the chapter
        ' later.
        Dim lngChapterID As Integer = cProject.AddNewChapter

        ' The scene starts empty. Its fields are filled in further down, after the character it
        ' uses for its viewpoint exists.
        Dim lngSceneID As Integer = cProject.AddNewScene(lngChapterID)

        ' The project keeps only the returned ID, and each property is set through a fresh
        ' LocationByID lookup.
        Dim lngLocationID As Integer = cProject.AddNewLocation(False)
        cProject.LocationByID(lngLocationID).Title = "A place where things happen"
        cProject.LocationByID(lngLocationID).DescText = "If you like, you can add multiple locations to your novel, then drag one or more onto scenes to show where those scenes take place."

        Dim lngItemID As Integer = cProject.AddNewItem(False)
        cProject.ItemByID(lngItemID).Title = "A magic thingummy"
        ' The item is given an empty description.
        cProject.ItemByID(lngItemID).DescText = ""

        cProject.ChapterByID(lngChapterID).Title = "Chapter 1"
        cProject.ChapterByID(lngChapterID).DescText = "This is a short description for the selected chapter. Don't try and enter your scene content here."

        ' The first character is marked Major and becomes the viewpoint of scene 1.
        Dim lngCharID As Integer = cProject.AddNewChar
        cProject.CharByID(lngCharID).Title = "Edmund"
        cProject.CharByID(lngCharID).FullName = "Edmund the First"
        cProject.CharByID(lngCharID).DescText = "Characters can be Major or Minor. A scene can have one viewpoint character."
        cProject.CharByID(lngCharID).Major = True

        cProject.SceneByID(lngSceneID).Title = "Scene 1 Title"
        cProject.SceneByID(lngSceneID).DescText = "A longer description which becomes part of the auto-generated synopsis"
        cProject.SceneByID(lngSceneID).Markup = "Content of the scene goes here. (Scenes are where you write your novel)"
        cProject.SceneByID(lngSceneID).SetViewpointByID(lngCharID)
        cProject.SceneByID(lngSceneID).AddLocationByID(lngLocationID)
        cProject.SceneByID(lngSceneID).AddItemByID(lngItemID)

        ' lngCharID is reused, so scene 2's viewpoint is this second character.
        lngCharID = cProject.AddNewChar
        cProject.CharByID(lngCharID).Title = "Bob"
        cProject.CharByID(lngCharID).FullName = "Bob the second character"
        cProject.CharByID(lngCharID).DescText = "Characters can be Major or Minor. A scene can have one viewpoint character."
        cProject.CharByID(lngCharID).Major = True

        ' The second scene is added to the same chapter, so Chapter 1 ends up holding two scenes.
        lngSceneID = cProject.AddNewScene(lngChapterID)
        cProject.SceneByID(lngSceneID).Title = "Scene 2 title"
        cProject.SceneByID(lngSceneID).DescText = "Short description for scene 2"
        cProject.SceneByID(lngSceneID).Markup = "And the content of scene 2 goes here.  Add more chapters and scenes to your project - as many as you like."
        cProject.SceneByID(lngSceneID).SetViewpointByID(lngCharID)
        ' Both scenes share the one location and the one item.
        cProject.SceneByID(lngSceneID).AddLocationByID(lngLocationID)
        cProject.SceneByID(lngSceneID).AddItemByID(lngItemID)

        ' Nothing is written to disk here, and the caller receives the project as built in memory.
        Return cProject
    End Function

End Module
