' Stores custom exports on the project by title: adding one first removes any export with the same
' title, then saves the project.
Imports LibLorbeto
Imports LibLorbeto.Globals.modGlobals

Public Module modExp
    Public Sub AddExport(P As clsProject, cExp As clsExport)
        Try

            ' Deleting first makes titles act as unique keys, so re-adding a title replaces the
            ' old export.
            DeleteCustomExport(P, cExp.Title)

            P.cExports.Added(cExp)
            P.QuickSave()
        Catch ex As Exception
            ' do nothing
        End Try
    End Sub

    Public Function DeleteCustomExport(P As clsProject, ExportTitle As String) As Boolean
        Try
            ' Get the ID of the export by title
            Dim expid As Integer = P.cExports.IDByTitle(ExportTitle, False)
            If expid > 0 Then
                P.cExports.RemoveByID(expid)
                Return True
            End If
            ' A missing title is not an error; the result is True either way.
            Return True

        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Module
