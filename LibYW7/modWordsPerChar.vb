' Counts words per viewpoint character and formats them as a text summary. UpdateWordsPerChar
' resets every character's WordCount, then adds each used scene in a used normal chapter to its
' viewpoint character's total. ShowWordsPerChar calls it first, then lists each character's count
' and share of the project word count. Both log errors, and ShowWordsPerChar returns the exception
' message as its result.
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals

Public Module modWordsPerChar
    Public Function ShowWordsPerChar(cProject As clsProject) As String
        Try
            ' An empty project returns a message before the word count is ever used as a divisor.
            If cProject.Wordcount = 0 Then
                Return "There aren't any words in this project"
            End If
            UpdateWordsPerChar(cProject)

            Dim OutputText As String = ""
            Dim Percent As String
            Dim ProjectWords As Integer = cProject.Wordcount
            For Each cCharacter As clsCharacter In cProject.Chars
                If cCharacter.WordCount = 0 Then
                    Percent = "(0.00%)"
                Else
                    ' The % in the format multiplies by 100, so 250 of 1000 words gives
                    ' "(25.00%)". A zero count skips the division and shows "(0.00%)".
                    Percent = Format((cCharacter.WordCount / ProjectWords), "(0.00%)")
                End If
                OutputText &= cCharacter.Title & ": " & cCharacter.WordCount & " " & Percent & vbCrLf
            Next
            ' OutputText stays empty only when the project has no characters, since every
            ' character adds a line even at zero words.
            If OutputText = "" Then
                Return "There are no characters in this project"
            End If
            Return OutputText & vbCrLf & "(Does not include unused scenes or scenes within unused chapters)"
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Return ex.Message
        End Try
    End Function

    Public Sub UpdateWordsPerChar(cProject As clsProject)
        Try
            BusyMouse()
            ' Counts are zeroed first so repeated calls don't add onto earlier totals.
            For Each [cChar] As clsCharacter In cProject.Chars
                [cChar].WordCount = 0
            Next
            Dim cVPChar As clsCharacter
            For Each cChapter As clsChapter In cProject.Chapters
                If cChapter.Unused = False And cChapter.Type = ChapterTypes.ChapterNormal Then
                    For i = 1 To cChapter.SceneCount
                        Dim cScene As clsScene
                        cScene = cProject.SceneByID(cChapter.SceneIDByIndex(i))
                        If cScene.Unused = False Then
                            cVPChar = cProject.CharByID(cScene.ViewPointID)
                            cVPChar.WordCount += cScene.Wordcount
                        End If
                    Next
                End If
            Next
            NormalMouse()
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
End Module
