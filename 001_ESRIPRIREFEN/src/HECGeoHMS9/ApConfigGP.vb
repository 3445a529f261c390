' Central name table and parameter factory for the geoprocessing side of the configuration, as a
' partial class extending ApConfig. Its constants hold the exact strings the tools exchange:
' attribute column names, layer and table names, internal and display names for each tool,
' configuration file names, registry key paths, environment variable names and tool categories.
' Shared fields hold one copy of state per process, and the GeoProcessor property creates one
' geoprocessor on first read and reuses it afterwards. The three builder methods turn a layer
' description or a numeric range into an IGPParameterEdit, and each returns Nothing instead of
' raising when construction fails.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports MSXML2
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

Namespace HECGeoHMS9
Partial Public Class ApConfigGP
    Inherits ApConfig

#Region "Constants -Feature/table/" '******************************************************************************************
    'Field Names

    Public Const FN_HYDROID As String = "HYDROID"
    ''' <summary>
    ''' Each FN_ constant holds a literal attribute column name, always in upper case. The
    ''' identifier and its value do not always match, so compare against the string value and not
    ''' the constant's name.
    ''' </summary>
    Public Const FN_NEXTDOWNID As String = "NEXTDOWNID"
    Public Const FN_FROMNODE As String = "FROMNODE"
    Public Const FN_TONODE As String = "TONODE"
    Public Const FN_DRAINID As String = "DRAINID"
    Public Const FN_GRIDID As String = "GRIDID"
    Public Const FN_FROMELEV As String = "FROMELEV"
    Public Const FN_TOELEV As String = "TOELEV"
    Public Const FN_ELEVOLD As String = "ELEVOLD"
    Public Const FN_ELEVNEW As String = "ELEVNEW"
    Public Const FN_NAME As String = "NAME"
    Public Const FN_Description As String = "DESCRIPTION"
    Public Const FN_GLOBALWSHD As String = "GLOBALWSHD"
    Public Const FN_RELATEDOIDS As String = "RELATEDOIDS"
    Public Const FN_ISSINK As String = "ISSINK"
    Public Const FN_FEATUREID As String = "FEATUREID"
    Public Const FN_KEYFROM As String = "KEYFROM"
    Public Const FN_KEYTO As String = "KEYTO"
    Public Const FN_PCTFROM As String = "PCTFROM"
    Public Const FN_PCTTO As String = "PCTTO"
    Public Const FN_FILLDEPTH As String = "FILLDEPTH"
    Public Const FN_FILLAREA As String = "FILLAREA"
    Public Const FN_FILLVOLUME As String = "FILLVOLUME"
    ''' <summary>
    ''' The value is DRAINAREA, shorter than the identifier suggests, so a column spelled
    ''' DRAINAGEAREA would not match this constant.
    ''' </summary>
    Public Const FN_DRAINAGEAREA As String = "DRAINAREA"
    Public Const FN_BOTTOMELEV As String = "BOTTOMELEV"
    Public Const FN_FILLELEV As String = "FILLELEV"
    Public Const FN_LEVELELEV As String = "LEVELELEV"
    Public Const FN_SINKID As String = "SINKID"
    Public Const FN_DEPRID As String = "DEPRID"
    Public Const FN_LINKID As String = "LINKID"
    ''' <summary>
    ''' The value is LANDUSECODE, not LUCODE as the identifier might suggest.
    ''' </summary>
    Public Const FN_LUCODE As String = "LANDUSECODE"
    Public Const FN_SOILCODE As String = "SOILCODE"
    Public Const FN_PCTIMP As String = "PCTIMP"
    Public Const FN_DCIA As String = "DCIA"
    Public Const FN_KSAT As String = "KSAT"
    Public Const FN_SOILSTORAGE As String = "SOILSTORAGE"
    Public Const FN_SOILSUCTION As String = "SOILSUCTION"
    Public Const FN_POROSITY As String = "POROSITY"
    Public Const FN_TSTYPEID As String = "TSTYPEID"
    Public Const FN_TSDATETIME As String = "TSDATETIME"
    Public Const FN_TSVALUE As String = "TSVALUE"
    ''' <summary>
    ''' FN_CUNAME has the same value as FN_NAME, so both address the same NAME column. Changing one
    ''' of them does not change the other.
    ''' </summary>
    Public Const FN_CUNAME As String = "NAME"

    'Layer Names
    Public Const LN_RAWDEM As String = "RawDEM"
    ''' <summary>
    ''' Layer and table names are mixed-case strings, unlike the upper-case field names above. Any
    ''' comparison that is case-sensitive must use them exactly as written.
    ''' </summary>
    Public Const LN_DEM As String = "DEM"
    Public Const LN_AGREEDEM As String = "AgreeDEM"
    Public Const LN_EXTWALLPOLY As String = "ExtWallPoly"
    Public Const LN_AGREESTREAM As String = "AgreeStream"
    Public Const LN_HYDRODEM As String = "HydroDEM"
    Public Const LN_FLOWDIRGRID As String = "FlowDirGrid"
    Public Const LN_FLOWACCGRID As String = "FlowAccGrid"
    Public Const LN_STREAMGRID As String = "StreamGrid"
    Public Const LN_LINKGRID As String = "LinkGrid"
    ''' <summary>
    ''' The value is StreamLink, without the Grid suffix that the neighbouring grid names carry.
    ''' </summary>
    Public Const LN_STREAMLINKGRID As String = "StreamLink"
    Public Const LN_CATCHMENTGRID As String = "CatchmentGrid"
    Public Const LN_DRAINAGELINE As String = "DrainageLine"
    Public Const LN_DRAINAGEAREA As String = "DrainageArea"
    Public Const LN_CUPOLYGON As String = "CUPolygon"
    Public Const LN_GLOBALWATERSHED As String = "GlobalWatershed"
    Public Const LN_AREA As String = "Area"
    Public Const LN_DERANGEDPOLYGON As String = "DerangedPoly"
    Public Const LN_POINT As String = "Point"
    Public Const LN_LINE As String = "Line"
    Public Const LN_THIESSENPOLY As String = "ThiessenPoly"
    ''' <summary>
    ''' The polygon layer is plain Catchment, which keeps it distinct from CatchmentGrid above.
    ''' </summary>
    Public Const LN_CATCHMENTPOLY As String = "Catchment"
    ''' <summary>
    ''' This value is the same string as K_GPADJOINTCATCHMENT_NAME further down. A plain string
    ''' comparison cannot tell this layer name apart from that tool name.
    ''' </summary>
    Public Const LN_ADJOINTCATCHMENT As String = "AdjointCatchment"
    Public Const LN_UNIQUEIDTABLE As String = "UniqueID"
    Public Const LN_INTERSECTPOLY As String = "IntersectPoly"
    Public Const LN_INTERSECTFROM As String = "IntersectFrom"
    Public Const LN_INTERSECTTO As String = "IntersectTo"
    Public Const LN_STREAM As String = "Stream"
    Public Const LN_EDITPOINTS As String = "EditPoints"
    Public Const LN_STRSLPDEM As String = "StrSlpDEM"
    Public Const LN_STRSLPFDR As String = "StrSlpFdr"
    Public Const LN_SINKPOINT As String = "SinkPoint"
    Public Const LN_DEPRDRAINAGEPOLY As String = "DepressionDArea"
    Public Const LN_SINKDRAINAGEPOLY As String = "SinkDArea"
    Public Const LN_DEPRPOLY As String = "Depression"
    Public Const LN_SINKLINK As String = "SinkLink"
    Public Const LN_SINKWATERSHED As String = "SinkWatershed"
    Public Const LN_PREFILLDEM As String = "PreFillDEM"
    Public Const LN_SINK As String = "Sink"
    Public Const LN_SINKPOLY As String = "SinkPoly"
    Public Const LN_SOILLUPOLY As String = "SoilLUPoly"
    Public Const LN_GREENAMPTPOLY As String = "GreenAmptPoly"
    ''' <summary>
    ''' The value is SoilLUPrecipPoly, which differs from the identifier's wording.
    ''' </summary>
    Public Const LN_SLURPPOLY As String = "SoilLUPrecipPoly"
    Public Const LN_SOILLOOKUP As String = "SoilLookup"
    Public Const LN_LANDUSELOOKUP As String = "LandUseLookup"
    Public Const LN_DCIAGRID As String = "DCIAGrid"
    Public Const LN_PCTIMPGRID As String = "PctImpGrid"
    Public Const LN_KSATGRID As String = "KSatGrid"
    Public Const LN_SSTORAGEGRID As String = "SStGrid"
    Public Const LN_SSUCTIONGRID As String = "SSuGrid"
    Public Const LN_POROSITYGRID As String = "PorosityGrid"
    ''' <summary>
    ''' The three time series names are upper case, unlike the other layer names. LN_TIMESERIES
    ''' resolves to TSTABLE.
    ''' </summary>
    Public Const LN_TSTYPEINFO As String = "TSTYPEINFO"
    Public Const LN_TIMESERIES As String = "TSTABLE"
    Public Const LN_TSTARGET As String = "TSTARGET"
#End Region

#Region "Constants -GP Functions -" '************************************************************************************

    'GP Functions for GeoHMS
    '0. Project Setup
    Public Const K_GPASSIGNUNIQUEID_NAME As String = "AssignUniqueID"
    ''' <summary>
    ''' Tool constants come in pairs. The _NAME value is a compact identifier without spaces, for
    ''' example AssignUniqueID, and the matching _DISPLAYNAME is the readable label, Assign Unique
    ''' ID.
    ''' </summary>
    Public Const K_GPASSIGNUNIQUEID_DISPLAYNAME As String = "Assign Unique ID"
    Public Const K_GPASSIGNHYDROID_NAME As String = "AssignHydroID"
    Public Const K_GPASSIGNHYDROID_DISPLAYNAME As String = "Assign HydroID"
    'Terrain Preprocessing
    Public Const K_GPDEMRECONDITIONING_NAME As String = "DEMReconditioning"
    Public Const K_GPDEMRECONDITIONING_DISPLAYNAME As String = "DEM Reconditioning"
    Public Const K_GPFILLSINKS_NAME As String = "FillSinks"
    Public Const K_GPFILLSINKS_DISPLAYNAME As String = "Fill Sinks"
    Public Const K_GPNEWAHCONFIG_NAME As String = "CreateArcHydroConfig"
    ''' <summary>
    ''' This display name is the one the error text in the layer-based parameter builder tells the
    ''' user to run when a layer is not defined.
    ''' </summary>
    Public Const K_GPNEWAHCONFIG_DISPLAYNAME As String = "Create Arc Hydro Configuration"
    Public Const K_GPCREATE_TARGETLOCATIONS_NAME As String = "CreateTargetLocations"
    Public Const K_GPCREATE_TARGETLOCATIONS_DISPLAYNAME As String = "Create Target Locations"
    Public Const K_GPOPENAHCONFIG_NAME As String = "OpenArcHydroConfig"
    Public Const K_GPOPENAHCONFIG_DISPLAYNAME As String = "Open Arc Hydro Configuration"
    Public Const K_GPFLOWDIRECTION_NAME As String = "FlowDirection"
    Public Const K_GPFLOWDIRECTION_DISPLAYNAME As String = "Flow Direction"
    Public Const K_GPFLOWACCUMULATION_NAME As String = "FlowAccumulation"
    Public Const K_GPFLOWACCUMULATION_DISPLAYNAME As String = "Flow Accumulation"
    Public Const K_GPSTREAMDEFINITION_NAME As String = "StreamDefinition"
    Public Const K_GPSTREAMDEFINITION_DISPLAYNAME As String = "Stream Definition"
    Public Const K_GPSTREAMSEGMENTATION_NAME As String = "StreamSegmentation"
    Public Const K_GPSTREAMSEGMENTATION_DISPLAYNAME As String = "Stream Segmentation"
    Public Const K_GPDRAINAGELINEPROCESSING_NAME As String = "DrainageLineProcessing"
    Public Const K_GPDRAINAGELINEPROCESSING_DISPLAYNAME As String = "Drainage Line Processing"
    Public Const K_GPCATCHMENTDELINEATION_NAME As String = "CatchmentGridDelineation"
    Public Const K_GPCATCHMENTDELINEATION_DISPLAYNAME As String = "Catchment Grid Delineation"
    Public Const K_GPCATCHMENTPOLYPROCESSING_NAME As String = "CatchmentPolyProcessing"
    Public Const K_GPCATCHMENTPOLYPROCESSING_DISPLAYNAME As String = "Catchment Polygon Processing"
    Public Const K_GPTHIESSENPOLYGON_NAME As String = "CreateThiessenPolygons"
    Public Const K_GPTHIESSENPOLYGON_DISPLAYNAME As String = "Create Thiessen Polygons"
    Public Const K_GPINTERSECT_NAME As String = "IntersectAreas"
    Public Const K_GPINTERSECT_DISPLAYNAME As String = "Intersect Areas"
    Public Const K_GPTRANSFERVALUE_NAME As String = "WeightedAverage"
    Public Const K_GPTRANSFERVALUE_DISPLAYNAME As String = "Weighted Average"
    Public Const K_GPNEXTDOWNID_NAME As String = "FindNextDownstreamLine"
    Public Const K_GPNEXTDOWNID_DISPLAYNAME As String = "Find Next Downstream Line"
    Public Const K_GPADJOINTCATCHMENT_NAME As String = "AdjointCatchment"
    Public Const K_GPADJOINTCATCHMENT_DISPLAYNAME As String = "Adjoint Catchment Processing"
    Public Const K_GPASSIGNSTREAMSLOPE_NAME As String = "AssignStreamSlope"
    Public Const K_GPASSIGNSTREAMSLOPE_DISPLAYNAME As String = "Assign Stream Slope"
    Public Const K_GPBURNSTREAMSLOPE_NAME As String = "BurnStreamSlope"
    Public Const K_GPBURNSTREAMSLOPE_DISPLAYNAME As String = "Burn Stream Slope"
    Public Const K_GPFLOWDIRECTIONWITHSTREAM_NAME As String = "FlowDirectionWithStreams"
    Public Const K_GPFLOWDIRECTIONWITHSTREAM_DISPLAYNAME As String = "Flow Direction with Streams"
    Public Const K_GPFLOWDIRWITHSINKS_NAME As String = "FlowDirWithSinks"
    ''' <summary>
    ''' The display-name identifier carries a doubled GP prefix, unlike its partner
    ''' K_GPFLOWDIRWITHSINKS_NAME. References must use the exact identifier as written.
    ''' </summary>
    Public Const K_GPGPFLOWDIRWITHSINKS_DISPLAYNAME As String = "Flow Direction with Sinks"
    Public Const K_GPSINKPRESCREEN_NAME As String = "SinkPrescreen"
    Public Const K_GPSINKPRESCREEN_DISPLAYNAME As String = "Sink Prescreening"
    Public Const K_GPSINKEVAL_NAME As String = "SinkEvaluation"
    Public Const K_GPSINKEVAL_DISPLAYNAME As String = "Sink Evaluation"
    Public Const K_GPSINKSELECTION_NAME As String = "SinkSelection"
    Public Const K_GPSINKSELECTION_DISPLAYNAME As String = "Sink Selection"
    Public Const K_GPGREENAMPTPARAMRASTERS_NAME As String = "CreateGreenAmptParamRasters"
    Public Const K_GPGREENAMPTPARAMRASTERS_DISPLAYNAME As String = "Create Green and Ampt Parameter Rasters"
    Public Const K_GPGREENAMPTPARAMETERS_NAME As String = "ComputeGreenAmptParameters"
    Public Const K_GPGREENAMPTPARAMETERS_DISPLAYNAME As String = "Compute Green and Ampt Parameters"
    Public Const K_GPGREENAMPT_CALC_NAME As String = "ComputeGreenAmptExcessRain"
    Public Const K_GPGREENAMPT_CALC_DISPLAYNAME As String = "Compute Green and Ampt Excess Rainfall"
    Public Const K_GPGENERATE_FNODETNODE_NAME As String = "GenerateFNodeTNode"
    Public Const K_GPGENERATE_FNODETNODE_DISPLAYNAME As String = "Generate From/To Node for Lines"
    Public Const K_GPLEVELDEM_NAME As String = "LevelDEM"
    Public Const K_GPLEVELDEM_DISPLAYNAME As String = "Level DEM"
    Public Const K_GPDRAINAGELINE_FROMSTREAM_NAME As String = "DrainageLineFromStream"
    Public Const K_GPDRAINAGELINE_FROMSTREAM_DISPLAYNAME As String = "Drainage Line from Stream"
    Public Const K_GPSTREAMLINK_FROMDL_NAME As String = "StreamSegmentationFromDrainageLine"
    Public Const K_GPSTREAMLINK_FROMDL_DISPLAYNAME As String = "Stream Segmentation from Drainage Line"
    Public Const K_GPCOMBINELINKGRIDS_NAME As String = "CombineStreamLinkAndSinkLink"
    Public Const K_GPCOMBINELINKGRIDS_DISPLAYNAME As String = "Combine Stream Link and Sink Link"
    'Drainage Point Processing
    Public Const K_GPDRAINAGEPOINTPROCESSING_NAME As String = "DrainagePointProcessing"
    Public Const K_GPDRAINAGEPOINTPROCESSING_DISPLAYNAME As String = "Drainage Point Processing"
    'Rainfall-Runoff Modeling Function
    Public Const K_GPEXPORTTOICPR_GAPARAMS_NAME As String = "ExportToICPRGAParams"
    Public Const K_GPEXPORTTOICPR_GAPARAMS_DISPLAYNAME As String = "Export to ICPR Green and Ampt Parameters"
    Public Const K_GPEXPORTTOICPR_GAEXCESS_NAME As String = "ExportToICPRGARainfallExcess"
    Public Const K_GPEXPORTTOICPR_GAEXCESS_DISPLAYNAME As String = "Export to ICPR Green and Ampt Rainfall Excess"
    ''' <summary>
    ''' The identifier says SCURVE, but the values name accumulation of an incremental time series.
    ''' </summary>
    Public Const K_GPACCUMULATE_SCURVE_NAME As String = "AccumulateIncrementalTimeSeries"
    Public Const K_GPACCUMULATE_SCURVE_DISPLAYNAME As String = "Accumulate Incremental TimeSeries"
    'BatchProcessing
    Public Const K_GPGLOBAL_BATCHTERRAIN_NAME As String = "BatchDendriticTerrainPrepro"
    Public Const K_GPGLOBAL_BATCHTERRAIN_DISPLAYNAME As String = "Batch Dendritic Terrain Preprocessing"
    Public Const K_GPBATCHPROCESSING_NAME As String = "BatchProcessing"
    Public Const K_GPBATCHPROCESSING_DISPLAYNAME As String = "Batch Processing"
    'Buildwall function
    Public Const K_GPBUILDWALL_NAME As String = "BuildWalls"
    Public Const K_GPBUILDWALL_DISPLAYNAME As String = "Build Walls"
    'xml import/export
    Public Const K_GPXMLEXPORT_NAME As String = "ExportToXML"
    Public Const K_GPXMLEXPORT_DISPLAYNAME As String = "Export GIS Data to XML"
    Public Const K_GPXMLTRANSFORM_NAME As String = "TransformXML"
    Public Const K_GPXMLTRANSFORM_DISPLAYNAME As String = "Transform XML"
    Public Const K_GPXMLIMPORT_NAME As String = "ImportFromXML"
    Public Const K_GPXMLIMPORT_DISPLAYNAME As String = "Import from XML"

    'GP Function for Groundwater Tools
    Public Const K_GPCOMPUTEPARAMS_NAME As String = "ComputeGlobalParameters"
    Public Const K_GPCOMPUTEPARAMS_DISPLAYNAME As String = "Compute Global Parameters"

    'GPFunction for HEC-GeoRAS
    Public Const K_GPDRAINAGE_BOUNDARYDEF_NAME As String = "DrainageBoundaryDefinition"
    Public Const K_GPDRAINAGE_BOUNDARYDEF_DISPLAYNAME As String = "Drainage Boundary Definition"
    Public Const K_GPDRAINAGE_BOUNDARYDIR_NAME As String = "DrainageBoundaryDirection"
    Public Const K_GPDRAINAGE_BOUNDARYDIR_DISPLAYNAME As String = "Drainage Boundary Direction"
    Public Const K_GPCROSSSECTIONDIR_NAME As String = "CrossSectionDirection"
    Public Const K_GPCROSSSECTIONDIR_DISPLAYNAME As String = "Cross Section Direction"
    Public Const K_GPEWA_CHARACTERIZATION_NAME As String = "ElevationWidthAreaCharacterization"
    Public Const K_GPEWA_CHARACTERIZATION_DISPLAYNAME As String = "Elevation-Width-Area Characterization"
    Public Const K_GPSE_CHARACTERIZATION_NAME As String = "StationElevationCharacterization"
    Public Const K_GPSE_CHARACTERIZATION_DISPLAYNAME As String = "Station-Elevation Characterization"
    Public Const K_GPDRAINAGE_BOUNDARYSMOOTH_NAME As String = "DrainageBoundarySmoothing"
    Public Const K_GPDRAINAGE_BOUNDARYSMOOTH_DISPLAYNAME As String = "Drainage Boundary Smoothing"

    'GPFunction for Urban Hydrology  
    Public Const K_GPCONNECT_CONTROLSTRUCTURE_JUNCTIONS_NAME As String = "ConnectControlStructureJunctions"
    Public Const K_GPCONNECT_CONTROLSTRUCTURE_JUNCTIONS_DISPLAYNAME As String = "Connect Control Structure Junctions"
    Public Const K_GPSINKIDENTIFICATIONBYHEP_NAME As String = "SinkIdentificationByHEP"
    Public Const K_GPSINKIDENTIFICATIONBYHEP_DISPLAYNAME As String = "Sink Identification by HEP"
    Public Const K_GPDEFINE_OVERLANDPREFNODELINK_NAME As String = "DefineOverlandPreferentialNodeLink"
    Public Const K_GPDEFINE_OVERLANDPREFNODELINK_DISPLAYNAME As String = "Define Overland Preferential Node Link Schema"
    Public Const K_GPADD_LINEARSTRUCTURE_TOPREFNODELINK_NAME As String = "AddLinearStructureHydroEdgesToPreferentialLink"
    Public Const K_GPADD_LINEARSTRUCTURE_TOPREFNODELINK_DISPLAYNAME As String = "Add Linear Structure HydroEdges to Preferential Link"
    Public Const K_GPADD_POINTSTRUCTURE_TOPREFNODELINK_NAME As String = "AddPointStructureHydroEdgesToPreferentialLink"
    Public Const K_GPADD_POINTSTRUCTURE_TOPREFNODELINK_DISPLAYNAME As String = "Add Point Structure HydroEdges to Preferential Link"

    ''' <summary>
    ''' These identifiers and values are long. Any consumer that limits name length must accept the
    ''' full strings as written.
    ''' </summary>
    Public Const K_GPSELECT_UPSTREAMCATCHMENTS_USINGPREFNODELINK_NAME As String = "SelectUpstreamCatchmentsUsingPreferentialNodeLink"
    Public Const K_GPSELECT_UPSTREAMCATCHMENTS_USINGPREFNODELINK_DISPLAYNAME As String = "Select Upstream Catchments using Preferential Node Link"
    Public Const K_GPGROUP_SELECTEDCATCHMENTS_NAME As String = "GroupSelectedCatchments"
    Public Const K_GPGROUP_SELECTEDCATCHMENTS_DISPLAYNAME As String = "Group Selected Catchments"
    Public Const K_GPUNGROUP_SELECTEDCATCHMENTS_NAME As String = "UngroupSelectedCatchments"
    Public Const K_GPUNGROUP_SELECTEDCATCHMENTS_DISPLAYNAME As String = "Ungroup Selected Catchments"
    Public Const K_GPGENERATE_GROUPBASIN_NAME As String = "GenerateGroupBasin"
    Public Const K_GPGENERATE_GROUPBASIN_DISPLAYNAME As String = "Generate Group Basin"
    Public Const K_GPGENERATE_GROUPJUNCTION_NAME As String = "GenerateGroupJunction"
    Public Const K_GPGENERATE_GROUPJUNCTION_DISPLAYNAME As String = "Generate Group Junction"
    Public Const K_GPGROUP_TERRAIN_PROCESSING_NAME As String = "GroupTerrainProcessing"
    Public Const K_GPGROUP_TERRAIN_PROCESSING_DISPLAYNAME As String = "Group Terrain Processing"
    Public Const K_GPGENERATE_GROUPLINK_NAME As String = "GenerateGroupLink"
    Public Const K_GPGENERATE_GROUPLINK_DISPLAYNAME As String = "Generate Group Link"
    Public Const K_GPUPDATE_OVERLANDPREFNODELINK_NAME As String = "UpdatePreferentialNodeLink"
    Public Const K_GPUPDATE_OVERLANDPREFNODELINK_DISPLAYNAME As String = "Update Preferential Node Link Schema"
    Public Const K_GPGENERATE_TR55ZONEGRID_NAME As String = "GenerateTR55ZoneGrid"
    Public Const K_GPGENERATE_TR55ZONEGRID_DISPLAYNAME As String = "Generate TR55 Zone Grid"

    'RunHMS/RunRAS functions
    Public Const K_GPRUNHMS_NAME As String = "RunHMS"
    Public Const K_GPRUNHMS_DISPLAYNAME As String = "Run HMS"
    Public Const K_GPRUNRAS_NAME As String = "RunRAS"
    Public Const K_GPRUNRAS_DISPLAYNAME As String = "Run RAS"
    Public Const K_GPUPDATE_RASFLOW_NAME As String = "UpdateRASFlow"
    Public Const K_GPUPDATE_RASFLOW_DISPLAYNAME As String = "Update RAS Flow"
    Public Const K_GPEXPORTTODSS_NAME As String = "ExportToDSS"
    Public Const K_GPEXPORTTODSS_DISPLAYNAME As String = "Export to DSS"
    Public Const K_GPIMPORTFROMDSS_NAME As String = "ImportFromDSS"
    Public Const K_GPIMPORTFROMDSS_DISPLAYNAME As String = "Import from DSS"
    Public Const K_GPSDFTOXML_NAME As String = "SDFToXML"
    Public Const K_GPSDFTOXML_DISPLAYNAME As String = "SDF to XML"

    'Time of concentration functions
    Public Const K_GPCOMPUTE_TC_NAME As String = "ComputeTimeofConcentration"
    Public Const K_GPCOMPUTE_TC_DISPLAYNAME As String = "Compute Time of Concentration"
    Public Const K_GPCOMPUTE_TC_GROUPBASIN_NAME As String = "ComputeTcGroupBasin"
    Public Const K_GPCOMPUTE_TC_GROUPBASIN_DISPLAYNAME As String = "Compute Time of Concentration for Group Basin"
    Public Const K_GPCOMPUTE_TT_PREFERENTIALLINK_NAME As String = "ComputeTtPreferentialLink"
    Public Const K_GPCOMPUTE_TT_PREFERENTIALLINK_DISPLAYNAME As String = "Compute Travel Time for Preferential Link"

    Public Const K_GPSETFLOWDIRECTION_USING_PREFLINK_NAME As String = "SetFlowDirectionUsingPreferentialLink"
    Public Const K_GPSETFLOWDIRECTION_USING_PREFLINK_DISPLAYNAME As String = "Set Flow Direction Using Preferential Link"

#End Region '********************************************************************************************************************

#Region "Constants -others-"
    ''' <summary>
    ''' Configuration file names carry no directory part. The folder has to be supplied wherever a
    ''' full path is built from them.
    ''' </summary>
    Public Const K_CONFIGFILENAME As String = "UniqueIDMgrConfig.xml"
    Public Const K_AHCONFIGFILENAME As String = "ArcHydroTools.xml"
    Public Const K_GEOHMSCONFIGFILENAME As String = "HECGeoHMS.xml"
    Public Const K_GEORASCONFIGFILENAME As String = "HEC-GeoRAS.xml"
    Public Const K_GWCONFIGFILENAME As String = "GroundwaterTools.xml"
    ''' <summary>
    ''' Registry paths are relative key paths with backslash separators. They name no hive, so the
    ''' root key must be chosen by whatever opens them.
    ''' </summary>
    Public Const K_REG_GWLOCATION_KEY As String = "SOFTWARE\Aquaveo\ArcHydroGW"
    Public Const K_REG_AGSLOCATION_KEY As String = "SOFTWARE\ESRI\ArcGIS"
    Public Const K_REG_GEOHMSLOCATION_KEY As String = "SOFTWARE\HEC\Applications\HEC-GeoHMS\Install"
    Public Const K_REG_GEORASLOCATION_KEY As String = "SOFTWARE\HEC\Applications\HEC-GeoRAS\Install"

    ''' <summary>
    ''' These two values are wrapped in percent signs. That keeps them textually distinct from the
    ''' lower-case environment names rasterlocation and vectorlocation declared below.
    ''' </summary>
    Public Const K_RASTERLOCATION As String = "%RASTERLOCATION%"
    Public Const K_VECTORLOCATION As String = "%VECTORLOCATION%"
    'Geohms categories
    Public Const K_CAT_AHSETUP As String = "Arc Hydro Setup"
    Public Const K_CAT_TERRAINPREPRO As String = "Terrain Preprocessing"
    Public Const K_CAT_UTILITY As String = "Utility"
    Public Const K_CAT_ATTRIBUTETOOLS As String = "Attribute Tools"
    Public Const K_CAT_HHMODELING As String = "H&H Modeling"
    Public Const K_CAT_TERRAINWORKFLOW As String = "Terrain Preprocessing Workflows"
    Public Const K_CAT_XMLEXCHANGE As String = "GIS Data Exchange"
    Public Const K_CAT_TERRAINMORPHOLOHY As String = "Terrain Morphology"
    Public Const K_DEFAULTLOCATION As String = "DefaultLocation"
    ''' <summary>
    ''' The .chm extension marks a compiled HTML Help file. Only the file name is stored here.
    ''' </summary>
    Public Const K_AHGPHELPFILENAME As String = "Arc_Hydro_toc.chm"
    Public Const K_AHCONFIGNODENAME As String = "HydroConfig"
    Public Const K_GEOHMSCONFIGNODENAME As String = "GeoHMSConfig"
    Public Const K_NAME As String = "Name"
    Public Const K_ALIAS As String = "Alias"

    'Target location in ArcMap
    Public Const K_TARGETLOCATION As String = "TargetLocation"
    Public Const K_TARGETDATASETS As String = "TargetDatasets"

    'Gp Environment variables name
    Public Const K_ENVNAME_WORKSPACE As String = "workspace"
    Public Const K_ENVNAME_CELLSIZE As String = "cellsize"
    Public Const K_ENVNAME_EXTENT As String = "extent"
    Public Const K_ENVNAME_COORDSYS As String = "outputCoordinateSystem"
    Public Const K_ENVNAME_XYTOLERANCE As String = "XYTolerance"
    ''' <summary>
    ''' MAXOF is the geoprocessing cell size keyword that selects the largest cell size among the
    ''' inputs. It is a value for the cellsize environment, not an environment name.
    ''' </summary>
    Public Const K_ENVVALUE_CELLSIZE As String = "MAXOF"
    Public Const K_ENVNAME_RASTER_LOCATION As String = "rasterlocation"
    Public Const K_ENVNAME_VECTOR_LOCATION As String = "vectorlocation"
    Public Const K_ENVNAME_AHDOCUMENT As String = "ahdocument"
    Public Const K_ENVNAME_AHPROJECTNAME As String = "ahprojectname"
    Public Const K_ENVNAME_GEOHMSDOCUMENT As String = "geohmsdocument"
    Public Const K_ENVNAME_GEOHMSPROJECTNAME As String = "geohmsprojectname"

    'Attributes in the configuration file for XML import function
    Public Const K_STEPSIZE As String = "StepSize"
    Public Const K_STARTELEVATION As String = "StartElevation"
    Public Const K_DROPELEVATION As String = "DropElevation"

#End Region

    ''' <summary>
    ''' Created once when the class's shared fields are initialized, and shared by every user of
    ''' ApConfigGP in the process.
    ''' </summary>
    Private Shared m_gpUtilities As GPUtilities = New GPUtilities
    ''' <summary>
    ''' Public and writable by any caller. It starts as False until something sets it.
    ''' </summary>
    Public Shared IsArcMap As Boolean = False

    ''' <summary>
    ''' Backing field for the GeoProcessor property. It stays Nothing until that property is first
    ''' read.
    ''' </summary>
    Private Shared m_geoProcessor As IGeoProcessor
    ''' <summary>
    ''' All of the following fields are Shared, so every instance and caller sees one common value
    ''' that lasts as long as the process does.
    ''' </summary>
    Private Shared m_apLayers As ApFramework9.ApLayers
    Private Shared m_functionsNode As IXMLDOMNode
    Private Shared m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private Shared m_doc As IMxDocument
    Private Shared m_map As IMap
    Private Shared m_ahdFileName As String
    Private Shared m_vectorLocation As String
    Private Shared m_rasterLocation As String
    Private Shared m_ahConfigName As String
    Private Shared m_mapElementName As String
    ''' <summary>
    ''' Both flags default to False until assigned.
    ''' </summary>
    Private Shared m_ahGPToolsActive As Boolean
    Private Shared m_saveMXDWarning As Boolean

#Region " Properties: AHConfig -------------------------------------------------------------------"
    ''' <summary>
    ''' Description, name of configuration data frame
    ''' </summary>
    Public Shared Property AHConfigNodeName() As String
        Get
            ' Returns Nothing until a value has been set.
            Return m_ahConfigName
        End Get
        Set(ByVal aValue As String)
            ' The value is stored as given, with no check, so an empty string or Nothing is
            ' accepted.
            m_ahConfigName = aValue
        End Set
    End Property
#End Region

#Region " Properties: GeoProcessor -----------------------------------------------------------------"
    ''' <summary>
    ''' Description, get an instance of GP object
    ''' </summary>
    Public Shared ReadOnly Property GeoProcessor() As IGeoProcessor
        Get
            ' Lazy creation: the geoprocessor object is built only on the first read of this
            ' property.
            If m_geoProcessor Is Nothing Then
                m_geoProcessor = New GeoProcessorClass
            End If
            ' Every later read returns the same instance, so environment settings applied through
            ' it persist for the rest of the process.
            Return m_geoProcessor
        End Get
    End Property
#End Region

#Region " GetGPParameterFromApLayer - Get GPParameter from APLayer -----------------------------------------------------------------"
    ''' <summary>
    ''' Get a GP parameter from AP layer
    ''' </summary>
    ''' <param name="apLayer"></param>
    ''' <param name="paramName"></param>
    ''' <param name="direction"></param>
    ''' <param name="paramType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPParameterFromApLayer(ByVal apLayer As ApFramework9.ApLayer, ByVal paramName As String, ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit
        ' Any exception inside this block makes the function return Nothing. That includes the
        ' NullReferenceException raised at apLayer.Desc when apLayer is Nothing, so callers must
        ' check the result.
        Try
            Dim gpParameter As IGPParameterEdit = New GPParameter
            Dim displayName As String
            ' Only the input direction gets the Input prefix. Output, and any other direction
            ' value, falls to the else branch.
            If direction = esriGPParameterDirection.esriGPParameterDirectionInput Then
                ' For example, a layer whose Desc is Raw DEM gives the display name Input Raw DEM;
                ' with an output direction the same layer gives Output Raw DEM.
                displayName = "Input " + apLayer.Desc
            Else
                displayName = "Output " + apLayer.Desc
            End If

            'With the parameter
            With gpParameter
                .Name = paramName
                .DisplayName = displayName
                ' The data type, value and domain all come from helper methods of this class that
                ' take the same apLayer. The value also depends on the direction passed in.
                .DataType = GetGPDataTypeFromApLayer(apLayer)
                .Value = GPValueFromApLayer(apLayer, direction)
                'each parameter has a pre-defined direction either input or output
                .Direction = direction
                .ParameterType = paramType
                .Domain = GPDomainFromApLayer(apLayer)
            End With
            Return gpParameter
        Catch ex As Exception
            ' The exception is discarded and not rethrown, so the cause of the failure is not
            ' available to the caller.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Get a GP parameter from AP layer
    ''' </summary>
    ''' <param name="apLayer"></param>
    ''' <param name="targetLocation"></param>
    ''' <param name="paramName"></param>
    ''' <param name="direction"></param>
    ''' <param name="paramType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPParameterFromApLayer(ByVal targetLocation As String, ByVal apLayer As ApFramework9.ApLayer, ByVal paramName As String, ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit
        ' This overload differs from the one above in two ways: it passes targetLocation on to the
        ' value helper, and it checks apLayer for Nothing before reading any of its members.
        Try
            Dim displayName As String
            Dim gpParameter As IGPParameterEdit = New GPParameter
            ' When the layer is missing, the caller gets a parameter carrying an explanatory
            ' message instead of Nothing.
            If apLayer Is Nothing Then
                ' For example, a paramName of in_dem yields the text: Aplayer is not defined for
                ' in_dem. Run Create Arc Hydro Configuration function and try again!
                gpParameter = GetGPParameterString("", paramName, "Aplayer is not defined for " + paramName + ". Run Create Arc Hydro Configuration function and try again!", direction, paramType)
                ' The GPParameter created just above is dropped on this path, and the string
                ' parameter is returned in its place.
                Return gpParameter
            End If
            If direction = esriGPParameterDirection.esriGPParameterDirectionInput Then
                displayName = "Input " + apLayer.Desc
            Else
                displayName = "Output " + apLayer.Desc
            End If

            'With the parameter
            With gpParameter
                .Name = paramName
                .DisplayName = displayName
                .DataType = GetGPDataTypeFromApLayer(apLayer)
                ' targetLocation is used only here. It is handed unchanged to the
                ' GPValueFromApLayer overload that accepts it.
                .Value = GPValueFromApLayer(targetLocation, apLayer, direction)
                'each parameter has a pre-defined direction either input or output
                .Direction = direction
                .ParameterType = paramType
                .Domain = GPDomainFromApLayer(apLayer)
            End With
            Return gpParameter
        Catch ex As Exception
            ' Failures after the Nothing check, such as an exception raised by one of the helpers,
            ' still produce Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' get gpParameter double for GeoRAS tools
    ''' </summary>
    ''' <param name="defaultValue"></param>
    ''' <param name="lowlimit"></param>
    ''' <param name="paramName"></param>
    ''' <param name="displayName"></param>
    ''' <param name="direction"></param>
    ''' <param name="paramType"></param>
    ''' <param name="highlimit">default = -999</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function GetGPParameterDouble(ByVal defaultValue As Double, ByVal lowlimit As Double, _
            ByVal paramName As String, ByVal displayName As String, ByVal direction As esriGPParameterDirection, _
            ByVal paramType As esriGPParameterType, Optional ByVal highlimit As Double = -999) As IGPParameterEdit
        ' Any failure while building the value, the domain or the parameter returns Nothing
        ' instead of raising.
        Try
            'Create a new gpParameter
            Dim gpParameter As IGPParameterEdit = New GPParameter
            'create the gp's parameter value which is a gp double
            Dim gpDoubleValue As IGPDouble = New GPDouble
            ' The default value is assigned without checking it against the range. A default of -5
            ' with a lowlimit of 0 is still stored as given.
            gpDoubleValue.Value = defaultValue
            'Create a number range domain for parameter
            Dim gpNumberRangeDomain As IGPNumericDomain = New GPNumericDomain
            gpNumberRangeDomain.LowLimit = lowlimit
            ' A highlimit of -999 is the sentinel for no upper bound, so the caller cannot set
            ' -999 itself as a real upper limit. For example, lowlimit 0 with highlimit omitted
            ' gives a range of 0 and above, while highlimit 100 gives 0 to 100.
            If highlimit <> -999 Then
                gpNumberRangeDomain.SetHighLimit(True, highlimit)
            End If
            ' The lower bound is inclusive, so a value exactly equal to lowlimit, such as 0 when
            ' lowlimit is 0, falls inside the range.
            gpNumberRangeDomain.LowLimitInclusive = True
            'With the parameter
            gpParameter = New GPParameterClass

            With gpParameter
                .Name = paramName
                .DisplayName = displayName
                ' The GPDoubleType data type matches the GPDouble value object assigned below.
                .DataType = New GPDoubleType
                'each parameter has a pre-defined direction either input or output
                .Direction = direction
                .Value = gpDoubleValue
                .ParameterType = paramType
                ' The numeric domain attached here carries the lower bound and, when one was
                ' given, the upper bound.
                .Domain = gpNumberRangeDomain
            End With


            Return gpParameter
        Catch ex As Exception
            ' The exception is swallowed and Nothing is returned, so the caller must test for
            ' Nothing before using the parameter.
            Return Nothing
        End Try

    End Function


#End Region

End Class
End Namespace
