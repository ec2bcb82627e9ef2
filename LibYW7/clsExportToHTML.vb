' Builds one HTML document from the chapters picked in the export options, writes it to the chosen
' file and then opens that file. The CSS goes into the head: project.css from the project folder
' if it exists, otherwise the embedded ebook stylesheet. Each picked chapter gets a title block,
' followed by its eligible scenes. Each scene goes through variable parsing, preservation of
' literal HTML, markup-to-HTML conversion, stripping of format-specific and comment sections, and
' restoration of the preserved HTML, in that order.
Option Explicit On
Option Infer Off

Imports System.Text
Imports LibLorbeto
Imports LibLorbeto.Globals.modGlobals

Public Class clsExportToHTML
    ''' <summary>
    ''' The same instance makes the PreserveHtml call before conversion and the RestoreHTML call
    ''' after it, for every scene.
    ''' </summary>
    Private cPreserve As New clsPreserveHTM
    Private cRTF As New clsRTF

    Public Sub ExportToHTML(cProject As clsProject, cOpt As clsPickOpts)
        Const CHAPTERPADDING As String = "<p align='justify'><i>&nbsp;</i></p>"

        cSettings.sGet("EditorFontName", DEFAULT_EDITOR_FONT)
        cSettings.sGet("EditorFontSize", DEFAULT_EDITOR_FONT_SIZE)

        ' With no chapters, nothing is written and no file is opened.
        If cProject.ChapterCount = 0 Then Exit Sub
        Dim iSce As Integer, sHtml As String
        Dim cParseScene As clsParseScene
        Try
            cParseScene = New clsParseScene()
            Dim colPickIDs As New clsCollection(Of Integer)
            ' The picked IDs replace the new collection, and their order sets the chapter order in
            ' the output.
            colPickIDs = cOpt.colPickedChIDs
            Dim sDivider As String = "<center>" & cProject.HtmlSceneDivider & "</center>"
            Dim sStartHtml As String = "<font name='arial' size=+1>"

            Dim cCh As clsChapter, cSc As clsScene, cSceNext As clsScene
            Dim sCSS As String = My.Resources.CSSEbook
            Dim sCSSFile As String = IO.Path.Combine(cProject.ProjectPath, "project.css")
            Try
                ' A failed read is logged, and the export goes on with whatever sCSS then holds.
                If cFile.FileExists(sCSSFile) Then cFile.ReadAsciiForced(sCSSFile, sCSS)
            Catch e As Exception
                cLog.AddAction(e, Reflection.MethodBase.GetCurrentMethod)
            End Try
            Dim sParsed As String = ""
            Dim sb As New StringBuilder
            Dim iChID As Integer

            ' An empty file name skips all output.
            If cOpt.ExportFilename <> "" Then
                sb.AppendLine("<html><head>")
                sb.AppendLine("<style>" & sCSS & "</style>")
                sb.AppendLine("</head><body>")
                sb.AppendLine(sStartHtml)

                For Each iChID In colPickIDs
                    cCh = cProject.Chapters.ChapterByID(iChID)
                    ' A file name ending in .ybhtm, in any letter case, gets a [pb] marker before
                    ' every chapter.
                    If cOpt.ExportFilename.ToLower.EndsWith(".ybhtm") Then sb.AppendLine("[pb]")
                    ' The "@#" test must come before the "@" test, because those titles also start
                    ' with "@". A title such as "@#Interlude", or the suppress-break flag, emits
                    ' nothing. "@Interlude", or the suppress-title flag, emits an empty chapter
                    ' paragraph. Any other title gets padding and a bold heading.
                    If cCh.Title.StartsWith("@#") Or cCh.Bools(ChapterFieldNames.SuppressChapterBreak) Then
                    ElseIf cCh.Title.StartsWith("@") Or cCh.Bools(ChapterFieldNames.SuppressChapterTitle) Then
                        sb.AppendLine("<p class='chapter'>" & "&nbsp;" & "</b></p>")
                    Else 'quite a few blank lines to ensure that there is space for dropped letters
                        sb.AppendLine(CHAPTERPADDING)
                        sb.AppendLine(CHAPTERPADDING)
                        sb.AppendLine(CHAPTERPADDING)
                        sb.AppendLine(CHAPTERPADDING)
                        sb.AppendLine(CHAPTERPADDING)
                        sb.AppendLine(CHAPTERPADDING)
                        sb.AppendLine(CHAPTERPADDING)
                        sb.AppendLine(CHAPTERPADDING)
                        sb.AppendLine(CHAPTERPADDING)
                        ' The title is escaped for HTML. An empty title leaves only the thirteen
                        ' padding lines.
                        If cCh.Title.Length > 0 Then sb.AppendLine("<p class='chapter'><b>" & cHTML.TextToHtmlConst(cCh.Title) & "</b></p>")
                        sb.AppendLine(CHAPTERPADDING)
                        sb.AppendLine(CHAPTERPADDING)
                        sb.AppendLine(CHAPTERPADDING)
                        sb.AppendLine(CHAPTERPADDING)
                    End If
                    ' Scene indexes are 1-based and run up to SceneCount.
                    For iSce = 1 To cCh.SceneCount
                        If cOpt.WithUnused = True Or cProject.SceneByChIDAndIndex(cCh.ID, iSce).Unused = False Then
                            cSc = cProject.SceneByChIDAndIndex(cCh.ID, iSce)
                            Try
                                If cSc.Unused = False Or cOpt.WithUnused = True Then
                                    ' A scene with ExportCondSpecific set is exported here only if
                                    ' its HTML flag is set.
                                    If cSc.ExportCondSpecific = False Or cSc.ExportWhenHTML = True Then
                                        sParsed = cParseScene.MarkupWithParsedVars(cProject, cSc, eFinalExportType.Html)

                                        sParsed = cPreserve.PreserveHtml(sParsed, True) 'Preserve text wanted in HTML
                                        sHtml = cRTF.MarkupToHTMLExport(sParsed, True)
                                        ' Converter errors are logged under the scene's title.
                                        If cRTF.cErrors.Count > 0 Then
                                            cLog.AddAction("The following errors occurred while exporting scene titled " & cSc.Title)
                                            For Each sError As String In cRTF.cErrors
                                                cLog.AddAction(sError)
                                            Next
                                        End If
                                        ' These patterns are matched after conversion, so the
                                        ' markup is searched in its escaped &lt; form.
                                        sHtml = cXML.StripBetweenTagsF(sHtml, "&lt;TEX ", " /TEX&gt;")
                                        ' Epub- and mobi-only sections, and the bracketed
                                        ' [epub_...] and [mobi_...] tags, are removed from HTML
                                        ' output.
                                        sHtml = cXML.StripBetweenTagsF(sHtml, "&lt;epub", "/epub&gt;")
                                        sHtml = cXML.StripBetweenTagsF(sHtml, "&lt;mobi", "/mobi&gt;")
                                        sHtml = cXML.StripBetweenTagsF(sHtml, "[epub_", "]")
                                        sHtml = cXML.StripBetweenTagsF(sHtml, "[mobi_", "]")
                                        If cOpt.SaveComments = False Then
                                            sHtml = cXML.StripBetweenTagsF(sHtml, "/*", "*/")
                                        End If

                                        sHtml = cText.RemoveCRLFFromEndF(sHtml)
                                        Try
                                            sHtml = sHtml.Trim
                                        Catch ex As Exception
                                        End Try
                                        ' Restoration runs after conversion and stripping, so the
                                        ' preserved text comes back only in the final output.
                                        sHtml = cPreserve.RestoreHTML(sHtml)
                                        sb.AppendLine(sHtml)
                                        sb.AppendLine("")
                                        ' A divider is added only when the next scene in the
                                        ' chapter will also be exported. For example, with scenes
                                        ' 1, 2 and 3, scene 2 unused and unused scenes excluded,
                                        ' no divider follows scene 1, so scene 3 follows it
                                        ' directly. The last scene never gets one.
                                        If iSce < cCh.SceneCount Then
                                            cSceNext = cProject.SceneByID(cCh(iSce + 1))
                                            If cSceNext.Unused = False Or cOpt.WithUnused = True Then
                                                If cSceNext.ExportCondSpecific = False Or cSceNext.ExportWhenHTML = True Then
                                                    sb.AppendLine(sDivider) 'divider
                                                    sb.AppendLine("")
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Catch ex As Exception
                                ' A failure in one scene is logged, and the loop goes on with the
                                ' next scene.
                                cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod)
                            End Try
                        End If
                    Next
                Next

                sb.AppendLine("</font>")
                sb.AppendLine("</body></html>")
                ' The finished document is written out and then opened with RunFile.
                cFile.WriteTextFile(cOpt.ExportFilename, sb.ToString, False)
                cFile.RunFile(cOpt.ExportFilename)
            End If
        Catch ex As Exception
            ' Errors outside the per-scene handler go on to the caller.
            Throw ex
        End Try
    End Sub
End Class
