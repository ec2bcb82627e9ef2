' Builds the folder where version 5 projects keep scene RTF files: RTF5 under ProjectPath.
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals.modGlobals
Imports LibYW7.YW7Const
Imports System.IO

Public Module modSubs

    Public Function RTFPathV5(ProjectPath As String) As String
        Return Path.Combine(ProjectPath, "RTF5")
    End Function

End Module
