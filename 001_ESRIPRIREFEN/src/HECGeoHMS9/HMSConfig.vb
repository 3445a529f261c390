' Defines the layer, field, view and configuration names, unit factors and codes shared across the
' GeoHMS commands, and provides shared helpers for map work. The constructor hands the
' configuration file name to the ApConfig base. If the base has not already loaded the file,
' ReadXMLFile finds the framework extension through the application and has it load the file. The
' shared helpers copy symbology from layer files (toggleHMSLegend, setApLayerRenders,
' setLayerRenderer), read raster cell values, join geoprocessing messages, find a layer by its
' table name, parse integers and stamp polygon HydroIDs into DRAINID.
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Security.Cryptography
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Utility

Namespace HECGeoHMS9

    ''' <summary>
    ''' Shared layer and field names and helper routines. The constructor loads GARNEMEXGeoHMS.xml
    ''' from the assembly's folder through the framework extension.
    ''' </summary>
    Public Class HMSConfig
        Inherits ApConfig

        ''' <summary>
        ''' Sentinel that GetRasterValue returns when identifying a cell throws, so callers can test
        ''' a number instead of catching an exception.
        ''' </summary>
        Public Const MISSINGCODE = -9999
        Public Const HMSJunctionID = -1

        Public Const HRAP_CELLSIZE = 4762.5      'length in meters
        Public Const GEOHMSTOOLS_NAME = "GARNEMEX-GeoHMS"
        Public Const GEOHMS_SCEHEMANAME = "GeoHMSSchema.mdb"
        Public Const XML_CONFIG = "GARNEMEXGeoHMS.xml"
        Public Const K_CHMHelpTopicPrefix = "::/GARNEMEX-GeoHMS4.2.htm#"
        Public Const ApFramework9PROGID = "ApFramework9.ApProgWorkMgr"
        ''' <summary>
        ''' Same text as the shared C_HMSCONFIG field further down.
        ''' </summary>
        Public Const HMSCONFIGKEY = "HMSCONFIG"
        Public Const UTILSGENKEY = "UTILSGEN"
        ''' <summary>
        ''' Holds the same text as C_SOURCEFIELD below.
        ''' </summary>
        Public Const SOURCEFIELD = "SOURCEFIELD"
        Public Const DIMENSION = "DIMENSION"
        ''' <summary>
        ''' Meters per mile, so a length in meters divided by it gives miles, e.g. 3218.688 m /
        ''' 1609.344 = 2 mi.
        ''' </summary>
        Public Const METERSINMILE = 1609.344
        Public Const METERSINKM = 1000
        ''' <summary>
        ''' Feet per meter; multiplying meters by it gives feet, e.g. 100 m × 3.280839895 ≈ 328.08
        ''' ft.
        ''' </summary>
        Public Const FEETINMETER = 3.280839895
        ''' <summary>
        ''' Square miles in one square kilometer, e.g. 10 km² × 0.386102159 ≈ 3.861 mi².
        ''' </summary>
        Public Const SQMILEINSQKM = 0.386102159
        Public Const MODCLARK = "GridCell"

        Public Const DSSVUEEXE_NAME = "GARNEMEX-DSSVue.exe"

        'Relationship Parmeter Layer
        Public Const C_PARAMLAYER = "PARAMLAYER"
        Public Const C_PARAMFIELD = "PARAMFIELD"
        Public Const C_SOURCELAYER = "SOURCELAYER"
        Public Const C_SOURCEFIELD = "SOURCEFIELD"
        Public Const C_PRIMARYKEY = "PRIMARYKEY"
        Public Const C_FOREIGNKEY = "FOREIGNKEY"

        ''' <summary>
        ''' Shared backing field, so a ProjectID set through any HMSConfig instance is seen by every
        ''' other instance in the same process.
        ''' </summary>
        Private Shared m_projectID As Long
        Public Enum HMSLinkType
            BasinLink = 1
            ReachLink = 2
        End Enum

        Public Enum HMSNodeType
            BasinNode = 1
            JunctionNode = 2
            PseudoNode = 4
        End Enum

        Public Enum HMSPointType
            Outlet = 0
            Source = 1
            MidPoint = 2
            StartPoint = 3
            StartMidPoint = 4
            Reservoir = 5
            Diversion = 6
            BatchPoint = 15
        End Enum

        'hard-coded names to make sure they are consistent accorss all GeoHMS modules and GeoHMS installed modules and
        'further, due to simplicity, the hardcoded names will be imbedded into the code.
        Public Shared MainProjectViewName As String

        Public Shared ActiveProjectName As String

        Public Const K_DATAMGTMAIN = "DataManagementMainView"
        Public Const K_DATAMGTPROJECT = "DataManagementProjectView"
        'Data Management Sub-View Names
        Public Const K_DATAMGTBASINPROCESSING = "DataManagementBasinProcessing"
        Public Const K_DATAMGTBASINCHARACT = "DataManagementBasinCharacteristics"
        Public Const K_DATAMGTHYDROPARAMS = "DataManagementHydroParameters"
        Public Const K_DATAMGTHMS = "DataManagementHMS"

        'project layer names
        Public Const LN_PROJECTAREA = "ProjectArea"
        Public Const LN_PROJECTPOINT = "ProjectPoint"
        Public Const LN_DEM = "DEM"
        Public Const LN_RAWDEM = "RawDEM"
        Public Const LN_MAINVIEWDEM = "MainViewDEM"
        Public Const LN_HYDRODEM = "HydroDEM"
        Public Const LN_FLOWDIRGRID = "FlowDirGrid"
        Public Const LN_FLOWACCGRID = "FlowAccGrid"
        Public Const LN_STREAMGRID = "StreamGrid"
        Public Const LN_CATCHMENTGRID = "CatchmentGrid"
        Public Const LN_RIVER = "River"
        Public Const LN_Profile = "Line2Profile"
        Public Const LN_ROUTE_MUSK_CUNGE = "Route_MuskingumCunge"
        Public Const LN_BASINHEADER = "BasinHeader"
        Public Const LN_STREAMLINKGRID = "StreamLink"
        Public Const LN_CATCHMENT = "Catchment"
        Public Const LN_ADJOINTCATCHMENT = "AdjointCatchment"
        Public Const LN_SUBBASINPOINT = "SubbasinPoint"
        Public Const LN_SUBBASIN = "Subbasin"
        Public Const LN_DRAINAGEAREA = "DrainageArea"
        Public Const LN_DRAINAGELINE = "DrainageLine"
        Public Const LN_CENTROID = "Centroid"
        ''' <summary>
        ''' This name and LN_LONGESTFLOWPATH differ only in the case of one letter, so a lookup that
        ''' compares with CompareMethod.Text, as ReturnFeatureLayerByDatabaseName does, treats them
        ''' as the same name.
        ''' </summary>
        Public Const LN_LOGESTFLOWPATH = "LongestFlowpath"
        Public Const LN_LONGESTFLOWPATH = "LongestFlowPath"
        Public Const LN_CENTROIDALLOGESTFLOWPATH = "CentroidalLongestFlowPath"
        Public Const LN_TEMPPOLYGRID = "TempPolyGrid"
        Public Const LN_TEMPPOINT = "TempPoint"
        Public Const LN_HISTORYTABLE = "HMSHISTORY"
        Public Const LN_CNGRID = "CNGrid"
        Public Const LN_RAINFALL2YR = "Rainfall2Yr"
        Public Const LN_RAINFALLDESIGN = "RainfallDesign"
        Public Const LN_SLOPE = "Slope"
        Public Const LN_HMSJUNCTION = "HMSJunction"
        Public Const LN_HMSNODE = "HMSNode"
        Public Const LN_HMSLINK = "HMSLink"
        Public Const LN_CNLOOKUP = "CNLookUp"
        Public Const LN_SOILLUPOLY = "SoilLUPoly"
        Public Const LN_STYPE_LUSE_CN = "SoilLUCNGrid"
        Public Const LN_CNSTAT = "CNStat"
        Public Const LN_FLOW_BREAKPOINTS = "FlowBreakPoints"
        Public Const LN_BATCHPOINT = "BatchPoint"
        Public Const LN_OUTLETPOINT = "OutletPoint"
        Public Const LN_FLOWLENGTH = "FlowLength"
        Public Const LN_HRAP = "HRAP_Alb"
        Public Const LN_SHG = "SHG_Layer"
        Public Const LN_GRIDCELLINTERSECT = "GridCellIntersect"
        Public Const LN_SUBBASINPROJ = "SubbasinProj"
        Public Const LN_NEXRAD = "NexradPoly"
        Public Const LN_GAGEPOINT = "GagePoint"
        Public Const LN_GAGEPOLY = "GagePoly"

        'relationship-related layer names
        Public Const LN_INTERSECTPOLY = "IntersectPoly" 'intersected polygon for grid intersection
        Public Const LN_PARAMLAYER = "ParamLayer"       '''' "PARAMETER" layer
        Public Const LN_INTERSECTTO = "IntersectTo"
        Public Const LN_POINT = "Point"

        'field names
        Public Const FN_PRECIPGAGE = "PRECIPGAGE"
        Public Const FN_TOTSTORMPRECIP = "TOTSTORMPRECIP"
        Public Const FN_ISHEAD = "ISHEAD"
        'will be "FROMISHEAD" and "TOISHEAD" in country code table
        Public Const FN_ISDONE = "ISDONE"
        Public Const FN_NAME = "NAME"
        Public Const FN_TYPE = "TYPE"
        'will be "FROMTYPE" and "TOTYPE" in country code table
        Public Const FN_ELEMTYPE = "HYELEMTYPE"
        Public Const FN_DESC = "DESCRIPTION"
        Public Const FN_DESCRIPT = "DESCRIPT"
        Public Const FN_METADATA = "METADATA"
        Public Const FN_HYDROID = "HYDROID"
        Public Const FN_JUNCTIONID = "JUNCTIONID"
        Public Const FN_LINKTYPE = "LINKTYPE"
        Public Const FN_SCHEMAROLE = "SCHEMAROLE"
        Public Const FN_FROMNODEID = "FROMNODEID"
        Public Const FN_TONODEID = "TONODEID"
        Public Const FN_SRCTYPE = "SRCTYPE"
        Public Const FN_FEATUREID = "FEATUREID"
        Public Const FN_CANVASX = "CANVASX"
        Public Const FN_CANVASY = "CANVASY"
        Public Const FN_FROMCANVASX = "FROMCANVASX"
        Public Const FN_FROMCANVASY = "FROMCANVASY"
        Public Const FN_PROJECTID = "PROJECTID"
        Public Const FN_ISREMOVED = "ISREMOVED"
        Public Const FN_ISINTERACTIVE = "ISINTERACTIVE"
        Public Const FN_RIVERLENGTH = "RIVLEN"
        Public Const FN_ENDPOINTS_SLOPE = "SLP"
        'use for SLOPED, SLOPET, CHNSDSLP, BASINSLOPE
        Public Const FN_USELEVATION = "ELEVUP"
        Public Const FN_DSELEVATION = "ELEVDS"
        Public Const FN_ELEVATION = "ELEVATION"
        Public Const FN_ELEVATION10 = "ELEV10"     'use for 85/10 pts for SINUOSITY (originally for estimating mannings n roughness)
        Public Const FN_ELEVATION85 = "ELEV85"     'use for 85/10 pts for SINUOSITY (originally for estimating mannings n roughness)
        Public Const FN_1085POINTS_SLOPE = "SLP1085"
        Public Const FN_GRIDID = "GRIDID"
        Public Const FN_DRAINID = "DRAINID"
        Public Const FN_NEXTDOWNID = "NEXTDOWNID"
        'also as "DRAINID"
        Public Const FN_FROMNODE = "FROM_NODE"
        Public Const FN_TONODE = "TO_NODE"
        'can use "TONODE" in country code table
        Public Const FN_LENGTHDOWN = "LENGTHDOWN"
        Public Const FN_RANK = "RANK"
        Public Const FN_LONGESTFLOWLENGTH = "LONGESTFL"
        Public Const FN_CENTROIDALFLOWLENGTH = "CENTROIDALFL"
        Public Const FN_HYDROIDORG = "HIDORG"
        Public Const FN_HYDROIDNEW = "HIDNEW"
        Public Const FN_STATUS = "STATUS"
        Public Const FN_DATETIME = "DATETIME"
        Public Const FN_CN = "CN"
        'can also be "BASINCN" in country code table
        Public Const FN_BASINCN = "BASINCN"
        'can also be "CN" in country code table
        Public Const FN_SOILCODE = "SOILCODE"
        Public Const FN_LANDUSE_SOIL = "LUSOIL"
        'to replace "landuse_soil"
        Public Const FN_DOWNELEMID = "DOWNELEMID"
        'can also be "NEXTDOWNID" in country code table
        Public Const FN_RAINFALL2YR = "RAIN2YR"
        Public Const FN_BASINSLOPE = "BASINSLOPE"
        'can also be "SLP" in country code table
        Public Const FN_CHANNELSHAPE = "CHNSHAPE"
        Public Const FN_CHANNELSHAPEMUSK = "CHNSHAPEMUSK"
        Public Const FN_CHANNELSHAPEKINE = "CHNSHAPEKINE"
        Public Const FN_CHANNELWIDTH = "CHNWIDTH"
        Public Const FN_CHANNELSLOPE = "CHNSDSLP"
        'can also be "SLP" in country code table
        Public Const FN_CHANNELN = "CHNMANN"
        Public Const FN_BASINLAG = "BASINLAG"
        Public Const FN_LAGMETHOD = "LAGMETHOD"
        Public Const FN_TC = "TC"
        Public Const FN_PCTIMP = "PCTIMP"
        Public Const FN_INITABST = "INITABST"
        Public Const FN_LOSSMET = "LOSSMET"
        Public Const FN_TRANSMET = "TRANSMET"
        Public Const FN_BASEFLOWTYPE = "BASEMET"
        'can also be "BASEFLOWTYPE" in country code table
        Public Const FN_LASTDATE = "LASTDATE"
        Public Const FN_LASTTIME = "LASTTIME"
        Public Const FN_VERSION = "VERSION"
        Public Const FN_ROUTEMET = "ROUTEMET"  'should be ROUTETYPE in country code table
        Public Const FN_LANDUSE = "LANDUSE"
        Public Const FN_PCTA = "PCTA"
        Public Const FN_PCTB = "PCTB"
        Public Const FN_PCTC = "PCTC"
        Public Const FN_PCTD = "PCTD"
        Public Const FN_A = "A"
        Public Const FN_B = "B"
        Public Const FN_C = "C"
        Public Const FN_D = "D"
        Public Const FN_VALUE = "LUVALUE"           '''' to replace value for country code table
        Public Const FN_CUM_AREA = "CUMAREA"
        Public Const FN_PCT_AREA = "PCTAREA"
        Public Const FN_SHEET_SLOPE = "SHSLPFPF"
        Public Const FN_CONSHEET_SLOPE = "CONSHSLPFPF"
        Public Const FN_CHANNEL_SLOPE = "CHSLPFPF"

        Public Const FN_SHEET_LENGTH = "SHLENGTHFT"
        Public Const FN_CONSHEET_LENGTH = "CONSHLENGTHFT"
        Public Const FN_CHANNEL_LENGTH = "CHLENGTHFT"
        Public Const FN_BATCHDONE = "BATCHDONE"
        Public Const FN_SNAPON = "SNAPON"
        Public Const FN_DEF_TRANS = "DEFTRANSMET"
        Public Const FN_DEF_LOSS = "DEFLOSSMET"
        Public Const FN_DEF_BASEFLOW = "DEFBFLOWTYPE"
        Public Const FN_DEF_ROUTE = "DEFROUTEMET"
        Public Const FN_PROJ_UNIT = "PROJUNIT"
        Public Const FN_CELLX = "CELL_X"
        Public Const FN_CELLY = "CELL_Y"
        Public Const FN_HRAPX = "HRAP_X"
        Public Const FN_HRAPY = "HRAP_Y"
        Public Const FN_CELLID = "CELL_ID"
        Public Const FN_CELLAREA = "CELL_Area"   '''' in square kilometer
        Public Const FN_WSHSHGID = "WSHSHGID"
        Public Const FN_MODAREA = "MOD_AREA"
        Public Const FN_FLOWLENGTH = "FLOWLENGTH"
        Public Const FN_GRIDVALUE = "VALUE"
        Public Const FN_GRIDMEAN = "MEAN"

        Public Const FN_KEYFROM = "KEYFROM"
        Public Const FN_KEYTO = "KEYTO"
        Public Const FN_PCTFROM = "PCTFROM"
        Public Const FN_PCTTO = "PCTTO"

        'point field names
        Public Const FN_LATDMS = "LATDMS"
        Public Const FN_LONGDMS = "LONGDMS"
        Public Const FN_GAGETYPE = "GAGETYPE"

        Public Const MSG_Cancel = "Operation cancelled by the user!"

        'temp file name
        Public Const TMPNAME_LINE = "xxriv"
        Public Const TMPNAME_POLY = "xxply"
        Public Const TMPNAME_POINT = "xxpnt"

        ' GeoHMS May 2010 version
        Public Const C_Threshold = "Threshold"

        ''' <summary>
        ''' Shared, so every HMSConfig instance sees the same form reference.
        ''' </summary>
        Public Shared FRM_HMSELEMENTLIST As frmHMSElementList

        Public Const UniqueIDMgrName = "ApUniqueIDMgrExt.UniqueIDMgr"

        ''' <summary>
        ''' These are shared fields rather than constants, so unlike the Const names above they can
        ''' be reassigned at run time, and any change is seen by every user of the class.
        ''' </summary>
        Public Shared C_HydroConfigNodeName As String = "HydroConfig"
        Public Shared C_FrameworkConfigNodeName As String = "FrameworkConfig"
        Public Shared C_WATERSHED As String = "WATERSHED"
        Public Shared C_RIVERLINE As String = "RIVERLINE"
        Public Shared C_APPLICATION As String = "APPLICATION"
        Public Shared C_MAP As String = "MAP"
        Public Shared C_MSG As String = "MSG"
        Public Shared C_APPROGMGR As String = "ApProgworkMgr"
        Public Shared C_HMSCONFIG As String = "HMSCONFIG"
        Public Shared C_NAME As String = "NAME"
        Public Shared C_DESC As String = "DESC"
        Public Shared C_DIVERSION As String = "Diversion"
        Public Shared C_RESERVOIR As String = "Reservoir"
        Public Shared C_SINK As String = "Sink"
        Public Shared C_SOURCE As String = "Source"
        Public Shared C_JUNCTION As String = "Junction"
        Public Shared C_SUBBASIN As String = "Subbasin"
        Public Shared C_BOTTOMPOINTS As Object = "BottomPoints"
        Public Shared C_TOPPOINTS As Object = "TopPoints"

        ''' <summary>
        ''' Passes XML_CONFIG and the logging options to ApConfig, then keeps App so ReadXMLFile can
        ''' search its extensions. ReadXMLFile runs only while m_xmlLoaded is False, and its result
        ''' becomes m_xmlLoaded, which XMLFileRead reports.
        ''' </summary>
        Public Sub New(Optional App As IApplication = Nothing, _
            Optional bCreateLog As Boolean = True, Optional LogFileHd As String = "hms")

            MyBase.New(App, XML_CONFIG, bCreateLog, LogFileHd)

            ' With no App the field keeps whatever value the base constructor set. ReadXMLFile
            ' then calls FindExtensionByCLSID on it, and any exception is caught and shown by its
            ' own handler.
            If Not App Is Nothing Then m_App = App

            If Not m_xmlLoaded Then
                m_xmlLoaded = ReadXMLFile()
            End If

        End Sub

        Public ReadOnly Property XMLFileRead() As Boolean
            Get
                Return m_xmlLoaded
            End Get
        End Property

        ''' <summary>
        ''' Category under which the commands register; MuskingumCunge.OnCreate also prefixes its
        ''' command name with it.
        ''' </summary>
        Public ReadOnly Property ToolsCategory() As String
            Get
                ToolsCategory = GEOHMSTOOLS_NAME
            End Get
        End Property

        Public Property ProjectID() As Long
            Get
                ProjectID = m_projectID
            End Get
            Set(ByVal Value As Long)
                m_projectID = Value
            End Set
        End Property

        ''' <summary>
        ''' Exceptions are shown through ShowMsg, and the function then returns its default of
        ''' False, so the constructor records the file as not loaded.
        ''' </summary>
        Private Function ReadXMLFile() As Boolean

            Try
                If Not m_xmlLoaded Then   'only need to read once
                    ReadXMLFile = False

                    Dim strPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location

                    ' Cuts the assembly path after its last backslash and keeps the separator,
                    ' e.g. C:\Tools\HECGeoHMS9.dll becomes C:\Tools\, so a file name can be
                    ' appended directly.
                    strPath = Left(strPath, InStrRev(strPath, "\"))

                    Dim appUid As New UID
                    appUid.Value = ApFramework9PROGID

                    ' The extension is looked up by the ProgID held in the UID. A result of
                    ' Nothing skips the whole load below.
                    m_ApProgMgr = m_App.FindExtensionByCLSID(appUid)

                    m_AppPath = strPath

                    If Not m_ApProgMgr Is Nothing Then
                        Dim strConfigFileName As String = m_AppPath & XML_CONFIG
                        m_ConfigNodeName = m_ApProgMgr.LoadXml(strConfigFileName)
                        ' The help file name is resolved from the node that LoadXml has just
                        ' returned, so this call must follow it.
                        m_HelpFileName = m_ApProgMgr.GetHelpFileName(m_ConfigNodeName)

                        ' Loading counts as successful only when LoadXml returns a non-empty node
                        ' name. If the framework extension is not found, the result stays False and
                        ' no configuration is read.
                        ReadXMLFile = Not (m_ConfigNodeName = "")
                    End If

                    'editor environment
                    appUid.Value = "esriEditor.Editor"
                    ' The same UID object is reused with a new value. The editor lookup runs
                    ' whether or not the framework extension was found.
                    m_editor = m_App.FindExtensionByCLSID(appUid)
                End If

            Catch ex As Exception
                ShowMsg("ReadXMLFile: " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
            End Try

        End Function

        ''' <summary>
        ''' Switches the HMSNode and HMSLink layers between HMS symbology and the usual symbology of
        ''' all layers in cApLayers. With bUseHMSRenderer, each of the two layers takes the renderer
        ''' from a file named after its tag, e.g. tag HMSNode gives HMSNode_HMS.lyr in the
        ''' application's layer-file folder. Otherwise setApLayerRenders reapplies each layer's own
        ''' layer file. The function returns False if any step throws.
        ''' </summary>
        Public Shared Function toggleHMSLegend(ByVal cApLayers As ApFramework9.ApLayers, ByVal bUseHMSRenderer As Boolean, _
            Optional ByVal bRefresh As Boolean = True) As Boolean

            Dim pLinkApLayer, pNodeApLayer As ApFramework9.ApLayer
            Dim bResult As Boolean
            Dim lStartTicks As Long = DateTime.Now.Ticks
            bResult = True
            Dim pLinkLayer, pNodeLayer As IFeatureLayer
            Dim sLyrFile As String

            Try
                pNodeApLayer = cApLayers.GetApLayerByTagName(LN_HMSNODE)
                pLinkApLayer = cApLayers.GetApLayerByTagName(LN_HMSLINK)
                pNodeLayer = pNodeApLayer.pLayer
                pLinkLayer = pLinkApLayer.pLayer

                If bUseHMSRenderer Then
                    sLyrFile = getAppPath() & lyrFilePathWBS & pNodeApLayer.TagName & "_HMS.lyr"
                    setLayerRenderer(pNodeLayer, sLyrFile, Nothing, "")
                    sLyrFile = getAppPath() & lyrFilePathWBS & pLinkApLayer.TagName & "_HMS.lyr"
                    setLayerRenderer(pLinkLayer, sLyrFile, Nothing, "")
                Else
                    setApLayerRenders(cApLayers, "", "")
                End If

                ' Both refresh arguments follow bRefresh.
                refreshMap(bRefresh, bRefresh)
                bResult = True
            Catch ex As Exception
                ' An exception whose message is exactly 20000 is not shown but still yields False;
                ' MuskingumCunge.OnClick silences the same message.
                If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                    MsgBox("HMSConfig.ToggleHMSLegend, " & ex.ToString)
                End If
                bResult = False
            Finally
                ' Elapsed time since lStartTicks is logged only when bit 1 of the framework's
                ' debug flag is set.
                If (apProgMgr.iProgDebug And 1) = 1 Then
                    write2Log("HMSLegend completed. ", True, lStartTicks, True)
                End If
                cApLayers = Nothing
            End Try

            Return bResult

        End Function

        ''' <summary>
        ''' Gives each layer its layer-file symbology by trying six file names in order: Alias, Name
        ''' and TagName in layerFilesPath, then the same three in the default folder. For a layer
        ''' with Alias Rivers and Name River, Rivers in the custom folder wins over River in the
        ''' default one. If none exists, the last candidate is still passed on so that
        ''' setLayerRenderer can retry it under alternatePath. Any exception ends the loop silently,
        ''' and the remaining layers stay unchanged.
        ''' </summary>
        Public Shared Sub setApLayerRenders(ByVal apLayers As ApFramework9.ApLayers, Optional ByVal layerFilesPath As String = "", _
            Optional ByVal alternatePath As String = "")

            Dim pApLayer As ApFramework9.ApLayer
            Dim bDirCreated As Boolean
            Dim strDefaultPath, strLyrFile As String

            Try
                strDefaultPath = getAppPath() & lyrFilePathWBS

                If layerFilesPath = "" Then
                    layerFilesPath = strDefaultPath
                ElseIf Not dirExist(layerFilesPath) Then
                    layerFilesPath = getAppPath() & lyrFilePathWBS
                    makeSureDirExist(layerFilesPath, bDirCreated)
                End If

                For Each pApLayer In apLayers
                    ' Entries whose pLayer is Nothing are skipped entirely.
                    If pApLayer.pLayer IsNot Nothing Then
                        strLyrFile = layerFilesPath & pApLayer.Alias & lyrFileExt
                        If Not fileExist(strLyrFile) Then
                            strLyrFile = layerFilesPath & pApLayer.Name & lyrFileExt
                            If Not fileExist(strLyrFile) Then
                                strLyrFile = layerFilesPath & pApLayer.TagName & lyrFileExt
                                If Not fileExist(strLyrFile) Then
                                    strLyrFile = strDefaultPath & pApLayer.Alias & lyrFileExt
                                    If Not fileExist(strLyrFile) Then
                                        strLyrFile = strDefaultPath & pApLayer.Name & lyrFileExt
                                        If Not fileExist(strLyrFile) Then
                                            strLyrFile = strDefaultPath & pApLayer.TagName & lyrFileExt
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        setLayerRenderer(pApLayer.pLayer, strLyrFile, Nothing, alternatePath)
                    End If
                Next
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Copies symbology from a layer file onto pLayerIn: the renderer, the first label class's
        ''' where clause, expression and symbol, the display field, and whether labels are shown.
        ''' Passing layerFile uses an already opened file. Otherwise fullFileName is opened, falling
        ''' back to the same file name inside alternatePath. Returns False when no file is found or
        ''' a copy step throws, and errors go to the log rather than to a message box.
        ''' </summary>
        Public Shared Function setLayerRenderer(ByVal pLayerIn As ILayer, ByVal fullFileName As String, _
            Optional ByVal layerFile As IGxLayer = Nothing, Optional ByVal alternatePath As String = "") As Boolean

            Dim pSourceLayer As IGeoFeatureLayer = Nothing
            Dim strPath As String = Nothing
            Dim bFileExists, bResult As Boolean
            Dim iFieldCount As Integer
            Dim pTargetAnnoProps As IAnnotateLayerProperties
            Dim pTargetAnnoColl As IAnnotateLayerPropertiesCollection
            Dim pSourceAnnoProps As IAnnotateLayerProperties
            Dim pSourceAnnoColl As IAnnotateLayerPropertiesCollection
            Dim pRenderer As IFeatureRenderer
            Dim pTargetLayer As IGeoFeatureLayer
            Dim pGxFile As IGxFile
            Dim pSourceLabelProps, pTargetLabelProps As ILabelEngineLayerProperties
            Dim pUVRenderer As IUniqueValueRenderer
            Dim strFileName As String

            Try
                If layerFile Is Nothing Then
                    bFileExists = fileExist(fullFileName)
                    If Not bFileExists AndAlso dirExist(alternatePath) Then
                        ' Adds a trailing backslash only when it is absent, so E:\lyr and E:\lyr\
                        ' both become E:\lyr\ before the file name is appended.
                        alternatePath = CStr(IIf(Right(alternatePath, 1) = "\", alternatePath, alternatePath & "\"))
                        strFileName = getFileName(fullFileName, strPath, "", "")
                        bFileExists = fileExist(alternatePath & strFileName)
                        ' fullFileName is replaced even when the alternate file is absent;
                        ' bFileExists then stays False and nothing is opened.
                        fullFileName = alternatePath & strFileName
                    End If

                    If bFileExists Then
                        layerFile = New GxLayer
                        pGxFile = layerFile
                        pGxFile.Path = fullFileName
                    End If
                End If

                If layerFile IsNot Nothing Then
                    Try
                        If TypeOf pLayerIn Is FeatureLayer Then
                            pTargetLayer = pLayerIn
                            pSourceLayer = layerFile.Layer
                            ' A target whose Valid is False receives nothing, yet the result is
                            ' still True.
                            If pTargetLayer.Valid Then
                                pRenderer = pSourceLayer.Renderer
                                ' A unique value renderer is copied only if the target's feature
                                ' class has the renderer's last value field. For example, a
                                ' renderer keyed on TYPE is skipped for a class without TYPE, so
                                ' the target keeps its own renderer while its labels are still
                                ' copied.
                                If TypeOf pRenderer Is UniqueValueRenderer Then
                                    pUVRenderer = pRenderer
                                    iFieldCount = pUVRenderer.FieldCount
                                    If iFieldCount > 0 Then
                                        If pTargetLayer.FeatureClass.FindField(pUVRenderer.Field(iFieldCount - 1)) >= 0 Then
                                            pTargetLayer.Renderer = pSourceLayer.Renderer
                                        End If
                                    End If
                                Else
                                    pTargetLayer.Renderer = pSourceLayer.Renderer
                                End If

                                pSourceAnnoColl = pSourceLayer.AnnotationProperties
                                pTargetAnnoColl = pTargetLayer.AnnotationProperties
                                ' Only annotation class 0 of each layer is read. The target's
                                ' class is renamed Default and takes the source's where clause.
                                pSourceAnnoColl.QueryItem(0, pSourceAnnoProps, Nothing, Nothing)
                                pTargetAnnoColl.QueryItem(0, pTargetAnnoProps, Nothing, Nothing)
                                pTargetAnnoProps.Class = "Default"
                                pTargetAnnoProps.WhereClause = pSourceAnnoProps.WhereClause
                                ' The annotation properties are cast to label engine properties to
                                ' reach Expression and Symbol.
                                pSourceLabelProps = pSourceAnnoProps
                                pTargetLabelProps = pTargetAnnoProps
                                pTargetLabelProps.Expression = pSourceLabelProps.Expression
                                pTargetLabelProps.Symbol = pSourceLabelProps.Symbol
                                pTargetLayer.DisplayField = pSourceLayer.DisplayField
                                pTargetLayer.DisplayAnnotation = pSourceLayer.DisplayAnnotation
                            End If
                        Else
                            pSourceLayer.Renderer = pSourceLayer.Renderer
                        End If
                        bResult = True
                    Catch ex As Exception
                        write2Log("ApConfig.setLayerRenderer: " & ex.ToString, False, -1, True)
                        bResult = False
                    End Try
                End If

            Catch ex As Exception
                write2Log("ApConfig.setLayerRenderer: " & ex.ToString, False, -1, True)
                bResult = False
            End Try

            Return bResult

        End Function

        ''' <summary>
        ''' Reads the cell value under pPoint by running Identify on the raster layer and parsing
        ''' the MapTip text of the first result. A NoData cell, or an Identify call that returns no
        ''' array, leaves the result at 0. An exception, such as MapTip text that is not a number,
        ''' returns MISSINGCODE.
        ''' </summary>
        Public Shared Function GetRasterValue(ByVal pRasterLayer As IRasterLayer, ByVal pPoint As IPoint) As Double

            Dim dValue As Double
            Dim pIdArray As IArray = Nothing
            Dim pRasterIdObj As IRasterIdentifyObj = Nothing
            Dim lStartTicks As Long = DateTime.Now.Ticks
            Dim pIdentify As IIdentify

            Try
                pIdentify = pRasterLayer
                pIdArray = pIdentify.Identify(pPoint)
                If pIdArray IsNot Nothing Then
                    pRasterIdObj = pIdArray.Element(0)
                    If pRasterIdObj.MapTip <> "NoData" Then
                        dValue = CDbl(pRasterIdObj.MapTip)
                    End If
                End If
            Catch ex As Exception
                dValue = MISSINGCODE
            Finally
                ' The COM objects from Identify are released here on both the success and the
                ' error path instead of waiting for garbage collection.
                If pRasterIdObj IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterIdObj)
                    pRasterIdObj = Nothing
                End If
                If pIdArray IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pIdArray)
                    pIdArray = Nothing
                End If
            End Try

            Return dValue

        End Function

        ''' <summary>
        ''' Joins every geoprocessing message, each preceded by a line break, so messages m1 and m2
        ''' give CrLf m1 CrLf m2. With no messages the result is Nothing.
        ''' </summary>
        Public Shared Function ReturnGPMessages(ByVal gpResult As IGeoProcessorResult) As String

            Dim i As Long
            Dim strMessages As String = Nothing

            For i = 0 To gpResult.MessageCount - 1
                strMessages = strMessages & vbCrLf & gpResult.GetMessage(CInt(i))
            Next

            Return strMessages

        End Function

        ''' <summary>
        ''' Finds the single feature layer whose feature class alias, taken after its last dot,
        ''' equals sLayerDatabaseName ignoring case; for example, an alias db.owner.river matches
        ''' River. Top-level layers and the direct children of top-level group layers are searched,
        ''' but deeper nesting is not. The result is Nothing when no layer matches, more than one
        ''' matches, or an error occurs.
        ''' </summary>
        Public Shared Function ReturnFeatureLayerByDatabaseName(ByVal map As IMap, ByVal sLayerDatabaseName As String) As IFeatureLayer

            Dim iFoundCount As Integer
            Dim pFoundLayer As IFeatureLayer = Nothing

            Dim iLastIndex As Integer
            Dim pCompositeLayer As ICompositeLayer
            Dim pFeatureClass As IFeatureClass
            Dim pFeatureLayer As IFeatureLayer
            Dim pGroupLayer As IGroupLayer
            Dim i, j As Integer
            Dim pLayer As ILayer
            Dim strParts() As String

            Try
                For i = 0 To map.LayerCount - 1
                    pLayer = map.Layer(i)

                    If TypeOf pLayer Is IGroupLayer Then
                        pGroupLayer = pLayer
                        pCompositeLayer = pGroupLayer
                        For j = 0 To pCompositeLayer.Count - 1
                            If TypeOf pCompositeLayer.Layer(j) Is IFeatureLayer Then
                                pFeatureLayer = pCompositeLayer.Layer(j)
                                pFeatureClass = pFeatureLayer.FeatureClass
                                If pFeatureClass IsNot Nothing Then
                                    strParts = pFeatureClass.AliasName.Split("."c)
                                    ' GetLength(0) - 1 picks the last part, so an alias without
                                    ' dots is compared whole.
                                    iLastIndex = strParts.GetLength(0) - 1
                                    If StrComp(strParts(iLastIndex), sLayerDatabaseName, CompareMethod.Text) = 0 Then
                                        pFoundLayer = pFeatureLayer
                                        iFoundCount = iFoundCount + 1
                                    End If
                                End If
                            End If
                        Next
                    End If

                    If TypeOf pLayer Is IFeatureLayer Then
                        pFeatureLayer = pLayer
                        pFeatureClass = pFeatureLayer.FeatureClass
                        If pFeatureClass IsNot Nothing Then
                            strParts = pFeatureClass.AliasName.Split("."c)
                            iLastIndex = strParts.GetLength(0) - 1
                            If StrComp(strParts(iLastIndex), sLayerDatabaseName, CompareMethod.Text) = 0 Then
                                pFoundLayer = pFeatureLayer
                                iFoundCount = iFoundCount + 1
                            End If
                        End If
                    End If
                Next

                ' Counting every match instead of stopping at the first lets an ambiguous name
                ' return Nothing rather than whichever layer came last.
                If iFoundCount > 1 Then
                    pFoundLayer = Nothing
                End If
            Catch ex As Exception
                pFoundLayer = Nothing
            End Try

            Return pFoundLayer

        End Function

        ''' <summary>
        ''' Keeps the entries that parse as Integer, in their original order; {"3", "x", "7"} gives
        ''' 3 and 7. The list is created before the loop, so a Nothing array is caught and logged
        ''' and an empty list comes back.
        ''' </summary>
        Public Shared Function Array2IntList(ByVal arrVal As String()) As List(Of Integer)

            Dim iValue As Integer
            Dim lstValues As List(Of Integer) = Nothing
            Dim strValue As String

            Try
                lstValues = New List(Of Integer)
                For Each strValue In arrVal
                    If Integer.TryParse(strValue, iValue) Then
                        lstValues.Add(iValue)
                    End If
                Next
            Catch ex As Exception
                write2Log("Array2IntList, -738 " & ex.ToString, False, -1, True)
            End Try

            Return lstValues

        End Function

        ''' <summary>
        ''' Writes each polygon's HYDROID into the DRAINID field of the fcTarget features it
        ''' overlaps, taking one polygon from lFeatures at a time. A line target is assigned only by
        ''' a polygon that contains or touches its midpoint, so a river crossing two catchments
        ''' takes the one around its middle. Other shapes take the HydroID of every intersecting
        ''' polygon, so a later polygon in the list overwrites an earlier one. Returns 0 without
        ''' changes when DRAINID is absent, and on an error logs and returns the count so far made
        ''' negative, e.g. -5 after five line stores.
        ''' </summary>
        Public Shared Function UpdateDrainIDField(ByVal fcTarget As IFeatureClass, ByVal lFeatures As List(Of IFeature)) As Integer

            Dim pCursor As IFeatureCursor = Nothing
            Dim bIsLine As Boolean
            Dim iUpdated As Integer = 0

            ' The shape test runs outside the Try, so a Nothing fcTarget throws to the caller
            ' instead of being logged.
            If fcTarget.ShapeType = esriGeometryType.esriGeometryLine OrElse fcTarget.ShapeType = esriGeometryType.esriGeometryPolyline Then
                bIsLine = True
            Else
                bIsLine = False
            End If

            Try
                Dim iDrainIDIndex, iHydroID As Integer
                Dim pFeature, pPolyFeature As IFeature
                Dim pLine As IPolyline
                Dim pMidPoint As IPoint
                Dim pPolygon As IPolygon
                Dim pFilter As ISpatialFilter
                Dim pRelOp As IRelationalOperator

                Try
                    iDrainIDIndex = fcTarget.Fields.FindField(FN_DRAINID)
                    If iDrainIDIndex >= 0 Then
                        For Each pPolyFeature In lFeatures
                            pPolygon = pPolyFeature.ShapeCopy
                            ' Empty polygons are skipped without querying the target.
                            If Not pPolygon.IsEmpty Then
                                iHydroID = CInt(apUtilsGen.GetValue(pPolyFeature, FN_HYDROID))

                                pFilter = New SpatialFilter
                                pFilter.Geometry = pPolygon
                                pFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                pFilter.GeometryField = fcTarget.ShapeFieldName
                                pRelOp = pPolygon

                                Try
                                    ' False asks for a non-recycling cursor, so each returned
                                    ' feature is its own object that can be edited and stored.
                                    pCursor = fcTarget.Search(pFilter, False)
                                    pFeature = pCursor.NextFeature
                                    Do While pFeature IsNot Nothing
                                        If bIsLine Then
                                            pLine = pFeature.ShapeCopy
                                            If pLine IsNot Nothing AndAlso Not pLine.IsEmpty Then
                                                pMidPoint = New ESRI.ArcGIS.Geometry.Point
                                                ' A ratio of 0.5, with the asRatio argument True,
                                                ' takes the point halfway along the line's length.
                                                pLine.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pMidPoint)
                                                ' Not Disjoint means the midpoint lies inside the
                                                ' polygon or on its boundary.
                                                If Not pRelOp.Disjoint(pMidPoint) Then
                                                    pFeature.Value(iDrainIDIndex) = iHydroID
                                                    pFeature.Store()
                                                    iUpdated = iUpdated + 1
                                                End If
                                            End If
                                        Else
                                            pFeature.Value(iDrainIDIndex) = iHydroID
                                            pFeature.Store()
                                        End If
                                        pFeature = pCursor.NextFeature
                                    Loop
                                Catch ex As Exception
                                    ' Rethrown so the outer handler logs it and negates the count;
                                    ' the Finally releases this cursor first.
                                    Throw
                                Finally
                                    If pCursor IsNot Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                        pCursor = Nothing
                                    End If
                                End Try
                            End If
                        Next
                    End If
                Catch ex As Exception
                    write2Log("UpdateDrainIDField,-810 " & ex.ToString, False, -1, True)
                    ' Negating keeps the number of stores already made while signalling failure,
                    ' so five stores followed by an error give -5.
                    iUpdated = -1 * iUpdated
                End Try
            Finally
                If pCursor IsNot Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
            End Try

            Return iUpdated

        End Function

    End Class

End Namespace
