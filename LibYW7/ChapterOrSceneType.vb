''' <summary>
''' Kinds of chapter or scene; SetSceneToParentType copies any type other than Normal from a chapter
''' onto its Normal scenes.
''' </summary>
Public Enum ChapterOrSceneType
    Unused = -1
    Normal = 0
    Note = 1
    Todo = 2
End Enum
