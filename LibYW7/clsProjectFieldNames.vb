''' <summary>
''' Each value equals its field's name.
''' </summary>
Public Class clsProjectFieldNames
    ''' <summary>
    ''' These are public instance fields rather than constants, so reading them needs a
    ''' clsProjectFieldNames instance, and any holder can reassign them.
    ''' </summary>
    Public LatexExporters As String = "LatexExporters"
    Public AppendToEbookPath As String = "AppendToEbookPath"
    Public ExporterName As String = "ExporterName"
    Public EpubExport As String = "EpubExport"
    Public MobiExport As String = "MobiExport"
    Public MobiEpubEnabled As String = "MobiEpubEnabled"
    Public DragLocked As String = "DragLocked"
End Class
