Imports System.IO.Compression
Imports LibLorbeto
Imports LibLorbeto.Globals

Public Class ReportZipTests
	Implements IDisposable

	''' <summary>
	''' Each test gets its own instance of this class, so each test gets its own folder under the
	''' temp path. The random suffix keeps parallel runs apart, and Dispose removes the folder with
	''' everything in it.
	''' </summary>
	Private ReadOnly sDir As String = Path.Combine(Path.GetTempPath(), "rz" & Guid.NewGuid().ToString("N"))

	Public Sub New()
		Directory.CreateDirectory(sDir)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Directory.Delete(sDir, True)
	End Sub

	''' <summary>
	''' The parent folders are created first, so a name with subfolders such as "p/sub/s.css" can be
	''' written directly. The function returns the full path for the caller to pass on.
	''' </summary>
	Private Function MakeFile(Name As String, Text As String) As String
		Dim f = Path.Combine(sDir, Name)
		Directory.CreateDirectory(Path.GetDirectoryName(f))
		File.WriteAllText(f, Text)
		Return f
	End Function

	''' <summary>
	''' The names are sorted so that the assertions do not depend on the order in which the zip code
	''' wrote its entries.
	''' </summary>
	Private Shared Function Entries(ZipFile As String) As String()
		Using arc = Compression.ZipFile.OpenRead(ZipFile)
			Return arc.Entries.Select(Function(e) e.FullName).OrderBy(Function(s) s).ToArray()
		End Using
	End Function

	<Fact>
	Public Sub Report_TableWidthFromReportWidthSetting_HalvedForNextTables_ContentHasNoPage()
		' The current width is saved here and put back in the Finally block, so a failed assertion
		' cannot leave 1200 behind for later tests. The value 790 is used only when the setting is
		' absent.
		Dim old = cSettings.sGet("ReportWidth", 790)
		Try
			cSettings.sSet("ReportWidth", 1200)
			Dim r As New clsReport("")
			r.OpenTable()
			' TableWidth now reads 1200 from the setting, so the next table gets 1200 / 2 = 600.
			' The second expected tag shows that extra attributes come after the width.
			r.SetTableWidth(r.TableWidth / 2)
			r.OpenTable("cellpadding=5")
			r.AddText("<p>scene</p>", False)
			Dim s = r.ReportContent
			Assert.Contains("<table border=0 width=1200>", s)
			Assert.Contains("<table border=0 width=600 cellpadding=5>", s)
			' ReportContent holds only the body markup, without a page wrapper.
			Assert.DoesNotContain("<html", s)
		Finally
			cSettings.sSet("ReportWidth", old)
		End Try
	End Sub

	<Fact>
	Public Sub FullBackup_QueuedAndMatchingFiles_ZippedAndExtract()
		Dim fProj = MakeFile("p/Book.yw7", "<YWRITER7/>")
		MakeFile("p/1.ybebk", "ebook")
		MakeFile("p/sub/s.css", "css")
		MakeFile("p/skip.txt", "no")
		Dim fSet = MakeFile("settings.xml", "set")
		Dim z As New clsZip
		z.Setup()
		z.ZipFilename = Path.Combine(sDir, "full.zip")
		z.AddSingleFile(fSet)
		' The patterns are separated by semicolons, and True also searches subfolders. skip.txt
		' matches neither pattern and is left out. Matches keep their path relative to the
		' searched folder, giving "sub/s.css", while single files go in at the root.
		z.AddMatchingFiles(Path.GetDirectoryName(fProj), "*.ybebk;*.css", True)
		z.AddSingleFile(fProj)

		' A return of 0 means the zip was written.
		Assert.Equal(0, z.MakeZipFile())
		Assert.Equal({"1.ybebk", "Book.yw7", "settings.xml", "sub/s.css"}, Entries(z.ZipFilename))
		Dim sOut = Path.Combine(sDir, "out")
		Compression.ZipFile.ExtractToDirectory(z.ZipFilename, sOut)
		Assert.Equal("<YWRITER7/>", File.ReadAllText(Path.Combine(sOut, "Book.yw7")))
		Assert.Equal("css", File.ReadAllText(Path.Combine(sOut, "sub", "s.css")))
	End Sub

	<Fact>
	Public Sub SceneBackups_CreateThenAppend_SameNameReplaced()
		Dim sZip = Path.Combine(sDir, "SequentialSceneBackups.zip")
		Dim f1 = MakeFile("Sc1 A.rtf", "one")
		Dim f2 = MakeFile("Sc2 B.rtf", "two")
		' Zip creates the archive and AddFileToZip appends to it. clsZipFile.Zip, given the base
		' folder, replaces the entry of the same name, so the list stays at two entries and holds
		' the new text.
		Assert.True(New clsZip().Zip(sZip, f1))
		Assert.True(New clsZip().AddFileToZip(sZip, f2))
		File.WriteAllText(f1, "one again")
		Assert.True(New clsZipFile().Zip(sZip, f1, sDir))

		Assert.Equal({"Sc1 A.rtf", "Sc2 B.rtf"}, Entries(sZip))
		Using arc = Compression.ZipFile.OpenRead(sZip), rd As New StreamReader(arc.GetEntry("Sc1 A.rtf").Open())
			Assert.Equal("one again", rd.ReadToEnd())
		End Using
	End Sub

	<Fact>
	Public Sub ZipFailures_ReportedWithoutThrowing()
		Dim z As New clsZip
		z.Setup()
		z.ZipFilename = Path.Combine(sDir, "locked.zip")
		z.AddSingleFile(MakeFile("a.yw7", "x"))
		' The target file is held open with FileShare.None, so writing the zip fails. MakeZipFile
		' reports this as a nonzero code instead of throwing.
		Using New FileStream(z.ZipFilename, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
			Assert.NotEqual(0, z.MakeZipFile())
		End Using
		' A missing source file gives False rather than an exception.
		Assert.False(z.AddFileToZip(Path.Combine(sDir, "b.zip"), Path.Combine(sDir, "missing.rtf")))
	End Sub
End Class
