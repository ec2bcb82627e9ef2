' Turns an outline file into a project where every non-blank line becomes a scene and every three
' scenes start a new chapter. ImportOutlineToScenes renames the project, reads the file, converts
' RTF to markup, adds one 'Unnamed' character, builds chapters and scenes in file order, then
' saves the project. Failures after reading are logged and give a False return.
Imports System.Reflection
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Compat.modCompatGlobals
Imports LibLorbeto.Globals.modGlobals

Public Module modImportOutlineToScenes
    Dim HelpText As String = "A suitable file will consist of separate paragraphs, one per scene." & vbCrLf &
        "Each paragraph is a scene description. The first sentence will be used as the short description." & vbCrLf &
        "After importing, there will be one new chapter for every three scenes."

    Public Function ImportOutlineToScenes(cProject As clsProject, ImportFile As String) As Boolean
        Dim ReturnValue As Boolean = False
        Dim lngChapterID As Integer = 0
        Try
            cProject.Title = "Imported Project"
            cProject.AuthorName = ""

            Dim s As String = ""
            cFile.ReadTextFile(ImportFile, s, True)
            Try
                If cFile.ExtOnly(ImportFile).ToLower = "rtf" Then
                    s = cRTF.RTFToMarkup(s)
                    ' Turning CRLF into LF and then every LF into CRLF makes lone LF line ends
                    ' match CRLF ones without doubling them.
                    s = s.Replace(vbCrLf, vbLf)
                    s = s.Replace(vbLf, vbCrLf)
                End If
                Dim intChapterIndex As Integer = 0
                Dim intSceneCount As Integer = 0
                Dim strLines() As String = Split(s, vbCrLf, False)
                Dim cCharacter As New clsCharacter
                cCharacter.Title = "Unnamed"
                cProject.AddChar(cCharacter)

                Dim x As Integer
                For x = 0 To strLines.Length - 1

                    Dim strScene As String
                    If Trim(strLines(x)) <> "" Then
                        Dim dotPt As Integer
                        ' The title ends at the first '.', or at an earlier '!'. For 'Tom runs! He
                        ' falls.' the '.' is at 19 and '!' at 9, giving 'Tom runs!'. A line with
                        ' '!' but no '.' still gets 'No short description', as the '!' test needs
                        ' a nonzero dotPt to beat.
                        dotPt = Instr(strLines(x), ".", CompatStd.CompareMethod.Text)
                        If Instr(strLines(x), "!", CompatStd.CompareMethod.Text) < dotPt And Instr(strLines(x), "!", CompatStd.CompareMethod.Text) <> 0 Then dotPt = Instr(strLines(x), "!", CompatStd.CompareMethod.Text)
                        If dotPt <> 0 Then
                            strScene = Left(strLines(x), dotPt)
                        Else
                            strScene = "No short description"
                        End If

                        ' Counting only non-blank lines, scenes 0, 3, 6 and so on open a chapter,
                        ' so seven scenes give chapters of 3, 3 and 1; lngChapterID then holds the
                        ' newest chapter for the scenes that follow.
                        If intSceneCount Mod 3 = 0 Then
                            intChapterIndex += 1
                            Dim cChapter As New clsChapter
                            cChapter.Title = "Chapter " & intChapterIndex
                            cChapter.DescText = ""
                            cProject.AddChapter(cChapter)
                            lngChapterID = cChapter.ID
                        End If

                        Dim cSc As New clsScene
                        cSc.Markup = ""
                        cSc.Title = strScene
                        ' The full line is kept as the description while the title holds only its
                        ' first sentence.
                        cSc.DescText = strLines(x)
                        cSc.Goal = ""
                        cSc.Conflict = ""
                        cSc.Outcome = ""
                        cSc.SetViewpointByID(1)
                        cProject.AddSceneToProjectAndChapter(cSc, lngChapterID)
                        intSceneCount += 1
                    End If
                Next
                cProject.CriticalSave()
                ReturnValue = True
            Catch ex As Exception
                cLog.AddAction(ex, MethodBase.GetCurrentMethod)
            End Try
        Catch ex As Exception
            Throw ex
        End Try
        Return ReturnValue
    End Function
End Module
