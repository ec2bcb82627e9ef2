' Picks project chapters by two filters: whether the chapter is unused and whether its type is
' Normal.
Imports LibLorbeto

Public Module modFilteredScenesChapters
    Public Function AllChaptersUsedNoInfoType(P As clsProject) As clsCollection(Of clsChapter)
        ' Used, Normal-type chapters only.
        Return FilteredChapters(P, False, False)
    End Function
    Public Function FilteredChapters(P As clsProject, WithUnused As Boolean, WithInfoType As Boolean) As clsCollection(Of clsChapter)

        Try
            Dim cChs = New clsCollection(Of clsChapter)
            For Each Ch As clsChapter In P.Chapters
                ' Each flag widens the result. With both flags False, an unused chapter or a Note
                ' chapter is left out; with both True, every chapter is returned, keyed by its ID
                ' as a string.
                If (Not Ch.Unused Or WithUnused) Then
                    If (Ch.Type = ChapterOrSceneType.Normal Or WithInfoType) Then
                        cChs.Add(Ch, CStr(Ch.ID), Nothing, Nothing)
                    End If
                End If
            Next
            Return cChs
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Module
