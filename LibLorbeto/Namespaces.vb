' Namespaces that the parts import and that hold nothing they use. C# `using` needs a namespace to
' hold a type, so each gets an empty internal marker.
Namespace Crypto
	Friend Module modNamespace
	End Module
End Namespace

Namespace Settings
	Friend Module modNamespace
	End Module
End Namespace

Namespace Global.LibLorbetoReplace
	Friend Module modNamespace
	End Module
End Namespace
