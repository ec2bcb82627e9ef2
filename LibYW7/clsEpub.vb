' Supplies default converter arguments for MOBI and EPUB output and two helpers for .ybebk files.
' One helper builds an export file's path from its name, and the other moves any such files in the
' project folder into the project's EBK folder.
Option Explicit On

Imports LibLorbeto.Globals.modGlobals

Public Class clsEpub

    ''' <summary>
    ''' Chr(34) wraps justify and Unnamed in double quotes, so each value reaches the converter as
    ''' one quoted argument.
    ''' </summary>
    Public Shared strDefaultMobiParam As String = "--input-profile=default --output-profile=kindle --disable-font-rescaling --change-justification=" & Chr(34) &
        "justify" & Chr(34) & " --mobi-ignore-margins  --toc-filter=" & Chr(34) & "Unnamed" & Chr(34)
    Public Shared strDefaultEpubParam As String = "--input-profile=default --output-profile=kobo --disable-font-rescaling --no-default-epub-cover" &
        " --flow-size=260 --change-justification=" & Chr(34) & "justify" & Chr(34) & " --toc-filter=" & Chr(34) & "Unnamed" & Chr(34)

    Public Shared Function CreateFilenameFromExportName(ExpPath As String, strExportName As String) As String
        Return IO.Path.Combine(ExpPath, strExportName & ".ybebk")
    End Function

    Public Shared Sub MoveEBKFiles(cProject As clsProject)
        Dim colEBKFiles As New LibLorbeto.clsCollection(Of String)
        Dim EBKFile As String
        cFile.FillFiles(cProject.ProjectPath, "*.ybebk", colEBKFiles)
        If colEBKFiles.Count > 0 Then
            For Each EBKFile In colEBKFiles
                ' Each found name is joined to both ProjectPath and EBKFolder, so the file keeps
                ' its name when it moves.
                cFile.MoveFile(IO.Path.Combine(cProject.ProjectPath, EBKFile), IO.Path.Combine(cProject.EBKFolder, EBKFile))
            Next
        End If
    End Sub

End Class
