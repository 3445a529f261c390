' Provides an ArcMap tool that adds or removes outlet and inlet points in the ProjectPoint feature
' class of the current HMS project. OnClick caches the focus map, active view and graphics
' container, and OnMouseDown relies on them, so OnClick must run first. OnMouseDown checks that
' the document is saved and turns the modifier keys into the shared m_isRemove and m_isInlet
' flags. It then resolves the ProjectArea and ProjectPoint layers into m_apLayers through
' AddProjectPointsWp, converts the click into m_point and draws a temporary red marker.
' AddProjectPointsWk then edits inside its own editor session, either deleting confirmed points
' near the click or writing one new point tied to the project area's HydroID.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Namespace HECGeoHMS9
''' <summary>
''' The three GUID constants below feed this attribute, so the COM class, interface and event
''' identities stay fixed across registrations.
''' </summary>
<ComClass(AddProjectPoints.ClassId, AddProjectPoints.InterfaceId, AddProjectPoints.EventsId)> _
Public NotInheritable Class AddProjectPoints
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

    ''' <summary>
    ''' Set once in OnCreate from the hook and used by every later call to reach the document,
    ''' display and framework utilities.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_editor As ESRI.ArcGIS.Editor.IEditor
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    ''' <summary>
    ''' Built in OnCreate and supplies the toolbar category that also prefixes m_name.
    ''' </summary>
    Private m_hmsConfig As HMSConfig
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' Captured in OnClick; OnMouseDown adds the temporary marker to it and AddProjectPointsWk
    ''' removes that marker again.
    ''' </summary>
    Private m_graphCon As IGraphicsContainer
    Private m_dispTrans As IDisplayTransformation
    ''' <summary>
    ''' Map-space location of the last click, written by OnMouseDown and read by AddProjectPointsWk
    ''' both as the search centre for removal and as the shape of a new point.
    ''' </summary>
    Private m_point As IPoint
    ''' <summary>
    ''' Filled by AddProjectPointsWp on each click and passed on to AddProjectPointsWk.
    ''' </summary>
    Private m_apLayers As ApFramework9.ApLayers
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass()
    ''' <summary>
    ''' Set on each click when only Ctrl is held; it selects inlet naming, TYPE 1 and the source
    ''' code, and skips the one-outlet check.
    ''' </summary>
    Private m_isInlet As Boolean
    ''' <summary>
    ''' Set on each click when only Shift is held; it switches AddProjectPointsWk to its delete
    ''' path.
    ''' </summary>
    Private m_isRemove As Boolean
#Region "Component Category Registrar generated code"
    Public Const ClassId As String = "E9A75410-B773-4CE1-9555-D4252674363C"
    Public Const InterfaceId As String = "C42CC348-5F87-43C4-9592-DDAC1015DA10"
    Public Const EventsId As String = "B84241B9-EBB4-4827-927B-429AD6852124"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Registers the class in ArcMap's command component category, so the tool shows up in the
        ' Customize dialog.
        MxCommands.Register(regKey)
        'Add any COM registration code after the ArcGIS generated code
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Removes the component category entry added by Reg when the assembly is unregistered.
        MxCommands.Unregister(regKey)
        'Add any COM unregistration code after the ArcGIS generated code
    End Sub

#End Region

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Configures the tool's caption, status message, help file, bitmap and cursor when ArcMap
    ''' creates it; any exception is caught and ignored, so a failure leaves the remaining
    ''' properties unset.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            m_app = CType(hook, IApplication)

            ' Get the configuration using the Configuration class and put it as a
            ' member variable
            m_hmsConfig = New HMSConfig(m_app, True, "hms")

            ' The category is read before m_name is built, because the name is formed from it.
            m_category = m_hmsConfig.ToolsCategory

            ' Set the tool properties
            m_caption = "Add Project Points"
            m_message = "Click - Add Outlet, Ctrl + Click - Add Inlet Point, Shift + Click - Remove Point"
            m_name = m_category + "_" + m_caption 'unique id, non-localizable
            m_toolTip = m_caption
            m_helpFile = ApConfig.helpFileName
            ' The bitmap comes from a resource embedded in this assembly, so the name string must
            ' match the manifest resource name exactly.
            m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.QuareVik.AddProjectPoints.bmp"))
            m_cursor = System.Windows.Forms.Cursors.Cross
            ' The help topic is looked up only when the framework's program manager is loaded.
            If Not ApConfig.apProgMgr Is Nothing Then
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "AddProjectPoints", ApConfig.apProgMgr.getResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
            End If
            ' An empty topic from the framework falls back to the caption.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            m_helpTopic = "Start New Project"
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the tool is picked; it caches the focus map, its active view and the graphics
    ''' container that OnMouseDown and AddProjectPointsWk use, and it refuses to proceed when the
    ''' document is unsaved.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try

            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)
            m_graphCon = m_activeview.GraphicsContainer

            ' A cancelled save check is raised as the AP_TOOL_CANCELLED message, which the Catch
            ' below recognises and does not show as an error.
            If Not m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) Then
                Throw New System.ApplicationException(ApFramework9.ApKeyConstants.AP_TOOL_CANCELLED)
            End If
        Catch ex As Exception
            ' Every exception except the cancellation marker is shown to the user; the comparison
            ' ignores case.
            If StrComp(ex.Message, ApFramework9.ApKeyConstants.AP_TOOL_CANCELLED, CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Handles each left click. Shift (Shift = 1) means remove, Ctrl (Shift = 2) means add an
    ''' inlet, and any other value means add an outlet. For example Shift + Ctrl gives Shift = 3,
    ''' which matches neither test and adds an outlet.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            ' The saved-document check runs on every click, not only in OnClick, because the
            ' document can change between clicks.
            If Not m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) Then
                Throw New System.ApplicationException(ApFramework9.ApKeyConstants.AP_TOOL_CANCELLED)
            End If
            ' Right and middle clicks fall through and do nothing.
            If Button = 1 Then
                If Shift = 1 Then
                    ' Remove points under the mouse click
                    m_isRemove = True

                Else
                    m_isRemove = False
                    If Shift = 2 Then
                        ' Add Inlet Point
                        m_isInlet = True
                    Else
                        m_isInlet = False
                    End If
                End If

                'prepare function layers, field names and types
                Dim ret As Integer = AddProjectPointsWp(1)
                ' Any negative result from the layer setup stops the click quietly;
                ' AddProjectPointsWp has already shown its own message.
                If ret < 0 Then
                    Throw New System.ApplicationException(ApFramework9.ApKeyConstants.AP_TOOL_CANCELLED)
                End If

                ' get the utility object from the ApFramework
                Dim utils As ApFramework9.ApUtilsGen
                ' ApConfig.apProgMgr is dereferenced without a check here; AddProjectPointsWp has
                ' already returned -1 when it is Nothing.
                utils = ApConfig.apProgMgr.pUtils

                'create the feature at the clicked point
                Dim mxApl As IMxApplication
                mxApl = CType(m_app, IMxApplication)
                Dim screendisplay As IScreenDisplay = mxApl.Display.FocusScreen
                m_dispTrans = screendisplay.DisplayTransformation

                ' Converts the pixel position to map coordinates through the focus screen's
                ' display transformation; the result is kept in the shared m_point.
                m_point = m_dispTrans.ToMapPoint(X, Y)

                ' A red marker of size 6 shows where the point will go while the attribute form is
                ' open.
                Dim pColor As IColor = utils.GetRGBColor(255, 0, 0)

                'adds to current graphics layer
                Dim pElement As IElement = utils.CreateMarkerElement2(m_point, pColor, 6, 0)


                ' Removing earlier elements named ProjectPnt first keeps at most one temporary
                ' marker in the graphics container.
                m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
                m_hmsFunctions.SetElementName(pElement, "ProjectPnt")
                m_graphCon.AddElement(pElement, Nothing)
                m_activeview.Refresh()

                ' Both adding and removing go through AddProjectPointsWk, which reads m_isRemove,
                ' m_isInlet and m_point set just above.
                AddProjectPointsWk(m_apLayers, "Add Project Points")
            End If
        Catch ex As Exception
            If StrComp(ex.Message, ApFramework9.ApKeyConstants.AP_TOOL_CANCELLED, CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' Resolves the ProjectArea and ProjectPoint layers and their fields through the framework and
    ''' stores them in m_apLayers. It returns -1 on any failure or cancellation. On success nothing
    ''' assigns the result, so the Integer default 0 is returned, which the caller treats as
    ''' success.
    ''' </summary>
    Private Function AddProjectPointsWp(ByVal silent As Integer) As Integer
        '------------------------------------------------------------------------------------------
        ' Description: Add Project Points workflow
        '------------------------------------------------------------------------------------------
        Try
            ' Both the framework and the UniqueIDMgr editor extension are required; either one
            ' missing ends the method with -1 after a message.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                AddProjectPointsWp = -1
                GoTo quitFx
            End If

            Dim extUid As UID = New UIDClass()
            extUid.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            Dim mgrExt As ApUniqueIDMgrExt.UniqueIDMgr = CType(ApConfig.Editor.FindExtension(extUid), ApUniqueIDMgrExt.UniqueIDMgr)
            If mgrExt Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                AddProjectPointsWp = -1
                GoTo quitFx
            End If

            'layers and field Names needed (using app.LoadFunctionEx() framework calls)
            Dim pAppLayers, pLayerNames, pFieldNames, pFieldTypes, pCodedValueNames, pCodedValueCodes, pCodedValueDefaults As String
            ' Each comma-separated list holds one entry per layer, in the same ProjectArea,
            ' ProjectPoint order, so the lists must keep the same length and order when a layer is
            ' added.
            pAppLayers = "ProjectArea,ProjectPoint"
            pFieldNames = "0,0"
            pFieldTypes = "2,2"
            pCodedValueNames = "0,0"
            pCodedValueCodes = "4,1"
            pCodedValueDefaults = "1,1"
            pLayerNames = "ProjectArea,ProjectPoint"
            ' The fixed order of this array is the parameter layout that GetApLayersByWrapper
            ' expects.
            Dim [paramArray]() As Object = {pAppLayers, pFieldNames, pFieldTypes, pCodedValueNames, pCodedValueCodes, pCodedValueDefaults, "", pLayerNames, "ProjectArea,ProjectPoint", "ProjectArea,ProjectPoint"}

            'run workflow
            Dim title As String = "Add Project Points"
            ' The focus map's element name is passed to the framework as the function name.
            Dim functionName As String = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            ' Index into the returned collection where the resolved ApLayers sit; index 1 is read
            ' for an ApError when they are missing.
            Const retMapDataset As Integer = 0
            Dim colFuncParam As New Collection
            With colFuncParam
                ' Each entry names a layer and a field tag, followed by the settings the framework
                ' uses to match or create that field; the tags NAME, PROJECTID, TYPE and HYDROID
                ' are looked up again in AddProjectPointsWk.
                .Add("ProjectPoint,NAME, 0, 4, 20, 0, 1, Name, Name, Name")
                .Add("ProjectPoint,DESCRIPTION, 0, 4, 32, 0, 1, Description, Description, Description")
                .Add("ProjectPoint,TYPE, 0, 0, 1, 0, 1, Type, Type, Type")
                .Add("ProjectPoint,HYELEMTYPE, 0, 0, 1, 0, 1, HyElemType, HyElemType, HyElemType")
                .Add("ProjectPoint,PROJECTID, 0, 1, 8, 0, 1, ProjectID, ProjectID, ProjectID")
                .Add("ProjectPoint,HYDROID, 0, 1, 8, 0, 1, HydroID, HydroID, HydroID")
                .Add("ProjectArea,NAME, 0, 4, 20, 0, 1, Name, Name, Name")
                .Add("ProjectArea,HYDROID, 0, 1, 8, 0, 1, HydroID, HydroID, HydroID")
            End With

            'prepare function input layers and fields - new interface addition to the application object (AppRef)
            Dim aplayers As ApFramework9.dCollection = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, [paramArray], _
              New Object() {title, ApConfigBasic.getAppPath() & ApConfig.helpFileName & _
              "::/BrinoDor4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), "", CStr(retMapDataset), functionName, ApConfig.configNodeName}, colFuncParam)
            ' The help reference is the help file plus an anchor built from the topic with spaces
            ' turned into underscores, so "Start New Project" becomes "#Start_New_Project".
            If aplayers Is Nothing Then
                Throw New System.ApplicationException("Problem with input themes.  Operation cancelled!")
            Else
                m_apLayers = CType(aplayers.GetValue(retMapDataset), ApFramework9.ApLayers)
                ' When no layers come back, the error object tells a user cancellation apart from
                ' a real failure; only a real failure is reported, but both return -1.
                If m_apLayers Is Nothing Then
                    'output should have been set in load function (as subtype)
                    Dim errorLayers As ApFramework9.ApError = CType(aplayers.GetValue(1), ApFramework9.ApError)
                    If errorLayers Is Nothing Then 'exists only if not all layers were loaded
                        Return -1
                    ElseIf errorLayers.Number <> ApFramework9.ApKeyConstants.AP_TOOL_CANCELLED Then
                        AddProjectPointsWp = -1
                        Throw New System.ApplicationException(errorLayers.toString() & " " & "Problem with input themes.  Operation cancelled!")
                    End If
                    Return -1
                End If

                ' Every listed layer is required, so an empty collection is treated as a failure.
                If m_apLayers.Count = 0 Then 'all possible layers should be loaded (layers are not set optional)
                    'should not happen
                    AddProjectPointsWp = -1
                    Throw New System.ApplicationException("Problem with input layers,Operation cancelled!")
                End If
            End If
        Catch ex As Exception
            ' Exceptions thrown above land here, so they are always shown with the method name as
            ' the title and then turned into -1.
            AddProjectPointsWp = -1
            MsgBox(ex.Message, MsgBoxStyle.Information, "AddProjectPointsWp")
        End Try
quitFx:
    End Function

    ''' <summary>
    ''' Performs the edit inside one editor operation. In remove mode it deletes confirmed points;
    ''' otherwise it collects a name and description in frmProjectPoints and creates a point
    ''' carrying the project area's HydroID as PROJECTID. It returns 0 on success and 20003 after an
    ''' exception. The GoTo exits leave the default 0.
    ''' </summary>
    Private Function AddProjectPointsWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        '------------------------------------------------------------------------------------------
        'Description: Add Project Points workflow
        '------------------------------------------------------------------------------------------

        Dim ipDataset As IDataset
        Dim ipFeatureClass As IFeatureClass
        Dim mapLayer As IFeatureLayer
        Dim iWorkspace As IWorkspace
        Dim ans As Boolean
        ' Records whether this call opened the edit session, so the Finally block closes only a
        ' session it opened.
        Dim editStarted As Boolean = False
        Dim apLayer As ApFramework9.ApLayer
        Dim codedDomain As ICodedValueDomain
        Dim tblRow As IFeature
        Dim descriptionfield As Integer
        Dim typefield As Integer
        Dim hyelemtypefield As Integer
        Dim projectIDfield As Integer
        ' Number appended to the default point name and description.
        Dim virtualOrder As Integer
        Dim nameField As Integer
        Dim apAreaLayer As ApFramework9.ApLayer
        Dim ipAreaFClass As IFeatureClass
        Dim pAreaLayer As IFeatureLayer
        Dim idxhydroID As Integer
        Dim pFeature As frmProjectPoints
        Dim pQFilter As IQueryFilter
        Dim pName, projNeName As String
        Dim pQFilter2 As IQueryFilter
        Dim pGeom As IGeometry
        Dim pHOutletFeature As IFeature
        Dim pHOutletFCursor As IFeatureCursor
        Dim pSFilter As ISpatialFilter
        Dim pTOp As ITopologicalOperator
        Dim pProjPointFeature As IFeature
        Dim pProjPointFCursor As IFeatureCursor
        Dim pProjIDField, pTypeField As ApFramework9.ApField

        Try
            ans = False
            ' Adding a point needs an open new-project form for the project name; removing does
            ' not, so projNeName stays empty in remove mode.
            If Not m_isRemove Then
                If HMSNewProjectForms.newProjectForm Is Nothing Then
                    MsgBox("No new project defined, start a new project and try again!", , m_caption)
                    GoTo quitFx
                End If
                projNeName = HMSNewProjectForms.newProjectForm.cboProjectName.Text
            End If

            apLayer = apLayers.GetApLayerByTagName("ProjectPoint")
            mapLayer = CType(apLayer.pLayer, IFeatureLayer)
            ipFeatureClass = mapLayer.FeatureClass
            ipDataset = CType(ipFeatureClass, IDataset)
            iWorkspace = ipDataset.Workspace

            ' Called before editing starts on the ProjectPoint workspace.
            m_utilsGen.Try2RegisterAsVersioned(ipDataset, True)

            ApConfig.Editor.StartEditing(iWorkspace)
            editStarted = True
            ApConfig.Editor.StartOperation()

            ' Remove mode searches for ProjectPoint features that intersect a buffer of the click,
            ' with the document's search tolerance as the radius, and asks about each match in
            ' turn.
            If m_isRemove Then
                ' remove points
                pSFilter = New SpatialFilter

                pTOp = CType(m_point, ITopologicalOperator)
                pGeom = pTOp.Buffer(m_doc.SearchTolerance)
                With pSFilter
                    .Geometry = pGeom
                    .GeometryField = ipFeatureClass.ShapeFieldName
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                End With
                pProjPointFCursor = ipFeatureClass.Search(pSFilter, False)
                ' ans starts True so that the deletions are saved when the loop ends normally.
                ans = True
                pProjPointFeature = pProjPointFCursor.NextFeature
                While Not pProjPointFeature Is Nothing
                    pName = "Please confirm to remove the selected point: "

                    'give opportunity to cancel edit here
                    pName = pName & vbCrLf & "PROJECTID=" & m_utilsGen.GetValue(pProjPointFeature, "PROJECTID")
                    pName = pName & vbCrLf & "NAME=" & m_utilsGen.GetValue(pProjPointFeature, "NAME")
                    pName = pName & vbCrLf & "DESCRIPTION=" & m_utilsGen.GetValue(pProjPointFeature, "DESCRIPTION")
                    pName = pName & vbCrLf & "HYDROID=" & m_utilsGen.GetValue(pProjPointFeature, "HYDROID")
                    pName = pName & vbCrLf & ipFeatureClass.OIDFieldName & "=" & pProjPointFeature.OID

                    ' Yes deletes this point, No keeps it and moves on, and Cancel stops the loop
                    ' with ans False. StopEditing(False) in the Finally block then discards every
                    ' deletion made in this pass, including earlier Yes answers.
                    Select Case MsgBox(pName, MsgBoxStyle.YesNoCancel)
                        Case MsgBoxResult.Yes
                            pProjPointFeature.Delete()
                        Case MsgBoxResult.Cancel
                            ans = False
                            Exit While
                    End Select

                    pProjPointFeature = pProjPointFCursor.NextFeature
                End While

                ' The search cursor is a COM object, so it is released at once.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pProjPointFCursor)

                pProjPointFCursor = Nothing
                m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
                AddProjectPointsWk = 0
                ' Leaving the Try through GoTo still runs the Finally block, which ends the edit
                ' session and clears the marker.
                GoTo quitfxOK
            End If
            'add point
            'check for an existing ProjectArea featureClass - if found, grab the last Hydroid value for defitinf hydroID
            apAreaLayer = apLayers.GetApLayerByTagName("ProjectArea")
            pAreaLayer = CType(apAreaLayer.pLayer, IFeatureLayer)
            ipAreaFClass = pAreaLayer.FeatureClass

            ' Field indexes are found through the framework's field tags, so renamed fields still
            ' map correctly.
            nameField = ipFeatureClass.FindField(CType(apLayer.Fields.GetApFieldByTagName("NAME"), ApFramework9.ApField).Name)
            projectIDfield = ipFeatureClass.FindField(CType(apLayer.Fields.GetApFieldByTagName("PROJECTID"), ApFramework9.ApField).Name)
            typefield = ipFeatureClass.FindField(CType(apLayer.Fields.GetApFieldByTagName("TYPE"), ApFramework9.ApField).Name)
            hyelemtypefield = ipFeatureClass.FindField(CType(apLayer.Fields.GetApFieldByTagName("HYELEMTYPE"), ApFramework9.ApField).Name)
            ' The HYELEMTYPE field's coded domain supplies the sink and source codes below; it is
            ' Nothing when the field has no coded value domain.
            codedDomain = CType(ipFeatureClass.Fields.Field(hyelemtypefield).Domain, ICodedValueDomain)
            descriptionfield = ipFeatureClass.FindField(CType(apLayer.Fields.GetApFieldByTagName("DESCRIPTION"), ApFramework9.ApField).Name)
            idxhydroID = ipAreaFClass.FindField(CType(apAreaLayer.Fields.GetApFieldByTagName("HYDROID"), ApFramework9.ApField).Name)
            ' The value HMSFunctions.SortValue returns for the OID field, plus one, becomes the
            ' default number; if it returns 7, the defaults are Outlet8 or Inlet8.
            virtualOrder = HMSFunctions.SortValue(ipFeatureClass, ipFeatureClass.OIDFieldName, False, Nothing)
            virtualOrder = virtualOrder + 1
            ' Only one point form exists at a time, so an earlier one is closed before a new one
            ' is made and stored in the shared HMSProjectPointsForms slot.
            If Not HMSProjectPointsForms.projectPointsForm Is Nothing Then
                HMSProjectPointsForms.projectPointsForm.Close()
            End If

            pFeature = New frmProjectPoints
            HMSProjectPointsForms.projectPointsForm = pFeature
            If projNeName <> "" Then HMSProjectPointsForms.projectPointsForm.setTitle("Project Points for " & projNeName)

            If m_isInlet Then
                HMSProjectPointsForms.projectPointsForm.txtPointName.Text = "Inlet" & virtualOrder
                HMSProjectPointsForms.projectPointsForm.txtDescription.Text = "Inlet" & virtualOrder
            Else 'outlet
                HMSProjectPointsForms.projectPointsForm.txtPointName.Text = "Outlet" & virtualOrder
                HMSProjectPointsForms.projectPointsForm.txtDescription.Text = "Outlet" & virtualOrder
            End If
            ' The dialog is modal, so the code below runs only after the user closes it.
            HMSProjectPointsForms.projectPointsForm.ShowDialog()

            ' A form that cleared the shared reference is treated as cancelled; the marker is
            ' removed and the cancellation marker is thrown so no message appears.
            If HMSProjectPointsForms.projectPointsForm Is Nothing Then ' Form was user cancelled
                m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
                m_activeview.Refresh()
                Throw New System.ApplicationException(ApFramework9.ApKeyConstants.AP_TOOL_CANCELLED)
            Else
                ' A form closed without OK ends the method quietly; nothing has been created yet,
                ' so closing the session with ans False loses nothing.
                If Not HMSProjectPointsForms.projectPointsForm.bOk Then
                    HMSProjectPointsForms.projectPointsForm.Close()
                    m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
                    m_activeview.Refresh()
                    GoTo quitFx
                End If
            End If

            'p check for the featureclass from the newProject form
            pProjIDField = apAreaLayer.Fields.GetApFieldByTagName("NAME")
            pQFilter2 = New QueryFilterClass
            With pQFilter2
                ' The project area is matched by NAME against the new-project form's current name,
                ' with single quotes doubled for SQL; "Mill's Run" becomes 'Mill''s Run'.
                .WhereClause = pProjIDField.Name & " = '" & Replace(HMSNewProjectForms.newProjectForm.cboProjectName.Text, "'", "''") & "'"
            End With

            pHOutletFCursor = ipAreaFClass.Search(pQFilter2, False)
            pHOutletFeature = pHOutletFCursor.NextFeature
            ' A new point needs an existing project area with a HydroID, because that HydroID
            ' becomes the point's PROJECTID.
            If pHOutletFeature Is Nothing Then
                Throw New System.ApplicationException("Project area for the defined project is not found, define a new project and try again!")
            End If
            If IsDBNull(pHOutletFeature.Value(idxhydroID)) Then
                Throw New System.ApplicationException("Project area does not have HydroID, check the UniqueID manager!")
            End If

            ' A project may have any number of inlets but only one outlet. TYPE 0 marks an outlet,
            ' so an existing TYPE 0 point with this PROJECTID blocks a second one.
            If Not m_isInlet Then ' check to see if there is an outlet already defined for the project area
                ' check for an outlet
                pTypeField = apLayer.Fields.GetApFieldByTagName("TYPE")
                pProjIDField = apLayer.Fields.GetApFieldByTagName("PROJECTID")
                pQFilter = New QueryFilterClass
                With pQFilter
                    .WhereClause = pProjIDField.Name & " = " & pHOutletFeature.Value(idxhydroID) & " AND " & pTypeField.Name & " = " & 0
                End With
                pProjPointFCursor = ipFeatureClass.Search(pQFilter, False)
                pProjPointFeature = pProjPointFCursor.NextFeature
                If Not pProjPointFeature Is Nothing Then
                    Throw New System.ApplicationException("More than one outlet can not be defined for a Project!")
                End If
            End If

            tblRow = ipFeatureClass.CreateFeature
            tblRow.Shape = m_point
            ' Empty text boxes leave NAME or DESCRIPTION unset rather than writing an empty
            ' string.
            If HMSProjectPointsForms.projectPointsForm.txtPointName.Text <> "" Then tblRow.Value(nameField) = HMSProjectPointsForms.projectPointsForm.txtPointName.Text
            If HMSProjectPointsForms.projectPointsForm.txtDescription.Text <> "" Then tblRow.Value(descriptionfield) = HMSProjectPointsForms.projectPointsForm.txtDescription.Text

            ' The sink and source codes come from the domain; when a lookup returns an empty
            ' string, the constant itself is stored instead.
            Dim SINKcode As String = HMSFunctions.ReturnCodedValueDomainCode2(codedDomain, HMSConfig.C_SINK)
            Dim SOURCEcode As String = HMSFunctions.ReturnCodedValueDomainCode2(codedDomain, HMSConfig.C_SOURCE)

            SINKcode = IIf(SINKcode = "", HMSConfig.C_SINK, SINKcode)
            SOURCEcode = IIf(SOURCEcode = "", HMSConfig.C_SOURCE, SOURCEcode)

            ' Errors while setting TYPE and HYELEMTYPE are absorbed here, so the point is still
            ' stored; a message appears only when the domain is missing.
            Try
                If m_isInlet Then
                    tblRow.Value(typefield) = 1
                    tblRow.Value(hyelemtypefield) = SOURCEcode
                Else
                    tblRow.Value(typefield) = 0
                    tblRow.Value(hyelemtypefield) = SINKcode

                End If
            Catch ex As Exception
                If codedDomain Is Nothing Then ApConfigBasic.ShowMsg("Domains missing for the Point Type Field." & vbCrLf & _
                  "Make sure files GeoHMSSchema.mdb and BrinoDor.xml exist in:" & vbCrLf & ApConfig.appPath & vbCrLf & vbCrLf & ex.ToString, _
                  MsgBoxStyle.OkOnly, "", False, -1)
            End Try

            ' Links the point to its project area through the area's HydroID.
            tblRow.Value(projectIDfield) = pHOutletFeature.Value(idxhydroID)
            tblRow.Store()
            ' Marks the session for saving; the Finally block passes ans to StopEditing.
            ans = True
            ' Both layers' renderers are reset so the new point shows with the current symbology.
            m_hmsFunctions.setApLayerRenderer(apLayer, Nothing, "")
            m_hmsFunctions.setApLayerRenderer(apAreaLayer, Nothing, "")

            m_doc.UpdateContents()
            AddProjectPointsWk = 0


        Catch ex As Exception
            ' Any failure after editing starts sets ans False, so StopEditing discards the
            ' operation's changes.
            ans = False
            If StrComp(ex.Message, ApFramework9.ApKeyConstants.AP_TOOL_CANCELLED, CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, title)
            AddProjectPointsWk = 20003
        Finally
            ' The Finally block runs on every exit, including the GoTo paths, and does the shared
            ' cleanup.
            m_activeview.Refresh()

            ' Both cursors may still be open after an exception, so each is released only when it
            ' was created.
            If Not pHOutletFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pHOutletFCursor)
                pHOutletFCursor = Nothing
            End If
            If Not pProjPointFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pProjPointFCursor)
                pProjPointFCursor = Nothing
            End If

            ' The shared form reference is cleared so the next click starts with a fresh form.
            If Not HMSProjectPointsForms.projectPointsForm Is Nothing Then
                HMSProjectPointsForms.projectPointsForm.Close()
                HMSProjectPointsForms.projectPointsForm = Nothing
            End If

            If Not (ApConfig.Editor Is Nothing) Then
                ' StopOperation and StopEditing run only inside the edit session this function
                ' started, so exits before StartEditing leave any other session alone.
                If editStarted AndAlso (ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing) Then
                    ApConfig.Editor.StopOperation("Project Points")
                    ApConfig.Editor.StopEditing(ans)
                End If
            End If

            ' The temporary marker is always removed at the end, so it is visible only while the
            ' click is being handled.
            m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
        End Try
quitfxOK:
quitFx:
    End Function

    ''' <summary>
    ''' Always allows ArcMap to switch away from this tool.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Return True
    End Function

End Class
End Namespace
