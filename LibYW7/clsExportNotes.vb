' Writes each project note's title line and description line, in collection order, to
' auto_project_notes.txt in the export folder. It returns True on success, and a failed write
' raises an exception to the caller.
Imports LibLorbeto.Globals.modGlobals

Public Class clsExportNotes

    Public Function Export(ByRef cProject As clsProject) As Boolean
        Dim Exporter As New Text.StringBuilder
        Dim FileName As String
        Dim objNote As clsNote
        
        FileName = IO.Path.Combine(cProject.ExportFolder, "auto_project_notes.txt")

        Try
            For Each objNote In cProject.Notes
                Exporter.AppendLine(objNote.Title)
                Exporter.AppendLine(objNote.DescText)
            Next

            If cFile.WriteTextFile(FileName, Exporter.ToString, True) Then
                Export = True
                cLog.AddAction("Notes saved to " & FileName)
            Else
                ' This is caught below and thrown again, so callers get an exception rather than a
                ' False result.
                Throw New Exception("Unable to save output file")
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function


End Class
