' Registers a geoprocessing tool that turns gage points into one polygon per gage over the area
' covered by a raw DEM, and writes the polygons to a gage polygon feature class. ParameterInfo
' builds three parameters from configuration: the input DEM, the input gage points and the output
' gage polygons. It also records their positions, which Validate, UpdateParameters and Execute use
' to read values. Execute resolves the parameter values into configured layers and hands them to
' GageThiessenWithoutEditorLicense. That function computes Euclidean allocation zones around the
' gage points, converts them to polygons in a temporary file geodatabase, copies them into the
' output, and stamps each polygon with the identifier and name of the gage it contains. The
' program manager, configuration node name and project name are shared fields reset at the start
' of both ParameterInfo and Execute.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Reflection
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.HECGeoHMS9
Imports System.IO
Imports System.Runtime.Serialization.Formatters
Imports ApFramework9

Namespace HECGeoHMS9
''' <summary>
''' Implements IGPFunction2 directly and IGPFunction through the members suffixed with 1 further
''' down, so callers of either interface reach the same behaviour.
''' </summary>
Public Class GPGageThiessenPolygon
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "class members"
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created lazily inside ParameterInfo only; Validate, UpdateParameters and Execute call it
    ''' without creating it, so ParameterInfo must have run on this instance before any of them.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Parameter array handed to InternalValidate; filled from ParameterInfo on the first
    ''' validation and replaced by the incoming values whenever UpdateParameters runs.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_metaDataFile As String
    Private m_helpContextID As Long

    Private m_ahdName As String
    ''' <summary>
    ''' Project name, assigned only when a manager is attached to the map; it is passed into every
    ''' configuration lookup.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Program manager that resolves configured layers; either a fresh instance loaded from the XML
    ''' configuration file or the one already attached to the open map.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr

    ''' <summary>
    ''' Root node used in configuration lookups: whatever LoadXml returns in standalone use, or the
    ''' fixed name GeoHMSConfig when the map supplies the manager.
    ''' </summary>
    Private m_configNodeName As String

    'define indexes of parameters
    Private m_rawdemIndex As Integer
    ''' <summary>
    ''' Positions of the three parameters in the value array; assigned only inside ParameterInfo, so
    ''' until it has run all of them are zero.
    ''' </summary>
    Private m_gagePolyIndex As Integer
    Private m_gagePointIndex As Integer

    ''' <summary>
    ''' Helper used to open or create the temporary file geodatabase and to pick an unused feature
    ''' class name inside it.
    ''' </summary>
    Private m_utilsGen As ApUtilsGen

#End Region

    ''' <summary>
    ''' Creates the geoprocessor and the helper; parameters, utilities and configuration state are
    ''' set up later by ParameterInfo.
    ''' </summary>
    Public Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass

        m_metaDataFile = "GageThiessenPolygon_geohms"
        m_helpContextID = 60030018
        m_utilsGen = New ApUtilsGen
    End Sub

#Region "IGPFunction2 Implementations"

#Region "GP Function Properties"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "GageThiessenPolygon"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "GageThiessen Polygon"
        End Get
    End Property
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Looks the tool up by its Name in the GeoHMS function factory, so Name must match the
            ' name that factory registers.
            Dim factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return CType(factory.GetFunctionName(Me.Name), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        'Return an instance class that implements IGPRenderer for a given parameters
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

    ''' <summary>
    ''' Reports the tool as licensed in every case; no license check is made here.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            'Return the absolute path and file name for function metadata file
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'Return Nothing if there is no dialog CLSID.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim messageDT As String
            Try

                If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

                ' Without a map-side manager a standalone one reads HECGeoHMS.xml from the
                ' application path; otherwise the map's manager is reused and the project name is
                ' taken from the map element of the current map.
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If

                Dim parameters As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim paramValueTable As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter

                Dim apLayer As ApLayer
                'array of parameters for gage polygon
                'rawdem
                apLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", messageDT, True)
                ' Required input DEM, added first so its index is 0; each index is assigned right
                ' after its Add, and the three values must stay in step with the Add order.
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_rawdem_raster", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pGPParam)
                m_rawdemIndex = 0

                'gage point
                apLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GagePoint", messageDT, True)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_gagepoint_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pGPParam)
                m_gagePointIndex = 1

                'gage polygon
                apLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GagePoly", messageDT, True)
                ' Only the output parameter is given messageDT, the variable also handed as the
                ' message argument to each GetApLayer lookup above.
                pGPParam = ApConfigGP.GetGPParameterFromApLayer(messageDT, apLayer, "out_gagepoly_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pGPParam)
                m_gagePolyIndex = 2

                Return parameters
            Catch ex As Exception
                ' On any error the exception is logged and the getter ends without a Return, so it
                ' yields Nothing.
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            Finally
                ' Forces a collection and waits for finalizers so COM wrappers created while
                ' building the parameters are released before the getter finishes.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
#End Region

#Region "Explicit GP Function members"
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        'Validate the parameters
        Try
            'do not process if one or more parameters are not given
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            ' With updateValues set, UpdateParameters runs first and replaces m_parameters with
            ' paramvalues, so the internal validation below sees the refreshed output fields.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If
            ' InternalValidate checks paramvalues against m_parameters; its messages go through
            ' UpdateMessages before being returned, and an exception is logged with Nothing
            ' returned.
            Dim errorMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, errorMessages)
            Return errorMessages
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        'Update the parameters
        Try
            ' Keeps the live values so later validation compares against them.
            m_parameters = paramvalues
            'first we add the fields with correct names
            Dim layers As ApFramework9.ApLayers = New ApFramework9.ApLayers
            Dim apLayer As ApLayer
            Dim configLayer As ApLayer

            'Get result FeatureClass information
            Dim gagePolyValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim gagePolyGPParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter

            'define fields
            Dim gageNameField As ApField
            Dim gageFeatureIDField As ApField
            Dim fields As ApFields

            'populate result featureclass parameters
            'gagePoly
            apLayer = layers.Create("GagePoly", False)
            fields = apLayer.Fields

            ' NAME and FEATUREID are declared create-if-missing so the output schema gains them
            ' when the target lacks them; Execute declares the same two fields for the same tag,
            ' and the two lists must stay in step.
            gageNameField = fields.Create("NAME", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            fields.Add(gageNameField, gageNameField.TagName)

            gageFeatureIDField = fields.Create("FEATUREID", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            fields.Add(gageFeatureIDField, gageFeatureIDField.TagName)
            layers.Add(apLayer, apLayer.TagName)
            ' Reads the output value at the index set by ParameterInfo; when it is empty no
            ' configuration lookup is made and the parameter is left unchanged.
            gagePolyGPParameter = paramvalues.Element(m_gagePolyIndex)
            gagePolyValue = m_gpUtilities.UnpackGPValue(gagePolyGPParameter)
            If Not gagePolyValue.IsEmpty Then

                configLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLayer.TagName, "", True)
                ' Merges the declared fields with the configured GagePoly layer into the output
                ' parameter's schema.
                ApConfigGP.UpdateGPParameterWithFields(gagePolyGPParameter, apLayer, configLayer)
            End If


        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        'Modify the messages created by internal validation for each parameter. 
        ' This is an opportunity for you to return a customized message when a
        ' parameter is not specified correctly.
        Try
            ' Treats the messages object as a single message to test its error flag; on error the
            ' internal messages are returned untouched, and otherwise nothing is changed either.
            Dim gpMessages As ESRI.ArcGIS.Geodatabase.IGPMessage = CType(Messages, ESRI.ArcGIS.Geodatabase.IGPMessage)
            'if the internal validation found an error in any parameter, leave the message 
            If gpMessages.IsError Then
                Return
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        'This is where the customized user operation is performed.
        Try

            ' Repeats the manager setup from ParameterInfo so Execute does not depend on the
            ' manager chosen when parameters were built; the parameter indexes and m_gpUtilities
            ' still come from ParameterInfo.
            If ApConfigGP.ApProgMgrInMap Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
                m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_apProgMgr = ApConfigGP.ApProgMgrInMap
                m_configNodeName = "GeoHMSConfig"
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
            End If

            Dim debug As Integer = m_apProgMgr.iProgDebug

            Dim layers As ApLayers
            Dim apLayers As ApLayers
            Dim apLayer As ApLayer
            ' Maps each layer tag to its unpacked parameter value; tags must be distinct, since
            ' Hashtable.Add throws on a duplicate key.
            Dim apLayerValueTable As Hashtable = New Hashtable
            Dim apFields As ApFields
            Dim apField As ApField
            Dim resultMessage As String

            'rawdem raster
            layers = New ApLayers
            ' Inputs are created with the flag True and the output GagePoly layer with False, the
            ' same flag UpdateParameters uses for it.
            apLayer = layers.Create("RawDEM", True)
            layers.Add(apLayer, apLayer.TagName)

            Dim rawDEMValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim rawDEMParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            rawDEMParam = paramvalues.Element(m_rawdemIndex)
            rawDEMValue = m_gpUtilities.UnpackGPValue(rawDEMParam)
            apLayerValueTable.Add(apLayer.TagName, rawDEMValue)

            'gage point
            apLayer = layers.Create("GagePoint", True)

            apFields = apLayer.Fields
            ' Gage points must already carry NAME and HYDROID; these supply the values copied onto
            ' each polygon later.
            apField = apFields.Create("NAME", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("HYDROID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)

            layers.Add(apLayer, apLayer.TagName)
            Dim gagePointValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim gagePointParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            gagePointParam = paramvalues.Element(m_gagePointIndex)
            gagePointValue = m_gpUtilities.UnpackGPValue(gagePointParam)
            apLayerValueTable.Add(apLayer.TagName, gagePointValue)


            'gage polygon
            apLayer = layers.Create("GagePoly", False)

            apFields = apLayer.Fields
            apField = apFields.Create("NAME", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("FEATUREID", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)

            layers.Add(apLayer, apLayer.TagName)
            Dim gagePolyValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim gagePolyParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            gagePolyParam = paramvalues.Element(m_gagePolyIndex)
            gagePolyValue = m_gpUtilities.UnpackGPValue(gagePolyParam)
            apLayerValueTable.Add(apLayer.TagName, gagePolyValue)
            ' Resolves every tag in layers to an actual layer using the value table; any problem
            ' comes back as text in resultMessage and ends the run with an error.
            apLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, layers, apLayerValueTable, resultMessage)
            If resultMessage <> "" Then
                message.AddError(2, resultMessage)
                Return
            End If

            ' Builds the polygons; its error text arrives through the ByRef resultMessage, while
            ' the return value, which also carries the success text, is ignored here.
            GageThiessenWithoutEditorLicense(apLayers, m_apProgMgr.iProgDebug, trackcancel, message, resultMessage)
            If resultMessage <> "" Then
                message.AddError(2, resultMessage)
                Return
            End If

            'add output to map 
            If m_gpUtilities.CanAddToMap Then
                'only do this when in arcmap
                If Not gagePointValue.IsEmpty Then
                    'Add data to the map. 
                    apLayer = apLayers.GetApLayerByTagName("GagePoly")

                    ' Builds a feature layer value from TargetLocation and Name of the resolved
                    ' GagePoly layer, e.g. location Work and name Gages give Work\Gages, packs it
                    ' into the output parameter and adds it to the map under the layer name.
                    gagePolyValue = m_gpUtilities.CreateParameterValue(apLayer.TargetLocation & "\" & apLayer.Name, New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                    Call m_gpUtilities.PackGPValue(gagePolyValue, gagePolyParam)
                    m_gpUtilities.AddToMap(gagePolyValue, apLayer.Name, False, Nothing)
                    ' Sets the output parameter text to the same path so the tool result points at
                    ' the written polygons.
                    gagePolyParam.Value.SetAsText(apLayer.TargetLocation & "\" & apLayer.Name)

                End If
            End If

        Catch ex As Exception
            ' Exceptions are both logged and reported as a tool error carrying the full exception
            ' text.
            ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
            message.AddError(2, ex.ToString())
        End Try
    End Sub


#End Region

#End Region
    ''' <summary>
    ''' These IGPFunction members forward to the IGPFunction2 implementations above, so behaviour is
    ''' defined in one place.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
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
            Return MetadataFile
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

    ''' <summary>
    ''' Builds the gage polygons into the GagePoly layer from the resolved layers. Errors and
    ''' cancellation are signalled by setting exMessage, which Execute tests, while the return value
    ''' holds error text or a success message. Once an edit session has been opened, failure and
    ''' cancel paths call CleanupEditSession with True and success paths with False.
    ''' </summary>
    Public Function GageThiessenWithoutEditorLicense(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String

        Dim resultFeatureSet As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim selectFeatureSet As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim returnString As String
        Dim rasterAnalysisEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim queryCount As Long
        Try
            Dim layer As ApLayer
            layer = apLayers.GetApLayerByTagName("RawDEM")
            Dim rasterLayer As ESRI.ArcGIS.Carto.IRasterLayer = CType(layer.pLayer, ESRI.ArcGIS.Carto.IRasterLayer)
            Dim pGeodataset As ESRI.ArcGIS.Geodatabase.IGeoDataset

            ' The DEM's raster supplies the base extent and settings for the analysis environment.
            pGeodataset = CType(rasterLayer.Raster, ESRI.ArcGIS.Geodatabase.IGeoDataset)

            'get gage point information
            layer = apLayers.GetApLayerByTagName("GagePoint")
            Dim gagePointFL As ESRI.ArcGIS.Carto.IFeatureLayer = CType(layer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            Dim gagePointFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = gagePointFL.FeatureClass
            Dim fieldLinkHydro As ApField = layer.Fields.GetApFieldByTagName("HYDROID")
            Dim fieldLinkGage As ApField = layer.Fields.GetApFieldByTagName("NAME")
            ' Refreshes field indexes against the actual gage feature class so the index values
            ' read in the attribute loop point at the right columns.
            layer.Fields.UpdateFieldsIndex(gagePointFC)

            'get gage polygon information
            layer = apLayers.GetApLayerByTagName("GagePoly")
            Dim gagePolyFL As ESRI.ArcGIS.Carto.IFeatureLayer = CType(layer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            Dim resultFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = gagePolyFL.FeatureClass
            Dim dataset As ESRI.ArcGIS.Geodatabase.IDataset = CType(resultFC, ESRI.ArcGIS.Geodatabase.IDataset)
            Dim fieldID As ApField = layer.Fields.GetApFieldByTagName("FEATUREID")
            Dim fieldName As ApField = layer.Fields.GetApFieldByTagName("NAME")
            ' Same refresh for the output class, used when FEATUREID and NAME are written.
            layer.Fields.UpdateFieldsIndex(resultFC)

            'set raster analysis environment
            rasterAnalysisEnv = ESRI.PRIREFEN.ApHydro.RasterHelper.SetNewDefaultEnvironment(pGeodataset, exMessage)
            If exMessage <> "" Then
                returnString = exMessage
                Return returnString
            End If

            Dim resultFeature As ESRI.ArcGIS.Geodatabase.IGeoDataset = CType(gagePointFC, ESRI.ArcGIS.Geodatabase.IGeoDataset)
            Dim resultEnvelope As ESRI.ArcGIS.Geometry.IEnvelope = resultFeature.Extent
            Dim gridEnvelope As ESRI.ArcGIS.Geometry.IEnvelope = pGeodataset.Extent
            ' Widens the analysis extent to cover both gages and DEM, e.g. DEM x from 0 to 100 and
            ' gages from -10 to 50 give -10 to 100.
            resultEnvelope.Union(gridEnvelope)
            rasterAnalysisEnv.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, resultEnvelope, pGeodataset)
            rasterAnalysisEnv.SetAsNewDefaultEnvironment()

            messages.AddMessage("Generating thiessen polygons...")
            Dim pFeatureDescriptor As ESRI.ArcGIS.GeoAnalyst.IFeatureClassDescriptor = New ESRI.ArcGIS.GeoAnalyst.FeatureClassDescriptorClass
            ' Keys each gage by its object ID, so the allocation cells carry the OID of their
            ' nearest gage.
            pFeatureDescriptor.Create(gagePointFC, Nothing, gagePointFC.OIDFieldName)


            Dim euclideanDistanceOp As ESRI.ArcGIS.SpatialAnalyst.IDistanceOp = New ESRI.ArcGIS.SpatialAnalyst.RasterDistanceOpClass
            ' Requests distance and allocation outputs and no direction output; the allocation
            ' zones form the regions nearest each gage.
            Dim proximityRaster As ESRI.ArcGIS.Geodatabase.IGeoDataset = euclideanDistanceOp.EucDistanceFull(pFeatureDescriptor, True, False, True)

            Dim proximityRasterCollection As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection = CType(proximityRaster, ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection)
            ' Item(1) takes the second band of the result, the band converted to polygons below.
            Dim proximityRasterBand As ESRI.ArcGIS.DataSourcesRaster.IRasterBand = proximityRasterCollection.Item(1)
            Dim proximityRasterDs As ESRI.ArcGIS.Geodatabase.IRasterDataset = proximityRasterBand.RasterDataset
            Dim rasterConversionOp As ESRI.ArcGIS.GeoAnalyst.IConversionOp = New ESRI.ArcGIS.GeoAnalyst.RasterConversionOpClass
            Dim thiessenFC As ESRI.ArcGIS.Geodatabase.IFeatureClass

            Dim thiessenTmp As String
            'create the temp file in user's local appdata area
            thiessenTmp = System.IO.Path.GetTempPath
            Dim bCreated As Boolean
            ' Opens or creates GeoHMSTemp.gdb under the user's temp folder; the unique name keeps
            ' each run from clashing with feature classes left there by earlier runs.
            Dim tempWspName As ESRI.ArcGIS.Geodatabase.IWorkspace = m_utilsGen.Try2OpenOrCreateFileGDB(thiessenTmp, "GeoHMSTemp.gdb", 0, bCreated, Nothing, True)
            thiessenTmp = m_utilsGen.GetUniqueFeatureClassName(tempWspName, "TempThiessen")
            ' Converts the band to polygons without simplification, so edges follow cell
            ' boundaries; the result is only an intermediate and is deleted after export.
            thiessenFC = rasterConversionOp.RasterDataToPolygonFeatureData(proximityRasterDs.CreateDefaultRaster, tempWspName, thiessenTmp, False)
            'before clipping, first clear the polygon feature class, it could have remaining polygons from last run
            Try
                Dim table As ESRI.ArcGIS.Geodatabase.ITable = CType(resultFC, ESRI.ArcGIS.Geodatabase.ITable)
                ' Deleting rows with a Nothing filter empties the whole output; a failure here
                ' ends the run before any edit session is opened.
                table.DeleteSearchedRows(Nothing)
            Catch ex As Exception
                exMessage = ex.ToString
                returnString = exMessage
                Return returnString
            End Try
            m_gpUtilities.SetupEditSession(CType(resultFC, ESRI.ArcGIS.Geodatabase.IClass))

            ' Copies the temporary polygons into the emptied output inside an edit session; on
            ' failure the session is closed with True and the temporary class is still removed.
            ESRI.PRIREFEN.ApHydro.GDBHelper.ExportFeatureClass(thiessenFC, resultFC, False, exMessage)
            If (exMessage <> "") Then
                m_gpUtilities.CleanupEditSession(True)
                dataset = CType(thiessenFC, ESRI.ArcGIS.Geodatabase.IDataset)
                If (dataset.CanDelete) Then
                    dataset.Delete()
                End If
                returnString = exMessage
                Return returnString
            End If

            dataset = CType(thiessenFC, ESRI.ArcGIS.Geodatabase.IDataset)
            If (dataset.CanDelete) Then
                dataset.Delete()
            End If

            ' Closes the export session with False and opens a fresh one for the attribute
            ' updates.
            m_gpUtilities.CleanupEditSession(False)
            m_gpUtilities.SetupEditSession(CType(resultFC, ESRI.ArcGIS.Geodatabase.IClass))

            'assign each polygon the HYDROID and NAME of the gage point it holds
            resultFeatureSet = gagePointFC.Search(Nothing, False)
            Dim resultFeature2 As ESRI.ArcGIS.Geodatabase.IFeature = resultFeatureSet.NextFeature
            Dim selectedFeature As ESRI.ArcGIS.Geodatabase.IFeature
            Dim counter As Int64
            messages.AddMessage("Assigning FeatureID and Name attributes...")
            Do Until resultFeature2 Is Nothing
                ' Cancellation sets exMessage, which Execute reports as an error, and closes the
                ' session with True before returning.
                If Not trackcancel.Continue Then
                    exMessage = "Operation cancelled by the user!"
                    m_gpUtilities.CleanupEditSession(True)
                    Return returnString
                End If
                ' Finds output polygons intersecting the gage point; only the first returned is
                ' updated, so a gage lying on a shared edge labels just one neighbour, and
                ' polygons containing no gage keep empty attributes.
                selectFeatureSet = HMSFunctions.SpatialQuery(resultFC, resultFeature2.ShapeCopy, ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects, queryCount)
                selectedFeature = selectFeatureSet.NextFeature

                If Not (selectedFeature Is Nothing) Then
                    ' FEATUREID takes the gage's HYDROID and NAME takes the gage name, tying each
                    ' polygon to its gage.
                    selectedFeature.Value(fieldID.index) = resultFeature2.Value(fieldLinkHydro.index)
                    selectedFeature.Value(fieldName.index) = resultFeature2.Value(fieldLinkGage.index)
                    selectedFeature.Store()
                    counter += 1
                End If

                'recycle edit session for shapefile every 1000 rows
                If counter = 1000 Then
                    ' counter counts stores since the last restart, so with 2500 matched gages the
                    ' session is committed and reopened after 1000 and 2000, and the last 500 are
                    ' closed after the loop.
                    m_gpUtilities.CleanupEditSession(False)
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    m_gpUtilities.SetupEditSession(CType(resultFC, ESRI.ArcGIS.Geodatabase.IClass))
                    counter = 0
                End If

                If Not (selectFeatureSet Is Nothing) Then
                    ' Each per-gage cursor is released at once, so only one query cursor is alive
                    ' at a time.
                    ReleaseComObject(selectFeatureSet)
                    selectFeatureSet = Nothing
                End If
                resultFeature2 = resultFeatureSet.NextFeature
            Loop
            m_gpUtilities.CleanupEditSession(False)

            'assign hydro IDs
            Dim geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim [variant] As ESRI.ArcGIS.esriSystem.IVariantArray
            [variant] = New ESRI.ArcGIS.esriSystem.VarArray
            ' layer still refers to GagePoly here, so AssignHydroID runs on the output at
            ' TargetLocation\Name with an empty second argument.
            [variant].Add(layer.TargetLocation & "\" & layer.Name)
            [variant].Add("")
            geoProcessor.Execute("AssignHydroID_archydro", [variant], trackcancel)
            returnString = "Gage polygon processing successfully completed!"
            Return returnString
        Catch ex As Exception
            m_gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            returnString = exMessage
            Return returnString
        Finally
            ' Releases the cursors and resets the analysis environment on every exit, including
            ' early returns and exceptions.
            If Not (resultFeatureSet Is Nothing) Then
                ReleaseComObject(resultFeatureSet)
                resultFeatureSet = Nothing
            End If
            If Not (selectFeatureSet Is Nothing) Then
                ReleaseComObject(selectFeatureSet)
                selectFeatureSet = Nothing
            End If
            If Not rasterAnalysisEnv Is Nothing Then
                rasterAnalysisEnv.Reset()
            End If
        End Try
    End Function
End Class
End Namespace
