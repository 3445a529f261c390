' Computes a river slope for each river feature: it samples a raw DEM at the feature's start and
' end points, then writes the upstream elevation, the downstream elevation and the slope into
' three river fields. ParameterInfo defines three parameters (DEM, river features and a derived
' output), records their positions in the index fields and creates the shared GP utilities that
' Validate, UpdateParameters and Execute use afterwards. Execute turns the parameter values into
' configured ApLayers and passes them to the shared RiverSlopeWk, which does the per-feature work
' inside an edit session. The members whose names end in 1 forward the older IGPFunction interface
' to the IGPFunction2 implementations.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ApFramework9
Imports ApHydro = ESRI.PRIREFEN.ApHydro

Namespace HECGeoHMS9
Public Class GPRiverSlope
    Implements IGPFunction2
    Private m_geoProcessor As GeoProcessor = New GeoProcessorClass
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    ''' <summary>
    ''' MetadataFile returns this name unchanged.
    ''' </summary>
    Private m_metaDataFile As String = "RiverSlope_geohms.xml"
    ''' <summary>
    ''' HelpContext returns this value converted to Integer; the value is within Integer range, so
    ''' the conversion succeeds.
    ''' </summary>
    Private m_helpContextID As Long = 60030018
    ''' <summary>
    ''' Full path of the configuration XML; it is set only when no program manager is hosted in the
    ''' map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name used as the project name. It is assigned only in the hosted-map branch, so
    ''' in the standalone branch it stays Nothing when passed to the config lookups.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Either the node name returned by LoadXml or the fixed "GeoHMSConfig", depending on which
    ''' program manager was chosen.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the parameter array, assigned in ParameterInfo as each parameter is added.
    ''' UpdateParameters and Execute read values through them, so they must match the order of the
    ''' Add calls.
    ''' </summary>
    Private m_riverIndex As Integer
    Private m_rawDEMIndex As Integer
    Private m_outputIndex As Integer


    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "RiverSlope"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "River Slope"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The function name is looked up in the factory by the same string that Name returns.
            Dim functionFactory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return functionFactory.GetFunctionName("RiverSlope")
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

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim sChkCaption As String
            Try
                ' Lazily creates the utilities object; Validate, UpdateParameters and Execute all
                ' call through m_gpUtilities, so this getter has to run before them.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass()
                End If

                ' With no program manager in the map, a standalone one loads HECGeoHMS.xml from
                ' the application folder and returns its config node name. Otherwise the map's
                ' manager is reused, with a fixed node name and the map element name as the
                ' project.
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If

                Dim parameterArray As IArray = New ArrayClass

                Dim paramDEM As IGPParameterEdit3 = New GPParameterClass
                Dim paramVReturn As IGPParameterEdit3 = New GPParameterClass

                ' The DEM parameter is built from the configured RawDEM layer description and
                ' becomes element 0.
                Dim dem As ApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", sChkCaption, True)
                paramDEM = ApConfigGP.GetGPParameterFromApLayer("", dem, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired) 'GPParameter
                parameterArray.Add(paramDEM)
                m_rawDEMIndex = 0

                Dim pRiver As ApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "River", sChkCaption, True)
                ' The paramDEM variable is reused to build the river parameter, which becomes
                ' element 1.
                paramDEM = ApConfigGP.GetGPParameterFromApLayer("", pRiver, "in_river_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired) 'GPParameter
                parameterArray.Add(paramDEM)
                m_riverIndex = 1

                ' The output is a derived parameter, so the user does not type it; its schema is
                ' filled in by UpdateParameters.
                paramVReturn = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_river_features", "Output River Features")
                parameterArray.Add(paramVReturn)
                m_outputIndex = 2

                Return parameterArray

            Catch ex As Exception
                ' On failure the error is logged and the getter falls through to return Nothing.
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            Finally
                ' Runs on both the success and failure paths: it forces a collection and waits for
                ' pending finalizers before the getter returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
            Return Nothing
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

        Dim validateMsgs As IGPMessages

        Try
            ' The first Validate call fetches the parameter definitions, which also creates
            ' m_gpUtilities used below.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' When values may be updated, UpdateParameters runs first so that field choices and
            ' the output schema are current before internal validation checks them.
            If (updateValues = True) Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' InternalValidate produces the messages; UpdateMessages then inspects them before
            ' they are returned. Any exception is logged and Nothing is returned instead.
            validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, validateMsgs)

            Return validateMsgs
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
        Return Nothing
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Replaces the stored array with the current values, so later Validate calls pass this
            ' array to InternalValidate.
            m_parameters = paramvalues

            ' Builds a River layer description with SLP, ELEVUP and ELEVDS as string fields that
            ' are created if missing. Execute builds the same description, so the two must be kept
            ' in step.
            Dim riverLayers As ApLayers = New ApLayersClass
            Dim riverLayer As ApLayer
            Dim riverFields As ApFields
            Dim riverField As ApField

            riverLayer = riverLayers.Create("River", , , , , , , , , , , , ApHas.apHasTrue)
            riverFields = riverLayer.Fields

            riverField = riverFields.Create("SLP", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, , , , , , 1)
            riverFields.Add(riverField, riverField.TagName)
            riverField = riverFields.Create("ELEVUP", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, , , , , , 1)
            riverFields.Add(riverField, riverField.TagName)
            riverField = riverFields.Create("ELEVDS", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, , , , , , 1)
            riverFields.Add(riverField, riverField.TagName)

            riverLayers.Add(riverLayer, riverLayer.TagName)

            Dim inputParamUp As IGPParameter
            Dim inputValueUp As IGPValue
            inputParamUp = paramvalues.Element(m_riverIndex)
            inputValueUp = m_gpUtilities.UnpackGPValue(inputParamUp)
            ' Field lists on the river parameter are refreshed from the configured River layer
            ' only once the user has chosen a river input.
            If (Not inputValueUp.IsEmpty) Then
                Dim pLayerbyConfig As ApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, riverLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(inputParamUp, riverLayer, pLayerbyConfig)
            End If

            ' The derived output takes its description from the river input parameter. This runs
            ' whether or not the input is empty.
            Dim outputParamUp As IGPParameter
            outputParamUp = paramvalues.Element(m_outputIndex)
            ApConfigGP.UpdateOutputDETableWithInput(inputParamUp, outputParamUp)

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim pParam As IGPMessage
            ' The messages object is used through IGPMessage to read IsError. Either way the
            ' method then ends without changing any messages.
            pParam = Messages

            If (pParam.IsError) Then
                Return
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try

    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim msg As String
        Try
            ' The same program manager resolution as in ParameterInfo, repeated so that the config
            ' fields reflect the current map at execution time.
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

            ' Maps each layer tag name to its unpacked GP value; GetApLayersByGPValueCollection
            ' pairs each requested ApLayer with the value stored under its tag.
            Dim apLayerGPValues As Hashtable = New Hashtable
            Dim inputParamDem As IGPParameter
            Dim inputValueDem As IGPValue
            Dim inApLayers As ApLayers = New ApLayersClass
            Dim inApLayerDem As ApLayer

            inputParamDem = paramvalues.Element(Me.m_rawDEMIndex)
            inputValueDem = m_gpUtilities.UnpackGPValue(inputParamDem)


            ' RawDEM is requested without any field requirements.
            inApLayerDem = inApLayers.Create("RawDEM")
            inApLayers.Add(inApLayerDem, inApLayerDem.TagName)
            apLayerGPValues.Add(inApLayerDem.TagName, inputValueDem)


            Dim inputParamRiver As IGPParameter
            Dim inputValueRiver As IGPValue
            Dim inApLayerRiver As ApLayer

            inputParamRiver = paramvalues.Element(Me.m_riverIndex)
            inputValueRiver = m_gpUtilities.UnpackGPValue(inputParamRiver)

            ' River is requested with the same three fields as in UpdateParameters, so that
            ' RiverSlopeWk can find them by tag.
            inApLayerRiver = inApLayers.Create("River", , , , , , , , , , , , ApHas.apHasTrue)

            Dim riverFields As ApFields
            Dim riverField As ApField
            riverFields = inApLayerRiver.Fields

            riverField = riverFields.Create("SLP", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, , , , , , 1)
            riverFields.Add(riverField, riverField.TagName)
            riverField = riverFields.Create("ELEVUP", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, , , , , , 1)
            riverFields.Add(riverField, riverField.TagName)
            riverField = riverFields.Create("ELEVDS", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, , , , , , 1)
            riverFields.Add(riverField, riverField.TagName)
            inApLayers.Add(inApLayerRiver, inApLayerRiver.TagName)
            apLayerGPValues.Add(inApLayerRiver.TagName, inputValueRiver)

            ' A non-empty msg signals failure; it is reported as an error with code 2 and
            ' execution stops before any features are edited.
            Dim resultApLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, inApLayers, apLayerGPValues, msg)
            If msg <> "" Then
                message.AddError(2, msg)
                Return
            End If

            ' The returned status text is discarded and only exMessage is checked. A user cancel
            ' sets exMessage, so cancellation is reported as an error.
            RiverSlopeWk(resultApLayers, m_apProgMgr.iProgDebug, trackcancel, message, msg)
            If msg <> "" Then
                message.AddError(2, msg)
                Return
            End If
        Catch ex As Exception
            ' Unexpected exceptions are both logged and added to the tool messages as an error
            ' with code 2.
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Shared, so it can be called without a tool instance. It returns a success text, or on cancel
    ''' or exception returns the same text it puts in exMessage; on success exMessage keeps whatever
    ''' the caller passed in.
    ''' </summary>
    Public Shared Function RiverSlopeWk(ByVal layers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim fCur As IFeatureCursor = Nothing
        Dim gpUtilities As IGPUtilities2
        gpUtilities = New GPUtilitiesClass
        Try
            Dim riverApLayer As ApLayer
            riverApLayer = layers.GetApLayerByTagName("River")
            Dim pFLayer As IFeatureLayer = riverApLayer.pLayer
            Dim riverFClass As IFeatureClass = pFLayer.FeatureClass
            Dim idApLayer As ApLayer
            idApLayer = layers.GetApLayerByTagName("RawDEM")
            Dim pRasterLayer As IRasterLayer = idApLayer.pLayer
            Dim pGeoDs As IGeoDataset = pRasterLayer.Raster
            Dim riverField As ApField
            ' Field positions are found through the configured field names; FindField gives -1
            ' when a name is absent from the feature class.
            riverField = riverApLayer.Fields.GetApFieldByTagName("SLP")
            Dim iSlp As Integer = riverFClass.FindField(riverField.Name)
            riverField = riverApLayer.Fields.GetApFieldByTagName("ELEVUP")
            Dim elevUp As Integer = riverFClass.FindField(riverField.Name)
            riverField = riverApLayer.Fields.GetApFieldByTagName("ELEVDS")
            Dim elevDn As Integer = riverFClass.FindField(riverField.Name)
            Dim pIdentify As IIdentify = pRasterLayer
            Dim elevFactor As Double
            ' Factor that scales raw DEM values into elevation units. If it cannot be obtained, a
            ' warning is added, 1.0 is used and exMessage is cleared so the caller does not see a
            ' failure.
            elevFactor = ApHydro.GDBHelper.ReturnZUnitFactorGP(pGeoDs, messages, exMessage)
            If exMessage <> "" Then
                messages.AddMessage(exMessage)
                messages.AddWarning("Could not obtain Z factor from projection. Using a factor of 1 instead!")
                elevFactor = 1.0#
                exMessage = ""
            End If

            ' A non-recycling cursor gives each feature its own object, which is then edited and
            ' stored.
            fCur = riverFClass.Search(Nothing, False)
            Dim pFeat As IFeature
            pFeat = fCur.NextFeature()
            ' Edit session opened after the cursor; it is closed with False at the end and on
            ' cancel, and with True on an exception.
            gpUtilities.SetupEditSession(riverFClass)


            Dim stepPro As IStepProgressor
            ' The cancel tracker is also used as a step progressor, ranging over the total feature
            ' count with one step per feature.
            If Not trackcancel Is Nothing Then
                stepPro = trackcancel
                stepPro.MinRange = 0
                stepPro.MaxRange = riverFClass.FeatureCount(Nothing)
                stepPro.StepValue = 1
                stepPro.Message = "Computing river slope.."
                stepPro.Position = 0
                stepPro.Show()
            End If
            messages.AddMessage("Computing river slope..")
            Dim rowCtReset As Long = 0
            Do Until pFeat Is Nothing
                If Not trackcancel Is Nothing Then
                    If trackcancel.Continue = False Then
                        gpUtilities.CleanupEditSession(False)
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If
                Dim pCurve As ICurve
                Dim pFrPt As IPoint
                Dim pToPt As IPoint
                ' ShapeCopy is used so reading endpoints leaves the feature's shape untouched; the
                ' from point is treated as upstream and the to point as downstream.
                pCurve = pFeat.ShapeCopy
                pFrPt = pCurve.FromPoint
                pToPt = pCurve.ToPoint
                Dim elevUpVal As Double = 0
                Dim elevDnVal As Double = 0

                Dim id As IArray

                ' The first identify object's MapTip holds the cell value as text and is converted
                ' to Double on assignment. On "NoData" or an empty result the elevation stays 0.
                id = pIdentify.Identify(pFrPt)
                If Not id Is Nothing Then
                    Dim pRID As IRasterIdentifyObj
                    pRID = id.Element(0)
                    If pRID.MapTip <> "NoData" Then
                        elevUpVal = pRID.MapTip
                        elevUpVal = elevUpVal * elevFactor
                    End If
                End If

                id = pIdentify.Identify(pToPt)
                If Not id Is Nothing Then
                    Dim pRID As IRasterIdentifyObj
                    pRID = id.Element(0)
                    If pRID.MapTip <> "NoData" Then
                        elevDnVal = pRID.MapTip
                        elevDnVal = elevDnVal * elevFactor
                    End If
                End If

                Dim slp As Double
                ' Slope equals elevation drop over curve length. For example, up 105.0 and down
                ' 100.0 over a 250 length gives 5/250 = 0.02. A negative value means the to point
                ' is higher. A zero length yields Infinity or NaN, because Double division does
                ' not throw.
                slp = (elevUpVal - elevDnVal) / pCurve.Length
                pFeat.Value(iSlp) = slp
                pFeat.Value(elevUp) = elevUpVal
                pFeat.Value(elevDn) = elevDnVal
                pFeat.Store()

                rowCtReset = rowCtReset + 1

                ' Every 5000 stored features the edit session is closed and reopened, so no single
                ' session holds more than 5000 edits.
                If rowCtReset = 5000 Then
                    gpUtilities.CleanupEditSession(False)
                    gpUtilities.SetupEditSession(riverFClass)
                    rowCtReset = 0
                End If

                If Not stepPro Is Nothing Then
                    stepPro.Step()
                End If
                pFeat = fCur.NextFeature()
            Loop

            If Not stepPro Is Nothing Then
                stepPro.Hide()
            End If

            ' The cursor is released here and set to Nothing, so the Finally block skips a second
            ' release.
            gpUtilities.CleanupEditSession(False)
            If Not fCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCur)
                fCur = Nothing
            End If
            Return "Computing river slope completed successfully!"
        Catch ex As Exception
            ' On an exception the session is cleaned up with True, and the full exception text
            ' becomes both exMessage and the return value.
            gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
            If Not fCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fCur)
                fCur = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' The IGPFunction members from here on forward to their IGPFunction2 counterparts, so each
    ''' behaviour is defined only once.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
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

    ''' <summary>
    ''' Delegates to Execute, so both interfaces share the same execution path and error reporting.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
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

    ''' <summary>
    ''' Delegates to Validate, including its lazy ParameterInfo call and UpdateParameters step.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function
End Class
End Namespace
