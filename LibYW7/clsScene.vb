' Holds one scene of a writing project and moves it to and from XML: its text as markup, its
' timing, plot notes, export flags and the lists of character, location and item IDs it uses. The
' text is stored once as markup. Plain text and the word and letter counts are derived from it
' lazily, and change stamps and the UpdateCount flag decide when that work is redone.
' CreateFromXML clears the scene, reads the few fields only it handles, then hands over to
' UpdateFromXML for the rest, and DataAsXML writes the same element names back. When a project is
' saved as version 5, DataAsXML leaves the text out and it lives in a separate RTF file instead.
' GenerateRTFFilename picks a free name for that file, SaveRTFV5 writes it when the markup is
' dirty, LoadRTFV5 reads it back, and both go through RTFFilePath, which keeps the path inside the
' RTF folder.
Imports System.Text
Imports LibLorbeto
Imports LibLorbeto.Compat
Imports LibLorbeto.Globals
Imports LibLorbeto.RTB

Public Class clsScene
    Inherits XMLClasses.clsBase

    Dim cText As New clsText
    ''' <summary>
    ''' strMarkup is the single source of the scene text. Only SetMarkup and UpdateFromXML assign
    ''' it, and the RTF, HTML and plain-text forms and both counts are all derived from it.
    ''' </summary>
    Dim strMarkup As String = ""

    Public Property TempRTFFile As String = ""
    ''' <summary>
    ''' Kept in the fields bag, so it is saved with the scene.
    ''' </summary>
    Public Property Type As ChapterOrSceneType
        Get
            ' Val turns the stored text back into a number before it becomes the enum. The setter
            ' stores the enum's integer as text, so a value of 2 is kept as "2".
            Return Val(Fields("Type"))
        End Get
        Set(value As ChapterOrSceneType)
            Fields("Type") = CStr(CInt(value))
        End Set
    End Property

    Public AddedToProject As Boolean
    ''' <summary>
    ''' When True, the next read of Wordcount or Lettercount runs DoCount first. It is set by Markup
    ''' assignments, Clear and ForceWordcount, and by UpdateFromXML when the stored word count is
    ''' zero.
    ''' </summary>
    Dim UpdateCount As Boolean
    Dim mvarPlainText As String = ""
    ''' <summary>
    ''' Set by SetMarkup. Cleared by Clear and by a successful write in SaveRTFV5, which only writes
    ''' while this is True or no filename exists yet.
    ''' </summary>
    Dim RTFNeedsSaving As Boolean
    Dim mvarRTFFile As String = ""
    Dim LastConvertedToPlain As Date
    Dim NeedsSaving As Boolean
    Dim mvarLastUpdated As Date
    ''' <summary>
    ''' ConvertToPlainIfNec compares this with LastConvertedToPlain, and mvarPlainText counts as
    ''' current only while the two stamps are equal.
    ''' </summary>
    Dim LastChangedContent As Date
    Dim mvarVersion As Integer
    Dim mvarEditingExternal As Boolean
    Dim mvarBelongsToChID As Integer ' Belongs to a chapter with this ID. Zero = unused
    'NB file is now only used for chapters (replaces file key) or scenes
    '(contains rich text)
    Public ExportWhen As New clsExportWhen

    ''' <summary>
    ''' Six slots, indexes 0 to 5. Only 1 to 4 are written to and read from XML, and both directions
    ''' replace a stored 0 with 1, so those four never round-trip as zero.
    ''' </summary>
    Dim mvarField(5) As Integer
    Dim mvarReactionScene As Boolean
    Dim mvarSubplot As Boolean
    ''' <summary>
    ''' Starts at 1 for a new scene. UpdateFromXML overwrites it with the Status element from the
    ''' XML.
    ''' </summary>
    Dim mvarStatus As Integer = 1
    Dim mvarWordCount As Integer
    Dim mvarLetterCount As Integer
    Dim mvarLocked As Boolean
    Public SpecificDateMode As Boolean
    Public SpecificDateTime As Date
    Dim mvarConflict As String = ""
    Dim mvarGoal As String = ""
    Dim mvarOutcome As String = ""

    Dim mvarMinute As Integer
    Dim mvarHour As Integer
    Dim mvarDay As Integer
    Dim mvarLastsMinutes As Integer
    Dim mvarLastsHours As Integer
    Dim mvarLastsDays As Integer

    Dim mvarCharIDs As New clsCollection(Of Integer)
    Dim mvarLocIDs As New clsCollection(Of Integer)
    Dim mvarItemIDs As New clsCollection(Of Integer)

    Public Const ObjectName As String = "Scene"

    Public Property AppendToPrevious As Boolean
    Public Property ExportCondSpecific As Boolean


    ''' <summary>
    ''' Setting goes through SetMarkup, so every assignment here marks the RTF file dirty and the
    ''' counts stale. UpdateFromXML writes strMarkup directly and so skips both effects.
    ''' </summary>
    Public Property Markup As String
        Get
            Markup = strMarkup
        End Get
        Set(value As String)
            SetMarkup(Value)
            UpdateCount = True
        End Set
    End Property


    ''' <summary>
    ''' Both conversions read strMarkup directly, so they always reflect the latest text and never
    ''' touch the plain-text cache.
    ''' </summary>
    Public Function ContentAsRTF(Font As Font) As String
        ContentAsRTF = cRTF.MarkupToRTF(strMarkup, Font)
    End Function
    Public Function ContentAsHTMLExport() As String
        ContentAsHTMLExport = cRTF.MarkupToHTMLExport(strMarkup, True)
    End Function

    Public Property ReactionScene As Boolean
        Get
            ReactionScene = mvarReactionScene
        End Get
        Set(value As Boolean)
            mvarReactionScene = Value
        End Set

    End Property
    Public Property SubPlot As Boolean
        Get
            SubPlot = mvarSubplot
        End Get
        Set(value As Boolean)

            mvarSubplot = Value
        End Set

    End Property


    Public ReadOnly Property Locked As Boolean
        Get
            Locked = mvarLocked

        End Get

    End Property

    Public ReadOnly Property EditingExternal As Boolean
        Get
            EditingExternal = mvarEditingExternal
        End Get

    End Property
    Public ReadOnly Property CharIDs As clsCollection(Of Integer)
        Get
            CharIDs = mvarCharIDs
        End Get

    End Property
    Public ReadOnly Property ItemIDs As clsCollection(Of Integer)
        Get
            ItemIDs = mvarItemIDs
        End Get

    End Property

    Public ReadOnly Property LocIDs As clsCollection(Of Integer)
        Get
            LocIDs = mvarLocIDs

        End Get

    End Property


    ''' <summary>
    ''' The editing flag and the lock move together here. Lock and Unlock change only the lock, so a
    ''' scene can be locked without being marked as edited externally.
    ''' </summary>
    Public Sub MarkExternalEditing()
        mvarEditingExternal = True
        mvarLocked = True

    End Sub
    Public Sub MarkNotExternalEditing()
        mvarEditingExternal = False
        mvarLocked = False

    End Sub


    Public ReadOnly Property StartDate As Date

        Get

            ' Day is added as whole days on top of year 1. For example, Hour 14, Minute 30 and Day
            ' 2 give 3 January of year 1 at 14:30. Hour outside 0 to 23 or Minute outside 0 to 59
            ' makes the Date constructor throw.
            StartDate = New Date(1, 1, 1, Hour, Minute, 0).AddDays(Day)

        End Get
    End Property
    ''' <summary>
    ''' These five properties only forward to ExportWhen, the same object that DataAsXML reads and
    ''' CreateFromXML fills, so a value set here is what gets saved.
    ''' </summary>
    Public Property ExportWhenRTF As Boolean
        Get
            ExportWhenRTF = ExportWhen.WhenRTF

        End Get
        Set(value As Boolean)
            ExportWhen.WhenRTF = Value

        End Set

    End Property
    Public Property ExportWhenRTFChapters As Boolean
        Get
            ExportWhenRTFChapters = ExportWhen.WhenRTFChapters

        End Get
        Set(value As Boolean)
            ExportWhen.WhenRTFChapters = Value

        End Set

    End Property
    Public Property ExportWhenHTML As Boolean
        Get
            ExportWhenHTML = ExportWhen.WhenHTML

        End Get
        Set(value As Boolean)
            ExportWhen.WhenHTML = Value

        End Set

    End Property
    Public Property ExportWhenText As Boolean
        Get
            ExportWhenText = ExportWhen.WhenText

        End Get
        Set(value As Boolean)
            ExportWhen.WhenText = Value

        End Set

    End Property
    Public Property ExportWhenLaTeX As Boolean
        Get
            ExportWhenLaTeX = ExportWhen.WhenLaTeX

        End Get
        Set(value As Boolean)
            ExportWhen.WhenLaTeX = Value

        End Set

    End Property



    Public Property Outcome As String
        Get
            Outcome = mvarOutcome

        End Get
        Set(value As String)
            mvarOutcome = Value

        End Set

    End Property

    Public Property Conflict As String
        Get
            Conflict = mvarConflict

        End Get
        Set(value As String)
            mvarConflict = Value

        End Set

    End Property
    Public Property Goal As String
        Get
            Goal = mvarGoal

        End Get
        Set(value As String)
            mvarGoal = Value

        End Set

    End Property
    ''' <summary>
    ''' Index goes straight into the six-slot array, so values outside 0 to 5 throw.
    ''' </summary>
    Default Public Property Field(Index As Integer) As Integer
        Get
            Field = mvarField(Index)

        End Get
        Set(value As Integer)
            mvarField(Index) = Value

        End Set

    End Property
    Public Property Status As Integer
        Get
            Status = mvarStatus

        End Get
        Set(value As Integer)
            mvarStatus = Value

        End Set

    End Property
    Public Property BelongsToChID As Integer
        Get
            BelongsToChID = mvarBelongsToChID

        End Get
        Set(value As Integer)
            mvarBelongsToChID = Value

        End Set

    End Property


    ''' <summary>
    ''' The six time fields are plain storage. StartDate combines Day, Hour and Minute, and
    ''' DataAsXML writes each field only when it is non-zero.
    ''' </summary>
    Public Property Minute As Integer
        Get
            Minute = mvarMinute

        End Get
        Set(value As Integer)

            mvarMinute = Value

        End Set

    End Property

    Public Property Hour As Integer
        Get
            Hour = mvarHour

        End Get
        Set(value As Integer)

            mvarHour = Value

        End Set

    End Property
    Public Property Day As Integer
        Get
            Day = mvarDay

        End Get
        Set(value As Integer)

            mvarDay = Value

        End Set

    End Property
    Public Property LastsMinutes As Integer
        Get
            LastsMinutes = mvarLastsMinutes

        End Get
        Set(value As Integer)

            mvarLastsMinutes = Value

        End Set

    End Property

    Public Property LastsHours As Integer
        Get
            LastsHours = mvarLastsHours

        End Get
        Set(value As Integer)

            mvarLastsHours = Value

        End Set

    End Property
    Public Property LastsDays As Integer
        Get
            LastsDays = mvarLastsDays

        End Get
        Set(value As Integer)

            mvarLastsDays = Value

        End Set

    End Property
    Public ReadOnly Property Wordcount As Integer
        Get
            ' Counting is deferred until a count is read, so several markup changes in a row cost
            ' only one DoCount.
            If UpdateCount = True Then
                DoCount()
                UpdateCount = False
            End If
            Wordcount = mvarWordCount
        End Get
    End Property

    ''' <summary>
    ''' Both counts get the same number. UpdateCount is left as it is, so if a recount is already
    ''' pending, the next read replaces the override.
    ''' </summary>
    Public Sub OverrideWordcount(NewCount As Integer)
        mvarWordCount = NewCount
        mvarLetterCount = NewCount
    End Sub
    Public ReadOnly Property Lettercount As Integer
        Get
            If UpdateCount = True Then
                DoCount()
                UpdateCount = False
            End If
            Lettercount = mvarLetterCount
        End Get
    End Property
    Public ReadOnly Property CharCount As Integer

        Get
            CharCount = mvarCharIDs.Count

        End Get
    End Property
    ''' <summary>
    ''' The first entry of the character list is the viewpoint character. The result is 0 when the
    ''' list is empty.
    ''' </summary>
    Public ReadOnly Property ViewPointID As Integer

        Get
            If CharCount = 0 Then
                Return 0
            End If
            ViewPointID = mvarCharIDs(1)
        End Get
    End Property
    Public Sub MarkUpdated(UpdateTime As Date)
        mvarLastUpdated = UpdateTime
    End Sub
    Public ReadOnly Property Lastupdated As DateTime
        Get
            Lastupdated = mvarLastUpdated

        End Get
    End Property

    Public ReadOnly Property CharIDByIndex(Index As Integer) As Integer

        Get
            ' Any failed lookup, such as an index past the end, becomes -1 in the Catch instead of
            ' an exception.
            Try
                CharIDByIndex = mvarCharIDs(Index)
            Catch ex As Exception
                CharIDByIndex = -1
            End Try
        End Get

    End Property


    Public ReadOnly Property LocationCount As Integer
        Get
            LocationCount = mvarLocIDs.Count

        End Get

    End Property
    Public ReadOnly Property LocationID(Index As Integer) As Integer


        Get
            ' Only indexes above Count are mapped to -1 here. Every other index goes to the
            ' collection as given.
            If Index <= mvarLocIDs.Count Then
                LocationID = mvarLocIDs(Index)

            Else
                LocationID = -1
            End If
        End Get

    End Property

    Public ReadOnly Property ItemID(Index As Integer) As Integer

        Get
            If Index <= mvarItemIDs.Count Then
                ItemID = mvarItemIDs(Index)

            Else
                ItemID = -1
            End If

        End Get
    End Property

    Public ReadOnly Property CharID(Index As Integer) As Integer

        Get

            If Index <= mvarCharIDs.Count Then
                CharID = mvarCharIDs(Index)
            Else
                CharID = -1
            End If

        End Get
    End Property

    ''' <summary>
    ''' Returns exactly what LocationID returns for the same index. ItemIDByIndex relates to ItemID
    ''' in the same way.
    ''' </summary>
    Public ReadOnly Property LocationIDByIndex(Index As Integer) As Integer

        Get
            LocationIDByIndex = LocationID(Index)
        End Get
    End Property
    Public ReadOnly Property ItemCount As Integer
        Get
            ItemCount = mvarItemIDs.Count

        End Get
    End Property
    Public ReadOnly Property ItemIDByIndex(Index As Integer) As Integer

        Get
            ItemIDByIndex = ItemID(Index)
        End Get
    End Property

    ''' <summary>
    ''' Forces a recount even when the cached counts look current, then returns the fresh word count
    ''' through Wordcount.
    ''' </summary>
    Public Function ForceWordcount() As Integer
        UpdateCount = True
        ForceWordcount = Wordcount
    End Function
    Private Sub ConvertToPlain()
        mvarPlainText = cRTF.StripMarkupFormatting(strMarkup)
        ' The stamp copied is LastChangedContent, not the current time, so the plain text is tied
        ' to the content version it was made from.
        LastConvertedToPlain = LastChangedContent
    End Sub
    Private Sub ConvertToPlainIfNec()
        If LastChangedContent <> LastConvertedToPlain Then
            ConvertToPlain()
        End If
    End Sub
    Public Function ConvertedToPlainText() As String
        ConvertToPlainIfNec()
        Return mvarPlainText
    End Function
    Public Sub RemoveCharByID(ID As Integer)
        If mvarCharIDs.Contains(ID) Then mvarCharIDs.Remove(CStr(ID))
    End Sub
    Public Sub AddCharByID(ID As Integer)
        ' Duplicates are skipped, so each ID appears at most once through these Add methods.
        ' UpdateFromXML appends without this check.
        If Not mvarCharIDs.Contains(ID) Then mvarCharIDs.Add(ID, ID)
    End Sub
    Public Sub AddLocationByID(ID As Integer)
        If Not mvarLocIDs.Contains(CStr(ID)) Then mvarLocIDs.Add(ID, ID)

    End Sub

    Public Sub RemoveLocationByID(ID As Integer)
        If mvarLocIDs.Contains(CStr(ID)) Then mvarLocIDs.Remove(CStr(ID))
    End Sub
    Public Sub AddItemByID(ID As Integer)
        If Not mvarItemIDs.Contains(CStr(ID)) Then mvarItemIDs.Add(ID, ID)
    End Sub

    ''' <summary>
    ''' Unlike the character and location removers, this one logs an ID it cannot find.
    ''' </summary>
    Public Sub RemoveItemByID(ID As Integer)
        If mvarItemIDs.Contains(CStr(ID)) Then
            mvarItemIDs.Remove(CStr(ID))
        Else
            cLog.AddAction("Tried to remove item ID " & ID & " but it's not in the project.")

        End If
    End Sub

    ''' <summary>
    ''' Resets the ID lists, lock, RTF filename and export flags, and marks the counts for recount.
    ''' Markup, the counts themselves, times and plot notes are left as they are; CreateFromXML
    ''' overwrites them from the XML afterwards.
    ''' </summary>
    Public Sub Clear()
        BaseClear()


        mvarLocked = False

        mvarCharIDs.Clear()
        mvarLocIDs.Clear()
        mvarItemIDs.Clear()

        mvarPlainText = ""
        mvarRTFFile = ""

        RTFNeedsSaving = False
        ExportWhen.Clear()
        UpdateCount = True
    End Sub
    Public Sub ClearRTFFilename()

        mvarRTFFile = ""
    End Sub
    Public ReadOnly Property RTFFilename As String
        Get
            RTFFilename = mvarRTFFile
        End Get
    End Property

    Public Sub Unlock()
        mvarLocked = False
    End Sub
    Public Sub Lock()
        mvarLocked = True
    End Sub

    ''' <summary>
    ''' Moves the new viewpoint to the front and keeps the old one in the list. For example, with
    ''' characters [5,7,9], a call with 9 removes 9 to give [5,7], then adds it at position 1 to
    ''' give [9,5,7].
    ''' </summary>
    Public Sub ChangeViewpointByID(NewViewpointID As Integer)

        Try
            If mvarCharIDs.Count() > 0 Then
                If NewViewpointID > 0 Then
                    RemoveCharByID(NewViewpointID)
                End If
            End If
            If mvarCharIDs.Count() = 0 Then
                If NewViewpointID > 0 Then mvarCharIDs.Add(NewViewpointID, NewViewpointID)
            Else
                mvarCharIDs.Add(NewViewpointID, NewViewpointID, 1)
            End If
            ' Only this viewpoint method raises the save event. In both viewpoint methods any
            ' exception is swallowed without a log entry.
            TriggerSaveEvent()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Unlike ChangeViewpointByID, this drops the current viewpoint character. With [5,7,9] and a
    ''' new ID of 9: removing index 1 gives [7,9], removing 9 gives [7], and adding 9 at position 1
    ''' gives [9,7].
    ''' </summary>
    Public Sub SetViewpointByID(NewViewpointID As Integer)

        Try
            If NewViewpointID <= 0 Then Exit Sub
            If CharCount > 0 Then mvarCharIDs.Remove(1) 'cycle to 2
            If CharCount > 0 Then
                RemoveCharByID(NewViewpointID)
            End If

            If CharCount = 0 Then
                If NewViewpointID > 0 Then mvarCharIDs.Add(NewViewpointID, NewViewpointID)
            Else
                mvarCharIDs.Add(NewViewpointID, NewViewpointID, 1)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Refreshes the plain text only if the markup changed since the last conversion. The letter
    ''' count is the full length of that plain text, spaces and line breaks included.
    ''' </summary>
    Public Sub DoCount()


        ConvertToPlainIfNec()

        mvarWordCount = cText.Wordcount(mvarPlainText, True)
        mvarLetterCount = mvarPlainText.Length

    End Sub

    ''' <summary>
    ''' Builds the tab-indented SCENE element that UpdateFromXML parses. Most scalars are written
    ''' only when non-zero, true or non-empty, so a missing element stands for its default.
    ''' </summary>
    Public Function DataAsXML(YWProjectVer As Integer) As String
        DataAsXML = ""
        Try
            Dim strData As String
            Dim I As Integer
            Dim Result As New StringBuilder()
            Dim Ind2 As String = vbTab & vbTab
            Dim Ind3 As String = vbTab & vbTab & vbTab

            Result.AppendLine(vbTab & "<SCENE>")

            Result.Append(BaseDataAsXML)

            ' BelongsToChID is always written, even when it is 0.
            strData = Ind2 & cXml.EncloseInt(mvarBelongsToChID, "BelongsToChID")
            Result.AppendLine(strData)
            If mvarGoal.Length > 0 Then
                strData = Ind2 & cXml.EncloseCData(mvarGoal, "Goal")
                Result.AppendLine(strData)
            End If
            If mvarConflict.Length > 0 Then
                strData = Ind2 & cXml.EncloseCData(mvarConflict, "Conflict")
                Result.AppendLine(strData)
            End If
            If mvarOutcome.Length > 0 Then
                strData = Ind2 & cXml.EncloseCData(mvarOutcome, "Outcome")
                Result.AppendLine(strData)
            End If

            If mvarMinute <> 0 Then
                strData = Ind2 & cXml.EncloseInt(mvarMinute, "Minute")
                Result.AppendLine(strData)
            End If
            If mvarHour <> 0 Then
                strData = Ind2 & cXml.EncloseInt(mvarHour, "Hour")
                Result.AppendLine(strData)
            End If
            If mvarDay <> 0 Then
                strData = Ind2 & cXml.EncloseInt(mvarDay, "Day")
                Result.AppendLine(strData)
            End If
            If SpecificDateMode = True Then
                Result.AppendLine(Ind2 & cXml.EncloseBool(SpecificDateMode, "SpecificDateMode"))
            End If
            ' The V6 marker is written only when saving as version 6. Neither CreateFromXML nor
            ' UpdateFromXML reads it back.
            If YWProjectVer = 6 Then
                Result.AppendLine(Ind2 & cXml.EncloseBool(True, "V6"))
            End If
            ' SpecificDateTime is written only in specific-date mode, and UpdateFromXML reads it
            ' back only under the same condition.
            If SpecificDateMode = True Then
                Result.AppendLine(Ind2 & cXml.EncloseDate(SpecificDateTime, "SpecificDateTime"))
            End If

            If mvarLastsMinutes <> 0 Then
                strData = Ind2 & cXml.EncloseInt(mvarLastsMinutes, "LastsMinutes")
                Result.AppendLine(strData)
            End If
            If mvarLastsHours <> 0 Then
                strData = Ind2 & cXml.EncloseInt(mvarLastsHours, "LastsHours")
                Result.AppendLine(strData)
            End If

            If mvarLastsDays <> 0 Then
                strData = Ind2 & cXml.EncloseInt(mvarLastsDays, "LastsDays")
                Result.AppendLine(strData)
            End If
            If ExportCondSpecific Then
                strData = Ind2 & cXml.EncloseBool(True, "ExportCondSpecific")
                Result.AppendLine(strData)
            End If


            If ExportWhen.WhenRTF = True Then
                strData = Ind2 & cXml.EncloseBool(True, "ExportWhenRTF")
                Result.AppendLine(strData)
            End If
            If ExportWhen.WhenRTFChapters = True Then
                strData = Ind2 & cXml.EncloseBool(True, "ExportWhenRTFChapters")
                Result.AppendLine(strData)
            End If
            If ExportWhen.WhenHTML = True Then
                strData = Ind2 & cXml.EncloseBool(True, "ExportWhenHTML")
                Result.AppendLine(strData)


            End If

            If ExportWhen.WhenText = True Then
                strData = Ind2 & cXml.EncloseBool(True, "ExportWhenText")
                Result.AppendLine(strData)
            End If
            If ExportWhen.WhenLaTeX = True Then
                strData = Ind2 & cXml.EncloseBool(True, "ExportWhenLaTeX")
                Result.AppendLine(strData)

            End If

            If mvarRTFFile.Length > 0 Then 'Chapters have no rtf file, scenes no file key
                strData = Ind2 & cXml.EncloseCData(mvarRTFFile, "RTFFile")
                Result.AppendLine(strData)
            End If

            ' Writing a field also changes the object: a 0 in slots 1 to 4 is stored back as 1
            ' before it is written.
            For I = 1 To 4 'Fields 1-4 are reserved
                If mvarField(I) = 0 Then mvarField(I) = 1
                strData = Ind2 & cXml.EncloseInt(mvarField(I), "Field" & I)
                Result.AppendLine(strData)

            Next I

            If mvarReactionScene = True Then
                strData = Ind2 & cXml.EncloseBool(mvarReactionScene, "ReactionScene")
                Result.AppendLine(strData)

            End If

            If mvarSubplot = True Then
                strData = Ind2 & cXml.EncloseBool(mvarSubplot, "SubPlot")

                Result.AppendLine(strData)

            End If

            If _AppendToPrevious = True Then
                strData = Ind2 & cXml.EncloseBool(True, "AppendToPrev")
                Result.AppendLine(strData)

            End If

            strData = Ind2 & cXml.EncloseInt(mvarStatus, "Status")

            Result.AppendLine(strData)

            ' The counts are written as cached. DataAsXML does not run DoCount, so a recount that
            ' is still pending is not reflected here.
            strData = Ind2 & cXml.EncloseInt(mvarWordCount, "WordCount")
            Result.AppendLine(strData)

            strData = Ind2 & cXml.EncloseInt(mvarLetterCount, "LetterCount")

            Result.AppendLine(strData)

            ' The three ID lists are always written, empty or not, and in collection order, which
            ' keeps the viewpoint character first after a reload.
            strData = Ind2 & "<Characters>"
            Result.AppendLine(strData)

            For I = 1 To mvarCharIDs.Count
                strData = Ind2 & vbTab & cXml.EncloseInt(mvarCharIDs(I), "CharID")
                Result.AppendLine(strData)
            Next I

            strData = Ind2 & "</Characters>"
            Result.AppendLine(strData)

            strData = Ind2 & "<Locations>"
            Result.AppendLine(strData)

            For I = 1 To mvarLocIDs.Count
                strData = Ind2 & vbTab & cXml.EncloseInt(mvarLocIDs(I), "LocID")
                Result.AppendLine(strData)
            Next I

            strData = Ind2 & "</Locations>"
            Result.AppendLine(strData)

            Result.AppendLine(Ind2 & "<Items>")
            For I = 1 To mvarItemIDs.Count
                Result.Append(Ind3)
                Result.AppendLine(cXml.EncloseInt(mvarItemIDs(I), "ItemID"))
            Next I
            Result.AppendLine(Ind2 & "</Items>")

            ' For version 5 the text is left out, because it is kept in the scene's RTF file
            ' through SaveRTFV5 and LoadRTFV5.
            If YWProjectVer <> 5 Then
                Result.Append(Ind2)
                Result.AppendLine(cXml.EncloseCData(strMarkup, "SceneContent"))
            End If

            Result.AppendLine(vbTab & "</SCENE>")
            DataAsXML = Result.ToString
        Catch Ex As Exception
            ' On any exception the partial output is dropped and the result stays "".
            cLog.AddAction(Ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Function 'DataAsXML
    ''' <summary>
    ''' Clear runs first so the ID lists are empty before UpdateFromXML appends to them. The counts
    ''' are read before the hand-over because UpdateFromXML uses mvarWordCount to decide whether a
    ''' recount is needed. An error in this first block is logged and loading continues.
    ''' </summary>
    Public Function CreateFromXML(XMLData As String, UsingYWVersion As Integer) As Boolean

        Clear()

        Try
            _AppendToPrevious = cXml.ExtractBool(XMLData, "AppendToPrev")
            _ExportCondSpecific = cXml.ExtractBool(XMLData, "ExportCondSpecific")
            ExportWhen.WhenRTF = cXml.ExtractBool(XMLData, "ExportWhenRTF")
            ExportWhen.WhenRTFChapters = cXml.ExtractBool(XMLData, "ExportWhenRTFChapters")
            ExportWhen.WhenHTML = cXml.ExtractBool(XMLData, "ExportWhenHTML")
            ExportWhen.WhenText = cXml.ExtractBool(XMLData, "ExportWhenText")
            ExportWhen.WhenLaTeX = cXml.ExtractBool(XMLData, "ExportWhenLaTeX")

            mvarWordCount = cXml.ExtractInt(XMLData, "WordCount")

            mvarLetterCount = cXml.ExtractInt(XMLData, "LetterCount")

        Catch Ex As Exception
            cLog.AddAction(Ex, System.Reflection.MethodBase.GetCurrentMethod())

        End Try

        Return UpdateFromXML(XMLData, False, False)


    End Function
    ''' <summary>
    ''' Returns False and sets no scene fields when BaseCreateFromXML fails. An exception later on
    ''' is logged and also gives False, possibly after some fields were already set.
    ''' </summary>
    Friend Function UpdateFromXML(XMLData As String, ResetID As Boolean, TriggerSaveEvent As Boolean) As Boolean
        UpdateFromXML = False

        Try

            Dim I As Integer
            Dim NewCharID As Integer
            Dim NewID As Integer

            Dim strData(1) As String

            If BaseCreateFromXML(XMLData) Then
                SpecificDateMode = cXml.ExtractBool(XMLData, "<SpecificDateMode>",
"</SpecificDateMode>")

                ' A stored date is read only in specific-date mode. Otherwise SpecificDateTime
                ' keeps its previous value.
                If SpecificDateMode = True Then
                    SpecificDateTime = cXml.ExtractDate(XMLData, "<SpecificDateTime>",
"</SpecificDateTime>")
                End If

                mvarBelongsToChID = cXml.ExtractInt(XMLData, "<BelongsToChID>",
"</BelongsToChID>")

                mvarReactionScene = cXml.ExtractBool(XMLData, "<ReactionScene>",
"</ReactionScene>")
                mvarSubplot = cXml.ExtractBool(XMLData, "<SubPlot>",
"</SubPlot>")

                mvarStatus = cXml.ExtractInt(XMLData, "<Status>",
"</Status>")

                mvarRTFFile = cXml.ExtractCData(XMLData, "<RTFFile>",
"</RTFFile>")


                mvarMinute = cXml.ExtractInt(XMLData, "<Minute>",
"</Minute>")
                mvarHour = cXml.ExtractInt(XMLData, "<Hour>",
"</Hour>")
                mvarDay = cXml.ExtractInt(XMLData, "<Day>",
"</Day>")


                mvarLastsMinutes = cXml.ExtractInt(XMLData, "<LastsMinutes>",
"</LastsMinutes>")
                mvarLastsHours = cXml.ExtractInt(XMLData, "<LastsHours>",
"</LastsHours>")
                mvarLastsDays = cXml.ExtractInt(XMLData, "<LastsDays>",
"</LastsDays>")


                mvarGoal = cXml.ExtractCData(XMLData, "Goal")

                mvarConflict = cXml.ExtractCData(XMLData, "Conflict")
                mvarOutcome = cXml.ExtractCData(XMLData, "Outcome")

                ' A stored word count of zero is treated as unknown, so the next Wordcount read
                ' recounts. A non-zero count is trusted until the markup changes.
                If mvarWordCount = 0 Then
                    UpdateCount = True
                Else

                    UpdateCount = False
                End If

                For I = 1 To 4
                    mvarField(I) = cXml.ExtractInt(XMLData, "<Field" & I & ">", "</Field" & I & ">")
                    If mvarField(I) = 0 Then mvarField(I) = 1
                Next I


                ' strData is refilled by each ExtractXMLArray call. Only chunks that contain the
                ' opening tag are parsed, and the IDs are appended without a duplicate check,
                ' relying on the lists having been cleared beforehand.
                Call cXml.ExtractXMLArray(XMLData, "<Characters>", "</Characters>", "</CharID>", strData)

                For I = 0 To strData.Length - 1
                    If CompatStd.Instr(1, strData(I), "<CharID>", CompatStd.CompareMethod.Text) > 0 Then
                        NewCharID = cXml.ExtractInt(strData(I), "<CharID>", "</CharID>")
                        mvarCharIDs.Add(NewCharID, NewCharID)

                    End If
                Next I


                Call cXml.ExtractXMLArray(XMLData, "<Locations>", "</Locations>", "</LocID>", strData)

                For I = 0 To strData.Length - 1
                    If CompatStd.Instr(1, strData(I), "<LocID>", CompatStd.CompareMethod.Text) > 0 Then
                        NewID = cXml.ExtractInt(strData(I), "<LocID>", "</LocID>")
                        mvarLocIDs.Add(NewID, NewID)
                    End If
                Next I


                Call cXml.ExtractXMLArray(XMLData, "<Items>", "</Items>", "</ItemID>", strData)

                For I = 0 To strData.Length - 1
                    If CompatStd.Instr(1, strData(I), "<ItemID>", CompatStd.CompareMethod.Text) > 0 Then
                        NewID = cXml.ExtractInt(strData(I), "<ItemID>", "</ItemID>")
                        mvarItemIDs.Add(NewID, NewID)

                    End If
                Next I

                ' Assigned directly instead of through SetMarkup, so loaded text is not marked for
                ' RTF saving. The new change stamp still leaves the plain-text cache out of date.
                strMarkup = cXml.ExtractCData(XMLData, "SceneContent")

                LastChangedContent = DateTime.Now

                UpdateFromXML = True

            End If


        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try

    End Function
    Public Function ContainsCharID(ID As Integer) As Boolean
        ContainsCharID = mvarCharIDs.Contains(ID)
    End Function
    Public Function ContainsItemID(ID As Integer) As Boolean
        ContainsItemID = mvarItemIDs.Contains(ID)
    End Function

    Public Function ContainsLocID(ID As Integer) As Boolean
        ContainsLocID = mvarLocIDs.Contains(ID)
    End Function
    Public Sub RemoveAllChar()
        mvarCharIDs.Clear()
    End Sub

    Public Sub RemoveAllLoc()
        mvarLocIDs.Clear()
    End Sub

    Public Sub RemoveAllItems()
        mvarItemIDs.Clear()
    End Sub

    Private Sub SetMarkup(Markup As String)
        ' Handles chapters for both legacy and current projects, and
        ' scenes for current projects
        strMarkup = Markup
        ' The new stamp, with the conversion stamp cleared, invalidates the plain-text cache even
        ' within one clock tick, and RTFNeedsSaving makes the next SaveRTFV5 write the file.
        LastChangedContent = DateTime.Now
        LastConvertedToPlain = Date.MinValue
        RTFNeedsSaving = True

    End Sub

    Public Function CloneTo(ByRef NewScene As clsScene) As Boolean
        Try

            ' MemberwiseClone copies fields shallowly, so the clone shares the ID collections,
            ' ExportWhen and cText with this scene; a change to one of them shows in both.
            NewScene = CType(MemberwiseClone(), clsScene)

            Return True
        Catch ex As Exception
            NewScene = Nothing
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Return False


        End Try

    End Function

    ''' <summary>
    ''' Numbers the new file one past the highest existing name. If the last sorted entry reads like
    ''' RTF_00012.rtf, removing "RTF_" and applying Val gives 12, and probing starts at 13. An empty
    ''' folder starts at 1. On error the result is "".
    ''' </summary>
    Public Function GenerateRTFFilename(ProjectPath As String) As String
        'This is for storing RTF Markup in an individual file
        Dim Unique As Boolean
        Dim strName As String
        Dim FilesCol As New clsCollection(Of String)
        Dim I As Integer
        GenerateRTFFilename = ""

        Try


            strName = modSubs.RTFPathV5(ProjectPath)

            cFile.FillFiles(strName, "*.RTF", FilesCol)

            Call New clsCollections().SortSimpleCollection_DeletesKeys(FilesCol)


            If FilesCol.Count = 0 Then
                I = 0
            Else
                I = CInt(CompatStd.Val(CompatStd.Replace(FilesCol(FilesCol.Count), "RTF_", "", -1, -1, CompatStd.CompareMethod.Text)))
            End If

            I += 1
            Do
                Unique = True

                ' Names are padded to five digits, so 13 gives RTF_00013.rtf. The loop steps past
                ' any name already on disk, so the result was free at the time of the check.
                strName = "RTF_" & CompatStd.Format(I, "00000") & ".rtf"

                If cFile.FileExists(IO.Path.Combine(modSubs.RTFPathV5(ProjectPath), strName)) Then
                    Unique = False
                    I += 1

                End If

            Loop Until Unique = True



            GenerateRTFFilename = strName

        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
        End Try
    End Function 'GenerateRTFFilename

    ''' <summary>
    ''' Requires a stored filename and an existing, readable file. Each failure raises an exception
    ''' to the caller instead of returning False.
    ''' </summary>
    Public Function LoadRTFV5(Projectpath As String) As Boolean

        LoadRTFV5 = False

        Dim FilePath As String
        Dim oRTF As New clsRTF

        Try

            If mvarRTFFile = "" Then Throw New Exception("No RTF filename in scene " & Title)

            FilePath = RTFFilePath(Projectpath)

            If cFile.FileExists(FilePath) = False Then

                ' The counts are zeroed before throwing, so a scene whose file is gone does not
                ' keep its old totals.
                OverrideWordcount(0)

                cLog.AddAction("Scene file " & FilePath & " is missing.")
                Throw New Exception _
                    ("Scene file " & FilePath & " is missing. Project load cancelled")

            End If
            Dim FileBuf As String
            FileBuf = ""

            If cFile.ReadTextFile(FilePath, FileBuf, False) Then

                LoadRTFV5 = True

                MarkUpdated(cFile.FileDate(FilePath))
                ' Assigning through Markup runs SetMarkup, so the loaded text is marked dirty and
                ' the next SaveRTFV5 rewrites the file.
                Markup = oRTF.RTFToMarkup(FileBuf)


                ' A non-zero count already read from the project XML is kept. Only a zero triggers
                ' an immediate count.
                If mvarWordCount = 0 Then DoCount()
            Else
                Throw (New Exception("An error occurred while trying to load " & FilePath))

            End If

        Catch ex As Exception

            Throw (ex)

        End Try

    End Function
    ''' <summary>
    ''' Resolves both paths in full and requires the file to lie under the RTF folder. A separator
    ''' is added to the folder so that a sibling such as RTF2 does not match RTF. For example,
    ''' folder C:\P\RTF with name ..\x.rtf resolves to C:\P\x.rtf and throws. An empty folder means
    ''' the current directory.
    ''' </summary>
    Private Function RTFFilePath(ProjectPath As String) As String
        Dim Folder As String = modSubs.RTFPathV5(ProjectPath)
        Dim FilePath As String = IO.Path.Combine(Folder, mvarRTFFile)
        Dim FolderFull As String = IO.Path.GetFullPath(If(Folder = "", ".", Folder)).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        If Not IO.Path.GetFullPath(FilePath).StartsWith(FolderFull, StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception("RTF filename in scene " & Title & " is outside the RTF folder")
        End If
        Return FilePath
    End Function
    ''' <summary>
    ''' Guards SaveRTFV5 against being entered again while a save is in progress. A second call logs
    ''' and returns True without writing.
    ''' </summary>
    Private Saving As Boolean
    Public Function SaveRTFV5(ProjectPath As String) As Boolean

        ' This is for saving the text and rtf markup, with basic scene info at the top.
        SaveRTFV5 = True

        If Saving = True Then
            cLog.AddAction("Already saving", System.Reflection.MethodBase.GetCurrentMethod())
            Exit Function
        End If

        Saving = True

        Try

            Dim FilePath As String

            ' Writes only when the markup changed since the last successful write, or when no
            ' filename has been assigned yet. A new filename is generated first in the second
            ' case.
            If RTFNeedsSaving Or mvarRTFFile = "" Then


                If mvarRTFFile = "" Then mvarRTFFile = GenerateRTFFilename(ProjectPath)

                FilePath = RTFFilePath(ProjectPath)

                If cFile.WriteTextFile(FilePath, cRTF.MarkupToRTF(Markup), False) = True Then
                    RTFNeedsSaving = False

                Else
                    cLog.AddAction("Could not save " & FilePath)
                    ' A failed write of empty markup is only logged, and the call still returns
                    ' True. With real content the failure keeps the dirty flag set and throws.
                    If Markup.Trim = "" Then
                        cLog.AddAction("Not a critical problem - the scene has no content")
                    Else
                        SaveRTFV5 = False
                        RTFNeedsSaving = True
                        Throw (New Exception("Could not save scene file " & FilePath))

                    End If

                End If


            End If
            Saving = False

        Catch ex As Exception
            ' Saving is reset on both the normal and the error path, so a failed save does not
            ' block later calls. The exception is then passed on to the caller.
            Saving = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod())
            Throw ex
        End Try


    End Function

End Class
