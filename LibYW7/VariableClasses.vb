' Project variables are stored as clsBase records with their generic fields reused: the
' conditional flag lives in Tags, the condition text in AKA and the value in DescText. clsVar
' writes one record as a PROJECTVAR element around the base XML, and clsVars writes every variable
' inside a PROJECTVARS block. Loading goes the other way: clsVars cuts the block into pieces,
' builds a clsVar from each piece that holds a PROJECTVAR tag, and adds it to the inherited
' collection. CreateFromXML empties the collection before loading, while UpdateFromXML adds to
' what is already there.
Option Explicit On
Option Strict On

Imports System.Text
Imports LibLorbeto
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals.modGlobals
Imports LibLorbeto.XMLClasses

Public Class clsVar
    Inherits clsBase

    Public Const ObjectName As String = "Var"

    Public Sub New()
        MyBase.New
    End Sub
    Public Shadows Sub Clear()
        Me.BaseClear()
    End Sub
    Public Property Conditional() As Boolean
        Get
            ' Only the exact string "1" reads as True; an empty or any other Tags value reads as
            ' False, and the setter only ever writes "1" or an empty string.
            If Me.Tags = "1" Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If value Then
                Me.Tags = "1"
            Else
                Me.Tags = ""
            End If
        End Set
    End Property
    Public Property ConditionString As String
        Get
            Return Me.AKA
        End Get
        Set(value As String)
            Me.AKA = value
        End Set
    End Property
    Public Property Value As String
        Get
            Return Me.DescText
        End Get
        Set(value As String)
            Me.DescText = value
        End Set
    End Property
    Public Function DataAsXML() As String
        ' If building fails, the exception is logged rather than rethrown and an empty string is
        ' returned.
        DataAsXML = ""
        Try
            Dim SB As New StringBuilder
            SB.AppendLine(vbTab & "<PROJECTVAR>")
            SB.Append(Me.BaseDataAsXML)
            SB.AppendLine(vbTab & "</PROJECTVAR>")
            DataAsXML = SB.ToString
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
    Public Function CreateFromXML(XMLData As String) As Boolean
        CreateFromXML = False
        Try
            ' Clearing first stops values from an earlier load carrying over into fields this XML
            ' does not set.
            Me.Clear()
            CreateFromXML = Me.BaseCreateFromXML(XMLData)
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
End Class

Public Class clsVars
    Inherits clsGenericBase(Of clsVar)

    Private cXml As New clsXml

    ''' <summary>
    ''' SBP is appended to in place, so after an exception it may already hold the opening tag and
    ''' some variables when False is returned.
    ''' </summary>
    Public Function WriteXML(ByRef SBP As StringBuilder) As Boolean
        WriteXML = True
        Try
            SBP.AppendLine(vbTab & "<PROJECTVARS>")
            For Each v As clsVar In colObjects
                SBP.AppendLine(v.DataAsXML)
            Next
            SBP.AppendLine(vbTab & "</PROJECTVARS>")
        Catch ex As Exception
            WriteXML = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
    Public Function CreateFromXML(XMLData As String) As Boolean
        Clear()
        CreateFromXML = UpdateFromXML(XMLData)
    End Function
    Public Sub RemoveByName(VarName As String)
        Dim lngCount As Integer
        ' Walks from the last position down to 1, so a removal does not shift items still to be
        ' checked; every variable with a matching Title goes, not just the first.
        For lngCount = Me.colObjects.Count To 1 Step -1
            If colObjects.Item(lngCount).Title = VarName Then
                colObjects.Remove(lngCount)
            End If
        Next
    End Sub
    Public Function UpdateFromXML(XMLData As String) As Boolean
        UpdateFromXML = True
        Try
            Dim strData(1) As String
            Dim lngCount As Integer
            cXml.ExtractXMLArray(XMLData, "<PROJECTVARS>", "</PROJECTVARS>", "</PROJECTVAR>", strData)

            For lngCount = 0 To strData.Length - 1
                ' Pieces without an opening PROJECTVAR tag are skipped.
                If Instr(1, strData(lngCount), "<PROJECTVAR>") > 0 Then
                    Dim var As New clsVar
                    var.CreateFromXML(strData(lngCount))
                    ' A variable that cannot be added is logged and makes the result False, but
                    ' the remaining pieces are still loaded.
                    If Not Added(var) Then
                        cLog.AddAction("Unable to add variable " & var.Title & " to project.")
                        UpdateFromXML = False
                    End If
                End If
            Next
            strData = Nothing
        Catch ex As Exception
            UpdateFromXML = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
    Public ReadOnly Property colVars As clsCollection(Of clsVar)
        Get
            Return colObjects
        End Get
    End Property
End Class
