''' <summary>
''' Declares a public class that has no members.
''' </summary>
Public Class clsImportYW2

End Class
