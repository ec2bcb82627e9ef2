Option Strict On
Option Explicit On

Imports System.Text
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Globals.modGlobals
Imports LibLorbeto.Compat

Public Class clsExportToLaTeX
    ''' <summary>
    ''' Bodies of the inline TeX blocks of the scene being converted, in the order they were found.
    ''' Item i (1-based) replaces the placeholder "&lt;t!i!&gt;". PreserveInlineTex refills it for
    ''' each scene.
    ''' </summary>
    Private colTex As New clsCollection(Of String)
    ''' <summary>
    ''' Lower-case marker that makes a whole scene raw LaTeX. Export tests it against the
    ''' lower-cased markup.
    ''' </summary>
    Const OpenTex As String = "<tex>"
    ''' <summary>
    ''' An inline TeX block runs from TexInlineStart to TexInlineEnd, and both are searched
    ''' case-insensitively.
    ''' </summary>
    Const TexInlineStart As String = "<TEX"
    Const TexInlineEnd As String = "/TEX>"
    ''' <summary>
    ''' Added at the end of each line of an inline TeX block so that Export writes that line without
    ''' a trailing \par.
    ''' </summary>
    Const EOLMarker As String = "[EOL!$]"

    ''' <summary>
    ''' Preamble text written before \begin{document}. SetHeader replaces it on each export.
    ''' </summary>
    Private LatexHeader As String = My.Resources.LatexHeader
    ''' <summary>
    ''' Header path chosen by the last SetHeader call. Export uses it to name the output file.
    ''' </summary>
    Private CurrentHeaderFile As String = ""

    Private cRTF As New clsRTF
    Private cParse As New clsParseScene

    ''' <summary>
    ''' Writes the selected chapters as a LaTeX document and returns the output path. Chapters are
    ''' visited in project order and only those whose ID is in cOpt.colPickedChIDs are written, but
    ''' the front matter boundary is checked for every chapter.
    ''' </summary>
    Public Function Export(cProject As clsProject, cOpt As clsPickOpts) As String

        Try

            Dim outLaTeX As New StringBuilder
            Dim colSel As New clsCollection(Of Integer)
            Dim UsePreset As Boolean = False
            Dim SingleQuotes As Boolean = cProject.LatexSingleQuotes
            cSettings.sGet("EditorFontName", DEFAULT_EDITOR_FONT)
            cSettings.sGet("EditorFontSize", DEFAULT_EDITOR_FONT_SIZE)

            Dim OutFolder As String = cProject.LatexFolder
            cFile.MkMissingDir(OutFolder)
            Dim Filename As String = cFile.FileOnly(cFile.FileWithoutExt(cProject.FileWithPath))

            Filename &= ".tex"
            Filename = IO.Path.Combine(OutFolder, Filename)
            colSel = cOpt.colPickedChIDs
            Dim strLaTeXFilename As String = cOpt.PickedFilename
            ' With no picked name, the output is named after the project file, so a project
            ' "Novel.yw7" gives "Novel.tex" in LatexFolder. A picked name "Draft" gives
            ' "Draft.tex" in the same folder.
            If strLaTeXFilename = "" And Filename <> "" Then
                strLaTeXFilename = Filename
            Else
                strLaTeXFilename = IO.Path.Combine(cProject.LatexFolder, strLaTeXFilename & ".tex")
            End If


            If cOpt.UsePreset = True Then
                UsePreset = True
            End If

            ' Must run before the header is copied, since it replaces LatexHeader and sets
            ' CurrentHeaderFile.
            SetHeader(cProject, cOpt.SelectedLatexExporter)

            ' Blank preamble lines are dropped, and every other line is copied unchanged.
            For Each L As String In CompatStd.Split(LatexHeader, vbCrLf)
                If L.Trim <> "" Then
                    outLaTeX.AppendLine(L)
                End If
            Next

            ' Author and title are escaped like scene text, so characters such as & or _ become \&
            ' and \_.
            outLaTeX.AppendLine("\author{" & MarkupToLatex(cProject.AuthorName) & "}")
            outLaTeX.AppendLine("\title{" & MarkupToLatex(cProject.Title) & "}")
            outLaTeX.AppendLine("\begin{document}")
            outLaTeX.AppendLine("\frontmatter")

            Dim InMainMatter As Boolean
            Dim SuppressChTitles As Boolean = cProject.LatexSuppressChapterTitles
            Dim SuppressTitle As Boolean
            Dim LastSceneUsed As Boolean = False
            Dim SeparatorSceneAddedOK As Boolean = False


            ' InMainMatter becomes True once \mainmatter has been written. From then on it enables
            ' chapter headings and scene separators.
            For Each c As clsChapter In cProject.Chapters
                If colSel.Contains(c.ID) Then
                    ' Main matter begins before the first selected chapter when no
                    ' end-of-front-matter chapter is set, or when its ID no longer exists.
                    ' Otherwise it begins only after that chapter, at the check following the
                    ' chapter block.
                    If InMainMatter = False And (cProject.EndFrontmatterChID = 0 Or Not cProject.Chapters.IDUsed(cProject.EndFrontmatterChID)) Then
                        outLaTeX.AppendLine("\mainmatter")
                        outLaTeX.AppendLine("\pagestyle{plain}")
                        InMainMatter = True
                    End If
                    ' A title beginning with "@" suppresses the heading, just as the chapter's own
                    ' flag does.
                    If c.Title.StartsWith("@") Or c.Bools(ChapterFieldNames.SuppressChapterTitle) Then
                        SuppressTitle = True
                    Else
                        SuppressTitle = False
                    End If
                    ' As in the RTF export: a used chapter of normal type, or any chapter WithUnused.
                    If (c.Unused = False And c.Type = ChapterTypes.ChapterNormal) Or cOpt.WithUnused Then
                        ' Chapters with no exportable scene get no heading and no page break.
                        If IsEmptyChapter(cProject, c) = False Then
                            ' Only normal chapters in main matter get a heading. Other chapter
                            ' types still write their scenes when WithUnused lets them through.
                            If InMainMatter = True And c.Type = ChapterTypes.ChapterNormal Then
                                If SuppressTitle = False Then
                                    ' The project-wide option keeps the \chapter command but
                                    ' leaves its title empty.
                                    If SuppressChTitles = True Then
                                        outLaTeX.AppendLine("\chapter{}")
                                    Else
                                        outLaTeX.AppendLine("\chapter{" & MarkupToLatex(c.Title) & "}")
                                    End If
                                Else
                                    ' A suppressed title that contains "Chapter" still gets an
                                    ' empty \chapter{}. Any other suppressed title gives only a
                                    ' page break.
                                    If SuppressTitle = True And c.Title.Contains("Chapter") = True Then
                                        outLaTeX.AppendLine("\chapter{}")
                                    Else
                                        outLaTeX.AppendLine("\newpage")
                                    End If
                                End If
                            End If
                            ' Separator state starts fresh in each chapter, so no separator is
                            ' written before a chapter's first scene.
                            LastSceneUsed = False
                            SeparatorSceneAddedOK = False

                            For iScene As Integer = 1 To c.SceneCount
                                Dim SID As Integer = c(iScene)
                                Dim s As clsScene = cProject.SceneByID(SID)
                                ' Unused scenes are passed over without touching the separator
                                ' state.
                                If s.Unused = False Then
                                    ' A separator is due only between two written scenes in main
                                    ' matter, and never when the scene appends to the previous
                                    ' one. Once due, it stays due until a scene that appends or
                                    ' the next chapter resets it.
                                    If InMainMatter = True Then
                                        If LastSceneUsed = True Then
                                            If s.AppendToPrevious = False Then
                                                SeparatorSceneAddedOK = True
                                            Else
                                                SeparatorSceneAddedOK = False
                                            End If
                                        End If
                                    End If
                                    Dim Markup As String
                                    ' Variables are resolved for the LaTeX target before any of
                                    ' the tests below look at the text.
                                    Markup = cParse.MarkupWithParsedVars(cProject, s, eFinalExportType.Latex)
                                    ' Scenes restricted to other export types are skipped and do
                                    ' not count as the previous written scene.
                                    If s.ExportCondSpecific = True And s.ExportWhenLaTeX = False Then
                                        LastSceneUsed = False
                                        Continue For
                                    Else
                                        If Markup.ToLower.Contains(OpenTex) = True Then
                                            LastSceneUsed = True
                                            ' In front matter, every written scene starts a new
                                            ' page instead of getting a separator.
                                            If InMainMatter = False Then
                                                outLaTeX.AppendLine("\newpage")
                                            Else
                                                If SeparatorSceneAddedOK = True Then
                                                    AddSceneSeparator(cProject, outLaTeX)
                                                End If
                                            End If

                                            Markup = CompatStd.Replace(Markup, OpenTex, "", , , CompatStd.CompareMethod.Text)
                                            Markup = CompatStd.Replace(Markup, CompatStd.Chr(169), "\copyright")
                                            Markup = cRTF.StripMarkupFormatting(Markup)
                                            outLaTeX.AppendLine(Markup)
                                        ElseIf Markup.ToLower.Contains("<html>") Then
                                            LastSceneUsed = False
                                            Continue For
                                        Else

                                            LastSceneUsed = True
                                            If InMainMatter = False Then
                                                outLaTeX.AppendLine("\newpage")
                                            Else
                                                If SeparatorSceneAddedOK = True Then
                                                    AddSceneSeparator(cProject, outLaTeX)
                                                End If
                                            End If

                                            Markup = cXML.StripBetweenTagsF(Markup, "<htm", "/htm>")
                                            Markup = cXML.StripBetweenTagsF(Markup, "<rtfimg", "/rtfimg>")
                                            Markup = cXML.StripBetweenTagsF(Markup, "<rtfurl", "/rtfurl>")
                                            Markup = cXML.StripBetweenTagsF(Markup, "<rtf", "/rtf>")
                                            Markup = cXML.StripBetweenTagsF(Markup, "<epub", "/epub>")
                                            Markup = cXML.StripBetweenTagsF(Markup, "<mobi", "/mobi>")
                                            Markup = cXML.StripBetweenTagsF(Markup, "/*", "*/")
                                            Markup = cXML.StripBetweenTagsF(Markup, "[epub_", "]")
                                            Markup = cXML.StripBetweenTagsF(Markup, "[mobi_", "]")

                                            ' Inline TeX is swapped for placeholders before
                                            ' escaping, so its $, { and } reach the file
                                            ' untouched. A placeholder such as "<t!1!>" contains
                                            ' none of the characters MarkupToLatex escapes, so it
                                            ' survives the conversion.
                                            PreserveInlineTex(Markup)

                                            Markup = MarkupToLatex(Markup)
                                            RestoreInlineTex(Markup)

                                            ' The text is split on LF so that both CRLF and LF
                                            ' text are handled. A line from CRLF text keeps its
                                            ' trailing CR.
                                            For Each L As String In CompatStd.Split(Markup, vbLf)
                                                If L.Trim <> "" Then
                                                    ' Straight double quotes are handed to
                                                    ' ReplaceAlternatingMarkers with the LaTeX opening
                                                    ' form (two backticks) and closing form (two
                                                    ' apostrophes), and a space left after an opening
                                                    ' form is then removed. With SingleQuotes, each pair
                                                    ' is reduced to a single backtick or apostrophe.
                                                    If L.Contains(CompatStd.Chr(34)) Then
                                                        L = cText.ReplaceAlternatingMarkers(L, CompatStd.Chr(34),
                                                                                            CompatStd.Chr(96) & CompatStd.Chr(96),
                                                                                            CompatStd.Chr(39) & CompatStd.Chr(39))
                                                        L = CompatStd.Replace(L, CompatStd.Chr(96) & CompatStd.Chr(96) & " ",
                                                                           CompatStd.Chr(96) & CompatStd.Chr(96))
                                                        If SingleQuotes Then
                                                            L = CompatStd.Replace(L, CompatStd.Chr(96) & CompatStd.Chr(96), CompatStd.Chr(96))
                                                            L = CompatStd.Replace(L, CompatStd.Chr(39) & CompatStd.Chr(39), CompatStd.Chr(39))
                                                        End If
                                                    End If
                                                    ' Lines ending in EOLMarker plus CR come from inline
                                                    ' TeX and are written with the marker removed and no
                                                    ' \par. Every other non-blank line becomes its own
                                                    ' paragraph.
                                                    If L.EndsWith(EOLMarker & vbCr) Then
                                                        outLaTeX.AppendLine(CompatStd.Replace(L, EOLMarker, ""))
                                                    Else
                                                        outLaTeX.AppendLine(L & "\par")
                                                    End If
                                                End If
                                            Next


                                        End If
                                    End If
                                End If
                            Next

                        End If
                    End If

                End If
                ' Main matter begins after the configured chapter whether or not that chapter was
                ' selected or written.
                If c.ID = cProject.EndFrontmatterChID Then
                    outLaTeX.AppendLine("\mainmatter")
                    outLaTeX.AppendLine("\pagestyle{plain}")
                    InMainMatter = True
                End If

            Next
            outLaTeX.AppendLine("\end{document}")

            Dim outFile As String
            ' Preset exports use the chosen name as is. Otherwise the header file's name is added
            ' in parentheses, so "Novel.tex" with header "Paperback.tex" becomes "Novel
            ' (Paperback).tex".
            If UsePreset = True Then
                outFile = strLaTeXFilename
            Else
                outFile = cFile.FileWithoutExt(strLaTeXFilename)

                outFile &= " (" & cFile.FileOnly(cFile.FileWithoutExt(CurrentHeaderFile)) & ")"

                outFile &= ".tex"
            End If

            cFile.WriteUnicodeForced(outFile, outLaTeX.ToString)
            Return outFile

        Catch ex As Exception
            ' Errors are logged with the method name and rethrown, so the caller sees the failure
            ' and no path is returned.
            cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Loads the preamble into LatexHeader. An empty name selects the built-in resource header, and
    ''' a name without a directory separator is taken relative to the project folder, so "print.tex"
    ''' becomes ProjectPath\print.tex. A missing file is logged and the built-in header is used
    ''' instead.
    ''' </summary>
    Private Sub SetHeader(cProject As clsProject, LatexHeaderfile As String)
        If LatexHeaderfile = "" Then
            LatexHeader = My.Resources.LatexHeader
        Else
            If LatexHeaderfile.Contains(IO.Path.DirectorySeparatorChar) = False Then
                LatexHeaderfile = IO.Path.Combine(cProject.ProjectPath, LatexHeaderfile)
            End If

            If cFile.FileExists(LatexHeaderfile) = False Then
                cLog.AddAction(LatexHeaderfile & " not found.")
                cLog.AddAction("Using default LaTeX header")
                LatexHeader = My.Resources.LatexHeader
            Else
                cLog.AddAction("Using LaTeX header file " & LatexHeaderfile)
                cFile.ReadTextAuto(LatexHeaderfile, LatexHeader)
            End If

        End If
        ' Stored even when falling back to the built-in header, so the output name still reflects
        ' the requested file.
        CurrentHeaderFile = LatexHeaderfile
    End Sub

    ''' <summary>
    ''' Appends a centered, unnumbered empty subsection followed by the project's divider text,
    ''' marking the break between two scenes.
    ''' </summary>
    Private Sub AddSceneSeparator(ByRef cProject As clsProject, ByRef SB As StringBuilder)
        Try
            SB.AppendLine("\setsubsecheadstyle{\bfseries\centering}")
            Dim strSeparator As String = cProject.LatexSceneDivider
            ' Hashes are escaped, but one that is already escaped stays single: "\#" first becomes
            ' "\\#", and the second replace turns it back into "\#".
            strSeparator = CompatStd.Replace(strSeparator, "#", "\#")
            strSeparator = CompatStd.Replace(strSeparator, "\\#", "\#")
            SB.AppendLine("\setsubsecheadstyle{\bfseries\centering}")
            SB.AppendLine("\subsection*{}")
            SB.AppendLine(strSeparator)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Escapes LaTeX special characters in plain markup and turns the bracket formatting tags into
    ''' LaTeX commands. Empty input returns "", and double spaces are collapsed and the ends trimmed
    ''' first.
    ''' </summary>
    Private Function MarkupToLatex(Markup As String) As String
        If Markup.Length = 0 Then Return ""
        Try

            Markup = cText.RemoveDblSpaces(Markup)

            Markup = Markup.Trim

            ' Escaping runs before the formatting tags are converted, so the braces of \emph{...}
            ' and the other generated commands are not escaped themselves.
            Markup = CompatStd.Replace(Markup, "$", "\$")
            Markup = CompatStd.Replace(Markup, "&", "\&")
            Markup = CompatStd.Replace(Markup, "#", "\#")
            Markup = CompatStd.Replace(Markup, "%", "\%")
            Markup = CompatStd.Replace(Markup, "_", "\_")
            Markup = CompatStd.Replace(Markup, "{", "\{")
            Markup = CompatStd.Replace(Markup, "}", "\}")

            ' Each of these characters gets a backslash put before it.
            Markup = CompatStd.Replace(Markup, CompatStd.Chr(145), "\" & CompatStd.Chr(145))
            Markup = CompatStd.Replace(Markup, CompatStd.Chr(146), "\" & CompatStd.Chr(146))
            Markup = CompatStd.Replace(Markup, CompatStd.Chr(147), "\" & CompatStd.Chr(147))
            Markup = CompatStd.Replace(Markup, CompatStd.Chr(148), "\" & CompatStd.Chr(148))

            ' Characters 171 and 187 become \og and \fg{}, and ç, ï and characters 140 and 156
            ' become LaTeX accent or ligature commands. The trailing space ends each command name.
            Markup = CompatStd.Replace(Markup, CompatStd.Chr(171), "\og ")
            Markup = CompatStd.Replace(Markup, CompatStd.Chr(187), "\fg{} ")
            Markup = CompatStd.Replace(Markup, "ç", "\c{c}")
            Markup = CompatStd.Replace(Markup, CompatStd.Chr(140), "\OE ")
            Markup = CompatStd.Replace(Markup, CompatStd.Chr(156), "\oe ")
            Markup = CompatStd.Replace(Markup, "ï", "\""i ")

            ' The space after \ldots stops the command from running into the next letter.
            Markup = CompatStd.Replace(Markup, "...", "\ldots ")

            ' Tag handling is skipped unless some "[" is present. Within ConvertMarkupFormatting,
            ' each tag pair is first balanced per line by MarkAllSentences.
            If Markup.Contains("[") = True Then
                ConvertMarkupFormatting(Markup, "[i]", "[/i]", "\emph{", "}")
                ConvertMarkupFormatting(Markup, "[b]", "[/b]", "\textbf{", "}")
                ConvertMarkupFormatting(Markup, "[u]", "[/u]", "\underline{", "}")
                ConvertMarkupFormatting(Markup, "[s]", "[/s]", "\sout{", "}")

                ' Heading and alignment tags have no LaTeX counterpart here and are simply
                ' removed, case-insensitively.
                If Markup.Contains("[h]") Then
                    Markup = CompatStd.Replace(Markup, "[h]", "", , , CompatStd.CompareMethod.Text)
                    Markup = CompatStd.Replace(Markup, "[/h]", "", , , CompatStd.CompareMethod.Text)
                End If

                If Markup.Contains("[h1]") Then
                    Markup = CompatStd.Replace(Markup, "[h1]", "", , , CompatStd.CompareMethod.Text)
                    Markup = CompatStd.Replace(Markup, "[/h1]", "", , , CompatStd.CompareMethod.Text)
                End If

                If Markup.Contains("[c]") Then
                    Markup = CompatStd.Replace(Markup, "[c]", "", , , CompatStd.CompareMethod.Text)
                    Markup = CompatStd.Replace(Markup, "[/c]", "", , , CompatStd.CompareMethod.Text)
                End If

                If Markup.Contains("[l]") Then
                    Markup = CompatStd.Replace(Markup, "[l]", "", , , CompatStd.CompareMethod.Text)
                    Markup = CompatStd.Replace(Markup, "[/l]", "", , , CompatStd.CompareMethod.Text)
                End If

                If Markup.Contains("[r]") Then
                    Markup = CompatStd.Replace(Markup, "[r]", "", , , CompatStd.CompareMethod.Text)
                    Markup = CompatStd.Replace(Markup, "[/r]", "", , , CompatStd.CompareMethod.Text)
                End If
            End If

            ' A closing brace at the start of a line is pulled up onto the previous line so it
            ' stays with its text, so "word\r\n}" becomes "word}\r\n". The loops repeat until no
            ' such brace is left, and a lone LF ending becomes CRLF where a brace is moved.
            If Markup.Contains("}") Then
                Do
                    Markup = CompatStd.Replace(Markup, vbCrLf & "}", "}" & vbCrLf)
                Loop While CompatStd.InStr(Markup, vbCrLf & "}", CompatStd.CompareMethod.Text) <> 0
                Do
                    Markup = CompatStd.Replace(Markup, vbLf & "}", "}" & vbCrLf)
                Loop While CompatStd.InStr(Markup, vbLf & "}", CompatStd.CompareMethod.Text) <> 0

                ' Removes a space between a closing brace and the following punctuation, so
                ' "\emph{yes} ," becomes "\emph{yes},".
                Markup = CompatStd.Replace(Markup, "} ,", "},")
                Markup = CompatStd.Replace(Markup, "} ?", "}?")
                Markup = CompatStd.Replace(Markup, "} '", "}'")
                Markup = CompatStd.Replace(Markup, "} !", "}!")
                Markup = CompatStd.Replace(Markup, "} .", "}.")
                Markup = CompatStd.Replace(Markup, "} ;", "};")

            End If

            Return Markup

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Turns one bracket tag pair into a LaTeX command, changing Markup in place. Pairs are
    ''' balanced per line first, then empty pairs such as "[i][/i]" or "[i] [/i]" are dropped before
    ''' replacing.
    ''' </summary>
    Private Sub ConvertMarkupFormatting(ByRef Markup As String, OpenTag As String, CloseTag As String, NewOpenTag As String,
                                        NewCloseTag As String)
        Try
            Markup = MarkAllSentences(OpenTag, CloseTag, Markup)
            Markup = CompatStd.Replace(Markup, OpenTag & CloseTag, "")
            Markup = CompatStd.Replace(Markup, OpenTag & " " & CloseTag, "")

            ' A space after the opening tag is dropped, so "a [i] b[/i]" becomes "a \emph{b}".
            Markup = CompatStd.Replace(Markup, " " & OpenTag & " ", " " & NewOpenTag)
            Markup = CompatStd.Replace(Markup, OpenTag, NewOpenTag)
            Markup = CompatStd.Replace(Markup, CloseTag, NewCloseTag)

            ' An opening command left at a line end is moved to the start of the next line,
            ' repeatedly until none remains.
            Do
                Markup = CompatStd.Replace(Markup, NewOpenTag & vbCrLf, vbCrLf & NewOpenTag)
            Loop While (CompatStd.InStr(Markup, NewOpenTag & vbCrLf, CompatStd.CompareMethod.Text) <> 0)

            ' A space just inside the opening brace is moved outside it, so "x\emph{ y}" becomes
            ' "x \emph{y}".
            Markup = CompatStd.Replace(Markup, vbLf & NewOpenTag & " ", vbLf & NewOpenTag)
            Markup = CompatStd.Replace(Markup, " " & NewOpenTag & " " & CompatStd.Chr(34), " " & NewOpenTag & CompatStd.Chr(34))
            Markup = CompatStd.Replace(Markup, NewOpenTag & " ", " " & NewOpenTag)


        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Makes every line self-contained for one tag pair. A line with more opening than closing tags
    ''' gets the missing closing tags appended, and the next line is given one opening tag in front,
    ''' so "[i]one\r\ntwo[/i]" becomes "[i]one[/i]\r\n[i]two[/i]". Text containing neither tag is
    ''' returned unchanged.
    ''' </summary>
    Private Function MarkAllSentences(OpenTag As String, CloseTag As String, strMarkup As String) As String
        Try
            If strMarkup.Contains(OpenTag) Or strMarkup.Contains(CloseTag) Then


                Dim intOpenTags As Integer
                Dim intCloseTags As Integer
                Dim MissingCloses As Integer
                Dim ReopenTag As Boolean

                ' Lines are split on CRLF only, so text joined by bare LF is treated as one line.
                Dim Lines() As String = CompatStd.Split(strMarkup, vbCrLf)
                For iLine As Integer = 0 To Lines.Length - 1
                    Dim l As String = Lines(iLine)
                    ' Only one tag is reopened, however many were closed on the previous line.
                    If ReopenTag = True Then
                        l = OpenTag & l
                    End If

                    intOpenTags = cText.CountStringInString(l, OpenTag, CompatStd.CompareMethod.Text)
                    intCloseTags = cText.CountStringInString(l, CloseTag, CompatStd.CompareMethod.Text)
                    If intOpenTags > intCloseTags Then
                        MissingCloses = intOpenTags - intCloseTags
                        For i As Integer = 1 To MissingCloses
                            l &= CloseTag
                        Next
                        ReopenTag = True
                    Else
                        ReopenTag = False
                    End If
                    Lines(iLine) = l
                Next

                strMarkup = CompatStd.Join(Lines, vbCrLf)
            End If

            Return strMarkup
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Replaces each inline TeX block with a numbered placeholder and stores its trimmed body in
    ''' colTex, clearing the collection first. The loop stops when no start or end marker remains.
    ''' </summary>
    Private Sub PreserveInlineTex(ByRef Markup As String)
        colTex.Clear()
        Try

            Dim TexNumber As Integer = 0
            Dim TexStart As Integer = CompatStd.InStr(Markup, TexInlineStart, CompatStd.CompareMethod.Text)
            Dim TexEnd As Integer
            Dim curTex As String

            Do Until TexStart <= 0
                TexEnd = CompatStd.InStr(Markup, TexInlineEnd, CompatStd.CompareMethod.Text)
                If TexEnd <= 0 Then Exit Do

                ' For "a<TEX x/TEX>b", TexStart is 2 and TexEnd is 8, so the length is 8 - 2 + 4 +
                ' 1 = 11, reaching the ">" at position 12. Removing both markers and trimming
                ' leaves "x", and the text becomes "a<t!1!>b".
                curTex = CompatStd.Mid(Markup, TexStart, TexEnd - TexStart + CompatStd.Len(TexInlineStart) + 1)
                If curTex.Length > 0 Then

                    Dim strTemp As String = curTex
                    TexNumber += 1
                    strTemp = CompatStd.Mid(strTemp, CompatStd.Len(TexInlineStart) + 1)
                    strTemp = CompatStd.Left(strTemp, CompatStd.Len(strTemp) - CompatStd.Len(TexInlineEnd))
                    strTemp = strTemp.Trim
                    ' Each LF inside the block becomes EOLMarker plus CRLF, so that Export later
                    ' writes those lines without \par.
                    strTemp = CompatStd.Replace(strTemp, vbLf, EOLMarker & vbCrLf)
                    colTex.Add(strTemp)
                    ' All identical copies of the block are replaced at once. Searching again from
                    ' the start then finds the next remaining block.
                    Markup = Markup.Replace(curTex, "<t!" & TexNumber & "!>")
                End If
                TexStart = CompatStd.InStr(Markup, TexInlineStart, CompatStd.CompareMethod.Text)
            Loop

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Puts the stored TeX bodies back in place of their placeholders. The "!&gt;" ending keeps
    ''' "&lt;t!1!&gt;" from matching inside "&lt;t!10!&gt;".
    ''' </summary>
    Private Sub RestoreInlineTex(ByRef Markup As String)
        Try

            For i As Integer = 1 To colTex.Count
                Markup = CompatStd.Replace(Markup, "<t!" & i & "!>", colTex.Item(i))
            Next

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when no scene of the chapter would be exported. A chapter counts as non-empty
    ''' as soon as one used scene either has no export restriction or is allowed for LaTeX. Scene
    ''' text is not examined, so a chapter whose only scene is blank or marked &lt;html&gt; still
    ''' counts as non-empty.
    ''' </summary>
    Private Function IsEmptyChapter(cProject As clsProject, Ch As clsChapter) As Boolean

        Try
            Dim s As clsScene
            Dim SceneID As Integer
            Dim HasText As Boolean = False
            For i As Integer = 1 To Ch.SceneCount
                SceneID = Ch(i)
                s = cProject.SceneByID(SceneID)
                If s.Unused = False Then
                    If s.ExportCondSpecific = False Then
                        HasText = True
                        Exit For
                    Else
                        If s.ExportWhenLaTeX Then
                            HasText = True
                            Exit For
                        End If
                    End If
                End If
            Next
            If HasText Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod)
            Throw ex
        End Try

    End Function

End Class
