''' <summary>
''' Export formats are numbered from 1, so the default value 0 matches no member.
''' </summary>
Public Enum eFinalExportType
  Text = 1
  Html = 2
  Latex = 3
  Rtf = 4
  Ebook = 5
End Enum
