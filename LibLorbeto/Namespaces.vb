' Namespaces that hold no public type. C# `using` needs a namespace to hold a type, so each gets an
' empty internal marker.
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
