Imports LibLorbeto
Imports LibLorbeto.Updater

Public Class UpdaterTests

	<Theory>
	<InlineData("1.2.40", "1.2.39", True)>
	<InlineData("1.2.40", "1.2.40", False)>
	<InlineData("1.10.0", "1.9.99", True)>
	<InlineData("1.2.39", "1.2.40", False)>
	Public Sub UpdateCheckTellsNewerFromSame(Latest As String, Current As String, Expected As Boolean)
		' A fresh folder holds the version file that the local server serves. The trailing LF
		' checks that the line end does not spoil the comparison.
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
			' When the server has no such file, both calls return an empty answer instead of
			' throwing.
			Assert.False(U.NewVersionAvailable(True, S.BaseURL & "versions/App_current.txt", "", "App.pkg", "", "1.0.0", "App"))
			Assert.Equal("", U.ReadVersionInfo(S.BaseURL & "versions/App_details.txt"))
		End Using
	End Sub

End Class
