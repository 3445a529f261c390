' An ArcMap tool that lets the user click an existing project point and turn it into the HMS
' element currently chosen in the element list, such as a reservoir, diversion or source. OnClick
' caches the focus map, its active view and graphics container, and OnMouseDown relies on them, so
' the tool must be activated before a click is handled. On a left click, AddHMSElementsWp resolves
' the ProjectPoint layer through the framework into m_apLayers, a red marker named "ProjectPnt" is
' drawn at the click, and AddHMSElementsWk edits the single feature under m_point inside an edit
' session. An exception whose message is "20000" is used throughout as a quiet cancel that shows
' no message box.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports ApFramework9
Imports ApUniqueIDMgr
Imports ApUniqueIDMgrExt


Namespace HECGeoHMS9
<ComClass(AddHMSElements.ClassId, AddHMSElements.InterfaceId, AddHMSElements.EventsId)> _
Public Class AddHMSElements
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' COM identities passed to the ComClass attribute; changing them makes ArcMap treat the tool
    ''' as a different registered command.
    ''' </summary>
    Public Const ClassId As String = "f35ffafe-30ef-454e-a22b-a824c933e319"
    Public Const InterfaceId As String = "5ef07b26-1dd1-45f9-a7eb-5070bffae376"
    Public Const EventsId As String = "57ede782-22b7-40db-91a3-1b17098fb1fb"
#End Region

#Region "Class Members"
    ''' <summary>
    ''' Graphics container of the focus map, refreshed in OnClick; it holds the temporary
    ''' "ProjectPnt" marker that is added on each click and removed when the edit ends.
    ''' </summary>
    Private m_graphCon As IGraphicsContainer
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_hmsConfig As HMSConfig
    Private m_utilsGen As ApUtilsGen
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Click location in map units, set in OnMouseDown and buffered in AddHMSElementsWk to find the
    ''' project point.
    ''' </summary>
    Private m_point As IPoint
    ''' <summary>
    ''' Replaced in AddHMSElementsWp by the collection the framework resolves, then handed to
    ''' AddHMSElementsWk.
    ''' </summary>
    Private m_apLayers As ApLayers
    Private m_helpTopic As String
    Private m_projectPointsForm As frmProjectPoints
    Private m_dispTrans As IDisplayTransformation
    Private m_hmsFunctions As HMSFunctions
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Registers the class in the ArcMap commands category so it can be placed on a toolbar.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()
        m_utilsGen = New ApUtilsGenClass
        m_hmsFunctions = New HMSFunctions
    End Sub
#End Region

#Region "Base Tool Overrides"
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Setup runs only for an ArcMap hook; with any other hook m_app stays Nothing and the
            ' later handlers fail inside their own Try blocks.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)
                m_hmsConfig = New HMSConfig(m_app, True, "hms")
                Try
                    m_caption = "Add HMS Elements"
                    m_category = m_hmsConfig.ToolsCategory
                    m_message = "Add HMS Elements"
                    m_toolTip = m_caption
                    m_name = "AddHMSElements"
                    m_helpFile = ApConfig.helpFileName
                    If Not apProgMgr Is Nothing Then
                        m_helpTopic = apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), _
                                    "AddHMSElements", _
                                    apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic))
                    End If
                    ' Falls back to the caption when the framework is absent or no help topic is
                    ' configured.
                    m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                    ' The resource name must match the embedded bitmap; if it is missing, the
                    ' exception is reported by the inner Catch and the remaining properties after
                    ' it stay unset.
                    m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.HECGeoHMS9.element.bmp"))
                    m_cursor = System.Windows.Forms.Cursors.Cross

                    m_helpID = 227
                Catch ex As Exception
                    MsgBox("ApTool construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
                End Try
            End If
        Catch ex As Exception
            MsgBox("ApTool creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns this fixed text rather than m_toolTip, which was set to the caption in OnCreate.
    ''' </summary>
    Public Overrides ReadOnly Property Tooltip() As String
        Get
            Return "Change Project Point"
        End Get

    End Property

    Public Overrides ReadOnly Property Message() As String
        Get
            Return "Click on a project point to chnage to HMS element"
        End Get
    End Property

    Public Overrides Sub OnClick()
        Try
            ' Re-reads the document, map and view on every activation so a map switched since
            ' OnCreate is used; OnMouseDown and AddHMSElementsWp depend on these fields.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_graphCon = m_activeview.GraphicsContainer

            'ensure project document...
            If m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) = False Then
                ' The number is converted to the string "20000", which the Catch below recognises
                ' as a silent cancel.
                Dim sMsg As String = 20000
                Dim oEx As New System.ApplicationException(sMsg)
                Throw oEx
            End If

        Catch ex As Exception
            ' StrComp converts 20000 to "20000" and returns 0 on a text match, so only real errors
            ' reach the message box.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try


    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            'ensure project document...
            If m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) = False Then
                Dim sMsg As String = 20000
                Dim oEx As New System.ApplicationException(sMsg)
                Throw oEx
            End If

            ' Check for left button
            If Button = 1 Then
                ' AddHMSElementsWp returns 0 when it falls through on success and vbObjectError +
                ' 1 on failure; that value is negative, so the check below catches every failure
                ' path.
                Dim silent As Integer = AddHMSElementsWp(1)

                If silent < 0 Then
                    Dim sMsg As String = 20000
                    Dim oEx As New System.ApplicationException(sMsg)
                    Throw oEx
                End If

                ' Get the screen display of the application
                Dim mxApp As IMxApplication = m_app
                ' The focus screen's transformation converts the pixel coordinates of the click
                ' into map coordinates.
                Dim screenDisplay As IScreenDisplay = mxApp.Display.FocusScreen
                m_dispTrans = screenDisplay.DisplayTransformation

                m_point = m_dispTrans.ToMapPoint(X, Y)

                'create a marker element from point and add to map
                Dim color As IColor
                ' Pure red marker, created below at size 6.
                color = m_utilsGen.GetRGBColor(255, 0, 0)
                Dim markerElement As IMarkerElement
                markerElement = m_utilsGen.CreateMarkerElement2(m_point, color, 6, False)
                Dim element As IElement
                element = markerElement
                ' Any earlier marker is deleted first, so at most one element named "ProjectPnt"
                ' exists at a time.
                m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
                m_hmsFunctions.SetElementName(element, "ProjectPnt")
                m_graphCon.AddElement(element, 0)
                m_activeview.Refresh()

                'write/update project points
                Dim lRet As Long = AddHMSElementsWk(m_apLayers, "Add HMS Elements")
            End If
        Catch ex As Exception
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally

        End Try

    End Sub

#End Region

#Region "Workspace/Working"
    ''' <summary>
    ''' Describes the ProjectPoint layer and its fields, then asks the framework to bind them to a
    ''' map layer. It returns vbObjectError + 1 on any failure and otherwise ends without a Return,
    ''' giving 0.
    ''' </summary>
    Private Function AddHMSElementsWp(ByVal silent As Integer) As Long
        Dim sFilename As String = "HECGeoHMS.xml"
        Dim sMsg As String
        Try


            'Use the ApFramework loader:
            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Return vbObjectError + 1
            End If

            ' A fresh collection is built on each call, so layers resolved for an earlier click
            ' are discarded.
            m_apLayers = New ApLayersClass
            With m_apLayers
                Dim fld As ApField
                'no need to check for dataset existence
                'this layer is stand alone
                Dim apLayer As ApLayer = .Create("ProjectPoint", True)

                Dim pFields As ApFields = apLayer.Fields
                fld = pFields.Create("HYDROID")
                pFields.Add(fld)
                fld = pFields.Create("NAME", , esriFieldType.esriFieldTypeString)
                pFields.Add(fld)
                fld = pFields.Create("DESCRIPTION", , esriFieldType.esriFieldTypeString)
                pFields.Add(fld)
                fld = pFields.Create("PROJECTID", , esriFieldType.esriFieldTypeInteger)
                pFields.Add(fld)
                ' TYPE, HYELEMTYPE, ISDONE and ISINTERACTIVE are written later and so must exist.
                ' HYDROID, NAME, DESCRIPTION and PROJECTID are declared without that flag.
                fld = pFields.Create("TYPE", ApFramework9.ApFieldMustExist.apFieldMustExist, _
                    esriFieldType.esriFieldTypeInteger)
                pFields.Add(fld)
                fld = pFields.Create("HYELEMTYPE", ApFramework9.ApFieldMustExist.apFieldMustExist, _
                    esriFieldType.esriFieldTypeInteger)
                pFields.Add(fld)
                fld = pFields.Create("ISDONE", ApFramework9.ApFieldMustExist.apFieldMustExist, _
                    esriFieldType.esriFieldTypeInteger)
                pFields.Add(fld)
                fld = pFields.Create("ISINTERACTIVE", ApFramework9.ApFieldMustExist.apFieldMustExist, _
                    esriFieldType.esriFieldTypeInteger)
                pFields.Add(fld)

                .Add(apLayer)
            End With

            ' Key/value settings for the framework, each keyed by a resource string, which the
            ' framework returns with the resolved layers.
            Dim dCol As dCollection = New dCollection
            dCol.Add(m_caption, apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkCaption))  'Progress bar title

            dCol.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpFile))
            dCol.Add(m_helpTopic, apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic))  'HelpTopic
            ' Zero is stored under the debug key, which the original comment labels as silent
            ' mode.
            dCol.Add(0, apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkProgDebug))    'Silent mode
            ' Needs m_map, which OnClick sets; a click that arrives before OnClick has run throws
            ' here and is reported by the Catch.
            dCol.Add(m_map.Name, apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkMapName))   'Map layers
            dCol.Add(ApConfig.configNodeName(sFilename), apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkConfigNodeName))  'associated xml config file

            'Get apLayers from the APF
            dCol = apProgMgr.GetApLayersByCollection(m_apLayers, dCol)
            If dCol Is Nothing Then
                sMsg = "Problem with input themes.  Operation cancelled!" 'no mandatory themes selected
                Throw New System.ApplicationException(sMsg)
            End If
            ' Slot 0 holds the resolved layers; when that is Nothing, slot 1 may hold the
            ' framework's error.
            m_apLayers = dCol.GetValue(0)
            If m_apLayers Is Nothing Then
                Dim oError As ApError = CType(dCol.GetValue(1), apError)
                m_apLayers = Nothing
                sMsg = "Problem with input themes.  Operation cancelled!" 'no mandatory themes selected
                If oError IsNot Nothing Then
                    ' Error 20000 is treated as a quiet cancel: nothing is shown and the function
                    ' returns the failure code. Any other number is prefixed to the message and
                    ' shown.
                    If oError.Number <> 20000 Then
                        sMsg = oError.toString + " " + sMsg
                        Throw New System.ApplicationException(sMsg)
                    End If
                End If
                Return vbObjectError + 1
            Else
                ' An empty collection means no layer was bound, so the operation stops.
                If m_apLayers.Count = 0 Then
                    sMsg = "Problem with input layers,Operation cancelled!" 'no mandatory themes selected
                    Throw New System.ApplicationException(sMsg)
                End If
            End If
        Catch ex As Exception
            ' Every error in this function is shown here and reported to the caller as
            ' vbObjectError + 1.
            MsgBox(ex.Message, MsgBoxStyle.Information, "CreateHEPWp")
            Return vbObjectError + 1
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Updates the one project point within search tolerance of m_point, using values confirmed in
    ''' the project points dialog. It returns 0 on success and vbObjectError + 3 on every other
    ''' path; the Finally block always removes the marker and closes the edit session it opened.
    ''' </summary>
    Private Function AddHMSElementsWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        Dim pFCursor As IFeatureCursor
        Dim pFeature As IFeature
        ' Passed to StopEditing, so edits are saved only when this is True, which happens only
        ' after Store succeeds.
        Dim bEdit As Boolean = False
        ' Set only once StartEditing has returned, so the Finally block never stops a session this
        ' call did not open.
        Dim bEditStarted As Boolean = False

        Try
            bEdit = False
            'use the ap Framework
            Dim apLayer As ApLayer = apLayers.GetApLayerByTagName("ProjectPoint")
            Dim pFLayer As IFeatureLayer = apLayer.pLayer
            Dim pFClass As IFeatureClass = pFLayer.FeatureClass

            Dim pDataset As IDataset = pFClass
            Dim pWorkspace As IWorkspace = pDataset.Workspace
            'make version
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

            'start edit session and operation
            ApConfig.Editor.StartEditing(pWorkspace)
            bEditStarted = True
            ApConfig.Editor.StartOperation()
            ' The element name comes from the element list's combo box; it decides the TYPE value
            ' and the domain code written below.
            ApConfig.element = HMSConfig.FRM_HMSELEMENTLIST.cboElements.Text


            'Check if the select feature is in the selection set
            Dim pTopoOp As ITopologicalOperator = m_point
            ' Buffers the click by the document search tolerance. For example, with a tolerance of
            ' 5 map units, any point within 5 units of the click intersects the circle.
            Dim pGeo As IGeometry = pTopoOp.Buffer(m_doc.SearchTolerance)

            Dim lCount As Long
            pFCursor = HMSFunctions.SpatialQuery(pFClass, pGeo, esriSpatialRelEnum.esriSpatialRelIntersects, lCount)

            ' Zero hits, or several points inside the buffer, are rejected; for example, two
            ' points 3 units apart with a 5-unit tolerance give a count of 2 and no edit.
            If lCount <> 1 Then
                ShowMsg("Click on an existing project point to re-assign to HMS element " & _
                        ApConfig.element & _
                        "!")
                ' Leaves through the label below, which returns the failure code; the Finally
                ' block still runs.
                GoTo ProcError
            End If

            ' Only the first feature is needed, so the cursor is released at once instead of
            ' waiting for the Finally block.
            pFeature = pFCursor.NextFeature
            If Not pFCursor Is Nothing Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If


            Dim nameFldIndex As Integer
            Dim projectIDFldIndex As Integer
            Dim typeFldIndex As Integer
            Dim hyElemTypeFldIndex As Integer
            Dim descriptionFldIndex As Integer
            Dim pDomain As ICodedValueDomain
            Dim strCodedValue As String

            'set the indexes to be used to copy data
            nameFldIndex = pFClass.FindField(apLayer.Fields.GetApFieldByTagName("NAME").Name)
            ' Indexes are looked up by the field names the framework resolved, since the layer's
            ' real names can differ from the tags.
            projectIDFldIndex = pFClass.FindField(apLayer.Fields.GetApFieldByTagName("PROJECTID").Name)
            typeFldIndex = pFClass.FindField(apLayer.Fields.GetApFieldByTagName("TYPE").Name)
            hyElemTypeFldIndex = pFClass.FindField(apLayer.Fields.GetApFieldByTagName("HYELEMTYPE").Name)
            pDomain = pFClass.Fields.Field(hyElemTypeFldIndex).Domain
            descriptionFldIndex = pFClass.FindField(apLayer.Fields.GetApFieldByTagName("DESCRIPTION").Name)
            ' ISDONE and ISINTERACTIVE use the framework's stored index directly instead of
            ' FindField.
            Dim isdoneFldIndex As Integer = apLayer.Fields.GetApFieldByTagName("ISDONE").index
            Dim isinteractiveFldIndex As Integer = apLayer.Fields.GetApFieldByTagName("ISINTERACTIVE").index



            ' Without the coded value domain, the element name cannot be turned into a HYELEMTYPE
            ' code, so nothing is written.
            If pDomain Is Nothing Then
                ShowMsg("Domains missing for the Point Type Field." & vbCrLf & _
                        "Make sure files GeoHMSSchema.mdb and HECGeoHMS.xml exist in:" & vbCrLf & _
                        ApConfig.appPath)
                GoTo ProcError
            End If

            ' Closes any dialog left from an earlier click before a new one is shown.
            If Not HMSProjectPointsForms.projectPointsForm Is Nothing Then
                HMSProjectPointsForms.projectPointsForm.Close()
            End If

            HMSProjectPointsForms.projectPointsForm = New frmProjectPoints
            HMSProjectPointsForms.projectPointsForm.setTitle("Add HMS Element")
            ' Name and description default to the element name followed by the feature's ObjectID.
            HMSProjectPointsForms.projectPointsForm.txtPointName.Text = ApConfig.element & pFeature.OID
            HMSProjectPointsForms.projectPointsForm.txtDescription.Text = ApConfig.element & pFeature.OID
            HMSProjectPointsForms.projectPointsForm.ShowDialog()
            ' If the shared form reference was cleared while the modal dialog was open, the marker
            ' is removed and the call ends as a quiet cancel.
            If HMSProjectPointsForms.projectPointsForm Is Nothing Then
                m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
                m_activeview.Refresh()

                Dim sMsg As String = 20000
                Dim oEx As New System.ApplicationException(sMsg)
                Throw oEx
            End If
            'check if we are to give it a name?
            If HMSProjectPointsForms.projectPointsForm.bOk = False Then
                HMSProjectPointsForms.projectPointsForm.Close()
                m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
                m_activeview.Refresh()
                GoTo ProcError
            End If

            ' An empty text box leaves the stored value unchanged.
            If HMSProjectPointsForms.projectPointsForm.txtPointName.Text <> "" Then
                pFeature.value(nameFldIndex) = HMSProjectPointsForms.projectPointsForm.txtPointName.Text
            End If
            If HMSProjectPointsForms.projectPointsForm.txtDescription.Text <> "" Then
                pFeature.value(descriptionFldIndex) = HMSProjectPointsForms.projectPointsForm.txtDescription.Text
            End If

            ' Only these three element names set TYPE; any other name leaves TYPE as it was.
            If ApConfig.element = HMSConfig.C_RESERVOIR Then
                pFeature.value(typeFldIndex) = HMSConfig.HMSPointType.Reservoir
            ElseIf ApConfig.element = HMSConfig.C_DIVERSION Then
                pFeature.value(typeFldIndex) = HMSConfig.HMSPointType.Diversion
            ElseIf ApConfig.element = HMSConfig.C_SOURCE Then
                pFeature.value(typeFldIndex) = HMSConfig.HMSPointType.Source
            End If

            ' Marks the point as done and as set interactively.
            pFeature.value(isdoneFldIndex) = 1
            pFeature.value(isinteractiveFldIndex) = 1

            ' Translates the element name into its domain code, so the name must match a domain
            ' entry.
            strCodedValue = HMSFunctions.ReturnCodedValueDomainCode2(pDomain, ApConfig.element)
            pFeature.value(hyElemTypeFldIndex) = strCodedValue
            pFeature.Store()

            'save the edits
            bEdit = True

            ' Returns from inside the Try; the Finally block still runs with bEdit True, so the
            ' edit is saved.
            Return 0

' Shared exit for rejected clicks, a missing domain or a cancelled dialog; bEdit is cleared so
' StopEditing discards changes.
ProcError:
            bEdit = False
            Return vbObjectError + 3

        Catch ex As Exception
            bEdit = False
            ' The "20000" sentinel is silenced here as well, while other errors are shown under
            ' the caller's title.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, title)
            End If
            Return vbObjectError + 3
        Finally

            ' Releases the cursor when an early exit skipped the release after NextFeature.
            If Not pFCursor Is Nothing Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            m_activeview.Refresh()

            'close dlgProjectPoint
            If Not HMSProjectPointsForms.projectPointsForm Is Nothing Then
                HMSProjectPointsForms.projectPointsForm.Close()
                HMSProjectPointsForms.projectPointsForm = Nothing
            End If

            If Not ApConfig.Editor Is Nothing Then
                ' The operation is stopped only in the session this function started, so a
                ' failure before StartEditing leaves any other session alone.
                If bEditStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                    ApConfig.Editor.StopOperation("Project Points")
                    ApConfig.Editor.StopEditing(bEdit)
                End If
            End If
            ' The temporary marker is removed on every exit path, whether the edit succeeded or
            ' not.
            m_hmsFunctions.DeleteElementsByName(m_graphCon, "ProjectPnt")
        End Try
    End Function
#End Region

End Class
End Namespace
