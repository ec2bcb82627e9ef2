''' <summary>
''' Holds one word with an integer count and an integer VPID.
''' </summary>
Public Structure HashRec
  Public VPID As Integer
  Public Word As String
  Public Count As Integer
End Structure
