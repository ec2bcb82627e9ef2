' Reads and writes the exporter definitions stored as .ybtex files in the project's EBKFolder.
Option Explicit On

Imports System.IO
Imports LibLorbeto


Public Module modLatex

    ' reading and saving the YBTEX files

    Public Function ReadLatexExporter(P As clsProject, Name As String) As String
        Try
            Dim strFile As String = Name & ".ybtex"
            strFile = Path.Combine(P.EBKFolder, strFile)
            If Globals.modGlobals.cFile.FileExists(strFile) Then
                Return Globals.modGlobals.cFile.ReadUnicodeForcedF(strFile)
            End If
            ' A missing file gives an empty string, not an exception.
            Return ""
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' The file name comes from the Title element of the XML, so saving another exporter with the
    ''' same title overwrites the file. That title also becomes the project's current exporter.
    ''' </summary>
    Public Sub SaveLatexExporter(P As clsProject, strXML As String)
        Try
            Dim strFile As String = Globals.modGlobals.cXML.ExtractString(strXML, "Title") & ".ybtex"
            strFile = Path.Combine(P.EBKFolder, strFile)
            Globals.modGlobals.cFile.WriteUnicodeForced(strFile, strXML)
            P.CurrentLatexExporter = Globals.modGlobals.cXML.ExtractString(strXML, "Title")
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

End Module
