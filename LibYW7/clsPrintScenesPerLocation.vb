' Lists, for each location in the project, the scenes set there, taking scene order from the
' one-argument SceneIDsInOrder overload. Every location produces a bold header row, one numbered
' row per scene with its chapter and title, and a total row, so a location used nowhere still
' appears with 'Appears in 0 scene(s)'. The table is written to the report file from the options
' and shown.
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Public Class clsPrintScenesPerLocation
	Implements IReport

	Public Event PrintProgress(message As String) Implements IReport.PrintProgress

	Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
		Dim sFilename As String = cOpts.ReportFile
		Dim cIDList As clsCollection(Of Int32) = cOpts.colPickedChIDs
		Dim cReport As clsReport
		Dim cScene As clsScene
		Dim cChapter As clsChapter
		Dim nCount As Int32

		Try
			BusyMouse()

			cReport = New clsReport("Scenes per Location")

			cReport.AddTitle()
			cReport.AddCentered(cProject.Title & " by " & cProject.AuthorName)
			cReport.AddBR(2)
			cReport.SetTableBorder(1)
			cReport.OpenTable("cellpadding=5")

			cIDList = cProject.SceneIDsInOrder(False)

			For Each cLoc As clsLocation In cProject.Locations

				nCount = 0
				cReport.OpenRow("")
				cReport.AddCell(cReport.Bold(cLoc.Title), "colspan=2 align=left")
				cReport.CloseRow()

				For Each nSceneID As Int32 In cIDList
					cScene = cProject.SceneByID(nSceneID)

					' ContainsLocID decides whether a scene counts, and the chapter is looked up
					' only for matching scenes, to prefix the row with its title.
					If cScene.ContainsLocID(cLoc.ID) Then
						cChapter = cProject.ChapterByID(cScene.BelongsToChID)
						nCount += 1

						cReport.OpenRow("")
						cReport.AddCell(nCount.ToString, "")
						cReport.AddCell("(" & cChapter.Title & ") " & cScene.Title, "")
						cReport.CloseRow()
					End If
				Next
				cReport.OpenRow("")
				cReport.AddCell("Appears in " & nCount.ToString & " scene(s)", "colspan=2 align=left")
				cReport.CloseRow()
			Next

			cReport.CloseTable()

			cReport.AddFooter(App.Title())

			cReport.CreateAndShow(sFilename)

			RaiseEvent PrintProgress("Printing Complete")
			NormalMouse()
		Catch ex As Exception
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
		End Try

	End Sub
End Class
