Imports LibLorbeto.Compat
Imports LibLorbeto.Globals
Imports LibLorbeto.XMLClasses


''' <summary>
''' Character record. Its setters raise no events.
''' </summary>
Public Class clsCharacter
    Inherits clsBase

    Public Const ObjectName As String = "Character"
    ''' <summary>
    ''' Set to True by clsCharacters.AddChar once the collection accepts the record. Clear leaves it
    ''' unchanged, and it is not part of the XML.
    ''' </summary>
    Public AddedToProject As Boolean

    ''' <summary>
    ''' The text fields start as "" so the Length tests in DataAsXML work on a new record. If a
    ''' property stores Nothing, that test throws and DataAsXML returns "".
    ''' </summary>
    Private mvarFullName As String = ""
    Private mvarMajor As Boolean
    Private mvarBio As String = ""
    Private mvarGoals As String = ""
    ''' <summary>
    ''' The scene and word counts are neither written nor read as XML, and Clear does not reset
    ''' them.
    ''' </summary>
    Private mvarVPSceneCount As Integer
    Private mvarSceneCount As Integer
    Private mvarWordCount As Integer
    Private mvarVPSceneCountUnused As Integer

    ''' <summary>
    ''' clsCharacters.AlphaSortMajorMinor uses this flag to place major characters ahead of minor
    ''' ones.
    ''' </summary>
    Public Property Major() As Boolean
        Get
            Major = mvarMajor
        End Get
        Set(ByVal value As Boolean)
            mvarMajor = value
        End Set
    End Property

    Public Property SceneCount() As Integer
        Get
            SceneCount = mvarSceneCount
        End Get
        Set(ByVal value As Integer)
            mvarSceneCount = value
        End Set
    End Property

    Public Property VPSceneCount() As Integer
        Get
            VPSceneCount = mvarVPSceneCount
        End Get
        Set(ByVal value As Integer)
            mvarVPSceneCount = value
        End Set
    End Property

    Public Property VPSceneCountUnused() As Integer
        Get
            VPSceneCountUnused = mvarVPSceneCountUnused
        End Get
        Set(ByVal value As Integer)
            mvarVPSceneCountUnused = value
        End Set
    End Property

    Public Property WordCount() As Integer
        Get
            WordCount = mvarWordCount
        End Get
        Set(ByVal value As Integer)
            mvarWordCount = value
        End Set
    End Property

    ''' <summary>
    ''' Bio, Goals and FullName are written as CDATA by DataAsXML and read back with ExtractCData by
    ''' CreateFromXML.
    ''' </summary>
    Public Property Bio() As String
        Get
            Bio = mvarBio
        End Get
        Set(ByVal value As String)
            mvarBio = value
        End Set
    End Property

    Public Property Goals() As String
        Get
            Goals = mvarGoals
        End Get
        Set(ByVal value As String)
            mvarGoals = value
        End Set
    End Property

    Public Property FullName() As String
        Get
            FullName = mvarFullName
        End Get
        Set(ByVal value As String)
            mvarFullName = value
        End Set
    End Property

    ''' <summary>
    ''' Overloads hides the base class Clear by name. Base fields are reset first through BaseClear,
    ''' and AddedToProject keeps its value.
    ''' </summary>
    Public Overloads Sub Clear()
        BaseClear()
        mvarBio = ""
        mvarGoals = ""
        mvarMajor = False
        mvarFullName = ""
    End Sub

    ''' <summary>
    ''' Empty text fields and a False Major are left out. Returns "" if anything fails.
    ''' </summary>
    Public Function DataAsXML() As String
        Dim SBP As New System.Text.StringBuilder
        Dim XMLData As String
        Dim Indent As String

        Try
            ' Two tabs put each child element one level inside the CHARACTER tag, which has one
            ' tab.
            Indent = vbTab & vbTab
            SBP.AppendLine(vbTab & "<CHARACTER>")
            ' Base fields are written before the character's own, in whatever form BaseDataAsXML
            ' gives them.
            SBP.Append(BaseDataAsXML())
            If mvarBio.Length > 0 Then
                ' Free text goes in CDATA so markup characters in it do not break the surrounding
                ' XML.
                XMLData = Indent & cXml.EncloseCData(mvarBio, "<Bio>", "</Bio>")
                SBP.AppendLine(XMLData)
            End If
            If mvarGoals.Length > 0 Then
                XMLData = Indent & cXml.EncloseCData(mvarGoals, "<Goals>", "</Goals>")
                SBP.AppendLine(XMLData)
            End If
            If mvarFullName.Length > 0 Then
                XMLData = Indent & cXml.EncloseCData(mvarFullName, "<FullName>", "</FullName>")
                SBP.AppendLine(XMLData)
            End If
            If mvarMajor Then
                XMLData = Indent & cXml.EncloseBool(mvarMajor, "<Major>", "</Major>")
                SBP.AppendLine(XMLData)
            End If

            ' clsCharacters.WriteXML joins these records between CHARACTERS tags, and its
            ' UpdateFromXML splits them again at each closing CHARACTER tag.
            SBP.AppendLine(vbTab & "</CHARACTER>")
            ' The result is set only after the closing tag, so a failure part-way never returns a
            ' half-written record.
            DataAsXML = SBP.ToString()
        Catch ex As Exception
            ' Text already built in SBP is dropped. clsCharacters.WriteXML then appends only an
            ' empty line for this record.
            DataAsXML = ""
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function

    ''' <summary>
    ''' Clear runs first, so a failed base parse leaves the text fields empty and Major False, not
    ''' values from an earlier load.
    ''' </summary>
    Public Function CreateFromXML(ByVal XMLData As String) As Boolean
        Try
            Clear()
            ' Character fields are read only when the base part parses.
            ' clsCharacters.UpdateFromXML ignores this result and adds the record either way.
            If BaseCreateFromXML(XMLData) Then
                mvarMajor = cXml.ExtractBool(XMLData, "<Major>", "</Major>")
                mvarFullName = cXml.ExtractCData(XMLData, "<FullName>", "</FullName>")
                mvarBio = cXml.ExtractCData(XMLData, "<Bio>", "</Bio>")
                mvarGoals = cXml.ExtractCData(XMLData, "<Goals>", "</Goals>")
                CreateFromXML = True
            Else
                CreateFromXML = False
            End If
        Catch ex As Exception
            ' Fields assigned before the exception keep their new values. For instance, Major may
            ' be set while FullName is still "".
            CreateFromXML = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Function
End Class
