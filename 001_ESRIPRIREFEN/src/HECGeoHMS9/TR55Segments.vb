' Adds TR55 flow-path break points to an ArcMap map, one pair per subbasin: an "AA" point a set
' distance along the subbasin's longest flow path, and a "BB" point where that flow path meets the
' river. OnCreate sets the caption and help topic. OnClick stores the document, map and active
' view, then calls TR55SegmentsWp. That method checks that the framework is loaded, collects and
' validates the four input layers, and passes them to TR55SegmentsWk, which does all edits inside
' an editor session. TR55SegmentsWk uses m_map, m_doc, m_activeview and m_mousecursor, which only
' OnClick sets, so OnClick must run before it.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ApFramework9


Namespace HECGeoHMS9
<ComClass(TR55Segments.ClassId, TR55Segments.InterfaceId, TR55Segments.EventsId)> _
Public Class TR55Segments
    Inherits BaseCommand

#Region "COM GUIDs"
    '
    ' These GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    '
    Public Const ClassId As String = "906B47FE-C620-4792-A04C-68CA69EAAEE1"
    Public Const InterfaceId As String = "76C1175D-71AA-4397-97AA-4C1896CFBB63"
    Public Const EventsId As String = "C438ABF5-A781-4E7C-BD84-C17D0E82F033"
#End Region

    ''' <summary>
    ''' m_app is set in OnCreate. m_doc, m_map and m_activeview are set in each OnClick, so the
    ''' worker and the renderer helper depend on a prior click.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' m_hmsFunctions provides the layer-picking wrapper, the map-unit conversion and the renderer
    ''' setup that this class calls.
    ''' </summary>
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        ' The HMSConfig built here supplies the tools category and later holds the ProjectID that
        ' is appended to the break point output name.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "TR55 Flow Path Segments"
        m_message = "TR55 Flow Path Segments"
        m_toolTip = m_caption
        m_name = m_category & "_" & m_caption
        m_helpFile = ApConfig.helpFileName
        If Not ApConfig.apProgMgr Is Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "TR55Segments", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic))
        End If
        ' If the framework is not loaded or no topic is configured, the caption is used as the
        ' topic, and the help link becomes "...#TR55_Flow_Path_Segments".
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The document, map and active view are captured again on every click, so a change of
            ' focus map between clicks is picked up.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Passing 0 as silent makes the wrapper show its completion or error message box.
            Call TR55SegmentsWp(0)

        Catch ex As Exception
            ' An exception whose message is the text 20000 (compared case-insensitively) is
            ' dropped without a message. Any other message is shown with the caption as its title.
            If StrComp(ex.Message, 20000, vbTextCompare) = 0 Then
            Else
                MsgBox(ex.Message, vbInformation, m_caption)
            End If
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Checks that the framework and the unique-ID extension are loaded, asks the framework for the
    ''' four layers, runs the worker, and reports the result unless silent is non-zero.
    ''' </summary>
    Private Sub TR55SegmentsWp(ByVal silent As Integer)
        Try
            Dim pApLayer As ApLayers = Nothing
            Dim cApLayers As dCollection
            Dim sMsg As String
            Dim sMsgTitle As String
            Dim retVal As Long
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Return
            End If

            Dim pUID As New UID
            pUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            ' The extension is looked up through the framework editor, the same editor object the
            ' worker later uses for its edit session.
            Dim pUniqueIDMgr As ApUniqueIDMgrExt.UniqueIDMgr = ApConfig.Editor.FindExtension(pUID)
            If pUniqueIDMgr Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Return
            End If

            Dim projectID As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GenerateProject", "ActiveProjectID", m_map.Name)
            ' An empty stored project ID becomes 999, which gives the output name
            ' FlowBreakPoints999. A non-numeric stored value fails IsNumeric, and the config keeps
            ' its earlier ProjectID.
            projectID = IIf(projectID = "", 999, projectID)
            If IsNumeric(projectID) Then
                m_hmsConfig.ProjectID = projectID
            End If

            ' Each string below is a comma-separated list with one entry per layer, in the fixed
            ' order Subbasin, River, LongestFlowpath, FlowBreakPoints. The fourth entry of every
            ' list therefore describes the break point layer, and all lists must keep the same
            ' length and order.
            Dim strValues As String = "Subbasin,River,LongestFlowpath,FlowBreakPoints"
            Dim sReqContributingArea As String = "1,1,1,0"
            Dim lOutputType As String = "0,0,0,2"
            Dim sOutputWithDir As String = "0,0,0,0"
            Dim lPrecision As String = "4,3,3,1"
            Dim sSuperRequired As String = "1,1,1,1"
            Dim sInputDefaults As String = ""
            ' Only the last name gets the project suffix, so just the break point layer name
            ' varies per project.
            Dim newOutputNames As String = "Subbasin,River,LongestFlowpath,FlowBreakPoints" & CStr(m_hmsConfig.ProjectID)
            Dim lAllowedTypes As String = "Subbasin,River,LongestFlowpath,FlowBreakPoints"
            Dim lAllowedCoverages As String = "Subbasin,River,LongestFlowpath,FlowBreakPoints"

            '"PromptField,InputFeatureClass,IsRequired,IsPre-Existing,Type,Length,Ordinal,ModelName,SQLName,Alias"
            sMsgTitle = "TR55 Flow Path Segments Computation"
            ' The wrapper reads these ten strings by position, so the index order here must not
            ' change.
            Dim sInputs(9) As Object
            sInputs(0) = strValues
            sInputs(1) = sReqContributingArea
            sInputs(2) = lOutputType
            sInputs(3) = sOutputWithDir
            sInputs(4) = lPrecision
            sInputs(5) = sSuperRequired
            sInputs(6) = sInputDefaults
            sInputs(7) = newOutputNames
            sInputs(8) = lAllowedTypes
            sInputs(9) = lAllowedCoverages

            Dim vMetaData(5) As Object
            vMetaData(0) = sMsgTitle
            ' The help topic has its spaces replaced by underscores to form the anchor inside the
            ' compiled help file.
            vMetaData(1) = ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_")
            vMetaData(2) = ""
            vMetaData(3) = CStr(1)
            vMetaData(4) = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            vMetaData(5) = ApConfig.configNodeName

            Dim cWrapperFields As Collection = New Collection
            With cWrapperFields

                ' Each entry starts with a layer tag and a field tag. The worker later finds
                ' HYDROID, DRAINID and NAME through these same tags, so renaming a tag here breaks
                ' those lookups.
                .Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
                .Add("LongestFlowpath,DRAINID, 1, 3, 12, 2, 1, DrainID, DrainID, DrainID")
                .Add("FlowBreakPoints,HYDROID, 0, 3, 12, 2, 1, HydroID, HydroID, HydroID")
                .Add("FlowBreakPoints,DRAINID, 0, 3, 12, 2, 1, DrainID, DrainID, DrainID")
                .Add("FlowBreakPoints,NAME, 0, 4, 20, 0, 1, Name, Name, Name")

            End With

            ' Item 0 of the returned collection is the chosen layer set. Item 1 carries an ApError
            ' when item 0 is missing.
            cApLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, sInputs, vMetaData, cWrapperFields)

            If cApLayers Is Nothing Then
                sMsg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(sMsg)
            End If

            pApLayer = cApLayers.GetValue(0)
            If pApLayer Is Nothing Then
                Dim pApError As ApError = cApLayers.GetValue(1)
                If pApError IsNot Nothing Then
                    sMsg = "Problem with input themes.  Operation cancelled!"
                    ' Error 20000 ends the command quietly. Any other error is rethrown with its
                    ' text prefixed and shown by the handler at the end of this method. If both
                    ' items are missing, the method returns with no message.
                    If pApError.Number <> 20000 Then
                        sMsg = pApError.toString() & " " & sMsg
                        Throw New ApplicationException(sMsg)
                    Else
                        Exit Sub
                    End If
                End If
            Else
                ' A layer set with no layers is rejected before any edit starts.
                If pApLayer.Count = 0 Then
                    sMsg = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(sMsg)
                End If

                ' Exceptions thrown by the worker are not caught here but by this method's own
                ' handler, which shows them titled TR55SegmentsWp.
                retVal = TR55SegmentsWk(pApLayer, sMsgTitle)

                ' 0 means normal completion and 20000 a quiet exit. Any other value gets the error
                ' box.
                If retVal = 20000 Then
                    Exit Sub
                ElseIf retVal = 0 Then
                    If silent = 0 Then MsgBox("TR55 flow path segments computation is completed!", MsgBoxStyle.Information, sMsgTitle)
                Else
                    If silent = 0 Then MsgBox("Error occurred while TR55 flow path segments computation!", MsgBoxStyle.Information, sMsgTitle)
                End If
            End If


            Exit Sub
        Catch ex As Exception
            MsgBox(ex.Message, vbInformation, "TR55SegmentsWp")
        End Try

    End Sub
    ''' <summary>
    ''' For every selected subbasin (or every subbasin when none is selected), deletes the old break
    ''' points with that subbasin's DrainID, creates a new AA point and a new BB point, and saves
    ''' edits in batches. Subbasins without a usable river intersection are collected as warnings
    ''' and shown in one box at the end.
    ''' </summary>
    Public Function TR55SegmentsWk(ByVal apLayers As ApLayers, ByVal title As String) As Long

        Dim pStepProg As IStepProgressor
        Dim pFeature As IFeature
        Dim pFeatureAABB As IFeature
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeatureCur As IFeatureCursor
        Dim pFeatureAACur As IFeatureCursor
        Dim pApLayerSB As ApLayer
        Dim pApLayerRiver As ApLayer
        Dim pApLayerFL As ApLayer
        Dim pApLayerFB As ApLayer

        Dim pApFieldSBHydroID As ApField
        Dim pApFieldFLDrainID As ApField
        Dim pApFieldFBDrainID As ApField
        Dim pApFieldFBName As ApField
        Dim pIFeatureDataSet As IDataset
        Dim pFeatureClassSB As IFeatureClass
        Dim pFeatureClassFL As IFeatureClass
        Dim pGeoDataset As IGeoDataset
        Dim pFeatureClassRiver As IFeatureClass
        Dim pFeatureClassFB As IFeatureClass
        Dim sMsg As String
        Dim pFeatureRiver As IFeature
        Dim pFLFeature As IFeature
        Dim pFeatureCurRiver As IFeatureCursor
        Dim pFeatureLayerSB As IFeatureLayer
        Dim pFeatureLayerRiver As IFeatureLayer
        Dim pFeatureLayerFL As IFeatureLayer
        Dim pFeatureLayerFB As IFeatureLayer
        Dim pQueryFilter As IQueryFilter

        Dim pFeatureCursorFB As IFeatureCursor
        Dim retVal As Long

        Dim pGxLayer As ESRI.ArcGIS.Catalog.IGxLayer
        Dim dMeterPerUnit As Double
        Dim dMeterPerSqUnit As Double
        Dim pSelectionSet As ISelectionSet
        Dim pFeatureSelection As IFeatureSelection
        Dim lCount As Long
        Dim pScratchWorkspaceFactory As IScratchWorkspaceFactory
        Dim pScratchWorkspace As IWorkspace
        Dim pTrackCancel As ITrackCancel
        Dim value As Object
        Dim lCounter As Long
        Dim pCurve As ICurve
        Dim pSubcurve As ICurve
        Dim pGeometryCollection As IGeometryCollection
        Dim pIntersectGeom As IGeometry
        Dim pTopologicalOperator As ITopologicalOperator2
        Dim pWorkspace1 As IWorkspace
        Dim pAApoint As IPoint
        Dim distance As Double
        Dim pPointCollection As IPointCollection
        Dim iStep As Long
        Dim bEditStarted As Boolean = False

        Try
            ' These tag names must match the layer list built in TR55SegmentsWp.
            pApLayerSB = apLayers.GetApLayerByTagName("Subbasin")
            pFeatureLayerSB = pApLayerSB.pLayer
            pFeatureClassSB = pFeatureLayerSB.FeatureClass
            'Updating the fields index is important, After Renumbering the HydroIDs
            'in earlier operation, the fields in some of the feature classes get
            'modified and its index values changes
            pApLayerSB.Fields.UpdateFieldsIndex(pFeatureClassSB)
            pApLayerRiver = apLayers.GetApLayerByTagName("River")
            pFeatureLayerRiver = pApLayerRiver.pLayer
            pFeatureClassRiver = pFeatureLayerRiver.FeatureClass
            pApLayerRiver.Fields.UpdateFieldsIndex(pFeatureClassRiver)
            pApLayerFL = apLayers.GetApLayerByTagName("LongestFlowpath")
            pFeatureLayerFL = pApLayerFL.pLayer
            pFeatureClassFL = pFeatureLayerFL.FeatureClass
            pGeoDataset = pFeatureClassFL
            pApLayerFL.Fields.UpdateFieldsIndex(pFeatureClassFL)
            pApLayerFB = apLayers.GetApLayerByTagName("FlowBreakPoints")
            pFeatureLayerFB = pApLayerFB.pLayer
            pFeatureClassFB = pFeatureLayerFB.FeatureClass
            pApLayerFB.Fields.UpdateFieldsIndex(pFeatureClassFB)

            pApFieldSBHydroID = pApLayerSB.Fields.GetApFieldByTagName("HYDROID")
            pApFieldFLDrainID = pApLayerFL.Fields.GetApFieldByTagName("DRAINID")
            pApFieldFBDrainID = pApLayerFB.Fields.GetApFieldByTagName("DRAINID")
            pApFieldFBName = pApLayerFB.Fields.GetApFieldByTagName("NAME")
            ' A non-empty return is an error message. dMeterPerUnit comes from the flow path
            ' dataset's units. On success sMsg is empty and then collects per-subbasin warnings.
            sMsg = m_hmsFunctions.ReturnMetersPerUnit(pGeoDataset, m_map, dMeterPerUnit, dMeterPerSqUnit, False)
            If sMsg <> "" Then
                Throw New ApplicationException(sMsg)
            End If

            'Must be in the same workspace for a selection to work

            pIFeatureDataSet = pFeatureClassFB
            ' The edit session is opened on the break point workspace, since every delete and
            ' create below targets that class.
            pWorkspace1 = pIFeatureDataSet.Workspace


            pFeatureSelection = pFeatureLayerSB
            pSelectionSet = pFeatureSelection.SelectionSet
            lCount = pSelectionSet.Count
            ' With no selected subbasins, a null filter selects the whole class into an ID set in
            ' the default scratch workspace, and lCount stays 0.
            If lCount = 0 Then
                pScratchWorkspaceFactory = New ScratchWorkspaceFactory
                pScratchWorkspace = pScratchWorkspaceFactory.DefaultScratchWorkspace
                pSelectionSet = pFeatureClassSB.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, pScratchWorkspace)
            End If

            ' The cursor is non-recycling, so each feature it returns stays valid after the next
            ' call.
            pSelectionSet.Search(Nothing, False, pFeatureCursor)
            pFeature = pFeatureCursor.NextFeature

            pStepProg = m_app.StatusBar.ProgressBar
            pStepProg.Show()
            ' The progress bar gets a range only when more than one subbasin is selected. With
            ' lCount 0 or 1 it is shown but never stepped.
            If lCount > 1 Then
                pStepProg.MaxRange = lCount
                pStepProg.MinRange = 0
                pStepProg.Message = "Computing TR55 flow path segments.."
                pStepProg.StepValue = 1
                pStepProg.Position = 0
            End If

            m_mousecursor.SetCursor(2)

            m_app.StatusBar.Message(0) = "Computing TR55 flow path segments.."
            m_utilsGen.Try2RegisterAsVersioned(pIFeatureDataSet, True)

            ApConfig.Editor.StartEditing(pWorkspace1)
            ' This flag is set right after StartEditing, so the rollback in the handler runs only
            ' once this method owns the session.
            bEditStarted = True
            ApConfig.Editor.StartOperation()

            lCounter = 0
            pTrackCancel = New CancelTracker
            m_mousecursor.SetCursor(2)

            Dim sDistanceToCenter As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "TR55Segments", "AAPointMeters", "")
            sDistanceToCenter = CStr(IIf(sDistanceToCenter = "", 30.48, sDistanceToCenter))
            ' The configured distance is in meters and is converted to map units. For example,
            ' with the 30.48 default and dMeterPerUnit 0.3048 (feet), distance = 30.48 / 0.3048 =
            ' 100 units.
            distance = sDistanceToCenter / dMeterPerUnit

            While Not pFeature Is Nothing
                lCounter = lCounter + 1
                iStep = iStep + 1
                ' Cancellation is checked once per subbasin. The exception goes to the handler,
                ' which discards only the unsaved batch.
                If pTrackCancel.Continue = False Then
                    sMsg = "Operation cancelled by the user!"
                    Throw New ApplicationException(sMsg)
                End If

                pFLFeature = Nothing
                ' A subbasin's HydroID is matched against DRAINID in the flow path, break point
                ' and river classes. A null HydroID leaves pFLFeature Nothing, so that subbasin is
                ' skipped with no deletes or new points.
                value = pFeature.Value(pApFieldSBHydroID.index)
                If Not IsDBNull(value) Then

                    '*****************************
                    'Get subbasin feature from FL class
                    '*****************************
                    pQueryFilter = New QueryFilter
                    ' Val turns the HydroID into a number for the clause. For example, 12 gives
                    ' "DRAINID = 12".
                    pQueryFilter.WhereClause = "DRAINID = " & Val(value) & ""
                    pFeatureCur = pFeatureClassFL.Search(pQueryFilter, False)

                    ' Only the first matching flow path is used, even if several share the
                    ' DrainID.
                    pFLFeature = pFeatureCur.NextFeature()
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCur)
                    pFeatureCur = Nothing
                    pQueryFilter = New QueryFilter
                    pQueryFilter.WhereClause = "DRAINID = " & Val(value) & ""
                    ' Existing break points for this DrainID are deleted first, so a rerun
                    ' replaces the AA/BB pair instead of adding a second one.
                    pFeatureCursorFB = pFeatureClassFB.Search(pQueryFilter, False)
                    pFeatureAACur = pFeatureCursorFB
                    pFeatureAABB = pFeatureAACur.NextFeature
                    While Not pFeatureAABB Is Nothing
                        pFeatureAABB.Delete()
                        pFeatureAABB = pFeatureAACur.NextFeature
                    End While
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorFB)
                    pFeatureCursorFB = Nothing
                End If
                If Not pFLFeature Is Nothing Then
                    pCurve = pFLFeature.ShapeCopy
                    ' The subcurve runs from the start of the flow path for distance map units
                    ' (not a ratio), and its end becomes the AA point.
                    pCurve.GetSubcurve(0, distance, False, pSubcurve)

                    'create a new feature for AA point
                    pFeatureAABB = pFeatureClassFB.CreateFeature
                    pFeatureAABB.Shape = pSubcurve.ToPoint
                    pFeatureAABB.Value(pApFieldFBName.index) = "AA"
                    pFeatureAABB.Value(pApFieldFBDrainID.index) = Val(value)
                    pFeatureAABB.Store()
                    'get river reach with the same DrainID
                    pFeatureCurRiver = pFeatureClassRiver.Search(pQueryFilter, False)
                    pFeatureRiver = pFeatureCurRiver.NextFeature()
                    If pFeatureRiver Is Nothing Then
                        sMsg = sMsg & vbNewLine & "A river is not found for the subbasin with DRAINID = " & Val(value) & "."
                        ' With no river, the BB point falls back to the end of the flow path, and
                        ' a warning line is added.
                        pAApoint = pCurve.ToPoint
                    Else


                        '*************************************
                        ' get intersection between river and longest flowpath
                        '*************************************
                        pGeometryCollection = New GeometryBag

                        ' All river reaches sharing the DrainID are gathered into one bag, unioned
                        ' into a single polyline and simplified before the intersection.
                        While Not pFeatureRiver Is Nothing
                            pGeometryCollection.AddGeometry(pFeatureRiver.ShapeCopy)
                            pFeatureRiver = pFeatureCurRiver.NextFeature()
                        End While

                        pTopologicalOperator = New ESRI.ArcGIS.Geometry.Polyline
                        pTopologicalOperator.ConstructUnion(CType(pGeometryCollection, IEnumGeometry))
                        pTopologicalOperator.IsKnownSimple = False
                        pTopologicalOperator.Simplify()
                        ' The intersection is requested as a one-dimensional geometry, and its
                        ' first vertex becomes the BB point. An empty result leaves pAApoint
                        ' Nothing and triggers the fallback below.
                        pIntersectGeom = pTopologicalOperator.Intersect(pFLFeature.ShapeCopy, esriGeometryDimension.esriGeometry1Dimension)
                        If Not pIntersectGeom Is Nothing Then
                            If TypeOf pIntersectGeom Is IPointCollection Then
                                ' get the first intersection point
                                pPointCollection = pIntersectGeom
                                If pPointCollection.PointCount >= 1 Then
                                    pAApoint = pPointCollection.Point(0)
                                End If
                            End If
                        End If
                    End If

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCurRiver)
                    pFeatureCurRiver = Nothing
                    If pAApoint Is Nothing Then
                        sMsg = sMsg & vbNewLine & "An intersection point between river and longest flowpath could not be not found for the subbasin with DRAINID = " & Val(value) & "."
                        ' Here too the BB point falls back to the flow path end, with a separate
                        ' warning. The river-missing case never reaches this, because pAApoint is
                        ' already set there.
                        pAApoint = pCurve.ToPoint
                    End If
                    If Not pAApoint Is Nothing Then

                        'create a new feature for BB point
                        pFeatureAABB = pFeatureClassFB.CreateFeature
                        pFeatureAABB.Shape = pAApoint
                        pFeatureAABB.Value(pApFieldFBName.index) = "BB"
                        pFeatureAABB.Value(pApFieldFBDrainID.index) = Val(value)
                        pFeatureAABB.Store()
                    End If

                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCurve)
                    pCurve = Nothing
                    ' pAApoint must be cleared for each subbasin. Otherwise a subbasin with an
                    ' empty intersection would reuse the previous subbasin's BB location instead
                    ' of falling back.
                    pAApoint = Nothing
                    pGeometryCollection = Nothing
                    pIntersectGeom = Nothing

                    pTopologicalOperator = Nothing
                End If

                If lCount > 1 Then
                    ' The bar is stepped only when it was given a range above.
                    pStepProg.Step()
                    pStepProg.Message = "Computing TR55 flow path segments " & lCounter & ".. Hit Esc to Cancel"
                End If


                '***************Stop the edit for every 5000 records*************

                If iStep = 4999 Then
                    '************ Stop the operation and editing *************
                    ApConfig.Editor.StopOperation("")
                    ' Saving and reopening the session commits work in batches, so a later failure
                    ' or cancel rolls back only the current batch.
                    ApConfig.Editor.StopEditing(True)

                    '************ Start the operation and editing *************
                    ApConfig.Editor.StartEditing(pWorkspace1)
                    ApConfig.Editor.StartOperation()

                    ' iStep restarts at 0 after each save. For example, with 12000 subbasins,
                    ' saves happen after features 4999 and 9998, and the final save after the loop
                    ' covers the remaining 2002.
                    iStep = 0
                End If

                pFeature = pFeatureCursor.NextFeature


            End While

            ApConfig.Editor.StopOperation("")
            ' The final save commits the last batch and closes the session this method opened.
            ApConfig.Editor.StopEditing(True)

            ' The break point layer renderer is set through HMSFunctions only after all edits are
            ' saved.
            m_hmsFunctions.setApLayerRenderer(pApLayerFB, pGxLayer, "")

            m_doc.UpdateContents()
            retVal = 0
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing

            If sMsg <> "" Then
                sMsg = sMsg & "The BB point is placed at the end of the flow path line. You may need to move the point(s) manually!"
                ' Warnings are gathered over the whole run and shown once in a modeless box,
                ' instead of stopping at each subbasin.
                ApConfig.apProgMgr.ShowMsgBox(sMsg, m_caption, VBRUN.FormShowConstants.vbModeless, VBRUN.FormShowConstants.vbModal)
            End If

        Catch ex As Exception
            ' Only rolls back when this command opened the edit session, since a failure before
            ' StartEditing leaves none.
            If bEditStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ' Discarding edits here undoes only the work since the last batch save. Batches
                ' already saved at the 4999 mark stay in the data.
                ApConfig.Editor.StopEditing(False)
            End If

            retVal = 20003
            ' The exception is rethrown, so the caller gets the exception rather than the value
            ' set just above.
            Throw ex
        Finally
            If Not pStepProg Is Nothing Then pStepProg.Hide()
            If Not pFeatureCurRiver Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCurRiver)
            If Not pFeatureCursor Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
            ' The view refresh runs on success and on failure, and needs m_activeview set by
            ' OnClick.
            m_activeview.Refresh()
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Gives the point layer tagged sLayerTag a unique value renderer on NAME, with separate
    ''' symbols for AA and BB, then refreshes the map contents and view.
    ''' </summary>
    Private Sub AABBADisplayFCWithRenderer(ByVal pApProgMgr As ApFramework9.ApProgWorkMgr, ByVal cApLayers As ApLayers, ByVal sTitle As String, ByVal sLayerTag As String)
        Try
            ' get the ApLayer from the collection
            Dim pApLayer As ApLayer = cApLayers.GetApLayerByTagName(sLayerTag)
            Dim pFeatureLayer As IFeatureLayer = pApLayer.pLayer
            Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass
            Dim pGeoFeatureLayer As IGeoFeatureLayer = pFeatureLayer
            Dim fieldName As String = "NAME"

            If fieldName <> "" Then
                Dim pApField As ApField = pApLayer.Fields.GetApFieldByTagName(fieldName)
                Dim fieldIdx As Integer = pFeatureClass.FindField(pApField.Name)
                ' A one-field renderer is keyed on NAME, the field the worker fills with "AA" or
                ' "BB".
                Dim pUniqueValueRenderer As IUniqueValueRenderer = New UniqueValueRenderer
                pUniqueValueRenderer.FieldCount = 1
                pUniqueValueRenderer.Field(0) = fieldName

                ' create marker symbols
                Dim pSimpleMarkerSymbol As ISimpleMarkerSymbol
                Dim symbolName As String

                ' default symbol
                pSimpleMarkerSymbol = ApConfig.apProgMgr.pUtils.CreateSimpleMarkerSymbol(ApConfig.apProgMgr.pUtils.GetRGBColor(0, 0, 0), 0, 6)
                pUniqueValueRenderer.DefaultSymbol = pSimpleMarkerSymbol
                pUniqueValueRenderer.UseDefaultSymbol = True

                ' symbol 1
                symbolName = "AA"
                ' AA points are drawn green and BB points red, both at size 6, under the heading
                ' "Break Point Type".
                pSimpleMarkerSymbol = ApConfig.apProgMgr.pUtils.CreateSimpleMarkerSymbol(ApConfig.apProgMgr.pUtils.GetRGBColor(0, 255, 0), 0, 6)
                pUniqueValueRenderer.AddValue(symbolName, "Break Point Type", pSimpleMarkerSymbol)
                pUniqueValueRenderer.Label(symbolName) = "AA"
                pUniqueValueRenderer.Symbol(symbolName) = pSimpleMarkerSymbol

                ' symbol 2
                symbolName = "BB"
                pSimpleMarkerSymbol = ApConfig.apProgMgr.pUtils.CreateSimpleMarkerSymbol(ApConfig.apProgMgr.pUtils.GetRGBColor(255, 0, 0), 0, 6)
                pUniqueValueRenderer.AddValue(symbolName, "Break Point Type", pSimpleMarkerSymbol)
                pUniqueValueRenderer.Label(symbolName) = "BB"
                pUniqueValueRenderer.Symbol(symbolName) = pSimpleMarkerSymbol

                pUniqueValueRenderer.ColorScheme = "Custom"
                ' Marking field 0 as a string field makes the renderer match AA and BB as text
                ' values.
                pUniqueValueRenderer.FieldType(0) = True

                pGeoFeatureLayer.Renderer = pUniqueValueRenderer
                pGeoFeatureLayer.DisplayField = fieldName

                Dim pRendererPropertyPage As ESRI.ArcGIS.CartoUI.IRendererPropertyPage = New ESRI.ArcGIS.CartoUI.UniqueValuePropertyPage
                ' Storing this property page's class ID makes the layer properties dialog open the
                ' unique value page for this renderer.
                pGeoFeatureLayer.RendererPropertyPageClassID = pRendererPropertyPage.ClassID
                ' Contents are marked changed before the update and refresh, so the table of
                ' contents shows the new legend.
                m_doc.ActiveView.ContentsChanged()


                m_doc.UpdateContents()
                m_doc.ActiveView.Refresh()

            End If
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Sub
End Class
End Namespace
