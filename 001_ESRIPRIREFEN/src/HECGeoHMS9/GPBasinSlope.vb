' Geoprocessing tool that fills the BASINSLOPE text field of each subbasin feature with the MEAN
' value from a zonal table of a slope raster, using the subbasins as zones. ParameterInfo builds
' three parameters (slope raster, subbasin features, derived output) and records their positions
' in the index fields that UpdateParameters and Execute use to read the values array. Both
' ParameterInfo and Execute resolve the project manager and config node, taking them from the open
' map when one is registered or else from an XML file in the application folder. Execute maps the
' two input values onto framework layers and passes them to BasinSlopeWk, which writes the field
' inside an edit session. The IGPFunction members at the end forward to their IGPFunction2
' counterparts, so both interfaces behave the same.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Math
Imports System.IO
Imports System.Collections
Imports System.Xml
Imports System.Runtime.InteropServices.Marshal

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.HECGeoHMS9

Namespace HECGeoHMS9
Public Class GPBasinSlope
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
    ''' <summary>
    ''' Created lazily in ParameterInfo; UpdateParameters does not create it, so it relies on
    ''' ParameterInfo having run first, which Validate and Execute ensure.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate or Execute, then replaced by the caller's
    ''' values on each UpdateParameters call.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray

    Private m_metaDataFile As String = "BasinSlope_geohms.xml"
    Private m_helpContextID As Long = 60030018

    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a map-hosted manager exists; otherwise it stays Nothing and is passed through
    ''' to the layer lookups unchanged.
    ''' </summary>
    Private m_ahProjName As String

    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Either the node name returned by LoadXml or the fixed "GeoHMSConfig" when the manager comes
    ''' from the map.
    ''' </summary>
    Private m_configNodeName As String


    ''' <summary>
    ''' These indices stay 0 until ParameterInfo sets them to 1, 0 and 2, so the values array must
    ''' follow the order in which ParameterInfo adds parameters.
    ''' </summary>
    Private m_subbasinIndex As Integer
    Private m_slopeGridIndex As Integer
    Private m_outputIndex As Integer

    Private m_hmsConfig As HMSConfig
    Private m_utilsGen As New ApFramework9.ApUtilsGen
    ''' <summary>
    ''' Supplies GetZonalTable to BasinSlopeWk.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' The Long field is narrowed to Integer implicitly, which Option Strict Off allows.
    ''' </summary>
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
    ''' Reports the tool as licensed unconditionally; no license check is made.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' FullName passes this value to the function factory, so it must match the name the factory
    ''' uses for this tool.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "BasinSlope"
        End Get

    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName = "Basin Slope"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' A new factory instance is created on each read and asked for the function name keyed
            ' by Name.
            FullName = CType(New GPFunctionFactoryGeoHMS, ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory).GetFunctionName(Me.Name)
        End Get
    End Property

    ''' <summary>
    ''' Builds a new array on every read, so the order of the Add calls fixes the parameter indices.
    ''' On an exception the error is logged and the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim pParameters As ESRI.ArcGIS.esriSystem.IArray
            Dim layerName As String
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

                ' Prefers the manager already registered for the open map; without one it loads
                ' the project setup from HECGeoHMS.xml beside the application.
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr

                    'read the project setup info from the xml ahd file
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, _
                                                                        ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If

                pParameters = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim paramInput As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim paramOutput As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                ' The configured Slope layer is looked up so the input parameter can be built from
                ' it.
                Dim apLayer As ApFramework9.ApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Slope", layerName, True)

                'in_slope_raster
                paramInput = CType(ApConfigGP.GetGPParameterFromApLayer("", apLayer, _
                    "in_slope_raster", esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired), IGPParameterEdit3)
                pParameters.Add(paramInput)
                ' The slope raster is added first, so its index is 0.
                m_slopeGridIndex = 0

                apLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subbasin", layerName, True)

                'in_subbasin_features
                paramInput = CType(ApConfigGP.GetGPParameterFromApLayer("", apLayer, _
                    "in_subbasin_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired), IGPParameterEdit3)
                pParameters.Add(paramInput)
                m_subbasinIndex = 1

                ' The output is derived rather than entered by the user; UpdateParameters later
                ' fills its schema from the subbasin input.
                paramOutput = CType(ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_subbasin_features", _
                         "Output Subbasin Features"), IGPParameterEdit3)

                pParameters.Add(paramOutput)
                m_outputIndex = 2

                Return pParameters
            Catch ex As Exception
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            Finally
                ' Runs whether or not the array was built, forcing a full collection and waiting
                ' for pending finalizers.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Runs in a fixed order: lazy parameter setup, optional UpdateParameters, the framework's
    ''' InternalValidate, then UpdateMessages. An exception is logged and Nothing is returned.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                         ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
                         As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            'Check to see if we have already set the value of the parameters.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            'If updating parameters, update them before calling internal validate.
            If updateValues = True Then UpdateParameters(paramvalues, envMgr)

            'Call the geoprocessing object's general validate method with the parameters we set.
            Dim pGPMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pGPMessages)

            Return pGPMessages
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Function

    ''' <summary>
    ''' Builds template layers tagged "Slope" and "Subbasin", and for each input that has a value
    ''' copies field information from the configured layer with the same tag into the parameter.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim pApLayers As ApFramework9.ApLayers
            Dim apLayer As ApFramework9.ApLayer
            Dim configApLayer As ApFramework9.ApLayer
            Dim apFields As ApFramework9.ApFields
            Dim apField As ApFramework9.ApField
            Dim pGPValue As IGPValue
            Dim paramStreamGrid, paramOutput As ESRI.ArcGIS.Geoprocessing.IGPParameter

            ' Make the current parameters available to other routines.
            m_parameters = paramvalues

            pApLayers = New ApFramework9.ApLayers
            apLayer = pApLayers.Create("Slope", True, Nothing, Nothing, Nothing, esriGeometryType.esriGeometryPoint, _
                esriFeatureType.esriFTSimple, False, "", "", "", "", Nothing, Nothing, "", True)
            pApLayers.Add(apLayer, apLayer.TagName)

            ' Despite its name, this variable holds the slope raster parameter here; it is
            ' reassigned to the subbasin parameter further down.
            paramStreamGrid = paramvalues.Element(m_slopeGridIndex)

            pGPValue = m_gpUtilities.UnpackGPValue(paramStreamGrid)
            ' An empty input is skipped, so its parameter is left as the user set it.
            If Not pGPValue.IsEmpty Then
                configApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(paramStreamGrid, apLayer, configApLayer)
            End If


            '##### Update subbasin
            apLayer = pApLayers.Create("Subbasin", True, Nothing, Nothing, Nothing, esriGeometryType.esriGeometryPoint, _
                esriFeatureType.esriFTSimple, False, "", "", "", "", Nothing, Nothing, "", True)

            apFields = apLayer.Fields
            ' Declares BASINSLOPE as a string field to be created if missing, the same definition
            ' Execute uses.
            apField = apFields.Create("BASINSLOPE", _
                ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, _
                Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)

            pApLayers.Add(apLayer, apLayer.TagName)

            paramStreamGrid = paramvalues.Element(m_subbasinIndex)

            pGPValue = m_gpUtilities.UnpackGPValue(paramStreamGrid)
            If Not pGPValue.IsEmpty Then
                configApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(paramStreamGrid, apLayer, configApLayer)
            End If


            'Update output parameter with the derived output data elements
            paramOutput = paramvalues.Element(m_outputIndex)
            ' By this point the variable refers to the subbasin parameter, so the derived output
            ' is built from the subbasin features, not from the slope raster.
            ApConfigGP.UpdateOutputDETableWithInput(paramStreamGrid, paramOutput)

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds no messages of its own; it returns early on an error and logs any exception.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim pGPMessage As ESRI.ArcGIS.Geodatabase.IGPMessage = CType(Messages, ESRI.ArcGIS.Geodatabase.IGPMessage)
            If pGPMessage.IsError Then
                Exit Sub
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the manager the same way ParameterInfo does, then resolves the inputs into layers
    ''' and runs BasinSlopeWk; every failure is reported as an error with code 2.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            If ApConfigGP.ApProgMgrInMap Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr

                'read the project setup info from the xml ahd file
                m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_apProgMgr = ApConfigGP.ApProgMgrInMap
                m_configNodeName = "GeoHMSConfig"
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, _
                                                                   ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
            End If

            Dim debug As Integer = m_apProgMgr.iProgDebug

            ' Maps each layer tag to its parameter value; Hashtable.Add throws on a duplicate key,
            ' so the two tags must stay distinct.
            Dim cmdColl As New Hashtable
            Dim exMessage As String

            Dim pApLayers As ApFramework9.ApLayers
            Dim pApLayer As ApFramework9.ApLayer
            Dim pApFields As ApFramework9.ApFields
            Dim pApField As ApFramework9.ApField
            Dim paramStreamGrid As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pGPValue As ESRI.ArcGIS.Geodatabase.IGPValue

            pApLayers = New ApFramework9.ApLayers
            ' Makes sure ParameterInfo has run, since that is where m_gpUtilities, used in the
            ' next lines, is created.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            paramStreamGrid = paramvalues.Element(m_slopeGridIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(paramStreamGrid)

            pApLayer = pApLayers.Create("Slope", True, Nothing, Nothing, Nothing, esriGeometryType.esriGeometryPoint, _
                esriFeatureType.esriFTSimple, False, "", "", "", "", Nothing, Nothing, "", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            cmdColl.Add(pApLayer.TagName, pGPValue)

            Dim paramCatchment As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pCatchmentGPValue As ESRI.ArcGIS.Geodatabase.IGPValue

            paramCatchment = paramvalues.Element(m_subbasinIndex)
            pCatchmentGPValue = m_gpUtilities.UnpackGPValue(paramCatchment)

            pApLayer = pApLayers.Create("Subbasin", True, Nothing, Nothing, Nothing, esriGeometryType.esriGeometryPoint, _
                esriFeatureType.esriFTSimple, False, "", "", "", "", Nothing, Nothing, "", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("BASINSLOPE", _
                ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, _
                Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)
            cmdColl.Add(pApLayer.TagName, pCatchmentGPValue)

            Dim outApLayers As ApFramework9.ApLayers
            ' A non-empty exMessage signals that the inputs could not be resolved into layers; the
            ' tool stops before any feature is written.
            outApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, cmdColl, exMessage)
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            Else
                'do the work
                BasinSlopeWk(outApLayers, m_apProgMgr.iProgDebug, trackcancel, message, exMessage)
                If exMessage <> "" Then
                    message.AddError(2, exMessage)
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            ' An exception is both logged and reported, so the run ends as failed.
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            message.AddError(2, ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Returns a status string and sets exMessage only on cancellation or failure, so callers must
    ''' test exMessage rather than the return value. Zone values come from feature OIDs, and each
    ''' feature looks up its own zone row by OID.
    ''' </summary>
    Public Function BasinSlopeWk(ByVal apLayers As ApFramework9.ApLayers, ByVal debug As Integer, _
                             ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                            ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String
        Dim pUtils As IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
        Dim trace As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim cur As ICursor
        Dim feacur As IFeatureCursor
        Dim fid As Long
        Try

            Dim pLayer As ApFramework9.ApLayer

            pLayer = apLayers.GetApLayerByTagName("Subbasin")
            Dim pFeatureLayer As IFeatureLayer = CType(pLayer.pLayer, IFeatureLayer)
            Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass
            ' Resolves field positions against the actual feature class so the BASINSLOPE index
            ' read below is valid.
            pLayer.Fields.UpdateFieldsIndex(pFeatureClass)

            Dim pSlopeLayer As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("Slope")
            Dim rasterLayer As IRasterLayer = CType(pSlopeLayer.pLayer, IRasterLayer)
            Dim geodataset As IGeoDataset = CType(rasterLayer.Raster, IGeoDataset)

            Dim pEnv As IRasterAnalysisEnvironment = HMSFunctions.SetNewDefaultEnvironment(geodataset)
            Dim rstZonalOp As ESRI.ArcGIS.SpatialAnalyst.IZonalOp = New ESRI.ArcGIS.SpatialAnalyst.RasterZonalOpClass
            Dim pTable As ITable
            Dim pSet As ISelectionSet
            Dim pFeatureSelection As IFeatureSelection
            pFeatureSelection = CType(pFeatureLayer, IFeatureSelection)

            pSet = pFeatureSelection.SelectionSet
            Dim count As Long
            count = pSet.Count
            ' With no selection, all features are selected through a Nothing filter; for example,
            ' 0 selected out of 120 subbasins means all 120 are processed, while 7 selected means
            ' only those 7.
            If count = 0 Then
                pSet = pFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            count = pSet.Count
            pSet.Search(Nothing, False, feacur)

            Dim pFdesc As IFeatureClassDescriptor
            pFdesc = New FeatureClassDescriptorClass
            ' Using the OID field as the value field makes each zone value equal the feature's
            ' OID, which the per-feature query below depends on.
            pFdesc.CreateFromSelectionSet(pSet, Nothing, pFeatureClass.OIDFieldName)
            Dim zoneds As IGeoDataset = CType(pFdesc, IGeoDataset)

            ' Writes happen inside an edit session, which every exit path below closes.
            pUtils.SetupEditSession(CType(pFeatureClass, IClass))

            If Not trackcancel Is Nothing Then
                trace = CType(trackcancel, IStepProgressor)
                trace.MinRange = 0
                ' The range is the feature count, and the loop below steps once per feature.
                trace.MaxRange = CInt(count)
                trace.StepValue = 1
                trace.Message = "Computing basin slope.."
                trace.Position = 0
                trace.Show()
            End If
            messages.AddMessage("Computing basin slope..")
            Dim slopeFld As Integer
            slopeFld = pLayer.Fields.GetApFieldByTagName("BASINSLOPE").index

            ' Zonal statistics over the slope raster, using the selected subbasins as zones;
            ' Nothing signals failure and no feature is written.
            pTable = m_hmsFunctions.GetZonalTable(rstZonalOp, zoneds, geodataset, True, 0)
            If Not pTable Is Nothing Then
                Dim pFeature As IFeature
                pFeature = feacur.NextFeature
                Do Until pFeature Is Nothing
                    If Not trackcancel Is Nothing Then
                        ' On cancel the progress bar is hidden, the edit session is closed and the
                        ' message is returned, which Execute reports as an error.
                        If Not trackcancel.Continue Then
                            exMessage = "Operation cancelled by the user!"
                            If Not trace Is Nothing Then trace.Hide()
                            pUtils.CleanupEditSession(False)
                            Return exMessage
                        End If

                    End If

                    Dim queryFilter As IQueryFilter = New QueryFilter
                    ' For a feature with OID 42 the filter becomes "VALUE = 42", matching that
                    ' subbasin's zone row.
                    queryFilter.WhereClause = "VALUE = " & CStr(pFeature.OID) & ""

                    cur = pTable.Search(queryFilter, False)

                    Dim row As IRow = cur.NextRow
                    ' A feature with no zone row, such as a subbasin that overlaps no raster
                    ' cells, keeps its previous BASINSLOPE value.
                    If Not row Is Nothing Then
                        pFeature.Value(slopeFld) = row.Value(pTable.FindField("MEAN"))
                        pFeature.Store()
                    End If
                    ' Each per-feature cursor is released at once instead of piling up across the
                    ' loop.
                    ReleaseComObject(cur)
                    cur = Nothing

                    fid = fid + 1
                    ' fid counts features since the last restart; after every 5000 features the
                    ' edit session is closed and reopened, so edits are handled in batches.
                    If fid = 5000 Then
                        pUtils.CleanupEditSession(False)
                        pUtils.SetupEditSession(CType(pFeatureClass, IClass))
                        fid = 0
                    End If
                    'If conditions are met, increment the progress bar.
                    If Not trace Is Nothing Then trace.Step()

                    pFeature = feacur.NextFeature
                Loop
                ' The zonal table is deleted after use if the dataset allows it.
                Dim pDataset As IDataset = CType(pTable, IDataset)
                If pDataset.CanDelete Then
                    pDataset.Delete()
                End If

                pTable = Nothing
            Else
                ' Returned without writing any feature; the edit session is still closed first.
                exMessage = "ZonalStatistics function might have failed!"
                exMessage = exMessage & vbCrLf & "Run 'Compute Local Parameters' from ArcHydro Tools."
                pUtils.CleanupEditSession(False)
                Return exMessage
            End If

            If Not trace Is Nothing Then trace.Hide()

            pUtils.CleanupEditSession(False)
            If Not feacur Is Nothing Then
                ReleaseComObject(feacur)
                feacur = Nothing
            End If
            If Not cur Is Nothing Then
                ReleaseComObject(cur)
                cur = Nothing
            End If


            ' On success exMessage is left unchanged, so Execute reports no error.
            Return "Computing basin slope completed successfully!"

        Catch ex As Exception
            ' The exception text is returned and also stored in exMessage, and the edit session is
            ' closed with True here, unlike the False used on the other exits.
            pUtils.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally

            ' The success path already set these to Nothing, so each cursor is released only once.
            If Not feacur Is Nothing Then
                ReleaseComObject(feacur)
                feacur = Nothing
            End If
            If Not cur Is Nothing Then
                ReleaseComObject(cur)
                cur = Nothing
            End If

        End Try

    End Function

    ''' <summary>
    ''' This member and the IGPFunction members below forward to the IGPFunction2 implementations,
    ''' so both interfaces return the same values.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        'Return the renderer for the parameter.
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As IArray Implements IGPFunction.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements IGPFunction.DisplayName
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
         ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As IName Implements IGPFunction.FullName
        Get
            'Return the full name of this tool.
            Return FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer Implements IGPFunction.HelpContext
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements IGPFunction.HelpFile
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements IGPFunction.IsLicensed
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String Implements IGPFunction.MetadataFile
        Get
            Return MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements IGPFunction.Name
        Get
            Return Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
        ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

End Class
End Namespace
