Imports System.Reflection
Imports System.Security.Cryptography

Public Class clsDecrypt

	Public Function DecryptWithUnwrapW(Text As String) As String
		If String.IsNullOrEmpty(Text) Then Return ""
		Try
			Using A As Aes = clsEncrypt.AppAes()
				' Uses the key and IV from clsEncrypt.AppAes, so only text written by
				' EncryptThenWrapW comes back; the decrypted bytes are read as UTF-8.
				Return Encoding.UTF8.GetString(A.DecryptCbc(Convert.FromBase64String(Text), A.IV))
			End Using
		Catch ex As Exception
			Globals.modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod())
			Return ""
		End Try
	End Function

End Class
