Imports System.Text
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.SJFile

Public Class CoreTests
	Implements IDisposable

	Private ReadOnly sDir As String = Path.Combine(Path.GetTempPath(), "core" & Guid.NewGuid().ToString("N"))

	Public Sub New()
		Directory.CreateDirectory(sDir)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Directory.Delete(sDir, True)
	End Sub

	<Fact>
	Public Sub Settings_SaveAndLoad_RoundTripsEveryTypeAndFallsBackToDefaults()
		Dim f = Path.Combine(sDir, "app.ini")
		Dim s As New clsSettings
		s.sSet("Blurb", "Line one" & vbCrLf & "C:\path = x")
		s.sSet("Flag", True)
		s.sSet("Width", 1200)
		s.sSet("Size", 14.5F)
		s.sSet("PubDate", #2024-03-05 10:20:30#)
		Assert.True(s.SaveSettings(f))

		Dim r As New clsSettings
		Assert.True(r.LoadSettings(f))
		Assert.Equal(f, r.CurrentSettingsFile)
		Assert.Equal("Line one" & vbCrLf & "C:\path = x", r.sGet("Blurb", ""))
		Assert.True(r.sGet("flag", False))
		Assert.Equal(1200, r.sGet("Width", 790))
		Assert.Equal(14.5F, r.sGet("Size", 10.0F))
		Assert.Equal(#2024-03-05 10:20:30#, r.sGet("PubDate", Date.MinValue))
		Assert.Equal(790, r.sGet("Missing", 790))
		Assert.Equal(5, r.sGet("Blurb", 5))
		Assert.False(r.LoadSettings(Path.Combine(sDir, "none.ini")))
		Assert.Equal("dflt", r.sGet("Blurb", "dflt"))
	End Sub

	<Fact>
	Public Sub File_ForcedWriters_UseTheEncodingTheirNameSays()
		Dim c As New clsFile, f = Path.Combine(sDir, "a.txt"), t As String = ""
		Assert.True(c.WriteUnicodeForced(f, "café"))
		Assert.Equal(New Byte() {&HEF, &HBB, &HBF}, File.ReadAllBytes(f).Take(3).ToArray())
		Assert.True(c.ReadUnicodeForced(f, t))
		Assert.Equal("café", t)
		Assert.True(c.WriteAsciiForced(f, "café"))
		Assert.Equal("caf?", File.ReadAllText(f))
		Assert.True(c.WriteTextFile(f, "café", False))
		Assert.Equal(Encoding.UTF8.GetBytes("café"), File.ReadAllBytes(f))
	End Sub

	<Theory>
	<InlineData("EFBBBF" & "636166C3A9")>
	<InlineData("FFFE" & "630061006600E900")>
	<InlineData("FEFF" & "00630061006600E9")>
	<InlineData("636166C3A9")>
	<InlineData("636166E9")>
	Public Sub File_ReadTextAuto_DetectsByteOrderMarkElseUtf8ElseLatin1(Hex As String)
		Dim f = Path.Combine(sDir, "b.txt"), t As String = ""
		File.WriteAllBytes(f, Convert.FromHexString(Hex))
		Assert.True(New clsFile().ReadTextAuto(f, t, True))
		Assert.Equal("café", t)
	End Sub

	<Fact>
	Public Sub File_Failures_ReturnFalseWithoutThrowing()
		Dim c As New clsFile, t As String = "kept"
		Assert.False(c.ReadTextAuto(Path.Combine(sDir, "missing.txt"), t))
		Assert.Equal("kept", t)
		Assert.False(c.WriteTextFile(Path.Combine(sDir, "no", "dir.txt"), "x", False))
		Assert.False(c.WriteUnicodeForced(Path.Combine(sDir, "no", "dir.txt"), "x"))
		Assert.True(c.EraseFile(Path.Combine(sDir, "missing.txt")))
	End Sub

	<Fact>
	Public Sub File_NameHelpersAndListings()
		Dim c As New clsFile
		Assert.Equal("RTF_00001.rtf", c.FileOnly("proj\RTF5\RTF_00001.rtf"))
		Assert.Equal("rtf", c.ExtOnly("/a/b.c/RTF_00001.rtf"))
		Assert.Equal("/a/b.c/name", c.FileWithoutExt("/a/b.c/name.yw7"))
		Assert.Equal("/a/b.c/name", c.FileWithoutExt("/a/b.c/name"))
		Assert.Equal("/a/b", c.PathOnly("/a/b/x.yw7"))
		Assert.Equal("My\ Book\ \[1\]", c.EscapeUnixFile("My Book [1]"))
		File.WriteAllText(Path.Combine(sDir, "RTF_00002.RTF"), "")
		File.WriteAllText(Path.Combine(sDir, "RTF_00001.rtf"), "")
		File.WriteAllText(Path.Combine(sDir, "other.txt"), "")
		Dim col As New clsCollection(Of String)
		c.FillFiles(sDir, "*.RTF", col)
		Assert.Equal({"RTF_00001.rtf", "RTF_00002.RTF"}, col.ToArray())
	End Sub

	<Fact>
	Public Sub File_RunFile_PrintsWhatItWouldOpen()
		Dim sw As New StringWriter, Old = Console.Out
		Console.SetOut(sw)
		Try
			Dim c As New clsFile
			c.RunFile("/tmp/Export/book.rtf")
			c.RunFile("/usr/bin/open", "/tmp/Project", "-R")
		Finally
			Console.SetOut(Old)
		End Try
		Assert.Contains("open: /tmp/Export/book.rtf", sw.ToString())
		Assert.Contains("open: -R /tmp/Project", sw.ToString())
	End Sub

	<Fact>
	Public Sub Log_PendingEntriesWaitForTheFolderThenReachTheFile()
		Dim l As New clsLog, f = Path.Combine(sDir, "data", "Log.txt")
		l.OverrideLogFilename(f)
		l.LogEvent("Program Startup", True)
		l.AddAction(New InvalidOperationException("boom"), Reflection.MethodBase.GetCurrentMethod())
		Assert.False(File.Exists(f))
		Directory.CreateDirectory(Path.GetDirectoryName(f))
		l.WriteActionsToLog()
		l.WriteActionsToLog()
		Dim s = File.ReadAllText(f)
		Assert.Single(s.Split("Program Startup").Skip(1))
		Assert.Contains("Log_PendingEntriesWaitForTheFolderThenReachTheFile: boom", s)
		Assert.Contains("boom", l.EntireLog(vbCrLf))
	End Sub

	<Theory>
	<InlineData("Hi there.", False, 2)>
	<InlineData("One - two * * * three", False, 3)>
	<InlineData("[b]Bold[/b] and [i]it[/i]" & vbCrLf & "[h1]Head[/h1] /* a note */ end", True, 5)>
	<InlineData("", True, 0)>
	Public Sub Text_Wordcount_CountsWordsNotMarkup(Text As String, Markup As Boolean, Expected As Integer)
		Assert.Equal(Expected, New clsText().Wordcount(Text, Markup))
	End Sub

	<Fact>
	Public Sub Text_ImportAndExportHelpers()
		Dim t As New clsText
		Assert.Equal({"Intro ", " One" & vbLf & "a ", " Two"}, t.Split("Intro CHAPTER One" & vbLf & "a chapter Two", "Chapter", True))
		Assert.Equal("``hi'' and ``yo''", t.ReplaceAlternatingMarkers("""hi"" and ""yo""", CompatStd.Chr(34), "``", "''"))
		Assert.Equal(2, t.CountStringInString("[B]x[/b][b]", "[b]", CompatStd.CompareMethod.Text))
		Assert.True(t.StringsEqual(" Anna ", "anna"))
		Assert.Equal("Text", t.RemoveCRLFFromEndF("Text" & vbCrLf & vbCrLf))
	End Sub

	<Fact>
	Public Sub CompatStd_DiffersFromRuntimeWhereCallersNeedIt()
		Assert.Equal(3, CompatStd.Split("a::b", ":", False).Length)
		Assert.Equal({"a", "b"}, CompatStd.Split("a::b", ":", True))
		Assert.Equal("3;7", CompatStd.Join({"3", "", "7"}, ";", True))
		Assert.Equal("3;;7", CompatStd.Join({"3", "", "7"}, ";"))
		Assert.Equal("00012.rtf", CompatStd.Replace("rtf_00012.rtf", "RTF_", "", -1, -1, CompatStd.CompareMethod.Text))
		Assert.Equal("rtf_00012.rtf", CompatStd.Replace("rtf_00012.rtf", "RTF_", ""))
		Assert.Equal("", CompatStd.Replace("", "a", "b"))
		Assert.Equal(12.0, CompatStd.Val("00012.rtf"))
		Assert.Equal(4, CompatStd.InStr("abcD", "d", CompatStd.CompareMethod.Text))
		Assert.Equal(0, CompatStd.InStr(2, "abc", "a"))
		Assert.Equal("cde", CompatStd.Mid("abcde", 3))
		Assert.Equal("(25.00%)", "(" & CompatStd.Format(0.25, "0.00%") & ")")
	End Sub
End Class
