' Computes slopes and lengths for the three TR55 flow segments of each subbasin's longest flow
' path, and writes them onto that flow path feature as an ArcMap command. OnCreate sets the
' captions and help topic. OnClick stores the document, focus map and active view in fields, then
' calls TR55SegmentsParamWp. That method checks that the framework and unique ID extension are
' loaded, resolves the RawDEM, Subbasin, LongestFlowpath and FlowBreakPoints layers through the
' framework wrapper, and passes them to TR55SegmentsParamWk. The worker splits each flow path
' where the break points named AA and BB project onto it, samples DEM elevations at the four
' dividing points, and stores each part's slope and length in feet inside an editor session. Any
' exception in the worker rises to TR55SegmentsParamWp, which shows it in a message box.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ApUniqueIDMgr
Imports ApUniqueIDMgrExt

Namespace HECGeoHMS9


''' <summary>
''' Registers the command with COM under the three fixed ids below; ArcMap builds it through
''' BaseCommand and calls OnCreate before any OnClick.
''' </summary>
<ComClass(TR55SegmentsParam.ClassId, TR55SegmentsParam.InterfaceId, TR55SegmentsParam.EventsId)> _
Public Class TR55SegmentsParam
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' These four fields are filled on each click rather than in OnCreate. TR55SegmentsParamWk
    ''' reads m_map and refreshes m_activeview, so it must only run after OnClick has set them.
    ''' </summary>
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    ''' <summary>
    ''' Passed to ReturnMetersPerUnit for the unit factors and to ReAssignSelectionSet when the
    ''' user's selection is put back.
    ''' </summary>
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    ''' <summary>
    ''' Built in OnCreate; supplies the tools category and the ProjectID appended to one scheme
    ''' name.
    ''' </summary>
    Private m_hmsConfig As HMSConfig

    ''' <summary>
    ''' Created anew on each click; the worker calls SetCursor on it again, so OnClick must have
    ''' created it first.
    ''' </summary>
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    ''' <summary>
    ''' Used here only for Try2RegisterAsVersioned on the break-point dataset before editing starts.
    ''' </summary>
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

#Region "GUID"    'do not change during the dev life cycle
    Public Const ClassId As String = "F278FD23-E69F-4B88-BDE8-872C2836151C"
    Public Const InterfaceId As String = "B0877370-78A0-486D-80D5-7D0556110349"
    Public Const EventsId As String = "D272D06F-D379-4618-A073-B64527C98C8C"
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        ' The hook is taken to be the ArcMap application; its Document and StatusBar are read
        ' later.
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing    'you can have a picture for the toolbar
        m_category = m_hmsConfig.ToolsCategory   'localizable text 
        m_caption = "TR55 Flow Path Parameters"   'localizable text
        m_message = "TR55 Flow Path Parameters"   'localizable text 
        m_name = m_category & "_" & m_caption   'unique id, non-localizable (e.g. "MyCategory_MyCommand")
        m_toolTip = m_caption    'localizable text
        m_helpFile = ApConfig.helpFileName
        If Not ApConfig.apProgMgr Is Nothing Then
            ' Looks up a help topic stored for this command under the framework's config node, if
            ' the framework is loaded.
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(), "TR55SegmentsParam", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
        End If
        ' Falls back to the caption when no topic is configured. Spaces later become underscores
        ' in the help link, so "TR55 Flow Path Parameters" becomes "TR55_Flow_Path_Parameters".
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            ' Silent flag 0 means the completion or error box is shown at the end.
            TR55SegmentsParamWp(0)

        Catch ex As Exception
            ' A message reading "20000" is not shown; the rest of this file uses that code for a
            ' user cancel.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If

        Finally
        End Try
    End Sub
#Region "Private Sub to call into TR55SegmentsParamWk with a silent flag"
    ''' <summary>
    ''' Resolves and checks the input layers, runs the worker and reports the outcome. Every failure
    ''' ends in a message box, not in an exception to the caller.
    ''' </summary>
    Private Sub TR55SegmentsParamWp(ByVal silent As Integer)

        Dim apLayers As ApFramework9.dCollection
        Dim pLayer As ApFramework9.ApLayers
        Dim apError As ApFramework9.ApError

        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'get the unique id generator extension
            Dim UID As New UID
            UID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            ' The unique ID manager is only checked for presence here; the run stops if the
            ' extension is not loaded.
            Dim pUniqueIDMgr As ApUniqueIDMgrExt.UniqueIDMgr = ApConfig.Editor.FindExtension(UID)
            If pUniqueIDMgr Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If


            ' These comma lists run in parallel: each has one entry per layer tag, in the same
            ' order as atlasDown (RawDEM, Subbasin, LongestFlowpath, FlowBreakPoints).
            Dim atlasDown As String = "RawDEM,Subbasin,LongestFlowpath,FlowBreakPoints"
            Dim atlasUp As String = "1,1,1,1"
            Dim atlasReq As String = "0,0,0,0"
            Dim atlasFold As String = "1,0,0,0"
            Dim atlasNCPU As String = "7,4,3,1"
            Dim atlasAuto As String = "1,1,1,1"
            Dim atlasOContours As String = ""
            Dim atlasOContoursName As String = "RawDEM,Subbasin,LongestFlowpath,FlowBreakPoints" & m_hmsConfig.ProjectID
            Dim atlasOStreamName As String = "RawDEM,Subbasin,LongestFlowpath,FlowBreakPoints"
            Dim atlasOBasinName As String = "RawDEM,Subbasin,LongestFlowpath,FlowBreakPoints"

            ' Packs the ten lists in a fixed order as the layer scheme handed to
            ' GetApLayersByWrapper.
            Dim apDownScheme() As Object = {atlasDown, atlasUp, atlasReq, atlasFold, atlasNCPU, atlasAuto, atlasOContours, _
                                          atlasOContoursName, atlasOStreamName, atlasOBasinName}
            Dim appCaption As String = "TR55 Flow Segment Parameters Computation"
            Dim outputName As String = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            Dim apErrorCode As String = 1
            ' The second entry is the help link, built from the application path, the help file
            ' and the topic with spaces replaced by underscores.
            Dim apLogInformation() As Object = {appCaption, ApConfigBasic.getAppPath() & ApConfig.helpFileName & _
                                                "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), "", apErrorCode, _
                                                outputName, ApConfig.configNodeName()}


            Dim apInputThemes As New Collection
            With apInputThemes
                'themename,fieldName, fild exist flag (0,1), field type[0-text,1-numeric,2-date], fieldWidth, 
                'fieldPrecession, field need update flag(0-no update,1-update), fieldCalculationValue(can be a 
                '  specified value like 0 wich is used for initialize the field or existing field like HydroID or 
                '  calculated field like 1000/Sqrt(CN) )
                'The 8th, 9th and 10th, parameters can be given the logical fieldName which to be used to set the value of the physical field.
                'When that parameters are missing the name of the physical fields will be used as defaults

                'input theme contains subbasin drainid and hydroid
                .Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
                'input theme contains LongestFlowpath DrainID 
                .Add("LongestFlowpath,DRAINID, 1, 3, 12, 2, 1, DrainID, DrainID, DrainID")
                ' The six entries with exist flag 0 are the output fields that TR55SegmentsParamWk
                ' fills on each flow path; it finds each one by this first name as a tag.
                .Add("LongestFlowpath,SHSLPFPF, 0, 3, 12, 2, 1, ShSlopeFpf, ShSlopeFpf, ShSlopeFpf")
                .Add("LongestFlowpath,SHLENGTHFT, 0, 3, 12, 2, 1, ShLengthFt, ShLengthFt, ShLengthFt")
                .Add("LongestFlowpath,CONSHSLPFPF, 0, 3, 12, 2, 1, ConShSlopeFpf, ConShSlopeFpf, ConShSlopeFpf")
                .Add("LongestFlowpath,CONSHLENGTHFT, 0, 3, 12, 2, 1, ConShLengthFt, ConShLengthFt, ConShLengthFt")
                .Add("LongestFlowpath,CHSLPFPF, 0, 3, 12, 2, 1, ChSlopeFpf, ChSlopeFpf, ChSlopeFpf")
                .Add("LongestFlowpath,CHLENGTHFT, 0, 3, 12, 2, 1, ChLengthFt, ChLengthFt, ChLengthFt")
                ''break point theme contains DrainID
                .Add("FlowBreakPoints,DRAINID, 1, 3, 12, 2, 1, DrainID, DrainID, DrainID")
                ' NAME holds the AA and BB labels the worker uses to choose the two break points
                ' of a subbasin.
                .Add("FlowBreakPoints,NAME, 1, 4, 20, 0, 1, Name, Name, Name")

            End With
            ' The returned collection holds the resolved layers under key "0", or an error under
            ' key "1" when they could not be resolved.
            apLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, apDownScheme, apLogInformation, apInputThemes)
            If apLayers Is Nothing Then
                Dim msg As String = "Problem with input themes.  Operation cancelled!"
                Dim err As New ApplicationException(msg)
                Throw err
            End If
            pLayer = apLayers("0")

            If pLayer Is Nothing Then

                apError = apLayers(CStr(1))
                If apError IsNot Nothing Then   ' check to see if user cancelled
                    Dim msg As String = "Problem with input themes.  Operation cancelled!"
                    ' Code 20000 ends the run quietly with no message; any other error is raised
                    ' with its text in front.
                    If apError.Number <> 20000 Then
                        msg = apError.toString & " " & msg
                        Dim err As New ApplicationException(msg)
                        Throw err
                    Else
                        Exit Sub
                    End If

                End If
            Else
                ' A resolved but empty layer set is treated as a failure, so the worker never runs
                ' without its four tagged layers.
                If pLayer.Count = 0 Then
                    Dim msg As String = "Problem with input layers,Operation cancelled!"
                    Dim err As New ApplicationException(msg)
                    Throw err
                End If


                Dim stat As Long
                'begin doing work
                stat = TR55SegmentsParamWk(pLayer, appCaption)
                ' A worker result of 20000 shows nothing. Otherwise 0 reports completion and any
                ' other value reports an error, but only when not silent.
                If stat <> 20000 Then  'check user cancelled or not

                    If silent = 0 Then
                        If stat = 0 Then
                            MsgBox("TR55 flow segment parameters computation is completed!", MsgBoxStyle.Information, appCaption)
                        Else
                            MsgBox("Error occurred while TR55 flow segment parameters computation!", MsgBoxStyle.Information, appCaption)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Exceptions raised by the worker, including a user cancel, end up here as an
            ' information box.
            MsgBox(ex.Message, MsgBoxStyle.Information, "TR55SegmentsParamWp")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Walks the chosen subbasins and finds each one's flow path and its AA and BB break points. It
    ''' measures three consecutive parts of the path: start to AA, AA to BB, and BB to the end. Each
    ''' part gets a slope from DEM elevations and a length in feet. Edits are saved in batches, and
    ''' on any error the current unsaved edits are discarded and the exception is rethrown.
    ''' </summary>
    Public Function TR55SegmentsParamWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        Dim pElevLayer As ApFramework9.ApLayer
        Dim pFieldClass As ApFramework9.ApField
        Dim fcursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim feature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pCurve As ESRI.ArcGIS.Geometry.ICurve
        Dim pFPFlayer As ApFramework9.ApLayer
        Dim pFPFclass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pIDFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFPFDrainID As ApFramework9.ApField
        Dim pFPFfieldShSlope As ApFramework9.ApField
        Dim pFPFfieldConShslope As ApFramework9.ApField
        Dim pFPFfieldChSlope As ApFramework9.ApField
        Dim DownElev As Double
        Dim UpElev As Double
        Dim pShlayer As ApFramework9.ApLayer
        Dim pShFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pShlayerDrainID As ApFramework9.ApField
        Dim pShlayerName As ApFramework9.ApField
        Dim pFPfieldShLength As ApFramework9.ApField
        Dim pFPfieldConShLength As ApFramework9.ApField
        Dim pFPfieldChLength As ApFramework9.ApField
        Dim pIDentify1 As ESRI.ArcGIS.Carto.IIdentify
        Dim pFieldValue As Object
        Dim pElevGeoDataSet As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pMapFeatureSelection As ESRI.ArcGIS.Carto.IFeatureSelection
        Dim pIDSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim appErrorCode As Long
        Dim errMsg As String
        Dim pLFlayer As ApFramework9.ApLayer
        Dim pLFclass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pLFGeoDataSet As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pLFFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pShClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pLayerDataSet As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pLayerWss As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim lfcursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim shcursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim sfeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim lffeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim pFromPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pToPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim radian As Boolean
        Dim pRightSide As Boolean
        Dim pTotalLength As Double
        Dim pLastSegLength As Double
        Dim pShStatToBreakPoint As Double
        Dim pConShStatToBreakPoint As Double
        Dim pChLength As Double
        Dim pIDrasterIdentifyObj As ESRI.ArcGIS.Carto.IRasterIdentifyObj
        Dim pResultArray As ESRI.ArcGIS.esriSystem.IArray
        Dim pChSlopeFpf As Double
        Dim pConShSlopeFpf As Double
        Dim pShSlopeFpf As Double
        Dim unitsperpixelx As Double
        Dim zUnitFactor As Double
        Dim z_conversion As Double
        Dim pEnableEditorTrace As Boolean
        Dim pStausBar As ESRI.ArcGIS.esriSystem.IStatusBar
        Dim pSFileGDBWSFact As IScratchWorkspaceFactory
        Dim err As ApplicationException
        Dim pElevRasterlayer As ESRI.ArcGIS.Carto.IRasterLayer
        Dim pScratchWss As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pNearSearchTrace As ESRI.ArcGIS.esriSystem.ITrackCancel
        Dim lCount As Long
        Dim editCount As Long
        Dim recordCount As Long
        Dim bEditStarted As Boolean = False

        Try
            pElevLayer = apLayers.GetApLayerByTagName("RawDEM")
            ' The DEM layer serves two uses: as a geodataset for the unit factors and as an
            ' IIdentify for sampling cell values at points.
            pElevRasterlayer = pElevLayer.pLayer

            pElevGeoDataSet = pElevRasterlayer.Raster
            pIDentify1 = pElevRasterlayer

            pFPFlayer = apLayers.GetApLayerByTagName("Subbasin")
            pIDFeatureLayer = pFPFlayer.pLayer
            pFPFclass = pIDFeatureLayer.FeatureClass
            ' Refreshes the wrapper's field positions against the actual class, so the .index
            ' values read below match that class's columns.
            pFPFlayer.Fields.UpdateFieldsIndex(pFPFclass)

            pLFlayer = apLayers.GetApLayerByTagName("LongestFlowpath")
            pLFFeatureLayer = pLFlayer.pLayer
            pLFclass = pLFFeatureLayer.FeatureClass

            pLFGeoDataSet = pLFclass

            pLFlayer.Fields.UpdateFieldsIndex(pLFclass)

            pShlayer = apLayers.GetApLayerByTagName("FlowBreakPoints")
            pShFeatureLayer = pShlayer.pLayer
            pShClass = pShFeatureLayer.FeatureClass
            pShlayer.Fields.UpdateFieldsIndex(pShClass)

            ' HYDROID is read from subbasins, the six outputs and DRAINID from flow paths, and
            ' DRAINID and NAME from break points.
            pFieldClass = pFPFlayer.Fields.GetApFieldByTagName("HYDROID")
            pFPFDrainID = pLFlayer.Fields.GetApFieldByTagName("DRAINID")
            pFPFfieldShSlope = pLFlayer.Fields.GetApFieldByTagName("SHSLPFPF")
            pFPFfieldConShslope = pLFlayer.Fields.GetApFieldByTagName("CONSHSLPFPF")
            pFPFfieldChSlope = pLFlayer.Fields.GetApFieldByTagName("CHSLPFPF")
            pFPfieldShLength = pLFlayer.Fields.GetApFieldByTagName("SHLENGTHFT")
            pFPfieldConShLength = pLFlayer.Fields.GetApFieldByTagName("CONSHLENGTHFT")
            pFPfieldChLength = pLFlayer.Fields.GetApFieldByTagName("CHLENGTHFT")
            pShlayerDrainID = pShlayer.Fields.GetApFieldByTagName("DRAINID")
            pShlayerName = pShlayer.Fields.GetApFieldByTagName("NAME")


            ' A non-empty message means the unit factors could not be found, and the run stops
            ' before any edit begins.
            errMsg = m_hmsFunctions.ReturnMetersPerUnit(pElevGeoDataSet, m_map, unitsperpixelx, zUnitFactor, True)

            If errMsg <> "" Then
                err = New ApplicationException(errMsg)
                Throw err
            Else
                ' Dividing the vertical factor by the horizontal one brings elevations into map
                ' units, so each slope below is rise over run in one unit. For example, 0.3048
                ' over 1 gives 0.3048, and a 100 cell value becomes 30.48.
                z_conversion = zUnitFactor / unitsperpixelx
            End If

            pLayerDataSet = pShClass
            pLayerWss = pLayerDataSet.Workspace

            'check for the availability of a preselected set
            pMapFeatureSelection = pIDFeatureLayer
            pIDSelectionSet = pMapFeatureSelection.SelectionSet
            ' recordCount holds only the size of the user's selection. It stays 0 when everything
            ' is processed, which also turns off the progress steps below.
            recordCount = pIDSelectionSet.Count
            If recordCount = 0 Then
                'if nothing is selected select all records
                pSFileGDBWSFact = New ESRI.ArcGIS.DataSourcesGDB.ScratchWorkspaceFactoryClass
                pScratchWss = pSFileGDBWSFact.DefaultScratchWorkspace
                ' With no selection, all subbasins are selected into the scratch workspace and
                ' processed.
                pIDSelectionSet = pFPFclass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, pScratchWss)

                'then set the flag
                pEnableEditorTrace = True
            End If


            pIDSelectionSet.Search(Nothing, False, fcursor)

            feature = fcursor.NextFeature

            pStausBar = m_app.StatusBar
            pStepProgressor = pStausBar.ProgressBar

            pStepProgressor.Show()

            ' Ranges and steps are set up only when more than one subbasin was preselected; a
            ' full-class run just shows the bar and the status text.
            If recordCount > 1 Then
                pStepProgressor.MaxRange = recordCount
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Computing TR55 flow path segment parameters.."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing TR55 flow path segment parameters.."
            m_utilsGen.Try2RegisterAsVersioned(pLayerDataSet, True)
            ' The edit session opens on the workspace of the break-point class. bEditStarted tells
            ' the Catch block whether there is an edit session to abort.
            ApConfig.Editor.StartEditing(pLayerWss)
            bEditStarted = True
            ApConfig.Editor.StartOperation()
            lCount = 0
            ' The tracker is polled once per subbasin; once Continue returns False, such as after
            ' Esc, the cancel exception rolls back the open edits.
            pNearSearchTrace = New CancelTracker
            m_mousecursor.SetCursor(2)
            Do Until feature Is Nothing


                lCount = lCount + 1
                ' editCount counts every visited subbasin, including those skipped for a null id,
                ' and drives the batch saves below.
                editCount = editCount + 1


                If Not pNearSearchTrace.Continue Then
                    errMsg = "Operation cancelled by the user!"
                    err = New ApplicationException(errMsg)
                    Throw err
                End If

                ' A subbasin with a null id is skipped entirely, but it still advances the
                ' progress and batch counts.
                pFieldValue = feature.Value(pFieldClass.index)
                If Not (IsDBNull(pFieldValue)) Then

                    Dim pSubbasinQD As ESRI.ArcGIS.Geodatabase.IQueryFilter
                    pSubbasinQD = New QueryFilter
                    ' Val turns the id into a number before building the filter; an id of 25 gives
                    ' "DRAINID = 25". Only the first matching flow path is used.
                    pSubbasinQD.WhereClause = "DRAINID" & " = " & CStr(Val(pFieldValue)) & ""
                    lfcursor = pLFclass.Search(pSubbasinQD, False)
                    lffeature = lfcursor.NextFeature
                    ' A missing flow path shows one box per subbasin. The jump skips the curve and
                    ' break-point cleanup, because only the flow path cursor is open at that
                    ' point.
                    If lffeature Is Nothing Then

                        errMsg = "No flow path found for the selected drainage area: " & pFieldValue & ",Skipping..!"
                        MsgBox(errMsg, MsgBoxStyle.OkOnly, title)
                        GoTo nextfeature
                    End If
                    ' Works on a copy of the geometry, which is released after this subbasin is
                    ' done.
                    pCurve = lffeature.ShapeCopy

                    pSubbasinQD = New QueryFilter
                    pSubbasinQD.WhereClause = "DRAINID" & " = " & CStr(Val(pFieldValue)) & ""
                    shcursor = pShClass.Search(pSubbasinQD, False)

                    sfeature = shcursor.NextFeature
                    If sfeature Is Nothing Then
                        errMsg = "No flow path break points found for the selected drainage area: " & pFieldValue & ",Skipping..!"
                        MsgBox(errMsg, MsgBoxStyle.OkOnly, title)
                        ' Jumps past the segment work straight to the release of both cursors.
                        GoTo nextbreakpoints
                    End If

                    ' Reset for each subbasin so break points from the previous subbasin can never
                    ' stand in for missing ones.
                    pToPoint = Nothing
                    pFromPoint = Nothing

                    ' Reads every break point with this id; names other than AA and BB are
                    ' ignored, and if a name repeats, the last one read wins.
                    While Not sfeature Is Nothing
                        If Convert.ToString(sfeature.Value(pShlayerName.index)) = "AA" Then

                            pFromPoint = sfeature.ShapeCopy
                        ElseIf Convert.ToString(sfeature.Value(pShlayerName.index)) = "BB" Then
                            pToPoint = sfeature.ShapeCopy
                        End If
                        sfeature = shcursor.NextFeature
                    End While

                    ' Both labelled points are required; if either is missing, nothing is written
                    ' for this subbasin.
                    If Not pFromPoint Is Nothing And Not pToPoint Is Nothing Then

                        pPoint = New ESRI.ArcGIS.Geometry.Point

                        ' radian is never set, so it stays False and the distance returned is the
                        ' length along the curve from its start, in map units. pPoint receives AA
                        ' projected onto the curve.
                        pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pFromPoint, radian, pPoint, pTotalLength, pLastSegLength, pRightSide)
                        pShStatToBreakPoint = pTotalLength
                        Dim elevNoData As Boolean = False
                        'Get the elev element of the downstream end point relative to elev
                        pResultArray = pIDentify1.Identify(pCurve.FromPoint)
                        If Not pResultArray Is Nothing Then
                            pIDrasterIdentifyObj = pResultArray.Element(0)
                            ' The cell value arrives as MapTip text. On "NoData" the row is not
                            ' stored; when nothing is identified, the elevation keeps its
                            ' previously read value.
                            If pIDrasterIdentifyObj.MapTip <> "NoData" Then
                                DownElev = CDbl(pIDrasterIdentifyObj.MapTip)
                                DownElev = DownElev * z_conversion
                            Else
                                elevNoData = True
                            End If
                        End If

                        'Get the elev element of the Longest flowpath at the breakpoint
                        pResultArray = pIDentify1.Identify(pPoint)
                        If Not pResultArray Is Nothing Then
                            pIDrasterIdentifyObj = pResultArray.Element(0)
                            If pIDrasterIdentifyObj.MapTip <> "NoData" Then
                                UpElev = CDbl(pIDrasterIdentifyObj.MapTip)
                                UpElev = UpElev * z_conversion
                            Else
                                elevNoData = True
                            End If
                        End If

                        ' Slope is the elevation difference over the distance along the curve.
                        ' Elevations of 120 and 100 over 400 units give 0.05.
                        pShSlopeFpf = (DownElev - UpElev) / pShStatToBreakPoint
                        lffeature.Value(pFPFfieldShSlope.index) = pShSlopeFpf
                        'flow path shallow length
                        lffeature.Value(pFPfieldShLength.index) = (pShStatToBreakPoint * unitsperpixelx * 3.280839895)

                        ' The elevation at AA becomes the starting elevation of the next part, so
                        ' the three parts share their end points.
                        DownElev = UpElev

                        pPoint = New ESRI.ArcGIS.Geometry.Point

                        pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pToPoint, radian, pPoint, pTotalLength, pLastSegLength, pRightSide)
                        ' BB's distance along the curve minus AA's gives the middle part. With AA
                        ' at 300 and BB at 700, this part is 400.
                        pConShStatToBreakPoint = pTotalLength - pShStatToBreakPoint
                        ' flowpath shallow length(increamental distance)

                        'Get the elev element of the Longest flowpath at the breakpoint
                        pResultArray = pIDentify1.Identify(pPoint)
                        If Not pResultArray Is Nothing Then
                            pIDrasterIdentifyObj = pResultArray.Element(0)
                            If pIDrasterIdentifyObj.MapTip <> "NoData" Then
                                UpElev = CDbl(pIDrasterIdentifyObj.MapTip)
                                UpElev = UpElev * z_conversion
                            Else
                                elevNoData = True
                            End If
                        End If

                        pConShSlopeFpf = (DownElev - UpElev) / pConShStatToBreakPoint
                        lffeature.Value(pFPFfieldConShslope.index) = pConShSlopeFpf
                        'flow path shallow length
                        lffeature.Value(pFPfieldConShLength.index) = (pConShStatToBreakPoint * unitsperpixelx * 3.280839895)

                        DownElev = UpElev

                        pResultArray = pIDentify1.Identify(pCurve.ToPoint)
                        If Not pResultArray Is Nothing Then
                            pIDrasterIdentifyObj = pResultArray.Element(0)
                            If pIDrasterIdentifyObj.MapTip <> "NoData" Then
                                UpElev = CDbl(pIDrasterIdentifyObj.MapTip)
                                UpElev = UpElev * z_conversion
                            Else
                                elevNoData = True
                            End If
                        End If

                        ' The channel part is whatever remains: a 1000-long curve with parts of
                        ' 300 and 400 leaves 300.
                        pChLength = (pCurve.Length) - pShStatToBreakPoint - pConShStatToBreakPoint
                        pChSlopeFpf = (DownElev - UpElev) / pChLength
                        lffeature.Value(pFPFfieldChSlope.index) = pChSlopeFpf
                        lffeature.Value(pFPfieldChLength.index) = (pChLength * unitsperpixelx * 3.280839895)

                        ' The values are already set on the row, but it is stored only when none
                        ' of the four samples read NoData.
                        If Not elevNoData Then
                            lffeature.Store()
                        End If
                    End If
                    Marshal.ReleaseComObject(pCurve)
                    pCurve = Nothing
nextbreakpoints:
                    ' Reached on every path through a subbasin with an id, so the cursors never
                    ' outlive the subbasin that opened them.
                    Marshal.ReleaseComObject(shcursor)
                    shcursor = Nothing
nextfeature:
                    Marshal.ReleaseComObject(lfcursor)
                    lfcursor = Nothing

                End If

                If recordCount > 1 Then
                    pStepProgressor.Step()
                    pStepProgressor.Message = "Computing TR55 flow path segment parameters " & CStr(lCount) & ".. Hit Esc to Cancel"
                End If

                ' Every 4999 visited subbasins, the edits are saved and a fresh session is opened.
                ' With 10000 subbasins, saves happen at 4999 and 9998 and once more after the
                ' loop.
                If editCount = 4999 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(pLayerWss)
                    ApConfig.Editor.StartOperation()
                    editCount = 0
                End If

                feature = fcursor.NextFeature

            Loop
            ApConfig.Editor.StopOperation("")
            ' Saves the last batch; a cancel or error before this point loses only the batches not
            ' yet saved.
            ApConfig.Editor.StopEditing(True)

            appErrorCode = 0
            Marshal.ReleaseComObject(fcursor)
            fcursor = Nothing
            ' When the user had preselected subbasins, that selection set is handed back to the
            ' layer through ReAssignSelectionSet.
            If pEnableEditorTrace = False Then
                m_hmsFunctions.ReAssignSelectionSet(m_map, pIDFeatureLayer, pIDSelectionSet)
            End If

        Catch ex As Exception
            'inform user that the process cancelled because of error
            If bEditStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ' Stops editing without saving, so only edits since the last batch save are
                ' dropped; earlier batches stay stored.
                ApConfig.Editor.StopEditing(False)
            End If
            appErrorCode = 20003
            ' Rethrowing means the caller gets the exception, not this code, so the function
            ' returns only after a full run, with 0.
            Throw ex
        Finally
            ' Runs in every case: hides the bar, releases any cursor still held and redraws the
            ' map so the edits show.
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If
            If Not shcursor Is Nothing Then Marshal.ReleaseComObject(shcursor)
            If Not lfcursor Is Nothing Then Marshal.ReleaseComObject(lfcursor)
            If Not fcursor Is Nothing Then Marshal.ReleaseComObject(fcursor)
            m_activeview.Refresh()
        End Try

        Return appErrorCode
    End Function

End Class
End Namespace
