' Builds a geoprocessing tool that overlays a grid of SHG or HRAP cells on subbasin polygons and
' gives each resulting piece its area in square kilometers and a mean flow length measured from
' its subbasin's minimum flow length. ParameterInfo defines seven parameters and records their
' array positions in index fields. UpdateParameters and Validate adjust those parameters while the
' dialog is open, and Execute reads them back by the same positions. Execute resolves the input
' layers through the map's project manager, settles the grid method and spatial reference, and
' hands the layers to ModclarkWk, which calls ModclarkProcessWp for the working layers before it
' builds, intersects and attributes the grid. ParameterInfo must run before Validate or Execute,
' because only it creates the shared geoprocessing utilities object.
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.HECGeoHMS9
Imports HECGeoHMS9.HMSEnumsHECGeoHMS9.hmsHECGeoHMS9
Imports HECGeoHMS9.HMSConfig
Imports ApFramework9

Namespace HECGeoHMS9
''' <summary>
''' The IGPFunction2 members hold the logic, and the IGPFunction members near the end forward to
''' them. Instance fields carry state between the framework's separate calls: parameter positions,
''' the project manager and node name, and the map objects used while the grid is built.
''' </summary>
Public Class GPGridCellProcessing
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Dim m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Dim m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2

    ''' <summary>
    ''' Holds the parameter definitions that internal validation checks against. Validate fills it
    ''' lazily from ParameterInfo, and UpdateParameters later points it at the live value array it
    ''' receives.
    ''' </summary>
    Dim m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Dim m_metaDataFile As String
    Dim m_helpContextID As Long

    Dim m_ahdName As String
    Dim m_ahProjName As String
    ''' <summary>
    ''' Project manager, configuration node and project name used to look up configured layers.
    ''' ParameterInfo sets these fields, and Execute and UpdateParameters reuse them. Execute resets
    ''' the manager and node but keeps whatever project name ParameterInfo stored.
    ''' </summary>
    Dim m_apProgMgr As ApFramework9.ApProgWorkMgr
    Dim m_configNodeName As String

    ''' <summary>
    ''' Array positions of the tool parameters. ParameterInfo assigns subbasin, flow direction, flow
    ''' length, grid cell intersect, grid cell method, SHG cell size and spatial reference to
    ''' positions 0 through 6, in that order. UpdateParameters and Execute read values only through
    ''' these fields, so reordering the parameters means changing the assignments to match.
    ''' </summary>
    Dim m_subbasinIndex As Integer
    Dim m_rawDEMIndex As Integer
    Dim m_channelIndex As Integer
    Dim m_TR55ZoneIndex As Integer
    Dim m_fdrIndex As Integer
    Dim m_slopeIndex As Integer
    Dim m_rain2YrIndex As Integer
    Dim m_manningsNIndex As Integer
    Dim m_surfaceIndex As Integer
    Dim m_travelTimeGridIndex As Integer
    Dim m_longestFpIndex As Integer

    ''' <summary>
    ''' Created in Execute before ModclarkWk runs. ModclarkProcessWp reads its ProjectID, so this
    ''' object must exist before that method is called.
    ''' </summary>
    Dim m_hmsConfig As HMSConfig
    Dim m_utilsGen As New ApFramework9.ApUtilsGen
    Dim m_hmsFunctions As New HMSFunctions

    Dim ApHydroOP As ESRI.PRIREFEN.ApHydro.ArcHydroOp
    Dim m_flowDirGridIndex As Integer
    Dim m_riverIndex As Integer
    Dim m_spatialReferenceIndex As Integer
    Dim m_subbasinLossMethodIndex As Integer
    Dim m_SHGGridCellSizeIndex As Integer
    Dim m_subbasinBaseflowMethodIndex As Integer

    Dim m_flIndex As Integer
    Dim m_gciIndex As Integer

    Dim m_selectGridCellMethodIndex As Integer
    ''' <summary>
    ''' Execute first stores the chosen method text, "SHG" or "HRAP", here. ModclarkProcessWp then
    ''' replaces it with the tag of the grid cell layer ("SHG_Layer" or "HRAP_Alb"), which
    ''' ModclarkWk uses to fetch that layer from the working layer list.
    ''' </summary>
    Dim m_rainGridName As String
    Dim m_helpTopic As String

    ''' <summary>
    ''' Document, map and application taken from the in-map project manager at the start of
    ''' ModclarkWk. m_map is reassigned partway through that method when the tool switches back to
    ''' the project's own map.
    ''' </summary>
    Dim m_doc As IMxDocument
    Dim m_map As IMap
    Dim m_app As IApplication
    Dim progMgr As ApProgWorkMgr

    Public Sub New()
        MyBase.New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

        m_metaDataFile = "GridCellProcessing_geohms.xml"
        m_helpContextID = 60030018
    End Sub

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "GridCellProcessing"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Grid Cell Processing"
        End Get
    End Property

    ''' <summary>
    ''' Resolves the name through the tool's function factory, using the same string that Name
    ''' returns. The two strings must stay equal for the lookup to find this tool.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factoryName As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New GPFunctionFactoryGeoHMS()
            Return factoryName.GetFunctionName("GridCellProcessing")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

        Return Nothing
    End Function


    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed

        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property


    'Custom Dialog is not being used
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds seven parameters in a fixed order and returns them as an array. It also creates
    ''' m_gpUtilities on first use, which Validate, UpdateParameters and Execute all depend on. If
    ''' any step throws, the error is logged and the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim layerMsg As String = Nothing
            Try

                'Get geoprocessing utilities

                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                End If


                'Define parameters

                Dim parameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3

                ' Outside a map, the HEC-GeoHMS XML configuration in the application path is
                ' loaded, and the node name comes from LoadXml; the project name is not set in
                ' this branch. Inside a map, the map's own manager is used, with the
                ' "GeoHMSConfig" node and a project name read from the map element.
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"

                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)

                End If

                'Get objects for each parameter
                Dim v As IArray
                Dim curLayer As ApLayer
                v = New ESRI.ArcGIS.esriSystem.ArrayClass
                'Subbasin
                parameter = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim gpSub As IGPParameterEdit3
                gpSub = New GPParameterClass


                ' Each layer parameter takes its default from the layer configured under the given
                ' tag. Any message from the lookup goes into layerMsg, which is reused for all
                ' four lookups and not checked afterwards.
                curLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subbasin", layerMsg, True)
                gpSub = ApConfigGP.GetGPParameterFromApLayer("", curLayer, "in_subbasin_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                v.Add(gpSub)
                m_subbasinIndex = 0
                'Flow direction grid
                curLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", layerMsg, True)
                gpSub = ApConfigGP.GetGPParameterFromApLayer("", curLayer, "in_fdr_rasters", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                v.Add(gpSub)
                m_fdrIndex = 1
                'flow length grid
                curLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowLength", layerMsg, True)
                gpSub = ApConfigGP.GetGPParameterFromApLayer("", curLayer, "in_fl_rasters", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                v.Add(gpSub)
                m_flIndex = 2
                'Grid Cell Processing
                curLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GridCellIntersect", layerMsg, True)
                ' The grid cell intersect parameter is declared as an output, unlike the three
                ' layer inputs before it.
                gpSub = ApConfigGP.GetGPParameterFromApLayer("", curLayer, "in_gci_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                v.Add(gpSub)
                m_gciIndex = 3
                ' Method of selecting grid cells 
                Dim domainVals() As String = {"HRAP", "SHG"}
                Dim stringDomain1 As ESRI.ArcGIS.Geodatabase.IGPDomain
                stringDomain1 = ApConfigGP.ReturnStringDomain(domainVals)
                gpSub = ApConfigGP.GetGPParameterStringDomain(stringDomain1, "SHG", "grid_cell_method", "Select Grid Cell Method", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                v.Add(gpSub)
                m_selectGridCellMethodIndex = 4
                ' Method for Cell Size 
                Dim domainVals2() As String = {"10", "20", "50", "100", "200", "500", "1000", "2000", "5000", "10000"}
                Dim stringDomain2 As ESRI.ArcGIS.Geodatabase.IGPDomain
                stringDomain2 = ApConfigGP.ReturnStringDomain(domainVals2)
                gpSub = ApConfigGP.GetGPParameterStringDomain(stringDomain2, "", "shg_gridcell_size", "SHG Grid Cell Size", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                v.Add(gpSub)
                m_SHGGridCellSizeIndex = 5

                'Spatial Reference dataset
                gpSub = ApConfigGP.GetGPParameterSpatialReference(Nothing, "spatial_reference", "Spatial Reference", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                v.Add(gpSub)
                m_spatialReferenceIndex = 6

                Return v

            Catch ex As Exception
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            Finally
                ' Forces a full garbage collection and waits for finalizers each time the property
                ' runs, whether the build succeeded or failed.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    'We want to make any parameter checks here.
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        ' Validation runs in three steps: optional dialog updates, internal validation of the
        ' values against m_parameters, then UpdateMessages on the resulting messages. Any
        ' exception is logged and the function returns Nothing.
        Try
            ' Set the parameters for internal validation 
            If m_parameters Is Nothing Then
                ' On the first call this also runs ParameterInfo's side effects, including
                ' creation of m_gpUtilities, which the InternalValidate call below relies on.
                m_parameters = Me.ParameterInfo

            End If

            ' Update the parameters if called from the dialog.
            '    This typically entails setting parameter values based on the 
            '    values of other parameters The paramvalues are passed By Ref 
            '     and can be updated as part of internal validation.
            If updateValues Then
                ' Runs before internal validation so that enabled states set from the grid cell
                ' method are already in place when the values are checked.
                Me.UpdateParameters(paramvalues, envMgr)

            End If

            ' Perform additional functionality.

            Dim msg As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Update any messages created by internal validation.

            UpdateMessages(paramvalues, envMgr, msg)

            Return msg
        Catch ex As Exception
            ' Reached when any validation step throws. No messages object is returned in that
            ' case.
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try

    End Function

    'This is for dynamic parameter update.  Put code to check values of parameters
    'and update paramvalues if any thing changed.
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        ' For each of the four layer parameters, builds a template ApLayer under that parameter's
        ' configuration tag. When the parameter has a value, it merges the configured layer's
        ' field settings into the parameter. It then enables or disables the cell size and spatial
        ' reference parameters according to the grid cell method.
        Try
            'edit the parameter array
            m_parameters = paramvalues

            'get the list of AhlayerDefinitions for each input parameters


            'get the layers for each grid parameter


            Dim gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim inParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim gpParamEdit As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit2
            Dim gpValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim curLayer As ApLayer
            Dim newLayer As ApLayer

            Dim layerList As ApLayers
            layerList = New ApLayers
            ' Templates are built only to carry a tag name and required fields. The point geometry
            ' and other arguments are the same for every template here, even for the grid layers.
            curLayer = layerList.Create("Subbasin", True, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "", True)

            Dim newfield As ApField
            Dim fields As ApFields
            fields = curLayer.Fields

            ' Marks NAME as a required string field on the subbasin template, so the field
            ' requirement is applied to the subbasin parameter when it is updated below.
            newfield = fields.Create("NAME", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(newfield, newfield.TagName)
            layerList.Add(curLayer, curLayer.TagName)
            gpParam = paramvalues.Element(m_subbasinIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)

            ' Empty parameters are skipped, so nothing is looked up until the user has picked a
            ' layer.
            If Not gpValue.IsEmpty Then

                newLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, curLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(gpParam, curLayer, newLayer)
            End If

            curLayer = layerList.Create("FlowDirGrid", True, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "", True)

            layerList.Add(curLayer, curLayer.TagName)
            gpParam = paramvalues.Element(m_fdrIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            If Not gpValue.IsEmpty Then
                newLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, curLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(gpParam, curLayer, newLayer)
            End If

            curLayer = layerList.Create("FlowLength", True, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "", True)

            layerList.Add(curLayer, curLayer.TagName)
            gpParam = paramvalues.Element(m_flIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            If Not gpValue.IsEmpty Then
                newLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, curLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(gpParam, curLayer, newLayer)
            End If

            curLayer = layerList.Create("GridCellIntersect", True, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "", True)

            layerList.Add(curLayer, curLayer.TagName)
            gpParam = paramvalues.Element(m_gciIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            If Not gpValue.IsEmpty Then
                newLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, curLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(gpParam, curLayer, newLayer)
            End If
            Dim gpValString As String
            Dim Input_Grid_Cell_Size As String
            Dim Selected_Spatial_Reference As String

            gpParam = paramvalues.Element(m_selectGridCellMethodIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            gpValString = gpValue.GetAsText

            gpParam = paramvalues.Element(m_SHGGridCellSizeIndex)

            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            Input_Grid_Cell_Size = gpValue.GetAsText

            ' "HRAP" disables the SHG cell size parameter and "SHG" enables it. Any other text
            ' leaves its enabled state unchanged.
            If gpValString = "HRAP" Then
                gpParamEdit = gpParam
                gpParamEdit.Enabled = False
            End If
            If gpValString = "SHG" Then
                gpParamEdit = gpParam
                gpParamEdit.Enabled = True
            End If

            gpParam = paramvalues.Element(m_spatialReferenceIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            Selected_Spatial_Reference = gpValue.GetAsText

            ' The spatial reference parameter follows the same rule as the cell size parameter, so
            ' both are available only for SHG.
            If gpValString = "HRAP" Then
                gpParamEdit = gpParam
                gpParamEdit.Enabled = False
            End If
            If gpValString = "SHG" Then
                gpParamEdit = gpParam
                gpParamEdit.Enabled = True
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)

        End Try

    End Sub

    'And this routine can check values of parameters and update the error message 
    'accordingly.
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        ' Casts the messages object to a single message and stops if that message is an error.
        ' Neither path changes any message, so the messages produced by internal validation pass
        ' through as they are.
        Try
            Dim Msg As ESRI.ArcGIS.Geodatabase.IGPMessage = Messages

            If Msg.IsError() Then
                Exit Sub
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)

        End Try

    End Sub

    'The Execute routine is the core of the GP Function.  This is where all the execution 
    'code goes.  Input parameters can be manipulated and the end result is one or more output parameters.
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        'Grid Cell processing Tool
        Dim MsgErr As String = Nothing
        ' Reads all seven parameters by their stored positions and resolves the four layers into
        ' ApLayers keyed by tag. It then builds the grid spatial reference and method settings and
        ' runs ModclarkWk. A non-empty status string from ModclarkWk is reported as a message, and
        ' any exception is logged and reported as an error.
        Try

            ' Execute runs only inside ArcMap, with the map's manager that the parameters were
            ' built with.
            If ApConfigGP.ApProgMgrInMap Is Nothing Then  '--meta tool
                MsgBox("This tool can be run from ArcMap only!", , "HEC-GeoHMS")
                Return
            Else
                '--gives path name of the project
                ApHydroOP = New ArcHydroOp
                m_apProgMgr = ApConfigGP.ApProgMgrInMap
                m_configNodeName = "GeoHMSConfig"

            End If

            Dim iProgDebug As Integer = m_apProgMgr.iProgDebug
            ' Pairs each layer tag with its unpacked parameter value.
            ' GetApLayersByGPValueCollection matches the two collections by these tags, so each
            ' tag added to layerList must also be a key here.
            Dim GPValueTable As New Hashtable
            Dim layerList As New ApLayers
            Dim gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim gpValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim newApLayer As ApLayer

            'subbasin theme
            gpParam = paramvalues.Element(m_subbasinIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)

            newApLayer = layerList.Create("Subbasin", True, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "", True)
            layerList.Add(newApLayer, newApLayer.TagName)
            GPValueTable.Add(newApLayer.TagName, gpValue)
            'get flow direction grid layer (grid)
            gpParam = paramvalues.Element(m_fdrIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            newApLayer = layerList.Create("FlowDirGrid", True, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "", True)
            layerList.Add(newApLayer, newApLayer.TagName)
            GPValueTable.Add(newApLayer.TagName, gpValue)

            'get flow length grid layer (grid)
            gpParam = paramvalues.Element(m_flIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            newApLayer = layerList.Create("FlowLength", True, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "", True)
            layerList.Add(newApLayer, newApLayer.TagName)
            GPValueTable.Add(newApLayer.TagName, gpValue)

            'get grid cell intersect layer
            gpParam = paramvalues.Element(m_gciIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            newApLayer = layerList.Create("GridCellIntersect", False, 0, 0, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", 0, 0, "", True)
            layerList.Add(newApLayer, newApLayer.TagName)
            GPValueTable.Add(newApLayer.TagName, gpValue)

            'Grid Cell Process Method
            gpParam = paramvalues.Element(m_selectGridCellMethodIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            Dim GridCellMethod As String
            GridCellMethod = gpValue.GetAsText
            ' Temporary value only; ModclarkProcessWp overwrites this field before ModclarkWk
            ' reads it.
            m_rainGridName = GridCellMethod

            gpParam = paramvalues.Element(m_SHGGridCellSizeIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            Dim Input_Grid_Cell_Size As String
            Input_Grid_Cell_Size = gpValue.GetAsText

            gpParam = paramvalues.Element(m_spatialReferenceIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            Dim Input_Spatial_Reference_Value As String
            Input_Spatial_Reference_Value = gpValue.GetAsText

            'fix the on map layers
            Dim gcLayers As ApLayers
            ' A non-empty MsgErr means at least one input could not be resolved to a layer. The
            ' tool then reports error code 2 and stops before creating any output.
            gcLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, layerList, GPValueTable, MsgErr)
            If MsgErr <> "" Then
                message.AddError(2, MsgErr) '--problem with input themes
                Exit Sub
            End If

            Dim newSR As ISpatialReference = Nothing

            ' The factory is used only when the parameter value is numeric text, which is
            ' converted with CInt and passed as a spatial reference code.
            Dim pSpatialEnv As ISpatialReferenceFactory2 = New SpatialReferenceEnvironment

            ' Taken from the spatial reference parameter value
            Dim gpSR As IGPSpatialReference = TryCast(gpValue, IGPSpatialReference)
            If gpSR IsNot Nothing Then newSR = gpSR.SpatialReference
            ' A value given as a well known ID is created from that ID
            If newSR Is Nothing AndAlso IsNumeric(Input_Spatial_Reference_Value) Then newSR = pSpatialEnv.CreateSpatialReference(CInt(Input_Spatial_Reference_Value))

            ' Shows the kind of coordinate system chosen. If newSR is Nothing or another type, no
            ' box is shown and the run continues.
            If TypeOf newSR Is IProjectedCoordinateSystem Then
                MsgBox("You have a Projected Coordinate System")
            ElseIf TypeOf newSR Is IGeographicCoordinateSystem Then
                MsgBox("You have a Geographic Coordinate System")
            End If

            If MsgErr <> "" Then
                message.AddError(2, MsgErr) '--problem with input themes
                Exit Sub
            End If

            ' The cells are made as the command makes them: the method form, not shown, carries
            ' the method and spatial reference chosen here, and the SHG cell size goes to the
            ' configuration, where the grid is sized from.
            m_hmsConfig = New HMSConfig(Nothing, True, "hms")
            HMSModClarkMethodForms.ModClarkMethodForm = New frmModClarkMethod(newSR)
            HMSModClarkMethodForms.ModClarkMethodForm.optSHG.Checked = (GridCellMethod = "SHG")
            HMSModClarkMethodForms.ModClarkMethodForm.optHRAP.Checked = (GridCellMethod = "HRAP")
            If GridCellMethod = "SHG" Then ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "GridCellProcess", "CellSize", Input_Grid_Cell_Size, "")
            ' Execute reports only a non-empty status. The string "20000" returned after a user
            ' declines to continue is reported as a message, not as an error.
            Dim gcStatus As String = ModclarkWk(gcLayers, DisplayName)
            If gcStatus <> "" Then message.AddMessage(gcStatus)

        Catch ex As Exception
            ' Exceptions rethrown by ModclarkWk end here, where they are logged and added to the
            ' tool messages as error code 2.
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            message.AddError(2, ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Each IGPFunction member below forwards to its IGPFunction2 counterpart, so both interfaces
    ''' give the same results.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return MetadataFile
        End Get
    End Property


    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function


    ''' <summary>
    ''' Builds the grid cell features end to end. It checks subbasin names, copies the subbasins
    ''' into a "GridCell_" dataset, and creates the SHG or HRAP cells. It then intersects those
    ''' cells with the subbasins, fills MOD_AREA and FLOWLENGTH, and drops any field the configured
    ''' intersect layer does not define. On success it returns a status string; if the user
    ''' declines, it returns "20000". On failure it cancels the edit session and rethrows.
    ''' </summary>
    Function ModclarkWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        'determine output directory
        progMgr = ApConfigGP.ApProgMgrInMap
        ' Without an in-map project manager the function exits before its Try block, so the
        ' function returns Nothing and Execute adds no message.
        If Not progMgr Is Nothing Then
            m_app = progMgr.pApp
            m_doc = progMgr.pMxDoc
            m_map = m_doc.FocusMap
        Else
            MsgBox("This tool can be executed from ArcMap only!", , "HEC-GeoHMS")
            Exit Function
        End If
        '------------------------
        Dim cursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim featedit As IGPUtilities2

        '--to edit shapefiles
        Dim pDSet As IDataset
        Dim pFLayer As IFeatureLayer
        Dim GridLayer As IRasterLayer
        Dim pFeatCursor As IFeatureCursor
        Dim pFeat As IFeature

        Dim newApLayer As ApLayer
        Dim error1 As ApError
        Dim gcStatus As String
        Dim gcLayers As ApLayers
        Dim nFeats As Integer
        Dim joinMsg As String
        Dim metersPerUnit, unitFactor As Double

        Try
            'Fix input theme list

            'check for empty NAME field in subbasin feature class
            'check units in grid file
            newApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            '---raster data set
            GridLayer = newApLayer.pLayer
            ' The flow direction raster supplies the unit conversion, the default analysis
            ' environment, and the input for computing flow length when no flow length raster
            ' layer is given.
            Dim Rdataset As IGeoDataset = GridLayer.Raster
            Dim tmpDataset As IGeoDataset

            Dim newApLayer2 As ApLayer
            newApLayer2 = apLayers.GetApLayerByTagName("Subbasin")
            Dim newpFLayer2 As IFeatureLayer = newApLayer2.pLayer
            Dim pfc2 As IFeatureClass = newpFLayer2.FeatureClass
            Dim pFDset2 As IGeoDataset = pfc2
            '------------------
            pFeatCursor = pfc2.Search(Nothing, False)
            Dim pFeat2 As IFeature = pFeatCursor.NextFeature
            Dim ci2 As Integer = pfc2.FindField("NAME")
            While Not pFeat2 Is Nothing
                Dim value As Object = pFeat2.Value(ci2)
                If IsDBNull(value) Then
                    '--Proceed with process??
                    gcStatus = "Null value found for NAME field. You will not be able to export the grid cell parameters."
                    gcStatus = gcStatus & vbLf & "Do you want to proceed?"
                    Dim boxStyle As MsgBoxStyle = CType(MsgBoxStyle.YesNo, MsgBoxStyle)
                    Dim answer As Object = MsgBox(gcStatus, boxStyle, title)
                    If answer = MsgBoxResult.Yes Then
                        Exit While
                    End If
                    ModclarkWk = 20000
                    Exit Function
                End If
                pFeat2 = pFeatCursor.NextFeature
            End While
            If Not pFeatCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            '----grid cell intersect layer
            Dim gciApLayer As ApLayer
            gciApLayer = apLayers.GetApLayerByTagName("GridCellIntersect")
            Dim newpFLayer As IFeatureLayer = gciApLayer.pLayer

            ' Fills metersPerUnit from the flow direction raster. A non-empty result is turned
            ' into an exception, so the run stops before any dataset is created.
            gcStatus = m_hmsFunctions.ReturnMetersPerUnit(Rdataset, m_map, metersPerUnit, unitFactor, False)
            If gcStatus <> "" Then
                Throw New ApplicationException(gcStatus)
            End If


            Dim pFDset As IDataset = pfc2
            Dim pWS As IWorkspace = pFDset.Workspace
            Dim sr As ISpatialReference = pFDset2.SpatialReference
            ' The grid spatial reference comes from the method form built in Execute. It is
            ' switched to high precision before it defines the new feature dataset and supplies
            ' the XY units used for the intersect tolerance.
            Dim gridSR As ISpatialReference = HMSModClarkMethodForms.ModClarkMethodForm.m_sr
            Dim pCP2 As IControlPrecision2
            pCP2 = gridSR
            pCP2.IsHighPrecision = True

            'GetDefaultDatasetName
            Dim fdbname, pFDB As String
            ' The map element name is used as a suffix for the grid cell dataset and map
            ' ("GridCell_" plus this name). It is also used as the name of the dataset and map
            ' that receive the final copy near the end.
            pFDB = ApConfig.apProgMgr.GetElementName(m_doc.FocusMap)
            Dim pFWS As IFeatureWorkspace = pWS
            Dim pFDs As IFeatureDataset
            fdbname = "GridCell_" + pFDB

            ' Reuses an existing grid cell dataset in the subbasin workspace. It creates the
            ' dataset with the grid spatial reference only when none exists.
            pFDs = m_hmsFunctions.OpenFeatureDataset(pFWS, fdbname)

            If pFDs Is Nothing Then
                pFDs = pFWS.CreateFeatureDataset(fdbname, gridSR)
            End If

            Dim pFC3Proj As IFeatureClass
            ' Deletes any earlier "<subbasin>Proj" class so that the copy below can use that name.
            ' The class is then reopened so that pFC3Proj refers to the new copy.
            pFC3Proj = m_hmsFunctions.OpenFeatureClass(pFWS, newApLayer2.Name & "Proj")
            If Not pFC3Proj Is Nothing Then
                pDSet = pFC3Proj
                If pDSet.CanDelete() Then
                    pDSet.Delete()
                End If
            End If
            m_hmsFunctions.CopyFeatureClassWithData2(m_app, pfc2, fdbname, newApLayer2.Name & "Proj", pFWS, 0, Nothing, True)
            'update dataset object
            pFC3Proj = m_hmsFunctions.OpenFeatureClass(pFWS, newApLayer2.Name & "Proj")

            Dim tmp, shpFC As String
            shpFC = "GridCell_" + pFDB
            ' Opens a separate map named after the grid cell dataset, creating it the first time,
            ' so the projected and grid layers are added there instead of to the project's map.
            If Not m_utilsGen.ElementNameExist(m_doc, shpFC) Then
                m_utilsGen.CreateMap(m_doc, shpFC, True, shpFC)
            Else
                Dim gcMap As IMap = m_utilsGen.GetMapByElementName(m_doc, shpFC, False)
                If Not gcMap Is Nothing Then
                    m_doc.ActiveView = CType(gcMap, IActiveView)
                    m_doc.UpdateContents()
                End If
            End If

            ' Gives the grid cell map the same vector storage location as the current map.
            tmp = ApConfig.apProgMgr.GetVectorLocation(ApConfig.configNodeName, m_map.Name)
            ApConfig.apProgMgr.SetVectorLocation(ApConfig.configNodeName, tmp, shpFC)

            'add to active data frame
            Dim newFeatureLayer1 As IFeatureLayer = New FeatureLayer
            'Set basin theme to active data frame

            newFeatureLayer1.FeatureClass = pFC3Proj
            newFeatureLayer1.Name = pFC3Proj.AliasName
            Dim pGDset2 As IGeoDataset = pFC3Proj

            m_hmsFunctions.ExpandLayer(newFeatureLayer1, False)
            m_utilsGen.AddLayer(m_app, newFeatureLayer1)

            Dim apLayersWorkProj As ApLayers
            ' The working layers come from ModclarkProcessWp. When it returns Nothing, this
            ' function exits through Finally and returns Nothing, so no status is reported.
            apLayersWorkProj = ModclarkProcessWp()
            If apLayersWorkProj Is Nothing Then Exit Function


            ' The grid cell layer is fetched by the tag ModclarkProcessWp just stored in
            ' m_rainGridName. Its feature class is replaced by the newly built grid below.
            newApLayer = apLayersWorkProj.GetApLayerByTagName(m_rainGridName)
            Dim fcext As IEnvelope = pGDset2.Extent


            Dim sRef2 As String
            Dim fishOrigin As IPoint
            Dim pFC As IFeatureClass
            ' Both branches cover the extent of the projected subbasins. For SHG, the origin is
            ' computed from their spatial reference and saved to the configuration as
            ' FishnetOriginX and FishnetOriginY before the fishnet is made from it.
            If HMSModClarkMethodForms.ModClarkMethodForm.optSHG.Checked Then
                fishOrigin = m_hmsFunctions.GetProjectedOriginPoint(pGDset2.SpatialReference)
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "GridCellProcess", "FishnetOriginX", fishOrigin.X, "")
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "GridCellProcess", "FishnetOriginY", fishOrigin.Y, "")
                pFC = m_hmsFunctions.ModClarkMakeSHGGrid(fishOrigin, fcext, newApLayer, m_app)
            Else
                pFC = m_hmsFunctions.ModClarkMakeHRAPGrid(fcext, newApLayer, m_app, m_map)

            End If


            ''pFC is grid cell file
            'add file as attribute table

            pFLayer = newApLayer.pLayer
            pFLayer.FeatureClass = pFC

            'intersect grid cells with subbasin
            newApLayer = apLayersWorkProj.GetApLayerByTagName("SubbasinProj")
            newpFLayer = newApLayer.pLayer
            '---Intersect grid cell file with subbasin file
            pDSet = pFC
            pWS = pDSet.Workspace
            '---for intersect
            Dim falseX, falseY, xyUnits As Double
            gridSR.GetFalseOriginAndUnits(falseX, falseY, xyUnits)
            Dim xy As Double
            ''--save as Temp
            Dim pFC4 As IFeatureClass
            ' The overlay tolerance is the XY resolution of the grid spatial reference, the
            ' reciprocal of its XY units value. For example, an XY units value of 10000 gives 0.0001.
            xy = 1.0 / xyUnits
            ' The intersect result is written as a temporary "ProjTmp" class in the grid's
            ' workspace. It is then copied into the grid cell dataset as "<intersect>Proj" and
            ' deleted.
            pFC4 = m_hmsFunctions.IntersectFeatureClasses(newpFLayer, pFLayer, pWS, gciApLayer.Name & "ProjTmp", xy)

            'Final one saved as Proj
            'and now to the gwdb
            m_hmsFunctions.CopyFeatureClassWithData2(m_app, pFC4, fdbname, gciApLayer.Name & "Proj", pFWS, 0, Nothing, True)
            pDSet = pFC4
            If pDSet.CanDelete() Then
                pDSet.Delete()
            End If
            pFC4 = m_hmsFunctions.OpenFeatureClass(pFWS, gciApLayer.Name & "Proj")

            'pFC4 is new grid cell file with subbasin id
            'update with new area quare meter to square kilometer (gridcell and subbasin)
            Dim ifsm As Integer
            Dim pf4 As IFeature
            ' Converts each piece's geometry area to square kilometers by dividing by one million,
            ' treating the area field as square meters. For example, an area of 2,500,000 gives a
            ' MOD_AREA of 2.5.
            pFeatCursor = pFC4.Search(Nothing, False)
            pf4 = pFeatCursor.NextFeature
            ifsm = pFC4.FindField("MOD_AREA")
            Dim aID As Integer = pFC4.FindField(pFC4.AreaField.Name)

            Dim sqrmeter2km2 As Double
            While Not pf4 Is Nothing
                sqrmeter2km2 = CType(pf4.Value(aID), Double)
                pf4.Value(ifsm) = sqrmeter2km2 / 1000000.0
                pf4.Store()
                pf4 = pFeatCursor.NextFeature
            End While
            If Not pFeatCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

            'add to map
            'pFC4 is layer
            'add file as attribute table
            pFLayer = New FeatureLayer
            pFLayer.FeatureClass = pFC4
            'rename the layer
            pFLayer.Name = pFC4.AliasName
            m_utilsGen.AddLayer(m_app, pFLayer)

            ' Switches back to the map named by pFDB, if it exists, before making the final copy.
            ' The copy is then added to that map.
            Me.m_map = m_utilsGen.GetMapByElementName(m_doc, pFDB, False)
            If Not m_map Is Nothing Then
                m_doc.ActiveView = CType(m_map, IActiveView)
                m_doc.UpdateContents()
            End If
            ' The final copy keeps the configured intersect layer name without the "Proj" suffix.
            ' FLOWLENGTH and the field cleanup below apply to this copy, not to the Proj version.
            m_hmsFunctions.CopyFeatureClassWithData2(m_app, pFC4, pFDB, gciApLayer.Name, pFWS, 0, Nothing, True)
            pFC4 = m_hmsFunctions.OpenFeatureClass(pFWS, gciApLayer.Name)
            pFLayer = New FeatureLayer
            pFLayer.FeatureClass = pFC4
            pFLayer.Name = pFC4.AliasName
            m_utilsGen.AddLayer(m_app, pFLayer)
            '---------
            Dim rstar As IRasterAnalysisEnvironment
            ' Sets the default raster analysis environment from the flow direction raster before
            ' the hydrology, math and zonal operators below run.
            rstar = HMSFunctions.SetNewDefaultEnvironment(Rdataset)
            '--for mean flowlength
            Dim hydroOp As IHydrologyOp
            hydroOp = New RasterHydrologyOp
            newApLayer = apLayers.GetApLayerByTagName("FlowLength")
            Dim flgdset As IGeoDataset
            Dim flgrid As IRasterLayer = newApLayer.pLayer
            ' When the FlowLength layer entry has no raster layer, the downstream flow length is
            ' derived from the flow direction raster.
            If flgrid Is Nothing Then
                flgdset = hydroOp.FlowLength(Rdataset, True)
            Else
                flgdset = flgrid.Raster

            End If

            ' When the debug level is above zero, intermediate rasters are added to the map for
            ' inspection and nothing else changes.
            If ApConfig.apProgMgr.iProgDebug > 0 Then
                m_utilsGen.AddRasterLayer(m_app, flgdset, "FlowLength", True, True)
            End If

            Dim rasmathops As IMathOp
            rasmathops = New RasterMathOps
            Dim zonalop As IZonalOp
            zonalop = New RasterZonalOp

            Dim class_desc As IFeatureClassDescriptor
            class_desc = New FeatureClassDescriptor

            ' Subbasin polygons are used as zones by their object IDs, so each subbasin becomes
            ' its own zone for the minimum.
            class_desc.Create(pfc2, Nothing, pfc2.OIDFieldName)
            Dim subbdset As IGeoDataset
            subbdset = class_desc
            Dim MinGridDataSet As IGeoDataset
            MinGridDataSet = zonalop.ZonalStatistics(subbdset, flgdset, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinimum, True)
            If ApConfig.apProgMgr.iProgDebug > 0 Then
                m_utilsGen.AddRasterLayer(m_app, MinGridDataSet, "MinFlowLength", True, True)
            End If

            Dim FlowlengthGridDataSet As IGeoDataset
            ' Subtracting each subbasin's minimum flow length measures every cell from the lowest
            ' point of its own subbasin. For example, a cell at 5400 in a subbasin whose minimum
            ' is 1200 gets 4200.
            FlowlengthGridDataSet = rasmathops.Minus(flgdset, MinGridDataSet)
            If ApConfig.apProgMgr.iProgDebug > 0 Then
                m_utilsGen.AddRasterLayer(m_app, FlowlengthGridDataSet, "SubbasinFlowLength", True, True)
            End If

            Dim cellClassDesc As IFeatureClassDescriptor
            cellClassDesc = New FeatureClassDescriptor

            ' The final grid cell pieces become the zones for averaging, keyed by object ID. The
            ' zonal table is therefore joined back on the OID field against the table's VALUE
            ' field.
            cellClassDesc.Create(pFC4, Nothing, pFC4.OIDFieldName)
            Dim gcdset As IGeoDataset
            gcdset = cellClassDesc


            Dim dispTab As IDisplayTable
            Dim pTable As ITable
            ' The zonal table's MEAN column appears in the joined display table as "<table
            ' name>:MEAN", and the loop below reads it by that qualified name.
            Dim jtable As ITable = m_hmsFunctions.GetZonalTable(zonalop, gcdset, FlowlengthGridDataSet, True, 0)
            Dim mtidx As Integer
            mtidx = pFC4.FindField("FLOWLENGTH")   '--meanflowlength index
            Dim mtdset As IDataset
            mtdset = jtable
            Dim pLayer1 As IGeoFeatureLayer = pFLayer
            ESRI.PRIREFEN.ApHydro.GDBHelper.JoinTableToLayer(pLayer1, jtable, pFC4.OIDFieldName, "VALUE", joinMsg)

            dispTab = pFLayer
            pTable = dispTab.DisplayTable
            cursor = pTable.Search(Nothing, False)
            Dim row1 As IRow = cursor.NextRow
            featedit = New GPUtilitiesClass
            Dim ipf As IFeature
            Dim idxVal As Object
            ' Values are written inside an edit session on the grid cell class. The session is
            ' closed with False on success and with True in the catch block.
            featedit.SetupEditSession(pFC4)
            While Not row1 Is Nothing
                ipf = pFC4.GetFeature(row1.OID)
                idxVal = row1.Value(pTable.FindField(mtdset.BrowseName + ":MEAN"))
                If Not IsDBNull(idxVal) Then
                    'convert to kilometer
                    idxVal = idxVal * metersPerUnit / 1000
                    ipf.Value(mtidx) = idxVal
                    ipf.Store()
                End If
                row1 = cursor.NextRow
            End While
            If Not cursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If
            '--cleanup jointable
            If mtdset.CanDelete Then mtdset.Delete()
            featedit.CleanupEditSession(False)
            ESRI.PRIREFEN.ApHydro.GDBHelper.RemoveAllJoinsLayer(pFLayer, joinMsg)
            Dim iij As Integer
            '--remove all columns not need in cell feature class
            Dim fnts2 As IFields
            ' Iterates over a clone of the field list so that deleting fields from the class does
            ' not shift the names being visited. Each field is looked up by name in the live class
            ' before deletion. Only fields not defined on the configured intersect layer are
            ' removed.
            Dim fntc As IClone = pFC4.Fields
            fnts2 = fntc.Clone
            Dim usiz As Integer = fnts2.FieldCount - 1
            Dim tmpFdName As String
            Dim fd As ApFields
            Dim tField As IField
            fd = gciApLayer.Fields
            For iij = 0 To usiz
                tmpFdName = fnts2.Field(iij).Name
                If fd.GetApFieldByName(tmpFdName) Is Nothing Then
                    tField = pFC4.Fields.Field(pFC4.FindField(tmpFdName))
                    m_hmsFunctions.DeleteField(pFC4, tField)
                End If
            Next

            ' This success text is what Execute reports as a message. Exit Function still runs the
            ' Finally block below.
            ModclarkWk = "Grid cell computation is successfully completed!"
            Exit Function

        Catch ex As Exception

            ' The edit session is cancelled only if it was set up. The return value assigned next
            ' is not seen by Execute, because the exception is rethrown and handled by Execute's
            ' catch.
            If featedit IsNot Nothing Then featedit.CleanupEditSession(True)
            ModclarkWk = 20003
            Throw ex
        Finally
            ' Releases any cursor left open by an early exit or an exception, and refreshes the
            ' active view on every path through the Try block.
            If Not pFeatCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If Not cursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If
            m_doc.ActiveView.Refresh()
        End Try
    End Function

    ''' <summary>
    ''' Builds the layer request for the projected subbasins and the grid cell layer, hands it to
    ''' GetApLayersByWrapper, and returns the ApLayers found. Every failure, and an ApError with
    ''' number 20000, ends with Nothing, which ModclarkWk treats as a reason to stop.
    ''' </summary>
    Private Function ModclarkProcessWp() As ApLayers
        Dim theme1(), theme2(), modFldNames() As String, modAlias As String
        Dim mpmParms, tableName, title, object_Renamed As String
        Dim theme1Param, u1Param, theme2Param, u2Param, ParamType, GridTheme1, GridParam As String
        Dim outThemeParams, optionSht As String, ReturnString As String
        '--set different default values for different grid cell methods????

        Try

            ' Sets the grid cell layer tag from the option chosen in Execute. ModclarkWk later
            ' uses this tag to find the grid cell layer.
            If HMSModClarkMethodForms.ModClarkMethodForm.optHRAP.Checked Then
                m_rainGridName = "HRAP_Alb"
            Else
                m_rainGridName = "SHG_Layer"
            End If

            ' Each parameter string holds two comma-separated entries: the first describes the
            ' projected subbasin layer and the second the grid cell layer. The entries must stay
            ' paired in that order.
            theme1Param = "SubbasinProj," & m_rainGridName
            u1Param = "1,0"
            theme2Param = "0,6"
            u2Param = "0,0"
            mpmParms = "4,4"
            ParamType = "1,1"
            GridTheme1 = "False,False"
            ' Layer names get the project ID appended. With ProjectID "1" and SHG, for example,
            ' they become "SubbasinProj1" and "SHG_Layer1".
            GridParam = "SubbasinProj" & m_hmsConfig.ProjectID & "," & m_rainGridName & m_hmsConfig.ProjectID
            outThemeParams = "Projected Subbasin Layer, Grid Cell Layer"
            modAlias = "SubbasinProj" & m_hmsConfig.ProjectID & "," & m_rainGridName & m_hmsConfig.ProjectID

            tableName = "Grid Cell View"
            object_Renamed = ApConfig.apProgMgr.GetElementName(m_doc.FocusMap)
            ReturnString = "0"

            Dim fieldAlias As Collection
            Dim dataLayerNames() As String
            Dim paraWrapper() As Object = {theme1Param, u1Param, theme2Param, u2Param, mpmParms, ParamType, GridTheme1, GridParam, outThemeParams, modAlias}
            Dim arginfo() As Object
            Dim layers As dCollection
            Dim error1 As ApError

            arginfo = {tableName, ApConfigBasic.getAppPath & ApConfig.helpFileName, m_helpTopic, ReturnString, object_Renamed, ApConfig.configNodeName}

            'self constructed collection
            fieldAlias = New Collection
            ' Each entry starts with a layer tag and a field name, followed by settings passed
            ' unchanged to GetApLayersByWrapper. MOD_AREA and FLOWLENGTH are the fields ModclarkWk
            ' later fills.
            With fieldAlias
                .Add("SubbasinProj,MOD_AREA, 0, 3, 12, 2, 1, MOD_AREA, MOD_AREA, MOD_AREA")
                .Add("SubbasinProj,FLOWLENGTH, 0, 3, 12, 2, 1, FLOWLENGTH, FLOWLENGTH, FLOWLENGTH")
                .Add(m_rainGridName & ",CELL_ID, 0, 1, 8, 0, 1, CELL_ID, CELL_ID, CELL_ID")
                .Add(m_rainGridName & ",CELL_Area, 0, 3, 12, 2, 1," & "CELL_Area, CELL_Area, CELL_Area")
                .Add(m_rainGridName & ",CELL_X, 0, 3, 12, 2, 1," & "CELL_X, CELL_X, CELL_X")
                .Add(m_rainGridName & ",CELL_Y, 0, 3, 12, 2, 1," & "CELL_Y, CELL_Y, CELL_Y")
            End With

            ' The returned collection holds the ApLayers in element 0 and an ApError in element 1
            ' when the lookup fails.
            layers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, paraWrapper, arginfo, fieldAlias)
            '------------
            If layers Is Nothing Then
                ReturnString = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(ReturnString)
            End If

            ModclarkProcessWp = layers.GetValue(0)
            If ModclarkProcessWp Is Nothing Then
                'return apError object
                error1 = layers.GetValue(1)
                If error1 IsNot Nothing Then
                    ReturnString = "Problem with input themes.  Operation cancelled!"
                    ' Error number 20000 is not rethrown, so that case returns Nothing without a
                    ' message box. Other errors are thrown with the error text prefixed.
                    If error1.Number <> 20000 Then
                        ReturnString = error1.toString & " " & ReturnString
                        Throw New ApplicationException(ReturnString)
                    End If
                End If
            Else
                ' An empty ApLayers is treated as a failure, like a missing one.
                If ModclarkProcessWp.Count = 0 Then
                    ReturnString = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(ReturnString)
                End If
            End If
            Return ModclarkProcessWp

        Catch ex As Exception
            ' Every exception in this method ends here with an information box, and the function
            ' returns Nothing.
            MsgBox(ex.Message, MsgBoxStyle.Information, "ModclarkProcessWp")
        End Try

    End Function

End Class
End Namespace
