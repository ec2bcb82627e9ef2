' Turns a scene's markup into export text. MarkupWithParsedVars first replaces include tags with
' text loaded by HandleIncludeFile, then substitutes global and project variables through
' ReplaceAllVars, where MatchCond resolves conditional variables against the export type. It then
' fills in the scene title, and for plain-text export removes simple formatting tags with
' StripMarkupFormatting.
Imports System.IO
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals.modGlobals

Public Class clsParseScene


  Public Function MarkupWithParsedVars(cProject As clsProject, Scene As clsScene,
                                       FinalExportType As eFinalExportType) As String
    Try
      Dim sMarkup As String = Scene.Markup
      Dim sIncludeText As String = ""
      Dim sIncludeTag As String = ""
      Dim iIndexOpen As Integer = 0
      Dim iIndexClose As Integer = 0

      ' The search restarts from the beginning after each replacement, so include tags arriving
      ' inside included text are expanded too; a tag with no closing bracket ends the loop and
      ' stays in the text.
      iIndexOpen = Instr(sMarkup, "[include=", CompareMethod.Text)
      Do Until iIndexOpen = 0
        iIndexClose = Instr(iIndexOpen, sMarkup, "]", CompareMethod.Text)
        If iIndexClose > 0 Then
          ' Instr is 1-based: in "a [include=x.txt] b" the tag opens at 3 and closes at 17, and
          ' length 15 takes the whole tag with both brackets. Replace then swaps every copy of
          ' that tag.
          sIncludeTag = Mid(sMarkup, iIndexOpen, iIndexClose - iIndexOpen + 1)
          sIncludeText = HandleIncludeFile(cProject.ProjectPath, sIncludeTag)
          sMarkup = Replace(sMarkup, sIncludeTag, sIncludeText)
          iIndexOpen = Instr(sMarkup, "[include=", CompareMethod.Text)
        Else
          iIndexOpen = 0
        End If
      Loop

      ' Runs after includes so variable tags inside included text are filled in as well.
      sMarkup = ReplaceAllVars(cProject, FinalExportType, sMarkup)
      sMarkup = Replace(sMarkup, "[SceneTitle]", Scene.Title)

      'Strip markup tags in case of Draft output
      If FinalExportType = eFinalExportType.Text Then
        sMarkup = StripMarkupFormatting(sMarkup)
      End If

      Return sMarkup

    Catch ex As Exception
      cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
      Throw ex
    End Try

  End Function

  Public Function StripMarkupFormatting(strMarkup As String) As String

    strMarkup = Replace(strMarkup, "[h1]", "")
    strMarkup = Replace(strMarkup, "[/h1]", "")
    strMarkup = Replace(strMarkup, "[i]", "")
    strMarkup = Replace(strMarkup, "[/i]", "")
    strMarkup = Replace(strMarkup, "[b]", "")
    strMarkup = Replace(strMarkup, "[/b]", "")
    strMarkup = Replace(strMarkup, "[u]", "")
    strMarkup = Replace(strMarkup, "[/u]", "")
    strMarkup = Replace(strMarkup, "[s]", "")
    strMarkup = Replace(strMarkup, "[/s]", "")
    strMarkup = Replace(strMarkup, "[c]", "")
    strMarkup = Replace(strMarkup, "[/c]", "")
    strMarkup = Replace(strMarkup, "[l]", "")
    strMarkup = Replace(strMarkup, "[/l]", "")
    strMarkup = Replace(strMarkup, "[r]", "")
    strMarkup = Replace(strMarkup, "[/r]", "")

    Return strMarkup
  End Function

  ''' <summary>
  ''' Global variables are queued before project variables, so when both share a title the global
  ''' value replaces the tag and the project one finds nothing left.
  ''' </summary>
  Private Function ReplaceAllVars(cProject As clsProject, FinalExportType As eFinalExportType, Markup As String) As String
    Dim cRTF As New LibLorbeto.clsRTF
    Dim sVal As String = ""
    Dim sVar As String = ""
    Dim colAllVars As New clsCollection(Of clsVar)

    Try
      For Each i As clsVar In cVarsGlobal
        colAllVars.Add(i)
      Next

      For Each i As clsVar In cProject.cVars
        colAllVars.Add(i)
      Next

      For Each cVar As clsVar In colAllVars
        'ignore common vars for epub and mobi export
        If Not (cVar.Title.ToLower.StartsWith("epub_") Or cVar.Title.ToLower.StartsWith("mobi_")) Then

          sVar = "[" & cVar.Title.Trim & "]"

          ' Tags of "1" marks a conditional variable; otherwise a value containing a backslash is
          ' treated as RTF and reduced to plain text.
          If cVar.Tags = "1" Then
            sVal = MatchCond(FinalExportType, cVar)
          Else
            sVal = cVar.DescText
            If sVal.Contains("\") Then
              sVal = cRTF.RtfToTxt(sVal).Trim
            End If
          End If

          Markup = Replace(Markup, sVar, sVal.Trim, -1, -1, CompareMethod.Text)
        End If

      Next

      Return Markup

    Catch ex As Exception
      cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
      Throw ex
    End Try

  End Function

  Private Function HandleIncludeFile(ProjectPath As String, Markup As String) As String
    Dim Filecontent As String = ""
    Dim sTags() As String
    Dim sFilename As String = ""
    Dim sBetween1 As String = ""
    Dim sBetween2 As String = ""
    Dim bSub As Boolean = False
    Dim bYW7 As Boolean = False
    Dim sLookupID As String = ""
    Dim bSceneLookup As Boolean
    Dim bChapterLookup As Boolean

    Try
      ' For "[include=ch.html,between=(<body>,</body>)]" this leaves
      ' "ch.html,between=(<body>,</body>)", which splits into the file name, "<body>" and
      ' "</body>" once "between=(" and the final ")" are removed.
      Markup = Mid(Markup, Instr(Markup, "=") + 1)
      Markup = Left(Markup, Instr(Markup, "]") - 1)

      'Read all of the include information before we act on it!
      If Markup.IndexOf("between=", IgnoreCase) >= 0 Then
        sTags = Split(Markup, ",")
        ' A fourth comma-separated part would shift the markers, so the tag is rejected.
        If sTags.Length > 3 Then Throw New Exception("Please don't include extra commas when using the 'between=' keyword")
        Markup = sTags(0)
        sBetween1 = sTags(1)
        sBetween2 = sTags(2)
        sBetween1 = Replace(sBetween1, "between=(", "").Trim
        sBetween2 = sBetween2.Substring(0, sBetween2.Length - 1).Trim
        bSub = True
      ElseIf Markup.IndexOf("SCID=", IgnoreCase) >= 0 Then
        sTags = Split(Markup, ",")
        Markup = sTags(0)
        sLookupID = sTags(1)
        sLookupID = Replace(sLookupID, "SCID=", "", ,, CompareMethod.Text)
        bSceneLookup = True
      ElseIf Markup.IndexOf("CHID=", IgnoreCase) >= 0 Then
        sTags = Split(Markup, ",")
        Markup = sTags(0)
        sLookupID = sTags(1)
        sLookupID = Replace(sLookupID, "CHID=", "", ,, CompareMethod.Text)
        bChapterLookup = True
      End If

      sFilename = Markup

      If ValidYWExtensions.IndexOf(cFile.ExtOnly(sFilename)) >= 0 Then
        bYW7 = True
      End If

      ' A bare name is looked for in the project folder, then in the IncludesPath setting; a path
      ' without a drive marker is taken as relative to the project folder.
      If sFilename = cFile.FileOnly(sFilename) Then
        Dim sTestfile As String = Path.Combine(ProjectPath, sFilename)
        If cFile.FileExists(sTestfile) Then
          sFilename = sTestfile
        Else
          sTestfile = Path.Combine(cSettings.sGet("IncludesPath", ""), sFilename)
          If cFile.FileExists(sTestfile) Then
            sFilename = sTestfile
          End If
        End If
      ElseIf InStr(sFilename, ":\") = 0 Then
        'IF RELATIVE PATH, NEED TO COMBINE WITH PROJECT PATH
        'Handle the possibility that the path to the exported Html file uses Windows path chars regardless of OS
        sFilename = cFile.ConvertSlashes(sFilename)
        sFilename = Path.Combine(ProjectPath, sFilename)
      Else
        cLog.AddAction("Include file seems to be Windows-specific, cannot convert to unix-style path")
      End If

      If Not cFile.FileExists(sFilename) Then Throw New Exception("Include file " & sFilename & " not found. Please fix!")

      If cFile.LoadTextFile(sFilename, Filecontent, False) Then


        If bSub = True Then
          ' For HTML an opening html tag is put back on the extract, and for TeX the matter and
          ' page style commands are removed.
          Filecontent = cXML.ExtractBetweenTags(Filecontent, sBetween1, sBetween2)
          If cFile.ExtOnly(sFilename).ToLower.StartsWith("htm") Then
            Filecontent = "<html>" & vbCrLf & Filecontent
          ElseIf cFile.ExtOnly(sFilename).ToLower = "tex" Then
            Filecontent = Replace(Filecontent, "\mainmatter", "")
            Filecontent = Replace(Filecontent, "\frontmatter", "")
            Filecontent = Replace(Filecontent, "\pagestyle{plain}", "")
            Filecontent = Replace(Filecontent, "\thispagestyle{empty}", "")
          End If
        ElseIf bYW7 Then
          Dim cIncludeProject As New clsProject
          cIncludeProject.ExtractEntireProjectFromXML(cFile.PathOnly(sFilename), Filecontent)
          If bSceneLookup Then
            Filecontent = cIncludeProject.SceneByID(CInt(sLookupID)).Markup
          ElseIf bChapterLookup Then
            ' The chapter's scenes in their order, one line apart.
            Dim cChapter As clsChapter = cIncludeProject.ChapterByID(CInt(sLookupID))
            Filecontent = ""
            For nSc As Integer = 1 To cChapter.SceneCount
              If nSc > 1 Then Filecontent &= vbCrLf
              Filecontent &= cIncludeProject.SceneByID(cChapter(nSc)).Markup
            Next
          End If
        End If

        'Return the included text. Markup will have been stripped earlier, so find the next square
        Markup = Filecontent

      Else
        Throw New Exception("Problem with include file " & sFilename & " - Please fix!")
      End If

      Return Markup
    Catch ex As Exception
      cLog.AddAction(ex)
      Throw ex
    End Try

  End Function

  ''' <summary>
  ''' Returns the text only when AKA names the current export type, so Html export of a variable
  ''' marked "Only when exporting to LaTeX" yields ""; types outside the four checked always get the
  ''' text.
  ''' </summary>
  Private Function MatchCond(FinalExportType As eFinalExportType, cVar As clsVar)
    Dim sReturn As Object

    If FinalExportType = eFinalExportType.Html Then
      If cVar.AKA = "Only when exporting to Html" Then
        sReturn = cVar.DescText
      Else
        sReturn = ""
      End If
    ElseIf FinalExportType = eFinalExportType.Latex Then
      If cVar.AKA = "Only when exporting to LaTeX" Then
        sReturn = cVar.DescText
      Else
        sReturn = ""
      End If
    ElseIf FinalExportType = eFinalExportType.Ebook Then
      If cVar.AKA = "Only when exporting to ebook" Then
        sReturn = cVar.DescText
      Else
        sReturn = ""
      End If
    ElseIf FinalExportType = eFinalExportType.Rtf Then
      If cVar.AKA = "Only when exporting to Rtf" Then
        sReturn = cVar.DescText
      Else
        sReturn = ""
      End If
    Else
      sReturn = cVar.DescText
    End If

    Return sReturn

  End Function

End Class
