Imports System.Globalization
Imports LibLorbeto
Imports LibLorbeto.XMLClasses

Public Class XmlClassesTests
	Private ReadOnly X As New clsXml

	<Theory>
	<InlineData("a < b && c > d </Title> ]]> end")>
	<InlineData("")>
	Public Sub TextRoundTripsThroughCDataAndString(Text As String)
		Assert.Equal(Text, X.ExtractCData("<R>" & X.EncloseCData(Text, "Title") & "</R>", "Title"))
		Assert.Equal(Text, X.ExtractString(X.EncloseString(Text, "Div"), "Div"))
		' Substring(5) skips the five characters of "<Div>". Any "<" left in the content would
		' mean the text was not escaped.
		Assert.DoesNotContain("<", X.EncloseString(Text, "Div").Substring(5).Replace("</Div>", ""))
	End Sub

	<Fact>
	Public Sub ValuesRoundTripWithBothTagForms()
		' The Enclose and Extract calls accept either the full tag pair or just the bare tag name.
		Assert.Equal(-42, X.ExtractInt(X.EncloseInt(-42, "<N>", "</N>"), "N"))
		Assert.True(X.ExtractBool(X.EncloseBool(True, "B"), "<B>", "</B>"))
		' EncloseBase64 takes a string, while ExtractBase64 returns bytes, so the bytes are
		' decoded before comparing.
		Assert.Equal("secret", Text.Encoding.ASCII.GetString(X.ExtractBase64(X.EncloseBase64("secret", "<P>", "</P>"), "<P>", "</P>")))
		Dim t As Date = X.ExtractTime(X.EncloseTime(#2020-01-01 13:45:10#, "<T>", "</T>"), "<T>", "</T>")
		' Only the time of day is checked.
		Assert.Equal(New TimeSpan(13, 45, 10), t.TimeOfDay)
	End Sub

	<Fact>
	Public Sub TagsMatchWhateverTheirCase()
		Dim Xml As String = "<Scenes><ScID>4</ScID><scid>7</scid></Scenes>"
		Dim Pieces() As String = New String(1) {}
		Assert.Equal(4, X.ExtractInt(Xml, "<SCID>", "</SCID>"))
		Assert.True(X.ExtractXMLArray(Xml, "<SCENES>", "</SCENES>", "</SCID>", Pieces))
		' Only pieces that still hold a tag are kept, which leaves out any empty remainder after
		' the last closing tag. Both ScID elements are found despite their differing case.
		Assert.Equal({4, 7}, Pieces.Where(Function(p) p.Contains("<", StringComparison.Ordinal)).Select(Function(p) X.ExtractInt(p, "ScID")).ToArray())
		' Unlike the other Extract calls, ExtractWithTags keeps the matched tags in its result.
		Assert.Equal("<body>x</body>", X.ExtractWithTags("<html><body>x</body></html>", "<BODY>", "</BODY>"))
		' The "<TEX ... /tex>" span is removed regardless of case. A trailing "<tex" with no
		' closer is left in place.
		Assert.Equal("ab<tex", X.StripBetweenTagsF("a<TEX x /tex>b<tex", "<tex", "/tex>"))
	End Sub

	<Fact>
	Public Sub MissingElementGivesEmptyValue()
		' The array is filled beforehand so the test can show that a failed search empties it.
		Dim Pieces() As String = New String(1) {"", ""}
		Assert.Equal(0, X.ExtractInt("<A>1</A>", "B"))
		Assert.False(X.ExtractBool("", "B"))
		Assert.Equal("", X.ExtractCData("<A>1</A>", "<B>", "</B>"))
		' A missing date comes back as Date.MinValue.
		Assert.Equal(Date.MinValue, X.ExtractDate("<A>1</A>", "B"))
		Assert.Empty(X.ExtractBase64("", "<P>", "</P>"))
		Assert.Equal("", X.ExtractWithTags("<A>1</A>", "<B>", "</B>"))
		Assert.False(X.ExtractXMLArray("<A>1</A>", "<B>", "</B>", "</C>", Pieces))
		Assert.Empty(Pieces)
	End Sub

	<Theory>
	<InlineData("th-TH")>
	<InlineData("ar-SA")>
	<InlineData("de-DE")>
	Public Sub DatesRoundTripInAnyCulture(Culture As String)
		Dim Saved As CultureInfo = CultureInfo.CurrentCulture
		Try
			Dim d As New Date(2024, 3, 5, 17, 8, 9)
			CultureInfo.CurrentCulture = New CultureInfo(Culture)
			Dim Written As String = X.EncloseDate(d, "D")
			Assert.Equal("2024-03-05", DateToStringNoTime(d))
			CultureInfo.CurrentCulture = New CultureInfo("en-US")
			' The date was written in another culture and with the tag "D", yet it reads back in
			' en-US through lower-case tags.
			Assert.Equal(d, X.ExtractDate(Written, "<d>", "</d>"))
		Finally
			CultureInfo.CurrentCulture = Saved
		End Try
	End Sub

	<Fact>
	Public Sub RecordRoundTripsThroughBaseXml()
		' The title holds XML-special characters and "]]>". Tags and AKA are semicolon lists.
		Dim a As New clsBase With {.ID = 9, .Title = "T <&> ]]>", .DescText = "d", .Tags = "red;big cat", .AKA = "3;5", .SortOrder = 2, .Unused = True}
		a.Fields("Exporter") = "x&<y>"
		a.Bools("Mobi") = True
		Dim b As New clsBase
		' The CDATA inside SceneContent holds its own <ID> and <Notes>. The expected ID 9 and
		' empty Notes show that these nested values are not read as the record's own.
		Assert.True(b.BaseCreateFromXML("<SCENE>" & vbCrLf & a.BaseDataAsXML() & "<SceneContent><![CDATA[<ID>1</ID><Notes>n</Notes>]]></SceneContent></SCENE>"))
		Assert.Equal({"9", a.Title, "d", "", "red;big cat", "3;5", "2", "True", "x&<y>", "True"},
			{CStr(b.ID), b.Title, b.DescText, b.Notes, b.Tags, b.AKA, CStr(b.SortOrder), CStr(b.Unused), b.Fields("exporter"), CStr(b.Bools("MOBI"))})
		Assert.Equal({"3", "5"}, b.AKAArray)
		' "Cat" alone does not pass, even though a tag is "big cat". "blue RED" passes through RED
		' despite the case difference, and an empty filter lets everything pass.
		Assert.True(b.PassesTagFilter("Cat") = False And b.PassesTagFilter("big cat") And b.PassesTagFilter("blue RED") And b.PassesTagFilter(""))
	End Sub

	<Fact>
	Public Sub SaveRaisesSavedWithID()
		Dim a As New clsBase With {.ID = 12}
		Dim Heard As Integer
		' The Saved event carries the record's ID.
		AddHandler a.Saved, Sub(id) Heard = id
		a.Save()
		Assert.Equal(12, Heard)
	End Sub

	<Fact>
	Public Sub CollectionIsKeyedOneBasedAndOrdered()
		' Trace: b, then d, then a before index 1, then c after index 2, giving a, b, c, d. "KB"
		' is refused as a duplicate of "kb", and position 9 is refused as out of range. Indexes
		' start at 1.
		Dim c As New clsCollection(Of String)
		Assert.True(c.Add("b", "kb"))
		Assert.True(c.Add("d"))
		Assert.True(c.Add("a", "ka", 1))
		Assert.True(c.Add("c", Nothing, Nothing, 2))
		Assert.False(c.Add("x", "KB"))
		Assert.False(c.Add("x", "kx", 9))
		Assert.Equal({"a", "b", "c", "d"}, c.ToArray())
		Assert.Equal("a", c(1))
		Assert.Equal("b", c("KB"))
		Assert.Equal("c", c.get_ByIndex(3))
		Assert.Null(c.ByKey("nope"))
		' Removing "kA" takes out "a", and index 1 is then "b". This leaves c, d and frees the key
		' "kb" for reuse.
		c.Remove("kA")
		c.Remove(1)
		Assert.Equal(2, c.Count())
		Assert.False(c.Contains("kb"))
		Assert.True(c.Add("b2", "kb"))
	End Sub

	<Fact>
	Public Sub ListGivesNewIDsAndRefusesUsedOnes()
		' Adding a record with no ID gives it the next number after the highest in use (5, so 6).
		' Adding an ID already in use is refused.
		Dim l As New clsGenericBase(Of clsBase)
		Assert.True(l.Added(New clsBase With {.ID = 5}))
		Dim n As New clsBase
		Assert.True(l.Added(n))
		Assert.Equal(6, n.ID)
		Assert.False(l.Added(New clsBase With {.ID = 5}))
		' Inserting at index 1 gives 2,5,6. Inserting after index 1 then gives 2,3,5,6.
		' IndexFromID counts from 1 and returns 0 when the ID is not found.
		Assert.True(l.Inserted(New clsBase With {.ID = 2}, 1))
		Assert.True(l.InsertedAfter(New clsBase With {.ID = 3}, 1))
		Assert.Equal({2, 3, 5, 6}, l.Select(Function(r) r.ID).ToArray())
		Assert.Equal(3, l.IndexFromID(5))
		Assert.Equal(0, l.IndexFromID(99))
		l.RemoveByID(3)
		Assert.Equal(5, l.ByIndex(2).ID)
		Assert.Null(l.ByID(3))
	End Sub
End Class
