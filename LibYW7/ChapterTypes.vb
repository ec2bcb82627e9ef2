''' <summary>
''' Without explicit values, ChapterNormal is 0, the default of an unset field.
''' </summary>
Public Enum ChapterTypes
  ChapterNormal  ' Also ChapterBeginsPart
  ChapterNotes
End Enum
