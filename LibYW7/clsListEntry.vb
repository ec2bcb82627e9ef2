' Holds a title, an ID and a sort position for one list entry.
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals.modGlobals
Imports LibLorbeto.SJExport
Imports LibLorbeto.SJLatex.modLatex
Imports LibLorbeto.SJString

Friend Class clsListEntry
  Public Title As String
  Public ID As Integer
  Public SortOrder As Integer
End Class
