' Imports a manuscript into an existing project, making each section after a chapter heading a
' chapter and each '* * *' section within it a scene. ImportWorkInProgress reads the file, reduces
' RTF or HTML to the project's markup (TXT passes through as is), splits it on the supplied
' heading, adds one 'Unnamed' character, then builds chapters and scenes. Cleanup trims each
' scene's text and TruncatedSceneTitle derives its title. A file that cannot be read is thrown to
' the caller; later failures, including finding no headings, are logged and yield False.
Imports System.Reflection
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Compat.modCompatGlobals
Imports LibLorbeto.Globals.modGlobals

Public Class clsImportWorkInProgress
    Private HelpText As String = "A work in progress is an HTML, RTF or TXT file with the following delimiters:" & vbCrLf & "The file should contain chapter headings such as 'Chapter 1', 'Chapter 2' and so on." & vbCrLf & "Optional: if there are multiple scenes per chapter, they should be separated with three asterisks on a blank line: * * *"

    Public Function ImportWorkInProgress(ByVal cProject As clsProject, ByVal ImportFilename As String, ByVal ChapterHeading As String) As Boolean

        Dim blnReturnValue As Boolean = False

        Try
            Dim cRTF As New clsRTF
            cRTF.DebugPath = cFile.PathOnly(ImportFilename)

            Dim strFileContent As String = ""
            ' This throw sits in the outer Try, which rethrows, so the caller gets an exception
            ' rather than a False return.
            If Not cFile.ReadTextFile(ImportFilename, strFileContent, True) Then
                Throw New Exception("Unable to read " & ImportFilename & vbCrLf & "Please ensure the file is not open in another program.")
            End If

            Dim strMarkup As String = ""
            Try
                ' The extension is compared in lower case, so 'RTF' and 'rtf' take the same path.
                If cFile.ExtOnly(ImportFilename).ToLower = "rtf" Then
                    Dim strHTML As String
                    Try
                        strHTML = cRTF.RTFToHTMLNew(strFileContent)
                    Catch ex As Exception
                        Throw ex
                    End Try

                    Dim cPreserve As New clsPreserveHTM
                    strHTML = cPreserve.PreserveAll(strHTML)        'retain bulleted lists, line break, paragraph and div tags
                    strMarkup = cRTF.HTMLToMarkupNew(strHTML)    'delete the rest of the markup
                    strMarkup = cPreserve.RestoreAll(strMarkup)     'restore everything except div tags
                ElseIf cFile.ExtOnly(ImportFilename).ToLower = "txt" Then
                    strMarkup = strFileContent
                Else
                    'it's already HTML
                    strMarkup = cRTF.HTMLToMarkupNew(strFileContent)
                End If

                Dim intChapterIndex As Integer = 0
                ' Text before the first heading becomes piece 0 and each heading opens one more
                ' piece, so fewer than two pieces means no heading was found.
                Dim straChapters() As String = cText.Split(strMarkup, ChapterHeading, True)

                If straChapters.Count <= 1 Then
                    Throw New Exception("I can't see any chapter headings in your file." & vbCrLf & HelpText)
                End If

                Dim cCharacter As New clsCharacter
                cCharacter.Title = "Unnamed"
                Call cProject.AddChar(cCharacter)

                For intChapterIndex = 0 To straChapters.Length - 1
                    Dim cChapter As New clsChapter
                    ' the chapter may contain sub scenes

                    Dim strContent As String
                    Dim intChapterNumber As Integer = intChapterIndex + 1

                    If intChapterIndex <> straChapters.Length - 1 Then
                        strContent = straChapters(intChapterIndex)
                    Else
                        strContent = straChapters(intChapterIndex)
                    End If

                    ' Piece 0 becomes the Prologue, unless the file starts with a heading.
                    If intChapterIndex = 0 AndAlso strContent.Trim = "" Then Continue For
                    If intChapterIndex = 0 Then
                        cChapter.Title = cLang.GetTranslation("Prologue")
                        cChapter.DescText = cLang.GetTranslation("This 'chapter' contains everything before the first '" & ChapterHeading & "' heading")
                    Else
                        ' The subtraction happens before the concatenation and equals the piece
                        ' index, so piece 2 with heading 'Chapter' is titled 'Chapter 2'.
                        cChapter.Title = ChapterHeading & " " & intChapterNumber - 1
                        cChapter.DescText = ""
                    End If

                    Call cProject.AddChapter(cChapter)

                    Dim lngChapterID As Integer = cChapter.ID

                    Dim straScenes() As String = Split(straChapters(intChapterIndex), "* * *", False)
                    Dim x As Integer
                    ' Scenes are visited from last to first, so they reach
                    ' AddSceneToProjectAndChapter in reverse file order.
                    For x = straScenes.Length - 1 To 0 Step -1

                        Dim cSc As New clsScene
                        ' Piece 0 has no heading line for Cleanup to drop.
                        cSc.Markup = Cleanup(If(intChapterIndex = 0, -1, x), straScenes(x))

                        If ChapterHeading = "Book " And x = 0 Then
                            ' For the 'Book ' heading the raw first line of the first scene
                            ' becomes the chapter title: for '1: Dawn' followed by a line feed,
                            ' InStr finds the feed at 8 and Left takes 7 characters, giving 'Book
                            ' 1: Dawn'. The appended vbLf lets a scene with no line feed use all
                            ' its text. Piece 0 is included too, replacing its Prologue title.
                            Dim strBookIntro As String = ChapterHeading & Left(straScenes(x), InStr(straScenes(x) & vbLf, vbLf, CompatStd.CompareMethod.Text) - 1)
                            strBookIntro = cRTF.StripMarkupFormatting(strBookIntro)
                            strBookIntro = cText.StripCRLF(strBookIntro)
                            cChapter.Title = strBookIntro
                        End If

                        ' A scene whose cleaned markup holds no plain text is emptied and falls
                        ' back to the 'Scene n' title below.
                        Dim strPlainText As String = cRTF.StripMarkupFormatting(cSc.Markup)
                        strPlainText = cText.EatJunkFromBothEnds(strPlainText)
                        If strPlainText.Length = 0 Then
                            cSc.Title = ""
                            cSc.Markup = ""
                        Else
                            cSc.Title = TruncatedSceneTitle(cSc)
                            cSc.DescText = "Scene " & x + 1
                        End If

                        If cSc.Title.Length = 0 Then
                            cSc.Title = "Scene " & x + 1
                        End If
                        cSc.Goal = ""
                        cSc.Conflict = ""
                        cSc.Outcome = ""
                        cSc.SetViewpointByID(1)
                        Call cProject.AddSceneToProjectAndChapter(cSc, lngChapterID, 1)
                    Next
                Next

                blnReturnValue = True

            Catch ex As Exception
                ' Logged, not rethrown, so these failures show only as a False return.
                cLog.AddAction(ex, MethodBase.GetCurrentMethod)
            End Try
        Catch ex As Exception
            Throw ex
        End Try

        Return blnReturnValue

    End Function

    ''' <summary>
    ''' Only index 0, the first scene of a headed chapter, goes through StripToFirstCRLF, since its
    ''' first line is the rest of the heading line. A leading run starting with '[/' is then cut
    ''' through its first ']', with junk trimmed before and after that cut.
    ''' </summary>
    Private Function Cleanup(Index As Integer, strContent As String) As String
        If Index = 0 Then
            strContent = cText.StripToFirstCRLF(strContent)
        End If
        strContent = cText.EatJunkFromBothEnds(strContent)
        If strContent.StartsWith("[/") Then
            strContent = cText.StripToFirstMatch(strContent, "]")
        End If
        strContent = cText.EatJunkFromBothEnds(strContent)
        Return strContent
    End Function

    ''' <summary>
    ''' Uses the scene's plain text with line breaks removed, capped at 80 characters: 120
    ''' characters give the first 80, 30 are returned whole, and empty text gives an empty title.
    ''' </summary>
    Private Function TruncatedSceneTitle(Scene As clsScene) As String
        Dim strPlainText As String = Scene.ConvertedToPlainText
        strPlainText = cText.StripCRLF(strPlainText).Trim()

        If strPlainText.Length = 0 Then
            Return ""
        End If

        Select Case strPlainText.Length
            Case Is > 80
                Return Left(strPlainText, 80)
            Case Else
                Return strPlainText & ""
        End Select
    End Function
End Class
