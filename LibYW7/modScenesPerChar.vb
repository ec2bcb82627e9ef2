' Counts, per character, the scenes each views and appears in, and reports the viewpoint counts as
' a text summary. UpdateScenesPerChar resets and recomputes the counters on every character;
' ShowScenesPerChar calls it first and only then reads them, so its figures reflect the current
' scenes.
Imports System.Reflection
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.modCompatGlobals
Imports LibLorbeto.Globals.modGlobals

Public Module modScenesPerChar
    Public Sub ShowScenesPerChar(cProject As clsProject)
        Try
            Call UpdateScenesPerChar(cProject)
            Dim strMsg As String = ""
            Dim Count As Integer = cProject.UsedSceneCount
            If Count = 0 Then Throw New Exception("All scenes in this project have been marked unused")
            cSubs.BusyMouse()

            For Each cCharacter As clsCharacter In cProject.Chars
                Dim Pct As String
                If cCharacter.VPSceneCount = 0 Then
                    Pct = "(0.00%)"
                Else
                    ' The percentage is of in-use scenes: 3 of 12 gives 0.25, which the '%' format
                    ' multiplies by 100 to show '(25.00%)'.
                    Pct = (cCharacter.VPSceneCount / Count).ToString("(0.00%)")
                End If
                strMsg &= cCharacter.Title & ": " & cCharacter.VPSceneCount & " " & Pct & vbCrLf
            Next

            If strMsg = "" Then
                Throw New Exception("No characters in project")
            Else
                ' The summary reaches the caller as the message of a thrown exception, both when
                ' it is empty and when it holds lines.
                Throw New Exception(strMsg & " (Does not include unused scenes or scenes within unused chapters)")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub UpdateScenesPerChar(cProject As clsProject)
        'VPSceneCount doesn't include Unused scenes or scenes within Unused Chapters
        'SceneCount DOES include scenes within Unused Chapters, but not Unused Scenes
        Try
            cSubs.BusyMouse()
            For Each [cChar] As clsCharacter In cProject.Chars
                ' All three counters are zeroed first so repeated runs don't accumulate.
                [cChar].VPSceneCount = 0
                [cChar].VPSceneCountUnused = 0
                [cChar].SceneCount = 0
            Next
            For Each cScene As clsScene In cProject.Scenes
                Dim blnInUse As Boolean = False

                ' blnInUse is True only when the scene and its chapter are both in use.
                ' VPSceneCount therefore counts in-use scenes, and VPSceneCountUnused counts the
                ' rest.
                If cScene.Unused = False AndAlso cProject.ChapterByID(cScene.BelongsToChID).Unused = False Then
                    blnInUse = True
                End If

                Dim lngVPCharID As Integer = cScene.ViewPointID
                If blnInUse Then
                    ' Every scene adds one to its viewpoint character, in use or not, so the two
                    ' viewpoint counters together cover all scenes.
                    cProject.CharByID(lngVPCharID).VPSceneCount += 1
                Else
                    cProject.CharByID(lngVPCharID).VPSceneCountUnused += 1
                End If

                'Now the SceneCount
                Dim lngID As Integer
                ' Cast members are counted from the second entry onward, and only for in-use
                ' scenes.
                For intIndex As Integer = 2 To cScene.CharCount
                    lngID = cScene.CharIDByIndex(intIndex)
                    If blnInUse Then cProject.CharByID(lngID).SceneCount += 1
                Next
            Next
        Catch ex As Exception
            ' Failures are logged, not rethrown, so ShowScenesPerChar goes on with whatever counts
            ' were reached.
            cLog.AddAction(ex, MethodBase.GetCurrentMethod)
        End Try
    End Sub
End Module
