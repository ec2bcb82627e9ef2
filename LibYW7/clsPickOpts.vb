' Holds the choices a report or export run is made with: which dialog controls to enable, which
' chapters and scenes are picked, filters by tag, viewpoint and status, output names and ebook
' options. The report classes read it in their Print methods, taking ReportFile, colPickedChIDs,
' VPID, colTags, WithUnused and SceneTextOnly from it. ApplySettings fills it from saved ebook
' export settings. Its preset step runs after its profile step and overrides what that step set,
' so the order of its blocks matters.
Imports LibLorbeto

Public Class clsPickOpts
    Public EnableTagFilter As Boolean
    Public EnableVPFilter As Boolean
    Public EnableMobiEpubSelect As Boolean
    Public EnableLatexSelect As Boolean
    Public EnablePrinterSelect As Boolean
    Public EnableAllPresets As Boolean
    Public EnableSceneSummaries As Boolean = True
    Public EnableComments As Boolean = True
    Public ShowSecondTabFirst As Boolean = False

    ''' <summary>
    ''' Chapter IDs that the report and export code walks to decide which chapters appear.
    ''' </summary>
    Public colPickedChIDs As New clsCollection(Of Integer)
    Public colPickedScIDs As New clsCollection(Of Integer)

    Public PickedFilename As String = ""
    Public UsePreset As Boolean
    Public UseAllPresets As Boolean
    Public SelectedPresetName As String = ""
    Public WithUnused As Boolean = False
    Public RunCalibre As Boolean = False
    Public EbookProfileName As String = ""
    Public FirstFile As Integer
    Public LastFile As Integer
    ''' <summary>
    ''' Tags are stored one per entry; the Tags property below is the space-joined string form that
    ''' the scene tag filters receive.
    ''' </summary>
    Public colTags As New clsCollection(Of String)
    ''' <summary>
    ''' A VPID of zero or less means no viewpoint filter in the report classes that read it.
    ''' </summary>
    Public VPID As Integer = 0
    Public ReportFile As String = ""
    Public SceneTextOnly As Boolean
    Public OnlyThisStatus As Integer
    Public TotalWords As Integer = 0
    Public PerHour As Integer = 0
    Public SelectedLatexExporter As String = ""
    Public DoMobi As Boolean
    Public DoEpub As Boolean
    Public SaveSummaries As Boolean
    Public SaveComments As Boolean
    Public ByChapter As Boolean
    Public ExportFilename As String = ""
    Public ExportFolder As String = ""
    Public StartTime As Date

    ''' <summary>
    ''' EnableMobiEpubSelect ends True only when BodyOnly is False and neither ToSingleFiles nor
    ''' UsePreset is set. For example, BodyOnly False with ToSingleFiles True leaves it False.
    ''' </summary>
    Public Sub ApplySettings(cProject As clsProject, ExportSettings As clsEbookExportSettings)
        If ExportSettings.BodyOnly = False Then
            EnableMobiEpubSelect = True
        Else
            EnableMobiEpubSelect = False
        End If
        If ExportSettings.ToSingleFiles Then
            EnableMobiEpubSelect = False
        End If
        If ExportSettings.UsePreset Then
            EnableMobiEpubSelect = False
            UsePreset = True
            SelectedPresetName = ExportSettings.PresetName
        Else
            EnableAllPresets = False
        End If
        ' A named ebook profile replaces any earlier picks with every used chapter of normal type
        ' in the project, keyed by ID.
        If ExportSettings.EbookProfileName <> "" Then
            DoMobi = ExportSettings.DoMobiWhenDoNotShow
            DoEpub = ExportSettings.DoEpubWhenDoNotShow
            EbookProfileName = ExportSettings.EbookProfileName
            RunCalibre = True
            colPickedChIDs.Clear()
            Dim cCh As clsChapter
            For i As Integer = 1 To cProject.ChapterCount
                cCh = cProject.Chapters.ChapterByIndex(i)
                If cCh.Unused = False And cCh.Type = ChapterTypes.ChapterNormal Then
                    colPickedChIDs.Add(cCh.ID, cCh.ID)
                End If
            Next
        End If
        ' Runs after the profile block, so a preset replaces that block's chapter picks, profile
        ' name, RunCalibre and Mobi/Epub flags. WithUnused is read here, so it must be set before
        ' this call if unused chapters should stay in.
        If ExportSettings.UsePreset Then
            colPickedChIDs.Clear()
            Dim cExport As clsExport
            Dim ExportID As Integer = cProject.cExports.IDByTitle(ExportSettings.PresetName, False)
            cExport = cProject.cExports.ByID(ExportID)
            For Each ch In cExport.AKAArray
                If ch.Trim <> "" Then
                    If WithUnused = True Or cProject.ChapterByID(ch).Unused = False Then
                        colPickedChIDs.Add(ch, ch)
                    End If
                End If
            Next
            PickedFilename = cExport.ExporterFilename
            If cExport.EpubExporter.Length > 0 Then
                RunCalibre = True
                EbookProfileName = cExport.EpubExporter
            Else
                RunCalibre = False
                EbookProfileName = ""
            End If
            DoMobi = cExport.ExportMobi
            DoEpub = cExport.ExportEpub
        End If
    End Sub

    ''' <summary>
    ''' Setting splits on single spaces, trims each word and drops blanks, so setting "  war  love "
    ''' stores two tags and reading gives "war love".
    ''' </summary>
    Public Property Tags As String
        Get
            Dim strResult = ""
            For Each tag In colTags
                If tag.Trim.Length > 0 Then
                    strResult &= tag.Trim & " "
                End If
            Next
            Return strResult.Trim
        End Get
        Set(value As String)
            colTags.Clear()
            Dim strTags() As String = value.Split(" ")
            For Each tag In strTags
                If tag.Trim.Length > 0 Then
                    colTags.Add(tag.Trim)
                End If
            Next
        End Set
    End Property
End Class
