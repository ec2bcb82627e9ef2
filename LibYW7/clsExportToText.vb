' Writes the whole project as plain text to the given file, after a block of manual formatting
' instructions for a word processor, with raw code sections stripped by RemoveRawCode, and then
' opens the project folder. An empty filename does nothing and raises no error.
Imports LibLorbeto
Imports LibLorbeto.Globals

Public Class clsExportToText

    Public Sub New()
    End Sub

    Public Sub ExportToText(cProject As clsProject, Filename As String, SaveSummaries As Boolean, SaveUnused As Boolean)
        Try
            Dim OutFile As New Text.StringBuilder
            Dim UsedChapters As New clsCollection(Of Integer)

            If Filename <> "" Then
                OutFile.AppendLine("   Formatting instructions (delete these lines)")
                OutFile.AppendLine("--------------------------------------------------")
                OutFile.AppendLine("Replace [PB] with ^m")
                OutFile.AppendLine("Replace <center> with center formatting")
                OutFile.AppendLine("Autoformat to convert *bold* and _italic_ text (e.g. chapter headings)")
                OutFile.AppendLine("--------------------------------------------------")
                OutFile.AppendLine("")
                OutFile.AppendLine("")
                OutFile.AppendLine("")
                OutFile.AppendLine(modFormatting.RemoveRawCode(cProject.ExportAsText(SaveSummaries, SaveUnused), True))
                cFile.WriteTextFile(Filename, OutFile.ToString, True)
                cFile.RunFile(cProject.ProjectPath)
            End If

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Throw ex
        End Try

    End Sub

End Class
