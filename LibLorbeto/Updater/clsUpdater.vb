Imports System.Reflection

Namespace Updater

Public Class clsUpdater
	''' <summary>
	''' WithEvents lets cInternet_Progress relay every message cInternet raises.
	''' </summary>
	Private WithEvents cInternet As New clsInternet

	Public Event BringFormToFront()
	Public Event DownloadedFile()
	Public Event Progress(Message As String, IsError As Boolean)
	Public Event ShowOnLatest(Message As String)
	Public Event ShowOnStatus(Message As String, IsImportant As Boolean)

	' Reads the first line of the version file at VersionURL and tells whether it is newer than CurrentVersion ("x.y.build").
	Public Function NewVersionAvailable(SuppressForm As Boolean, VersionURL As String, DetailsURL As String, UpdateFilename As String, SaveToFolder As String, CurrentVersion As String, AppName As String) As Boolean
		Try
			' ReadText returns "" on any failure, so an unreachable URL lands in this empty branch
			' rather than the Catch.
			Dim strLatest As String = ReadVersionInfo(VersionURL).Trim()
			If strLatest.Length = 0 Then
				RaiseEvent ShowOnStatus("Could not check for a new version of " & AppName, False)
				Return False
			End If
			' Only the first line counts, and the Trim also drops the CR of a CRLF file: "2.1.40"
			' & vbCrLf & "notes" gives "2.1.40".
			strLatest = strLatest.Split(ControlChars.Lf)(0).Trim()
			RaiseEvent ShowOnLatest("Latest version: " & strLatest)
			If IsNewer(strLatest, CurrentVersion) Then
				RaiseEvent ShowOnStatus("A new version of " & AppName & " is available", True)
				' SuppressForm stops only BringFormToFront; the status events are still raised.
				If Not SuppressForm Then RaiseEvent BringFormToFront()
				Return True
			End If
			RaiseEvent ShowOnStatus("You are using the latest version of " & AppName, False)
			Return False
		Catch ex As Exception
			Globals.modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod())
			Return False
		End Try
	End Function

	Public Function ReadVersionInfo(URL As String) As String
		Return cInternet.ReadText(URL)
	End Function

	''' <summary>
	''' Async Sub, so callers cannot await it; a failed download raises only Progress, through
	''' cInternet_Progress, and never DownloadedFile.
	''' </summary>
	Public Async Sub StartDownloadAsync(URL As String, LocalFilename As String)
		Try
			RaiseEvent ShowOnStatus("Downloading " & Path.GetFileName(LocalFilename), False)
			If Await cInternet.DownloadFileAsync(URL, LocalFilename) Then
				RaiseEvent ShowOnStatus("Downloaded " & LocalFilename, True)
				RaiseEvent DownloadedFile()
			End If
		Catch ex As Exception
			Globals.modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod())
		End Try
	End Sub

	Private Sub cInternet_Progress(Message As String, State As InternetState) Handles cInternet.Progress
		' Folds the three InternetState values into a flag: only Failed is an error.
		RaiseEvent Progress(Message, State = InternetState.Failed)
	End Sub

	' Compares dotted numbers part by part; a missing part counts as 0.
	Private Function IsNewer(Latest As String, Current As String) As Boolean
		Dim L() As String = Latest.Split("."c)
		Dim C() As String = Current.Split("."c)
		For i As Integer = 0 To Math.Max(L.Length, C.Length) - 1
			' Val reads a part like "3b" as 3 and a non-numeric part as 0.
			Dim dL As Double = If(i < L.Length, Val(L(i)), 0)
			Dim dC As Double = If(i < C.Length, Val(C(i)), 0)
			' Parts compare as numbers, so IsNewer("2.10", "2.9") is True; "1.2" against "1.2.0"
			' runs to the end as equal.
			If dL <> dC Then Return dL > dC
		Next
		' Equal versions are not newer.
		Return False
	End Function

End Class

End Namespace
