' An empty class: it has no members.
Public Class clsMath
End Class
