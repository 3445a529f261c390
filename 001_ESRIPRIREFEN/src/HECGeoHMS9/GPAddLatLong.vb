' Adds degree-minute-second latitude and longitude text to point features, writing it into the
' LATDMS and LONGDMS string fields. The geoprocessing framework reads ParameterInfo to get one
' input point layer and one derived output. While the dialog is edited it calls Validate, which
' runs UpdateParameters and UpdateMessages; to run the tool it calls Execute. Execute resolves the
' project configuration, maps the chosen input to a "Point" layer descriptor and hands the
' resolved layers to AddLatLongWk, which projects each point to geographic NAD 1983 and stores the
' formatted values. The IGPFunction members near the end forward to their IGPFunction2
' counterparts.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.HECGeoHMS9
Imports ApFramework9

Namespace HECGeoHMS9

    Public Class GPAddLatLong
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
        Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
        ''' <summary>
        ''' Created on the first read of ParameterInfo; Validate, UpdateParameters, Execute and
        ''' AddLatLongWk all call it, so ParameterInfo must have been read before any of them.
        ''' </summary>
        Private m_gpUtilities As IGPUtilities2
        ''' <summary>
        ''' Holds the parameter definitions from ParameterInfo until UpdateParameters replaces them
        ''' with the live values passed in.
        ''' </summary>
        Private m_parameters As IArray

        Private m_metaDataFile As String = "AddLatLong_geohms.xml"

        Private m_helpContextID As Long = 60030018

        Private m_ahdName As String
        ''' <summary>
        ''' Set only when a program manager hosted in the map exists; when the configuration comes
        ''' from the XML file it keeps its previous value, which starts as Nothing.
        ''' </summary>
        Private m_ahProjName As String

        Private m_apProgMgr As ApFramework9.ApProgWorkMgr
        ''' <summary>
        ''' Either the node name returned by LoadXml or the fixed "GeoHMSConfig" when the map's
        ''' manager is reused.
        ''' </summary>
        Private m_configNodeName As String

        ''' <summary>
        ''' Positions of the input and derived output parameters in the array built by
        ''' ParameterInfo; both stay 0 until ParameterInfo has run.
        ''' </summary>
        Private m_pointIndex As Integer
        Private m_outputIndex As Integer
#Region "IGPFunction2 Members"

        ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
            Get
                Return "AddLatitudeLongitude"
            End Get
        End Property

        ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
            Get
                Return "Add Latitude Longitude" 'disply name shown in 
            End Get
        End Property

        ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
            Get
                Dim gpFunctionFactory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
                ' The string must match Name so the factory returns the name object of this same
                ' tool.
                Return gpFunctionFactory.GetFunctionName("AddLatitudeLongitude")
            End Get
        End Property

        Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
            Return Nothing
        End Function

        ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext

            Get
                Return m_helpContextID
            End Get
        End Property

        ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
            Get
                Return "Arc_Hydro_toc.chm" 'return empty string to use tool dialog help button to display tool help
            End Get
        End Property

        Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
            Return True 'open for testing and use
        End Function

        ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
            Get
                Return m_metaDataFile
            End Get
        End Property
        ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
            Get
                'Return empty string to use tool dialog
                Return Nothing
            End Get
        End Property

        ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
            Get

                Try
                    'first time initialize the gp utilities
                    If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                    'create parameters 
                    If ApConfigGP.ApProgMgrInMap Is Nothing Then
                        ' Without a manager hosted in the map, a new one is built from
                        ' HECGeoHMS.xml in the application folder and LoadXml supplies the
                        ' configuration node name; otherwise the map's manager, the fixed node
                        ' name and the project name read from the map's element are used. Execute
                        ' repeats the same choice when it runs.
                        m_apProgMgr = New ApFramework9.ApProgWorkMgr
                        m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_apProgMgr = ApConfigGP.ApProgMgrInMap
                        m_configNodeName = "GeoHMSConfig"
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                    End If

                    Dim [paramArray] As IArray = New ArrayClass
                    Dim outParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                    Dim derivedOutparam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                    Dim strError As String

                    'make input data, get feature class name
                    Dim apLayerIn As ApFramework9.ApLayer
                    ' Looks up the layer configured under the "Point" tag for the current
                    ' configuration and project, which seeds the input parameter.
                    apLayerIn = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", strError, True)

                    ' The required input parameter is added first, which is why m_pointIndex is 0;
                    ' the derived output follows at index 1.
                    outParam = ApConfigGP.GetGPParameterFromApLayer("", _
                        apLayerIn, "in_point_features", _
                        ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                    [paramArray].Add(outParam)
                    m_pointIndex = 0

                    ' A derived output is not entered by the user; UpdateParameters fills its
                    ' description from the input.
                    derivedOutparam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_point_features", _
                                "Output Point Features")
                    [paramArray].Add(derivedOutparam)
                    m_outputIndex = 1

                    Return [paramArray]

                Catch ex As Exception
                    ' Any failure is logged and Nothing is returned, leaving the tool without a
                    ' parameter list.
                    ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
                    Return Nothing
                Finally
                    ' Runs after both the return and the catch, forcing a collection and waiting
                    ' for finalizers so released COM wrappers are finalized before the property
                    ' returns.
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()

                End Try


            End Get
        End Property

        Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
            Try
                ' The first call fills m_parameters from ParameterInfo, which also creates the
                ' m_gpUtilities used a few lines below.
                If m_parameters Is Nothing Then
                    m_parameters = ParameterInfo
                End If
                If updateValues = True Then
                    ' Field requirements and the derived output are refreshed before
                    ' InternalValidate, so its checks see the updated values.
                    UpdateParameters(paramvalues, envMgr)
                End If

                Dim errors As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

                'if there are no errors internally then do manual validation
                UpdateMessages(paramvalues, envMgr, errors)

                Return errors
            Catch ex As Exception
                ' On an exception the error is logged and the function falls through, returning
                ' Nothing instead of a message set.
                ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
            End Try
        End Function

        Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
            Try
                'Set the member paramvalues to the parameter array 
                m_parameters = paramvalues

                ' Builds a descriptor for an existing simple point feature layer tagged "Point"
                ' that carries the LATDMS and LONGDMS string fields, created if missing; Execute
                ' builds the same descriptor.
                Dim apLayerOuts As ApLayers
                apLayerOuts = New ApLayersClass
                Dim apApLayerOut As ApLayer
                Dim fields As ApFields
                apApLayerOut = apLayerOuts.Create("Point", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, _
                                                   ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", _
                                                   "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)

                fields = apApLayerOut.Fields

                'add fields
                Dim field As ApField
                field = fields.Create("LATDMS", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                fields.Add(field, field.TagName)

                field = fields.Create("LONGDMS", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                fields.Add(field, field.TagName)

                apLayerOuts.Add(apApLayerOut, apApLayerOut.TagName)

                Dim pointFeatures_param As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_pointIndex)
                Dim pointFeatures_value As IGPValue = m_gpUtilities.UnpackGPValue(pointFeatures_param)
                ' The input parameter gets the descriptor's field requirements, together with the
                ' configured layer for the same tag, only once the user has chosen an input.
                If pointFeatures_value.IsEmpty = False Then
                    ApConfigGP.UpdateGPParameterWithFields(pointFeatures_param, apApLayerOut, _
                        ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apApLayerOut.TagName, "", True))
                End If


                ' Runs whether or not the input is empty, copying the input's description onto the
                ' derived output.
                Dim outputPoints_param As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_outputIndex)
                ApConfigGP.UpdateOutputDETableWithInput(pointFeatures_param, outputPoints_param)
            Catch ex As Exception
                ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
            End Try

        End Sub

        Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
            Try

                Dim gpMsg As IGPMessage = Messages
                ' Stops at once when the message set already reports an error.
                If gpMsg.IsError() = True Then Exit Sub

            Catch ex As Exception
                ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
            End Try

        End Sub

        Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

            Try
                'feed tool input to procesor
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    ' Same configuration choice as in ParameterInfo, made again at run time.
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If

                Dim progDebug As Integer = m_apProgMgr.iProgDebug
                Dim exMessage As String

                ' Maps each descriptor tag to the GP value the user chose;
                ' GetApLayersByGPValueCollection resolves this table into concrete layers.
                Dim htblLayerGPValue As New Hashtable
                Dim inputApLayers As New ApLayers
                Dim apApLayerIn As ApLayer
                Dim fields As ApFields
                Dim inputFeaturesParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
                Dim inputFeaturesValue As IGPValue

                ' Same "Point" descriptor as in UpdateParameters, with LATDMS and LONGDMS created
                ' if missing.
                apApLayerIn = inputApLayers.Create("Point", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, _
  ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", _
  "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)

                fields = apApLayerIn.Fields

                'add fields
                Dim field As ApField
                field = fields.Create("LATDMS", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                fields.Add(field, field.TagName)

                field = fields.Create("LONGDMS", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                fields.Add(field, field.TagName)

                inputApLayers.Add(apApLayerIn, apApLayerIn.TagName)


                inputFeaturesParam = paramvalues.Element(m_pointIndex)
                ' UnpackGPValue resolves the parameter to its value, relying on the m_gpUtilities
                ' created in ParameterInfo.
                inputFeaturesValue = m_gpUtilities.UnpackGPValue(inputFeaturesParam)

                'feed input to mapping table
                htblLayerGPValue.Add(apApLayerIn.TagName, inputFeaturesValue)
                Dim alayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection( _
                    m_apProgMgr, m_configNodeName, m_ahProjName, inputApLayers, htblLayerGPValue, exMessage)
                ' exMessage starts as Nothing, which VB compares as equal to "", so only a message
                ' set by the resolver reports an error and stops the run.
                If exMessage <> "" Then
                    message.AddError(2, exMessage)
                    Exit Sub
                End If

                'call execute the actual gp function
                Me.AddLatLongWk(alayers, m_apProgMgr.iProgDebug, trackcancel, message, exMessage)
                ' AddLatLongWk sets exMessage only when the user cancels or an exception is
                ' caught, and either case is reported here as an error.
                If exMessage <> "" Then
                    message.AddError(2, exMessage)
                    Exit Sub
                End If

            Catch ex As Exception
                ' Exceptions are both logged and added to the tool's messages.
                ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
                message.AddError(2, ex.ToString())
            End Try
        End Sub

        ''' <summary>
        ''' The members below implement the older IGPFunction interface by forwarding to the
        ''' IGPFunction2 members above, so both interfaces share one implementation.
        ''' </summary>
        Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
            Return Nothing
        End Function

        ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
            Get
                Return Me.ParameterInfo
            End Get
        End Property

        ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
            Get
                'Return empty string to use tool dialog
                Return Me.DialogCLSID
            End Get
        End Property

        ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
            Get
                Return Me.DisplayName
            End Get
        End Property

        Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
            Execute(paramvalues, trackcancel, envMgr, message)
        End Sub

        ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
            Get
                Return Me.FullName
            End Get
        End Property

        ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
            Get
                Return Me.HelpContext
            End Get
        End Property

        ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
            Get
                Return Me.HelpFile
            End Get
        End Property

        Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
            Return Me.IsLicensed
        End Function

        ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
            Get
                Return Me.MetadataFile
            End Get
        End Property

        ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
            Get
                Return Me.Name
            End Get
        End Property

        Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
            Return Me.Validate(paramvalues, updateValues, envMgr)
        End Function

#End Region

        ''' <summary>
        ''' Writes the lat/long strings for the "Point" layer found in apLayers and returns a status
        ''' string. Problems go through exMessage, which is set on cancel or exception and left
        ''' untouched on success; this is how Execute tells the outcomes apart.
        ''' </summary>
        Function AddLatLongWk(ByVal apLayers As ApLayers, ByVal debug As Integer, _
            ByRef trackcancel As ITrackCancel, _
            ByRef messages As IGPMessages, _
            ByRef exMessage As String) As String

            Dim gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
            Dim featureCursorInStream As IFeatureCursor
            Dim pPro As IStepProgressor
            Try

                'feed input stream
                'by using apLayer
                Dim apLayerPoint As ApLayer
                Dim pointFeatureClass As IFeatureClass
                Dim pointFeatureLayer As IFeatureLayer
                Dim pointFeatures As IPoint
                Dim featureIndexLat, featureIndexLong As Long
                Dim ipLat, ipLong As Long
                Dim dout As Double
                Dim counter As Long
                Dim pSelSet As ISelectionSet
                Dim selFeatCount As Long

                apLayerPoint = apLayers.GetApLayerByTagName("Point")

                pointFeatureLayer = apLayerPoint.pLayer
                pointFeatureClass = pointFeatureLayer.FeatureClass
                ' Field positions are looked up by the name the descriptor gives each tag, not by
                ' the tag text itself.
                featureIndexLat = pointFeatureClass.FindField(apLayerPoint.Fields.GetApFieldByTagName("LATDMS").Name)
                featureIndexLong = pointFeatureClass.FindField(apLayerPoint.Fields.GetApFieldByTagName("LONGDMS").Name)

                Dim pselectionFeature As ESRI.ArcGIS.Carto.IFeatureSelection = pointFeatureLayer
                pSelSet = pselectionFeature.SelectionSet
                selFeatCount = pSelSet.Count

                ' With nothing selected, an ID selection of the whole feature class is taken, so
                ' every feature is processed; otherwise only the selected features are.
                If (selFeatCount = 0) Then
                    pSelSet = pointFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
                End If

                ' The count is read again because the selection set may have been replaced above;
                ' it sets the progress range.
                selFeatCount = pSelSet.Count
                ' A non-recycling cursor returns a separate feature object per row, so each one
                ' can be edited and stored.
                pSelSet.Search(Nothing, False, featureCursorInStream)

                ' Edit sessions are opened on both the local and the shared utilities object, and
                ' both are closed on cancel and at the normal end.
                gpUtilities.SetupEditSession(pointFeatureClass)
                If Not trackcancel Is Nothing Then
                    pPro = trackcancel
                    pPro.MinRange = 0

                    ' The range is the feature count, and each feature advances the bar by
                    ' one step.
                    pPro.MaxRange = selFeatCount
                    pPro.StepValue = 1
                    pPro.Message = "Adding latitude and logitude for points.."
                    pPro.Position = 0
                    pPro.Show()

                End If

                messages.AddMessage("Adding latitude and logitude for points..")
                Me.m_gpUtilities.SetupEditSession(pointFeatureClass)
                Dim inFeature As IFeature
                Dim spRef As ISpatialReference
                Dim latLongSR As IGeographicCoordinateSystem
                Dim spatialRefEnv As SpatialReferenceEnvironment
                spatialRefEnv = New SpatialReferenceEnvironment
                latLongSR = spatialRefEnv.CreateGeographicCoordinateSystem(ESRI.ArcGIS.Geometry.esriSRGeoCSType.esriSRGeoCS_NAD1983)
                spRef = latLongSR
                ' The target is geographic NAD 1983; a false origin of (-180, -90) with 1000000
                ' units per degree gives stored coordinates a resolution of a millionth of a
                ' degree.
                spRef.SetFalseOriginAndUnits(-180, -90, 1000000)

                Dim pLatLonFormat As ILatLonFormat
                pLatLonFormat = New LatLonFormatClass


                inFeature = featureCursorInStream.NextFeature
                Dim ipLatLong As IPoint
                While Not inFeature Is Nothing
                    ' Cancel is checked before each feature; the edit sessions are closed,
                    ' exMessage is set, and the Finally block still releases the cursor.
                    If Not trackcancel Is Nothing AndAlso Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        m_gpUtilities.CleanupEditSession(False)
                        gpUtilities.CleanupEditSession(False)
                        Exit Function
                    End If

                    ' The projection is applied to ShapeCopy, not to the shape itself, so the
                    ' stored geometry is unchanged and only the two text fields are written.
                    pointFeatures = inFeature.ShapeCopy
                    ipLatLong = pointFeatures
                    ipLatLong.Project(spRef)
                    ' GetDMS splits the decimal latitude into whole degrees, whole minutes and
                    ' fractional seconds. Seconds are rounded to whole numbers and any 60 produced
                    ' by rounding is carried. Example: 35.9999 gives 35, 59, 59.64, which rounds
                    ' to 60 and carries to 36, 0, 0, stored as "36_0_0".
                    pLatLonFormat.GetDMS(ipLatLong.Y, ipLat, ipLong, dout)
                    dout = Math.Round(dout, 0)
                    CarryRoundedSeconds(ipLat, ipLong, dout)

                    inFeature.Value(featureIndexLat) = ipLat & "_" & ipLong & "_" & dout
                    ' The same two Long variables are reused with their roles swapped: here ipLong
                    ' receives degrees and ipLat minutes, so the string is still
                    ' degrees_minutes_seconds. Example: an X of 97.5 gives 97, 30, 0 and is stored
                    ' as "97_30_0".
                    pLatLonFormat.GetDMS(ipLatLong.X, ipLong, ipLat, dout)
                    dout = Math.Round(dout, 0)
                    CarryRoundedSeconds(ipLong, ipLat, dout)
                    inFeature.Value(featureIndexLong) = ipLong & "_" & ipLat & "_" & dout
                    inFeature.Store()

                    counter += 1
                    ' Every 1000 stored features the shared edit session is closed, memory is
                    ' collected and the session is reopened, which bounds how many edits one
                    ' session spans; counter then restarts at 0.
                    If counter = 1000 Then
                        m_gpUtilities.CleanupEditSession(False)
                        System.GC.Collect()
                        System.GC.WaitForPendingFinalizers()
                        m_gpUtilities.SetupEditSession(pointFeatureClass)
                        counter = 0
                    End If


                    If Not pPro Is Nothing Then pPro.Step()

                    inFeature = featureCursorInStream.NextFeature

                End While
                ' On a normal end the progress bar is hidden, both edit sessions are closed and
                ' the cursor is released; because the variable is then Nothing, the Finally block
                ' skips a second release.
                If Not pPro Is Nothing Then pPro.Hide()

                m_gpUtilities.CleanupEditSession(False)
                gpUtilities.CleanupEditSession(False)
                If Not featureCursorInStream Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(featureCursorInStream)
                    featureCursorInStream = Nothing
                End If

                Return "Adding latitude and longitude for points completed successfully!"
            Catch ex As Exception
                ' On failure only the local utilities' session is cleaned up, with True, and the
                ' exception text goes both to exMessage and to the return value.
                gpUtilities.CleanupEditSession(True)
                exMessage = ex.ToString
                Return exMessage
            Finally
                ' Runs on every exit, including the cancel return, and releases the COM cursor
                ' unless the success path already has.
                If Not featureCursorInStream Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(featureCursorInStream)
                    featureCursorInStream = Nothing
                End If
            End Try

        End Function

        ''' <summary>
        ''' Carries a rounded seconds value of 60 into minutes, and a resulting 60 minutes into
        ''' degrees, moving degrees away from zero. Example: -97, 59, 60 becomes -98, 0, 0. Rounded
        ''' seconds reach at most 60 and minutes at most 59 before the carry, so one carry at each
        ''' level is enough.
        ''' </summary>
        Private Sub CarryRoundedSeconds(ByRef degrees As Long, ByRef minutes As Long, ByRef seconds As Double)
            If seconds >= 60 Then
                seconds -= 60
                minutes += 1
                If minutes >= 60 Then
                    minutes -= 60
                    If degrees < 0 Then degrees -= 1 Else degrees += 1
                End If
            End If
        End Sub
    End Class

End Namespace
