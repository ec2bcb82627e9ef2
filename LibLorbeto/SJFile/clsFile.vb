Imports System.Diagnostics
Imports System.Reflection
Imports LibLorbeto.Globals

Namespace SJFile

' File helpers. Readers and writers return True on success and never throw; the ByRef readers
' fill Text only when they succeed. Encodings: *UnicodeForced = UTF-8 with a byte-order mark,
' *AsciiForced = ASCII, WriteTextFile/AppendToTextFile = UTF-8 without a mark, and the other
' readers detect the encoding from the byte-order mark (UTF-8 without one, Latin-1 when the
' bytes are not valid UTF-8).
Public Class clsFile
	Private Shared ReadOnly UTF8Bom As New UTF8Encoding(True)
	Private Shared ReadOnly UTF8NoBom As New UTF8Encoding(False)

	Private Function WriteText(Filename As String, Text As String, Enc As Encoding) As Boolean
		Try
			File.WriteAllText(Filename, If(Text, ""), Enc)
			Return True
		Catch ex As Exception
			cLog.AddAction(ex, MethodBase.GetCurrentMethod())
			Return False
		End Try
	End Function

	Private Function ReadText(Filename As String, ByRef Text As String, Enc As Encoding) As Boolean
		Try
			If Enc Is Nothing Then
				Text = DecodeAuto(File.ReadAllBytes(Filename))
			Else
				Using R As New StreamReader(Filename, Enc, True)
					Text = R.ReadToEnd()
				End Using
			End If
			Return True
		Catch ex As Exception
			cLog.AddAction(ex, MethodBase.GetCurrentMethod())
			Return False
		End Try
	End Function

	Private Shared Function DecodeAuto(B() As Byte) As String
		If B.Length >= 3 AndAlso B(0) = &HEF AndAlso B(1) = &HBB AndAlso B(2) = &HBF Then Return Encoding.UTF8.GetString(B, 3, B.Length - 3)
		If B.Length >= 2 AndAlso B(0) = &HFF AndAlso B(1) = &HFE Then Return Encoding.Unicode.GetString(B, 2, B.Length - 2)
		If B.Length >= 2 AndAlso B(0) = &HFE AndAlso B(1) = &HFF Then Return Encoding.BigEndianUnicode.GetString(B, 2, B.Length - 2)
		Try
			Return New UTF8Encoding(False, True).GetString(B)
		Catch ex As DecoderFallbackException
			Return Encoding.Latin1.GetString(B)
		End Try
	End Function

	Public Function WriteTextFile(Filename As String, Text As String, Optional ShowErrors As Boolean = False) As Boolean
		Return WriteText(Filename, Text, UTF8NoBom)
	End Function

	Public Function WriteUnicodeForced(Filename As String, Text As String) As Boolean
		Return WriteText(Filename, Text, UTF8Bom)
	End Function

	Public Function WriteAsciiForced(Filename As String, Text As String) As Boolean
		Return WriteText(Filename, Text, Encoding.ASCII)
	End Function

	Public Function AppendToTextFile(Filename As String, Text As String, Optional ShowErrors As Boolean = False) As Boolean
		Try
			File.AppendAllText(Filename, If(Text, ""), UTF8NoBom)
			Return True
		Catch ex As Exception
			cLog.AddAction(ex, MethodBase.GetCurrentMethod())
			Return False
		End Try
	End Function

	Public Function ReadTextAuto(Filename As String, ByRef Text As String, Optional ShowErrors As Boolean = False) As Boolean
		Return ReadText(Filename, Text, Nothing)
	End Function

	Public Function ReadTextFile(Filename As String, ByRef Text As String, Optional ShowErrors As Boolean = False) As Boolean
		Return ReadText(Filename, Text, Nothing)
	End Function

	Public Function LoadTextFile(Filename As String, ByRef Text As String, Optional ShowErrors As Boolean = False) As Boolean
		Return ReadText(Filename, Text, Nothing)
	End Function

	Public Function ReadUnicodeForced(Filename As String, ByRef Text As String) As Boolean
		Return ReadText(Filename, Text, Encoding.UTF8)
	End Function

	Public Function ReadUnicodeForcedF(Filename As String) As String
		Dim S As String = ""
		ReadUnicodeForced(Filename, S)
		Return S
	End Function

	Public Function ReadAsciiForced(Filename As String, ByRef Text As String) As Boolean
		Return ReadText(Filename, Text, Encoding.ASCII)
	End Function

	Public Function ReadAsciiForcedF(Filename As String) As String
		Dim S As String = ""
		ReadAsciiForced(Filename, S)
		Return S
	End Function

	Public Function FileExists(Filename As String) As Boolean
		Return File.Exists(Filename)
	End Function

	Public Function FolderExists(Folder As String) As Boolean
		Return Directory.Exists(Folder)
	End Function

	' True when nobody else holds the file open (or it does not exist).
	Public Function FileIsClosed(Filename As String) As Boolean
		If Not File.Exists(Filename) Then Return True
		Try
			Using F As New FileStream(Filename, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
			End Using
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Public Function FileDate(Filename As String) As Date
		Return File.GetLastWriteTime(Filename)
	End Function

	Public Function Filesize(Filename As String) As Long
		Return If(File.Exists(Filename), New FileInfo(Filename).Length, 0)
	End Function

	' True when the file is gone afterwards (a missing file counts as erased).
	Public Function EraseFile(Filename As String) As Boolean
		Try
			If File.Exists(Filename) Then
				' Unix would delete a file another holds open; an exclusive open refuses first, as the callers expect.
				Using New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.None)
				End Using
				File.Delete(Filename)
			End If
			Return True
		Catch ex As Exception
			cLog.AddAction(ex, MethodBase.GetCurrentMethod())
			Return False
		End Try
	End Function

	Public Function CopyFile(Source As String, Dest As String) As Boolean
		Try
			File.Copy(Source, Dest, True)
			Return True
		Catch ex As Exception
			cLog.AddAction(ex, MethodBase.GetCurrentMethod())
			Return False
		End Try
	End Function

	Public Function MoveFile(Source As String, Dest As String) As Boolean
		Try
			File.Move(Source, Dest, True)
			Return True
		Catch ex As Exception
			cLog.AddAction(ex, MethodBase.GetCurrentMethod())
			Return False
		End Try
	End Function

	Public Sub MkMissingDir(Folder As String)
		Try
			If Not Directory.Exists(Folder) Then Directory.CreateDirectory(Folder)
		Catch ex As Exception
			cLog.AddAction(ex, MethodBase.GetCurrentMethod())
		End Try
	End Sub

	' Both / and \ count as separators, so include paths written on Windows work here.
	Public Function ConvertSlashes(Path As String) As String
		Return If(Path, "").Replace("\"c, IO.Path.DirectorySeparatorChar).Replace("/"c, IO.Path.DirectorySeparatorChar)
	End Function

	Public Function FileOnly(Path As String) As String
		Return IO.Path.GetFileName(ConvertSlashes(Path))
	End Function

	Public Function PathOnly(Path As String) As String
		Return If(IO.Path.GetDirectoryName(ConvertSlashes(Path)), "")
	End Function

	' Extension without its dot ("rtf").
	Public Function ExtOnly(Path As String) As String
		Return IO.Path.GetExtension(FileOnly(Path)).TrimStart("."c)
	End Function

	' The path (or name) without the extension and its dot.
	Public Function FileWithoutExt(Path As String) As String
		Dim Dot As Integer = If(Path, "").LastIndexOf("."c)
		If Dot < 0 OrElse Dot < Path.LastIndexOfAny({"/"c, "\"c}) Then Return If(Path, "")
		Return Path.Substring(0, Dot)
	End Function

	Public Function StripBadFileChar(Name As String) As String
		Dim Bad As String = "\/:*?""<>|"
		Return New String(If(Name, "").Where(Function(c) Bad.IndexOf(c) < 0 AndAlso Not Char.IsControl(c)).ToArray())
	End Function

	' Makes a name usable as a file name, in place.
	Public Sub CleanString(ByRef Text As String)
		Text = StripBadFileChar(Text).Trim()
	End Sub

	' Backslash-escapes the characters a Unix shell would treat specially.
	Public Function EscapeUnixFile(Path As String) As String
		Dim sb As New StringBuilder
		For Each c As Char In If(Path, "")
			If " '""()[]{}&;$`!*?<>|#~\".IndexOf(c) >= 0 Then sb.Append("\"c)
			sb.Append(c)
		Next
		Return sb.ToString()
	End Function

	' Full paths of the files in Folder matching Pattern (case-insensitive), sorted.
	Public Function FilesInFolder(Folder As String, Recurse As Boolean, Pattern As String) As String()
		Try
			If Not Directory.Exists(Folder) Then Return New String() {}
			Dim Opts As New EnumerationOptions With {.MatchCasing = MatchCasing.CaseInsensitive, .RecurseSubdirectories = Recurse}
			Dim Files() As String = Directory.GetFiles(Folder, Pattern, Opts)
			Array.Sort(Files, StringComparer.Ordinal)
			Return Files
		Catch ex As Exception
			cLog.AddAction(ex, MethodBase.GetCurrentMethod())
			Return New String() {}
		End Try
	End Function

	' Adds the names (without folder) of the files in Folder matching Pattern.
	Public Sub FillFiles(Folder As String, Pattern As String, ByRef Files As clsCollection(Of String))
		For Each F As String In FilesInFolder(Folder, False, Pattern)
			Files.Add(FileOnly(F))
		Next
	End Sub

	' Opening a file or folder with its application is recorded and printed, not performed.
	Public Sub RunFile(Target As String)
		cLog.AddAction("open: " & Target)
		Console.WriteLine("open: " & Target)
	End Sub

	' Runs Program with Options and Target as its arguments, in Target when that is a folder
	' (RunFile("/bin/sh", DataFolder, Script)). The opener ("open", as in RunFile(open, path, "-R"))
	' is recorded and printed instead. Output goes to the log; nothing waits for the program.
	Public Sub RunFile(Program As String, Target As String, Options As String)
		Try
			If IO.Path.GetFileName(Program) = "open" Then
				RunFile(LTrim(Options & " " & Target))
				Exit Sub
			End If
			Dim PSI As New ProcessStartInfo(Program) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
			If Options <> "" Then PSI.ArgumentList.Add(Options)
			If Target <> "" Then PSI.ArgumentList.Add(Target)
			If Directory.Exists(Target) Then PSI.WorkingDirectory = Target
			cLog.AddAction("Running " & Program & " " & Options & " " & Target)
			Dim P As New Process With {.StartInfo = PSI}
			AddHandler P.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then cLog.AddAction(e.Data)
			AddHandler P.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then cLog.AddAction(e.Data)
			P.Start()
			P.BeginOutputReadLine()
			P.BeginErrorReadLine()
		Catch ex As Exception
			cLog.AddAction(ex, MethodBase.GetCurrentMethod())
		End Try
	End Sub
End Class

End Namespace
