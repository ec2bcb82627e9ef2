' Prints a summary of the chapters in colPickedChIDs, in that order, with one row per shown scene
' giving its chapter, scene number, viewpoint name, title, wordcount and status name. Three
' optional filters from the options (unused flag, viewpoint ID, tag string) are applied to each
' scene, and every active filter is announced under the title. Day headings and the blanking of
' repeated chapter titles rely on state carried through the whole loop.
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Public Class clsPrintSummary
	Implements IReport

	Public Event PrintProgress(message As String) Implements IReport.PrintProgress

	Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
		Dim sFilename As String = cOpts.ReportFile
		Dim cIDList As clsCollection(Of Int32) = cOpts.colPickedChIDs

		Dim nScene As Int32
		Dim cChapter As clsChapter
		Dim [cChar] As clsCharacter
		Dim cScene As clsScene
		' Starts at 1, so a day heading appears only when a shown scene's Day rises above the last
		' heading: days 1, 3, 2, 4 give headings for 3 and 4 only.
		Dim nOldDay As Int32 = 1
		Dim cReport As clsReport
		Dim sLastChapter As String

		' We print a report with all the scenes
		' listed under the chapter name
		' Then the scene name, viewpoint & wordcount

		Try
			' With no chapters the method returns before the cursor changes, and no report is
			' created.
			If cProject.ChapterCount = 0 Then Return

			cReport = New clsReport("Summary of " & cProject.Title)
			sLastChapter = ""

			BusyMouse()

			cReport.AddTitle()
			If cOpts.WithUnused = False Then cReport.AddCentered("Does not include any scenes or chapters marked as 'Unused'")
			If cOpts.VPID > 0 Then cReport.AddCentered($"Only includes scenes with '{cProject.CharByID(cOpts.VPID).Title}' as viewpoint character")
			If cOpts.Tags.Trim <> "" Then cReport.AddCentered($"Only includes scenes tagged with '{cOpts.Tags}'")
			cReport.AddBR(2)

			cReport.OpenTable("cellpadding=2")

			cReport.OpenRow("")
			cReport.AddCell(cReport.Bold(cLang.GetTranslation("Chapter")), "valign=top")
			cReport.AddCell(cReport.Bold(cLang.GetTranslation("Viewpoint")), "valign=top")
			cReport.AddCell(cReport.Bold(cLang.GetTranslation("Title")), "valign=top")
			cReport.AddCell(cReport.Bold(cLang.GetTranslation("Wordcount")), "valign=top")
			cReport.CloseRow()

			For Each id As Int32 In cIDList
				cChapter = cProject.ChapterByID(id)

				If cOpts.WithUnused = True Or cChapter.Unused = False Then
					' An empty chapter gets a placeholder row whatever filters are active, because
					' no scene filter is checked here.
					If cChapter.SceneCount = 0 Then
						cReport.OpenRow("")
						cReport.AddCell(cChapter.ShortTitle, "maxwidth=20%")
						cReport.AddCell("(No scenes)", "colspan=3")
						cReport.CloseRow()
					End If
					' Scene indexes start at 1 and are printed as the 'Sc' number, so the number
					' shows the scene's position in its chapter, not its place among the shown
					' rows.
					For nScene = 1 To cChapter.SceneCount
						cScene = cProject.SceneByChIDAndIndex(cChapter.ID, nScene)

						If cOpts.WithUnused = True Or cScene.Unused = False Then
							If cOpts.VPID <= 0 Or cOpts.VPID = cScene.ViewPointID Then
								If cOpts.Tags.Trim = "" Or cScene.PassesTagFilter(cOpts.Tags) Then
									If cScene.Day > nOldDay Then
										cReport.OpenRow("")
										cReport.AddCell(cReport.Bold("Day " & cScene.Day.ToString), "")
										cReport.AddCell("<hr><br />&nbsp;", "colspan=3")
										cReport.CloseRow()
										nOldDay = cScene.Day
									End If

									cReport.OpenRow("")
									[cChar] = cProject.CharByID(cScene.ViewPointID)

									' The chapter cell is filled only on the first shown row of
									' each chapter, compared by title, and later rows get a blank
									' cell.
									If sLastChapter = cChapter.Title Then
										cReport.AddCell("&nbsp;", "")
									Else
										cReport.AddCell(cChapter.ShortTitle, "maxwidth=20% valign='top'")
										sLastChapter = cChapter.Title
									End If

									cReport.AddCell("Sc " & nScene.ToString & "<br /><I>" & [cChar].Title & "</i>", "valign='top'")
									cReport.AddCell(cScene.Title & "<br />&nbsp;", "")
									cReport.AddCell(cScene.Wordcount.ToString & "<br /><i>" & StatusNames(cScene.Status) & "</i>", "align=right valign='top'")
									cReport.CloseRow()
								End If
							End If
						End If
					Next
					' A spacer row follows every chapter that has scenes, even when the filters
					' hid all of them.
					If cChapter.SceneCount > 0 Then
						cReport.OpenRow("")
						cReport.AddCell("&nbsp;", "colspan=4")
						cReport.CloseRow()
					End If
				End If
			Next
			NormalMouse()
			cReport.CloseTable()

			cReport.AddFooter(App.Title())

			cReport.CreateAndShow(sFilename)

			RaiseEvent PrintProgress("Printing Complete")
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			NormalMouse()
			Throw ex
		End Try
	End Sub
End Class
