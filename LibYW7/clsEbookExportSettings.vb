' Holds the option flags and names for one ebook export, all False or empty by default, with no
' behavior of its own.
Option Explicit On
Public Class clsEbookExportSettings
    Public ToSingleFiles As Boolean = False
    Public BodyOnly As Boolean = False
    Public DoNotShowForm As Boolean = False
    Public UsePreset As Boolean = False
    Public PresetName As String = ""
    Public EbookProfileName As String = ""
    Public DoMobiWhenDoNotShow As Boolean = False
    Public DoEpubWhenDoNotShow As Boolean = False

End Class
