' Provides an ArcMap command that finds candidate outlet cells on a stream network from a
' flow-accumulation threshold. OnCreate sets the command's text, icon and help topic. OnClick
' captures the focus map and a mouse cursor, then calls IdentifyOutletsWp. That method checks for
' the framework and the unique ID extension, resolves the StreamLink and FlowAccGrid layers, and
' passes them to IdentifyOutletsWk. IdentifyOutletsWk asks the user for a cell-count threshold,
' then chains Spatial Analyst operations and adds each intermediate raster to the map.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9

Namespace HECGeoHMS9
''' <summary>
''' The ComClass attribute takes the three GUID constants below as the COM identity that ArcMap uses
''' to create the command.
''' </summary>
<ComClass(IdentifyOutlets.ClassId, IdentifyOutlets.InterfaceId, IdentifyOutlets.EventsId)> _
Public NotInheritable Class IdentifyOutlets
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs must stay fixed once registered, because changing them breaks existing
    ''' registrations and customized toolbars that reference the command.
    ''' </summary>
    Public Const ClassId As String = "C66D389D-1133-4324-A6AB-B131B015EE34"
    Public Const InterfaceId As String = "E9802687-A01A-4743-B093-05AB8E138390"
    Public Const EventsId As String = "19003AA2-5D55-4626-B5E0-E1A8429CCF47"
#End Region

#Region "Class Data"

    Private m_app As IApplication
    Private m_editor As IEditor
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Built in OnCreate and supplies the tools category, which also becomes the prefix of the
    ''' command name.
    ''' </summary>
    Private m_hmsConfig As HMSConfig
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    Private m_graphCon As IGraphicsContainer
    Private m_dispTrans As IDisplayTransformation
    Private m_point As IPoint
    Private m_apLayers As ApLayers
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    Private m_isInlet As Boolean
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registers the class under the ArcMap commands component category (MxCommands), so it appears
    ''' in ArcMap's command list after COM registration.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' ArcMap passes the application as the hook. Any failure here is swallowed, so the command can
    ''' load with default captions and no bitmap.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            m_app = hook
            m_hmsConfig = New HMSConfig(m_app, True, "hms")

            m_category = m_hmsConfig.ToolsCategory
            m_caption = "Identify Outlets"
            m_message = "Identify the outlets by Area/Number of Cells"
            m_name = m_category & "_" & m_caption
            m_toolTip = m_caption
            m_helpFile = ApConfig.helpFileName
            ' The manifest resource name must match the embedded bitmap's namespace-qualified name
            ' exactly, or GetManifestResourceStream returns Nothing and the Bitmap constructor
            ' throws, which the empty Catch hides.
            m_bitmap = New System.Drawing.Bitmap(Me.GetType.Assembly.GetManifestResourceStream("ESRI.PRIREFEN.HECGeoHMS9.globe_with_magnifying_glass.bmp"))

            If Not ApConfig.apProgMgr Is Nothing Then
                ' The help topic is read from the framework configuration under the
                ' IdentifyOutlets function node. An empty default is passed so the next line can
                ' fall back.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "IdentifyOutlets", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
            End If
            ' When no topic was configured, or the program manager was absent and the field is
            ' still Nothing (which VB compares equal to ""), the caption is used as the help
            ' topic.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes document, map and view references on every click, so the command follows whichever
    ''' map has focus at that moment.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            ' IdentifyOutletsWk uses this cursor, so OnClick must run before it.
            m_mousecursor = New MouseCursor
            m_graphCon = m_activeview.GraphicsContainer

            ' Passing 1 runs the wrapper in silent mode, which suppresses the generic failure box
            ' in IdentifyOutletsWp. IdentifyOutletsWk still shows its own error messages.
            IdentifyOutletsWp(1)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' When silent is 0, a non-success, non-cancel result from the worker also produces a generic
    ''' error message box. All exceptions end up in a message box here instead of reaching ArcMap.
    ''' </summary>
    Private Sub IdentifyOutletsWp(ByVal silent As Integer)
        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Return
            End If

            'Make sure Unique ID Mgr Extension is loaded since We Will need it
            Dim UIDMgrUID As New ESRI.ArcGIS.esriSystem.UID
            ' The extension is looked up by ProgID through the editor. The method stops early when
            ' it is missing, so nothing is computed without it.
            UIDMgrUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            Dim UniqueIDMgrExt As ApUniqueIDMgrExt.UniqueIDMgr = ApConfig.Editor.FindExtension(UIDMgrUID)
            If UniqueIDMgrExt Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Return
            End If

            Dim reqdNames As String
            Dim reqdUnits As String
            Dim xn As String
            Dim reqdDomain As String
            Dim reqdRange As String
            Dim reqdNull As String
            Dim reqdSynonmys As String
            Dim reqdLayers As String
            Dim reqdWorkspace As String
            Dim reqdDataTypes As String
            ' Each of the comma-separated strings below holds one entry per layer, in the same
            ' order, StreamLink then FlowAccGrid. Adding a layer means appending a matching entry
            ' to every string.
            reqdNames = "StreamLink,FlowAccGrid" 'These are the layers for which the tag
            reqdUnits = "1,1" 'These are the units for which a conversion(if required) would be found
            reqdDomain = "0,0" ' These are the domains for fields if any on the above layers
            reqdRange = "1,1" 'A valid range for the above layers
            reqdNull = "7,7" 'These are the igonore numbers that can be found in an attribute field on the layers before
            xn = "1,1"  'This string tells whether we want to compare the metadata of the attribute unit with the layer
            reqdSynonmys = "" 'This string contains a standard name for attributes for which the user has a defintion for theme properties
            reqdLayers = "StreamLink,FlowAccGrid" 'These are the layers that get added to the UI if not found in the map
            reqdWorkspace = "StreamLink,FlowAccGrid" 'These are the workspaces in which these layers will be added
            reqdDataTypes = "StreamLink,FlowAccGrid" 'These are the datatypes for these layers that will be added
            ' The order of this array is the positional contract expected by GetApLayersByWrapper,
            ' so the elements must not be reordered.
            Dim reqdLayersArr() As Object = {reqdNames, reqdUnits, reqdDomain, reqdRange, reqdNull, xn, reqdSynonmys, _
                           reqdLayers, reqdWorkspace, reqdDataTypes}

            Dim funcName As String = "Identify Outlets"
            ' The "0" and the focus map's element name are passed through to the wrapper with the
            ' function name, help path, topic and config node.
            Dim params() As Object = {funcName, ApConfigBasic.getAppPath() & ApConfig.helpFileName, m_helpTopic, _
                                      "0", ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap), _
                                      ApConfig.configNodeName}

            Dim fPrompt As New Collection
            Dim apDC As ApFramework9.dCollection
            ' fPrompt starts empty and is filled or read by the wrapper. The returned dCollection
            ' carries either the resolved layers or an ApError.
            apDC = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, _
                                                       reqdLayersArr, _
                                                       params, _
                                                       fPrompt)
            If apDC Is Nothing Then
                Dim msg As String = "Problem with input themes.  Operation cancelled!"
                Dim ex As New ApplicationException(msg)
                Throw ex
            End If

            m_apLayers = apDC.GetValue(ApKeyConstants.ApKeyLayers) ' ApKeyConstants.ApKeyLayers = 0
            ' A missing layer set with an ApError whose number is AP_TOOL_CANCELLED means the user
            ' cancelled, so the method returns quietly. Any other error is rethrown with its text.
            If m_apLayers Is Nothing Then
                Dim apError As ApFramework9.ApError
                apError = apDC.GetValue(ApKeyConstants.ApKeyApError)
                If Not apError Is Nothing Then
                    Dim msg As String = "Problem with input themes.  Operation cancelled!"
                    If apError.Number <> ApKeyConstants.AP_TOOL_CANCELLED Then
                        msg = apError.toString & " " & msg
                        Dim ex As New ApplicationException(msg)
                        Throw ex
                    Else
                        Return
                    End If
                End If
            Else
                ' An empty but non-null layer set is treated as a failure, not a cancel.
                If m_apLayers.Count = 0 Then
                    Dim msg As String = "Problem with input layers,Operation cancelled!"
                    Dim ex As New ApplicationException(msg)
                    Throw ex
                End If

                Dim retErr As Long
                retErr = IdentifyOutletsWk(m_apLayers, funcName)
                ' VB's And evaluates all three tests. The box appears only in non-silent mode and
                ' only for a result that is neither success nor cancel.
                If retErr <> ApKeyConstants.AP_TOOL_CANCELLED _
                And silent = 0 _
                And retErr <> ApKeyConstants.ApSuccess Then
                    MsgBox("Error occurred while identifying outlets!", MsgBoxStyle.Information, funcName)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "IdentifyOutlets")
        End Try
    End Sub

    ''' <summary>
    ''' Returns ApSuccess when every raster step completes, or ApErrorUnknown on any exception,
    ''' including a user cancel.
    ''' </summary>
    Private Function IdentifyOutletsWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        Dim spatialRef As ISpatialReference

        Try
            Dim strmAptr As ApLayer = apLayers.GetApLayerByTagName("StreamLink")
            Dim strmLyr As IRasterLayer = strmAptr.pLayer
            Dim strmGDS As IGeoDataset = strmLyr.Raster
            Dim accAptr As ApLayer = apLayers.GetApLayerByTagName("FlowAccGrid")
            Dim accLyr As IRasterLayer = accAptr.pLayer
            Dim accGDS As IGeoDataset = accLyr.Raster ' this lyr is already projected 
            Dim pRasterProps As IRasterProps

            pRasterProps = accGDS
            Dim CellSizeX As Object
            ' The mean X cell size of the flow-accumulation raster is handed to the threshold form
            ' alongside the cell count.
            CellSizeX = pRasterProps.MeanCellSize.X

            Dim pRBColl As IRasterBandCollection
            pRBColl = pRasterProps
            Dim pRBand As IRasterBand
            pRBand = pRBColl.Item(0) ' get Raster band
            Dim raststats As IRasterStatistics = pRBand.Statistics()
            ' Statistics of band 0 give the largest accumulation value, which seeds the default
            ' threshold: a maximum of 250000 cells suggests 2500.
            Dim cellMax As Double = raststats.Maximum
            If Not HMSThresholdForms.ThresholdForm Is Nothing Then
                HMSThresholdForms.ThresholdForm.Close()
            End If
            ' Any earlier instance is closed first, so at most one threshold form is held in the
            ' shared HMSThresholdForms slot.
            HMSThresholdForms.ThresholdForm = New frmStreamThreshold(spatialRef, cellMax * 0.01, 0.01, CellSizeX)

            HMSThresholdForms.ThresholdForm.ShowDialog()
            ' If the shared reference is Nothing after the modal dialog returns, that counts as a
            ' cancel. The cancel is raised as an exception whose message is the cancel constant,
            ' so the Catch can recognise it.
            If HMSThresholdForms.ThresholdForm Is Nothing Then
                Dim msg As String = ApKeyConstants.AP_TOOL_CANCELLED
                Dim ex As New ApplicationException(msg)
                Throw ex
            End If

            ' The text box value converts implicitly to Double. Non-numeric input throws here and
            ' is reported by the Catch below.
            Dim noOfCells As Double = HMSThresholdForms.ThresholdForm.txtNumberofCells.Text

            ' make sure analysis environment is set to flow accumulation grid's extent and cell size for all subsequent tasks.
            ' this is also the step where input layers get checked(for spatial overlap)
            Dim outpRasterAnalysisEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
            ' Every later raster operation inherits the extent and cell size of the
            ' flow-accumulation grid set here, so the constant grid below covers exactly that
            ' area.
            outpRasterAnalysisEnv = HMSFunctions.SetNewDefaultEnvironment(accGDS)

            m_mousecursor.SetCursor(2)

            'Custom function adapted from interopbasic..
            ' **Make Constant Grid 
            Dim rRasterMakerOp As ESRI.ArcGIS.GeoAnalyst.IRasterMakerOp
            'Make Constant Grid = rConstantGrid
            Dim rConstantGrid As IGeoDataset
            ' Set RasterMakerOperation class
            rRasterMakerOp = New ESRI.ArcGIS.GeoAnalyst.RasterMakerOpClass
            ' Make the constant value raster
            rConstantGrid = rRasterMakerOp.MakeConstant(noOfCells, True)
            ' Each intermediate raster is added to the map under a fixed name, which lets the user
            ' inspect every stage of the chain.
            ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, _
                                      rConstantGrid, _
                                      "numCellsGeo", _
                                      True, _
                                      True)

            ' **Determine If FlowAccumulation Grid Count > Cell Threshold
            Dim rRasterMathOps As ESRI.ArcGIS.SpatialAnalyst.ILogicalOp
            rRasterMathOps = New ESRI.ArcGIS.SpatialAnalyst.RasterMathOpsClass

            Dim rCondRaster As IGeoDataset
            ' The operand order makes the result 1 where the threshold exceeds the accumulation.
            ' With a threshold of 500, a cell of 300 gives 1 and a cell of 800 gives 0.
            rCondRaster = rRasterMathOps.GreaterThan(rConstantGrid, accGDS)
            ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, _
                                      rCondRaster, _
                                      "condRaster", _
                                      True, _
                                      True)

            ' ** SetNull All Cells Not > Threshold (Only Points 
            ' ** Where Output Cell Value <> 0, So SetNull On 0 Values 
            Dim rRasterCondOp2 As ESRI.ArcGIS.SpatialAnalyst.IConditionalOp
            Dim rAccOnRiver As IGeoDataset
            rRasterCondOp2 = New ESRI.ArcGIS.SpatialAnalyst.RasterConditionalOpClass
            ' SetNull nulls cells where the condition is nonzero and otherwise copies
            ' accumulation. The 300 cell becomes NoData and the 800 cell keeps 800, so only cells
            ' at or above the threshold remain.
            rAccOnRiver = rRasterCondOp2.SetNull(rCondRaster, accGDS)
            ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, _
                                      rAccOnRiver, _
                                      "accOnRiverRaster", _
                                      True, _
                                      True)

            Dim ZonalOp As ESRI.ArcGIS.SpatialAnalyst.IZonalOp
            ZonalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterZonalOpClass
            Dim minAccOnRiver As IGeoDataset
            'Calculate minAccOnRiver using Zon_MIN(AccOnRiver)
            minAccOnRiver = ZonalOp.ZonalStatistics(strmGDS, rAccOnRiver, ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinimum, True)
            ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, _
                                      minAccOnRiver, _
                                      "minAccOnRiverRaster", _
                                      True, _
                                      True)

            ' ** Find Drainage Points
            Dim rDrainagePoint As IGeoDataset
            ' The result is 0 only where a cell's own accumulation equals its link's minimum,
            ' which is the most upstream cell above the threshold on each link.
            rDrainagePoint = rRasterMathOps.NotEqual(minAccOnRiver, accGDS)
            ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, _
                                      rDrainagePoint, _
                                      "drainagePointRaster", _
                                      True, _
                                      True)

            ' ** SetNull All Cells Not Drainage Points
            ' ** Where Output Cell Value <> 0, So SetNull On 0 Values
            Dim rDrainagePointSetNull As IGeoDataset
            ' Keeps the zone minimum only at those zero cells and nulls everything else. Cells
            ' tied at the minimum are all kept, so a link can yield more than one point.
            rDrainagePointSetNull = rRasterCondOp2.SetNull(rDrainagePoint, minAccOnRiver)
            ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, _
                                      rDrainagePointSetNull, _
                                      "drainagePointRasterSetNull", _
                                      True, _
                                      True)

            ' In debug mode the two final rasters are added a second time under capitalised names.
            If ApConfig.apProgMgr.iProgDebug > 0 Then
                Dim iDerived As IRaster = rDrainagePoint
                ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, _
                                          rDrainagePoint, _
                                          "DrainagePoint", _
                                          True, _
                                          True)
                Dim iRasterSetNull As IRaster = rDrainagePointSetNull
                ApConfig.apProgMgr.pUtils.AddRasterLayer(m_app, _
                                          rDrainagePointSetNull, _
                                          "DrainagePointSetNull", _
                                          True, _
                                          True)
            End If

            Return ApKeyConstants.ApSuccess
        Catch ex As Exception
            ' Compares the message text, ignoring case, so a cancel raised above ends silently
            ' while real errors are shown with the command title.
            If StrComp(ex.Message, ApKeyConstants.AP_TOOL_CANCELLED, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, title)
            End If
            Return ApKeyConstants.ApErrorUnknown
        Finally
        End Try
    End Function

End Class
End Namespace
