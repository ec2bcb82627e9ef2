''' <summary>
''' Kinds of project record, numbered implicitly from eChapter = 0 to eItem = 6.
''' </summary>
Public Enum eRecord
  eChapter
  eCharacter
  eScene
  eDesc
  eNote
  eLocation
  eItem
End Enum
