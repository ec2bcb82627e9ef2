Imports System.IO.Compression
Imports LibLorbeto.Globals

Public Class clsZipFile

	''' <summary>
	''' Adds Filename to the archive ZipFile (created when missing), stored under its path relative to
	''' BaseFolder; an entry of the same name is replaced. True on success.
	''' </summary>
	Public Function Zip(ZipFile As String, Filename As String, BaseFolder As String) As Boolean
		Try
			Dim sEntry As String = Path.GetRelativePath(BaseFolder, Filename).Replace("\"c, "/"c)
			Using fs As New FileStream(ZipFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
				Using arc As New ZipArchive(fs, ZipArchiveMode.Update)
					Dim oldEntry = arc.GetEntry(sEntry)
					If oldEntry IsNot Nothing Then oldEntry.Delete()
					arc.CreateEntryFromFile(Filename, sEntry)
				End Using
			End Using
			Return True
		Catch ex As Exception
			cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod())
			Return False
		End Try
	End Function

End Class
