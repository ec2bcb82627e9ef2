Imports System.Net.Http
Imports System.Reflection
Imports System.Threading.Tasks

Namespace Updater

Public Class clsInternet
	''' <summary>
	''' One client is shared by every instance and reused across requests; each request gives up
	''' after 30 seconds.
	''' </summary>
	Private Shared ReadOnly mvarClient As New HttpClient With {.Timeout = TimeSpan.FromSeconds(30)}

	Public Event Progress(Message As String, State As InternetState)

	Public Function ReadText(URL As String) As String
		Try
			' Blocks the calling thread until the body arrives; a timeout or a non-success status
			' throws and ends in the Catch.
			Return mvarClient.GetStringAsync(URL).GetAwaiter().GetResult()
		Catch ex As Exception
			Globals.modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod())
			RaiseEvent Progress("Could not read " & URL & ": " & ex.Message, InternetState.Failed)
			' Callers get "" on failure, never Nothing.
			Return ""
		End Try
	End Function

	Public Async Function DownloadFileAsync(URL As String, LocalFilename As String) As Task(Of Boolean)
		Try
			RaiseEvent Progress("Downloading " & URL, InternetState.Busy)
			Dim bData As Byte() = Await mvarClient.GetByteArrayAsync(URL)
			' The body is held in memory and written only once it has fully arrived, so a failed
			' request writes no file.
			File.WriteAllBytes(LocalFilename, bData)
			RaiseEvent Progress("Downloaded " & LocalFilename, InternetState.Done)
			Return True
		Catch ex As Exception
			Globals.modGlobals.cLog.AddAction(ex, MethodBase.GetCurrentMethod())
			RaiseEvent Progress("Download failed: " & ex.Message, InternetState.Failed)
			Return False
		End Try
	End Function

End Class

End Namespace
