' Computes subbasin attributes from rasters by running zonal statistics per subbasin and writing a
' chosen statistic into subbasin fields. ParameterInfo reads the GeoHMS configuration and builds
' one optional raster parameter for each configured parameter field and for each field of the loss
' methods marked Current. It records, in hashtables, the parameter index of each field and the
' target field and statistic column of each raster layer tag. Validate, UpdateParameters and
' Execute depend on those tables and indices, so ParameterInfo must run first; Validate calls it
' when m_parameters is still empty. Execute gathers the filled raster inputs into ApLayers and
' passes them to SubbasinParamsWk, which joins a temporary statistics table to the subbasin layer
' on HydroID and copies the values feature by feature.
Option Strict Off
Option Explicit On 

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.arcgis.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem.esriColorSpace
Imports ESRI.ArcGIS.esriSystem.esriColorModel
Imports ESRI.ArcGIS.esriSystem.esriColorComponent
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.PRIREFEN.ApHydro


Namespace HECGeoHMS9
Public Class GPSubbasinParametersFromRaster

	Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
	Private m_geoProcessor As Geoprocessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
	Private m_gpUtilities As IGPUtilities2
	Private m_parameters As IArray
	Private m_metaDataFile As String = "SubbasinParametersFromRaster_geohms.xml"
    Private m_helpContextID As Long = 60030018L
	Private m_ahdName As String
	Private m_ahProjName As String
	Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_configNodeName As String
	''' <summary>
	''' Position of the subbasin feature parameter in the parameter array; ParameterInfo sets it to
	''' 0 because that parameter is added first.
	''' </summary>
	Private m_subbasinIndex As Integer
	''' <summary>
	''' Position of the derived output parameter, one past the last raster parameter; it is set only
	''' when ParameterInfo reaches the end of its parameter list.
	''' </summary>
	Private m_outputIndex As Integer
	Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
	Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    Private m_paramApFields As ApFramework9.ApFields
    Private m_lossParamApFields As ApFramework9.ApFields
    ''' <summary>
    ''' Maps a raster layer tag to the tag of the subbasin field that receives its statistic.
    ''' SubbasinParamsWk iterates these keys, so each layer tag is processed once.
    ''' </summary>
    Private m_paramGridTags As Hashtable
    ''' <summary>
    ''' Maps a raster layer tag to its COMPMETHOD value, which names the statistic column read from
    ''' the joined zonal table.
    ''' </summary>
    Private m_paramCompMethods As Hashtable
    ''' <summary>
    ''' Maps a field tag to its index in the parameter array, so Execute can find the raster value
    ''' for each field.
    ''' </summary>
    Private m_paramIndices As Hashtable
    ''' <summary>
    ''' Union of all target fields by tag; these are added to the subbasin layer as
    ''' create-if-missing fields in UpdateParameters and Execute.
    ''' </summary>
    Private m_apFieldsSubbasin As ApFramework9.ApFields = New ApFramework9.ApFields



    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "SubbasinParametersFromRaster"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Subbasin Parameters From Raster"
        End Get
    End Property

    ''' <summary>
    ''' The factory looks the function name up by the same string that Name returns, so the two must
    ''' stay in step.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName

        Get
            Dim factoryName As IGPFunctionFactory
            factoryName = New GPFunctionFactoryGeoHMS
            Return factoryName.GetFunctionName("SubbasinParametersFromRaster")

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

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the tool's parameter list: subbasin features at index 0, then one optional raster per
    ''' common field and per current loss-method field, then the derived output. It fills the index
    ''' and tag tables as a side effect, and Execute relies on them.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim fieldNode As MSXML2.IXMLDOMNode
            Dim lossMethNode As MSXML2.IXMLDOMNode
            Dim paramNode As MSXML2.IXMLDOMNode
            Dim paramIdx As Integer
            Dim fctag As String
            Try
                ' Created lazily because Validate and UpdateParameters use m_gpUtilities only
                ' after this getter has run.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If
                ' Without a program manager attached to a map, the configuration is loaded from
                ' HECGeoHMS.xml in the application path. Otherwise the map's manager is reused and
                ' the project name is taken from the current map.
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim paramArr As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim newParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
				Dim outparam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim apLayer As ApFramework9.ApLayer
				' The subbasin layer definition supplies the required input parameter that goes
				' into slot 0.
				apLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subbasin", fctag, True)
                newParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_subbasin_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(newParam)

				m_subbasinIndex = 0
                '---Get field info from the input 
                Dim idx As Integer
                ' Fields listed under the common parameters of SubbasinParams; each one becomes
                ' its own raster parameter below.
                lossMethNode = m_apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "SubbasinParams", "CommonParams/ApFields[@TagName='ApFields']")
                If Not lossMethNode Is Nothing Then
                    m_paramApFields = m_apProgMgr.GetApFields(lossMethNode)
                End If

                ' Only child nodes whose Current attribute is "True" contribute fields. When
                ' several methods are current, their fields are merged by tag name and the first
                ' occurrence of a tag wins.
                lossMethNode = m_apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "SubbasinParams", "LossMethods")

                If Not lossMethNode Is Nothing Then
                    For idx = 0 To lossMethNode.childNodes.length - 1
                        paramNode = lossMethNode.childNodes.item(idx)
                        ' The attribute checks skip nodes without attributes, such as text or
                        ' comment nodes, and methods without a Current flag.
                        If Not paramNode.attributes Is Nothing AndAlso Not paramNode.attributes.getNamedItem("Current") Is Nothing AndAlso paramNode.attributes.getNamedItem("Current").text = "True" Then
                            fieldNode = paramNode.selectSingleNode("ApFields[@TagName='ApFields']")
                            If Not fieldNode Is Nothing Then
                                Dim apFields As ApFramework9.ApFields
                                apFields = m_apProgMgr.GetApFields(fieldNode)
                                If m_lossParamApFields Is Nothing Then
                                    m_lossParamApFields = apFields
                                Else
                                    Dim pApField As ApFramework9.ApField
                                    Dim pLossApField As ApFramework9.ApField
                                    For Each pApField In apFields
                                        pLossApField = m_lossParamApFields.GetApFieldByTagName(pApField.TagName)
                                        If pLossApField Is Nothing Then
                                            m_lossParamApFields.Add(pApField, pApField.TagName)
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If

                ' With no field definitions at all, the tool shows a single string parameter
                ' carrying the configuration error. No output parameter is added, and
                ' m_outputIndex keeps its earlier value.
                If m_paramApFields Is Nothing And m_lossParamApFields Is Nothing Then
                    newParam = ApConfigGP.GetGPParameterString("", "parameter", "SubbasinParams node under ApFunctions not defined correctly!", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                    paramArr.Add(newParam)
                    Return paramArr
                End If

                Dim apLayers As ApFramework9.ApLayers = New ApFramework9.ApLayers

                m_paramGridTags = New Hashtable
                m_paramCompMethods = New Hashtable
                m_paramIndices = New Hashtable
                ' paramIdx counts raster parameters from 1 and carries on into the loss-method
                ' loop. For example, 2 common fields and 3 loss fields give in_param_raster_1 to
                ' in_param_raster_5 at array positions 1 to 5.
                If Not m_paramApFields Is Nothing Then
                For Each apField As ApFramework9.ApField In m_paramApFields
                    paramIdx += 1
					Dim paramTable As ApFramework9.dCollection = apField.GetAdditionalParams()
					Dim layerTag As String = paramTable.GetValueString("APLAYER")
					apLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, layerTag, fctag, True)
					newParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_param_raster_" & paramIdx, esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
					' The default value is cleared so each raster parameter starts empty; empty
					' rasters are skipped in Execute.
					newParam.Value = Nothing
                    paramArr.Add(newParam)
                    ' The stored index is 0 + paramIdx, which equals the position just added to
                    ' paramArr because the subbasin parameter occupies slot 0. For a duplicate
                    ' tag, the first index is kept.
                    If Not m_paramIndices.ContainsKey(apField.TagName) Then
                        m_paramIndices.Add(apField.TagName, m_subbasinIndex + paramIdx)
                    End If
                    ' Keyed by layer tag. If two fields use the same raster layer, only the first
                    ' field gets statistics written by SubbasinParamsWk.
                    If Not m_paramGridTags.ContainsKey(layerTag) Then
                        m_paramGridTags.Add(layerTag, apField.TagName)
                    End If
                    If Not m_paramCompMethods.ContainsKey(layerTag) Then
						m_paramCompMethods.Add(layerTag, paramTable.GetValueString("COMPMETHOD"))
                    End If
					Dim newField As ApFramework9.ApField
                    ' A fresh field object is created for the tag and added only once, so the
                    ' output schema holds each tag a single time.
                    newField = m_apFieldsSubbasin.Create(apField.TagName)
                    If m_apFieldsSubbasin.GetApFieldByTagName(newField.TagName) Is Nothing Then
                        m_apFieldsSubbasin.Add(newField, newField.TagName)
                    End If
                Next
                End If

                ' This loop mirrors the common-field loop; paramIdx continues so loss rasters
                ' follow the common ones.
                If Not m_lossParamApFields Is Nothing Then
                    '---Loss methods 
                    For Each apField As ApFramework9.ApField In m_lossParamApFields
                        paramIdx += 1
						Dim paramTable As ApFramework9.dCollection = apField.GetAdditionalParams()
						Dim layerTag As String = paramTable.GetValueString("APLAYER")
						apLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, layerTag, fctag, True)
						newParam = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_param_raster_" & paramIdx, esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
						newParam.Value = Nothing
                        paramArr.Add(newParam)
                        If Not m_paramIndices.ContainsKey(apField.TagName) Then
                            m_paramIndices.Add(apField.TagName, m_subbasinIndex + paramIdx)
                        End If
                        If Not m_paramGridTags.ContainsKey(layerTag) Then
                            m_paramGridTags.Add(layerTag, apField.TagName)
                        End If
                        If Not m_paramCompMethods.ContainsKey(layerTag) Then
                            m_paramCompMethods.Add(layerTag, paramTable.GetValueString("COMPMETHOD"))
                        End If
						Dim newField As ApFramework9.ApField
                        newField = m_apFieldsSubbasin.Create(apField.TagName)
                        If m_apFieldsSubbasin.GetApFieldByTagName(newField.TagName) Is Nothing Then
                            m_apFieldsSubbasin.Add(newField, newField.TagName)
                        End If
                    Next
                End If
                ' The derived output parameter is appended last, after every raster parameter.
                outparam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_subbasin_features", "Output Subbasin Features")
				paramArr.Add(outparam)

				' Continuing the example with 5 rasters, the output sits at index 6, which is the
				' last element.
				m_outputIndex = 1 + paramIdx
                Return paramArr

            Catch ex As Exception
                ' On failure the error is logged and the getter returns Nothing.
                ApConfigBasic.write2Log(ex.ToString, False, -1L, True)
            Finally
                fieldNode = Nothing
                lossMethNode = Nothing
                paramNode = Nothing
                ' Forces a collection so the COM-backed XML nodes released above are finalized
                ' now.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter definitions on first use, optionally refreshes dependent parameters,
    ''' then runs the framework's internal validation against m_parameters.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim validateMessage As IGPMessages
            ' After UpdateParameters has run, m_parameters refers to the current values, so
            ' validation compares against them rather than the original definitions.
            validateMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, validateMessage)
            Return validateMessage
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1L, True)
        End Try
    End Function

    ''' <summary>
    ''' Stores the current values as m_parameters and builds a template Subbasin layer that carries
    ''' every target field. When the input is chosen, the input parameter's schema is updated with
    ''' those fields, and the output is then refreshed from the input.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
            'update the output subbasin using all the existing fields

            Dim apLayers = New ApFramework9.ApLayers()
			Dim apFields As ApFramework9.ApFields
            Dim apField As ApFramework9.ApField
            Dim apLayer_in, apLayer_out As ApFramework9.ApLayer
			apLayer_out = apLayers.Create("Subbasin")
            apFields = apLayer_out.Fields
            ' This sets MustExist on the shared field objects in m_apFieldsSubbasin, and Execute
            ' sets the same value on them again.
            For Each apField In m_apFieldsSubbasin
                apField.MustExist = ApFramework9.ApFieldMustExist.apFieldCreateIfMissing
                apFields.Add(apField, apField.TagName)
            Next
            apLayers.Add(apLayer_out, apLayer_out.TagName)

            Dim gpParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim gpValue As ESRI.ArcGIS.Geodatabase.IGPValue
            gpParameter = paramvalues.Element(m_subbasinIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParameter)
            ' The field update is applied only once a subbasin input has been chosen.
            If Not gpValue.IsEmpty Then
                apLayer_in = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLayer_out.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(gpParameter, apLayer_out, apLayer_in)
            End If
            Dim gpOutputParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            gpOutputParam = paramvalues.Element(m_outputIndex)
            ' The output parameter is derived from the input parameter on every update, so its
            ' schema follows the input.
            ApConfigGP.UpdateOutputDETableWithInput(gpParameter, gpOutputParam)
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1L, True)
        End Try
    End Sub

    ''' <summary>
    ''' Only checks whether the messages are in an error state; no tool-specific messages are added.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

			Dim gpMessage As IGPMessage
            gpMessage = Messages
            If gpMessage.IsError Then Return
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1L, True)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the configuration, maps each filled input to a layer tag, converts those inputs to
    ''' ApLayers and runs the computation. Errors are reported through message with code 2.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            ' The configuration source is resolved again here, following the same rules as
            ' ParameterInfo.
            If ApConfigGP.ApProgMgrInMap Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_apProgMgr = ApConfigGP.ApProgMgrInMap
                m_configNodeName = "GeoHMSConfig"
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
			Dim debug As Integer = m_apProgMgr.iProgDebug

			Dim gpParameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim gpValue As ESRI.ArcGIS.Geodatabase.IGPValue
            gpParameter = paramvalues.Element(m_subbasinIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParameter)


			Dim apLayerHash As New Hashtable
			Dim apLayers As New ApFramework9.ApLayers
			Dim apFields As ApFramework9.ApFields
            Dim apField As ApFramework9.ApField
            Dim apLayer_out As ApFramework9.ApLayer
            apLayer_out = apLayers.Create("Subbasin")
            apFields = apLayer_out.Fields
            ' HYDROID must already exist on the subbasin layer because it is the zone field for
            ' the statistics and the join key.
            apField = apFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            For Each apField In m_apFieldsSubbasin
                apField.MustExist = ApFramework9.ApFieldMustExist.apFieldCreateIfMissing
                apFields.Add(apField, apField.TagName)
            Next
            apLayers.Add(apLayer_out, apLayer_out.TagName)
            ' apLayerHash maps each layer tag to its GP value; GetApLayersByGPValueCollection
            ' resolves these into layers with data.
            apLayerHash.Add(apLayer_out.TagName, gpValue)

            Dim paramIndex As Integer
            If Not m_paramApFields Is Nothing Then
            For Each apField In m_paramApFields
                ' The index comes from m_paramIndices, which ParameterInfo filled.
                paramIndex = m_paramIndices(apField.TagName)
                gpParameter = paramvalues.Element(paramIndex)
                gpValue = m_gpUtilities.UnpackGPValue(gpParameter)
                ' An empty raster adds no layer for its tag, so SubbasinParamsWk finds no layer
                ' for that tag and skips it.
                If Not gpValue.IsEmpty Then
					Dim paramTable As ApFramework9.dCollection = apField.GetAdditionalParams()
					Dim layerTag As String = paramTable.GetValueString("APLAYER")
					apLayer_out = apLayers.Create(layerTag)
					apLayers.Add(apLayer_out, apLayer_out.TagName)
					apLayerHash.Add(apLayer_out.TagName, gpValue)
				End If
            Next
            End If
            If Not m_lossParamApFields Is Nothing Then
                '---Loss methods 
                For Each apField In m_lossParamApFields
                    paramIndex = m_paramIndices(apField.TagName)
                    gpParameter = paramvalues.Element(paramIndex)
                    gpValue = m_gpUtilities.UnpackGPValue(gpParameter)
                    If Not gpValue.IsEmpty Then
						Dim paramTable As ApFramework9.dCollection = apField.GetAdditionalParams()
						Dim layerTag As String = paramTable.GetValueString("APLAYER")
						apLayer_out = apLayers.Create(layerTag)
						apLayers.Add(apLayer_out, apLayer_out.TagName)
						apLayerHash.Add(apLayer_out.TagName, gpValue)
					End If
                Next
            End If


			Dim exMessage As String

            'convert input values to ApLayers
			Dim inApLayers As ApFramework9.ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, apLayerHash, exMessage)
            ' A conversion error stops the run before any attribute is written.
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If


			' The returned status text is not used; only a non-empty exMessage is treated as
			' failure.
			SubbasinParamsWk(inApLayers, m_apProgMgr.iProgDebug, trackcancel, message, exMessage)

			If exMessage <> "" Then
				message.AddError(2, exMessage)
				Return
			End If
		Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1L, True)
            message.AddError(2, ex.ToString())
        End Try
    End Sub
    ''' <summary>
    ''' For each raster layer tag, it computes zonal statistics by HydroID into a temporary table
    ''' and joins that table to the subbasin layer. It then writes the chosen statistic column into
    ''' the target field of each feature and removes the join. It returns a status string, and
    ''' exMessage carries any error.
    ''' </summary>
    Private Function SubbasinParamsWk(ByVal apLayers As ApFramework9.ApLayers, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim cursor As ICursor
        Dim gpUtils As IGPUtilities2
        Dim trkProg As ESRI.ArcGIS.esriSystem.IStepProgressor
        Try
			Dim apLayer_subbasin As ApFramework9.ApLayer
			apLayer_subbasin = apLayers.GetApLayerByTagName("Subbasin")
			Dim pSubbasinFtrLayer As ESRI.ArcGIS.Carto.IFeatureLayer = apLayer_subbasin.pLayer
			Dim subbasinFc As ESRI.ArcGIS.Geodatabase.IFeatureClass = pSubbasinFtrLayer.FeatureClass
			' Refreshes the field indices against the real feature class, so statField.index
			' points at the right column when values are written.
			apLayer_subbasin.Fields.UpdateFieldsIndex(subbasinFc)
			Dim pApField As ApFramework9.ApField = apLayer_subbasin.Fields.GetApFieldByTagName("HYDROID")
			' The system temp folder holds the temporary zonal statistics tables.
			Dim pWs As String = System.IO.Path.GetTempPath()
			gpUtils = New GPUtilitiesClass

			' The progressor has one step per layer tag in m_paramGridTags, whether or not that
			' tag had an input raster.
			If Not trackcancel Is Nothing Then
				trkProg = trackcancel
				trkProg.MinRange = 0
				trkProg.MaxRange = m_paramGridTags.Count
				trkProg.StepValue = 1
				trkProg.Message = "Computing subbasin parameters.."
				trkProg.Position = 0
				trkProg.Show()
			End If
			Dim tag As String
			' Keys come from a Hashtable, so the order in which rasters are processed is not
			' fixed.
			For Each tag In m_paramGridTags.Keys
				Dim longCount As Long = 0
				' GetTempFileName creates an empty file to reserve a unique name. The file is
				' deleted and its base name is reused as the table name, so "tmpAB12.tmp" becomes
				' "<temp>\tmpAB12".
				Dim tmpFile As String = System.IO.Path.GetTempFileName()
				System.IO.File.Delete(tmpFile)
				Dim statTable As String = System.IO.Path.GetFileNameWithoutExtension(tmpFile)
				statTable = pWs & "\" & statTable
				Dim apLayer As ApFramework9.ApLayer
				apLayer = apLayers.GetApLayerByTagName(tag)
				' Tags without a filled raster have no layer here and are skipped, apart from the
				' progress step.
				If Not apLayer Is Nothing AndAlso Not apLayer.pLayer Is Nothing Then
					' The raster path is built from the layer's target location, dataset folder
					' and name.
					Dim ras As String = apLayer.TargetLocation & apLayer.TargetDatasets & "\" & apLayer.Name
					messages.AddMessage("Computing Zonal Statistics for " & ras)
					Dim myTable As ITable
					' Zones come from the HydroID field of the subbasin features, so each
					' statistics row's VALUE is a HydroID.
					myTable = RasterHelper.ZonalStatsAsTableGP(subbasinFc, pApField.Name, ras, statTable, exMessage, False)
					If exMessage <> "" Then
						Return exMessage
					End If
					Dim pDs As IDataset
					pDs = myTable
					' The join matches subbasin HydroID to the table's VALUE column, which brings
					' the statistics into the layer's display table.
					GDBHelper.JoinTableToLayer(pSubbasinFtrLayer, myTable, pApField.Name, "VALUE", exMessage)
					Dim pDispTable As IDisplayTable
					pDispTable = pSubbasinFtrLayer
					Dim inFeatTable As ITable
					' The display table includes the joined columns, which are qualified as
					' "tablename:field".
					inFeatTable = pDispTable.DisplayTable
					cursor = inFeatTable.Search(Nothing, False)
					Dim row As IRow
					row = cursor.NextRow

					Dim paramTag As String = m_paramGridTags(tag)
					Dim statField As ApFramework9.ApField = apLayer_subbasin.Fields.GetApFieldByTagName(paramTag)
					Dim compField As String = m_paramCompMethods(tag)
					messages.AddMessage("Assigning  values to " & statField.Name)
					gpUtils.SetupEditSession(subbasinFc)
					Do Until row Is Nothing
						If Not trackcancel.Continue Then
							gpUtils.CleanupEditSession(False)
							GDBHelper.RemoveAllJoinsLayer(pSubbasinFtrLayer, exMessage)
							exMessage = "Operation cancelled by the user!"
							Return exMessage
						End If
						' The feature is fetched by the joined row's OID so the value can be
						' written to the base feature class rather than to the join view.
						Dim feature As ESRI.ArcGIS.Geodatabase.IFeature = subbasinFc.GetFeature(row.OID)
						' Values are written only when the statistics table exposes IDataset,
						' because its browse name is needed to qualify the column.
						If Not pDs Is Nothing Then
							' The column name joins the table's browse name and the COMPMETHOD,
							' for example "tmpAB12:MEAN" when the method is MEAN.
							feature.Value(statField.index) = row.Value(inFeatTable.FindField(pDs.BrowseName & ":" & compField))
							feature.Store()
						End If
						longCount = longCount + 1
						' Every 5000 features the edit session is closed and reopened, with a
						' message pump and garbage collection in between. This releases edits and
						' COM objects in batches.
						If longCount = 5000 Then
							gpUtils.CleanupEditSession(False)
							System.Windows.Forms.Application.DoEvents()
							GC.Collect()
							GC.WaitForPendingFinalizers()
							gpUtils.SetupEditSession(subbasinFc)
							longCount = 0
						End If
						row = cursor.NextRow
					Loop
					If Not cursor Is Nothing Then
						Marshal.ReleaseComObject(cursor)
						cursor = Nothing
					End If
					gpUtils.SetupEditSession(subbasinFc)

					' The join is removed so the next raster's table can be joined to a clean
					' layer.
					GDBHelper.RemoveAllJoinsLayer(pSubbasinFtrLayer, exMessage)
				End If
				If Not trkProg Is Nothing Then
					trkProg.Step()
				End If
			Next
			If Not trkProg Is Nothing Then
				trkProg.Hide()
			End If
			' Ends the edit session once every tag has been processed.
			gpUtils.CleanupEditSession(False)
			If Not cursor Is Nothing Then
				Marshal.ReleaseComObject(cursor)
				cursor = Nothing
			End If
			Return "Subbasin parameters from raster successfully completed!"
		Catch ex As Exception
			' On an exception the edit session is cleaned up with True instead of the False used
			' on the normal path, and the exception text is returned through exMessage.
			gpUtils.CleanupEditSession(True)
			exMessage = ex.ToString
			Return exMessage
		Finally
			' The cursor is always released here; this covers early returns from the loop as well.
			If Not cursor Is Nothing Then
				Marshal.ReleaseComObject(cursor)
				cursor = Nothing
			End If
			System.Windows.Forms.Application.DoEvents()
			GC.Collect()
			GC.WaitForPendingFinalizers()
		End Try
	End Function

    ''' <summary>
    ''' The members below implement the older IGPFunction interface by delegating to the
    ''' IGPFunction2 members, so both interfaces behave the same.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Return Me.ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Me.DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return Me.DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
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

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Return Me.Validate(paramvalues, updateValues, envMgr)
    End Function
End Class
End Namespace
