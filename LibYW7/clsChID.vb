' Holds export settings as records and a list of them, and converts both to and from tagged text.
' Each clsExport keeps its settings in the base class's named Fields and Bools entries. It also
' keeps a semicolon-separated ID list in the base AKA value, which AddChID and RemoveChID edit.
' clsExports writes a PROJECTEXPS block from each record's PROJECTEXP output and rebuilds itself
' by splitting that block and loading one record per chunk. Both loaders clear first, so loading
' replaces rather than merges.
Option Strict On
Option Explicit On

Imports LibLorbeto
Imports LibLorbeto.XMLClasses
Imports LibLorbeto.Compat

Public Class clsExport
    Inherits clsBase

    Public Const ObjectName As String = "Export"

    Public Sub Clear()
        'Clear Properties
        MyBase.BaseClear()

    End Sub

    Public Property ExporterFilename() As String
        Get
            ExporterFilename = MyBase.Fields("ExporterFilename")
        End Get
        Set(ByVal Value As String)
            MyBase.Fields("ExporterFilename") = Value
        End Set
    End Property
    Public Property EpubExporter() As String
        Get
            EpubExporter = MyBase.Fields("EpubExporter")
        End Get
        Set(ByVal Value As String)
            MyBase.Fields("EpubExporter") = Value
        End Set
    End Property
    Public Property ExportMobi() As Boolean
        Get
            ExportMobi = MyBase.Bools("ExportMobi")
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Bools("ExportMobi") = Value
        End Set
    End Property
    Public Property ExportEpub() As Boolean
        Get
            ExportEpub = MyBase.Bools("ExportEpub")
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Bools("ExportEpub") = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads straight from the base mvarAKA field but writes through the base AKA property, so
    ''' whatever that setter does applies only on assignment.
    ''' </summary>
    Public Property ChIDsSemiColonSeparated() As String
        Get
            ChIDsSemiColonSeparated = MyBase.mvarAKA
        End Get
        Set(ByVal value As String)
            MyBase.AKA = value
        End Set
    End Property
    ''' <summary>
    ''' IDs are compared as decimal text. A new ID is appended after a semicolon only if no entry
    ''' already matches, so repeated calls with the same ID leave the list unchanged.
    ''' </summary>
    Public Sub AddChID(NewID As Integer)
        Dim ThisID As String
        Dim ThisOne As Boolean

        For Each ThisID In Me.AKAArray
            If ThisID = NewID.ToString Then
                ThisOne = True
                Exit For
            End If
        Next

        If Not ThisOne Then
            Me.ChIDsSemiColonSeparated = ChIDsSemiColonSeparated & ";" & NewID.ToString
        End If
    End Sub
    ''' <summary>
    ''' Blanks each entry equal to the ID, not only the first, then joins AKAArray with semicolons
    ''' and stores the result as the new list.
    ''' </summary>
    Public Sub RemoveChID(NewID As Integer)
        Dim I As Integer
        Dim strSts As String

        For I = 0 To Me.AKAArray.Length - 1
            If Me.AKAArray(I) = NewID.ToString Then
                Me.AKAArray(I) = ""
            End If
        Next

        strSts = CompatStd.Join(AKAArray, ";", True)

        Me.ChIDsSemiColonSeparated = strSts
    End Sub
    ''' <summary>
    ''' Returns an empty string if an exception is logged.
    ''' </summary>
    Public Function DataAsXML() As String
        DataAsXML = ""
        Try
            Dim SBP As New System.Text.StringBuilder

            SBP.AppendLine(Microsoft.VisualBasic.vbTab & "<PROJECTEXP>")
            SBP.Append(MyBase.BaseDataAsXML)
            SBP.AppendLine(Microsoft.VisualBasic.vbTab & "</PROJECTEXP>")

            DataAsXML = SBP.ToString

        Catch ex As Exception
            Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Clears first so values from an earlier load cannot survive into this one.
    ''' </summary>
    Public Function CreateFromXML(XMLData As String) As Boolean
        CreateFromXML = False
        Try
            Me.Clear()
            CreateFromXML = MyBase.BaseCreateFromXML(XMLData)

        Catch ex As Exception
            Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
End Class
Public Class clsExports
    Inherits clsGenericBase(Of clsExport)
    Private cXml As New XMLClasses.clsXml

    ''' <summary>
    ''' Scans every export without stopping at a match, so when several titles qualify the last one
    ''' wins. With CaseSensitive False, a search for "epub" over "Epub" (ID 3) and "EPUB" (ID 7)
    ''' returns 7. NOT_FOUND is returned when nothing matches.
    ''' </summary>
    Public Function IDByTitle(Title As String, CaseSensitive As Boolean) As Integer
        Dim Item As clsExport

        IDByTitle = YW7Const.NOT_FOUND

        For Each Item In Me.colObjects
            If (Item.Title = Title) Or (Not CaseSensitive And (Item.Title.ToLower = Title.ToLower)) Then
                IDByTitle = Item.ID
            End If
        Next
    End Function

    Public Function WriteXML(ByRef SBP As System.Text.StringBuilder) As Boolean
        Dim Row As clsExport
        WriteXML = True

        Try
            SBP.AppendLine(vbTab & "<PROJECTEXPS>")
            For Each Row In Me.colObjects
                SBP.AppendLine(Row.DataAsXML)
            Next
            SBP.AppendLine(vbTab & "</PROJECTEXPS>")
        Catch ex As Exception
            WriteXML = False
            Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' A record that cannot be added is logged and makes the result False, but the remaining chunks
    ''' are still loaded.
    ''' </summary>
    Public Function CreateFromXML(XMLData As String) As Boolean
        Dim Row As clsExport
        Dim StrArray() As String
        Dim ChunkNum As Integer

        Try
            CreateFromXML = True

            Me.Clear()

            ' Gives the array an initial size. ExtractXMLArray then fills it with the text inside
            ' the PROJECTEXPS tags, split using the closing PROJECTEXP tag.
            ReDim StrArray(1)
            cXml.ExtractXMLArray(XMLData, "<PROJECTEXPS>", "</PROJECTEXPS>", "</PROJECTEXP>", StrArray)

            For ChunkNum = 0 To StrArray.Length - 1
                If CompatStd.Instr(1, StrArray(ChunkNum), "<PROJECTEXP>", CompatStd.CompareMethod.Text) > 0 Then
                    Row = New clsExport
                    Row.CreateFromXML(StrArray(ChunkNum))
                    If Not MyBase.Added(Row) Then
                        Globals.modGlobals.cLog.AddAction("Unable to add Export " & Row.Title & " to project.")
                        CreateFromXML = False
                    End If
                End If
            Next
            StrArray = Nothing

        Catch ex As Exception
            CreateFromXML = False
            Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
    Public ReadOnly Property colExports() As clsCollection(Of clsExport)
        Get
            colExports = MyBase.colObjects
        End Get
    End Property
End Class
