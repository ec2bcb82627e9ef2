Namespace Globals

' The shared instances, created here once and never replaced, so a copy of one taken at any time
' stays the same object.
Public Module modGlobals
	Public cLog As New clsLog
	Public cXML As New XMLClasses.clsXml
	Public cFile As New SJFile.clsFile
	Public cSettings As New clsSettings
	Public cText As New clsText
	Public cLang As New clsLang
	Public cRTF As New clsRTF
	Public cHTML As New clsHTML
	Public cDecrypt As New clsDecrypt
	Public cEncrypt As New clsEncrypt
	Public cSpell As New SJSpell.clsSpell
	Public cReg As New clsReg
	Public Const IgnoreCase As StringComparison = StringComparison.OrdinalIgnoreCase
End Module

End Namespace
