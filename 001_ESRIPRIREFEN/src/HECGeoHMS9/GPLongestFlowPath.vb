' Implements a geoprocessing tool that traces the longest flow path in each subbasin and then
' stamps each path feature with slope and elevation values sampled from a raw DEM. ParameterInfo
' defines four parameters in a fixed order (raw DEM, flow direction grid, subbasin features,
' output flow path features) and stores their positions in index fields that UpdateParameters and
' Execute read back. Execute wraps the GP values in tagged ApLayer descriptors, resolves them
' through the configuration manager, passes them to ArcHydroOp.ComputeLongestFlowpath and then to
' FlowPathParametersWk, and finally adds the output to the map with a renderer. The configuration
' manager, config node name and project name live in fields that ParameterInfo and Execute each
' reload. m_gpUtilities is created only inside ParameterInfo, so that property must have run on
' the instance before Validate, UpdateParameters or Execute rely on it.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApHydro

Namespace HECGeoHMS9
Public Class GPLongestFlowPath
    Implements IGPFunction2

#Region "Global Variables"
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    '\\LocalVariables
    Private m_metaDataFile As String = "LongestFlowpath_geohms.xml"
    ''' <summary>
    ''' Returned by HelpContext, which converts it to Integer; the value fits in the Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60030018

    Private m_ahdName As String
    ''' <summary>
    ''' Stays Nothing unless a map-attached configuration manager exists, because only that branch
    ''' of ParameterInfo and Execute assigns it.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Either a fresh manager loaded from HECGeoHMS.xml in the application path or the manager
    ''' already attached to the map, whichever ParameterInfo or Execute picked last.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' With a fresh manager this is the node name returned by LoadXml; with the map's manager it is
    ''' fixed to "GeoHMSConfig".
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the parameter array built by ParameterInfo; each is assigned right after its
    ''' paramArr.Add call and must match the order of those calls.
    ''' </summary>
    Private m_subbasinIndex As Integer
    Private m_rawDEMIndex As Integer
    Private m_longestFpIndex As Integer
    Private m_flowDirGridIndex As Integer
    Private m_longestFlowPathIndex As Integer

#End Region

#Region "IGPFunction Members"
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name, ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LongestFlowpath"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName, ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Longest Flowpath"
        End Get
    End Property

    ''' <summary>
    ''' The factory lookup uses the same "LongestFlowpath" string that Name returns, so the two must
    ''' be kept equal.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName, ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory
            factory = New GPFunctionFactoryGeoHMS
            Return DirectCast(factory.GetFunctionName("LongestFlowpath"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer, ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext, ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile, ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed, ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile, ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction2.DialogCLSID, ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction2.ParameterInfo, ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try

                ' This is the only place m_gpUtilities is created, so later members depend on this
                ' property having run first.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
                ' Without a map-attached manager a new one is built from the XML file; otherwise
                ' the map's manager is reused and the project name is read from the current map.
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If

                'Parameters
                Dim paramArr As IArray = New ESRI.ArcGIS.esriSystem.Array

                'subbasin
                Dim subbasinParam As IGPParameterEdit3 = New GPParameter
                Dim subbasinFCL As ApFramework9.ApLayer

                'rawDEM
                Dim rawDEMParam As IGPParameterEdit3 = New GPParameter
                Dim rawDEMFCL As ApFramework9.ApLayer

                'flow direction grid
                Dim flowDirGridParam As IGPParameterEdit3 = New GPParameter
                Dim flowDirGridFCL As ApFramework9.ApLayer

                'longest fp
                Dim longestFpParam As IGPParameterEdit3 = New GPParameter
                Dim longestFpFCL As ApFramework9.ApLayer
                Dim layerName As String = ""

                ' Each parameter is built from the configured layer for its tag and appended in
                ' turn, so its index equals the count of parameters added before it: RawDEM 0,
                ' FlowDirGrid 1, Subbasin 2, LongestFlowPath 3.
                rawDEMFCL = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", layerName, True)
                rawDEMParam = ApConfigGP.GetGPParameterFromApLayer("", rawDEMFCL, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(rawDEMParam)
                m_rawDEMIndex = 0

                flowDirGridFCL = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", layerName, True)
                flowDirGridParam = ApConfigGP.GetGPParameterFromApLayer("", flowDirGridFCL, "in_flowdir_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(flowDirGridParam)
                m_flowDirGridIndex = 1

                subbasinFCL = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subbasin", layerName, True)
                subbasinParam = ApConfigGP.GetGPParameterFromApLayer("", subbasinFCL, "in_subbasin_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(subbasinParam)
                m_subbasinIndex = 2

                longestFpFCL = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPath", layerName, True)
                longestFpParam = ApConfigGP.GetGPParameterFromApLayer(layerName, longestFpFCL, "out_longestflowpath_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                ' When the active project ID is numeric, the default output is renamed with the ID
                ' as a suffix unless the alias already ends with it. For example, alias
                ' "LongestFlowPath" and ID "3" give the value layerName & "\LongestFlowPath3",
                ' while alias "LongestFlowPath3" is left unchanged.
                Dim projectID As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "GenerateProject", "ActiveProjectID", "")
                If IsNumeric(projectID) Then
                    If Not longestFpFCL.Alias.EndsWith(projectID) Then
                        longestFpParam.Value = m_gpUtilities.CreateParameterValue(layerName & "\" & longestFpFCL.Alias & projectID, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    End If
                End If
                paramArr.Add(longestFpParam)
                m_longestFlowPathIndex = 3
                Return paramArr

            Catch ex As Exception
                ' After logging, control leaves the Try without a Return, so the property yields
                ' Nothing.
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            Finally
                ' The Finally block also runs after the Return above, so every call ends with a
                ' full garbage collection and a wait for pending finalizers.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


#End Region

#Region "Validation"
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction2.Validate, ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' Lazily fills m_parameters from ParameterInfo, which also creates m_gpUtilities that
            ' is used a few lines below.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            ' UpdateParameters replaces m_parameters with paramvalues, so when updateValues is
            ' True the validation below receives the current values as its parameter array.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            Dim messages As IGPMessages
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, messages)

            Return messages
        Catch ex As Exception
            ' After logging, the function ends without a Return, so the caller gets Nothing
            ' instead of a message list.
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try

    End Function

    ''' <summary>
    ''' Builds a field template for the output layer and, once the output parameter has a value,
    ''' merges it with the configured layer so the output parameter carries the expected schema.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
            ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

            Dim longestFpLayers As ApFramework9.ApLayers
            Dim longestFpFCL As ApFramework9.ApLayer
            Dim longestFpConfigFCL As ApFramework9.ApLayer
            Dim longestFpFields As ApFramework9.ApFields
            Dim longestFpField As ApFramework9.ApField
            Dim outputVar As IGPParameter
            Dim outputVal As IGPValue

            longestFpLayers = New ApFramework9.ApLayers
            longestFpFCL = longestFpLayers.Create("LongestFlowPath", False)
            longestFpFields = longestFpFCL.Fields

            ' All ten output fields are create-if-missing strings, so an output class without them
            ' does not block validation. This is the same field set Execute declares, in a
            ' different order.
            longestFpField = longestFpFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            longestFpFields.Add(longestFpField, longestFpField.TagName)

            longestFpField = longestFpFields.Create("LONGESTFL", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            longestFpFields.Add(longestFpField, longestFpField.TagName)

            longestFpField = longestFpFields.Create("SLP", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            longestFpFields.Add(longestFpField, longestFpField.TagName)

            longestFpField = longestFpFields.Create("ELEVUP", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            longestFpFields.Add(longestFpField, longestFpField.TagName)

            longestFpField = longestFpFields.Create("ELEVDS", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            longestFpFields.Add(longestFpField, longestFpField.TagName)

            longestFpField = longestFpFields.Create("ELEV10", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            longestFpFields.Add(longestFpField, longestFpField.TagName)

            longestFpField = longestFpFields.Create("ELEV85", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            longestFpFields.Add(longestFpField, longestFpField.TagName)

            longestFpField = longestFpFields.Create("SLP1085", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            longestFpFields.Add(longestFpField, longestFpField.TagName)

            longestFpField = longestFpFields.Create("DRAINID", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            longestFpFields.Add(longestFpField, longestFpField.TagName)

            longestFpField = longestFpFields.Create("LENGTHDOWN", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            longestFpFields.Add(longestFpField, longestFpField.TagName)

            longestFpLayers.Add(longestFpFCL, longestFpFCL.TagName)

            ' Reads the output parameter at the index recorded by ParameterInfo; an empty output
            ' skips the schema update.
            outputVar = m_parameters.Element(m_longestFlowPathIndex)
            outputVal = m_gpUtilities.UnpackGPValue(outputVar)
            If Not outputVal.IsEmpty Then

                ' The configured layer is looked up by the template's tag, "LongestFlowPath", and
                ' both layers are handed to UpdateGPParameterWithFields for the output parameter.
                longestFpConfigFCL = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, longestFpFCL.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(outputVar, longestFpFCL, longestFpConfigFCL)

            End If
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
            ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
            ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try

            ' The message collection is read through its IGPMessage view; when it reports an error
            ' the method returns early and adds nothing.
            Dim message As IGPMessage = Messages
            If message.IsError Then
                Return
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try

    End Sub
#End Region

#Region "Method Execution"
    ''' <summary>
    ''' Rebuilds the configuration context, describes each input by tag and required fields,
    ''' resolves them, runs the flow path trace and the parameter pass, and stops with an error
    ''' message at the first step that reports one.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.Execute, ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            If ApConfigGP.ApProgMgrInMap Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_apProgMgr = ApConfigGP.ApProgMgrInMap
                m_configNodeName = "GeoHMSConfig"
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
            End If
            Dim DEBUG As Integer = m_apProgMgr.iProgDebug

            ' Maps each ApLayer tag name to the unpacked GP value the user supplied;
            ' GetApLayersByGPValueCollection uses these pairs to bind descriptors to data. A
            ' repeated tag would make Hashtable.Add throw.
            Dim exArgsH As New Hashtable

            'Input Parameters
            Dim valInput As IGPValue
            Dim varInput As IGPParameter


            Dim inputLayers As ApFramework9.ApLayers
            Dim resultLayers As ApFramework9.ApLayers
            Dim inputFCL As ApFramework9.ApLayer
            Dim inputFields As ApFramework9.ApFields
            Dim inputField As ApFramework9.ApField

            inputLayers = New ApFramework9.ApLayers
            'rawDem
            varInput = paramvalues.Element(m_rawDEMIndex)
            valInput = m_gpUtilities.UnpackGPValue(varInput)
            inputFCL = inputLayers.Create("RawDEM", True)
            inputLayers.Add(inputFCL, inputFCL.TagName)
            exArgsH.Add(inputFCL.TagName, valInput)

            'flowDirGrid
            varInput = paramvalues.Element(m_flowDirGridIndex)
            valInput = m_gpUtilities.UnpackGPValue(varInput)
            inputFCL = inputLayers.Create("FlowDirGrid", True)
            inputLayers.Add(inputFCL, inputFCL.TagName)
            exArgsH.Add(inputFCL.TagName, valInput)

            'subbasin
            varInput = paramvalues.Element(m_subbasinIndex)
            valInput = m_gpUtilities.UnpackGPValue(varInput)
            inputFCL = inputLayers.Create("Subbasin", True)
            inputFields = inputFCL.Fields
            ' HYDROID must already exist on the subbasin input, unlike the output fields below,
            ' which are created when missing.
            inputField = inputFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
            inputFields.Add(inputField, inputField.TagName)
            inputLayers.Add(inputFCL, inputFCL.TagName)
            exArgsH.Add(inputFCL.TagName, valInput)

            'longestFp
            varInput = paramvalues.Element(m_longestFlowPathIndex)
            valInput = m_gpUtilities.UnpackGPValue(varInput)
            ' Declares the same ten create-if-missing fields as UpdateParameters so the resolved
            ' output layer has every column FlowPathParametersWk writes.
            inputFCL = inputLayers.Create("LongestFlowPath", False)
            inputFields = inputFCL.Fields
            inputField = inputFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            inputFields.Add(inputField, inputField.TagName)
            inputField = inputFields.Create("LONGESTFL", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            inputFields.Add(inputField, inputField.TagName)
            inputField = inputFields.Create("SLP", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            inputFields.Add(inputField, inputField.TagName)
            inputField = inputFields.Create("ELEVUP", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            inputFields.Add(inputField, inputField.TagName)
            inputField = inputFields.Create("ELEVDS", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            inputFields.Add(inputField, inputField.TagName)
            inputField = inputFields.Create("DRAINID", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            inputFields.Add(inputField, inputField.TagName)
            inputField = inputFields.Create("LENGTHDOWN", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            inputFields.Add(inputField, inputField.TagName)
            inputField = inputFields.Create("ELEV10", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            inputFields.Add(inputField, inputField.TagName)
            inputField = inputFields.Create("ELEV85", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            inputFields.Add(inputField, inputField.TagName)
            inputField = inputFields.Create("SLP1085", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            inputFields.Add(inputField, inputField.TagName)
            inputLayers.Add(inputFCL, inputFCL.TagName)
            exArgsH.Add(inputFCL.TagName, valInput)

            Dim exMessage As String = Nothing
            ' Any problem resolving the four layers comes back in exMessage and stops execution
            ' with an error before any computation.
            resultLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, inputLayers, exArgsH, exMessage)

            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If

            Dim subbasinFCL As ApFramework9.ApLayer
            subbasinFCL = resultLayers.GetApLayerByTagName("Subbasin")
            Dim drainageApLayer As ApFramework9.ApLayer
            ' Adds a "DrainageArea" descriptor that shares the subbasin's layer object and field
            ' set, so the same features are available under that tag as well.
            drainageApLayer = inputLayers.Create("DrainageArea", True)
            drainageApLayer.pLayer = subbasinFCL.pLayer
            drainageApLayer.Fields = subbasinFCL.Fields
            resultLayers.Add(drainageApLayer, drainageApLayer.TagName)

            ' Traces the flow paths into the output layer; the trace reports failure through
            ' exMessage, which is checked next.
            ArcHydroOp.ComputeLongestFlowpath(resultLayers, m_apProgMgr.iProgDebug, trackcancel, message, exMessage, Nothing)
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If

            Dim rawDemFCL As ApFramework9.ApLayer
            Dim longestFpFCL As ApFramework9.ApLayer
            rawDemFCL = inputLayers.GetApLayerByTagName("RawDEM")
            longestFpFCL = resultLayers.GetApLayerByTagName("LongestFlowPath")
            ' The status string it returns is discarded; only exMessage decides whether execution
            ' continues.
            FlowPathParametersWk(resultLayers, m_apProgMgr.iProgDebug, trackcancel, message, exMessage)

            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If

            If m_gpUtilities.CanAddToMap Then
                ' valInput still holds the output parameter value, the last one unpacked above, so
                ' this checks whether an output was given.
                If Not valInput.IsEmpty Then
                    longestFpFCL = resultLayers.GetApLayerByTagName("LongestFlowPath")
                    ' The output is re-pointed at the resolved location, TargetLocation & "\" &
                    ' Name, packed back into the parameter and added to the map under that name.
                    valInput = m_gpUtilities.CreateParameterValue(longestFpFCL.TargetLocation & "\" & longestFpFCL.Name, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(valInput, varInput)
                    m_gpUtilities.AddToMap(valInput, longestFpFCL.Name, False, Nothing)

                    varInput.Value.SetAsText(longestFpFCL.TargetLocation & "\" & longestFpFCL.Name)

                    Dim pFLayer As ILayer
                    Dim lyrPath As String
                    pFLayer = ApConfigGP.GetLayerFromMap(longestFpFCL.Alias, exMessage)
                    ' The renderer comes from a layer file named after the tag, for example
                    ' appPath & "lyrfiles\LongestFlowPath.lyr", applied to the map layer found by
                    ' alias.
                    lyrPath = ApConfigBasic.getAppPath() & "lyrfiles\" & longestFpFCL.TagName & ".lyr"
                    HMSConfig.setLayerRenderer(pFLayer, lyrPath, Nothing, "")
                End If
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            ' Besides logging, the full exception text is reported as a tool error with code 2.
            message.AddError(2, ex.ToString)

        End Try

    End Sub
#End Region

#Region "No Use"
    ''' <summary>
    ''' Members below repeat the interface members under names ending in 1, each delegating to the
    ''' matching member above.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return Me.ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Me.DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return Me.DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return Me.FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return Me.HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Return Me.HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return Me.IsLicensed
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Return Me.MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Return Me.Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function
#End Region

#Region "Worker Functions"
    ''' <summary>
    ''' For each longest flow path feature, reads DEM elevations at both ends and at two interior
    ''' points, then writes the overall slope and the 10-85 slope. Failures or cancellation are
    ''' reported both in exMessage and in the returned string.
    ''' </summary>
    Public Shared Function FlowPathParametersWk(ByVal apLayers As ApFramework9.ApLayers, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String
        Dim gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
        Dim flowPathCursor As IFeatureCursor
        Dim rowCounter As Long
        Try
            Dim longestFpFcl As ApFramework9.ApLayer
            Dim longestFpField As ApFramework9.ApField
            Dim longestFpFeatureLayer As IFeatureLayer
            Dim longestFpFeatureClass As IFeatureClass

            longestFpFcl = apLayers.GetApLayerByTagName("LongestFlowPath")
            longestFpFeatureLayer = longestFpFcl.pLayer
            longestFpFeatureClass = longestFpFeatureLayer.FeatureClass

            Dim rawDemFcl As ApFramework9.ApLayer
            Dim rawDemFeatureLayer As IRasterLayer
            Dim rawDemDataSet As IGeoDataset

            rawDemFcl = apLayers.GetApLayerByTagName("RawDEM")
            rawDemFeatureLayer = rawDemFcl.pLayer
            rawDemDataSet = rawDemFeatureLayer.Raster

            ' Field indexes are found through each field's configured name, looked up by its tag,
            ' so renamed fields in the configuration still resolve.
            longestFpField = longestFpFcl.Fields.GetApFieldByTagName("SLP")
            Dim slopeIdx As Integer = longestFpFeatureClass.FindField(longestFpField.Name)
            longestFpField = longestFpFcl.Fields.GetApFieldByTagName("ELEVUP")
            Dim elevUpIdx As Integer = longestFpFeatureClass.FindField(longestFpField.Name)
            longestFpField = longestFpFcl.Fields.GetApFieldByTagName("ELEVDS")
            Dim elevDwIdx As Integer = longestFpFeatureClass.FindField(longestFpField.Name)
            longestFpField = longestFpFcl.Fields.GetApFieldByTagName("ELEV10")
            Dim elev10Idx As Integer = longestFpFeatureClass.FindField(longestFpField.Name)
            longestFpField = longestFpFcl.Fields.GetApFieldByTagName("ELEV85")
            Dim elev85Idx As Integer = longestFpFeatureClass.FindField(longestFpField.Name)
            longestFpField = longestFpFcl.Fields.GetApFieldByTagName("SLP1085")
            Dim slp1085Idx As Integer = longestFpFeatureClass.FindField(longestFpField.Name)

            ' Elevations are read by identifying the raster layer at a point and parsing the map
            ' tip text of the first result.
            Dim rasIdentify As IIdentify
            rasIdentify = rawDemFeatureLayer

            Dim zUnitFactor As Double
            ' If no Z factor can be derived from the DEM's projection, a factor of 1 is used with
            ' a warning and exMessage is cleared so the caller does not treat this as a failure.
            zUnitFactor = GDBHelper.ReturnZUnitFactorGP(rawDemDataSet, messages, exMessage)
            If exMessage <> "" Then
                messages.AddMessage(exMessage)
                messages.AddWarning("Could not obtain Z factor from projection. Using a factor of 1 instead!")
                zUnitFactor = 1
                exMessage = ""
            End If

            ' The cursor is opened before the edit session starts, and each feature is written
            ' back with Store rather than through an update cursor.
            flowPathCursor = longestFpFeatureClass.Search(Nothing, False)
            Dim flowPathFeature As IFeature
            flowPathFeature = flowPathCursor.NextFeature
            gpUtilities.SetupEditSession(longestFpFeatureClass)
            Dim pStepPro As IStepProgressor
            ' The progressor range equals the total feature count and advances by one per feature;
            ' it is used only when a cancel tracker is supplied.
            If trackcancel IsNot Nothing Then
                pStepPro = trackcancel
                With pStepPro
                    .MinRange = 0
                    .MaxRange = longestFpFeatureClass.FeatureCount(Nothing)
                    .StepValue = 1
                    .Message = "Computing longest flowpath parameters.."
                    .Position = 0
                    .Show()
                End With
            End If
            messages.AddMessage("Computing longest flowpath parameters..")
            While Not flowPathFeature Is Nothing
                If trackcancel IsNot Nothing Then
                    ' On cancellation the edit session is closed and the message is returned and
                    ' left in exMessage, so Execute reports it as an error.
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        gpUtilities.CleanupEditSession(False)
                        Return exMessage
                    End If
                End If
                Dim flowPathSegment As ICurve
                Dim flowPathStart As IPoint
                Dim flowPathEnd As IPoint
                ' The from-point is treated as the upstream end and the to-point as the downstream
                ' end for all values below.
                flowPathSegment = flowPathFeature.ShapeCopy
                flowPathStart = flowPathSegment.FromPoint
                flowPathEnd = flowPathSegment.ToPoint
                Dim elev10Point As IPoint
                Dim elev85Point As IPoint
                elev10Point = New Point
                elev85Point = New Point
                ' The fraction is measured from the from-point, so elev10Point lies 90% along the
                ' path, 10% of its length from the to-point, and elev85Point lies 15% along. The
                ' two points are 0.75 of the length apart, which is the divisor used for SLP1085.
                flowPathSegment.QueryPoint(esriSegmentExtension.esriNoExtension, 0.9, True, elev10Point)
                flowPathSegment.QueryPoint(esriSegmentExtension.esriNoExtension, 0.15, True, elev85Point)

                Dim resIdentify As IArray
                Dim rasterDem As IRasterIdentifyObj
                Dim zUp As Double = 0
                Dim zDw As Double = 0
                Dim elev10 As Double = 0
                Dim elev85 As Double = 0
                ' When identify returns nothing or the cell reads "NoData", the elevation stays 0,
                ' and that 0 is what the slopes and fields receive.
                resIdentify = rasIdentify.Identify(flowPathStart)
                If Not resIdentify Is Nothing Then
                    rasterDem = resIdentify.Element(0)
                    If rasterDem.MapTip <> "NoData" Then
                        zUp = CDbl(rasterDem.MapTip)
                        zUp = zUp * zUnitFactor
                    End If
                End If
                resIdentify = rasIdentify.Identify(flowPathEnd)
                If Not resIdentify Is Nothing Then
                    rasterDem = resIdentify.Element(0)
                    If rasterDem.MapTip <> "NoData" Then
                        zDw = CDbl(rasterDem.MapTip)
                        zDw = zDw * zUnitFactor
                    End If
                End If
                resIdentify = rasIdentify.Identify(elev10Point)
                If Not resIdentify Is Nothing Then
                    rasterDem = resIdentify.Element(0)
                    If rasterDem.MapTip <> "NoData" Then
                        elev10 = CDbl(rasterDem.MapTip)
                        elev10 = elev10 * zUnitFactor
                    End If
                End If
                resIdentify = rasIdentify.Identify(elev85Point)
                If Not resIdentify Is Nothing Then
                    rasterDem = resIdentify.Element(0)
                    If rasterDem.MapTip <> "NoData" Then
                        elev85 = CDbl(rasterDem.MapTip)
                        elev85 = elev85 * zUnitFactor
                    End If
                End If
                Dim slp As Double
                Dim slp1085 As Double
                ' Elevation drop over path length; for example zUp 120, zDw 100 and length 1000
                ' give slp 0.02. The length is in the geometry's units, while elevations are
                ' scaled by zUnitFactor.
                slp = (zUp - zDw) / flowPathSegment.Length
                flowPathFeature.Value(slopeIdx) = slp
                flowPathFeature.Value(elevUpIdx) = zUp
                flowPathFeature.Value(elevDwIdx) = zDw
                ' Each feature is stored twice, once after the end-point values and again after
                ' the 10-85 values.
                flowPathFeature.Store()
                ' Drop between the 85% and 10% points over the 0.75 length between them; for
                ' example elev85 115, elev10 103 and length 1000 give 12 / 750 = 0.016.
                slp1085 = (elev85 - elev10) / (flowPathSegment.Length * 0.75)
                flowPathFeature.Value(slp1085Idx) = slp1085
                flowPathFeature.Value(elev10Idx) = elev10
                flowPathFeature.Value(elev85Idx) = elev85
                flowPathFeature.Store()
                rowCounter += 1
                ' Closes and reopens the edit session after every 5000 stored features, so no
                ' single session spans more than 5000 features.
                If rowCounter = 5000 Then
                    gpUtilities.CleanupEditSession(False)
                    gpUtilities.SetupEditSession(longestFpFeatureClass)
                    rowCounter = 0
                End If
                If pStepPro IsNot Nothing Then
                    pStepPro.Step()
                End If
                flowPathFeature = flowPathCursor.NextFeature
            End While
            If pStepPro IsNot Nothing Then
                pStepPro.Hide()
            End If
            ' The cursor is released here and set to Nothing, so the Finally block does not
            ' release it a second time.
            gpUtilities.CleanupEditSession(False)
            If Not flowPathCursor Is Nothing Then Marshal.ReleaseComObject(flowPathCursor) : flowPathCursor = Nothing
            Return "Computing longest flowpath parameters completed successfully!"
        Catch ex As Exception
            ' Any exception closes the edit session with True instead of False and returns the
            ' full exception text, also placed in exMessage.
            gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
            If Not flowPathCursor Is Nothing Then Marshal.ReleaseComObject(flowPathCursor) : flowPathCursor = Nothing
        End Try
    End Function
#End Region
End Class
End Namespace
