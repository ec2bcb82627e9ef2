Imports System.IO.Compression
Imports LibLorbeto.Globals

''' <summary>
''' Zip archives for backups: single files added to an archive, or a list of queued files
''' (Setup, ZipFilename, AddSingleFile, AddMatchingFiles) written at once by MakeZipFile.
''' </summary>
Public Class clsZip
	Private mvarFiles As New List(Of KeyValuePair(Of String, String))
	Public Property ZipFilename As String = ""

	''' <summary>Adds one file to an existing or new archive; True on success.</summary>
	Public Function AddFileToZip(ZipFile As String, Filename As String) As Boolean
		Return New clsZipFile().Zip(ZipFile, Filename, Path.GetDirectoryName(Path.GetFullPath(Filename)))
	End Function

	''' <summary>Creates (or overwrites) the archive ZipFile holding only Filename; True on success.</summary>
	Public Function Zip(ZipFile As String, Filename As String) As Boolean
		Dim colFiles As New List(Of KeyValuePair(Of String, String))
		colFiles.Add(New KeyValuePair(Of String, String)(Path.GetFileName(Filename), Filename))
		Return WriteZip(ZipFile, colFiles) = 0
	End Function

	Public Sub Setup()
		mvarFiles.Clear()
		ZipFilename = ""
	End Sub

	''' <summary>Queues one file, stored under its file name.</summary>
	Public Sub AddSingleFile(Filename As String)
		QueueFile(Path.GetFileName(Filename), Filename)
	End Sub

	''' <summary>Queues the files of Folder matching the ';'-separated Patterns, stored relative to Folder.</summary>
	Public Sub AddMatchingFiles(Folder As String, Patterns As String, Recurse As Boolean)
		Try
			If Not Directory.Exists(Folder) Then Exit Sub
			Dim opt = If(Recurse, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
			For Each sPattern In Patterns.Split(";"c, StringSplitOptions.RemoveEmptyEntries)
				For Each sFile In Directory.GetFiles(Folder, sPattern.Trim, opt)
					QueueFile(Path.GetRelativePath(Folder, sFile).Replace("\"c, "/"c), sFile)
				Next
			Next
		Catch ex As Exception
			cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod())
		End Try
	End Sub

	Private Sub QueueFile(EntryName As String, Filename As String)
		If mvarFiles.Exists(Function(kv) kv.Key = EntryName) Then Exit Sub
		mvarFiles.Add(New KeyValuePair(Of String, String)(EntryName, Filename))
	End Sub

	''' <summary>Writes the queued files to ZipFilename (replacing it). Returns 0 on success, 1 on failure.</summary>
	Public Function MakeZipFile() As Integer
		Return WriteZip(ZipFilename, mvarFiles)
	End Function

	Private Function WriteZip(Target As String, Files As List(Of KeyValuePair(Of String, String))) As Integer
		Try
			Using fs As New FileStream(Target, FileMode.Create, FileAccess.Write, FileShare.None)
				Using arc As New ZipArchive(fs, ZipArchiveMode.Create)
					For Each kv In Files
						If File.Exists(kv.Value) Then
							arc.CreateEntryFromFile(kv.Value, kv.Key)
						Else
							cLog.AddAction("Zip: file not found, skipped: " & kv.Value)
						End If
					Next
				End Using
			End Using
			Return 0
		Catch ex As Exception
			cLog.AddAction(ex, Reflection.MethodBase.GetCurrentMethod())
			Return 1
		End Try
	End Function

End Class
