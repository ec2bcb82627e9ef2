' Constants for field, status and notify limits, a not-found marker, and recognised yWriter file
' extensions.
Namespace YW7Const
Public Module modYW7Const
    Public Const NOT_FOUND As Integer = -1

    Public Const MAX_FIELD_SCORE As Integer = 10
    Public Const MAX_FIELD_COUNT As Integer = 4

    Public Const MAXSTATUSNAMES As Integer = 5
    Public Const MAXNOTIFY As Integer = 4

    Public yWriterFileTypes() As String = {"yw6", "yw7", "yw5"}
End Module
End Namespace
