Imports System.Reflection
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals.modGlobals

Public Module modScenesPerItem
    Public Sub UpdateScenesPerItem(cProject As clsProject)
        'also applies to Locations
        Try
            cSubs.BusyMouse()
            ' Counts are reset first so that repeated calls do not accumulate.
            For Each cItem As clsItem In cProject.Items
                cItem.SceneCount = 0
            Next
            ' Only scenes that are in use and whose chapter is in use are counted.
            For Each cScene As clsScene In cProject.Scenes
                ' Need to skip unused scenes
                ' but there should be an option to view a list of scenes EVEN IF
                ' they are unused

                If cScene.Unused = False AndAlso cProject.ChapterByID(cScene.BelongsToChID).Unused = False Then
                    Dim lngID As Integer
                    ' Item indexes are 1-based, and an ID listed twice in one scene counts twice.
                    For intIndex As Integer = 1 To cScene.ItemCount
                        lngID = cScene.ItemIDByIndex(intIndex)
                        cProject.ItemByID(lngID).SceneCount += 1
                    Next
                End If
            Next
        Catch ex As Exception
            cLog.AddAction(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub
End Module
