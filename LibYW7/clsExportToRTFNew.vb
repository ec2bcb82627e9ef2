' Builds RTF manuscripts from a project. ExportToRTF picks one of three modes and stores the
' project and the unused-content setting in fields, then calls DoExport once or several times.
' DoExport walks the picked chapter IDs and gathers chapter headings, optional scene synopses and
' scene text as bracket-tagged markup in one StringBuilder. It then converts that markup with
' clsRTF.MarkupToRTF in the editor font taken from settings. PassesExportFilters decides for each
' scene whether the current mode includes it, and ClearUnwanted drops sections meant for other
' output formats; DoExport reads SaveUnused, so ExportToRTF must set that field first.
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat
Imports System.IO

Public Class clsExportToRTFNew
    Const RTFPageBreak As String = "{\rtf1\ansi\ansicpg1252\deff0\deflang3081\uc1 \pard \page \widowctrl \par }"
    ''' <summary>
    ''' Field initialisers run when an instance is created, so the font comes from the settings at
    ''' that moment, not at export time.
    ''' </summary>
    Dim DefaultFontName As String = Globals.cSettings.sGet("EditorFontName", DEFAULT_EDITOR_FONT)
    Dim DefaultFontSize As Single = Globals.cSettings.sGet("EditorFontSize", DEFAULT_EDITOR_FONT_SIZE)
    ''' <summary>
    ''' Set from the options in ExportToRTF and read by DoExport for both chapter and scene
    ''' filtering.
    ''' </summary>
    Dim SaveUnused As Boolean
    Dim cProject As clsProject

    Public Sub New()
    End Sub

    Public Sub ExportToRTF(ProjectClass As clsProject, cOpt As clsPickOpts)
        Try
            cProject = ProjectClass
            cOpt.ExportFolder = cProject.ExportFolder
            SaveUnused = cOpt.WithUnused

            ' By-chapter mode writes one file per chapter inside DoExport, so only the export
            ' folder is opened afterwards.
            If cOpt.ByChapter Then
                DoExport(cProject, cOpt)
                cFile.RunFile(cOpt.ExportFolder)
            ElseIf cOpt.UseAllPresets Then
                Dim filename As String
                ' Every preset reuses the same options object, overwriting its chapter list and
                ' filename before each DoExport call, so after the loop cOpt holds the last
                ' preset's values.
                For Each obj As clsExport In cProject.cExports
                    filename = obj.ExporterFilename
                    ' A preset without a filename falls back to the project file's name, so a
                    ' project file Novel.yw7 gives Novel.rtf in the export folder, while a preset
                    ' filename Draft gives Draft.rtf.
                    If filename = "" Then
                        filename = Path.Combine(cProject.ExportFolder, cFile.FileOnly(cFile.FileWithoutExt(cProject.FileWithPath)) & ".rtf")
                    Else
                        filename = Path.Combine(cProject.ExportFolder, filename & ".rtf")
                    End If
                    cOpt.colPickedChIDs = cProject.SelectedChapterIDs(obj.ChIDsSemiColonSeparated, cOpt.WithUnused)
                    cOpt.ExportFilename = filename
                    DoExport(ProjectClass, cOpt)
                Next
                cFile.RunFile(cProject.ExportFolder)
            Else
                ' Single-file mode needs a target path already set by the caller.
                If cOpt.ExportFilename = "" Then Throw New Exception("Export filename cannot be empty in export options!")

                DoExport(cProject, cOpt)
                cFile.RunFile(cOpt.ExportFolder)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Throw ex
        End Try
    End Sub

    Private Sub DoExport(cProject As clsProject, cOpt As clsPickOpts)
        Dim CurChapter As clsChapter
        Dim CurSceneID As Integer
        Dim SceneClass, NextScene As clsScene
        Dim RTF As New clsRTF
        Dim strExportFile As New Text.StringBuilder
        Dim cParser As New clsParseScene
        ' The picked IDs decide both which chapters appear and the order they appear in.
        Dim colChapterIDs As clsCollection(Of Integer) = cOpt.colPickedChIDs
        Dim RTFFont As New RTB.Font(DefaultFontName, DefaultFontSize)

        Dim intChapterProcessed As Integer = 0

        For Each intChID As Integer In colChapterIDs
            CurChapter = cProject.Chapters.ChapterByID(intChID)
            ' Used chapters of the normal type are exported; with SaveUnused on, every picked
            ' chapter is, whatever its type or unused flag.
            If (Not CurChapter.Unused And CurChapter.Type = ChapterTypes.ChapterNormal) Or SaveUnused Then
                intChapterProcessed += 1

                strExportFile.AppendLine()
                strExportFile.AppendLine()
                strExportFile.AppendLine()
                strExportFile.AppendLine("[c][b]" & CurChapter.Title & "[/b][/c]")
                strExportFile.AppendLine()
                strExportFile.AppendLine()
                strExportFile.AppendLine()
                strExportFile.AppendLine()
                strExportFile.AppendLine()

                For intCurScene = 1 To CurChapter.SceneCount
                    CurSceneID = CurChapter.SceneIDByIndex(intCurScene)
                    SceneClass = cProject.SceneByID(CurSceneID)
                    If SaveUnused = True Or SceneClass.Unused = False Then
                        'Scene is used, and we should export normal scenes...
                        If PassesExportFilters(SceneClass, cOpt.ByChapter) Then
                            ' With SaveSummaries, a tagged block holding the scene title, its
                            ' description and any non-blank notes comes before the scene text.
                            If cOpt.SaveSummaries Then
                                'Export synopsis

                                strExportFile.AppendLine("[l]")
                                strExportFile.AppendLine(SceneClass.Title)
                                strExportFile.AppendLine("")
                                strExportFile.AppendLine("Desc: " & SceneClass.DescText.TrimEnd(vbCrLf) & vbCrLf)
                                strExportFile.AppendLine("")
                                If Not SceneClass.Notes.Trim = "" Then
                                    strExportFile.AppendLine("Notes: " & SceneClass.Notes.TrimEnd(vbCrLf))
                                    strExportFile.AppendLine("")
                                End If
                                strExportFile.AppendLine("[/l]")
                            End If
                            Dim strMarkup As String '...and export its contents
                            strMarkup = cParser.MarkupWithParsedVars(cProject, SceneClass, eFinalExportType.Rtf)
                            ' Scene text that is empty or only whitespace adds nothing. Other
                            ' scenes have markup for other formats, and /*comments*/ unless
                            ' SaveComments is set, removed before they are appended.
                            If strMarkup.Trim.Length > 0 Then
                                strMarkup = ClearUnwanted(strMarkup)
                                If cOpt.SaveComments = False Then strMarkup = cXML.StripBetweenTagsF(strMarkup, "/*", "*/")
                                strExportFile.Append(strMarkup)
                            End If
                        End If
                        ' A separator goes between this scene and the next only when the next
                        ' scene is used, passes the mode's filters and is not set to append to the
                        ' previous one. This check ignores SaveUnused, and the separator is
                        ' written even when the current scene failed the filters.
                        If intCurScene < CurChapter.SceneCount Then
                            NextScene = cProject.SceneByChIDAndIndex(CurChapter.ID, intCurScene + 1)
                            If NextScene.Unused = False And PassesExportFilters(NextScene, cOpt.ByChapter) Then
                                If NextScene.AppendToPrevious = False Then
                                    strExportFile.AppendLine()
                                    strExportFile.AppendLine("[c]* * *[/c]")
                                    strExportFile.AppendLine()
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            ' In by-chapter mode the buffer holds only the current chapter. A chapter rejected by
            ' the filter leaves it empty, so no file is written for it, and clearing here keeps
            ' each file to one chapter.
            If cOpt.ByChapter Then
                If strExportFile.Length <> 0 Then
                    ' The file is named after the chapter title with characters unfit for file
                    ' names removed, in the export folder; ExportFilename is overwritten for each
                    ' chapter.
                    cOpt.ExportFilename = Path.Combine(cProject.ExportFolder, cFile.StripBadFileChar(CurChapter.Title)) & ".rtf"
                    cFile.WriteTextFile(cOpt.ExportFilename, RTF.MarkupToRTF(strExportFile.ToString, RTFFont), True)
                End If
                strExportFile.Clear()
            End If
        Next
        ' The other modes write the whole buffer once, even when no chapter matched, to the
        ' filename chosen in ExportToRTF.
        If cOpt.ByChapter = False Then
            cFile.WriteTextFile(cOpt.ExportFilename, RTF.MarkupToRTF(strExportFile.ToString, RTFFont), True)
        End If
    End Sub

    ''' <summary>
    ''' Scenes without ExportCondSpecific always pass. Flagged scenes pass only when the flag for
    ''' the current mode is set: ExportWhenRTFChapters in by-chapter mode, ExportWhenRTF otherwise.
    ''' For example, a flagged scene with only ExportWhenRTF set appears in a single-file export but
    ''' not in per-chapter files.
    ''' </summary>
    Private Function PassesExportFilters(Scene As clsScene, ByChapter As Boolean) As Boolean
        Dim blnDoExport As Boolean = False

        If Not Scene.ExportCondSpecific Then
            blnDoExport = True
        Else
            If ByChapter And Scene.ExportWhenRTFChapters Then
                blnDoExport = True
            ElseIf Not ByChapter And Scene.ExportWhenRTF Then
                blnDoExport = True
            End If
        End If

        Return blnDoExport
    End Function

    Private Function ReplaceBreaks(strMarkup As String) As String
        strMarkup = CompatStd.Replace(strMarkup, "<RTFBRK>", "[pb]")
        Return strMarkup
    End Function

    ''' <summary>
    ''' Removes each section running from an opening fragment to its closing fragment for TeX, epub,
    ''' mobi and HTML, one format after another, so that text reserved for those formats does not
    ''' reach the RTF file.
    ''' </summary>
    Private Function ClearUnwanted(strMarkup As String) As String
        Dim OpenTag As String
        Dim CloseTag As String

        OpenTag = "<TEX"
        CloseTag = "/TEX>"
        strMarkup = cXML.StripBetweenTagsF(strMarkup, OpenTag, CloseTag)

        OpenTag = "<epub"
        CloseTag = "/epub>"
        strMarkup = cXML.StripBetweenTagsF(strMarkup, OpenTag, CloseTag)

        OpenTag = "<mobi"
        CloseTag = "/mobi>"
        strMarkup = cXML.StripBetweenTagsF(strMarkup, OpenTag, CloseTag)

        OpenTag = "<htm"
        CloseTag = "/htm>"
        strMarkup = cXML.StripBetweenTagsF(strMarkup, OpenTag, CloseTag)

        Return strMarkup
    End Function


End Class
