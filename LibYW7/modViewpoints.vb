' Reports whether any scene uses the given character as its viewpoint, stopping at the first
' match; an empty scene list gives False.
Imports LibLorbeto.Globals.modGlobals

Public Module modViewpoints


    Public Function IsViewpointSomewhere(P As clsProject, CharID As Integer) As Boolean
        Try

            For Each cScene As clsScene In P.Scenes
                If cScene.ViewPointID = CharID Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Module
