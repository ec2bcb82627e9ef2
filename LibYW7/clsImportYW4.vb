' Copies characters, items, locations, chapters and notes from YW4 objects into their YW7
' counterparts, one private Transfer method per kind. Each method assigns fields one to one onto a
' target object the caller has already created and passes any failure on to the caller.
' TransferChapter also forces the normal chapter type, rebuilds the scene ID list in source order
' and writes both the added IDs and the resulting list to the log.
Imports LibLorbeto.Globals.modGlobals

Public Class clsImportYW4
    'Imports YW4 projects
    'A YW4 project is a YW7 project ... except it lacks an ImageFile field in the lower level items
    'Otherwise all YW4 fields are identical to YW7 fields

    Private Sub TransferChar(ByRef YW4Char As clsYW4Character, ByRef cCh As clsCharacter)
        'ImageFile field added

        Try
            ' Only the fields assigned here are copied; every other field of the target keeps
            ' whatever it held before the call.
            cCh.AKA = YW4Char.AlternateNames
            cCh.Bio = YW4Char.Bio
            cCh.DescText = YW4Char.DescText

            cCh.FullName = YW4Char.FullName
            cCh.Goals = YW4Char.Goals
            cCh.ID = YW4Char.ID
            cCh.ImageFile = YW4Char.ImageFile
            cCh.Major = YW4Char.Major
            cCh.Notes = YW4Char.Notes
            cCh.SortOrder = YW4Char.SortOrder
            cCh.Tags = YW4Char.Tags
            cCh.Title = YW4Char.Title '? And other title elements not in YW4
            cCh.Unused = YW4Char.Unused

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Private Sub TransferItem(ByRef YW4Item As clsYW4Item, ByRef cItem As clsItem)
        'ImageFile field added

        Try
            cItem.DescText = YW4Item.DescText
            cItem.ID = YW4Item.ID
            cItem.ImageFile = YW4Item.ImageFile
            cItem.SortOrder = YW4Item.SortOrder
            cItem.Tags = YW4Item.Tags
            cItem.Title = YW4Item.Title
            cItem.Unused = YW4Item.Unused

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Private Sub TransferLocation(ByRef YW4Location As clsYW4Location, ByRef cLocation As clsLocation)
        'ImageFile field added

        Try
            cLocation.DescText = YW4Location.DescText
            cLocation.ID = YW4Location.ID
            cLocation.ImageFile = YW4Location.ImageFile
            cLocation.SortOrder = YW4Location.SortOrder
            cLocation.Tags = YW4Location.Tags
            cLocation.Title = YW4Location.Title
            cLocation.Unused = YW4Location.Unused

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Private Sub TransferChapter(ByRef YW4Chapter As clsYW4Chapter, ByRef cChapter As clsChapter)

        Try
            cChapter.DescText = YW4Chapter.DescText
            cChapter.ID = YW4Chapter.ID
            cChapter.SortOrder = YW4Chapter.SortOrder
            cChapter.Tags = YW4Chapter.Tags
            cChapter.Title = YW4Chapter.Title
            ' Set to normal whatever the source chapter was, since no chapter type is read from
            ' YW4Chapter.
            cChapter.Type = ChapterTypes.ChapterNormal
            cChapter.Unused = YW4Chapter.Unused

            ' Scene positions are 1-based; IDs are appended in source order, so a chapter with no
            ' scenes gets none and logs nothing here.
            For intScene As Integer = 1 To YW4Chapter.SceneCount
                Dim intSceneID As Integer = YW4Chapter.SceneIDByIndex(intScene)
                cChapter.AddSceneID(intSceneID)
                cLog.AddAction("Added scene ID " & intSceneID & " to chapter ID " & YW4Chapter.ID)
            Next

            'Check errors
            For intSceneID As Integer = 1 To cChapter.SceneCount
                ' Reads the new chapter's list back, so the log shows each position beside the ID
                ' it ended up holding, after the added IDs above.
                cLog.AddAction("In new chapter, scene #" & intSceneID & "'s ID is " & cChapter.SceneIDByIndex(intSceneID))
            Next

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Copies five fields; unlike the other Transfer methods it sets no ImageFile or Unused value.
    ''' </summary>
    Private Sub TransferNote(ByRef YW4Note As clsYW4Note, ByRef cNote As clsNote)
        'DescText field added

        Try
            cNote.DescText = YW4Note.DescText
            cNote.ID = YW4Note.ID
            cNote.SortOrder = YW4Note.SortOrder
            cNote.Tags = YW4Note.Tags
            cNote.Title = YW4Note.Title

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

End Class
