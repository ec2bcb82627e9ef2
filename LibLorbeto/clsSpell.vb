Namespace SJSpell

''' <summary>
''' An empty class in the SJSpell namespace with no members.
''' </summary>
Public Class clsSpell
End Class

End Namespace
