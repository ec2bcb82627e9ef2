Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Compat

' A class rather than a module, so that Title and IsWindows are not promoted into every file
' that imports LibLorbeto.Compat.
Public NotInheritable Class App
	Private Shared mvarTitle As String

	' The title of the entry assembly (else of this library), or its name when it has no title.
	Public Shared ReadOnly Property Title As String
		Get
			If mvarTitle Is Nothing Then
				Dim A As Assembly = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly())
				Dim T As AssemblyTitleAttribute = A.GetCustomAttribute(Of AssemblyTitleAttribute)()
				mvarTitle = If(T IsNot Nothing AndAlso T.Title <> "", T.Title, A.GetName().Name)
			End If
			Return mvarTitle
		End Get
	End Property

	Public Shared ReadOnly Property IsWindows As Boolean
		Get
			Return RuntimeInformation.IsOSPlatform(OSPlatform.Windows)
		End Get
	End Property
End Class

End Namespace
