' For every tag string in the options' colTags, Print writes a bold header row and then walks the
' whole scene order. It keeps the scenes that pass PassesTagFilter for that tag and also belong to
' a chapter in colPickedChIDs. Each kept scene becomes a two-cell row of chapter short title and
' scene title, and a tag with no hits gets a placeholder row instead. One scene can be listed
' under several tags.
Imports LibLorbeto
Imports LibLorbeto.Globals
Imports LibLorbeto.Compat

''' <summary>
''' Lists the scenes of the picked chapters that pass each tag filter chosen in the options, in
''' story order.
''' </summary>
Public Class clsPrintScenesPerTag
	Implements IReport

	Public Event PrintProgress(message As String) Implements IReport.PrintProgress

	Public Sub Print(cProject As clsProject, cOpts As clsPickOpts) Implements IReport.Print
		Dim sFilename As String = cOpts.ReportFile
		Dim colFilterTags As clsCollection(Of String) = cOpts.colTags
		Dim colIDs As clsCollection(Of Int32)
		Dim cReport As clsReport
		Dim cScene As clsScene
		Dim cChapter As clsChapter
		Dim nCount As Int32
		Dim sTag As String

		Try
			BusyMouse()

			cReport = New clsReport("Scenes per Tag")

			cReport.AddTitle()
			cReport.AddCentered(cProject.Title & " by " & cProject.AuthorName)
			cReport.AddBR(2)
			cReport.SetTableBorder(1)
			cReport.OpenTable("cellpadding=5")

			colIDs = cProject.SceneIDsInOrder(False)

			For Each sTag In colFilterTags
				nCount = 0
				cReport.OpenRow("")
				cReport.AddCell(cReport.Bold(sTag), "colspan=2 align=left")
				cReport.CloseRow()

				colIDs = cProject.SceneIDsInOrder(False)

				For Each id As Int32 In colIDs
					cScene = cProject.SceneByID(id)
					cChapter = cProject.ChapterByID(cScene.BelongsToChID)
					' A scene counts only if it matches this tag and its chapter ID is among the
					' picked chapters.
					If cScene.PassesTagFilter(sTag) And cOpts.colPickedChIDs.Contains(cScene.BelongsToChID) Then
						nCount += 1
						cReport.OpenRow("")
						cReport.AddCell("(" & cChapter.ShortTitle & ")", "")
						cReport.AddCell(cScene.Title, "")
						cReport.CloseRow()
					End If
				Next

				' nCount only drives this check, because rows here are not numbered and no total
				' is printed.
				If nCount = 0 Then
					cReport.OpenRow("")
					cReport.AddCell("", "")
					cReport.AddCell("No scenes with this tag", "")
					cReport.CloseRow()
				End If
			Next

			cReport.CloseTable()

			cReport.AddFooter(App.Title())

			cReport.CreateAndShow(sFilename)

			RaiseEvent PrintProgress("Printing Complete")
			NormalMouse()
		Catch ex As Exception
			Throw ex
		End Try
	End Sub
End Class
