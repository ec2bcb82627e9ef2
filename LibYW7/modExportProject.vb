' Saves the given project text as UTF-8 in the user's Documents folder and returns the full path.
' The file is named from the title with non-alphanumeric characters removed, or a dated fallback
' name if nothing is left, and any existing file of that name is overwritten.
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports System.IO
Imports System.Text

Public Module modExportProject

    Public Function ExportProject(ProjectTitle As String, ProjectAsText As String, Extension As String) As String
        Dim strPath As String = Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments)

        ProjectTitle = cText.RemoveNonAlphaNumericF(ProjectTitle, True)
        If ProjectTitle.Length = 0 Then
            ProjectTitle = "Untitled project saved " & Date.Now.ToString("yyyy-MM-dd")
        End If

        Dim strProjFile As String = Path.Combine(strPath, ProjectTitle & Extension)

        IO.File.WriteAllText(strProjFile, ProjectAsText, Encoding.UTF8)

        Return strProjFile
    End Function

End Module
