' Runs a geoprocessing tool that reads the raw DEM raster at each centroid point and writes the
' value, scaled by the raster's Z and linear unit factors, into the centroid layer's ELEVATION
' field. ParameterInfo builds the three parameters (raster, centroid features, derived output) and
' records their positions. Validate, UpdateParameters and Execute all read parameter values by
' those positions. Execute resolves the program manager and configuration node, turns the raster
' and centroid values into framework layers keyed by tag name, then hands them to
' CentroidElevationWk for the per-feature loop. The IGPFunction members only forward to their
' IGPFunction2 counterparts, so both interfaces behave the same.
Imports ARDN = ESRI.ArcGIS.Geodatabase
Imports AGP = ESRI.ArcGIS.Geoprocessing
Imports AO = ESRI.ArcGIS.esriSystem
Imports SA = ESRI.ArcGIS.SpatialAnalyst
Imports APGP = ESRI.PRIREFEN.HECGeoHMS9
Imports APHYGP = ESRI.PRIREFEN.ApHydro


Namespace HECGeoHMS9

''' <summary>
''' One instance serves both geoprocessing interfaces, so the fields set in ParameterInfo are later
''' read by Validate, UpdateParameters and Execute on the same object.
''' </summary>
Public Class GPCentroidElevation
    Implements AGP.IGPFunction2

#Region "class members"
    Private m_geoProcessor As AGP.GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo. Execute and UpdateParameters use it to unpack values, so
    ''' ParameterInfo must run on this instance before either of them.
    ''' </summary>
    Private m_gpUtilities As AGP.IGPUtilities2

    ''' <summary>
    ''' Holds the ParameterInfo array until UpdateParameters replaces it with the current values
    ''' array. Validate passes whichever it holds to InternalValidate.
    ''' </summary>
    Private m_parameters As AO.IArray

    Private m_metaDataFile As String
    Private m_helpContextID As Long
    ''' <summary>
    ''' Set only in the branches that load the configuration XML, in ParameterInfo and Execute.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Project name read from the map element when a program manager already lives in the map. It
    ''' is left unset when the configuration is loaded from XML instead.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_configNodeName As String

    ''' <summary>
    ''' Position of the centroid features parameter. It is set to 1 in ParameterInfo, even though
    ''' the name mentions elevation.
    ''' </summary>
    Private m_centroidElevationIndex As Integer
    Private m_rawDEMIndex As Integer

    ''' <summary>
    ''' Position of the derived output parameter, set to 2. UpdateParameters copies the centroid
    ''' input onto it.
    ''' </summary>
    Private m_outputIndex As Integer

#End Region

#Region "constructors and finalizers"
    ''' <summary>
    ''' Sets the metadata file name and the help context id that the MetadataFile and HelpContext
    ''' properties return.
    ''' </summary>
    Public Sub New()
        m_geoProcessor = New AGP.GeoProcessor
        m_metaDataFile = "CentroidElevation_geohms.xml"
        m_helpContextID = 60030018
    End Sub
#End Region

#Region "IGPFunction2 Members"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "CentroidElevation"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Centroid Elevation"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Builds the function name through the GeoHMS function factory from Name, so the
            ' factory has to recognise "CentroidElevation".
            Dim pFunctionFactory As AGP.IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return pFunctionFactory.GetFunctionName(Name)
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
    ''' On any exception the error is logged and the property returns Nothing, which Validate then
    ''' keeps as m_parameters.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New AGP.GPUtilities
                End If

                ' Reuses the program manager already attached to the map when there is one, with
                ' the fixed node "GeoHMSConfig" and the map element name as project. Otherwise it
                ' loads HECGeoHMS.xml from the application path and uses the node name that
                ' LoadXml returns.
                If (ApConfigGP.ApProgMgrInMap Is Nothing) Then
                    'get the help document name
                    ' Create the AP Program Manager.
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr()
                    m_ahdName = ApConfig.appPath + "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                'Define the input and output parameters
                Dim paraminfoIn As New AO.ArrayClass
                Dim in_parameter As AGP.IGPParameterEdit3 = New AGP.GPParameterClass
                Dim out_parameter As AGP.IGPParameterEdit3 = New AGP.GPParameterClass
                'input rawdem
                Dim errMessage As String
                Dim rawDEMLayer As ApFramework9.ApLayer
                ' The layer definition found under the "RawDEM" tag supplies the parameter's
                ' default value and type. Any error text is written into errMessage and is not
                ' checked here.
                rawDEMLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", errMessage, True)
                in_parameter = ApConfigGP.GetGPParameterFromApLayer("", rawDEMLayer, "in_rawdem_raster", AGP.esriGPParameterDirection.esriGPParameterDirectionInput, AGP.esriGPParameterType.esriGPParameterTypeRequired)
                paraminfoIn.Add(in_parameter)
                ' The indices must match the order of the Add calls. UpdateParameters and Execute
                ' read paramvalues.Element with these numbers, so reordering the Adds without
                ' updating them mixes up the raster and the centroids.
                m_rawDEMIndex = 0
                'input centroid
                Dim centroidLayer As ApFramework9.ApLayer
                centroidLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Centroid", errMessage, True)
                in_parameter = ApConfigGP.GetGPParameterFromApLayer("", centroidLayer, "in_centroid_features", AGP.esriGPParameterDirection.esriGPParameterDirectionInput, AGP.esriGPParameterType.esriGPParameterTypeRequired)
                paraminfoIn.Add(in_parameter)
                m_centroidElevationIndex = 1

                ' The output is a derived parameter with no user input. UpdateParameters fills it
                ' from the centroid input.
                out_parameter = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_centroid_features", "Output Centroid Features")
                paraminfoIn.Add(out_parameter)
                m_outputIndex = 2

                Return paraminfoIn
            Catch ex As Exception
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            Finally
                ' Forces a collection and waits for finalizers, so the wrappers created while
                ' building the parameters are finalized before the property returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' ParameterInfo is built only once per instance. Later calls keep whatever
            ' UpdateParameters last stored.
            If (m_parameters Is Nothing) Then
                m_parameters = Me.ParameterInfo
            End If

            If (updateValues) Then
                ' Runs before InternalValidate, so the centroid parameter's field list and the
                ' derived output are already refreshed when the tool validates them.
                UpdateParameters(paramvalues, envMgr)
            End If

            ' With updateValues True, m_parameters now holds paramvalues itself, because
            ' UpdateParameters assigned it.
            Dim gpMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, gpMessages)

            Return gpMessages
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Function

#End Region

#Region "main routine"

    '''<summary>Once the inputs have been updated, the derived output parameter
    '''is updated with its input parameter counterpart.</summary>
    '''
    '''<param name="paramvalues" >An IArray of IGPValues pointing to the ParameterInfo 
    '''parameters</param>
    '''<param name="pEnvMgr" >An IGPEnvironmentManager</param>
    ''' 
    '''<remarks></remarks>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Replaces the ParameterInfo array stored by Validate with the live values array.
            m_parameters = paramvalues

            'centroidElevation
            Dim pLayers As New ApFramework9.ApLayers
            Dim pLayer As ApFramework9.ApLayer
            Dim pFields As ApFramework9.ApFields
            Dim pField As ApFramework9.ApField
            ' Builds a template "Centroid" point layer. Its required ELEVATION field is used to
            ' describe the fields the centroid input must carry.
            pLayer = pLayers.Create("Centroid", True, ApFramework9.ApLayerType.apFeatureLayer, _
                                    ApFramework9.ApLayerCreation.apLayerMustExist, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                    ARDN.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasFalse, ApFramework9.ApHas.apHasFalse, "", True)
            pFields = pLayer.fields
            pField = pFields.create("ELEVATION", ApFramework9.ApFieldMustExist.apFieldMustExist, ARDN.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)
            pLayers.Add(pLayer, pLayer.TagName)

            Dim outgpValue As ARDN.IGPValue
            Dim centroidParam As AGP.IGPParameter = paramvalues.Element(m_centroidElevationIndex)
            outgpValue = m_gpUtilities.UnpackGPValue(centroidParam)
            Dim centroidApLayer As ApFramework9.ApLayer
            ' Fields are attached only once a centroid value has been chosen. The output update at
            ' the end still runs when the input is empty.
            If Not (outgpValue.IsEmpty) Then
                ' Looks up the configured layer using the template's TagName and an empty error
                ' string. The result is passed together with the template to decorate the
                ' parameter with the required fields.
                centroidApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(centroidParam, pLayer, centroidApLayer)
            End If
          
            'Final output update
            Dim out_feature_classParam As AGP.IGPParameter = paramvalues.Element(m_outputIndex)
            ' Copies the centroid input onto the derived output, so the output names the same
            ' feature class that Execute edits in place.
            ApConfigGP.UpdateOutputDETableWithInput(centroidParam, out_feature_classParam)

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

#End Region

#Region "Update Messages"

    ''' <summary>
    ''' Adds no messages of its own. It returns whether or not InternalValidate reported an error,
    ''' and only logs an exception raised while reading Messages.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            'Check if error occurs during the updateParameters routine
            If Messages.IsError Then
                Return
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

#End Region

#Region "Execute"

    '''<summary>Main function to execute when the geoprocessing tool is run.
    ''' It processes the input parameters and passes them to the main function.</summary>
    '''
    '''<remarks></remarks>

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        ' The program manager is resolved again here because Execute may run on an instance whose
        ' ParameterInfo ran in another context. The branches mirror those in ParameterInfo.
        Try
            'get document properties
            If (ApConfigGP.ApProgMgrInMap Is Nothing) Then
                'get the help document name
                ' Create the AP Program Manager.
                m_apProgMgr = New ApFramework9.ApProgWorkMgr()
                m_ahdName = ApConfig.appPath + "HECGeoHMS.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_apProgMgr = ApConfigGP.ApProgMgrInMap
                m_configNodeName = "GeoHMSConfig"
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
           

            Dim iDebug As Integer = m_apProgMgr.iProgDebug

            ' Maps each template's TagName to the unpacked value of its parameter.
            ' GetApLayersByGPValueCollection uses this map to bind the templates to real layers.
            Dim inputColl As New Hashtable
            Dim exMessage As String

            Dim in_feature_classesParam As AGP.IGPParameter
            Dim in_feature_classesGPValue As ARDN.IGPValue
            Dim calParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            'add centroid elevation layer
            Dim centroidElevationLayer As ApFramework9.ApLayer
            Dim centroidElevationLayers As New ApFramework9.ApLayers()

            calParam = paramvalues.Element(m_rawDEMIndex)
            Dim calGpValue As ARDN.IGPValue = m_gpUtilities.UnpackGPValue(calParam)
            ' The raster template is registered under "RawDEM". CentroidElevationWk looks layers
            ' up by that same tag, so the tag strings in both places must stay equal.
            centroidElevationLayer = centroidElevationLayers.Create("RawDEM", True, ApFramework9.ApLayerType.apFeatureLayer, _
                                    ApFramework9.ApLayerCreation.apLayerMustExist, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                    ARDN.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasFalse, ApFramework9.ApHas.apHasFalse, "", True)
            centroidElevationLayers.Add(centroidElevationLayer, centroidElevationLayer.TagName)
            inputColl.Add(centroidElevationLayer.TagName, calGpValue)

            'Centroid
            Dim centroidLayer As ApFramework9.ApLayer
            Dim fields As ApFramework9.ApFields
            Dim elevField As ApFramework9.ApField
            ' Same template as in UpdateParameters. Declaring ELEVATION as must-exist makes the
            ' layer resolution depend on the field being present.
            centroidLayer = centroidElevationLayers.Create("Centroid", True, ApFramework9.ApLayerType.apFeatureLayer, _
                                    ApFramework9.ApLayerCreation.apLayerMustExist, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                    ARDN.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasFalse, ApFramework9.ApHas.apHasFalse, "", True)
            fields = centroidLayer.fields
            elevField = fields.create("ELEVATION", ApFramework9.ApFieldMustExist.apFieldMustExist, ARDN.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(elevField, elevField.TagName)
            centroidElevationLayers.Add(centroidLayer, centroidLayer.TagName)
            in_feature_classesParam = paramvalues.Element(m_centroidElevationIndex)
            in_feature_classesGPValue = m_gpUtilities.UnpackGPValue(in_feature_classesParam)
            inputColl.Add(centroidLayer.TagName, in_feature_classesGPValue)


            'convert old parameters to apLayers
            Dim apLayers As ApFramework9.ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, centroidElevationLayers, inputColl, exMessage)
            ' A VB string that was never assigned equals "", so an untouched exMessage passes this
            ' check.
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If

            ' The function's return value is ignored. Success or failure is judged only by whether
            ' CentroidElevationWk wrote text into exMessage, including the cancel message.
            CentroidElevationWk(apLayers, m_apProgMgr.iProgDebug, trackcancel, message, exMessage)

            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            ' Failures are both logged and reported as tool error code 2.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

#End Region

#Region "helper functions"
    ''' <summary>Returns default rendering for the output parameters </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        'All derived datasets should not show up on the ArcMap display
        Return Nothing
    End Function

    ''' <summary>
    ''' IGPFunction members from here on forward to the IGPFunction2 implementations, so both
    ''' interfaces return the same values and run the same code.
    ''' </summary>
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
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region

#Region "Centroid Elevation Wk"
    ''' <summary>
    ''' Returns a status string, but callers rely on exMessage. It is set on cancellation, on unit
    ''' lookup failure and on any exception, and left untouched on success.
    ''' </summary>
    Private Function CentroidElevationWk(ByVal apLayers As ApFramework9.ApLayers, ByVal debug As Integer, _
                             ByRef trackcancel As AO.ITrackCancel, ByRef messages As ARDN.IGPMessages, ByRef exMessage As String) As String
        CentroidElevationWk = ""
        Dim pFCursor As ARDN.IFeatureCursor = Nothing
        ' A local GPUtilities hides the field of the same name. Every edit session opened and
        ' closed below goes through this instance.
        Dim m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

        Try
            Dim centroidLayer As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("Centroid")
            Dim pCentroidFC As ESRI.ArcGIS.Carto.IFeatureLayer = centroidLayer.pLayer
            Dim pCentroidFeatureClass As ARDN.IFeatureClass = pCentroidFC.FeatureClass
            ' Resolves the field positions against the actual feature class, so pElevField.index
            ' points to the real ELEVATION column when values are written.
            centroidLayer.fields.UpdateFieldsIndex(pCentroidFeatureClass)

            Dim rawDEMLayer As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("RawDEM")
            Dim pRawDEMRaster As ESRI.ArcGIS.Carto.IRasterLayer = rawDEMLayer.pLayer
            Dim pGeoDS As ARDN.IGeoDataset = pRawDEMRaster.Raster

            Dim pElevField As ApFramework9.ApField = centroidLayer.fields.getApFieldByTagName("ELEVATION")
            ' Point sampling goes through the raster layer's Identify interface rather than
            ' reading raster pixel blocks directly.
            Dim pIdentify As ESRI.ArcGIS.Carto.IIdentify = pRawDEMRaster

            Dim mapUnitToMeterFactor As Double = APHYGP.GDBHelper.ReturnMetersPerLinearUnit(pGeoDS, exMessage)
            Dim rasterZUnitFactor As Double = APHYGP.GDBHelper.ReturnZUnitFactorGP(pGeoDS, messages, exMessage)
            ' Both unit helpers may write exMessage. A single check after both calls stops before
            ' any edit session is opened.
            If exMessage <> "" Then
                Return exMessage
            End If
            ' Converts sampled cell values to the stored units. For example, if rasterZUnitFactor
            ' is 0.5 and mapUnitToMeterFactor is 1, the factor is 0.5 and a cell read as "120" is
            ' stored as 60.
            Dim ZUnitMeterFactor As Double = rasterZUnitFactor / mapUnitToMeterFactor

            'use the selected centroids, or all centroids when none are selected
            Dim pCentroidFS As ESRI.ArcGIS.Carto.IFeatureSelection = pCentroidFC
            Dim pSelection As ARDN.ISelectionSet = pCentroidFS.SelectionSet
            Dim pTotalFeatures As Long = pSelection.Count
            ' With no selection on the layer, every feature of the class is selected with a null
            ' filter. Otherwise only the user's selection is processed.
            If pTotalFeatures = 0 Then
                pSelection = pCentroidFeatureClass.Select(Nothing, ARDN.esriSelectionType.esriSelectionTypeIDSet, _
                                                            ARDN.esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            pTotalFeatures = pSelection.Count
            pSelection.Search(Nothing, False, pFCursor)
            Dim pFeat As ARDN.IFeature = pFCursor.NextFeature
            ' The edit session is opened only after the cursor is positioned. Every path out of
            ' the loop closes it: normal end, cancel, or an exception in the catch.
            m_gpUtilities.SetupEditSession(pCentroidFeatureClass)
            Dim pStepprogressor As AO.IStepProgressor
            ' The cancel tracker doubles as the progressor. It steps once per feature from 0 to
            ' the feature count.
            If Not trackcancel Is Nothing Then
                pStepprogressor = trackcancel
                pStepprogressor.MinRange = 0
                pStepprogressor.MaxRange = pTotalFeatures
                pStepprogressor.StepValue = 1
                pStepprogressor.Message = "Computing centroid elevation.."
                pStepprogressor.Position = 0
                pStepprogressor.Show()
            End If

            messages.AddMessage("Computing centroid elevation..")
            Dim centroidElevation As Double
            Dim pHits As AO.IArray
            Dim count As Long = 0
            While Not pFeat Is Nothing
                If Not trackcancel Is Nothing Then
                    ' Cancellation is checked before each feature. Leaving here closes the session
                    ' and hides the progress bar, and the Finally block releases the cursor.
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        If Not pStepprogressor Is Nothing Then
                            pStepprogressor.Hide()
                        End If
                        m_gpUtilities.CleanupEditSession(False)
                        Return exMessage
                    End If
                End If
                pHits = pIdentify.Identify(pFeat.ShapeCopy)
                ' When Identify returns no hits or the first hit's MapTip is "NoData", the feature
                ' gets 0 instead of a sampled value.
                centroidElevation = 0
                If Not pHits Is Nothing Then
                    Dim pIdentifyObj As ESRI.ArcGIS.Carto.IRasterIdentifyObj = pHits.Element(0)
                    If pIdentifyObj.MapTip <> "NoData" Then
                        ' The map tip text is converted to Double. Text that cannot be converted
                        ' throws, which jumps to the catch and ends the whole run.
                        centroidElevation = CType(pIdentifyObj.MapTip, Double)
                        centroidElevation = centroidElevation * ZUnitMeterFactor
                    End If
                End If
                pFeat.Value(pElevField.index) = centroidElevation
                pFeat.Store()
                count = count + 1
                ' After every 5000 stored features the edit session is closed and reopened, so
                ' each session covers at most 5000 edits. The counter restarts at 0.
                If count = 5000 Then
                    m_gpUtilities.CleanupEditSession(False)
                    m_gpUtilities.SetupEditSession(pCentroidFeatureClass)
                    count = 0 'reset the intermediate counter
                End If
                If Not pStepprogressor Is Nothing Then
                    pStepprogressor.Step()
                End If
                pFeat = pFCursor.NextFeature
            End While
            If Not pStepprogressor Is Nothing Then
                pStepprogressor.Hide()
            End If

            ' Closes the last session, which holds any features stored since the most recent
            ' 5000-feature restart.
            m_gpUtilities.CleanupEditSession(False)

            If Not pFCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                ' Set to Nothing after release so the Finally block does not release the same
                ' cursor a second time.
                pFCursor = Nothing
            End If

            Return "Computing centroid elevation completed successfully!"

        Catch ex As Exception
            ' The exception path passes True to CleanupEditSession, while the normal and cancel
            ' paths pass False.
            m_gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Releases the cursor on the cancel and exception paths, which return before the
            ' explicit release above.
            If Not pFCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try
    End Function

#End Region
End Class

End Namespace
