Imports System.Reflection

' The application log: entries are kept in memory and the pending ones are appended to the log
' file by WriteActionsToLog. Logging never throws into its callers (it runs inside Catch blocks).
Public Class clsLog
	Private mvarLogFilename As String = Path.Combine(Path.GetTempPath(), "LibLorbeto_Log.txt")
	Private colEntries As New List(Of String)
	Private colPending As New List(Of String)
	Private ReadOnly objLock As New Object

	Public ReadOnly Property CurrentLogFilename As String
		Get
			Return mvarLogFilename
		End Get
	End Property

	Public Sub OverrideLogFilename(Filename As String)
		mvarLogFilename = Filename
	End Sub

	Private Sub AddEntry(Message As String, Optional WriteNow As Boolean = False)
		Dim Entry As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & Message
		SyncLock objLock
			colEntries.Add(Entry)
			colPending.Add(Entry)
		End SyncLock
		If WriteNow Then WriteActionsToLog()
	End Sub

	Private Shared Function MethodName(Method As MethodBase) As String
		If Method Is Nothing Then Return ""
		Return If(Method.DeclaringType Is Nothing, "", Method.DeclaringType.Name & ".") & Method.Name
	End Function

	Public Sub Add(Message As String)
		AddEntry(Message)
	End Sub

	Public Sub AddAction(Message As String)
		AddEntry(Message)
	End Sub

	' True writes the log file at once.
	Public Sub AddAction(Message As String, WriteNow As Boolean)
		AddEntry(Message, WriteNow)
	End Sub

	Public Sub AddAction(Message As String, Method As MethodBase)
		AddEntry(MethodName(Method) & ": " & Message)
	End Sub

	Public Sub AddAction(Ex As Exception)
		AddAction(Ex, Nothing)
	End Sub

	Public Sub AddAction(Ex As Exception, Method As MethodBase)
		AddEntry("Error in " & MethodName(Method) & ": " & Ex.Message & If(Ex.StackTrace Is Nothing, "", vbCrLf & Ex.StackTrace))
	End Sub

	Public Sub AddError(Message As String, Optional Method As MethodBase = Nothing)
		AddEntry("Error in " & MethodName(Method) & ": " & Message)
	End Sub

	' True writes the log file at once.
	Public Sub LogEvent(Message As String, WriteNow As Boolean)
		AddEntry(Message, WriteNow)
	End Sub

	' Appends the pending entries to the log file. If the file cannot be written (for instance its
	' folder does not exist yet) they stay pending for the next call.
	Public Sub WriteActionsToLog()
		SyncLock objLock
			If colPending.Count = 0 Then Exit Sub
			Try
				File.AppendAllText(mvarLogFilename, String.Join(vbCrLf, colPending) & vbCrLf)
				colPending.Clear()
			Catch ex As Exception
			End Try
		End SyncLock
	End Sub

	Public Function EntireLog(Separator As String) As String
		SyncLock objLock
			Return String.Join(Separator, colEntries)
		End SyncLock
	End Function
End Class
