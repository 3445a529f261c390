' Computes a subbasin parameter as an area-weighted value taken from an overlapping parameter
' polygon layer, as an ArcGIS geoprocessing tool. ParameterInfo reads the GeoHMS XML
' configuration, builds the tool's five parameters, and fills m_apFieldsSubbasin with the output
' fields that can be chosen through "Parameter Tag". Validate and UpdateParameters wire those
' fields into the dialog, while Execute resolves both layers and hands them to
' SubbasinParamsFromFeaturesWk. The worker intersects the two layers once and stores each piece's
' keys and area percentages on the intersection feature class, then sums the percentage-weighted
' parameter values into every subbasin. Execute depends on ParameterInfo having run first on the
' same instance, because it uses the parameter positions, m_gpUtilities and m_apFieldsSubbasin set
' there.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Runtime.InteropServices.Marshal
Imports MSXML2

Imports ApFramework9

Namespace HECGeoHMS9
Public Class GPSubbasinParametersFromFeatures
    Implements IGPFunction2
    ''' <summary>
    ''' Runs Intersect_analysis and DeleteField_management in the worker. Its AddOutputsToMap
    ''' setting is switched on for the intersection and put back afterwards, including on cancel.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Created only inside ParameterInfo. Validate, UpdateParameters, Execute and the worker all
    ''' call it without a null check.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Receives the ParameterInfo array on the first Validate call. UpdateParameters later
    ''' overwrites it with whatever values array it is given.
    ''' </summary>
    Private m_parameters As IArray

    Private m_metaDataFile As String = "SubbasinParametersFromFeatures_geohms.xml"
    Private m_helpContextID As Long = 60030018
    ''Arc Hydro variables
    Private m_ahdName As String
    ''' <summary>
    ''' Assigned only when a map-hosted ApProgMgr exists. When the configuration is loaded from
    ''' file, it keeps whatever value it already had and is passed on unchanged, which may be
    ''' Nothing.
    ''' </summary>
    Private m_ahProjName As String

    ''ApHydro 
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' "GeoHMSConfig" in the map case; otherwise the node name returned by LoadXml for the
    ''' configuration file.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the parameter array, fixed by ParameterInfo at 0 through 4. Until ParameterInfo
    ''' runs they are all 0, so each lookup in UpdateParameters and Execute would hit the first
    ''' element.
    ''' </summary>
    Private m_subbasinIndex, m_paramLayerIndex, m_paramTagIndex, m_paramFieldIndex, m_outputIndex As Integer
    Private m_utilsGen As New ApFramework9.ApUtilsGen
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' Common parameter fields from SubbasinParams/CommonParams. Cleared at the end of Execute.
    ''' </summary>
    Private m_paramApFields As ApFields
    ''' <summary>
    ''' Union of the field sets of every LossMethods provider marked Current="True", keyed by
    ''' TagName. Cleared after Execute so the next ParameterInfo starts a fresh set instead of
    ''' merging into the old one.
    ''' </summary>
    Private m_lossParamApFields As ApFields
    ''' <summary>
    ''' Never cleared. Repeated ParameterInfo calls only add tags that are not already present, so
    ''' it keeps growing across configuration changes within one instance.
    ''' </summary>
    Private m_apFieldsSubbasin As ApFields ' output subbasin params table fields

    Public Sub New()
        MyBase.New()
        ' Must exist before ParameterInfo, which looks up each tag in this collection before
        ' adding it.
        m_apFieldsSubbasin = New ApFields

    End Sub
#Region " IGPFunction Interfaces "
    ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Name = "SubbasinParametersFromFeatures"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            DisplayName = "Subbasin Parameters From Features"
        End Get
    End Property

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName
        Get
            ' Resolves the tool name through the GeoHMS function factory, using the same string
            ' that Name returns.
            Dim pNameFactory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            FullName = pNameFactory.GetFunctionName("SubbasinParametersFromFeatures")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction2.GetRenderer
        GetRenderer = Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        IsLicensed = True
    End Function

    ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction2.DialogCLSID
        Get
            'Nothing implies the standard Tool dialog.
            DialogCLSID = Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the tool's parameter list in the order the index fields record: subbasin layer,
    ''' parameter layer, parameter tag, parameter field, derived output. As a side effect it
    ''' refreshes the config manager, both field sets and m_apFieldsSubbasin, which UpdateParameters
    ''' and Execute read later.
    ''' </summary>
    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction2.ParameterInfo
        Get
            Dim configApLayer As ApFramework9.ApLayer
            Dim pGPParam As IGPParameterEdit3
            Dim parameters As IArray
            Dim pFromToTbl As IGPDomain
            Dim i As Integer
            Dim FunctionName As String
            Dim provider As MSXML2.IXMLDOMNode
            Dim subNode As MSXML2.IXMLDOMNode
            Dim paramNode As MSXML2.IXMLDOMNode
            Dim apFieldItem As ApFramework9.ApField
            Dim paramApField As ApFramework9.ApField
            Dim lossApFields As ApFields
            Try
                ' This is the only place m_gpUtilities is created, which is why Validate calls
                ' this getter first.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If
                'read function arguments from the configuration file
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApFramework9.ApConfig.appPath & "GARNEMEXGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap()
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If

                parameters = New ESRI.ArcGIS.esriSystem.ArrayClass
                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim pOutGPParam As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter

                'create input subbasin features param
                configApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subbasin", FunctionName, True)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", configApLayer, "in_subbasin_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pGPParam)
                m_subbasinIndex = 0

                'create input parameter features param
                configApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ParamLayer", FunctionName, True)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", configApLayer, "in_param_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pGPParam)
                m_paramLayerIndex = 1

                ' The XPath selects the ApFields block inside CommonParams. If the block is
                ' missing, m_paramApFields keeps its previous value, which is Nothing after an
                ' Execute.
                paramNode = m_apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "SubbasinParams", "CommonParams/ApFields[@TagName='ApFields']", "")
                If Not paramNode Is Nothing Then
                    m_paramApFields = m_apProgMgr.GetApFields(paramNode)
                End If
                ' Each child of LossMethods is one provider. Several providers may be current at
                ' the same time.
                subNode = m_apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "SubbasinParams", "LossMethods", "")
                If Not subNode Is Nothing Then
                    For i = 0 To subNode.childNodes.length - 1
                        provider = subNode.childNodes.item(i)
                        ' Only providers marked Current="True" contribute. Child nodes without
                        ' that attribute, such as comments, are skipped.
                        If Not provider.attributes Is Nothing AndAlso Not provider.attributes.getNamedItem("Current") Is Nothing AndAlso provider.attributes.getNamedItem("Current").text = "True" Then
                            paramNode = provider.selectSingleNode("ApFields[@TagName='ApFields']")
                            If Not paramNode Is Nothing Then
                                lossApFields = m_apProgMgr.GetApFields(paramNode)
                                ' The first current provider's collection is adopted as is. Later
                                ' providers only add tags that are not already present, so when a
                                ' tag repeats, the earlier provider's definition wins.
                                If m_lossParamApFields Is Nothing Then
                                    m_lossParamApFields = lossApFields
                                Else
                                    For Each apFieldItem In lossApFields
                                        paramApField = m_lossParamApFields.GetApFieldByTagName(apFieldItem.TagName)
                                        If paramApField Is Nothing Then
                                            m_lossParamApFields.Add(apFieldItem, apFieldItem.TagName)
                                        End If
                                    Next
                                End If

                            End If
                        End If
                    Next
                End If
                ' With no field definitions at all, the list ends early with a string parameter
                ' whose text reports the configuration problem. The tag, field and output
                ' parameters are then never created, and the index fields keep their old values.
                If m_paramApFields Is Nothing And m_lossParamApFields Is Nothing Then
                    pGPParam = ApConfigGP.GetGPParameterString("", _
                    "parameter", "SubbasinParams node under ApFunctions not defined correctly!", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                    parameters.Add(pGPParam)
                    Return parameters
                End If

                'create input field name domain
                Dim paramApLayers As ApLayers = New ApLayers
                Dim paramTagNames() As String
                Dim iTagName As Integer = 0
                ' Starts with one slot. The tag list grows by one ReDim Preserve per field, so
                ' with 3 common and 2 loss fields it ends with 5 entries (indexes 0 to 4).
                ReDim paramTagNames(0)

                ' Each configured tag becomes both a choice in the tag domain and a Double output
                ' field that is created if missing on the subbasin layer.
                If Not m_paramApFields Is Nothing Then
                    For Each apFieldItem In m_paramApFields
                        ReDim Preserve paramTagNames(iTagName)
                        paramTagNames(iTagName) = apFieldItem.TagName
                        iTagName = iTagName + 1
                        Dim apSourceField As ApField
                        ' Create only builds the ApField. The following lookup stops a tag already
                        ' held from being added a second time.
                        apSourceField = m_apFieldsSubbasin.Create(apFieldItem.TagName, ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeDouble, Nothing, Nothing, 0, 2, Nothing, 1)
                        paramApField = m_apFieldsSubbasin.GetApFieldByTagName(apSourceField.TagName)
                        If paramApField Is Nothing Then
                            m_apFieldsSubbasin.Add(apSourceField, apSourceField.TagName)
                        End If
                    Next
                End If
                ' A tag found in both the common and loss sets appears twice in the domain list
                ' but only once in m_apFieldsSubbasin.
                If Not m_lossParamApFields Is Nothing Then
                    For Each apFieldItem In m_lossParamApFields
                        ReDim Preserve paramTagNames(iTagName)
                        paramTagNames(iTagName) = apFieldItem.TagName
                        iTagName = iTagName + 1
                        Dim apSourceField As ApField
                        apSourceField = m_apFieldsSubbasin.Create(apFieldItem.TagName, ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeDouble, Nothing, Nothing, 0, 2, Nothing, 1)
                        paramApField = m_apFieldsSubbasin.GetApFieldByTagName(apSourceField.TagName)
                        If paramApField Is Nothing Then
                            m_apFieldsSubbasin.Add(apSourceField, apSourceField.TagName)
                        End If
                    Next
                End If
                ' The chosen tag names the subbasin field that the worker writes the result into.
                pFromToTbl = ApConfigGP.ReturnStringDomain(paramTagNames)
                'create parameter tag parameter
                pGPParam = ApConfigGP.GetGPParameterStringDomain(pFromToTbl, "", "param_tag", "Parameter Tag", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameters.Add(pGPParam)
                m_paramTagIndex = 2

                'create parameter field parameter
                pFromToTbl = ApConfigGP.ReturnNumericFieldDomain
                pGPParam = ApConfigGP.GetGPParameterField(pFromToTbl, "", "param_field", "Parameter Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pGPParam.AddDependency("in_param_features")
                parameters.Add(pGPParam)
                m_paramFieldIndex = 3

                'create output subbasin features param
                pOutGPParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_subbasin_features", "Output Subbasin Features")
                parameters.Add(pOutGPParam)
                m_outputIndex = 4

                Return parameters

            Catch ex As Exception
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            Finally
                ' Drops the XML node references and forces a collection, so released COM wrappers
                ' are finalized before the dialog continues.
                paramNode = Nothing
                subNode = Nothing
                provider = Nothing
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Standard GP validation sequence: make sure a parameter definition exists, optionally update
    ''' dependent parameters, run internal validation, then post custom messages. Exceptions are
    ''' logged, and Validate then returns Nothing.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            'Internally validate.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            ' UpdateParameters has replaced m_parameters with paramvalues, so after an update
            ' InternalValidate receives the current values array as the definition as well.
            Validate = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, Validate)
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the subbasin layer description with every configured parameter field. Then it
    ''' refreshes the input's field info and derives the output parameter from the input.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

            '' create outsubbasin parameters fields 
            Dim apLayersSubbasin As New ApFramework9.ApLayers
            ' The tag "Subbasin" is what GetApLayer and the worker use to find this layer.
            Dim pApLayer As ApLayer = apLayersSubbasin.Create("Subbasin", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)
            Dim apFieldsSubbasin As ApFields = pApLayer.Fields
            Dim apFieldItem As ApField

            ' The loop changes MustExist on the ApField objects held in m_apFieldsSubbasin
            ' themselves, not on copies made here.
            For Each apFieldItem In m_apFieldsSubbasin
                apFieldItem.MustExist = ApFieldMustExist.apFieldCreateIfMissing
                apFieldsSubbasin.Add(apFieldItem, apFieldItem.TagName)
            Next
            apLayersSubbasin.Add(pApLayer, pApLayer.TagName)

            'read input subbasin features
            Dim pGPParam As IGPParameter
            Dim pGPValue As IGPValue
            Dim pParamApLayer As ApFramework9.ApLayer
            pGPParam = paramvalues.Element(m_subbasinIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            ' Field info is pushed only once a subbasin layer has been chosen. The output update
            ' below runs either way.
            If Not pGPValue.IsEmpty() Then
                pParamApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(pGPParam, pApLayer, pParamApLayer)
            End If

            'update output param
            Dim pOutGPParam As IGPParameter
            ' The output parameter takes its description from the subbasin input, which is the
            ' feature class the worker edits in place.
            pOutGPParam = paramvalues.Element(m_outputIndex)
            ApConfigGP.UpdateOutputDETableWithInput(pGPParam, pOutGPParam)

            Exit Sub
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Adds no messages of its own. It only stops early when the message passed in is already an
    ''' error.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            Dim Msg As IGPMessage = Messages
            If Msg.IsError Then Exit Sub
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the two chosen layers into ApLayers through the configuration, then runs the
    ''' worker. A resolution error or a worker error is reported as GP error code 2. Exceptions are
    ''' logged and reported too.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.Execute
        Dim pGPParameter As IGPParameter
        Dim pGPValue As IGPValue
        Dim inputApLayers, subbasinFeatureLayers As ApLayers
        Dim debugLevel As Integer
        Dim ahLayerGPValues As Hashtable
        Dim sErrorString As String

        Try
            '   Populate ArcHydro workspace information
            If ApConfigGP.ApProgMgrInMap Is Nothing Then
                m_apProgMgr = New ApProgWorkMgr
                m_ahdName = ApFramework9.ApConfig.appPath & "GARNEMEXGeoHMS.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_apProgMgr = ApConfigGP.ApProgMgrInMap()
                m_configNodeName = "GeoHMSConfig"
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
            End If
            debugLevel = m_apProgMgr.iProgDebug
            ahLayerGPValues = New Hashtable

            inputApLayers = New ApFramework9.ApLayers
            Dim inputApLayer As ApFramework9.ApLayer
            Dim apFieldItem As ApFramework9.ApField
            Dim layerApFields As ApFields

            pGPParameter = paramvalues.Element(m_subbasinIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParameter)

            '' create output subbasin parameters fields
            inputApLayer = inputApLayers.Create("Subbasin", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)
            layerApFields = inputApLayer.Fields
            apFieldItem = layerApFields.Create("HYDROID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            layerApFields.Add(apFieldItem, apFieldItem.TagName)
            For Each apFieldItem In m_apFieldsSubbasin
                apFieldItem.MustExist = ApFieldMustExist.apFieldCreateIfMissing
                layerApFields.Add(apFieldItem, apFieldItem.TagName)
            Next

            inputApLayers.Add(inputApLayer, inputApLayer.TagName)

            '   The 'to' layer
            ahLayerGPValues.Add(inputApLayer.TagName, pGPValue)
            pGPParameter = paramvalues.Element(m_paramLayerIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParameter)

            '   The parameter layer
            inputApLayer = inputApLayers.Create("ParamLayer", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)
            layerApFields = inputApLayer.Fields
            inputApLayers.Add(inputApLayer, inputApLayer.TagName)
            ahLayerGPValues.Add(inputApLayer.TagName, pGPValue)

            '   param tag name and param field name
            Dim paramTag, paramField As ESRI.ArcGIS.Geodatabase.IGPValue
            ' Both values are read as text. The tag is the output field tag, and the field is the
            ' source column name on the parameter layer.
            pGPParameter = paramvalues.Element(m_paramTagIndex)
            paramTag = m_gpUtilities.UnpackGPValue(pGPParameter)
            pGPParameter = paramvalues.Element(m_paramFieldIndex)
            paramField = m_gpUtilities.UnpackGPValue(pGPParameter)
            ' Pairs each described ApLayer with the layer the user picked. Problems come back
            ' through sErrorString rather than as an exception.
            subbasinFeatureLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, inputApLayers, ahLayerGPValues, sErrorString)

            If sErrorString <> "" Then
                message.AddError(2, sErrorString)
                Exit Sub
            End If

            ' Only sErrorString (the worker's exMessage) decides success here. The success text
            ' the worker returns is not used.
            SubbasinParamsFromFeaturesWk(subbasinFeatureLayers, paramTag.GetAsText, paramField.GetAsText, m_ahProjName, m_apProgMgr.iProgDebug, trackcancel, message, sErrorString)
            If sErrorString <> "" Then
                message.AddError(2, sErrorString)
                Exit Sub
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            message.AddError(2, ex.ToString)
        Finally
            ' Clearing these makes the next ParameterInfo rebuild the configured field sets from
            ' scratch.
            m_paramApFields = Nothing
            m_lossParamApFields = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Computes the chosen parameter for every subbasin. An intersection feature class named
    ''' "&lt;param layer&gt;_&lt;subbasin layer&gt;" in the subbasin workspace's target dataset
    ''' holds, for each overlap piece, the parameter OID (KEYFROM), the subbasin OID (KEYTO), and
    ''' the piece area as a percentage of each (PCTFROM, PCTTO). That class is built on the first
    ''' run and reused afterwards. Each subbasin then gets the sum over its pieces of PCTTO/100
    ''' times the parameter value. Errors and cancellation are returned through exMessage.
    ''' </summary>
    Private Function SubbasinParamsFromFeaturesWk(ByVal inputApLayers As ApFramework9.ApLayers, ByVal paramTagName As String, ByVal paramFieldName As String, ByVal mapName As String, ByVal debugLevel As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String
        Dim subbasinFC, paramLayerFC As IFeatureClass
        Dim subbasinApLayer, paramApLayer As ApFramework9.ApLayer
        Dim subbasinFCur As IFeatureCursor
        Dim gp As GeoProcessor
        Dim gpUtilities As IGPUtilities2  'gp utility to open feature class from geodataset
        Dim subbasinField, totalParamField As ApField
        Dim subbasinFeature, fromFeature As IFeature
        Dim fromParamValue, toAreaValue As Object
        Dim pDsSubbasin As IDataset
        Dim pWorkspace As IWorkspace
        Dim intersectFC As IFeatureClass
        Dim pVarArray As IVariantArray
        Dim subbasinLayer, paramLayer As IFeatureLayer
        Dim pDisplayTable As IDisplayTable
        Dim fromHydroIDIndex, toHydroIDIndex, fromAreaPCTIndex, toAreaPCTIndex As Integer
        Dim joinedTable As ITable
        Dim relSubbasinParamFrom, relSubbasinParamTo As IRelationshipClass
        Dim pSetFrom, pSetTo As ISet
        Dim fromLayer As IFeatureLayer
        Dim subbasinIndexFrom As Long
        Dim subbasinIndexTo As Long
        Dim paramLayerHydroIDIndex As Long
        Dim paramFieldIndex As Long
        Dim subbasinFilePath As String
        Dim iNum As Long = 0
        Dim success As Boolean
        Dim subbasinAreaIndex, subBasinToAreaIndex As Integer
        Dim pDataset, pTocDS, pJoinedDS As IDataset
        Dim joinedRow As IRow
        Dim paramArea, pieceArea As Double
        Dim joinedCursor As ICursor
        Dim totalParamFieldNum As Double
        Dim subbasinArea As Double
        Dim paramValue As IFeature

        Try
            '   Get IFeatureClasses and ApFields from layer and fields tag names.
            subbasinApLayer = inputApLayers.GetApLayerByTagName("Subbasin")
            subbasinLayer = subbasinApLayer.pLayer
            subbasinFC = subbasinLayer.FeatureClass
            subbasinApLayer.Fields.UpdateFieldsIndex(subbasinFC)
            subbasinField = subbasinApLayer.Fields.GetApFieldByTagName("HYDROID")
            ' UpdateFieldsIndex above ties the tag's ApField to its column index in the subbasin
            ' feature class. The final write uses that index.
            totalParamField = subbasinApLayer.Fields.GetApFieldByTagName(paramTagName)

            paramApLayer = inputApLayers.GetApLayerByTagName("ParamLayer")
            paramLayer = paramApLayer.pLayer
            paramLayerFC = paramLayer.FeatureClass
            paramApLayer.Fields.UpdateFieldsIndex(paramLayerFC)
            gp = New GeoProcessor
            gpUtilities = New GPUtilities
            pDsSubbasin = subbasinFC
            pWorkspace = pDsSubbasin.Workspace
            ' If the intersection does not exist, opening it throws. The exception is swallowed,
            ' so intersectFC stays Nothing and the build branch runs.
            Try
                intersectFC = gpUtilities.OpenFeatureClassFromString(pWorkspace.PathName & "\" & subbasinApLayer.TargetDatasets & "\" & _
                                                                   paramApLayer.Name & "_" & subbasinApLayer.Name)
            Catch ex As Exception
            End Try
            paramLayerHydroIDIndex = paramLayerFC.FindField(paramLayerFC.OIDFieldName)
            subbasinIndexTo = subbasinFC.FindField(subbasinFC.OIDFieldName)
            paramFieldIndex = paramLayerFC.FindField(paramFieldName)

            ' The intersection holds only geometry-based keys and percentages, not parameter
            ' values. A later run with another parameter field can therefore reuse it.
            If intersectFC Is Nothing Then
                messages.AddMessage("Intersecting " & paramLayerFC.AliasName & " with " & subbasinApLayer.Name & "...")
                '   Set AddOutputsToMap option to true.
                success = m_geoProcessor.AddOutputsToMap
                m_geoProcessor.AddOutputsToMap = True

                'set output path
                subbasinFilePath = pWorkspace.PathName & "\" & subbasinApLayer.TargetDatasets & "\" & _
                paramApLayer.Name & "_" & subbasinApLayer.Name
                'Perform intersection
                pVarArray = New VarArray
                ' With "ONLY_FID", Intersect keeps only a FID_<input> column for each input. The
                ' joins below rely on that by using "FID_" & AliasName.
                pVarArray.Add(paramLayerFC.AliasName & " ; " & subbasinFC.AliasName)
                pVarArray.Add(subbasinFilePath)
                pVarArray.Add("ONLY_FID")
                m_geoProcessor.Execute("Intersect_analysis", pVarArray, trackcancel)
                intersectFC = m_gpUtilities.OpenDatasetFromLocation(subbasinFilePath)
                '   remove 'HydroID_1' the field
                If intersectFC.FindField("HydroID_1") <> -1 Then
                    pVarArray = New VarArray
                    pVarArray.Add(subbasinFilePath)
                    pVarArray.Add("HydroID_1")
                    m_geoProcessor.Execute("DeleteField_management", pVarArray, trackcancel)
                End If
                'add key and percentage fields to the intersection
                ESRI.PRIREFEN.ApHydro.GDBHelper.AddFieldToObjectClass(subbasinFilePath, "KEYFROM", "LONG", exMessage)
                ESRI.PRIREFEN.ApHydro.GDBHelper.AddFieldToObjectClass(subbasinFilePath, "KEYTO", "LONG", exMessage)
                ESRI.PRIREFEN.ApHydro.GDBHelper.AddFieldToObjectClass(subbasinFilePath, "PCTFROM", "DOUBLE", exMessage)
                ESRI.PRIREFEN.ApHydro.GDBHelper.AddFieldToObjectClass(subbasinFilePath, "PCTTO", "DOUBLE", exMessage)
                fromLayer = New FeatureLayer
                fromLayer.FeatureClass = intersectFC

                ' Joining the layer to both source classes exposes their area and OID columns
                ' beside each intersection piece in the display table read below.
                ESRI.PRIREFEN.ApHydro.GDBHelper.JoinTableToLayer(fromLayer, paramLayerFC, "FID_" & paramLayerFC.AliasName, paramLayerFC.OIDFieldName, exMessage)
                ESRI.PRIREFEN.ApHydro.GDBHelper.JoinTableToLayer(fromLayer, subbasinFC, "FID_" & subbasinFC.AliasName, subbasinFC.OIDFieldName, exMessage)

                '   Get field indexes
                fromAreaPCTIndex = intersectFC.FindField("PCTFROM")
                toAreaPCTIndex = intersectFC.FindField("PCTTO")
                fromHydroIDIndex = intersectFC.FindField("KEYFROM")
                toHydroIDIndex = intersectFC.FindField("KEYTO")

                '   Start editing session for intersection FC
                m_gpUtilities.SetupEditSession(intersectFC)

                subbasinIndexFrom = paramLayerFC.FindField(paramLayerFC.AreaField.Name)
                subBasinToAreaIndex = CInt(subbasinFC.FindField(subbasinFC.AreaField.Name))
                subbasinAreaIndex = intersectFC.FindField(intersectFC.AreaField.Name)

                messages.AddMessage("Computing area percentage...")
                '   Compute area percentage, set HydroIDs in intersection FC
                pDataset = paramLayerFC
                pJoinedDS = subbasinFC
                pTocDS = intersectFC
                pDisplayTable = fromLayer
                joinedTable = pDisplayTable.DisplayTable
                ' Each joined row is one intersection piece. Its OID is used directly as the
                ' intersection feature's OID.
                joinedCursor = joinedTable.Search(Nothing, False)
                joinedRow = joinedCursor.NextRow
                While Not joinedRow Is Nothing
                    ' On cancel the edit session and the AddOutputsToMap setting are restored
                    ' before returning. The intersection feature class created so far stays in
                    ' place and will be reused on the next run.
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        m_gpUtilities.CleanupEditSession(False)
                        m_geoProcessor.AddOutputsToMap = success
                        Exit Function
                    End If

                    subbasinFeature = intersectFC.GetFeature(joinedRow.OID)

                    ' Joined columns are qualified as "<BrowseName>.<field>", so each source's
                    ' area and OID are found by name for every row.
                    paramArea = joinedRow.Value(joinedTable.FindField(pDataset.BrowseName & "." & paramLayerFC.AreaField.Name))
                    pieceArea = joinedRow.Value(joinedTable.FindField(pTocDS.BrowseName & "." & intersectFC.AreaField.Name))
                    subbasinFeature.Value(fromHydroIDIndex) = joinedRow.Value(joinedTable.FindField(pDataset.BrowseName & "." & paramLayerFC.OIDFieldName))
                    ' Piece area as a percentage of its parameter polygon. For example, a 2 km²
                    ' piece of an 8 km² polygon gives 25. The operands are Double, so a zero area
                    ' gives Infinity or NaN rather than an exception.
                    subbasinFeature.Value(fromAreaPCTIndex) = pieceArea / paramArea * 100
                    subbasinFeature.Store()

                    subbasinArea = joinedRow.Value(joinedTable.FindField(pJoinedDS.BrowseName & "." & subbasinFC.AreaField.Name))
                    subbasinFeature.Value(toHydroIDIndex) = joinedRow.Value(joinedTable.FindField(pJoinedDS.BrowseName & "." & subbasinFC.OIDFieldName))

                    ' Piece area as a percentage of its subbasin. For example, a 4 km² piece in a
                    ' 10 km² subbasin gives 40. This value is the weight used in the totals.
                    subbasinFeature.Value(toAreaPCTIndex) = pieceArea / subbasinArea * 100
                    subbasinFeature.Store()
                    iNum = iNum + 1
                    ' Every 1000 stored pieces the edit session is closed and a collection is
                    ' forced, releasing COM objects, before editing starts again.
                    If (iNum = 1000) Then
                        m_gpUtilities.CleanupEditSession(False)

                        ''free unmanaged resource
                        GC.Collect()
                        System.GC.WaitForPendingFinalizers()

                        m_gpUtilities.SetupEditSession(intersectFC)
                        iNum = 0
                    End If
                    '   Get next area polygon
                    joinedRow = joinedCursor.NextRow
                End While

                '   Stop editing session for intersection FC
                m_gpUtilities.CleanupEditSession(False)

                '   Reset AddOutputsToMap option.
                m_geoProcessor.AddOutputsToMap = success
            Else
                '   Get field indexes
                fromAreaPCTIndex = intersectFC.FindField("PCTFROM")
                toAreaPCTIndex = intersectFC.FindField("PCTTO")
                fromHydroIDIndex = intersectFC.FindField("KEYFROM")
                toHydroIDIndex = intersectFC.FindField("KEYTO")
            End If
            '   Join intersection with from and to areas and begin computing total parameter values.
            messages.AddMessage("Joining 'from' feature class...")
            ' Both relationships are built in memory from the stored keys. This lets each subbasin
            ' find its pieces through KEYTO, and each piece find its parameter polygon through
            ' KEYFROM.
            relSubbasinParamFrom = ESRI.PRIREFEN.ApHydro.GDBHelper.JoinObjectClassesInMemory(intersectFC, paramLayerFC, esriRelCardinality.esriRelCardinalityOneToOne, "KEYFROM", paramLayerFC.OIDFieldName, exMessage)
            messages.AddMessage("Joining 'to' feature class...")
            relSubbasinParamTo = ESRI.PRIREFEN.ApHydro.GDBHelper.JoinObjectClassesInMemory(intersectFC, subbasinFC, esriRelCardinality.esriRelCardinalityOneToOne, "KEYTO", subbasinFC.OIDFieldName, exMessage)

            '   Compute the subbasin parameter.
            messages.AddMessage("Computing subbasin parameter...")
            ' Results are written straight into the input subbasin feature class, so that class
            ' must be editable.
            m_gpUtilities.SetupEditSession(subbasinFC)
            subbasinFCur = subbasinFC.Search(Nothing, False)
            subbasinFeature = subbasinFCur.NextFeature
            While Not subbasinFeature Is Nothing
                '   Get set of intersection features
                pSetTo = relSubbasinParamTo.GetObjectsRelatedToObject(subbasinFeature)
                pSetTo.Reset()

                '   Loop through intersection features
                fromFeature = pSetTo.Next

                '   Put value in the total param field
                totalParamFieldNum = 0.0
                While Not fromFeature Is Nothing
                    toAreaValue = fromFeature.Value(toAreaPCTIndex)
                    '   Make sure area percentage is not null.
                    If Not IsDBNull(toAreaValue) Then
                        pSetFrom = relSubbasinParamFrom.GetObjectsRelatedToObject(fromFeature)
                        pSetFrom.Reset()

                        '   Get related parameter feature
                        paramValue = pSetFrom.Next

                        If Not paramValue Is Nothing Then
                            fromParamValue = paramValue.Value(paramFieldIndex)

                            ' For example, pieces of 40% with value 50 and 60% with value 80 give
                            ' 0.4·50 + 0.6·80 = 68. A null parameter value is skipped without
                            ' rescaling the other weights, so the total can fall below a true
                            ' average.
                            If Not IsDBNull(fromParamValue) Then
                                '   Totalparam += toAreaValue / 100 * fromParamValue
                                totalParamFieldNum = totalParamFieldNum + toAreaValue / 100 * fromParamValue
                            End If
                        End If
                        '   Release pSetFrom iter
                        ReleaseComObject(pSetFrom)
                        pSetFrom = Nothing
                    End If
                    fromFeature = pSetTo.Next
                End While
                ' Writes into the field chosen through "Parameter Tag", overwriting any earlier
                ' value.
                subbasinFeature.Value(totalParamField.index) = totalParamFieldNum
                subbasinFeature.Store()

                ''clean up the pSet every 1000 records
                iNum = iNum + 1
                If (iNum = 1000) Then
                    m_gpUtilities.CleanupEditSession(False)

                    ''free unmanaged resource
                    GC.Collect()
                    System.GC.WaitForPendingFinalizers()

                    m_gpUtilities.SetupEditSession(subbasinFC)
                    iNum = 0
                End If
                ' Each relationship result set is released per subbasin, so COM objects do not
                ' pile up over large feature classes.
                ReleaseComObject(pSetTo)
                pSetTo = Nothing
                subbasinFeature = subbasinFCur.NextFeature
            End While
            m_gpUtilities.CleanupEditSession(False)
            ' exMessage may already hold helper errors from the build branch, and those replace
            ' the success text.
            If exMessage = "" Then
                Return paramFieldName & " value computed successfully!"
            Else
                Return exMessage
            End If


        Catch ex As Exception
            exMessage = ex.ToString
            Try
                m_gpUtilities.CleanupEditSession(False)
            Catch
            End Try
            Return exMessage
        Finally
            If Not subbasinFCur Is Nothing Then
                ReleaseComObject(subbasinFCur)
            End If
            If Not relSubbasinParamFrom Is Nothing Then
                ReleaseComObject(relSubbasinParamFrom)
            End If
            If Not relSubbasinParamTo Is Nothing Then
                ReleaseComObject(relSubbasinParamTo)
            End If
            If Not fromLayer Is Nothing Then
                ReleaseComObject(fromLayer)
            End If
            If Not joinedCursor Is Nothing Then
                ReleaseComObject(joinedCursor)
            End If
        End Try

    End Function

    ''' <summary>
    ''' These IGPFunction members forward to their IGPFunction2 counterparts, so both interfaces
    ''' give the same answers and run the same code.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property

    ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return DialogCLSID
        End Get
    End Property

    ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return DisplayName
        End Get
    End Property

    Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return FullName
        End Get
    End Property

    ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return HelpContext
        End Get
    End Property

    ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return HelpFile
        End Get
    End Property

    Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return IsLicensed()
    End Function

    ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return MetadataFile
        End Get
    End Property

    ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return Name
        End Get
    End Property

    Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region

End Class
End Namespace
