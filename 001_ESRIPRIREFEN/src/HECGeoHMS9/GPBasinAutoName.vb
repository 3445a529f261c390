' Imports the .NET interop and ArcGIS namespaces for a geoprocessing tool that writes a generated
' name into the name field of each subbasin feature, built from that feature's HydroID.
' ParameterInfo builds two parameters: the input subbasin features and a derived output. It
' records their positions in fields that UpdateParameters and Execute read back. Validate gets the
' parameter list on first use, runs UpdateParameters when asked, then the GP utilities' internal
' validation, then UpdateMessages. Execute resolves the configured subbasin layer from the input
' value and hands it to BasinAutoNameWk, which edits the features in batched edit sessions. The
' IGPFunction members at the end forward to their IGPFunction2 counterparts.
#Region "Imports"
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ApUniqueIDMgr
Imports System

#End Region

Namespace HECGeoHMS9
''' <summary>
''' Implements IGPFunction2, and through the forwarding members further down also the older
''' IGPFunction interface, so one object serves both.
''' </summary>
Public Class GPBasinAutoName
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Const c_displayname As String = "Basin Auto Name"
    Const c_name As String = "BasinAutoName"
    Dim m_geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor ' GeoProcessor
    Private m_gpUtilities As IGPUtilities2 ' GP Utility object
    Private m_parameters As IArray
    Dim m_metaDataFile As String = "BasinAutoName_geohms.xml"
    Dim m_helpContextID As Long = 60030018

    ''' <summary>
    ''' Path of the HECGeoHMS.xml configuration, set only when no program manager is attached to the
    ''' map.
    ''' </summary>
    Dim m_ahdName As String
    ''' <summary>
    ''' Project name, set only from the map's program manager; when none exists it stays Nothing and
    ''' is passed to the lookups that way.
    ''' </summary>
    Dim m_ahProjName As String
    Dim m_apProgMgr As ApFramework9.ApProgWorkMgr 'ApProgWorkMgr
    ''' <summary>
    ''' Either the node name returned by LoadXml or the fixed "GeoHMSConfig" when the map's program
    ''' manager is used.
    ''' </summary>
    Dim m_configNodeName As String

    ''' <summary>
    ''' Positions of the input and output parameters, set in ParameterInfo and used to index
    ''' paramvalues in UpdateParameters and Execute; both hold 0 until ParameterInfo has run.
    ''' </summary>
    Dim m_subbasinIndex As Integer
    Dim m_outputIndex As Integer

#Region "Common members"

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Name = c_name
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName = c_displayname
        End Get
    End Property

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim functionName As IName
            ' Asks the tool's function factory for the name registered under c_name, so FullName
            ' resolves to this same tool.
            Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            functionName = factory.GetFunctionName(c_name)
            FullName = functionName
        End Get
    End Property

    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        GetRenderer = Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' No license check is made; the tool always reports itself as licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

#End Region
    ' define the input/output data type of your tool
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Try
                ' Validate and Execute call m_gpUtilities without creating it, so ParameterInfo
                ' must have run on this instance first.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
                ' Two configuration sources: with no program manager in the map, a new manager
                ' loads HECGeoHMS.xml from the application path; otherwise the map's manager is
                ' reused and the project name is read from the map element.
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If

                Dim vFields As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim inSubbasinFeatureParam As IGPParameterEdit3 = New GPParameter
                Dim outSubbasinParam As IGPParameterEdit3 = New GPParameter
                Dim inSubbasinApLayer As ApFramework9.ApLayer
                Dim outputApLayer As ApFramework9.ApLayer
                Dim existingTagName As String
                ' Looks up the configured subbasin layer so that the input parameter below is
                ' built from its description.
                inSubbasinApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, ApStandard.C_LN_Subbasin, existingTagName, True)
                inSubbasinFeatureParam = ApConfigGP.GetGPParameterFromApLayer("", _
                inSubbasinApLayer, ApStandard.C_in_LN_subbasin_features, _
                esriGPParameterDirection.esriGPParameterDirectionInput, _
                esriGPParameterType.esriGPParameterTypeRequired)
                vFields.Add(inSubbasinFeatureParam)
                ' Index 0 matches the order of the Add call above; if the parameters are
                ' reordered, these index fields must change with them.
                m_subbasinIndex = 0

                'output subbasin features parameter
                outSubbasinParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass(ApStandard.C_out_LN_subbasin_features, ApStandard.C_out_LC_subbasin_features)
                vFields.Add(outSubbasinParam)
                m_outputIndex = 1

                ' If an exception occurs before this assignment, the property returns Nothing and
                ' the error is only written to the log.
                ParameterInfo = vFields

            Catch ex As Exception
                ApConfigBasic.write2Log(ex.ToString)
            Finally
                ' Runs on every call, success or failure, forcing a collection and waiting for
                ' finalizers so COM wrappers dropped here get finalized.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ' validate the tool parameters.

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
        ByVal updateValues As Boolean, _
        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            Validate = Nothing
            ' Caches the parameter definitions on first call; UpdateParameters replaces
            ' m_parameters with paramvalues, so after an update both arguments to InternalValidate
            ' are the same array.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            ' When updateValues is False the input fields and derived output are not refreshed.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            ' Call InternalValidate, which will call ItemValidate.
            Dim pMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Put additional validate related to parameters here.
            Call UpdateMessages(paramvalues, envMgr, pMessages)

            Return pMessages

        Catch ex As Exception
            ' Validate was set to Nothing at the start, so on an exception the caller receives
            ' Nothing and the error is logged.
            ApConfigBasic.write2Log(ex.ToString)
        End Try
    End Function

    ' This routine is called after updating the parameters.  This means that choice lists or other interdependent behavior can be
    ' included in this routine. 
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        'just copy input feature to output feature
        Try
            ' From here on m_parameters is the caller's current value array, not the definitions
            ' from ParameterInfo.
            m_parameters = paramvalues


            '####
            '## create derived layers and fields for outputs
            '####
            'create derived layer subbasin
            Dim derivedLayers As ApFramework9.ApLayers = New ApFramework9.ApLayers
            Dim subbasinLayer As ApFramework9.ApLayer
            ' Describes the subbasin layer as required, with a NAME field flagged to be created if
            ' missing; this description drives the field update of the input parameter below.
            subbasinLayer = derivedLayers.Create(ApStandard.C_LN_Subbasin, True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPoint, _
            esriFeatureType.esriFTSimple, False)
            'create derived field TagName and NAME for subbasin
            Dim NAMEField As ApFramework9.ApField
            Dim subbasinFields As ApFramework9.ApFields = subbasinLayer.Fields
            NAMEField = subbasinFields.Create(ApStandard.C_fld_NAME, ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            subbasinFields.Add(NAMEField, NAMEField.TagName)
            derivedLayers.Add(subbasinLayer, subbasinLayer.TagName)

            '####
            '## update input parameter fields from the input layer
            '####
            Dim inSubbasinFeaturesValue As IGPValue
            Dim inSubbasinFeaturesParameter As IGPParameter
            Dim outSubbasinParam As IGPParameter

            inSubbasinFeaturesParameter = paramvalues.Element(m_subbasinIndex)
            inSubbasinFeaturesValue = m_gpUtilities.UnpackGPValue(inSubbasinFeaturesParameter)
            ' The fields are updated only when the input has a value, but the output is refreshed
            ' from the input in either case.
            If inSubbasinFeaturesValue.IsEmpty = False Then
                Dim tmpSubbasinApLayer As ApFramework9.ApLayer
                ' Passes an empty string where ParameterInfo passes a variable for the existing
                ' tag name.
                tmpSubbasinApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, subbasinLayer.TagName, "")
                ApConfigGP.UpdateGPParameterWithFields(inSubbasinFeaturesParameter, subbasinLayer, tmpSubbasinApLayer)

            End If

            outSubbasinParam = paramvalues.Element(m_outputIndex)
            ' Rebuilds the derived output from the current input parameter, so the output mirrors
            ' the chosen subbasin features.
            ApConfigGP.UpdateOutputDETableWithInput(inSubbasinFeaturesParameter, outSubbasinParam)
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString)
        End Try

    End Sub

    ' This displays warning or error messages after trying to validate the parameters.
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        Try

            ' When the message set reports an error nothing further is checked; no extra checks
            ' follow in the other case either.
            If CType(Messages, IGPMessage).IsError Then Exit Sub

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString)
        End Try

    End Sub

    ' This is where the actual functionality of the tool runs: the subbasin features get their automatic names.
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Try
            Dim subbasinLayer As ApFramework9.ApLayer
            Dim subbasinLayers As ApFramework9.ApLayers

            Dim exMessage As String
            ' Resolves the program manager and configuration node again, in the same way as
            ' ParameterInfo, so Execute uses the map's manager as it is at run time.
            If ApConfigGP.ApProgMgrInMap Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_apProgMgr = ApConfigGP.ApProgMgrInMap
                m_configNodeName = "GeoHMSConfig"
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
            End If
            Dim debug As Integer = m_apProgMgr.iProgDebug
            Dim inSubbasinFeaturesParameter As IGPParameter

            Dim inSubbasinFeaturesValue As IGPValue
            inSubbasinFeaturesParameter = paramvalues.Element(m_subbasinIndex)
            inSubbasinFeaturesValue = m_gpUtilities.UnpackGPValue(inSubbasinFeaturesParameter)

            ' Maps the subbasin tag name to the input value; GetApLayersByGPValueCollection pairs
            ' it with the layer descriptions to find the concrete layer.
            Dim reqLayers As New Hashtable

            subbasinLayers = New ApFramework9.ApLayers
            Dim NAMEField As ApFramework9.ApField
            Dim HYDROIDField As ApFramework9.ApField
            Dim layerFeatureFields As ApFramework9.ApFields

            subbasinLayer = subbasinLayers.Create(ApStandard.C_LN_Subbasin, True, ApFramework9.ApLayerType.apFeatureLayer, ApFramework9.ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPoint, _
            esriFeatureType.esriFTSimple, False)
            'create derived field TagName and HYDROID for subbasin
            layerFeatureFields = subbasinLayer.Fields
            ' HydroID is flagged as must-exist because the name is computed from it, while NAME is
            ' flagged to be created if missing.
            HYDROIDField = layerFeatureFields.Create(ApStandard.C_fld_HYDROID, ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
            layerFeatureFields.Add(HYDROIDField, HYDROIDField.TagName)
            'create derived field TagName and NAME for subbasin
            NAMEField = layerFeatureFields.Create(ApStandard.C_fld_NAME, ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            layerFeatureFields.Add(NAMEField, NAMEField.TagName)
            subbasinLayers.Add(subbasinLayer, subbasinLayer.TagName)
            reqLayers.Add(subbasinLayer.TagName, inSubbasinFeaturesValue)
            Dim dstSubbasinApLayers As ApFramework9.ApLayers
            dstSubbasinApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                        subbasinLayers, reqLayers, exMessage)
            ' A non-empty message from layer resolution is reported as error code 2 and the run
            ' stops before any edit session begins.
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If

            ' Failure comes back through the ByRef exMessage; the returned text, including the
            ' success message, is not used here.
            BasinAutoNameWk(dstSubbasinApLayers, m_apProgMgr.iProgDebug, trackcancel, message, exMessage)

            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If


        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString)
            ' Unexpected exceptions are both logged and reported to the geoprocessing messages as
            ' errors.
            message.AddError(2, ex.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' The IGPFunction members from here on delegate to the matching IGPFunction2 implementations.
    ''' </summary>
    Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        GetRenderer1 = Nothing
    End Function

    ReadOnly Property ParameterInfo1() As IArray Implements IGPFunction.ParameterInfo
        Get
            ParameterInfo1 = Me.ParameterInfo
        End Get
    End Property

    ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            DialogCLSID1 = Me.DialogCLSID
        End Get
    End Property

    ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName1 = Me.DisplayName
        End Get
    End Property

    Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Me.Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            FullName1 = Me.FullName

        End Get
    End Property

    ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            HelpContext1 = Me.HelpContext
        End Get
    End Property

    ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile1 = Me.HelpFile
        End Get
    End Property

    Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        IsLicensed1 = Me.IsLicensed
    End Function

    ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile1 = Me.MetadataFile
        End Get
    End Property

    ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name1 = Me.Name
        End Get
    End Property

    Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Validate1 = Me.Validate(paramvalues, updateValues, envMgr)
    End Function

    ''' <summary>
    ''' Walks every feature of the subbasin feature class and sets NAME from HydroID. It returns a
    ''' status text and sets exMessage only on cancel or failure; features stored before such a stop
    ''' belong to batches that may already be closed.
    ''' </summary>
    Public Function BasinAutoNameWk(ByVal apLayers As ApFramework9.ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim pGPUtil As IGPUtilities2 = New GPUtilities
        Dim hydroidField As ApFramework9.ApField
        Dim NAMEField As ApFramework9.ApField
        ' Edits are grouped so the edit session is closed and reopened after every 5000 stored
        ' features.
        Const INS_COUNT_TO_REFRESH As Long = 5000
        Dim insCount As Long = 0
        Dim subbasinFC As IFeatureClass
        Dim subbasinLayer As ApFramework9.ApLayer
        Dim outRFeatureCursor As IFeatureCursor = Nothing

        Try
            Dim subbasinFeatureLayer As IFeatureLayer

            subbasinLayer = apLayers.GetApLayerByTagName(ApStandard.C_LN_Subbasin)
            subbasinFeatureLayer = subbasinLayer.pLayer
            subbasinFC = subbasinFeatureLayer.FeatureClass
            ' Refreshes the field indexes against the actual feature class before the .index
            ' values are used below.
            subbasinLayer.Fields.UpdateFieldsIndex(subbasinFC)
            NAMEField = subbasinLayer.Fields.GetApFieldByTagName(ApStandard.C_fld_NAME)
            hydroidField = subbasinLayer.Fields.GetApFieldByTagName(ApStandard.C_fld_HYDROID)
            ' A non-recycling cursor over the whole feature class (no filter), so each NextFeature
            ' returns its own feature object that can be stored.
            outRFeatureCursor = subbasinFC.Search(Nothing, False)
            ' The total count becomes the progressor's maximum, so it advances by one step per
            ' feature.
            Dim featureCount As Long = subbasinFC.FeatureCount(Nothing)
            'added to start edit operator 
            pGPUtil.SetupEditSession(subbasinFC)
            Dim reachFeature As IFeature
            Dim reachID As Object
            Dim subbasinName As Object
            Dim reachstepProgressor As IStepProgressor
            If Not trackcancel Is Nothing Then
                ' The cancel tracker is also used as the step progressor through this cast.
                reachstepProgressor = trackcancel
                reachstepProgressor.MinRange = 0
                reachstepProgressor.MaxRange = featureCount
                reachstepProgressor.StepValue = 1
                reachstepProgressor.Message = "Computing basin auto name.."
                reachstepProgressor.Position = 0
                reachstepProgressor.Show()
            End If
            messages.AddMessage("Computing basin auto name..")
            reachFeature = outRFeatureCursor.NextFeature
            Do Until reachFeature Is Nothing
                If (Not (trackcancel Is Nothing)) Then
                    ' Cancel and failure paths call CleanupEditSession with True, while batch
                    ' boundaries and normal completion call it with False.
                    If (Not (trackcancel.Continue())) Then
                        exMessage = "Operation cancelled by the user!"
                        pGPUtil.CleanupEditSession(True)
                        Return exMessage
                    End If
                End If
                reachID = reachFeature.Value(hydroidField.index)
                ' The run stops at the first feature without a HydroID and reports the layer name.
                If IsDBNull(reachID) Then
                    exMessage = "HydroID is not populated for " & subbasinLayer.Name & "."
                    pGPUtil.CleanupEditSession(True)
                    Return exMessage
                End If
                ' The name is "W" followed by ten times the HydroID; a HydroID of 12 gives 12 * 10
                ' = 120 and the name "W120".
                subbasinName = "W" & reachID * 10
                reachFeature.Value(NAMEField.index) = subbasinName
                reachFeature.Store()
                insCount = insCount + 1

                ' With 12,000 features the session is closed and reopened after the 5,000th and
                ' 10,000th stores; the last 2,000 are closed by the cleanup after the loop.
                If insCount = INS_COUNT_TO_REFRESH Then
                    pGPUtil.CleanupEditSession(False)
                    'started edit operator
                    pGPUtil.SetupEditSession(subbasinFC)
                    insCount = 0
                End If

                If Not reachstepProgressor Is Nothing Then
                    reachstepProgressor.Step()
                End If
                reachFeature = outRFeatureCursor.NextFeature
            Loop
            If Not reachstepProgressor Is Nothing Then
                reachstepProgressor.Hide()
            End If
            ' Releases the cursor and clears the variable, so the same check in Finally skips it
            ' on the normal path.
            If Not outRFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(outRFeatureCursor)
                outRFeatureCursor = Nothing
            End If
            pGPUtil.CleanupEditSession(False)

            ' On success exMessage is left unchanged, which Execute treats as no error.
            Return "Computing basin auto name completed successfully!"
        Catch ex As Exception
            ' Any exception ends the edit session along the same path as cancel, and its text is
            ' both stored in exMessage and returned.
            pGPUtil.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
          If Not outRFeatureCursor Is Nothing Then ' If its valid
                Marshal.ReleaseComObject(outRFeatureCursor) ' Then decrement the ref counter of all objects of this COM
                outRFeatureCursor = Nothing ' Finally set the object to nothing (prevents usage of the RCW object which would raise an exception)
            End If
        End Try

    End Function

End Class
End Namespace
