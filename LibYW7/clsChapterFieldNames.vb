''' <summary>
''' Holds two chapter field names as public strings, each equal to its own member name.
''' </summary>
Public Class clsChapterFieldNames
    Public SuppressChapterTitle As String = "SuppressChapterTitle"
    Public SuppressChapterBreak As String = "SuppressChapterBreak"
End Class
