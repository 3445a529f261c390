' Provides a geoprocessing tool that writes one point per subbasin polygon into a centroid feature
' class, using one of three methods: the polygon's center of gravity, the midpoint of the
' subbasin's longest flow path, or the cell with the lowest flow accumulation above a threshold
' taken from the subbasin's river. ParameterInfo defines six parameters in a fixed order and
' records their positions in the index fields; Validate, UpdateParameters, UpdateMessages and
' Execute read values back by those positions. Execute resolves the chosen datasets into
' configured ApLayers and passes them to BasinCentroidWk. BasinCentroidWk first deletes old
' centroid points inside each processed subbasin, then writes new ones inside an edit session.
' When the tool may add to the map, Execute then adds the output and styles it from a layer file.
Imports System.Environment
Imports System.Data
Imports System.Data.OleDb
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.COMSupport
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem.esriRuntimeLicenseProductCode
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.String
Imports ESRI.ArcGIS.Utility.Misc
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports System.IO
Imports System.Xml
Imports ApUniqueIDMgrExt
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ApHydro = ESRI.PRIREFEN.ApHydro
Imports ApFramework9
Imports ESRI.PRIREFEN.HECGeoHMS9

Namespace HECGeoHMS9
''' <summary>
''' Implements IGPFunction2, and through it the members of the inherited IGPFunction, which the
''' deprecated region forwards to their IGPFunction2 counterparts.
''' </summary>
Public Class GPBasinCentroid
	Implements IGPFunction2

#Region "Member Variables"
	Private m_hmsConfig As HMSConfig
	Private m_geoProcessor As GeoProcessor
	''' <summary>
	''' Created on the first read of ParameterInfo. Validate, UpdateParameters, UpdateMessages and
	''' Execute use it without creating it, so they depend on ParameterInfo having been read first.
	''' </summary>
	Private m_gpUtilities As IGPUtilities2
	''' <summary>
	''' Holds the parameter definitions built by ParameterInfo on the first Validate call.
	''' UpdateParameters later overwrites it with the current parameter values.
	''' </summary>
	Private m_parameters As IArray
	Private m_metaDataFile As String = "BasinCentroid_geohms.xml"
    ''' <summary>
    ''' Returned by HelpContext, which is declared as Integer, so the value must stay within the
    ''' Integer range.
    ''' </summary>
    Private m_helpContextID As Int64 = 60030018
    ''' <summary>
    ''' Configuration state set by ParameterInfo and Execute. The configuration is either loaded
    ''' from HECGeoHMS.xml under the application path or taken from the program manager attached to
    ''' the map. m_ahProjName is only assigned in the map case.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgWorkMgr
	Private m_configNodeName As String
    ''' <summary>
    ''' Positions of each parameter in the array built by ParameterInfo: 0 method, 1 subbasin, 2
    ''' centroid output, 3 flow accumulation, 4 river, 5 longest flow path. They must match the
    ''' order of the Add calls, because every other member reads parameters only through these
    ''' indexes.
    ''' </summary>
    Private m_subbasinIndex, m_longestFlowPathIndex, m_riverIndex, m_flowAccGridIndex, m_centroidIndex, m_methodTypesIndex As Integer
    ''' <summary>
    ''' These strings are both the choices offered in the method domain and the values compared in
    ''' UpdateParameters, Execute and BasinCentroidWk. Editing one changes both what the user picks
    ''' and which branch runs.
    ''' </summary>
    Private Const K_CENTEROFGRAVITY_METHOD As String = "Center of gravity"
    Private Const K_LONGEST_FLOWPATH_METHOD As String = "Longest flow path"
    Private Const K_FIFTYPERCENT_AREA_METHOD As String = "Fifty percent area"

#End Region

#Region "Constructor"
    Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub
#End Region

#Region "IGPFunction2 Members"
    ''' <summary>
    ''' Must stay equal to the name passed to GetFunctionName in FullName so the factory can resolve
    ''' this tool.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Name = "BasinCentroid"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            DisplayName = "Basin Centroid"
        End Get
    End Property
    Public ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            Dim functionFactory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            FullName = functionFactory.GetFunctionName("BasinCentroid")
        End Get
    End Property
	''' <summary>
	''' No custom renderer is supplied, so output parameters use the default drawing.
	''' </summary>
	Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        GetRenderer = Nothing
    End Function
    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property
	''' <summary>
	''' The tool reports itself as licensed unconditionally; no license product is checked here.
	''' </summary>
	Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
		IsLicensed = True
	End Function
	Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
		Get
			MetadataFile = m_metaDataFile
		End Get
	End Property
	''' <summary>
	''' Nothing tells the framework to use its standard tool dialog.
	''' </summary>
	Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
		Get
			DialogCLSID = Nothing
		End Get
	End Property
    ''' <summary>
    ''' Builds the six parameter definitions in the order recorded by the index fields. Default
    ''' datasets come from the GeoHMS configuration, so the dialog opens with the configured
    ''' Subbasin, Centroid, FlowAccGrid, River and LongestFlowPath layers where those exist.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Dim targetLocation As String
            Try
                If (m_gpUtilities Is Nothing) Then m_gpUtilities = New GPUtilities

                ' Two configuration sources: a standalone run loads HECGeoHMS.xml and uses the
                ' node name returned by LoadXml, while a run inside the map reuses the map's
                ' program manager with the fixed node GeoHMSConfig.
                If (ApConfigGP.ApProgMgrInMap Is Nothing) Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath + "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    ' The project name is derived from the current map element and scopes the
                    ' later GetApLayer lookups to that project.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If

                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim inParam, outCentroidIDParam As IGPParameterEdit3
                Dim centroidMethodsTypesDomain As IGPDomain
                inParam = New GPParameter
                outCentroidIDParam = New GPParameter

                ' Create the centroid method parameter
                Dim strArrayCentroidMethod As String() = {K_CENTEROFGRAVITY_METHOD, K_LONGEST_FLOWPATH_METHOD, K_FIFTYPERCENT_AREA_METHOD}
                ' The method parameter is a required string chosen from a three-value domain, with
                ' center of gravity as the default. UpdateParameters then disables the inputs that
                ' this default does not use.
                centroidMethodsTypesDomain = ApConfigGP.ReturnStringDomain(strArrayCentroidMethod)
                inParam = ApConfigGP.GetGPParameterStringDomain(centroidMethodsTypesDomain, K_CENTEROFGRAVITY_METHOD, "centroid_method", "Select Centroid Method", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inParam)
                m_methodTypesIndex = 0

                'Input subbasin features'
                Dim pApLayer As ApLayer

                ' GetApLayer resolves the configured layer for the tag Subbasin; the resulting
                ' ApLayer supplies the default value and type of the input parameter.
                pApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subbasin", targetLocation, True)
                inParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_subbasin_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inParam)
                m_subbasinIndex = 1

                'Basin centroid feature'
                Dim activeProjectID As String

                pApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Centroid", targetLocation, True)
                ' Unlike the input parameters, the output receives targetLocation, so its default
                ' path points into the configured target workspace.
                outCentroidIDParam = ApConfigGP.GetGPParameterFromApLayer(targetLocation, pApLayer, "out_centroid_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                ' When the active project ID is numeric, it is appended to the default output name
                ' unless the alias already ends with it. For example, alias Centroid with ID 3
                ' gives target\Centroid3, while alias Centroid3 is left unchanged.
                activeProjectID = m_apProgMgr.GetFunctionParam(m_configNodeName, "GenerateProject", "ActiveProjectID", "")
                If (IsNumeric(activeProjectID) AndAlso Not pApLayer.Alias.EndsWith(activeProjectID)) Then
                    outCentroidIDParam.Value = m_gpUtilities.CreateParameterValue(targetLocation & "\" & pApLayer.Alias + activeProjectID, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                End If
                [paramArray].Add(outCentroidIDParam)
                m_centroidIndex = 2

                ' Input flow accumulation raster
                pApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", targetLocation, True)
                ' The three method-specific inputs are optional and their default value is
                ' cleared. Whether each one is required is decided per method: UpdateParameters
                ' enables it and UpdateMessages raises an error while it is enabled and empty.
                inParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_flow_accumulation_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                inParam.Value = Nothing
                [paramArray].Add(inParam)
                m_flowAccGridIndex = 3

                ' Input river features
                pApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "River", targetLocation, True)
                inParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_river_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                inParam.Value = Nothing
                [paramArray].Add(inParam)
                m_riverIndex = 4

                'longest Flowpath'
                pApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPath", targetLocation, True)
                inParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_longestflowpath_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                inParam.Value = Nothing
                [paramArray].Add(inParam)
                m_longestFlowPathIndex = 5

                ' If any step above throws, the error is logged and the property returns Nothing,
                ' because ParameterInfo is never assigned.
                ParameterInfo = [paramArray]

            Catch ex As Exception
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            Finally
                ' Forcing a collection and waiting for finalizers lets the runtime wrappers
                ' created above release their COM references before control returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Runs in a fixed sequence: cache the definitions, let UpdateParameters adjust values and
    ''' enabled flags, run the standard internal validation, then add method-specific errors through
    ''' UpdateMessages.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
    ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' On the first call m_parameters is still empty, so the definitions from ParameterInfo
            ' become the baseline for InternalValidate.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            If (updateValues) Then Me.UpdateParameters(paramvalues, envMgr)
            Dim gpMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, gpMsgs)
            ' On an exception the error is only logged and Validate returns Nothing.
            Validate = gpMsgs
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try

    End Function
    ''' <summary>
    ''' Runs before internal validation while values are being edited. It attaches the expected
    ''' output schema and switches the optional inputs on or off to match the chosen method.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

            ' Create the first field in the centroid layer
            Dim theApFields As ApFields
            Dim apDRAINIDField As ApField

            Dim newApLayers As ApLayers
            newApLayers = New ApLayers
            ' A template Centroid layer with a DRAINID text field, created if missing, describes
            ' the output schema that is merged into the output parameter.
            Dim newApLayer As ApLayer = newApLayers.Create("Centroid", False)
            theApFields = newApLayer.Fields
            apDRAINIDField = theApFields.Create("DRAINID", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            theApFields.Add(apDRAINIDField, apDRAINIDField.TagName)
            newApLayers.Add(newApLayer, newApLayer.TagName)

            Dim inCentroidParam As IGPParameter = paramvalues.Element(m_centroidIndex)
            Dim inCentroidGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
            inCentroidGPValue = m_gpUtilities.UnpackGPValue(inCentroidParam)
            ' The schema is only merged once the output parameter has a value, so an empty output
            ' is left untouched.
            If Not inCentroidGPValue.IsEmpty Then
                Dim centroidApLayer As ApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, newApLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(inCentroidParam, newApLayer, centroidApLayer)
            End If

            ' Set flag on inputs based on the selected method
            inCentroidParam = paramvalues.Element(m_centroidIndex)
            inCentroidGPValue = m_gpUtilities.UnpackGPValue(inCentroidParam)

            Dim inCentroidTypeParam As IGPParameterEdit3 = paramvalues.Element(m_methodTypesIndex)
            Dim pinLongestFlowPathParam As IGPParameterEdit3 = paramvalues.Element(m_longestFlowPathIndex)
            Dim pinFlowAccGridParam As IGPParameterEdit3 = paramvalues.Element(m_flowAccGridIndex)
            Dim pinRiverParam As IGPParameterEdit3 = paramvalues.Element(m_riverIndex)

            Dim inCentroidTypeGPValue As IGPValue
            inCentroidTypeGPValue = m_gpUtilities.UnpackGPValue(inCentroidTypeParam)
            Dim methodType As String = inCentroidTypeGPValue.GetAsText
            ' All three optional inputs are disabled first and then selectively re-enabled. Center
            ' of gravity therefore leaves all three disabled, longest flow path enables only that
            ' layer, and fifty percent area enables the flow accumulation raster and the river
            ' features.
            pinLongestFlowPathParam.Enabled = False
            pinFlowAccGridParam.Enabled = False
            pinRiverParam.Enabled = False

            Select Case methodType
                Case K_CENTEROFGRAVITY_METHOD
                Case K_LONGEST_FLOWPATH_METHOD
                    pinLongestFlowPathParam.Enabled = True
                Case K_FIFTYPERCENT_AREA_METHOD
                    pinFlowAccGridParam.Enabled = True
                    pinRiverParam.Enabled = True
            End Select

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try

    End Sub
    ''' <summary>
    ''' Adds "required" errors for optional inputs that the selected method needs. Because the
    ''' checks depend on the Enabled flags, UpdateParameters must run before this.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' The messages object is read through IGPMessage; if it already reports an error, no
            ' further messages are added.
            Dim gpMessage As IGPMessage = Messages
            If gpMessage.IsError() Then Exit Sub
            Dim inFlowAccGridParam, inRiverParam As IGPParameter
            Dim infrFlowAccGridParamValue, inRiverParamValue As ESRI.ArcGIS.Geodatabase.IGPValue

            Dim inLongestFlowPathParam As IGPParameter = paramvalues.Element(m_longestFlowPathIndex)

            inFlowAccGridParam = paramvalues.Element(m_flowAccGridIndex)
            inRiverParam = paramvalues.Element(m_riverIndex)
            ' Each enabled input whose value text is empty gets an error with code 2 at its own
            ' index. For example, choosing fifty percent area without a raster sets an error on
            ' parameter 3.
            If inLongestFlowPathParam.Enabled Then
                Dim infrLongestFlowPathParamValue As ESRI.ArcGIS.Geodatabase.IGPValue
                infrLongestFlowPathParamValue = m_gpUtilities.UnpackGPValue(inLongestFlowPathParam)
                If infrLongestFlowPathParamValue.GetAsText = "" Then Messages.ReplaceError(m_longestFlowPathIndex, 2, "Specify Longest Flowpath Features")
            End If

            If inFlowAccGridParam.Enabled Then
                infrFlowAccGridParamValue = m_gpUtilities.UnpackGPValue(inFlowAccGridParam)
                If infrFlowAccGridParamValue.GetAsText = "" Then Messages.ReplaceError(m_flowAccGridIndex, 2, "Specify Flow Accumulation Raster")
            End If

            If inRiverParam.Enabled Then
                inRiverParamValue = m_gpUtilities.UnpackGPValue(inRiverParam)
                If inRiverParamValue.GetAsText = "" Then Messages.ReplaceError(m_riverIndex, 2, "Specify River Raster")
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub
	''' <summary>
	''' Builds an ApLayers request that names each required layer and field, pairs it with the
	''' user's values, resolves the real layers and runs BasinCentroidWk. On success it adds the
	''' output to the map.
	''' </summary>
	Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Try
            ' Get the layers
            Dim theApFields As ApFields
            Dim curApField As ApField

            ' Repeats the configuration lookup from ParameterInfo so these fields are set again at
            ' run time.
            If (ApConfigGP.ApProgMgrInMap Is Nothing) Then
                m_apProgMgr = New ApProgWorkMgr
                m_ahdName = ApConfig.appPath + "HECGeoHMS.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_apProgMgr = ApConfigGP.ApProgMgrInMap
                m_configNodeName = "GeoHMSConfig"
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
            End If

            Dim iProgDebug As Integer = m_apProgMgr.iProgDebug
            Dim curApLayer As ApLayer
            Dim foundApLayers, newApLayers As ApLayers
            ' Maps each layer tag name to the value the user supplied.
            ' GetApLayersByGPValueCollection matches entries to the same-tagged layers in
            ' newApLayers.
            Dim valueCollection As Hashtable = New Hashtable
            newApLayers = New ApLayers

            ' Extract centroid type
            Dim centroidTypeGPValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim centroidTypeParameter As IGPParameter = paramvalues.Element(m_methodTypesIndex)
            centroidTypeGPValue = m_gpUtilities.UnpackGPValue(centroidTypeParameter)
            Dim methodType As String = centroidTypeGPValue.GetAsText

            ' Extract subbasin parameter
            Dim gpParam As IGPParameter
            Dim gpValue As ESRI.ArcGIS.Geodatabase.IGPValue
            gpParam = paramvalues.Element(m_subbasinIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' The subbasin layer must already have a HYDROID field (apFieldMustExist); its value
            ' becomes the DRAINID of each centroid.
            curApLayer = newApLayers.Create("Subbasin", True)
            newApLayers.Add(curApLayer, curApLayer.TagName)
            theApFields = curApLayer.Fields
            curApField = theApFields.Create("HYDROID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
            theApFields.Add(curApField, curApField.TagName)
            newApLayers.Add(curApLayer, curApLayer.TagName)
            valueCollection.Add(curApLayer.TagName, gpValue)

            ' Extract river parameter
            If methodType = K_FIFTYPERCENT_AREA_METHOD Then
                gpParam = paramvalues.Element(m_riverIndex)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                curApLayer = newApLayers.Create("River", True)
                theApFields = curApLayer.Fields
                curApField = theApFields.Create("HYDROID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
                theApFields.Add(curApField, curApField.TagName)
                curApField = theApFields.Create("DRAINID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
                theApFields.Add(curApField, curApField.TagName)
                curApField = theApFields.Create("NEXTDOWNID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
                theApFields.Add(curApField, curApField.TagName)
                newApLayers.Add(curApLayer, curApLayer.TagName)
                valueCollection.Add(curApLayer.TagName, gpValue)

                ' Extract flow accumulation grid parameter
                gpParam = paramvalues.Element(m_flowAccGridIndex)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                curApLayer = newApLayers.Create("FlowAccGrid", True)
                newApLayers.Add(curApLayer, curApLayer.TagName)
                valueCollection.Add(curApLayer.TagName, gpValue)

            End If

            ' Extract longest flow path parameter
            If methodType = K_LONGEST_FLOWPATH_METHOD Then
                gpParam = paramvalues.Element(m_longestFlowPathIndex)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                curApLayer = newApLayers.Create("LongestFlowPath", True)
                theApFields = curApLayer.Fields
                curApField = theApFields.Create("DRAINID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
                theApFields.Add(curApField, curApField.TagName)
                newApLayers.Add(curApLayer, curApLayer.TagName)
                valueCollection.Add(curApLayer.TagName, gpValue)
            End If

            ' Extract centroid parameter
            gpParam = paramvalues.Element(m_centroidIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' The output is requested with DRAINID as create-if-missing, unlike the inputs, so a
            ' new or existing centroid class can receive the field.
            curApLayer = newApLayers.Create("Centroid", False)
            theApFields = curApLayer.Fields
            curApField = theApFields.Create("DRAINID", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            theApFields.Add(curApField, curApField.TagName)
            newApLayers.Add(curApLayer, curApLayer.TagName)
            valueCollection.Add(curApLayer.TagName, gpValue)

            ' Replace the gpValue with that from apLayer - make sure the gpValue has the alias suffix.
            Dim pErrorMessage As String
            ' Any resolution error is reported with code 2 and stops the run before any features
            ' are edited.
            foundApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, newApLayers, valueCollection, pErrorMessage)
            If pErrorMessage <> "" Then
                message.AddError(2, pErrorMessage)
                Exit Sub
            End If
            ' Failure is detected only through pErrorMessage, which BasinCentroidWk sets by
            ' reference on errors and cancellation.
            BasinCentroidWk(foundApLayers, methodType, m_apProgMgr.iProgDebug, trackcancel, message, pErrorMessage)
            If pErrorMessage <> "" Then
                message.AddError(2, pErrorMessage)
                Exit Sub
            End If
            ' gpValue still holds the centroid output value unpacked last above, so an empty
            ' output skips adding to the map.
            If m_gpUtilities.CanAddToMap AndAlso Not gpValue.IsEmpty Then
                curApLayer = foundApLayers.GetApLayerByTagName("Centroid")
                ' The output parameter is repacked with the resolved full path (target location
                ' plus layer name) before the layer is added to the map.
                gpValue = m_gpUtilities.CreateParameterValue(curApLayer.TargetLocation & "\" & curApLayer.Name, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                m_gpUtilities.AddToMap(gpValue, curApLayer.Name, False, Nothing)
                gpParam.Value.SetAsText(curApLayer.TargetLocation & "\" & curApLayer.Name)
                ' The added layer is found by alias and drawn with the layer file named after its
                ' tag, for example lyrfiles\Centroid.lyr under the application path.
                Dim layer As ILayer = ApConfigGP.GetLayerFromMap(curApLayer.Alias, pErrorMessage)
                Dim lyrFile As String = ApConfigBasic.getAppPath & "lyrfiles\" + curApLayer.TagName + ".lyr"
                HMSConfig.setLayerRenderer(layer, lyrFile, Nothing, "")
            End If
        Catch ex As Exception
            ' Any exception is both logged and returned to the geoprocessor as an error with code
            ' 2.
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            message.AddError(2, ex.ToString)
        End Try

    End Sub

#Region "IGPFunction (deprecated)"
	''' <summary>
	''' Deprecated IGPFunction members; each one forwards to the IGPFunction2 member of the same
	''' name.
	''' </summary>
	Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
		Return Nothing
	End Function
	Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
		Get
			Return Me.ParameterInfo
		End Get
	End Property
	Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
		Get
			Return Me.DialogCLSID
		End Get
	End Property
	Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
		Get
			Return Me.DisplayName
		End Get
	End Property
	Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
		Me.Execute(paramvalues, trackcancel, envMgr, message)
	End Sub
	Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
		Get
			Return Me.FullName
		End Get
	End Property
	Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
		Get
			Return Me.HelpContext
		End Get
	End Property
	Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
		Get
			Return Me.HelpFile
		End Get
	End Property
	Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
		Return Me.IsLicensed
	End Function
	Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
		Get
			Return Me.MetadataFile
		End Get
	End Property
	Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
		Get
			Return Me.Name
		End Get
	End Property
	Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
		Return Me.Validate(paramvalues, updateValues, envMgr)
	End Function
#End Region

#End Region

#Region "Helper Functions"
    ''' <summary>
    ''' Does the actual work on already resolved layers. It clears existing centroids inside the
    ''' processed subbasins, then creates one centroid per subbasin with the chosen method and
    ''' copies the subbasin HYDROID into DRAINID. Errors and cancellation are reported through
    ''' exMessage and also returned; success returns a completion text.
    ''' </summary>
    Public Function BasinCentroidWk(ByVal apLayers As ApLayers, _
                                  ByVal methodType As String, _
                                  ByVal debug As Integer, _
                                  ByRef trackcancel As ITrackCancel, _
                                  ByRef messages As IGPMessages, _
                                  ByRef exMessage As String) As String
        ' Cursors and the raster environment start as Nothing so the Finally block can release
        ' whichever ones were actually opened.
        Dim centroidFeatureCursor As IFeatureCursor = Nothing
        Dim flowAccGridGeoDataset As IGeoDataset = Nothing
        Dim longestFlowPathFeatureCursor As IFeatureCursor = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim rasterAnalysisEnv As IRasterAnalysisEnvironment = Nothing
        Dim xFeatureCursor As IFeatureCursor = Nothing
        Dim queryCount As Long
        Dim featureCounter As Long
        Dim centroidApLayer As ApLayer
        Dim centroidFClass As IFeatureClass
        Dim centroidFeature As IFeature
        Dim centroidFeatureLayer As IFeatureLayer
        Dim subbasinApLayer As ApLayer
        Dim subFClass As IFeatureClass
        Dim subFeatureLayer As IFeatureLayer
        Dim subFeature As IFeature
        Dim drainIdApField, subHydroIdApField As ApField
        Dim drainIdIndex, subHydroIdIndex As Integer
        Dim flowAccGridApLayer As ApLayer
        Dim gpUtilities As IGPUtilities2
        gpUtilities = New GPUtilities

        Try
            ' Get the output layer
            centroidApLayer = apLayers.GetApLayerByTagName("Centroid")
            centroidFeatureLayer = CType(centroidApLayer.pLayer, IFeatureLayer)
            centroidFClass = centroidFeatureLayer.FeatureClass
            ' The DRAINID field position is looked up once in the output class and reused for
            ' every feature created by the three methods.
            drainIdApField = centroidApLayer.Fields.GetApFieldByTagName("DRAINID")
            drainIdIndex = centroidFClass.FindField(drainIdApField.Name)
            ' Extract subbasin features
            subbasinApLayer = apLayers.GetApLayerByTagName("Subbasin")
            subFeatureLayer = CType(subbasinApLayer.pLayer, IFeatureLayer)
            subFClass = subFeatureLayer.FeatureClass
            ' The HYDROID position in the subbasin class gives the identifier that links each
            ' subbasin to its river or flow path features.
            subHydroIdApField = subbasinApLayer.Fields.GetApFieldByTagName("HYDROID")
            subHydroIdIndex = subFClass.FindField(subHydroIdApField.Name)

            'get subbasin selection
            Dim pFSelection As IFeatureSelection = CType(subFeatureLayer, IFeatureSelection)
            ' Only selected subbasins are processed. With no selection, an ID set of every
            ' subbasin is selected instead, so an empty selection means all features.
            Dim pSelSet As ISelectionSet = pFSelection.SelectionSet
            Dim pCount As Int64 = pSelSet.Count
            If (pCount = 0) Then
                pSelSet = subFClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            pCount = pSelSet.Count
            ' Despite its name, centroidFeatureCursor walks the selected subbasin features, not
            ' centroid features.
            pSelSet.Search(Nothing, False, centroidFeatureCursor)
            ' Create a progressor
            Dim pStepPro As IStepProgressor
            ' The cancel tracker doubles as a step progressor whose range is the number of
            ' subbasins, with one step per subbasin processed.
            If Not trackcancel Is Nothing Then
                pStepPro = CType(trackcancel, IStepProgressor)
                pStepPro.MinRange = 0
                pStepPro.MaxRange = pCount
                pStepPro.StepValue = 1
                pStepPro.Message = "Computing basin centroid.."
                pStepPro.Position = 0
                pStepPro.Show()
            End If
            messages.AddMessage("Computing basin centroid..")
            subFeature = centroidFeatureCursor.NextFeature
            ' This first pass deletes, in an edit session, every centroid point that a processed
            ' subbasin contains. Rerunning the tool on the same subbasins therefore replaces their
            ' points instead of duplicating them.
            gpUtilities.SetupEditSession(centroidFClass)
            ' Remove any existing point on the same drainage area
            If (pSelSet.Count > 0) Then
                Do Until subFeature Is Nothing

                    Dim gpSearchResult As IFeatureCursor = HMSFunctions.SpatialQuery(centroidFClass, subFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, queryCount)
                    Dim spFeature1 As IFeature = gpSearchResult.NextFeature()

                    While Not (spFeature1 Is Nothing)
                        spFeature1.Delete()
                        spFeature1 = gpSearchResult.NextFeature()
                    End While

                    If Not gpSearchResult Is Nothing Then
                        ReleaseComObject(gpSearchResult)
                        gpSearchResult = Nothing
                    End If
                    subFeature = centroidFeatureCursor.NextFeature

                Loop
            End If

            If Not centroidFeatureCursor Is Nothing Then
                ReleaseComObject(centroidFeatureCursor)
                centroidFeatureCursor = Nothing
            End If
            ' The first pass consumed the cursor. The selection is searched again below so the
            ' creation loops start from the first subbasin. The edit session is closed with False
            ' here and on the normal exit, and with True in the exception handler and when the
            ' run stops early.
            gpUtilities.CleanupEditSession(False)
            pSelSet.Search(Nothing, False, centroidFeatureCursor)

            subFeature = centroidFeatureCursor.NextFeature
            gpUtilities.SetupEditSession(centroidFClass)

            ' Fifty percent area: for each subbasin, a threshold is derived from flow accumulation
            ' along its river. The point placed is a cell inside the subbasin holding the smallest
            ' flow accumulation above that threshold.
            If methodType = K_FIFTYPERCENT_AREA_METHOD Then
                Dim flowAccGridLayer As IRasterLayer
                Dim riverFeatureLayer As IFeatureLayer
                Dim riverApLayer As ApLayer
                Dim riverFClass As IFeatureClass
                Dim riverDrainIDApField As ApField
                Dim riverHydroIDApField As ApField
                Dim riverNextDownIDApField As ApField

                ' Extract flow accumulation grid
                flowAccGridApLayer = apLayers.GetApLayerByTagName("FlowAccGrid")
                flowAccGridLayer = CType(flowAccGridApLayer.pLayer, IRasterLayer)
                flowAccGridGeoDataset = CType(flowAccGridLayer.Raster, IGeoDataset)
                ' Extract river features
                riverApLayer = apLayers.GetApLayerByTagName("River")
                riverFeatureLayer = CType(riverApLayer.pLayer, IFeatureLayer)
                riverFClass = riverFeatureLayer.FeatureClass
                ' Refreshing the field indexes against the river class makes the index values used
                ' in the queries below point to real field positions.
                riverApLayer.Fields.UpdateFieldsIndex(riverFClass)
                riverDrainIDApField = riverApLayer.Fields.GetApFieldByTagName("DRAINID")
                riverHydroIDApField = riverApLayer.Fields.GetApFieldByTagName("HYDROID")
                riverNextDownIDApField = riverApLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
                Dim drainId As Object
                Dim xQueryFilter As IQueryFilter
                Dim gpFeature As IFeature
                Dim pFeature As IFeature
                Dim pointFeature As IFeature
                Dim centroidPt As IPoint

                Dim halfFlowAccCellSize As Double
                Dim flowAccRasterHelper As New ApHydro.RasterHelper
                ' The analysis environment is built from the flow accumulation raster; if that
                ' fails, the edit session is abandoned and the message returned.
                rasterAnalysisEnv = ApHydro.RasterHelper.SetNewDefaultEnvironment(flowAccGridGeoDataset, exMessage)
                If (exMessage <> "") Then
                    gpUtilities.CleanupEditSession(True)
                    Return exMessage
                End If

                ' The value stored in halfFlowAccCellSize is the raster's mean cell size as
                ' returned by GetMeanCellSize.
                halfFlowAccCellSize = ApHydro.RasterHelper.GetMeanCellSize(flowAccGridGeoDataset, exMessage)
                If (exMessage <> "") Then
                    gpUtilities.CleanupEditSession(True)
                    Return exMessage
                End If

                Do Until subFeature Is Nothing
                    If Not trackcancel Is Nothing Then
                        If Not trackcancel.Continue Then
                            exMessage = "Operation cancelled by the user!"
                            gpUtilities.CleanupEditSession(True)
                            Return exMessage
                        End If
                    End If
                    ' Get drainage area ID
                    rasterAnalysisEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, subFeature.Extent.Envelope, flowAccGridGeoDataset)
                    rasterAnalysisEnv.SetAsNewDefaultEnvironment()
                    drainId = subFeature.Value(subHydroIdIndex)
                    xQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    ' Finds the river whose DRAINID equals the subbasin HYDROID, taking only the
                    ' first match. For example, HYDROID 12 gives the clause DRAINID = 12.
                    xQueryFilter.WhereClause = riverDrainIDApField.Name & " = " & drainId & ""
                    xFeatureCursor = riverFClass.Search(xQueryFilter, False)
                    gpFeature = xFeatureCursor.NextFeature()

                    If Not xFeatureCursor Is Nothing Then
                        ReleaseComObject(xFeatureCursor)
                        xFeatureCursor = Nothing
                    End If

                    ' A subbasin with no river gets no centroid; the progressor still steps so the
                    ' bar stays aligned with the subbasin count.
                    If gpFeature Is Nothing Then
                        If Not pStepPro Is Nothing Then
                            pStepPro.Step()
                        End If
                        subFeature = centroidFeatureCursor.NextFeature
                        Continue Do
                    End If

                    ' Find nextdownid
                    Dim nextDownId As Object
                    nextDownId = gpFeature.Value(riverHydroIDApField.index)
                    ' Looks for a river whose NEXTDOWNID equals this river's HYDROID; whether one
                    ' exists decides how the threshold is computed below.
                    xQueryFilter.WhereClause = riverNextDownIDApField.Name & " = " & nextDownId & ""
                    xFeatureCursor = riverFClass.Search(xQueryFilter, False)
                    pFeature = xFeatureCursor.NextFeature()

                    If Not xFeatureCursor Is Nothing Then
                        ReleaseComObject(xFeatureCursor)
                        xFeatureCursor = Nothing
                    End If

                    Dim pLine As ICurve
                    pLine = gpFeature.ShapeCopy
                    Dim pCurve As ICurve
                    ' The subcurve runs from the river's start to one cell size short of its end.
                    ' For example, with length 1000 and cell size 30, ToPoint lies at 970 and
                    ' FromPoint at 0. Sampling there keeps the first sample one cell size short of
                    ' the line's last point.
                    pLine.GetSubcurve(0, pLine.Length - halfFlowAccCellSize, False, pCurve)
                    Dim fromValue As Long = ApHydro.RasterHelper.GetCellValue(pCurve.ToPoint, flowAccGridLayer, exMessage)
                    Dim threshCellValue As Integer
                    ' With no joining river, the threshold is half the value sampled near the end;
                    ' otherwise it is the mean of both samples. VB division gives a Double that
                    ' rounds to even on assignment, so toValue 300 and fromValue 901 give 600.5,
                    ' stored as 600.
                    If pFeature Is Nothing Then
                        threshCellValue = fromValue / 2
                    Else
                        Dim toValue As Long = ApHydro.RasterHelper.GetCellValue(pCurve.FromPoint, flowAccGridLayer, exMessage)
                        threshCellValue = (toValue + fromValue) / 2
                    End If

                    'Make subbasin raster
                    xQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    xQueryFilter.WhereClause = subFClass.OIDFieldName & " = " & CStr(subFeature.OID)

                    Dim fcd As IFeatureClassDescriptor = New ESRI.ArcGIS.GeoAnalyst.FeatureClassDescriptor
                    fcd.Create(subFClass, xQueryFilter, subFClass.OIDFieldName)

                    Dim rasterConvHelper As IRasterConvertHelper = New RasterConvertHelper
                    Dim maskGeoDataset As IGeoDataset = rasterConvHelper.ToRaster1(fcd, "GRID", rasterAnalysisEnv)
                    rasterAnalysisEnv.Mask = maskGeoDataset
                    rasterAnalysisEnv.SetAsNewDefaultEnvironment()

                    ' Threshold the flow accumulation grid
                    Dim rasterMaker As IRasterMakerOp = New RasterMakerOp
                    Dim mathOp As ILogicalOp = New RasterMathOps
                    Dim condOp As IConditionalOp = New RasterConditionalOp
                    Dim zOp As IZonalOp = New RasterZonalOp
                    Dim tempDir As String = System.IO.Path.GetTempPath()
                    ' Find location on the flow accumulation grid
                    Dim constGeoDataset As IGeoDataset = rasterMaker.MakeConstant(threshCellValue, True)
                    ' With debug enabled, each intermediate raster is also saved under the system
                    ' temp folder with a fixed name for inspection.
                    If (ApConfig.apProgMgr.iProgDebug > 0) Then
                        ApHydro.RasterHelper.MakePermanentGrid(constGeoDataset, tempDir, "geoConst", True, exMessage)
                    End If

                    Dim lessThanGeoDataset As IGeoDataset = mathOp.LessThanEqual(flowAccGridGeoDataset, constGeoDataset)
                    If (ApConfig.apProgMgr.iProgDebug > 0) Then
                        ApHydro.RasterHelper.MakePermanentGrid(lessThanGeoDataset, tempDir, "geoLessThan", True, exMessage)
                    End If

                    Dim zoneGeoDataset As IGeoDataset = condOp.SetNull(lessThanGeoDataset, lessThanGeoDataset)
                    If (ApConfig.apProgMgr.iProgDebug > 0) Then
                        ApHydro.RasterHelper.MakePermanentGrid(zoneGeoDataset, tempDir, "geoZone", True, exMessage)
                    End If

                    ' Find zonal value for each zone
                    Dim zoneMinGeoDataset As IGeoDataset = zOp.ZonalStatistics(zoneGeoDataset, flowAccGridGeoDataset, ESRI.ArcGIS.GeoAnalyst.esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinimum, True)
                    If (ApConfig.apProgMgr.iProgDebug > 0) Then
                        ApHydro.RasterHelper.MakePermanentGrid(zoneMinGeoDataset, tempDir, "geoMin", True, exMessage)
                    End If
                    Dim conditionGeoDataset As IGeoDataset = mathOp.NotEqual(flowAccGridGeoDataset, zoneMinGeoDataset)
                    If (ApConfig.apProgMgr.iProgDebug > 0) Then
                        ApHydro.RasterHelper.MakePermanentGrid(conditionGeoDataset, tempDir, "geoCondition", True, exMessage)
                    End If

                    ' Convert cells with the min value to shapefile
                    Dim pointGeoDataset As IGeoDataset = condOp.SetNull(conditionGeoDataset, zoneMinGeoDataset)
                    If (ApConfig.apProgMgr.iProgDebug > 0) Then
                        ApHydro.RasterHelper.MakePermanentGrid(pointGeoDataset, tempDir, "geoPoint", True, exMessage)
                    End If
                    ' The surviving cells are converted to points and only the first point is
                    ' used. If none exist, the centroid feature is still created, but without a
                    ' shape.
                    Dim pointFClass As IFeatureClass = rasterConvHelper.ToShapefile(pointGeoDataset, esriGeometryType.esriGeometryPoint, rasterAnalysisEnv)
                    centroidPt = Nothing

                    If Not pointFClass Is Nothing Then
                        pFeatureCursor = pointFClass.Search(Nothing, False)
                        pointFeature = pFeatureCursor.NextFeature()
                        If Not pointFeature Is Nothing Then
                            centroidPt = pointFeature.ShapeCopy
                        End If
                        If Not pFeatureCursor Is Nothing Then
                            ReleaseComObject(pFeatureCursor)
                            pFeatureCursor = Nothing
                        End If
                    End If

                    ' Record the centroid location
                    centroidFeature = centroidFClass.CreateFeature
                    If Not centroidPt Is Nothing Then centroidFeature.Shape = centroidPt
                    centroidFeature.Value(drainIdIndex) = drainId
                    centroidFeature.Store()
                    ' Every 5000 stored features the edit session is closed and reopened,
                    ' committing work in batches; the counter is shared by all three methods.
                    featureCounter += 1
                    If (featureCounter = 5000) Then
                        gpUtilities.CleanupEditSession(False)
                        gpUtilities.SetupEditSession(centroidFClass)
                        featureCounter = 0
                    End If

                    If Not pStepPro Is Nothing Then
                        pStepPro.Step()
                    End If

                    subFeature = centroidFeatureCursor.NextFeature
                Loop
            End If

            ' Longest flow path: the centroid is the midpoint along the subbasin's flow path,
            ' found by matching the path DRAINID to the subbasin HYDROID.
            If methodType = K_LONGEST_FLOWPATH_METHOD Then
                ' Extract the longest flow path features
                Dim longestFlowpathApLayer As ApLayer = apLayers.GetApLayerByTagName("LongestFlowpath")
                Dim longestFlowPathFeatureLayer As IFeatureLayer = CType(longestFlowpathApLayer.pLayer, IFeatureLayer)
                Dim longestFlowPathFClass As IFeatureClass = longestFlowPathFeatureLayer.FeatureClass
                longestFlowpathApLayer.Fields.UpdateFieldsIndex(longestFlowPathFClass)
                Dim longestFlowPathApField As ApField = longestFlowpathApLayer.Fields.GetApFieldByTagName("DRAINID")
                Dim drainId As Object
                Dim longestFlowPathPoint As IPoint
                Dim gpFeature As IFeature
                Dim longestFlowpath As ICurve
                Dim pQueryFilter1 As IQueryFilter


                While Not subFeature Is Nothing
                    If Not trackcancel Is Nothing Then
                        If Not trackcancel.Continue Then
                            exMessage = "Operation cancelled by the user!"
                            gpUtilities.CleanupEditSession(True)
                            Return exMessage
                        End If
                    End If
                    ' Get drainage area ID
                    drainId = subFeature.Value(subHydroIdIndex)
                    pQueryFilter1 = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    pQueryFilter1.WhereClause = longestFlowPathApField.Name & " = " & drainId & ""
                    longestFlowPathFeatureCursor = longestFlowPathFClass.Search(pQueryFilter1, False)

                    gpFeature = longestFlowPathFeatureCursor.NextFeature

                    ' Extract the longest flow path and create its centroid
                    ' Assume single feature
                    longestFlowPathPoint = Nothing
                    If Not gpFeature Is Nothing Then
                        longestFlowpath = gpFeature.ShapeCopy
                        longestFlowPathPoint = New Point
                        ' QueryPoint with ratio 0.5 measures along the line, so a flow path 1200
                        ' long yields the point 600 along it, not the middle of its extent.
                        longestFlowpath.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, longestFlowPathPoint)
                    End If

                    If Not longestFlowPathFeatureCursor Is Nothing Then
                        ReleaseComObject(longestFlowPathFeatureCursor)
                        longestFlowPathFeatureCursor = Nothing
                    End If

                    ' Record the centroid location
                    centroidFeature = centroidFClass.CreateFeature
                    If Not longestFlowPathPoint Is Nothing Then centroidFeature.Shape = longestFlowPathPoint
                    centroidFeature.Value(drainIdIndex) = drainId
                    centroidFeature.Store()
                    featureCounter += 1
                    If (featureCounter = 5000) Then
                        gpUtilities.CleanupEditSession(False)
                        gpUtilities.SetupEditSession(centroidFClass)
                        featureCounter = 0
                    End If

                    If Not pStepPro Is Nothing Then
                        pStepPro.Step()
                    End If

                    subFeature = centroidFeatureCursor.NextFeature
                End While
            End If

            ' Center of gravity: uses the polygon's area centroid, moved onto the polygon boundary
            ' when it falls outside the shape.
            If methodType = K_CENTEROFGRAVITY_METHOD Then
                While Not subFeature Is Nothing
                    If Not trackcancel Is Nothing Then
                        If Not trackcancel.Continue Then
                            exMessage = "Operation cancelled by the user!"
                            gpUtilities.CleanupEditSession(True)
                            Return exMessage
                        End If
                    End If
                    ' Simplify the polygon
                    Dim drainId As Object = subFeature.Value(subHydroIdIndex)
                    ' Simplify is applied to the feature's own shape after clearing IsKnownSimple,
                    ' so the centroid is computed from a corrected geometry; the change is not
                    ' stored back.
                    Dim subPolygon As IPolygon = subFeature.Shape
                    Dim pTopo As ITopologicalOperator2 = subPolygon
                    pTopo.IsKnownSimple = False
                    pTopo.Simplify()
                    Dim area As IArea = subPolygon
                    Dim centroid As IPoint = area.Centroid
                    Dim pRelOp As IRelationalOperator = subFeature.ShapeCopy
                    ' A concave shape such as a crescent can have its centroid outside the
                    ' polygon. The point is then replaced by the nearest location on the polygon
                    ' boundary; the distances are ignored and the boundary geometry released.
                    If pRelOp.Disjoint(centroid) Then
                        Dim lineCurve As ICurve = subFeature.ShapeCopy
                        Dim locatedCentroid As IPoint = New Point
                        Dim pAsRatio As Boolean
                        Dim pDistAlong As Double
                        Dim pDistFrom As Double
                        Dim pRightSide As Boolean
                        lineCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, centroid, pAsRatio, locatedCentroid, pDistAlong, pDistFrom, pRightSide)

                        centroid = locatedCentroid
                        ReleaseComObject(lineCurve)
                    End If
                    centroidFeature = centroidFClass.CreateFeature
                    If Not centroid Is Nothing Then centroidFeature.Shape = centroid
                    centroidFeature.Value(drainIdIndex) = drainId
                    centroidFeature.Store()
                    featureCounter += 1
                    If (featureCounter = 5000) Then
                        gpUtilities.CleanupEditSession(False)
                        gpUtilities.SetupEditSession(centroidFClass)
                        featureCounter = 0
                    End If

                    If Not pStepPro Is Nothing Then
                        pStepPro.Step()
                    End If

                    subFeature = centroidFeatureCursor.NextFeature
                End While
            End If
            ' Normal completion hides the progressor, releases the cursor and closes the edit
            ' session with False, as the existing comment above describes.
            If Not pStepPro Is Nothing Then
                pStepPro.Hide()
            End If

            If Not centroidFeatureCursor Is Nothing Then
                ReleaseComObject(centroidFeatureCursor)
                centroidFeatureCursor = Nothing
            End If
            gpUtilities.CleanupEditSession(False)

            ' Records the subbasin alias on the centroid layer under the Subbasin tag, linking the
            ' output to the layer it came from.
            centroidApLayer.SetTagValue("Subbasin", subbasinApLayer.Alias)
            Return "Basin centroid computation is completed!"
        Catch ex As Exception
            ' Any exception closes the edit session with True and returns the exception text
            ' through both exMessage and the return value.
            gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
            If Not centroidFeatureCursor Is Nothing Then
                ReleaseComObject(centroidFeatureCursor)
                centroidFeatureCursor = Nothing
            End If
            If Not longestFlowPathFeatureCursor Is Nothing Then
                ReleaseComObject(longestFlowPathFeatureCursor)
                longestFlowPathFeatureCursor = Nothing
            End If
            If Not pFeatureCursor Is Nothing Then
                ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not xFeatureCursor Is Nothing Then
                ReleaseComObject(xFeatureCursor)
                xFeatureCursor = Nothing
            End If
            ' The mask is reset to the full flow accumulation raster and applied as the default
            ' environment again, so the per-subbasin mask set in the loop does not carry over to
            ' later raster work.
            If Not rasterAnalysisEnv Is Nothing Then
                rasterAnalysisEnv.Mask = flowAccGridGeoDataset
                rasterAnalysisEnv.SetAsNewDefaultEnvironment()
                ReleaseComObject(rasterAnalysisEnv)
                rasterAnalysisEnv = Nothing
            End If
        End Try
    End Function

#End Region


End Class
End Namespace
