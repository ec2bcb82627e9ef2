Imports System.Security.Cryptography

Public Class clsEncrypt

	' The key ships inside the program, so this only keeps stored values from being read at a glance.
	Friend Shared Function AppAes() As Aes
		Dim A As Aes = Aes.Create()
		A.Key = SHA256.HashData(Encoding.UTF8.GetBytes("LibLorbeto settings key"))
		A.IV = MD5.HashData(A.Key)
		Return A
	End Function

	Public Function EncryptThenWrapW(Text As String) As String
		If String.IsNullOrEmpty(Text) Then Return ""
		Using A As Aes = AppAes()
			Return Convert.ToBase64String(A.EncryptCbc(Encoding.UTF8.GetBytes(Text), A.IV))
		End Using
	End Function

End Class
