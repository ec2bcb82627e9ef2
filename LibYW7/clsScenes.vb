' Holds a project's scenes in the inherited collection, loads them from a SCENES XML block and
' writes them back out. Each scene's Saved event is relayed as DidSomething. Loading runs
' CreateFromXML, then UpdateFromXML, then AddScene for each scene. AddScene attaches the Saved
' handler only when the add succeeds, and RemoveSceneByID detaches it before removing. For version
' 5 projects the scene text lives in separate RTF files under the RTF5 folder: loading reads each
' scene's file and SaveScenesText writes them, while LoadingNum reports progress during a load.
Option Explicit On
Option Strict On

Imports System.Text
Imports LibLorbeto
Imports LibLorbeto.Compat.CompatStd
Imports LibLorbeto.Globals.modGlobals
Imports LibLorbeto.XMLClasses

Public Class clsScenes
    Inherits clsGenericBase(Of clsScene)

    Private cXml As New clsXml

    Public Event LoadingNum(Scenenum As Integer)
    Public Event SavingNum(Scenenum As Integer)
    Public Event DidSomething(DidWhat As eDidWhat, ToWhat As eRecord, ID As Integer)

    Public Function SceneByIndex(Index As Integer) As clsScene
        Try
            Return ByIndex(Index)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function SceneByID(ID As Integer) As clsScene
        Try
            Return ByID(ID)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' On success the scene is flagged AddedToProject and its Saved event is forwarded; on failure
    ''' any handler is detached, and RemoveHandler does nothing if none was attached.
    ''' </summary>
    Public Function AddScene(ByRef Scene As clsScene) As Boolean
        Try
            If Added(Scene) Then
                Scene.AddedToProject = True
                AddScene = True
                AddHandlers(Scene)
            Else
                RemoveHandlers(Scene)
                AddScene = False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Each ID is looked up as a key in colObjects, and IDs with no matching scene are skipped
    ''' without notice. The SCENES wrapper is indented two tabs, one more than in DataAsXML.
    ''' </summary>
    Public Function SelectedScenesAsXML(colIDS As clsCollection(Of Integer), UsingYWVersion As Integer) As String
        SelectedScenesAsXML = ""
        Dim SB As New StringBuilder
        Try
            SB.AppendLine(vbTab & vbTab & "<SCENES>")
            For Each strScene As String In colIDS
                If colObjects.Contains(strScene) Then
                    Dim Scene As clsScene = colObjects.Item(strScene)
                    SB.AppendLine(Scene.DataAsXML(UsingYWVersion))
                End If
            Next
            SB.AppendLine(vbTab & vbTab & "</SCENES>")
            SelectedScenesAsXML = SB.ToString
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DataAsXML(UsingYWVersion As Integer) As String
        Dim SB As New StringBuilder
        Try
            SB.AppendLine(vbTab & "<SCENES>")
            For Each scene As clsScene In colObjects
                SB.AppendLine(scene.DataAsXML(UsingYWVersion))
            Next
            SB.AppendLine(vbTab & "</SCENES>")
            Return SB.ToString
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Sub RemoveSceneByID(ID As Integer)
        ' Detaching the Saved handler first means the removed scene no longer raises DidSomething
        ' through this collection; an unknown ID is only logged.
        If IDUsed(ID) Then
            RemoveHandlers(SceneByID(ID))
            RemoveByID(ID)
        Else
            cLog.AddAction("Tried to remove scene ID " & ID & " but it's not in the project.")
        End If
    End Sub
    ''' <summary>
    ''' Clear runs outside the Try, so the collection is already empty if loading then fails, and
    ''' the exception reaches the caller.
    ''' </summary>
    Public Function CreateFromXML(XMLData As String, UsingYWVersion As Integer, ProjectPath As String) As Boolean
        'reset the collection object
        Clear()
        'populate from XML
        Try
            Return UpdateFromXML(XMLData, UsingYWVersion, ProjectPath)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Private Function UpdateFromXML(XMLData As String, UsingYWVersion As Integer, ProjectPath As String) As Boolean
        UpdateFromXML = True
        Try
            Dim strData(1) As String
            Dim lngCount As Integer
            cXml.ExtractXMLArray(XMLData, "<SCENES>", "</SCENES>", "</SCENE>", strData)

            For lngCount = 0 To strData.Length - 1
                ' The opening-tag test ignores case, so SCENE and Scene both match. LoadingNum
                ' reports the 1-based piece position, not a count of scenes loaded.
                If Instr(1, strData(lngCount), "<Scene>", CompareMethod.Text) > 0 Then
                    RaiseEvent LoadingNum(lngCount + 1)

                    Dim Scene As New clsScene
                    Scene.CreateFromXML(strData(lngCount), UsingYWVersion)
                    ' For version 5 the text comes from the scene's RTF file, and a failed read
                    ' aborts the whole load.
                    If UsingYWVersion = 5 Then
                        If Not Scene.LoadRTFV5(ProjectPath) Then Throw New Exception("Unable to load RTF file " & Scene.RTFFilename)
                    End If
                    ' Scenes with an ID of 0 or less are dropped without error, while a failed add
                    ' aborts loading.
                    If Scene.ID > 0 Then
                        If Not AddScene(Scene) Then
                            Throw New Exception("Unable to add scene " & Scene.Title & " to project.")
                        End If
                    End If
                End If
            Next
            strData = Nothing
        Catch ex As Exception
            UpdateFromXML = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Passes on a scene's Saved event as DidSomething with eDidWhat.Saved, eRecord.eScene and that
    ''' scene's ID.
    ''' </summary>
    Private Sub Handle_Saved(ID As Integer)
        RaiseEvent DidSomething(eDidWhat.Saved, eRecord.eScene, ID)
    End Sub
    Private Sub RemoveHandlers(ByRef Scene As clsScene)
        Try
            RemoveHandler Scene.Saved, AddressOf Handle_Saved
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    Private Sub AddHandlers(ByRef Scene As clsScene)
        Try
            AddHandler Scene.Saved, AddressOf Handle_Saved
        Catch ex As Exception
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Each scene is saved on its own, so one failure does not stop the rest. A save returning
    ''' False, or one that throws (it is logged), sets the result to False.
    ''' </summary>
    Public Function SaveScenesText(ProjectPath As String) As Boolean
        SaveScenesText = True
        ' Any exception from creating the folder is swallowed, and saving goes on regardless.
        Dim ScenesPath As String = RTFPathV5(ProjectPath)
        Try
            cFile.MkMissingDir(ScenesPath)
        Catch ex As Exception
            'probably already there.
        End Try
        Try
            For Each scene As clsScene In colObjects
                Try
                    If Not scene.SaveRTFV5(ProjectPath) Then
                        cLog.Add("Could not save scene file " & scene.RTFFilename)
                        SaveScenesText = False
                    End If
                Catch ex As Exception
                    SaveScenesText = False
                    cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
                End Try
            Next
        Catch ex As Exception
            SaveScenesText = False
            cLog.AddAction(ex, System.Reflection.MethodBase.GetCurrentMethod)
            Throw ex
        End Try
    End Function

End Class
