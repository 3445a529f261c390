' Exposes a geoprocessing tool that rasterizes one subbasin parameter field of a polygon feature
' layer into a grid bounded by, and snapped to, a raw DEM. ParameterInfo reads the XML
' configuration through a progress manager and builds six parameters. It records each parameter's
' position in index fields and offers as tag choices the common subbasin fields plus the fields of
' the current loss method. Validate caches that parameter list, and UpdateParameters sets the
' output raster to the layer named by the chosen tag's APLAYER setting. Execute resolves the
' chosen data into ApLayers and hands them to FeatureToRasterWk, which sets the extent environment
' and runs the FeatureToRaster_conversion tool. The IGPFunction members at the end only forward to
' their IGPFunction2 counterparts.
Imports ESRI.PRIREFEN.HECGeoHMS9
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports System.Windows.Forms
Imports System.Math
Imports ESRI.ArcGIS.esriSystem
Imports ApFramework9
Imports MSXML2
Imports VB = Microsoft.VisualBasic
Imports ESRI.ArcGIS.Catalog
Imports System.IO

Namespace HECGeoHMS9
''' <summary>
''' Implements both geoprocessing function interfaces. The index fields and ApFields collections
''' filled by ParameterInfo are read later by UpdateParameters and Execute on the same instance.
''' </summary>
Public Class GPFeatureToRaster
    Implements IGPFunction2

#Region "Class level variables"
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    Private m_metaDataFile As String = "FeatureToRaster_geohms.xml"
    ''' <summary>
    ''' Returned by HelpContext as the topic within HelpFile.
    ''' </summary>
    Private m_helpContextID As Long = 60030018
    ''' <summary>
    ''' m_ahProjName is assigned only when a map-resident progress manager exists; otherwise it
    ''' keeps its previous value, which is Nothing on a fresh instance.
    ''' </summary>
    Private m_ahdName, m_ahProjName As String
    Private m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Holds the node name returned by LoadXml for a standalone document, or GeoHMSConfig when the
    ''' map's manager is used.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions (0 to 5) of each parameter in the array built by ParameterInfo. UpdateParameters
    ''' and Execute index paramvalues with them, so they must match the order in which ParameterInfo
    ''' adds parameters.
    ''' </summary>
    Private m_paramLayerIndex, m_paramTagIndex, m_paramFieldIndex, m_paramGridIndex, m_rawdemIndex, m_cellsizeIndex As Integer

    Private m_hmsConfig As HMSConfig
    Private m_utilsGen As New ApFramework9.ApUtilsGen
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' Fields listed under SubbasinParams/CommonParams; searched first whenever a tag is resolved.
    ''' </summary>
    Private m_paramApFields As ApFramework9.ApFields
    ''' <summary>
    ''' Field for the chosen tag; it defaults to the first tag offered and is replaced in
    ''' UpdateParameters.
    ''' </summary>
    Private m_paramApField As ApFramework9.ApField
    ''' <summary>
    ''' Fields of the loss method whose Current attribute is True; searched only when a tag is not
    ''' found among the common fields.
    ''' </summary>
    Private m_lossParamApFields As ApFramework9.ApFields
#End Region

#Region "IGPFunction2 Implementations "
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "FeatureToRaster"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Feature To Raster"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName
        Get
            ' Resolves this function's name object through the GeoHMS function factory using the
            ' Name value, so the two must agree.
            Dim pFunctionFactory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return pFunctionFactory.GetFunctionName(Name)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the parameter list anew on each read. As a side effect it sets the progress manager,
    ''' config node, field collections, default field and parameter indexes that the other members
    ''' use.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities =
                    New GPUtilities
                '::Add progress manager in map's document if (running map dependent tools) otherwise look for AHD doc
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath + "GARNEMEXGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim rArray As IArray = New Array
                Dim param As IGPParameterEdit3 = New GPParameter
                Dim paramGrid As IGPParameterEdit3 = New GPParameter

                Dim pApLayer As ApLayer
                Dim fieldName As String
                'Parameter layer
                pApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ParamLayer", fieldName, True)
                param = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_param_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                rArray.Add(CType(param, IGPParameter))
                m_paramLayerIndex = 0
                ' Common parameter fields come from the SubbasinParams function node; when the
                ' node is missing, m_paramApFields stays as it was.
                Dim bApFields As MSXML2.IXMLDOMNode = m_apProgMgr.GetFunctionParamNode(ApConfig.configNodeName, "SubbasinParams", "CommonParams/ApFields[@TagName='ApFields']")
                If Not bApFields Is Nothing Then
                    m_paramApFields = m_apProgMgr.GetApFields(bApFields)
                End If

                Dim oLossNodeList As MSXML2.IXMLDOMNode = m_apProgMgr.GetFunctionParamNode(ApConfig.configNodeName, "SubbasinParams", "LossMethods")
                Dim i As Integer
                If Not oLossNodeList Is Nothing Then
                    ' Scans every loss method child node. If more than one has Current set to the
                    ' text True (compared case-sensitively), the last one's fields are kept,
                    ' because each match overwrites m_lossParamApFields.
                    For i = 0 To oLossNodeList.childNodes.length - 1
                        Dim oNode As MSXML2.IXMLDOMNode = oLossNodeList.childNodes.item(i)
                        If Not oNode.attributes Is Nothing AndAlso Not oNode.attributes.getNamedItem("Current") Is Nothing AndAlso oNode.attributes.getNamedItem("Current").text = "True" Then
                            Dim oNewParamFields As MSXML2.IXMLDOMNode = oNode.selectSingleNode("ApFields[@TagName='ApFields']")
                            If Not oNewParamFields Is Nothing Then
                                m_lossParamApFields = m_apProgMgr.GetApFields(oNewParamFields)
                            End If
                        End If
                    Next
                End If


                ' When neither field set is found, the returned list holds only the feature layer
                ' and a string parameter carrying an error text, and the later index fields are
                ' not set.
                If m_paramApFields Is Nothing And m_lossParamApFields Is Nothing Then
                    param = ApConfigGP.GetGPParameterString("", "parameter", "SubbasinParams node under ApFunctions not defined correctly!", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeRequired)
                    rArray.Add(CType(param, IGPParameter))
                    Return rArray
                End If


                Dim i1 As Integer = 0
                Dim pApLayers As New ApLayers
                Dim pApField As ApFramework9.ApField
                ' Grows by one slot per tag with ReDim Preserve, common tags first and then loss
                ' tags. For common tags A and B and loss tag C, the list is A, B, C, and A becomes
                ' both the default field and the initial domain value.
                Dim resultNames(0) As String
                Dim pStringDomain As IGPDomain
                If Not m_paramApFields Is Nothing Then
                For Each pApField In m_paramApFields
                    ReDim Preserve resultNames(i1)
                    resultNames(i1) = pApField.TagName
                    i1 += 1
                    If i1 = 1 Then
                        m_paramApField = pApField 'default parameter field
                    End If
                Next
                End If
                If Not m_lossParamApFields Is Nothing Then
                    For Each pApField In m_lossParamApFields
                        ReDim Preserve resultNames(i1)
                        resultNames(i1) = pApField.TagName
                        i1 += 1
                        ' i1 equals 1 here only when no common tag was added, so a loss tag
                        ' becomes the default only in that case.
                        If i1 = 1 Then
                            m_paramApField = pApField 'default parameter field
                        End If
                    Next
                End If
                pStringDomain = ApConfigGP.ReturnStringDomain(resultNames)
                ' A string domain restricts the tag parameter to the collected names, and it
                ' starts at the first one.
                param = ApConfigGP.GetGPParameterStringDomain(pStringDomain, resultNames(0), "param_tag", "Parameter Tag", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                rArray.Add(CType(param, IGPParameter))
                m_paramTagIndex = 1
                'Parameters aField
                Dim pDomain As IGPDomain = ApConfigGP.ReturnNumericFieldDomain
                ' Optional numeric field chosen from the parameter layer. The dependency on
                ' in_param_features makes its field list follow parameter 0, and its text is
                ' passed to the conversion as the value field.
                param = ApConfigGP.GetGPParameterField(pDomain, "", "param_field", "Parameter Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                param.AddDependency("in_param_features")
                rArray.Add(CType(param, IGPParameter))
                m_paramFieldIndex = 2

                'this replacement grid will serve as the source for the output and extent settings of the FTR function.
                pApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", fieldName, True)
                ' The raw DEM raster supplies the extent, the snap path and the fallback cell size
                ' in FeatureToRasterWk.
                param = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_rawdem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                param.DisplayName = "Input Raster Dataset for Snap and Extent"
                rArray.Add(CType(param, IGPParameter))
                m_rawdemIndex = 3

                'Output Grid
                Dim sParamLayer As String = m_paramApField.GetAdditionalParams.GetValueString("APLAYER")
                pApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, sParamLayer, fieldName, True)
                paramGrid = ApConfigGP.GetGPParameterFromApLayer(fieldName, pApLayer, "out_param_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paramGrid.DisplayName = "Output Raster"
                rArray.Add(CType(paramGrid, IGPParameter))
                m_paramGridIndex = 4

                'Input raster cellsize 
                param = ApConfigGP.GetGPParameterDouble(1, 0, "in_cellsize", "Input Raster Cellsize", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, -999)
                param.Value = Nothing
                rArray.Add(CType(param, IGPParameter))
                m_cellsizeIndex = 5

                Return rArray
            Catch ex As Exception
                ' Errors are logged, and the getter then ends without returning an array.
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            Finally
                ' Runs on every exit from the getter: it forces a collection and waits for
                ' finalizers, so finalizable objects dropped here, such as COM wrappers, are
                ' finalized before control returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Calls UpdateParameters (only when updateValues is set), then the utilities' internal
    ''' validation against the cached definitions, then UpdateMessages. In this order the internal
    ''' checks see the updated output value and messages are adjusted last.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction2.Validate
        Try
            ' The first call caches the definitions. Reading ParameterInfo here also creates
            ' m_gpUtilities and sets the index fields that the later steps depend on.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo

            'Update any parameters based on the values of other 
            'parameters. Never update the parameters directly in the array returned by the
            'ParameterInfo property, because this does not always represent the parameters that the 
            'user has supplied.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            'Internal validation.
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'Update any messages based on other parameter values after 
            'internal validation.
            UpdateMessages(paramvalues, envMgr, msgs)

            Return msgs
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the selected tag in the common fields, then in the loss fields, and writes the
    ''' layer named by that field's APLAYER value into the output raster parameter. A tag present in
    ''' both collections resolves to the common one. Any exception is caught and ignored, so the
    ''' output keeps its previous value.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try

            If m_gpUtilities Is Nothing Then m_gpUtilities =
                                New GPUtilities
            Dim pGPParam As IGPParameter = CType(paramvalues.Element(m_paramTagIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            Dim pGPParamOutGrid As IGPParameterEdit3 = CType(CType(paramvalues.Element(m_paramGridIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter), IGPParameterEdit3)
            Dim pGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim paramTag As String = pGPValue.GetAsText
            m_paramApField = m_paramApFields.GetApFieldByTagName(paramTag)

            If m_paramApField Is Nothing Then
                m_paramApField = m_lossParamApFields.GetApFieldByTagName(paramTag)
            End If
            Dim sParamLayer As String = m_paramApField.GetAdditionalParams.GetValueString("APLAYER")
            Dim fieldName As String
            Dim oApLayer As ApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, sParamLayer, fieldName, True)
            ' The output value is built from the resolved layer and field name; assigning it to
            ' the output parameter is what changes the shown output raster.
            Dim pGPOutValue As IGPValue = ApConfigGP.GPValueFromApLayer(fieldName, oApLayer, esriGPParameterDirection.esriGPParameterDirectionOutput)
            pGPParamOutGrid.Value = pGPOutValue

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns at once when internal validation produced an error; no further checks follow in
    ''' either case.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            'If the internal validation results in errors, do not
            'continue on with the rest of the validation. 
            Dim msg As IGPMessage = Messages
            If msg.IsError Then Exit Sub
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the progress-manager choice from ParameterInfo, then collects the raw DEM, parameter
    ''' layer and output raster values keyed by layer tag. It resolves them into configured ApLayers
    ''' and runs the conversion, reporting each failure as an error message with code 2.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.Execute
        Try
            Dim sRtn As String
            '::Add progress manager in map's document
            If ApConfigGP.ApProgMgrInMap Is Nothing Then
                m_apProgMgr = New ApProgWorkMgr
                m_ahdName = ApConfig.appPath + "GARNEMEXGeoHMS.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_apProgMgr = ApConfigGP.ApProgMgrInMap
                m_configNodeName = "GeoHMSConfig"
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim iDebug As Integer = m_apProgMgr.iProgDebug

            ' hTab maps each ApLayer tag to the GP value the user supplied;
            ' GetApLayersByGPValueCollection uses it to bind the template layers to actual data.
            Dim hTab As New Hashtable
            Dim pApLayers As ApLayers
            Dim pApLayer As ApLayer
            Dim pApField As ApFramework9.ApField
            pApLayers = New ApLayers


            'RawDEM
            Dim paramRawDEM As IGPParameter = CType(paramvalues.Element(m_rawdemIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            Dim pGPRawDEM As IGPValue = m_gpUtilities.UnpackGPValue(paramRawDEM)
            ' The tags RawDEM and ParamLayer must match the names FeatureToRasterWk looks up.
            pApLayer = pApLayers.Create("RawDEM")
            pApLayers.Add(pApLayer)
            hTab.Add(pApLayer.TagName, pGPRawDEM)

            ' Input Parameter Layer
            Dim paramLayer As IGPParameter = CType(paramvalues.Element(m_paramLayerIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            Dim pGPParamLayer As IGPValue = m_gpUtilities.UnpackGPValue(paramLayer)
            pApLayer = pApLayers.Create("ParamLayer")
            pApLayers.Add(pApLayer)
            hTab.Add(pApLayer.TagName, pGPParamLayer)


            'param tag
            Dim paramTag As IGPParameter = CType(paramvalues.Element(m_paramTagIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            Dim pGPParamTag As IGPValue = m_gpUtilities.UnpackGPValue(paramTag)

            'Param Field
            Dim paramField As IGPParameter = CType(paramvalues.Element(m_paramFieldIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            Dim pGPParamField As IGPValue = m_gpUtilities.UnpackGPValue(paramField)

            'cell size
            Dim cParamField As IGPParameter = CType(paramvalues.Element(m_cellsizeIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            Dim pGPCellSize As IGPValue = m_gpUtilities.UnpackGPValue(cParamField)


            ' Uses the same lookup order as UpdateParameters: common fields, then loss fields. The
            ' APLAYER value names both the output ApLayer and the tag that FeatureToRasterWk
            ' searches for.
            pApField = m_paramApFields.GetApFieldByTagName(pGPParamTag.GetAsText)
            If pApField Is Nothing Then
                pApField = m_lossParamApFields.GetApFieldByTagName(pGPParamTag.GetAsText)
            End If
            Dim sParamLayer As String = pApField.GetAdditionalParams.GetValueString("APLAYER")

            'Output Grid
            Dim oParamGrid As IGPParameter = CType(paramvalues.Element(m_paramGridIndex), ESRI.ArcGIS.Geoprocessing.IGPParameter)
            Dim pGPParamGrid As IGPValue = m_gpUtilities.UnpackGPValue(oParamGrid)
            ' Created with False, unlike the two input layers, and keyed in hTab by the APLAYER
            ' tag.
            pApLayer = pApLayers.Create(sParamLayer, False)
            pApLayers.Add(pApLayer)
            hTab.Add(pApLayer.TagName, pGPParamGrid)

            Dim pOutApLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                pApLayers, hTab, sRtn)
            ' Any non-empty text from layer resolution is treated as failure and stops execution
            ' before the conversion.
            If sRtn <> "" Then
                message.AddError(2, sRtn)
                Exit Sub
            End If

            ' The cell size is passed as text, and FeatureToRasterWk falls back to the DEM mean
            ' when that text is not numeric. Only sRtn is checked afterwards; the function's
            ' return value is not used.
            FeatureToRasterWk(pOutApLayers, _
                sParamLayer, _
                pGPParamField.GetAsText, _
                pGPCellSize.GetAsText, _
                m_apProgMgr.iProgDebug, trackcancel, message, sRtn)
            ' sRtn can carry text from a failed conversion or from the mean cell size lookup;
            ' either one stops execution with an error.
            If sRtn <> "" Then
                message.AddError(2, sRtn)
                Exit Sub
            End If

        Catch ex As Exception
            ' Unexpected exceptions are both logged and returned to the tool as an error.
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            message.AddError(2, ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Rasterizes paramFieldName of the ParamLayer features into the ApLayer tagged paramRasterTag,
    ''' bounded by the RawDEM extent. Returns a success text. On an exception it returns the
    ''' exception text and also copies it into exMessage, which is what Execute checks.
    ''' </summary>
    Private Function FeatureToRasterWk(ByVal apLayers As ApFramework9.ApLayers, ByVal paramRasterTag As String, _
    ByVal paramFieldName As String, ByVal cellsize As String, _
    ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String
        Try
            Dim gpUtils As GPUtilities
            Dim pGeoProcessorWk As ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim extent As String
            Dim snapRaster As String

            gpUtils = New GPUtilities
            pGeoProcessorWk = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

            Dim pApParamLayer As ApLayer
            Dim pAPLayers As ApLayers
            Dim pApRawDemLyr As ApLayer
            Dim geoDSRawDem As IGeoDataset
            Dim pRasterLayer As IRasterLayer

            pAPLayers = apLayers
            'Input Control Grid
            pApRawDemLyr = pAPLayers.GetApLayerByTagName("RawDEM")
            pRasterLayer = CType(pApRawDemLyr.pLayer, IRasterLayer)
            ' The RawDEM layer must be a raster layer; its raster is read as a geodataset for the
            ' extent and the cell size.
            geoDSRawDem = pRasterLayer.Raster

            'Parameter Layer
            pApParamLayer = pAPLayers.GetApLayerByTagName("ParamLayer")
            Dim pFeatureLayer As IFeatureLayer = CType(pApParamLayer.pLayer, IFeatureLayer)
            Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
            pFeatureClass = pFeatureLayer.FeatureClass
            ' Refreshes the configured field indexes against the actual feature class before the
            ' conversion.
            pApParamLayer.Fields.UpdateFieldsIndex(pFeatureClass)

            '::Field apLayer
            Dim pApFieldLayer As ApLayer = pAPLayers.GetApLayerByTagName(paramRasterTag)

            Dim pEnvelope As ESRI.ArcGIS.Geometry.IEnvelope = geoDSRawDem.Extent
            ' The extent string is XMin YMin XMax YMax separated by spaces; for example, an
            ' envelope from (0, 0) to (500, 300) gives 0 0 500 300.
            extent = CType(pEnvelope.XMin, String) + " " + CType(pEnvelope.YMin, String) + " " + _
                    CType(pEnvelope.XMax, String) + " " + CType(pEnvelope.YMax, String)
            ' Appends the DEM's location and name as a fifth item, for example 0 0 500 300
            ' ws\rawdem, so the extent refers to that raster.
            snapRaster = extent + " " + pApRawDemLyr.TargetLocation + "\" + pApRawDemLyr.Name

            ' The five-part form is tried first. If the environment rejects it, the plain
            ' four-number extent is set, and if that also fails the run proceeds without an extent
            ' set here.
            Try
                pGeoProcessorWk.SetEnvironmentValue("extent", snapRaster)
            Catch ex As Exception
                Try
                    pGeoProcessorWk.SetEnvironmentValue("extent", extent)
                Catch
                End Try
            End Try

            ' A non-numeric cell size, including an unset one, is replaced by the DEM's mean cell
            ' size; errors from that lookup are placed in exMessage.
            If Not IsNumeric(cellsize) Then
                cellsize = RasterHelper.GetMeanCellSize(geoDSRawDem, exMessage)
            End If
            ' The arguments follow the conversion tool's order: input features, value field,
            ' output raster path, cell size.
            Dim pVariantArray As IVariantArray = New VarArray
            pVariantArray.Add(pFeatureClass)
            pVariantArray.Add(paramFieldName)
            pVariantArray.Add(pApFieldLayer.TargetLocation + "\" + pApFieldLayer.Name)
            pVariantArray.Add(cellsize)

            ' Reports the full output path before the conversion runs, so it appears even if the
            ' tool then fails.
            messages.AddMessage("Creating " + pApFieldLayer.TargetLocation + "\" + pApFieldLayer.Name)

            pGeoProcessorWk.Execute("FeatureToRaster_conversion", pVariantArray, Nothing)

            Return "Feature to raster conversion successfully completed!"
        Catch ex As Exception
            exMessage = ex.ToString
            Return exMessage
        End Try

    End Function
#End Region

#Region "IGPFunction Implementations (Obsolete)"
    ''' <summary>
    ''' The members in this region satisfy the older IGPFunction interface by forwarding to the
    ''' IGPFunction2 implementations above.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns a newly built list on each read, the same as ParameterInfo, including its side
    ''' effects on the index fields.
    ''' </summary>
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
        ' Shares all of Execute's behaviour, including how the progress manager and the parameter
        ' indexes are resolved.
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
        ' Also caches ParameterInfo on its first call, through Validate.
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region
End Class
End Namespace
