' Joins the titles of a scene's characters into one string.
Imports LibLorbeto.Globals.modGlobals

Public Module modLists
    Public Function CharacterList(P As clsProject, ScID As Integer, Separator As String) As String

        CharacterList = ""
        Try
            CharacterList = ""
            Dim s As clsScene = P.SceneByID(ScID)
            If s.CharCount = 0 Then
                Exit Function
            Else
                Dim cnt As Integer
                ' Every title except the last is followed by the separator, so three characters
                ' with ", " give "A, B, C". A scene with no characters returns an empty string.
                For cnt = 1 To s.CharCount - 1
                    CharacterList = CharacterList & P.CharByID(s.CharID(cnt)).Title & Separator
                Next
                CharacterList = CharacterList & P.CharByID(s.CharID(s.CharCount)).Title
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function
End Module
