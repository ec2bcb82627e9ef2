Public Class clsImportYW3
    'Imports YW3 projects

    'A YW3 project is a YW7 project ... with less fields 
    'YW3 lacks full names, ID's with alpha characters, and more
    'Otherwise all YW3 fields are identical to YW7 fields
    Private Sub TransferChar(ByRef YW3Char As clsYW3Character, ByRef cCh As clsCharacter)

        Try
            ' The source's AlternateNames becomes AKA.
            cCh.AKA = YW3Char.AlternateNames
            cCh.Bio = YW3Char.Bio
            cCh.DescText = YW3Char.DescText

            cCh.FullName = YW3Char.FullName
            cCh.Goals = YW3Char.Goals
            cCh.ID = YW3Char.ID
            cCh.ImageFile = YW3Char.ImageFile
            cCh.Major = YW3Char.Major
            cCh.Notes = YW3Char.Notes
            cCh.SortOrder = YW3Char.SortOrder
            cCh.Tags = YW3Char.Tags
            cCh.Title = YW3Char.Title '? And other title elements not in YW3
            cCh.Unused = YW3Char.Unused

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Only these fields are copied; anything else on cItem keeps its current value.
    ''' </summary>
    Private Sub TransferItem(ByRef YW3Item As clsYW3Item, ByRef cItem As clsItem)
        'DescText and SortOrder added

        Try
            cItem.DescText = YW3Item.DescText
            cItem.ID = YW3Item.ID
            cItem.ImageFile = YW3Item.ImageFile
            cItem.SortOrder = YW3Item.SortOrder
            cItem.Tags = YW3Item.Tags
            cItem.Title = YW3Item.Title
            cItem.Unused = YW3Item.Unused

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Private Sub TransferLocation(ByRef YW3Location As clsYW3Location, ByRef cLocation As clsLocation)
        'DescText and SortOrder added

        Try
            cLocation.DescText = YW3Location.DescText
            cLocation.ID = YW3Location.ID
            cLocation.ImageFile = YW3Location.ImageFile
            cLocation.SortOrder = YW3Location.SortOrder
            cLocation.Tags = YW3Location.Tags
            cLocation.Title = YW3Location.Title
            cLocation.Unused = YW3Location.Unused

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' IDs are copied as they are, so scene IDs added below must already match the scenes' own IDs.
    ''' </summary>
    Private Sub TransferChapter(ByRef YW3Chapter As clsYW3Chapter, ByRef cChapter As clsChapter)

        Try
            cChapter.DescText = YW3Chapter.DescText
            cChapter.ID = YW3Chapter.ID
            cChapter.SortOrder = YW3Chapter.SortOrder
            cChapter.Tags = YW3Chapter.Tags
            cChapter.Title = YW3Chapter.Title
            ' Every copied chapter becomes a normal chapter, whatever the source held.
            cChapter.Type = ChapterTypes.ChapterNormal
            cChapter.Unused = YW3Chapter.Unused

            Dim intScene As Integer
            ' Walks the 1-based scene list from first to last, as the YW4 import does.
            For intScene = 1 To YW3Chapter.SceneCount
                cChapter.AddSceneID(YW3Chapter.SceneIDByIndex(intScene))
            Next

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

End Class
