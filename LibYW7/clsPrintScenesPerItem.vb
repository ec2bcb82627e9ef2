' Produces the same per-entry scene table as the character report, but for each item in the
' project, matching scenes through ContainsItemID. Each item gets a bold header row, numbered
' scene rows prefixed with their chapter title, and a total row, even when that total is zero.
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

Public Class clsPrintScenesPerItem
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

			cReport = New clsReport("Scenes per Item")

			cReport.AddTitle()
			cReport.AddCentered(cProject.Title & " by " & cProject.AuthorName)
			cReport.AddBR(2)
			cReport.SetTableBorder(1)
			cReport.OpenTable("cellpadding=5")

			' Whatever the options put in cIDList is replaced here, so scenes from every chapter
			' are listed whatever chapters were picked.
			cIDList = cProject.SceneIDsInOrder(cProject.AllChapters(), False)

			For Each cItem As clsItem In cProject.Items

				nCount = 0
				cReport.OpenRow("")
				cReport.AddCell(cReport.Bold(cItem.Title), "colspan=2 align=left")
				cReport.CloseRow()

				For Each nSceneID As Int32 In cIDList
					cScene = cProject.SceneByID(nSceneID)

					If cScene.ContainsItemID(cItem.ID) Then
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
			' On failure the exception is logged, the cursor is restored and the exception is
			' passed on to the caller.
			cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
			NormalMouse()
			Throw ex
		End Try

	End Sub
End Class
