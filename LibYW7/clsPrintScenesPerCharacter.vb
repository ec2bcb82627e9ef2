' Builds a report table that lists, for every character in the project, the scenes that character
' appears in, in the order SceneIDsInOrder returns over all chapters. Each character gets a bold
' header row, one numbered row per matching scene and a closing total row, and the finished table
' goes to CreateAndShow. Only the report file name is read from the options.
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Public Class clsPrintScenesPerCharacter
	Implements IReport

	Public Event PrintProgress(ByVal message As String) Implements IReport.PrintProgress

	Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
		Dim sFilename As String = cOpts.ReportFile
		Dim colIDs As clsCollection(Of Int32)
		Dim cReport As clsReport
		Dim cScene As clsScene
		Dim cChapter As clsChapter
		Dim nCount As Int32

		Try
			BusyMouse()

			cReport = New clsReport("Scenes per Character")

			cReport.AddTitle()
			cReport.AddCentered(cProject.Title & " by " & cProject.AuthorName)
			cReport.AddBR(2)
			cReport.SetTableBorder(1)
			cReport.OpenTable("cellpadding=5")

			' The scene order is fetched once and reused for every character.
			colIDs = cProject.SceneIDsInOrder(cProject.AllChapters(), False)

			For Each [cChar] As clsCharacter In cProject.Chars

				' Numbering restarts for each character, so a character found in two scenes gets
				' rows 1 and 2 and the line 'Appears in 2 scene(s)'.
				nCount = 0
				cReport.OpenRow("")
				cReport.AddCell(cReport.Bold([cChar].Title), "colspan=2 align=left")
				cReport.CloseRow()

				For Each nSceneID As Int32 In colIDs
					cScene = cProject.SceneByID(nSceneID)

					If cScene.ContainsCharID([cChar].ID) Then
						cChapter = cProject.ChapterByID(cScene.BelongsToChID)
						nCount += 1

						cReport.OpenRow("")
						cReport.AddCell(nCount.ToString, "")
						' Scenes told from this character's viewpoint get a bold VP before the
						' scene title.
						If cScene.ViewPointID = [cChar].ID Then
							cReport.AddCell("(" & cChapter.Title & ") " & cReport.Bold("VP") & " " & cScene.Title, "")
						Else
							cReport.AddCell("(" & cChapter.Title & ") " & cScene.Title, "")
						End If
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
