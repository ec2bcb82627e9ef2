Imports LibLorbeto
Imports LibLorbeto.Globals.modGlobals
Imports LibLorbeto.Compat
Imports LibLorbeto.XMLClasses

Public Class clsExportToEbook

#Region "Fields"
    ''' <summary>
    ''' Shared by CreateHtmlOutput and CreateEbooks, whose own local cRTF variables hide it inside
    ''' those methods.
    ''' </summary>
    Private cRTF As New clsRTF
    ''' <summary>
    ''' Tag helper used in all three export stages: stripping marked blocks in CreateHtmlOutput and
    ''' CreateEbooks, and pulling the body out of a finished page in DoExport.
    ''' </summary>
    Private cXML As New clsXml
    ''' <summary>
    ''' Used in pairs inside CreateHtmlOutput: PreserveHtml runs before the RTF conversion and
    ''' RestoreHTML after it, so HTML tags typed into a scene survive the conversion.
    ''' </summary>
    Private cPreserve As New clsPreserveHTM

    '   We run Calibre if:
    '   a. One is chosen using a standalone commandline export
    '   b. A preset calls for one.
    '   Otherwise we just export and Runfile the result.
    Private RunCalibre As Boolean = False
    ''' <summary>
    ''' Profile name handed to CreateEbooks, which turns it into a settings file inside the
    ''' project's EBK folder. It is only read when RunCalibre is True.
    ''' </summary>
    Private ExporterName As String = ""
    ''' <summary>
    ''' Reloaded from the exporter file on every CreateEbooks call, so it always holds the most
    ''' recently loaded profile's metadata.
    ''' </summary>
    Private cExporter As clsSettings

    ''' <summary>
    ''' Assigned at the start of ExportToEbook; DoExport, CreateEbooks and MakeExportPath all read
    ''' it, so they can only run after that assignment.
    ''' </summary>
    Private cProject As clsProject
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised once per selected chapter in DoExport, before its scenes are processed. Count is
    ''' 1-based and Max is the number of selected IDs, e.g. 3 and 10 for the third of ten.
    ''' </summary>
    Public Event Progress(ByVal ProgressString As String, ByVal Count As Integer, ByVal Max As Integer)
    ''' <summary>
    ''' Carries the full path of a conversion script that CreateEbooks has just written. Nothing in
    ''' this class starts the script, so a handler must run it for any mobi or epub file to appear.
    ''' </summary>
    Public Event RunBat(ByVal BatToRun As String)
#End Region

#Region "Properties"
    ''' <summary>
    ''' Substituted for every [pb] marker in each scene's HTML by CreateHtmlOutput.
    ''' </summary>
    Private strPageBreak As String = "<h2 class='pagebreak'> &nbsp; </h2>"
    ''' <summary>
    ''' Folder where the ConvertToMobi and ConvertToEpub scripts are written; it is refreshed on
    ''' every ExportToEbook call.
    ''' </summary>
    Private DataPath As String = ""
#End Region

#Region "Exporting"
    ''' <summary>Export current project and chapters to hmtl file.</summary>
    Public Sub ExportToEbook(ByVal ProjectClass As clsProject, ByVal ExportSettings As clsEbookExportSettings, cOpt As clsPickOpts, strDataPath As String)
        ' Kept in fields so the private helpers can reach the project and data folder without
        ' extra parameters.
        cProject = ProjectClass
        DataPath = strDataPath
        Dim strOutputFilename As String
        Dim colChIDs As clsCollection(Of Integer)

        ' A project with no chapters returns at once: no file is written, no event is raised and
        ' nothing is opened.
        If cProject.ChapterCount = 0 Then
            Exit Sub
        End If

        Try

            '   0. Set up names
            strOutputFilename = ""
            colChIDs = New clsCollection(Of Integer)

            ' Two modes. With all presets, each stored export runs in turn with its own file name,
            ' chapter list and format flags. Otherwise a single export is driven entirely by the
            ' picked options.
            If cOpt.UseAllPresets Then
                For Each cE As clsExport In cProject.cExports
                    strOutputFilename = cE.ExporterFilename
                    ' RunCalibre is set on both branches, so one preset's choice to convert never
                    ' carries over to the next preset.
                    If cE.EpubExporter <> "" Then
                        '   This preset could produce epub/mobi/pdf. So to be safe we Runfile
                        '   only the HTML file.
                        RunCalibre = True
                        ExporterName = cE.EpubExporter
                    Else
                        RunCalibre = False
                    End If

                    ' With no preset file name, the project file's name is used. A preset name
                    ' such as Draft becomes Draft.html inside the export folder.
                    If strOutputFilename = "" Then
                        strOutputFilename = IO.Path.Combine(cProject.ExportFolder, cFile.FileOnly(cFile.FileWithoutExt(cProject.FileWithPath)) & ".html")
                    Else
                        strOutputFilename = IO.Path.Combine(cProject.ExportFolder, strOutputFilename & ".html")
                    End If

                    ' Chapter IDs come from the preset's semicolon-separated list; WithUnused
                    ' decides whether unused chapters may be included.
                    colChIDs = cProject.SelectedChapterIDs(cE.ChIDsSemiColonSeparated, cOpt.WithUnused)

                    '   Enforce tags "epub" and "mobi"
                    If cE.Tags.IndexOf("mobi", IgnoreCase) >= 0 Then
                        cE.ExportMobi = True
                        cE.Tags = Replace(cE.Tags, "mobi", "", , , CompareMethod.Text)
                    End If
                    If cE.Tags.IndexOf("epub", IgnoreCase) >= 0 Then
                        cE.ExportEpub = True
                        cE.Tags = Replace(cE.Tags, "epub", "", , , CompareMethod.Text)
                    End If

                    '   Export
                    cLog.AddAction("Exporting " & strOutputFilename, System.Reflection.MethodBase.GetCurrentMethod())
                    ' Conversion is attempted only after DoExport returns True. DoExport returns
                    ' False only for an empty file name; any other failure throws.
                    If DoExport(strOutputFilename, ExportSettings, colChIDs, cE.ExportMobi, cE.ExportEpub) Then
                        If RunCalibre Then
                            CreateEbooks(strOutputFilename, ExporterName, cE.ExportMobi, cE.ExportEpub)
                        End If
                    End If
                Next

                '   Open output twice, first the HTML which we mostly don't care about,
                '   then the most recently-created ebook, which hopefully is the one the user
                '   wants to see, if  ExportEbook preset selected
                If ExportSettings.ToSingleFiles = False Then
                    ' With no presets the loop never runs, the name stays empty and nothing is
                    ' opened. Otherwise only the folder of the last preset's output is opened, and
                    ' only in combined-file mode.
                    If strOutputFilename.Length > 0 Then
                        cLog.AddAction("Running " & strOutputFilename, System.Reflection.MethodBase.GetCurrentMethod())
                        cFile.RunFile(cFile.PathOnly(strOutputFilename))
                    End If
                End If
            Else

                ' In single-export mode the conversion choice and the profile name come straight
                ' from the picked options.
                RunCalibre = cOpt.RunCalibre
                ExporterName = cOpt.EbookProfileName

                '   1. Determine filename
                strOutputFilename = cOpt.PickedFilename
                ' PickedFilename is treated as a bare name without an extension, e.g. Chapter1
                ' becomes Chapter1.html inside the project's export folder.
                If strOutputFilename = "" Then
                    strOutputFilename = IO.Path.Combine(cProject.ExportFolder, cFile.FileOnly(cFile.FileWithoutExt(cProject.FileWithPath)) & ".html")
                Else
                    strOutputFilename = IO.Path.Combine(cProject.ExportFolder, strOutputFilename & ".html")
                End If

                '   2. Export
                If strOutputFilename.Length > 0 Then
                    colChIDs = cOpt.colPickedChIDs
                    If DoExport(strOutputFilename, ExportSettings, colChIDs, cOpt.DoMobi, cOpt.DoEpub) Then
                        If RunCalibre Then
                            ' The output is opened only when conversion reports success. It opens
                            ' the folder from MakeExportPath when a global ebook path is set,
                            ' otherwise the HTML file's folder.
                            If CreateEbooks(strOutputFilename, ExporterName, cOpt.DoMobi, cOpt.DoEpub) Then
                                '   Open output
                                cLog.AddAction("Running " & strOutputFilename, System.Reflection.MethodBase.GetCurrentMethod())
                                If EBOOK_EXPORT_PATH.Length > 0 Then
                                    cFile.RunFile(MakeExportPath)
                                Else
                                    cFile.RunFile(cFile.PathOnly(strOutputFilename))
                                End If
                            End If
                        Else
                            ' Without conversion in combined mode, the HTML file is opened first
                            ' and then its folder. In single-files mode nothing is opened.
                            If ExportSettings.ToSingleFiles = False Then
                                '   Open output twice, first the HTML which we mostly don't care about,
                                '   then the most recently-created ebook, which hopefully is the one the user
                                '   wants to see
                                cFile.RunFile(strOutputFilename)
                                cFile.RunFile(cFile.PathOnly(strOutputFilename))
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Every failure is logged with this method's name and then passed on to the caller.
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Throw (ex)
        End Try
    End Sub

    ''' <summary>Does the actual writing.</summary>
    Private Function DoExport(ByVal Filename As String, ByVal ExportSettings As clsEbookExportSettings, ByRef colChIDs As clsCollection(Of Integer), ByVal DoMobi As Boolean, ByVal DoEpub As Boolean) As Boolean
        ' Builds HTML either as one combined page with a single head and foot, or as one file per
        ' chapter, each with its own head and foot.
        Dim cS As clsScene
        Dim cParseScene As New clsParseScene
        Dim strOutput As String
        Dim strHead As String, strFoot As String
        ' The embedded stylesheet is the fallback; a project.css in the project folder replaces it
        ' when that file exists.
        Dim strCSS As String = My.Resources.CSSEbook
        Dim strCSSFilename As String = IO.Path.Combine(cProject.ProjectPath, "project.css")
        Dim cCh As clsChapter
        Dim CreateBreak As String = ""
        Dim DoScene As Boolean
        Dim WroteChapterHeader As Boolean

        Try

            '   1. Get CSS
            Try
                ' The stylesheet is read on every export, so edits to project.css take effect at
                ' once. A read failure is only logged and the export carries on.
                If cFile.FileExists(strCSSFilename) Then
                    cFile.ReadAsciiForced(strCSSFilename, strCSS)
                End If
                '   Do not store in this class level! It won't update if the user changes it.
            Catch ex As Exception
                cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            End Try

            '   Not used here
            Dim strFontName As String = cSettings.sGet("EditorFontName", DEFAULT_EDITOR_FONT)
            Dim sngFontSize As Single = cSettings.sGet("EditorFontSize", DEFAULT_EDITOR_FONT_SIZE)
            Dim ChapterBreak = ""
            ' The project's divider HTML, centred, is placed between consecutive scenes of a
            ' chapter.
            Dim SceneBreak = "<center>" & cProject.HtmlSceneDivider & "</center>"

            '   2. Export
            If Filename = "" Then Return False

            cSubs.BusyMouse()

            strHead = ""
            strFoot = ""
            Dim sbAllHTM As New System.Text.StringBuilder
            ' Marker placed in the TITLE element and replaced per output: project title "by"
            ' author for the combined page, chapter title "by" author for single files.
            Dim tok As String = "@@#$TITLE$#@@"

            '   Chapter start. Each chapter produces one output file.
            strHead = My.Resources.HtmlHEAD & vbCrLf  '   Note: there is now only one header size
            If cProject.HtmlEncoding <> "" Then
                ' Every occurrence of utf-8 in the head resource is swapped for the project's
                ' encoding when one is set.
                strHead = Replace(strHead, "utf-8", cProject.HtmlEncoding)
            End If
            strHead &= "<TITLE>" & tok & "</TITLE>" & vbCrLf
            strHead &= "<STYLE>" & strCSS & "</STYLE>" & vbCrLf
            strHead &= "</HEAD>" & vbCrLf
            strHead &= "<BODY>" & vbCrLf

            '   Chapter end. 
            strFoot = "</BODY>" & vbCrLf
            strFoot &= "</HTML>" & vbCrLf

            If ExportSettings.ToSingleFiles = False Then
                ' In combined mode the head is written once, before any chapter.
                sbAllHTM.AppendLine(Replace(strHead, tok, cHTML.TextToHtmlConst(cProject.Title) & " by " & cHTML.TextToHtmlConst(cProject.AuthorName)))
            End If

            Dim intTotalChapters As Integer = colChIDs.Count
            Dim intChapterNum As Integer = 0

            ' Chapters are visited in project order, not in the order of colChIDs. Selected IDs
            ' that match no chapter are silently ignored.
            For Each cCh In cProject.Chapters
                '   Only pick the desired chapters
                If colChIDs.Contains(cCh.ID) = False Then
                    Continue For
                End If
                ' The counter counts every selected chapter, including unused or non-normal ones
                ' that produce no output, so Progress still reaches the total.
                intChapterNum += 1
                WroteChapterHeader = False

                '   Set up the target file for writing.
                RaiseEvent Progress(cCh.Title, intChapterNum, intTotalChapters)
                DoScene = False

                ' Only used chapters of the normal type produce output; in single-files mode no
                ' file is written for any other chapter.
                If cCh.Unused = False And cCh.Type = ChapterTypes.ChapterNormal Then
                    '   Head
                    If ExportSettings.ToSingleFiles Then
                        sbAllHTM.AppendLine(Replace(strHead, tok, cHTML.TextToHtmlConst(cCh.Title) & " by " & cHTML.TextToHtmlConst(cProject.AuthorName)))
                    End If

                    Dim CurrentOutputFilename As String
                    ' The per-chapter file name is the title with its spaces removed, placed in
                    ' the same folder as Filename. For example, "Chapter One" becomes
                    ' ChapterOne.html, or ChapterOne.body in body-only mode. Titles that differ
                    ' only in spaces map to the same file.
                    CurrentOutputFilename = IO.Path.Combine(cFile.PathOnly(Filename), Replace(cCh.Title, " ", ""))
                    If ExportSettings.BodyOnly Then
                        CurrentOutputFilename &= ".body"
                    Else
                        CurrentOutputFilename &= ".html"
                    End If
                    CurrentOutputFilename = cFile.StripBadFileChar(CurrentOutputFilename)

                    ' The "@#" test must come before the "@" test because every "@#" title also
                    ' starts with "@". So "@#Notes" writes no break at all, "@Prologue" writes an
                    ' empty chapter paragraph, and a plain title is written as the paragraph's
                    ' text.
                    If cCh.Title.StartsWith("@#") Or (cCh.Bools(ChapterFieldNames.SuppressChapterBreak) And cCh.Bools(ChapterFieldNames.SuppressChapterTitle)) Then
                        CreateBreak = ""
                    ElseIf cCh.Title.StartsWith("@") Or cCh.Bools(ChapterFieldNames.SuppressChapterTitle) Then
                        CreateBreak = "<p class='chapter'>&nbsp;</p>"
                    Else
                        CreateBreak = "<p class='chapter'>" & cHTML.TextToHtmlConst(cCh.Title) & "</p>"
                    End If

                    '   Body
                    For SceneNum As Integer = 1 To cCh.SceneCount
                        ' Scenes are fetched by their 1-based position within the chapter.
                        cS = cProject.SceneByChIDAndIndex(cCh.ID, SceneNum)

                        If cS.Unused = False Then
                            strOutput = cParseScene.MarkupWithParsedVars(cProject, cS, eFinalExportType.Ebook)

                            ' Any scene whose parsed markup contains a tex tag anywhere is left
                            ' out entirely, so such scenes never reach CreateHtmlOutput from here.
                            If strOutput.IndexOf("<tex>", IgnoreCase) >= 0 Then
                                DoScene = False
                            ElseIf PassesExportFilters(cS) = False Then
                                DoScene = False
                            Else
                                DoScene = True
                                strOutput = CreateHtmlOutput(strOutput, DoMobi, DoEpub)

                                If strOutput <> "" Then
                                    ' The chapter header is written only when the first non-empty
                                    ' scene appears, so a chapter whose scenes all come out empty
                                    ' gets no header.
                                    If WroteChapterHeader = False Then
                                        sbAllHTM.AppendLine(CreateBreak)
                                        WroteChapterHeader = True
                                    End If
                                    sbAllHTM.AppendLine(strOutput)
                                    If DoScene Then
                                        ' A divider follows a scene only if the next scene exists,
                                        ' is used, passes the filters and is not set to append to
                                        ' the previous scene.
                                        If SceneNum < cCh.SceneCount Then
                                            Dim cNextScene As clsScene = cProject.SceneByChIDAndIndex(cCh.ID, SceneNum + 1)
                                            ' Because = binds tighter than Not, the second test is
                                            ' simply PassesExportFilters(cNextScene) being True.
                                            If cNextScene.Unused = False And Not PassesExportFilters(cNextScene) = False Then
                                                If Not cNextScene.AppendToPrevious Then
                                                    sbAllHTM.AppendLine("")
                                                    sbAllHTM.AppendLine(SceneBreak)
                                                    sbAllHTM.AppendLine("")
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next SceneNum

                    '   Save chapter as separate file
                    If ExportSettings.ToSingleFiles Then
                        '   Foot
                        sbAllHTM.AppendLine(strFoot)
                        Dim strFinal As String = sbAllHTM.ToString

                        '   Store body
                        If ExportSettings.BodyOnly Then
                            ' Body-only mode keeps just the text between the BODY tags, with no
                            ' head or foot.
                            strFinal = cXML.ExtractBetweenTags(strFinal, "<BODY>", "</BODY>")
                        End If

                        cFile.WriteAsciiForced(CurrentOutputFilename, strFinal)
                        ' The builder is cleared so the next chapter's file starts empty.
                        sbAllHTM.Length = 0
                    End If
                End If
            Next cCh
            If ExportSettings.ToSingleFiles = False Then
                '   Foot
                sbAllHTM.AppendLine(strFoot)
                ' In combined mode the single foot closes the page and everything is written to
                ' Filename at once.
                cFile.WriteAsciiForced(Filename, sbAllHTM.ToString)
            End If

            cSubs.NormalMouse()

            Return True
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Prepares scene for export.
    ''' Removes disallowed tags, whether or not Mobi/Epubs are being created.
    ''' </summary>
    ''' <param name="strMarkup">Markup string to process.</param>
    Private Function CreateHtmlOutput(ByVal strMarkup As String, ByVal DoMobi As Boolean, ByVal DoEpub As Boolean) As String
        ' Turns one scene's parsed markup into HTML by stripping unwanted blocks, converting the
        ' RTF-style markup, then cleaning up the result. Returns an empty string when nothing is
        ' left.
        Dim strOutput As String = ""
        Dim cRTF As New clsRTF

        Try

            ' Empty markup returns an empty string, and DoExport then skips the scene.
            If strMarkup.Length = 0 Then Return ""

            '   Strip unwanted blocks before preserving
            If DoMobi = False Then
                strMarkup = cXML.StripBetweenTagsF(strMarkup, "<mobi", "/mobi>")
            End If
            If DoEpub = False Then
                strMarkup = cXML.StripBetweenTagsF(strMarkup, "<epub", "/epub>")
            End If
            ' Tex and rtf blocks are always removed from ebook HTML.
            strMarkup = cXML.StripBetweenTagsF(strMarkup, "<tex", "/tex>")
            strMarkup = cXML.StripBetweenTagsF(strMarkup, "<rtf", "/rtf>")
            ' Image and link markers are renamed so the two strip calls below catch them. For
            ' example, "<rtf img a.png /img>" becomes "<rtfimg a.png /rtfimg>" and is then removed
            ' whole.
            strMarkup = Replace(strMarkup, "<rtf img", "<rtfimg")
            strMarkup = Replace(strMarkup, "/img>", "/rtfimg>")
            strMarkup = Replace(strMarkup, "<rtf url", "<rtfurl")
            strMarkup = Replace(strMarkup, "/url>", "/rtfurl>")
            strMarkup = cXML.StripBetweenTagsF(strMarkup, "/*", "*/")

            '   Remove RTF image/url/counter tags
            strMarkup = cXML.StripBetweenTagsF(strMarkup, "<rtfimg", " /rtfimg>")
            strMarkup = cXML.StripBetweenTagsF(strMarkup, "<rtfurl", " /rtfurl>")

            '   Reserve html tags so we can convert RTF
            '   takes care of < and >, but not double quotes
            strMarkup = cPreserve.PreserveHtml(strMarkup, True)
            ' The conversion runs between PreserveHtml and RestoreHTML, so user-typed tags are not
            ' converted as text.
            strOutput = cRTF.MarkupToHTMLExport(strMarkup, True)

            '   Finish treatment
            strOutput = cText.RemoveCRLFFromEndF(strOutput)

            '   Unreserve HTML tags
            strOutput = cPreserve.RestoreHTML(strOutput)

            '   Fix problems where the CSS class 
            '   overrides the writing style.
            '<HTM class='NormalIndent'>
            strOutput = Replace(strOutput, "<HTM", "")
            ' Removes the HTM wrapper markers left by the conversion.
            strOutput = Replace(strOutput, "/HTM>", "")

            '   Convert page breaks
            strOutput = Replace(strOutput, "[pb]", strPageBreak)

            '   Done
            Try
                ' Trim can only fail on a null string; in that case the result becomes empty and
                ' the scene is skipped.
                strOutput = strOutput.Trim
            Catch ex As Exception
                strOutput = ""
            End Try

            Return strOutput

        Catch ex As Exception

            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Throw (ex)

        End Try
    End Function

    ''' <summary>
    ''' Returns True when the scene is not limited to specific exports, or when it is marked for
    ''' HTML export. In every other case it returns False.
    ''' </summary>
    Private Function PassesExportFilters(ByVal Scene As clsScene) As Boolean
        PassesExportFilters = False

        '   See whether scene passes the filters
        If Scene.ExportCondSpecific = False Then
            '   All exports export this scene
            Return True
        End If

        '   Special handling
        If Scene.ExportWhenHTML Then Return True
    End Function

#End Region

#Region "Translating Output to Epub/Mobi"
    ''' <summary>
    ''' Makes per-format copies of the exported HTML with variables filled in, writes one conversion
    ''' script per format and raises RunBat for each. Returns False when no format is requested.
    ''' </summary>
    Private Function CreateEbooks(ByVal InputFile As String, ByVal ExporterName As String, ByVal DoMobi As Boolean, ByVal DoEpub As Boolean) As Boolean

        Try
            ' With neither format requested nothing is written and False is returned, so
            ' ExportToEbook opens nothing.
            If DoEpub = False And DoMobi = False Then
                cLog.AddAction("In ConvertToEpub, neither Mobi nor Epub were selected. Nothing to do.")
                Return False
            End If
            cLog.AddAction("Exportername: " & ExporterName & ", InputFile: " & InputFile, System.Reflection.MethodBase.GetCurrentMethod)

            Dim strBatExt As String = ""
            ' The script extension follows the platform: .bat on Windows, .sh elsewhere.
            If App.IsWindows Then
                strBatExt = ".bat"
            Else
                strBatExt = ".sh"
            End If

            Dim cRTF As New clsRTF
            Dim CalibrePath As String
            Dim ExporterFile As String
            Dim InputFileMobi As String
            Dim InputFileEpub As String
            Dim OutputFileMobi As String
            Dim OutputFileEpub As String
            Dim strExporterFile As String
            Dim v As clsVar
            Dim colPayload As New clsCollection(Of clsVar)
            Dim MobiExePath As String

            '   Create filenames
            ExporterFile = clsEpub.CreateFilenameFromExportName(cProject.EBKFolder, ExporterName)

            ' The per-format input copies sit beside the HTML file, with _mobi or _epub inserted
            ' before the extension.
            InputFileMobi = cFile.FileWithoutExt(InputFile) & "_mobi." & cFile.ExtOnly(InputFile)
            InputFileEpub = cFile.FileWithoutExt(InputFile) & "_epub." & cFile.ExtOnly(InputFile)

            '   Load exporter settings
            cExporter = New clsSettings
            cExporter.LoadSettings(ExporterFile)

            '   Get EXE Path for creation utility and verify it exists
            CalibrePath = cSettings.sGet("CalibrePath", "")
            ' The CalibrePath setting is stored without an extension, so .exe is added on Windows.
            ' A missing executable throws, which aborts the whole export.
            MobiExePath = CalibrePath
            If App.IsWindows Then MobiExePath &= ".exe"

            If cFile.FileExists(MobiExePath) = False Then
                cLog.AddAction(MobiExePath & " not found.", System.Reflection.MethodBase.GetCurrentMethod)
                Throw New Exception(MobiExePath & " not found. Please specify the full path to Calibre's 'ebook-convert' utility.")
            End If

            '   Read data and inject vars
            Dim strMobiBook As String = ""
            Dim strEpubBook As String = ""

            Dim strBook As String = ""
            cFile.ReadUnicodeForced(InputFile, strBook)

            ' The mobi copy drops [epub_...] references and epub blocks and unwraps mobi blocks,
            ' e.g. "<mobi X /mobi>" becomes " X ". The epub copy below does the mirror image.
            strMobiBook = strBook
            strMobiBook = cXML.StripBetweenTagsF(strMobiBook, "[epub_", "]")
            strMobiBook = cXML.StripBetweenTagsF(strMobiBook, "<epub", "/epub>")
            strMobiBook = Replace(strMobiBook, "<mobi", "")
            strMobiBook = Replace(strMobiBook, "/mobi>", "")

            strEpubBook = strBook
            strEpubBook = cXML.StripBetweenTagsF(strEpubBook, "[mobi_", "]")
            strEpubBook = cXML.StripBetweenTagsF(strEpubBook, "<mobi", "/mobi>")
            strEpubBook = Replace(strEpubBook, "<epub", "")
            strEpubBook = Replace(strEpubBook, "/epub>", "")

            '   Add global vars
            Dim strVar As String
            ' Global variables are added before project variables. Since the first replacement
            ' consumes a placeholder, a global variable beats a project variable with the same
            ' title.
            For Each v In cVarsGlobal
                colPayload.Add(v)
            Next
            '   Add project vars
            For Each v In cProject.cVars
                colPayload.Add(v)
            Next

            '   mobi_ and epub_ variables first
            For Each v In colPayload
                strVar = "[" & v.Title & "]"
                If v.Title.ToLower.StartsWith("mobi_") Then
                    strMobiBook = Replace(strMobiBook, strVar, cRTF.RtfToTxt(v.DescText), , , CompareMethod.Text)
                End If
                If v.Title.ToLower.StartsWith("epub_") Then
                    strEpubBook = Replace(strEpubBook, strVar, cRTF.RtfToTxt(v.DescText), , , CompareMethod.Text)
                End If
            Next
            '   Then standard vars
            For Each v In colPayload
                strVar = "[" & v.Title & "]"
                strMobiBook = Replace(strMobiBook, strVar, cRTF.RtfToTxt(v.DescText), , , CompareMethod.Text)
                strEpubBook = Replace(strEpubBook, strVar, cRTF.RtfToTxt(v.DescText), , , CompareMethod.Text)
            Next

            ' The conversion scripts read these copies, so they must be written before the scripts
            ' run.
            cFile.WriteUnicodeForced(InputFileMobi, strMobiBook)
            cFile.WriteUnicodeForced(InputFileEpub, strEpubBook)

            '   1. Create MOBI output
            Dim sb As New Text.StringBuilder
            Dim OutputMobi As String = ""
            Dim OutputEpub As String = ""
            cLog.AddAction("tt", True)

            If App.IsWindows Then
                ' The executable path is quoted on Windows and escaped elsewhere, because it
                ' begins each command line.
                MobiExePath = cText.AddDoubleQuotes(MobiExePath)
            Else
                MobiExePath = cFile.EscapeUnixFile(MobiExePath)
            End If

            Dim strToday As String = Format(Now(), "yyyy-MM-dd")
            ' Output names get today's date in square brackets, in yyyy-MM-dd form, before the
            ' .mobi or .epub extension.
            Dim OutputNoExt As String = cFile.FileWithoutExt(InputFile) & " [" & strToday & "]"
            OutputFileMobi = OutputNoExt & ".mobi"
            OutputFileEpub = OutputNoExt & ".epub"

            Dim strExportPath As String = MakeExportPath()
            ' When an ebook export path is set, it is created if missing and the outputs are
            ' placed there instead of next to the HTML file.
            If strExportPath.Length > 0 Then
                cFile.MkMissingDir(strExportPath)
                OutputFileMobi = IO.Path.Combine(strExportPath, cFile.FileOnly(OutputFileMobi))
                OutputFileEpub = IO.Path.Combine(strExportPath, cFile.FileOnly(OutputFileEpub))
            End If

            If DoMobi Then
                ' Each command is built as the executable, then the input copy, then the output
                ' file, with the shared options appended afterwards.
                OutputMobi = MobiExePath & " "
                If App.IsWindows Then
                    OutputMobi &= cText.AddDoubleQuotes(InputFileMobi) & " "
                    OutputMobi &= cText.AddDoubleQuotes(OutputFileMobi) & " "
                Else
                    OutputMobi &= cFile.EscapeUnixFile(InputFileMobi) & " "
                    OutputMobi &= cFile.EscapeUnixFile(OutputFileMobi) & " "
                End If
            End If

            If DoEpub Then
                OutputEpub = MobiExePath & " "
                If App.IsWindows Then
                    OutputEpub &= cText.AddDoubleQuotes(InputFileEpub) & " "
                    OutputEpub &= cText.AddDoubleQuotes(OutputFileEpub) & " "
                Else
                    OutputEpub &= cFile.EscapeUnixFile(InputFileEpub) & " "
                    OutputEpub &= cFile.EscapeUnixFile(OutputFileEpub) & " "
                End If
            End If

            '   Global Params
            sb.Append(" --title=" & cText.AddDoubleQuotes(cExporter.sGet("Title", "The Book Title")))
            sb.Append(" --title-sort=" & cText.AddDoubleQuotes(cExporter.sGet("TitleSort", "Book Title,The")))
            sb.Append(" --authors=" & cText.AddDoubleQuotes(cExporter.sGet("Author", "First Last")))
            sb.Append(" --author-sort=" & cText.AddDoubleQuotes(cExporter.sGet("AuthorSort", "Last,First")))
            sb.Append(" --publisher=" & cText.AddDoubleQuotes(cExporter.sGet("Publisher", "")))
            sb.Append(" --comments=" & cText.AddDoubleQuotes(cExporter.sGet("Blurb", "")) & " ")
            sb.Append(" --pubdate=" & cText.AddDoubleQuotes(Format(cExporter.sGet("PubDate", Now.Date), "yyyy-MM-dd")) & " ")
            sb.Append("--cover=" & cText.AddDoubleQuotes(cExporter.sGet("CoverFile", "")) & " ")
            sb.Append("--language=" & cText.AddDoubleQuotes(cExporter.sGet("Language", "English")) & " ")
            sb.Append("--series=" & cText.AddDoubleQuotes(cExporter.sGet("SeriesName", "")) & " ")
            sb.Append("--series-index=" & cText.AddDoubleQuotes(cExporter.sGet("SeriesNumber", "")) & " ")
            sb.Append("--tags=" & cText.AddDoubleQuotes(cExporter.sGet("Tags", "")) & " ")

            '   Mobi params
            '   --mobi-keep-original-images 
            '   --no-inline-toc -
            '   --mobi-file-type={new,both,old}
            '   --mobi-file-type=both
            '   --max-toc-links=0
            '   --no-default-epub-cover
            If DoMobi Then
                Dim sbMobi As New Text.StringBuilder

                sbMobi.Append(sb.ToString)
                ' Each format adds its own ISBN and extra parameters; without a MobiParam setting,
                ' clsEpub's default is used.
                sbMobi.Append(" --isbn=" & cText.AddDoubleQuotes(cExporter.sGet("MobiISBN", "")) & " ")
                sbMobi.Append(cExporter.sGet("MobiParam", clsEpub.strDefaultMobiParam) & " ")
                sbMobi.AppendLine()
                OutputMobi &= sbMobi.ToString

                strExporterFile = IO.Path.Combine(DataPath, "ConvertToMobi" & strBatExt)
                ' The mobi script is written and announced before the epub one, so handlers
                ' receive them in that order.
                cFile.WriteTextFile(strExporterFile, OutputMobi, False)
                cLog.AddAction("Creating " & strExporterFile, System.Reflection.MethodBase.GetCurrentMethod)
                cLog.AddAction("Raising RunBat event with " & strExporterFile) : RaiseEvent RunBat(strExporterFile)
            End If

            '   2. Create EPUB output
            ' epub "book.htm" converted.epub 
            ' -vvv --title="Starship Trooper" 
            ' --max-toc-links=0 
            ' --no-inline-toc
            If DoEpub Then
                Dim sbEpub As New Text.StringBuilder

                sbEpub.Append(sb.ToString)
                ' Epub uses its own ISBN and parameters, falling back to clsEpub's default epub
                ' parameters.
                sbEpub.Append(" --isbn=" & cText.AddDoubleQuotes(cExporter.sGet("EpubISBN", "")) & " ")
                sbEpub.Append(cExporter.sGet("EpubParam", clsEpub.strDefaultEpubParam) & " ")
                sbEpub.AppendLine()
                OutputEpub &= sbEpub.ToString

                strExporterFile = IO.Path.Combine(DataPath, "ConvertToEpub" & strBatExt)
                cLog.AddAction("Creating " & strExporterFile, System.Reflection.MethodBase.GetCurrentMethod)

                cFile.WriteTextFile(strExporterFile, OutputEpub, False)
                cLog.AddAction("Raising RunBat event with " & strExporterFile) : RaiseEvent RunBat(strExporterFile)
            End If

            ' True means the scripts were written and RunBat was raised, not that the conversion
            ' itself succeeded.
            Return True
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the global ebook path, plus the project's AppendToEbookPath subfolder when one is
    ''' set. For example, E:\Ebooks with Series gives E:\Ebooks\Series. Returns an empty string when
    ''' no global path is set.
    ''' </summary>
    Private Function MakeExportPath()
        Dim str As String = ""
        If EBOOK_EXPORT_PATH.Length > 0 Then
            If cProject.cFields.Field(ProjectFieldNames.AppendToEbookPath).Length > 0 Then
                str = IO.Path.Combine(EBOOK_EXPORT_PATH, cProject.cFields.Field(ProjectFieldNames.AppendToEbookPath))
            Else
                str = EBOOK_EXPORT_PATH
            End If
        End If
        Return str
    End Function
#End Region


End Class
