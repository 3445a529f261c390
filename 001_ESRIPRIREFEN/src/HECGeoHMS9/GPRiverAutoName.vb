' Implements a geoprocessing tool that fills the NAME field of River features with "R" followed by
' ten times each feature's HydroID. ParameterInfo defines the input river parameter at position 0
' and a derived output at position 1, and records those positions for UpdateParameters and
' Execute. Validate builds the parameter list on first use and refreshes it through
' UpdateParameters when asked. It then lets the geoprocessing utilities check the values before
' calling UpdateMessages. Execute resolves the configured River layer through the application
' framework and hands it to RiverAutoNameWk, which edits the features inside edit sessions
' restarted every 5000 features.
Imports System
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ApUniqueIDMgr
Imports ApUniqueIDMgrExt
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.GeoAnalyst

Namespace HECGeoHMS9
''' <summary>
''' Serves both the IGPFunction2 and the older IGPFunction interfaces from one implementation.
''' Instance fields carry the framework manager, the config node and the parameter positions from
''' ParameterInfo or Execute into later calls on the same object.
''' </summary>
Public Class GPRiverAutoName
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Private m_geoProcessor As GeoProcessor = New GeoProcessor()
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter array that Validate checks against. It is filled from ParameterInfo on
    ''' the first validation, then replaced by the current values whenever UpdateParameters runs.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "RiverAutoName_geohms.xml"
    Private m_helpContextID As Long = 60030018
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name, assigned only when a map-hosted manager exists; in the standalone case it
    ''' keeps whatever value it already had.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Holds either the node name returned by LoadXml when the XML configuration is loaded
    ''' directly, or the fixed "GeoHMSConfig" when the map already holds a manager.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions of the input and output parameters in the parameter arrays, set by ParameterInfo
    ''' to 0 and 1. They must match the order in which ParameterInfo adds the parameters.
    ''' </summary>
    Private m_riverIndex As Integer
    Private m_outputIndex As Integer

#Region "IGPFunction2 Members"

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "RiverAutoName"
        End Get
    End Property

    ReadOnly Property DisplayName() As String _
   Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "River Auto Name"
        End Get
    End Property


    ''' <summary>
    ''' Asks the GeoHMS function factory for the name object registered under "RiverAutoName", the
    ''' same string Name returns.
    ''' </summary>
    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New GPFunctionFactoryGeoHMS()
            Return CType(factory.GetFunctionName("RiverAutoName"),  _
              ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Function IsLicensed() As Boolean _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    ReadOnly Property MetadataFile() As String _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property


    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh two-element parameter array on every read. It also resolves the framework
    ''' manager and config node that UpdateParameters later relies on.
    ''' </summary>
    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try

                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Reuses the manager already attached to the open map when there is one; otherwise
                ' it loads HECGeoHMS.xml from the application path into a new manager.
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    'Load application protocol
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If

                Dim pChildParams As IArray
                Dim pInFCParamEdit As IGPParameterEdit3
                Dim pOutFCParamEdit As IGPParameterEdit3
                pChildParams = New ESRI.ArcGIS.esriSystem.Array

                Dim sError As String
                pInFCParamEdit = New GPParameter

                pOutFCParamEdit = New GPParameter
                ' Looks up the configured River layer, whose description seeds the input parameter
                ' built on the next line.
                Dim pApLayer As ApFramework9.ApLayer = ApConfigGPHMS.GetApLayer( _
                        m_apProgMgr, m_configNodeName, m_ahProjName, _
                        "River", sError, True)
                pInFCParamEdit = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_river_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pChildParams.Add(pInFCParamEdit)
                ' Set to 0 because the input parameter is the first element added to pChildParams.
                m_riverIndex = 0

                ' The output is a derived feature class parameter, so it is filled from the input
                ' by UpdateParameters rather than entered by the user.
                pOutFCParamEdit = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_river_features", "Output River Features")
                pChildParams.Add(pOutFCParamEdit)
                m_outputIndex = 1

                Return pChildParams
            Catch ex As Exception
                ' On any failure the exception is logged and the property returns Nothing.
                write2Log(ex.ToString, False, -1, True)
            Finally
                ' Runs on every read, whether or not an exception occurred, forcing a full
                ' collection and waiting for pending finalizers.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Order matters here: parameters are created if needed, updated when updateValues is True,
    ''' validated, and only then passed to UpdateMessages.
    ''' </summary>
    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
      ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Create the array of parameters if it is nothing
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' Update the parameters if flag is true
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim pGPMSG As IGPMessages
            ' Checks paramvalues against the parameter definitions held in m_parameters and
            ' returns the resulting messages.
            pGPMSG = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pGPMSG)

            Return pGPMSG
        Catch ex As Exception
            write2Log(ex.ToString, False, -1, True)
        End Try
    End Function

    ''' <summary>
    ''' Replaces m_parameters with the current values. When an input is present, it pushes the
    ''' required output fields onto the input parameter and derives the output parameter from it.
    ''' </summary>
    Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

            Dim pOutLayers As ApFramework9.ApLayers = New ApFramework9.ApLayers
            Dim pOutputApLayer As ApFramework9.ApLayer
            Dim pOutFieldHydroID As ApFramework9.ApField
            Dim pOutFields As ApFramework9.ApFields
            Dim pInputApLayer As ApFramework9.ApLayer

            ' Template for what the River layer must carry: a NAME string field that is created if
            ' missing.
            pOutputApLayer = pOutLayers.Create("River", True, , , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            pOutFields = pOutputApLayer.Fields
            pOutFieldHydroID = pOutFields.Create("NAME", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            pOutFields.Add(pOutFieldHydroID, pOutFieldHydroID.TagName)
            pOutLayers.Add(pOutputApLayer, pOutputApLayer.TagName)

            Dim pInFCParam As IGPParameter
            Dim pInGPVal As IGPValue

            pInFCParam = paramvalues.Element(m_riverIndex)
            pInGPVal = m_gpUtilities.UnpackGPValue(pInFCParam)
            ' Only when the user has supplied an input is the configured River layer looked up and
            ' the template's field requirements applied to the input parameter.
            If Not pInGPVal.IsEmpty Then
                pInputApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                      pOutputApLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(pInFCParam, pOutputApLayer, pInputApLayer)
            End If

            Dim pOutFCParam As IGPParameter
            pOutFCParam = paramvalues.Element(m_outputIndex)
            ' Runs even when the input is empty, deriving the output parameter from whatever the
            ' input parameter holds.
            ApConfigGP.UpdateOutputDETableWithInput(pInFCParam, pOutFCParam)
        Catch ex As Exception
            write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
      ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
      ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim pMsg As IGPMessage
            ' Messages is read as a single IGPMessage so that its overall error state can be
            ' tested. The method adds no messages in either case.
            pMsg = Messages
            If pMsg.IsError Then Return
        Catch e As Exception
            write2Log(e.ToString, False, -1, True)
        End Try
    End Sub

    ''' <summary>
    ''' Execute repeats the manager setup from ParameterInfo instead of relying on it having run on
    ''' this instance. It then resolves the River layer and hands it to the worker, reporting
    ''' failures as error messages.
    ''' </summary>
    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
      ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
      ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            If m_gpUtilities Is Nothing Then
                m_gpUtilities = New GPUtilitiesClass
            End If

            If ApConfigGP.ApProgMgrInMap Is Nothing Then
                'Load application protocol
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_apProgMgr = ApConfigGP.ApProgMgrInMap
                m_configNodeName = "GeoHMSConfig"
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
            End If


            Dim sError As String
            Dim debug As Integer
            debug = m_apProgMgr.iProgDebug

            Dim pInFCParam As IGPParameter
            Dim pInGPVal As IGPValue
            pInFCParam = paramvalues.Element(m_riverIndex)
            pInGPVal = m_gpUtilities.UnpackGPValue(pInFCParam)

            Dim apLayersInOut As Hashtable = New Hashtable
            Dim pLayersInput As ApFramework9.ApLayers = New ApFramework9.ApLayers
            Dim pInputApLayer As ApFramework9.ApLayer
            Dim pInputField As ApFramework9.ApField
            Dim pInFields As ApFramework9.ApFields
            Dim apField As ApFramework9.ApField
            Dim pLayersOutput As ApFramework9.ApLayers
            ' Input template: HYDROID must already exist, and NAME is created if missing. Both are
            ' the fields RiverAutoNameWk later looks up by tag name.
            pInputApLayer = pLayersInput.Create("River", True, , , , esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            pInFields = pInputApLayer.Fields
            pInputField = pInFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
            pInFields.Add(pInputField, pInputField.TagName)
            pInputField = pInFields.Create("NAME", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            pInFields.Add(pInputField, pInputField.TagName)
            pLayersInput.Add(pInputApLayer, pInputApLayer.TagName)
            ' Keyed by the tag name "River" so that GetApLayersByGPValueCollection can bind the
            ' template layer to the dataset the user chose.
            apLayersInOut.Add(pInputApLayer.TagName, pInGPVal)

            pLayersOutput = ApConfigGP.GetApLayersByGPValueCollection( _
                m_apProgMgr, m_configNodeName, m_ahProjName, _
                pLayersInput, apLayersInOut, sError)
            ' An empty sError means the layers resolved. Any other text becomes an error and stops
            ' the run before any feature is edited.
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

            ' Only exMessage is inspected afterwards; the string RiverAutoNameWk returns,
            ' including its success text, is not added to the messages.
            RiverAutoNameWk(pLayersOutput, m_apProgMgr.iProgDebug, trackcancel, message, sError)
            If sError <> "" Then
                message.AddError(2, sError)
                Exit Sub
            End If

        Catch ex As Exception
            write2Log(ex.ToString, False, -1, True)
            ' Any unexpected exception is both logged and reported to the geoprocessing framework
            ' as an error.
            message.AddError(2, ex.ToString)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' This and the members below satisfy the older IGPFunction interface by forwarding to the
    ''' IGPFunction2 members above, so both interfaces give the same answers.
    ''' </summary>
    Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property

    ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return DialogCLSID
        End Get
    End Property

    ReadOnly Property DisplayName1() As String _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return DisplayName
        End Get
    End Property

    Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
      ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
      ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return FullName
        End Get
    End Property

    ReadOnly Property HelpContext1() As Integer _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return HelpContext
        End Get
    End Property

    ReadOnly Property HelpFile1() As String _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return HelpFile
        End Get
    End Property

    Function IsLicensed1() As Boolean _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return IsLicensed()
    End Function

    ReadOnly Property MetadataFile1() As String _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return MetadataFile
        End Get
    End Property

    ReadOnly Property Name1() As String _
      Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return Name
        End Get
    End Property

    Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
      ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
      As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

    ''' <summary>
    ''' Writes NAME for every feature in the "River" layer of apLayers. On cancel, on a null HydroID
    ''' or on an exception, it stops and returns the message through both exMessage and the function
    ''' result. exMessage is left untouched on success.
    ''' </summary>
    Public Function RiverAutoNameWk(ByVal apLayers As ApFramework9.ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim qf As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pFeatCur As IFeatureCursor
        Dim feature As IFeature
        Dim cnt As Long
        Dim total As Long
        Dim status As Boolean
        Dim pStepProg As IStepProgressor
        Dim gpUtilities As IGPUtilities2
        Dim featClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pInputField As ApFramework9.ApField
        Dim pOutputField As ApFramework9.ApField
        Dim apLayer As ApFramework9.ApLayer
        Dim pInFeatLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim val As Object
        Dim id As Integer

        Dim deleteRecords As Boolean
        gpUtilities = New GPUtilitiesClass

        Try
            'retrieve the river layer and loop through its records with a cursor
            apLayer = apLayers.GetApLayerByTagName("River")
            pInFeatLayer = DirectCast(apLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            featClass = pInFeatLayer.FeatureClass
            ' Refreshes the field indexes against the actual feature class, so that the index
            ' values used in the loop point at the right columns.
            apLayer.Fields.UpdateFieldsIndex(featClass)
            pInputField = apLayer.Fields.GetApFieldByTagName("HYDROID")
            pOutputField = apLayer.Fields.GetApFieldByTagName("NAME")

            ' Uses a non-recycling cursor over all features with no filter. FeatureCount with no
            ' filter gives the matching total used to size the progressor.
            pFeatCur = featClass.Search(Nothing, False)
            total = featClass.FeatureCount(Nothing)

            ' All Store calls below happen inside this edit session, which is ended and reopened
            ' every 5000 features.
            gpUtilities.SetupEditSession(featClass)

            'step progressor
            If Not trackcancel Is Nothing Then
                ' The object passed in for cancellation is also used as a step progressor,
                ' advancing one step per feature from 0 up to total.
                pStepProg = trackcancel
                With pStepProg
                    .MinRange = 0
                    .MaxRange = total
                    .StepValue = 1
                    .Message = "Computing basin slope.."
                    .Position = 0
                    .Show()
                End With
            End If

            messages.AddMessage("Computing river autoname.")
            feature = pFeatCur.NextFeature

            Do Until feature Is Nothing

                If Not trackcancel Is Nothing Then
                    ' Cancellation ends the edit session with True and returns at once, leaving
                    ' the remaining features unvisited.
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        RiverAutoNameWk = exMessage
                        If Not pStepProg Is Nothing Then pStepProg.Hide()
                        gpUtilities.CleanupEditSession(True)
                        Exit Function
                    End If
                End If

                val = feature.Value(pInputField.index)
                ' A null HydroID stops the whole run at that feature, even if earlier features
                ' were already named. The session is ended with True, as on cancellation.
                If IsDBNull(val) Then
                    exMessage = "HydroID is not populated for " & apLayer.Name & "."
                    RiverAutoNameWk = exMessage
                    If Not pStepProg Is Nothing Then pStepProg.Hide()
                    gpUtilities.CleanupEditSession(True)
                    Exit Function
                End If
                ' The HydroID is multiplied by ten and appended to "R". For example, a HydroID of
                ' 12 gives 120, so NAME becomes "R120".
                feature.Value(pOutputField.index) = "R" & (val * 10)

                feature.Store()

                cnt = cnt + 1
                ' Every 5000 stored features, the session is ended with False and a new one is
                ' opened on the same feature class, so edits are closed off in batches.
                If cnt = 5000 Then
                    gpUtilities.CleanupEditSession(False)
                    gpUtilities.SetupEditSession(featClass)
                    cnt = 0
                End If

                If Not pStepProg Is Nothing Then
                    pStepProg.Step()
                End If
                feature = pFeatCur.NextFeature
            Loop

            If Not pStepProg Is Nothing Then
                pStepProg.Hide()
            End If

            ' After the last feature, the final partial batch is closed with False, the same way
            ' the 5000-feature batches are.
            gpUtilities.CleanupEditSession(False)

            ' The cursor is set to Nothing after release so that the Finally block does not
            ' release it a second time.
            If Not pFeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If

            RiverAutoNameWk = "Computing river auto name completed successfully!"

        Catch ex As Exception
            ' Errors end the edit session with True, as cancellation does, and return the full
            ' exception text as both exMessage and the result.
            gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            RiverAutoNameWk = exMessage
        Finally
            ' Releases the cursor on the cancel, null-HydroID and exception paths, which all leave
            ' the Try before the release above.
            If Not pFeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If
        End Try
    End Function
End Class
End Namespace
