Imports LibLorbeto
Imports LibLorbeto.Updater

Public Class UpdaterTests

	<Theory>
	<InlineData("1.2.40", "1.2.39", True)>
	<InlineData("1.2.40", "1.2.40", False)>
	<InlineData("1.10.0", "1.9.99", True)>
	<InlineData("1.2.39", "1.2.40", False)>
	Public Sub UpdateCheckTellsNewerFromSame(Latest As String, Current As String, Expected As Boolean)
		Dim Folder As String = Directory.CreateTempSubdirectory().FullName
		Directory.CreateDirectory(Path.Combine(Folder, "versions"))
		File.WriteAllText(Path.Combine(Folder, "versions", "App_current.txt"), Latest & vbLf)
		Using S As New UpdateServer.Server(Folder)
			Dim U As New clsUpdater()
			Assert.Equal(Expected, U.NewVersionAvailable(True, S.BaseURL & "versions/App_current.txt", "", "App.pkg", Folder, Current, "App"))
		End Using
	End Sub

	<Fact>
	Public Sub UpdateCheckFailsQuietlyWithoutVersionFile()
		Using S As New UpdateServer.Server(Directory.CreateTempSubdirectory().FullName)
			Dim U As New clsUpdater()
			Assert.False(U.NewVersionAvailable(True, S.BaseURL & "versions/App_current.txt", "", "App.pkg", "", "1.0.0", "App"))
			Assert.Equal("", U.ReadVersionInfo(S.BaseURL & "versions/App_details.txt"))
		End Using
	End Sub

	<Theory>
	<InlineData("Jane Writer", "ABCD-1234-EFGH")>
	Public Sub PassedRegRefusesEveryCode(Name As String, Serial As String)
		Dim R As New clsReg()
		Assert.False(R.PassedReg("YW", Name, Serial))
		Assert.False(R.IsTrial)
	End Sub

	<Theory>
	<InlineData("")>
	<InlineData("Jane Wríter – ünicode")>
	Public Sub EncryptDecryptAreInverse(Text As String)
		Dim strStored As String = New clsEncrypt().EncryptThenWrapW(Text)
		Assert.True(Text.Length = 0 OrElse strStored <> Text)
		Assert.Equal(Text, New clsDecrypt().DecryptWithUnwrapW(strStored))
	End Sub

	<Fact>
	Public Sub DecryptOfGarbageGivesEmpty()
		Assert.Equal("", New clsDecrypt().DecryptWithUnwrapW("not stored by clsEncrypt"))
	End Sub

End Class
