' Adds an ArcMap command that lets the user define a new project and can store it as a feature in
' the project area layer. When the command is clicked, OnClick checks that the document is saved
' and that the focus map is the configured main view. It then calls StartNewProjectWp, which
' resolves the project area and project point layers through the framework wrapper and stores them
' in m_apLayers. Finally it shows the new-project dialog with those layers. The dialog is held in
' the shared newProjectForm variable, which the form itself may set to Nothing. StartNewProjectWk
' writes a project area feature inside an edit session and rejects a name that is already used. An
' exception whose message is "20000" stands for a silent cancel, so the catch blocks do not show
' it.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.GeoAnalyst

Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9


Namespace HECGeoHMS9
''' <summary>
''' COM-visible command. The Reg and Unreg functions below add it to, and remove it from, ArcMap's
''' command category.
''' </summary>
<ComClass(StartNewProject.ClassId, StartNewProject.InterfaceId, StartNewProject.EventsId)> _
Public NotInheritable Class StartNewProject
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "Class GUIDs"
    ''' <summary>
    ''' These IDs must match the ComClass class ID above, or COM registration and the ComClass
    ''' interfaces will disagree.
    ''' </summary>
    Public Const ClassId As String = "7241306A-CAF4-4A05-B52E-97C70F129A10"
    Public Const InterfaceId As String = "A60B805D-6A1D-4743-8CE9-8199CFFA0C6B"
    Public Const EventsId As String = "5656EFB4-3CBB-4E9A-BFD6-2728E1BD78FC"
#End Region

#Region "Class members information"
    Private m_app As IApplication
    Private m_editor As IEditor
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Created in OnCreate. It supplies the tools category for the command's identity and is passed
    ''' to the dialog under the key "HMSCONFIG".
    ''' </summary>
    Private m_hmsConfig As HMSConfig
    ''' <summary>
    ''' Created with the instance. It is used only to resolve the project layers through the
    ''' framework wrapper.
    ''' </summary>
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions

    Private m_helpTopic As String

    ''' <summary>
    ''' Taken from the ApProgWorkMgr extension on the first click and kept for later clicks.
    ''' </summary>
    Private m_utilsGen As ApUtilsGen 'General Utility object
    ''' <summary>
    ''' Set only by StartNewProjectWp, and only when it returns 0. OnClick reads it right after that
    ''' call.
    ''' </summary>
    Private m_apLayers As ApLayers
#End Region



#Region "ESRI class registration functions"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Passes the CLSID registry key to the ArcMap command category so the command appears in
        ' the Customize dialog.
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Sub New()
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        ' Must be built before m_category is assigned, because the category is read from this
        ' configuration.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        ' Initialize private variables needed by other methods of this class.
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Start New Project "
        m_message = "Start a new project"
        ' For a category "C" this gives "C_Start New Project ", including the trailing space
        ' carried over from the caption.
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = helpFileName
        If apProgMgr IsNot Nothing Then
            ' The help topic is read from the framework configuration only when the program
            ' manager is loaded.
            m_helpTopic = apProgMgr.GetFunctionParam(configNodeName, "StartNewProject", apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
        End If
        ' An empty or missing topic falls back to the caption. StartNewProjectWp later trims that
        ' fallback and turns it into "Start_New_Project".
        m_helpTopic = IIf((m_helpTopic = ""), m_caption, m_helpTopic)

    End Sub


    Public Overrides Sub OnClick()

        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The focus map object also implements IActiveView, so the same reference is kept
            ' under that interface.
            m_activeview = m_map
            Dim pUID As New UIDClass

            ' Current ArcHydro Project View required before Start New project
            pUID = New UIDClass
            pUID.Value = "ApFramework9.ApProgWorkMgr"

            Dim pApHydroProgWorkMgr As ApProgWorkMgr
            ' The framework work manager is looked up by its ProgID. Without it there is no
            ' utility object or element naming, so the command stops.
            pApHydroProgWorkMgr = m_app.FindExtensionByCLSID(pUID)
            If pApHydroProgWorkMgr Is Nothing Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If

            If m_utilsGen Is Nothing Then m_utilsGen = pApHydroProgWorkMgr.pUtils

            ' When the document is not saved, the exception carries the integer 20000 converted to
            ' the text "20000". The catch block matches that text and ends the click without
            ' another message.
            Dim v1 As Boolean = m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False)
            If v1 = False Then
                Dim errorText As String = 20000
                Dim myError = New System.ApplicationException(errorText)
                Throw myError
            End If

            'Check that the Main View is the currently active View
            Dim sMxDocName As String = pApHydroProgWorkMgr.GetElementName(m_map)
            ' With no main view recorded yet, the active map becomes the main view. It is saved
            ' both to the configuration under GenerateProject/MainViewName and to the shared
            ' HMSConfig property.
            If HMSConfig.MainProjectViewName = "" Then
                apProgMgr.SetFunctionParam(configNodeName, "GenerateProject", "MainViewName", sMxDocName, "")
                HMSConfig.MainProjectViewName = sMxDocName
            ElseIf HMSConfig.MainProjectViewName <> sMxDocName Then
                ' When a different map is active, the user chooses: Yes makes it the main view in
                ' both places, and No ends the command before any layer work.
                Dim result As Integer = MsgBox("Main View '" & HMSConfig.MainProjectViewName & "' is not the active map." & vbCrLf & _
                                               "Would you like to use active map '" & sMxDocName & "' as Main View?", _
                                               (MsgBoxStyle.YesNo))
                If result = vbYes Then
                    apProgMgr.SetFunctionParam(configNodeName, "GenerateProject", "MainViewName", sMxDocName, "")
                    HMSConfig.MainProjectViewName = sMxDocName
                Else
                    Exit Sub
                End If
            End If

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Make the start new project form singleton
            If (Not newProjectForm Is Nothing) Then
                newProjectForm.Close()
            End If

            ' A nonzero result means the layer lookup failed or was cancelled and the user has
            ' already been told. m_apLayers is only valid after a 0 result.
            Dim ret As Integer = StartNewProjectWp(1)
            If (ret <> 0) Then Exit Sub

            Dim pAreaLayer As ApLayer
            pAreaLayer = m_apLayers.GetApLayerByTagName("ProjectArea")
            Dim pPointLayer As ApLayer = m_apLayers.GetApLayerByTagName("ProjectPoint")
            ' The resolved layers, configuration and utility object are handed to the dialog under
            ' fixed keys.
            Dim htParams As New Hashtable
            htParams.Add("ProjectArea", pAreaLayer)
            htParams.Add("ProjectPoint", pPointLayer)
            htParams.Add("HMSCONFIG", m_hmsConfig)
            htParams.Add("UTILSGEN", m_utilsGen)
            newProjectForm = New frmStartNewProject(m_app, htParams)
            ' Modal, so the code below runs only after the dialog closes.
            newProjectForm.ShowDialog()

            'newproject form might be set to null from within the form, null its to determine that the form is closed
            If newProjectForm Is Nothing Then Exit Sub
            'if newProjectForm is closed with cancel or Xing then end the pgm
            If newProjectForm.bOK = False Then
                ' Clears the shared reference so the next click starts with no dialog.
                newProjectForm = Nothing
                Exit Sub
            End If

            Dim nME As Integer
            ' The "inside" radio choice is stored as 1, and any other choice as 0, under
            ' GenerateProject/InsideMain.
            If newProjectForm.rdoInside.Checked Then
                nME = 1
            Else
                nME = 0
            End If
            apProgMgr.SetFunctionParam(configNodeName, "GenerateProject", "InsideMain", nME, "")

            Dim sMsg As String = "Project " & newProjectForm.cboProjectName.Text & " has been successfully defined."
            Dim forceMessage As String
            ' The success text uses the project name and target path read from the closed dialog
            ' and lists the two commands to run next.
            forceMessage = sMsg & vbCrLf & _
                           "Its target location is " & newProjectForm.SubProjectTargetPath & "." & vbCrLf & _
                           vbCrLf & _
                           "Next steps" & vbCrLf & _
                           vbTab & "1. Run 'Add Project Points' to define the outlet/inlet points for the project." & vbCrLf & _
                           vbTab & "2. Run 'Generate Project' to create the dataframe and the data for the project."
            apProgMgr.ShowMsgBox(forceMessage, m_caption, VBRUN.FormShowConstants.vbModeless, VBRUN.FormShowConstants.vbModal)

        Catch ex As Exception
            ' Every error is shown except the "20000" cancel marker.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then _
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' Returns 0 after resolving the project layers into m_apLayers. Returns 1 after any failure or
    ''' cancel, and a message has already been shown unless the wrapper reported error number 20000.
    ''' </summary>
    Private Function StartNewProjectWp(ByVal silent As Integer) As Integer
        Try

            'Get an array of four wrappers: program/function names and program/function parameters wrappers
            'pItemDef= progName,funcName, paramDefNames,  ParamValueDefault]
            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Return 1
            End If

            Dim pUID As New UIDClass
            pUID = New UIDClass
            pUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            ' The unique ID manager is found through the editor, not through the application. It
            ' must be loaded before layers can be registered.
            Dim pUniqueIDMgrExt As ApUniqueIDMgrExt.UniqueIDMgr = ApConfig.Editor.FindExtension(pUID)

            'Register the Project Area and project point layers
            If pUniqueIDMgrExt Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Return 1
            End If

            Dim ProjectAreaProjectPoint$ = "ProjectArea,ProjectPoint"
            Dim ZeroZero$ = "0,0"
            Dim TwoCoord$ = "2,2"
            Dim Empty$ = ""
            Dim FourOne$ = "4,1"
            Dim OneOne$ = "1,1"

            ' Ten definition entries for the two project layers, passed unchanged to the wrapper
            ' together with the call results and field list.
            Dim pItemDef() As Object = {ProjectAreaProjectPoint, ZeroZero, TwoCoord, ZeroZero, FourOne, OneOne, Empty, ProjectAreaProjectPoint, ProjectAreaProjectPoint, ProjectAreaProjectPoint}
            Dim FunctionName = "Start New Project"
            Dim pElementName As String = apProgMgr.GetElementName(apProgMgr.pMxDoc.FocusMap)


            Dim InputItem$ = CStr(ApModuleBasic.WrapperTypes.wpInput)

            ' The help link is the app path, the help file and "::/HEC-GeoHMS4.2.htm#" followed by
            ' the topic. Spaces in the topic become underscores, so " Start New Project " becomes
            ' "Start_New_Project".
            Dim lCallresults() As Object = {FunctionName, _
                                            getAppPath() & helpFileName & "::/HEC-GeoHMS4.2.htm#" & _
                                                    Replace(Trim(m_helpTopic), " ", "_"), _
                                            "", _
                                            InputItem, _
                                            pElementName, _
                                            configNodeName}


            ' Each entry begins with a layer tag and a field tag. It defines six ProjectPoint
            ' fields and five ProjectArea fields for the wrapper.
            Dim pListOfStrings As New Collection
            With pListOfStrings

                .Add("ProjectPoint,NAME, 0, 4, 20, 0, 1, Name, Name, Name")
                .Add("ProjectPoint,DESCRIPTION, 0, 4, 32, 0, 1, Description, Description, Description")
                .Add("ProjectPoint,TYPE, 0, 0, 1, 0, 1, Type, Type, Type")
                .Add("ProjectPoint,PROJECTID, 0, 1, 8, 0, 1, ProjectID, ProjectID, ProjectID")
                .Add("ProjectPoint,ISDONE, 0, 1, 2, 0, 1, IsDone, IsDone, IsDone")
                .Add("ProjectPoint,ISINTERACTIVE, 0, 1, 2, 0, 1, IsInteractive, IsInteractive, IsInteractive")

                .Add("ProjectArea, NAME, 0, 4, 20, 0, 1, Name, Name, Name")
                .Add("ProjectArea, DESCRIPTION, 0, 4, 32, 0, 1, Description, Description, Description")
                .Add("ProjectArea, HYDROID, 0, 1, 8, 0, 1, HydroID, HydroID, HydroID")
                .Add("ProjectArea, ISDONE, 0, 0, 4, 0, 1, IsDone, IsDone, IsDone")
                .Add("ProjectArea, METADATA, 0, 4, 32, 0, 1, Metadata, Metadata, Metadata")


            End With

            ' On return, item 0 holds the resolved ApLayers. When that item is Nothing, item 1 may
            ' hold an ApError.
            Dim apLayersWp As dCollection = m_hmsFunctions.GetApLayersByWrapper(apProgMgr, pItemDef, lCallresults, pListOfStrings)


            ' A missing result is raised as an exception so the catch below shows the message and
            ' returns 1.
            If apLayersWp Is Nothing Then
                Dim errorText As String = "Problem with input themes.  Operation cancelled!"
                Dim myError = New System.ApplicationException(errorText)
                Throw myError
            End If

            Dim i As Integer = 0
            Dim pApLayers As ApLayers = apLayersWp.GetValue(i)
            Dim pApError As ApError = Nothing
            If pApLayers Is Nothing Then
                pApError = apLayersWp.GetValue(1)
                ' With neither layers nor an error object, the function returns 1 without any
                ' message.
                If pApError Is Nothing Then Return 1
                Dim errorText As String = "Problem with input themes.  Operation cancelled!"
                ' Error number 20000 is treated as a cancel and returns quietly. Other errors are
                ' shown with their own text placed before the general message.
                If pApError.Number <> 20000 Then
                    errorText = pApError.toString & " " & errorText
                    Dim myError = New System.ApplicationException(errorText)
                    Throw myError
                Else
                    Return 1
                End If
            Else
                ' An empty layer collection counts as a failure, not as success.
                If pApLayers.Count = 0 Then
                    Dim errorText As String = "Problem with input layers," & _
                                           "Operation cancelled!"
                    Dim myError = New System.ApplicationException(errorText)
                    Throw myError
                End If
                m_apLayers = pApLayers
            End If
            Return 0

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "StartNewProjectWk")
            Return 1
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Adds one project area feature named after the dialog's project name. Returns 0 on success
    ''' and 20003 on any failure. It reads newProjectForm, so the dialog must still be assigned when
    ''' this runs.
    ''' </summary>
    Private Function StartNewProjectWk(ByVal pApLayers As ApLayers, ByVal title As String) As Long
        Dim bEditStarted As Boolean = False
        Dim bOpStarted As Boolean = False
        Try
            Dim pAreaLayer As ApLayer = pApLayers.GetApLayerByTagName("ProjectArea")
            Dim pFeatureLayer As IFeatureLayer = pAreaLayer.pLayer
            Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass
            Dim pQueryFilter As New QueryFilterClass
            Dim pField As ApField = pAreaLayer.Fields.GetApFieldByTagName("NAME")
            pQueryFilter = New QueryFilterClass()
            ' Single quotes are doubled for the SQL literal, so Bob's Creek becomes 'Bob''s
            ' Creek'.
            pQueryFilter.WhereClause = pField.Name & " = '" & Replace(newProjectForm.cboProjectName.Text, "'", "''") & "'"
            ' Field positions are found by the names the layer's field tags resolve to, not by
            ' fixed column names.
            Dim projectNameIndex As Integer = pFeatureClass.FindField(pField.Name)
            pField = pAreaLayer.Fields.GetApFieldByTagName("DESCRIPTION")
            Dim projectDescIndex As Integer = pFeatureClass.FindField(pField.Name)
            pField = pAreaLayer.Fields.GetApFieldByTagName("ISDONE")
            Dim projectIsDoneIndex As Integer = pFeatureClass.FindField(pField.Name)

            Dim pfCursor As IFeatureCursor
            Dim pFeature As IFeature

            ' Only the first match matters, so the cursor is released right after one fetch. Any
            ' match means the name is already taken.
            pfCursor = pFeatureClass.Search(pQueryFilter, False)
            pFeature = pfCursor.NextFeature
            Marshal.ReleaseComObject(pfCursor)
            If pFeature IsNot Nothing Then
                Dim errorText As String = "Project with the same name exists. Please enter a new name!"
                Dim myError = New System.ApplicationException(errorText)
                Throw myError
            End If

            Dim pDataset As IDataset
            pDataset = pFeatureClass
            Dim workspace As IWorkspace
            workspace = pDataset.Workspace
            'Check versioned workspace registration
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)
            ApConfig.Editor.StartEditing(workspace)
            ' These flags record how far the edit setup got, so the catch block undoes only what
            ' was actually started.
            bEditStarted = True
            ApConfig.Editor.StartOperation()
            bOpStarted = True
            pFeature = pFeatureClass.CreateFeature()

            pFeature.Value(projectNameIndex) = newProjectForm.cboProjectName.Text
            pFeature.Value(projectDescIndex) = newProjectForm.txtDescription.Text
            ' A new project starts with IsDone set to 0.
            pFeature.Value(projectIsDoneIndex) = 0
            pFeature.Store()

            ApConfig.Editor.StopOperation("")
            bOpStarted = False
            ' Closes the operation before the session and keeps the edits (True).
            ApConfig.Editor.StopEditing(True)
            Return 0

        Catch ex As Exception
            ' When this function opened an edit session that is still open, the operation is closed and the edits are
            ' discarded so no partial feature is kept.
            If bEditStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                If bOpStarted Then ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' Shows every error except the "20000" cancel marker, using the caller's title.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then _
                                    MsgBox(ex.Message, MsgBoxStyle.Information, title)
            Return 20003
        Finally
        End Try
    End Function

End Class
End Namespace
