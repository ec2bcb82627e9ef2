' Reorders the project's chapter collection in place by delegating to its Resort.
Imports LibLorbeto.Globals.modGlobals

Public Module modSorting

    Public Sub ResortChapters(P As clsProject)

        P.Chapters.Resort()

    End Sub

End Module
