' Implements an ArcMap tool that lets the user click inside a subbasin and turns the path traced
' from that point over the flow direction grid into a LongestFlowpath feature. OnClick gathers the
' RawDEM, FlowDirGrid, Subbasin and LongestFlowpath layers through InteractiveFlowpathWp and
' caches the display transformation. OnMouseDown converts the click into map coordinates.
' OnMouseUp then runs InteractiveFlowpathWk, which traces the path, clips it to the clicked
' subbasin, asks for confirmation, replaces flow paths with an end inside that subbasin, and
' writes lengths, elevations and slope. The handlers share state only through the class fields, so
' the tool must be chosen before the map is clicked.
Imports System.IO
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ApFramework9
Imports ApUniqueIDMgrExt

Namespace HECGeoHMS9
''' <summary>
''' COM-visible ArcMap tool; ClassId, InterfaceId and EventsId supply the identities that the
''' ComClass attribute registers.
''' </summary>
<ComClass(LongestFpInteractive.ClassId, LongestFpInteractive.InterfaceId, LongestFpInteractive.EventsId)> _
Public Class LongestFpInteractive
    Inherits BaseTool
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "D662B0A7-8EDB-4C54-8CC1-43178C92C7BD"
    Public Const InterfaceId As String = "DD99E320-2350-4395-8E67-DBCEBC0F9111"
    Public Const EventsId As String = "B0547AB2-69EF-46F4-AA1D-841E2302C66E"
#End Region

#Region "class variables"
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApUtilsGen = New ApUtilsGenClass
    ''' <summary>
    ''' Single-point multipoint built on each left button press; it is the source geometry passed to
    ''' the cost path trace.
    ''' </summary>
    Private m_pointCol As IPointCollection
    ''' <summary>
    ''' Map location of the last left button press; InteractiveFlowpathWk finds the subbasin under
    ''' it.
    ''' </summary>
    Private m_point As IPoint
    Private m_graphCon As IGraphicsContainer
    Private m_disp As IScreenDisplay
    ''' <summary>
    ''' Cached by OnClick; OnMouseDown needs it to turn pixel coordinates into map coordinates.
    ''' </summary>
    Private m_dispTrans As IDisplayTransformation
    ''' <summary>
    ''' Set by InteractiveFlowpathWp and used as the message box caption in OnMouseUp.
    ''' </summary>
    Private m_title As String
    ''' <summary>
    ''' Layers resolved by InteractiveFlowpathWp; it is assigned only when the wrapper returns a
    ''' non-empty set, otherwise it keeps its prior value.
    ''' </summary>
    Private m_apLayers As ApLayers
#End Region
    ''' <summary>
    ''' Called when ArcMap creates the tool: sets its captions, cursor, icon and help topic, and
    ''' builds the HMS configuration from the hook application.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        'set the bitmap for button
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory 'localizable text
        m_caption = "Interactive flow path" 'localizable text  
        m_message = "Interactively define flow path for a selected basin" 'localizable text 
        m_name = m_category & "_" & m_caption   'unique id, non-localizable (e.g. "MyCategory_MyTool")

        m_toolTip = m_caption

        m_helpFile = ApConfig.helpFileName
        m_cursor = System.Windows.Forms.Cursors.Cross
        ' The icon is read from an embedded resource whose name must match the assembly's manifest
        ' resource path exactly, or the bitmap cannot be built.
        m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.HECGeoHMS9.hand_with_pen.bmp"))
        If Not ApConfig.apProgMgr Is Nothing Then
            ' The help topic is read from the framework configuration only when the program
            ' manager exists.
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "InteractiveFlowpath", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
        End If
        ' An empty or missing topic falls back to the caption, e.g. "Interactive flow path", which
        ' InteractiveFlowpathWp later turns into the anchor "Interactive_flow_path".
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub
    ''' <summary>
    ''' Runs when the tool is chosen: refreshes the document, map and view references, collects the
    ''' input layers, and caches the graphics container, screen display and display transformation
    ''' for the mouse handlers.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            ' InteractiveFlowpathWp handles its own errors, so the display objects below are still
            ' cached when layer collection fails or is cancelled.
            Call InteractiveFlowpathWp(0)
            m_graphCon = m_activeview.GraphicsContainer
            m_disp = m_activeview.ScreenDisplay
            m_dispTrans = m_disp.DisplayTransformation


        Catch ex As Exception
            ' A message equal to the cancel code as text marks a user cancel and is swallowed;
            ' StrComp with 1 compares as text, ignoring case.
            If StrComp(ex.Message, CStr(ue.UE_INPUTCANCEL), 1) = 0 Then
                'do not display error
            Else
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Fires after the press handled by OnMouseDown and does the actual work with the layers and
    ''' title prepared when the tool was chosen.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim lErr As Long
        Try
            lErr = InteractiveFlowpathWk(m_apLayers, m_title)
            ' Only return codes other than success and cancel produce the generic message;
            ' exceptions carrying the cancel code text stay silent as well.
            If lErr <> ue.UE_INPUTCANCEL AndAlso lErr <> ue.UE_SUCCESS Then
                MsgBox("Error occurred while longest flow path computation!", MsgBoxStyle.Information, m_title)
            End If
        Catch ex As Exception
            If StrComp(ex.Message, CStr(ue.UE_INPUTCANCEL), 1) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_title)
        End Try
    End Sub
    ''' <summary>
    ''' Only the left button (value 1) records a point; each press starts a fresh multipoint, so
    ''' only the latest click is traced.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        If Button = 1 Then  ' button
            m_point = m_dispTrans.ToMapPoint(X, Y)

            m_pointCol = New Multipoint()
            m_pointCol.AddPoint(m_point)

        End If
    End Sub


    ''' <summary>
    ''' Checks that the framework and the unique ID extension are loaded, sets the project ID, then
    ''' asks the framework wrapper to resolve the four input layers and their fields, storing them
    ''' in m_apLayers.
    ''' </summary>
    Private Sub InteractiveFlowpathWp(ByVal silent As Integer)
        Dim inputLayers As ApLayers
        Dim apdColls As dCollection
        Dim apEx As ApplicationException
        Dim localCols As Collection
        Dim apFiles00 As String
        Dim apFiles01 As String
        Dim apFiles02 As String
        Dim apFiles03 As String
        Dim apFiles10 As String
        Dim apFiles11 As String
        Dim apFiles12 As String
        Dim apFiles13 As String
        Dim apTitles As String
        Dim apTitleFields As String
        Dim apFiles() As Object
        Dim args() As Object
        Dim apMsg As String
        Dim docTitle As String
        Dim successCode As String
        Dim uIDMgrExt As UniqueIDMgr
        Dim extUID As UID
        Dim toolID As String
        Try
            If ApConfig.apProgMgr Is Nothing Then
                'module variables are not initialized, the calling module didn't do it!
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            extUID = New UID
            extUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            ' The extension is looked up on the editor by its UID string; without it the procedure
            ' stops before touching any layers.
            uIDMgrExt = ApConfig.Editor.FindExtension(extUID)
            If uIDMgrExt Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If


            toolID = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GenerateProject", "ActiveProjectID", "")
            ' An empty active project ID becomes 999; only numeric values are copied into the
            ' configuration, so a non-numeric setting leaves ProjectID unchanged.
            toolID = IIf(toolID = "", 999, toolID)
            If IsNumeric(toolID) Then
                m_hmsConfig.ProjectID = toolID
            End If

            'RASTER
            'FEATURE LAYER
            apFiles00 = "RawDEM,FlowDirGrid,Subbasin,LongestFlowpath"
            ' Each apFiles string is a comma-separated list parallel to apFiles00, with one entry
            ' per layer in the order RawDEM, FlowDirGrid, Subbasin, LongestFlowpath; the positions
            ' must stay aligned whenever a layer is added or reordered.
            apFiles01 = "1,1,1,0"
            apFiles02 = "0,0,0,2"
            apFiles03 = "1,1,0,0"

            apFiles10 = "7,7,4,3"
            apFiles11 = "1,1,1,1"
            apFiles12 = ""
            ' The project ID is appended only to the final name, because the concatenation applies
            ' to the whole string; with ProjectID 999 the list ends in LongestFlowpath999.
            apFiles13 = "RawDEM,FlowDirGrid,Subbasin,LongestFlowpath" & CStr(m_hmsConfig.ProjectID)

            'lyr title: if actualfilename is specified,name used for layer to be added is 
            'either the act.filename or lyrtitle,if actulafilename is not specified name 
            'used for layer to be added is lyrtitle
            apTitles = "RawDEM,FlowDirGrid,Subbasin,LongestFlowpath"

            'if aptitlefields is specified,activelayerpassed in will be set based on this field
            apTitleFields = "RawDEM,FlowDirGrid,Subbasin,LongestFlowpath"

            ' The wrapper receives these ten strings in this fixed order.
            apFiles = New Object() {apFiles00, apFiles01, apFiles02, apFiles03, _
                        apFiles10, apFiles11, apFiles12, apFiles13, _
                        apTitles, apTitleFields}

            m_title = "Interactive Longest Flow Path Computation"
            'args to prepare in advance for external use from this module
            docTitle = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            successCode = CStr(ue.UE_SUCCESS)
            ' The help reference is built from the application path, the help file and an anchor
            ' made from the topic, with spaces turned into underscores.
            args = New [Object]() {m_title, ApConfigBasic.getAppPath() + ApConfig.helpFileName + _
                        "::/HEC-GeoHMS4.2.htm#" + Replace(Trim(m_helpTopic), " ", "_"), _
                        "", successCode, _
                         docTitle, ApConfig.configNodeName}
            'query fields
            localCols = New Collection()

            With localCols
                ' Each entry names a layer tag and a field tag, followed by settings and field
                ' names for the wrapper; the tags are the ones InteractiveFlowpathWk later passes
                ' to GetApFieldByTagName.
                .Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
                .Add("LongestFlowpath,SLP, 0, 3, 12, 2, 1, Slp, Slp, Slp")
                .Add("LongestFlowpath,ELEVUP, 0, 3, 12, 2, 1, ElevUP, ElevUP, ElevUP")
                .Add("LongestFlowpath,ELEVDS, 0, 3, 12, 2, 1, ElevDS, ElevDS, ElevDS")
                .Add("LongestFlowpath,DRAINID, 0, 3, 12, 2, 1, DrainID, DrainID, DrainID")
                .Add("LongestFlowpath,LENGTHDOWN, 0, 3, 12, 2, 1, LengthDown, LengthDown, LengthDown")
                .Add("LongestFlowpath,LONGESTFL, 0, 3, 12, 2, 1, LongestFL, LongestFL, LongestFL")
            End With

            ' The result holds the layers under key "0" or an error under key "1".
            apdColls = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, apFiles, args, localCols)

            If apdColls Is Nothing Then
                apMsg = "Problem with input themes.  Operation cancelled!"
                apEx = New ApplicationException(apMsg)
                Throw apEx
            End If
            inputLayers = apdColls.Value("0")
            If inputLayers Is Nothing Then
                ' When neither layers nor an error come back, the procedure ends without a message
                ' and m_apLayers is unchanged.
                Dim apErr As ApError = apdColls.Value("1")
                If Not apErr Is Nothing Then
                    apMsg = "Problem with input themes.  Operation cancelled!"
                    ' A cancel reported by the wrapper ends the procedure silently; any other
                    ' error is rethrown with its text in front of the generic message.
                    If apErr.Number <> CLng(ue.UE_INPUTCANCEL) Then
                        apMsg = apErr.toString & " " & apMsg
                        apEx = New ApplicationException(apMsg)
                        Throw apEx
                    Else
                        Exit Sub
                    End If
                End If
            Else
                ' An empty layer set is treated as a failure, so m_apLayers is never given an
                ' empty collection.
                If inputLayers.Count = 0 Then
                    apMsg = "Problem with input layers,Operation cancelled!"
                    apEx = New ApplicationException(apMsg)
                    Throw apEx
                End If
                m_apLayers = inputLayers
            End If

            Exit Sub

        Catch ex As Exception
            If StrComp(ex.Message, CStr(ue.UE_INPUTCANCEL), 1) = 0 Then
                'do not display error
            Else
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Builds the new flow path for the subbasin under m_point within one edit session and returns
    ''' the success code; on failure it discards the edits and rethrows.
    ''' </summary>
    Public Function InteractiveFlowpathWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        Dim res As Double
        Dim resOrig As Double
        Dim locInCondition As Long
        Dim numOfCellsSeght As Long
        Dim fCursor As IFeatureCursor
        Dim fillinCursor As IFeatureCursor
        Dim fZ As Double
        Dim lZ As Double
        Dim bEditStarted As Boolean = False
        Try
            Dim rainApLayer As ApLayer
            Dim rain As IRasterLayer
            Dim rainDataSet As IGeoDataset
            Dim lfpApLayer As ApLayer
            Dim lfpLayer As IFeatureLayer
            Dim lfpFeatClass As IFeatureClass
            Dim lfpDataset As IDataset
            Dim workspace As IWorkspace
            Dim flowdirApLayer As ApLayer
            Dim flowdirLayer As IRasterLayer
            Dim flowdirDataset As IGeoDataset

            Dim subbasinLayer As IFeatureLayer
            Dim longestFLField As ApField
            Dim elevUPField As ApField
            Dim elevDSField As ApField
            Dim slpField As ApField
            Dim drainIDField As ApField
            Dim lngthDownField As ApField
            Dim subbasinApLayer As ApLayer
            Dim subbasinHydroIDField As ApField
            Dim subbasinFClass As IFeatureClass
            Dim subbasinFeature As IFeature

            Dim fillinFeature As IFeature
            Dim outPath As IGeometry
            Dim longestGmt As ICurve
            Dim fillinFeatureCursor As IFeatureCursor
            Dim fillinRO As IRelationalOperator
            Dim ryOS As IArray
            Dim downLen As Double
            Dim cellunit As Double

            Dim ident1 As IIdentify
            Dim idRastObjD As IRasterIdentifyObj

            Dim _env As IRasterAnalysisEnvironment  'to reset the analysis env

            Dim relPointSetObjSeg As IRelationalOperator
            Dim slpValue As Double
            Dim msg As String
            Dim apEx As ApplicationException

            rainApLayer = apLayers.GetApLayerByTagName("RawDEM")
            rain = rainApLayer.pLayer
            rainDataSet = rain.Raster

            flowdirApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            flowdirLayer = flowdirApLayer.pLayer
            flowdirDataset = flowdirLayer.Raster

            lfpApLayer = apLayers.GetApLayerByTagName("LongestFlowpath")
            lfpLayer = lfpApLayer.pLayer
            lfpFeatClass = lfpLayer.FeatureClass
            ' Field indexes are refreshed against the actual feature class before any index below
            ' is read.
            lfpApLayer.Fields.UpdateFieldsIndex(lfpFeatClass)

            subbasinApLayer = apLayers.GetApLayerByTagName("Subbasin")
            subbasinLayer = subbasinApLayer.pLayer
            subbasinFClass = subbasinLayer.FeatureClass
            subbasinApLayer.Fields.UpdateFieldsIndex(subbasinFClass)
            subbasinHydroIDField = subbasinApLayer.Fields.GetApFieldByTagName("HYDROID")

            longestFLField = lfpApLayer.Fields.GetApFieldByTagName("LONGESTFL")
            elevUPField = lfpApLayer.Fields.GetApFieldByTagName("ELEVUP")
            elevDSField = lfpApLayer.Fields.GetApFieldByTagName("ELEVDS")
            slpField = lfpApLayer.Fields.GetApFieldByTagName("SLP")
            drainIDField = lfpApLayer.Fields.GetApFieldByTagName("DRAINID")
            lngthDownField = lfpApLayer.Fields.GetApFieldByTagName("LENGTHDOWN")

            ' The DEM layer is used through IIdentify so that cell values at the path ends can be
            ' read later.
            ident1 = rain

            ' res and resOrig are filled by this call, which returns a non-empty message when it
            ' cannot derive them.
            msg = m_hmsFunctions.ReturnMetersPerUnit(rainDataSet, m_map, res, resOrig, True)
            If msg <> "" Then
                apEx = New ApplicationException(msg)
                Throw apEx
            End If
            ' Ratio applied to DEM values before they are stored; for example, resOrig 2 and res 1
            ' give 2, so a cell value of 100 becomes 200.
            cellunit = resOrig / res

            lfpDataset = lfpFeatClass
            workspace = lfpDataset.Workspace

            ' m_point is already set by mouse button down event
            fCursor = HMSFunctions.SpatialQuery(subbasinFClass, m_point, esriSpatialRelEnum.esriSpatialRelIntersects, locInCondition)

            subbasinFeature = fCursor.NextFeature
            ' The match count comes back through locInCondition: zero or more than one
            ' intersecting subbasin stops the command before any edit starts.
            If (locInCondition = 0) Then
                msg = "No drainage area found for the clicked point!"
                apEx = New ApplicationException(msg)
                Throw apEx
            ElseIf (locInCondition > 1) Then
                msg = "More than one drainage area found for the clicked point. Click only one area and try again!"
                apEx = New ApplicationException(msg)
                Throw apEx
            End If
            ' The analysis environment is set from the flow direction raster for the cost path and
            ' reset once the feature is written.
            _env = HMSFunctions.SetNewDefaultEnvironment(flowdirDataset)
            m_mousecursor.SetCursor(2)

            Dim costdistanceop As IDistanceOp = New RasterDistanceOp
            Dim eventQuery As IGeometryCollection

            ' The flow direction grid serves as both the cost and the backlink raster, with the
            ' clicked point as the source; the first geometry in the result is the traced path.
            eventQuery = costdistanceop.CostPathAsPolyline(m_pointCol, flowdirDataset, flowdirDataset)
            ' Versioned registration and the edit session start only after the path is traced;
            ' bEditStarted tells the Catch block that it must close the session.
            m_utilsGen.Try2RegisterAsVersioned(lfpDataset, True)
            ApConfig.Editor.StartEditing(workspace)
            bEditStarted = True
            m_mousecursor.SetCursor(2)

            Dim tOperator1 As ITopologicalOperator

            tOperator1 = subbasinFeature.ShapeCopy

            ' Keeps only the part of the traced path inside the clicked subbasin, as a
            ' one-dimensional (polyline) result.
            outPath = tOperator1.Intersect(eventQuery.Geometry(0), esriGeometryDimension.esriGeometry1Dimension)
            ' The preview graphic is named InteractiveFp so that the Finally block can remove it
            ' whatever the outcome.
            ApConfig.apProgMgr.pUtils.AddGraphicLine(outPath, m_map, 2, Nothing, 0, "InteractiveFp", False, 0, False)
            m_activeview.Refresh()
            Dim env1 As IEnvelope

            env1 = outPath.Envelope
            ' Zooms to the clipped path with a margin; with asRatio True the envelope becomes 1.2
            ' times its width and height.
            env1.Expand(1.2, 1.2, True)
            m_activeview.Extent = env1

            ' Answering No throws an exception whose message is the cancel code, which closes the
            ' session without saving and is silenced by OnMouseUp.
            If MsgBox("Do you want to create a longest flow path as shown?", MsgBoxStyle.YesNo, title) = MsgBoxResult.No Then
                msg = CStr(ue.UE_INPUTCANCEL)
                apEx = New ApplicationException(msg)
                Throw apEx
            End If
            m_mousecursor.SetCursor(2)
            ' All deletions and the new feature fall within one edit operation.
            ApConfig.Editor.StartOperation()
            Dim subbasinHydroID As Object
            subbasinHydroID = subbasinFeature.Value(subbasinHydroIDField.index)

            ' Candidates are existing flow paths that intersect the subbasin.
            fillinFeatureCursor = HMSFunctions.SpatialQuery(lfpFeatClass, subbasinFeature.ShapeCopy, _
                                                esriSpatialRelEnum.esriSpatialRelIntersects, numOfCellsSeght)
            fillinFeature = fillinFeatureCursor.NextFeature()
            relPointSetObjSeg = subbasinFeature.ShapeCopy
            While (Not fillinFeature Is Nothing)
                Dim linCurve1 As ICurve

                linCurve1 = fillinFeature.ShapeCopy

                'remove an existing flow path that starts or ends inside the subbasin
                linCurve1.GetSubcurve(0.001, 0.999, True, longestGmt)


                ' Contains excludes the boundary, so each end is first moved 0.1 percent inward
                ' along the line; a 1000-unit path is tested at positions 1 and 999. A path with
                ' either tested end strictly inside the subbasin is deleted, while paths that
                ' merely cross it are kept.
                If (relPointSetObjSeg.Contains(longestGmt.FromPoint)) Then
                    fillinFeature.Delete()
                ElseIf (relPointSetObjSeg.Contains(longestGmt.ToPoint)) Then
                    fillinFeature.Delete()
                End If


                fillinFeature = fillinFeatureCursor.NextFeature()
            End While
            If Not fillinFeatureCursor Is Nothing Then
                ' The cursor is released before a feature is created in the same class.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fillinFeatureCursor)
                fillinFeatureCursor = Nothing
            End If

            fillinFeature = lfpFeatClass.CreateFeature()

            ' The full traced path is stored and measured first: LengthDown takes that full
            ' length. The shape is then replaced by the part clipped to the subbasin, whose length
            ' LongestFL takes.
            fillinFeature.Shape = eventQuery.Geometry(0)
            fillinFeature.Store()

            Dim longestFL As ICurve
            longestFL = fillinFeature.ShapeCopy

            downLen = longestFL.Length

            fillinFeature.Shape = outPath
            ' DrainID links the path to its subbasin through the subbasin's HydroID.
            fillinFeature.Value(drainIDField.index) = subbasinFeature.Value(subbasinHydroIDField.index)
            fillinFeature.Value(lngthDownField.index) = downLen
            fillinFeature.Value(longestFLField.index) = CType(outPath, ICurve).Length

            fillinFeature.Store()
            longestFL = fillinFeature.Shape

            fillinRO = subbasinFeature.ShapeCopy

            ' If the clipped path's end point lies strictly inside the subbasin, the curve is
            ' reversed so that end becomes FromPoint; FromPoint is then read as the upstream end
            ' for ElevUP and ToPoint as the downstream end for ElevDS.
            If (fillinRO.Contains(longestFL.ToPoint)) Then
                longestFL.ReverseOrientation()
            End If
            Dim startpoint As IPoint
            Dim endpoint As IPoint

            startpoint = longestFL.FromPoint
            endpoint = longestFL.ToPoint
            ' Identify returns raster identify objects at the point; the MapTip of the first one
            ' holds the DEM value as text, and a NoData cell leaves fZ at its initial 0.
            ryOS = ident1.Identify(CType(startpoint, IGeometry))
            If Not ryOS Is Nothing Then
                idRastObjD = ryOS.Element(0)
                If idRastObjD.MapTip <> "NoData" Then
                    fZ = idRastObjD.MapTip
                    fZ = fZ * cellunit
                End If
            End If

            ' Same lookup at the downstream end; lZ likewise stays 0 on a NoData cell.
            ryOS = ident1.Identify(CType(endpoint, IGeometry))
            If Not ryOS Is Nothing Then
                idRastObjD = ryOS.Element(0)
                If idRastObjD.MapTip <> "NoData" Then
                    lZ = idRastObjD.MapTip
                    lZ = lZ * cellunit
                End If
            End If
            ' Slope is the elevation drop over the clipped length: fZ 150, lZ 100 and a length of
            ' 1000 give 0.05. Double division by a zero length yields Infinity or NaN rather than
            ' an exception.
            slpValue = (fZ - lZ) / longestFL.Length
            fillinFeature.Value(slpField.index) = slpValue
            fillinFeature.Value(elevUPField.index) = fZ
            fillinFeature.Value(elevDSField.index) = lZ
            fillinFeature.Store()

            ' The renderer and the table of contents are refreshed so the new feature is shown.
            m_hmsFunctions.setApLayerRenderer(lfpApLayer, Nothing, "")
            m_doc.UpdateContents()

            ApConfig.Editor.StopOperation("")
            ' True saves the edits, ending the session this call opened.
            ApConfig.Editor.StopEditing(True)


            InteractiveFlowpathWk = ue.UE_SUCCESS
            ' Records on the flow path layer which subbasin layer it was built from, using that
            ' layer's alias.
            lfpApLayer.SetTagValue("Subbasin", subbasinApLayer.Alias)

            ' Restores the analysis environment changed by SetNewDefaultEnvironment.
            _env.Reset()
            Exit Function
        Catch ex As Exception
            ' The edit session is closed only if this command opened it. An error before
            ' StartEditing leaves nothing to discard.
            If bEditStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The return value is set, but the exception is rethrown, so OnMouseUp handles it in
            ' its Catch block, where a cancel message stays silent.
            InteractiveFlowpathWk = 20003
            Throw ex
        Finally
            'release the objects created within this routine
            m_activeview.Refresh()
            ' Cursors are released explicitly so their COM references are not held until garbage
            ' collection.
            If Not fCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCursor)
                fCursor = Nothing
            End If
            If Not fillinCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fillinCursor)
                fillinCursor = Nothing
            End If

            ' Removes the preview graphic on every path out of the function, including cancel and
            ' failure.
            ApConfig.apProgMgr.pUtils.RemoveElementsByName(m_map, "InteractiveFp")
        End Try
    End Function

End Class
End Namespace
