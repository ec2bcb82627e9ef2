' Keeps a daily word-count history. Each clsWordLog holds a date, the count without unused text
' and the total with it. clsWordLogs keeps these in a collection keyed by the day's date string,
' so there is one entry per day. UpdateCount writes counts by replacing that day's entry, and
' CountonDateWithTime and LatestDiff read them back. All of them pass the time of day through
' WorkingLate, so work done until 4 a.m. still counts toward the previous day. The history
' round-trips through XML as a WCLog block of WC elements, each holding Date, Count and
' TotalCount.
Option Explicit On
Option Strict On

Imports LibLorbeto
Imports LibLorbeto.Globals.modGlobals
Imports System.Text
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.XMLClasses

Public Class clsWordLog
    Private mvarDate As Date
    ''' <summary>
    ''' Set from UpdateCount's WordCountExclUnused; mvarTotalWordCount is set from
    ''' WordCountWithUnused.
    ''' </summary>
    Private mvarWordCount As Integer
    Private mvarTotalWordCount As Integer

    Private cXml As New clsXml

    Public Property LogDate() As Date
        Get
            Return mvarDate
        End Get
        Set(value As Date)
            mvarDate = value
        End Set
    End Property
    Public Property WordCount() As Integer
        Get
            Return mvarWordCount
        End Get
        Set(value As Integer)
            mvarWordCount = value
        End Set
    End Property
    Public Property TotalWordCount() As Integer
        Get
            Return mvarTotalWordCount
        End Get
        Set(value As Integer)
            mvarTotalWordCount = value
        End Set
    End Property
    Public Function DataAsXML() As String
        DataAsXML = ""
        Try
            Dim sb As New StringBuilder()
            Dim sLine As String
            Dim sIndent As String = vbTab & vbTab
            sb.AppendLine(vbTab & "<WC>")

            sLine = sIndent & cXml.EncloseDate(mvarDate, "<Date>", "</Date>")
            sb.AppendLine(sLine)

            sLine = sIndent & cXml.EncloseInt(mvarWordCount, "<Count>", "</Count>")
            sb.AppendLine(sLine)

            sLine = sIndent & cXml.EncloseInt(mvarTotalWordCount, "<TotalCount>", "</TotalCount>")
            sb.AppendLine(sLine)

            sb.AppendLine(vbTab & "</WC>")
            DataAsXML = sb.ToString
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
    Public Sub CreateFromXML(XMLData As String)
        Try
            Clear()
            mvarDate = cXml.ExtractDate(XMLData, "<Date>", "</Date>")
            ' Drops any time of day read from the XML, leaving midnight of that date.
            mvarDate = mvarDate.Date
            mvarWordCount = cXml.ExtractInt(XMLData, "<Count>", "</Count>")
            mvarTotalWordCount = cXml.ExtractInt(XMLData, "<TotalCount>", "</TotalCount>")
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    Public Sub Clear()
        ' A cleared log is dated at the current moment rather than at an empty date, and both
        ' counts are zero.
        mvarDate = Date.Now()
        mvarWordCount = 0
        mvarTotalWordCount = 0
    End Sub
End Class

Public Class clsWordLogs
    Implements System.Collections.IEnumerable

    Private cXml As New clsXml
    Private mvarCol As New clsCollection(Of clsWordLog)

    Public Sub Clear()
        ' Each log is reset before the collection is emptied, so a reference taken earlier through
        ' Col or enumeration sees its date set to now and its counts at zero.
        For Each obj As clsWordLog In mvarCol
            obj.Clear()
        Next
        mvarCol.Clear()
    End Sub
    Public Function CreateFromXML(XMLData As String) As Boolean
        CreateFromXML = True
        Try
            Clear()
            ' Without a WCLog block the history stays empty and True is still returned.
            If Instr(XMLData, "<WCLog>") = 0 Then Exit Function
            Dim strData(1) As String
            cXml.ExtractXMLArray(XMLData, "<WCLog>", "</WCLog>", "</WC>", strData)
            For lngCount As Integer = 0 To strData.Length - 1
                If Instr(1, strData(lngCount), "<WC>") > 0 Then
                    Dim WordLog As New clsWordLog
                    WordLog.CreateFromXML(strData(lngCount))
                    ' The key is the day string, the same key that UpdateCount and
                    ' CountonDateWithTime look up.
                    mvarCol.Add(WordLog, DateToStringNoTime(WordLog.LogDate))
                End If
            Next
            strData = Nothing
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            CreateFromXML = False
        End Try
    End Function
    Public Function DataAsXML() As String
        Dim SB As New Text.StringBuilder
        Try
            SB.AppendLine(vbTab & "<WCLog>")
            For Each d As clsWordLog In mvarCol
                SB.AppendLine(d.DataAsXML)
            Next
            SB.AppendLine(vbTab & "</WCLog>")
            Return SB.ToString
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Sub UpdateCount(WordCountExclUnused As Integer, WordCountWithUnused As Integer)
        UpdateCount(WordCountExclUnused, WordCountWithUnused, Date.Now.Date, Date.Now.TimeOfDay)
    End Sub
    ''' <summary>
    ''' Example: a call at 03:30 on the 10th is shifted to the 9th and replaces the 9th's entry,
    ''' while a call at 04:01 goes to the 10th. Removing before adding keeps one entry per day.
    ''' </summary>
    Public Sub UpdateCount(WordCountExclUnused As Integer, WordCountWithUnused As Integer, CountDate As Date, CountTime As TimeSpan)
        CountDate = WorkingLate(CountDate, CountTime)
        Dim DateString As String = DateToStringNoTime(CountDate)
        Dim WordLog As New clsWordLog
        Try
            If mvarCol.Contains(DateString) Then mvarCol.Remove(DateString)
            WordLog.LogDate = CountDate
            WordLog.WordCount = WordCountExclUnused
            WordLog.TotalWordCount = WordCountWithUnused
            mvarCol.Add(WordLog, DateString)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    Public ReadOnly Property Col() As clsCollection(Of clsWordLog)
        Get
            Return mvarCol
        End Get
    End Property
    ''' <summary>
    ''' LogDate carries its own time, so 02:00 on the 10th reads the entry for the 9th. A day with
    ''' no entry gives 0.
    ''' </summary>
    Public Function CountonDateWithTime(LogDate As DateTime, WithUnused As Boolean) As Integer
        LogDate = WorkingLate(LogDate.Date, LogDate.TimeOfDay)
        Dim DateString As String = DateToStringNoTime(LogDate.Date)
        If mvarCol.Contains(DateString) Then
            Dim Cnt As clsWordLog = mvarCol.Item(DateString)
            If WithUnused Then
                Return Cnt.TotalWordCount
            Else
                Return Cnt.WordCount
            End If
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' A time up to and including 04:00 moves the date back one day and drops its time of day; for
    ''' later times dDate comes back unchanged, time part included.
    ''' </summary>
    Private Function WorkingLate(dDate As Date, tTime As TimeSpan) As Date
        Dim am4 As New TimeSpan(4, 0, 0)
        If tTime <= am4 Then
            dDate = dDate.Date.AddDays(-1)
        End If
        Return dDate
    End Function
    ''' <summary>
    ''' Gives the words added in the latest session: the last item by position minus the one before
    ''' it, or the whole count when only one entry exists. The result is 0 when the last entry is
    ''' older than the current working day, and also after a logged exception, since the return
    ''' value then keeps its default.
    ''' </summary>
    Public Function LatestDiff(WithUnused As Boolean) As Integer
        Try
            If mvarCol.Count = 0 Then
                Return 0
            ElseIf mvarCol.Count = 1 Then
                ' Collection positions start at 1.
                Dim wc As clsWordLog = mvarCol.Item(1)
                If WithUnused Then
                    LatestDiff = wc.TotalWordCount
                Else
                    LatestDiff = wc.WordCount
                End If
                If wc.LogDate < WorkingLate(Date.Now.Date, Date.Now.TimeOfDay) Then LatestDiff = 0
            Else
                ' Relies on the last two positions holding the two most recent days.
                Dim NewWC As clsWordLog = mvarCol.Item(mvarCol.Count)
                Dim OldWC As clsWordLog = mvarCol.Item(mvarCol.Count - 1)

                If WithUnused Then
                    LatestDiff = NewWC.TotalWordCount - OldWC.TotalWordCount
                Else
                    LatestDiff = NewWC.WordCount - OldWC.WordCount
                End If
                If NewWC.LogDate < WorkingLate(Date.Now.Date, Date.Now.TimeOfDay) Then LatestDiff = 0
            End If
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mvarCol.GetEnumerator
    End Function
End Class
