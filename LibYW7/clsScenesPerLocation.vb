' Recounts how many scenes refer to each location, skipping scenes that are unused or belong to an
' unused chapter. A scene that lists a location twice adds two. Errors are logged rather than
' raised, so counts may be left partly filled.
Imports LibLorbeto.Compat.cSubs
Imports LibLorbeto.Globals.modGlobals

Public Class clsScenesPerLocation

#Region "Update scenes per location after import"

    Public Sub UpdateScenesPerLocation(cProject As clsProject)

        Dim LocCounter As Integer
        Dim LocID As Integer

        Try
            BusyMouse()

            'Clear locations
            For Each loc As clsLocation In cProject.Locations
                ' Resetting first keeps repeated runs from adding to earlier totals.
                loc.SceneCount = 0
            Next

            For Each sce As clsScene In cProject.Scenes
                'Skip unused scenes
                If sce.Unused Then Continue For
                If cProject.ChapterByID(sce.BelongsToChID).Unused Then Continue For

                For LocCounter = 1 To sce.LocationCount
                    ' Location indexes run from 1 to LocationCount inclusive.
                    LocID = sce.LocationIDByIndex(LocCounter)
                    'Add +1 to scene count
                    cProject.LocationByID(LocID).SceneCount += 1
                Next
            Next
        Catch ex As Exception
            cLog.AddAction(ex, Reflection.MethodInfo.GetCurrentMethod)
        End Try
    End Sub

#End Region


End Class
