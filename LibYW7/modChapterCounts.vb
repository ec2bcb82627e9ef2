' Adds up the word counts of one chapter's scenes, including unused scenes only when WithUnused is
' set.
Imports LibLorbeto
Imports LibLorbeto.Globals.modGlobals

Public Module modChapterCounts
    Public Function ChapterWordcount(P As clsProject, ChID As Integer, WithUnused As Boolean) As Integer
        Try
            Dim cCh As clsChapter
            Dim Sum As Integer
            cCh = P.ChapterByID(ChID)
            Sum = 0
            For Each s As clsScene In P.ScenesInChapter(ChID, WithUnused)
                Sum += s.Wordcount
            Next
            Return Sum
        Catch ex As Exception
            ' Any exception from the project lookups gives 0, so a failure looks the same as an
            ' empty chapter.
            Return 0
        End Try
    End Function
End Module
