' Held by 001 as cMath; no member of it is called.
Public Class clsMath
End Class
