' Computes a centroidal longest flow path for subbasins and writes it to an output line layer;
' runs as an ArcGIS geoprocessing tool. For each subbasin, it takes the subbasin's longest flow
' path from the point nearest the subbasin's centroid to the path's end. ParameterInfo sets up the
' program manager and builds four parameters: subbasin, centroid and longest-flow-path inputs,
' then the output. It records their positions in index fields that UpdateParameters and Execute
' read later. Execute pairs each unpacked value with an ApLayer description keyed by tag name and
' resolves them into real layers through ApConfigGP. It then hands them to
' CentroidalLongestFlowpathWk, which makes the edits inside an edit session. The members ending in
' 1 are the explicit interface implementations and forward to the matching public members.
Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Utility


Imports ESRI.PRIREFEN.HECGeoHMS9.HMSFunctions
Imports ApFramework9
Imports ApUniqueIDMgr9
Imports ESRI.PRIREFEN.ApHydro
Imports TeeChart.Lite


Namespace HECGeoHMS9
    ''' <summary>
    ''' The geoprocessing framework reaches this object through the IGPFunction/IGPFunction2 members
    ''' declared near the end of the class, which call the members defined first.
    ''' </summary>
    Public Class GPCentroidalLongestFlowPath
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

        ' Private member variable
        Dim m_geoProcessor As GeoProcessor = New GeoProcessor
        ''' <summary>
        ''' Created lazily in ParameterInfo; Validate, UpdateParameters and Execute dereference it
        ''' without creating it, so ParameterInfo must have run on this instance first.
        ''' </summary>
        Private m_gpUtilities As IGPUtilities2
        ''' <summary>
        ''' Set from ParameterInfo on the first Validate, then replaced by the current values
        ''' whenever UpdateParameters runs.
        ''' </summary>
        Private m_parameters As IArray

        ''' <summary>
        ''' Returned by MetadataFile and, through it, by the MetadataFile1 interface member.
        ''' </summary>
        Private m_metaDataFile As String = "CentroidalLongestFlowpath.xml"
        ''' <summary>
        ''' Declared Long but returned through the Integer HelpContext property; the value fits in
        ''' Integer range.
        ''' </summary>
        Private m_helpContextID As Long = 60030018

        ''' <summary>
        ''' Path of the XML configuration; loaded only when no program manager is available from the
        ''' map.
        ''' </summary>
        Dim m_ahdName As String
        ''' <summary>
        ''' Set only when the program manager comes from the map; otherwise it stays Nothing and is
        ''' passed as such to the layer lookups.
        ''' </summary>
        Dim m_ahProjName As String
        Dim m_apProgMgr As ApProgWorkMgr
        ''' <summary>
        ''' Configuration node name: either the value returned by LoadXml or the fixed
        ''' "GeoHMSConfig".
        ''' </summary>
        Dim m_configNodeName As String
        ''' <summary>
        ''' The four index fields are assigned in ParameterInfo and must equal the order in which
        ''' the parameters are added to the array, because other methods read parameters by these
        ''' positions.
        ''' </summary>
        Dim m_subbasinIndex As Integer
        Dim m_centroidIndex As Integer
        Dim m_hmsConfig As HMSConfig
        Dim m_utilsGen As New ApUtilsGen
        Private m_centroidalLongestFlowPathIndex As Integer
        Private m_longestFlowPathIndex As Integer

        ''' <summary>
        ''' Internal tool name; FullName asks the factory for the same string, so the two must stay
        ''' in step.
        ''' </summary>
        ReadOnly Property Name() As String

            Get
                Return "CentroidalLongestFlowpath"
            End Get

        End Property

        ReadOnly Property DisplayName() As String

            Get
                Return "Centroidal Longest Flowpath"
            End Get

        End Property

        ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName

            Get
                Dim factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New GPFunctionFactoryGeoHMS()
                ' Looks up this tool's name object through the tool factory by the same string
                ' that Name returns.
                Return factory.GetFunctionName("CentroidalLongestFlowpath")
            End Get

        End Property

        ''' <summary>
        ''' No custom renderer is supplied for any parameter; GetRenderer1 is the member the
        ''' interfaces actually call.
        ''' </summary>
        Function GetRenderer(ByVal pParam As IGPParameter) As Object
            Return Nothing
        End Function

        ReadOnly Property HelpContext() As Integer

            Get
                Return m_helpContextID
            End Get

        End Property

        ReadOnly Property HelpFile() As String

            Get
                ' Returns through the property's implicit return variable rather than a Return
                ' statement.
                HelpFile = "Arc_Hydro_toc.chm"
            End Get

        End Property


        Function IsLicensed() As Boolean

            ' No license check is made; the tool reports itself licensed unconditionally.
            IsLicensed = True

        End Function

        ReadOnly Property MetadataFile() As String

            Get
                Return m_metaDataFile   ' "CentroidalLongestFlowpath.xml"
            End Get

        End Property


        ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID

            Get
                ' Nothing means no custom dialog class is registered for the tool.
                Return Nothing
            End Get
        End Property


        ''' <summary>
        ''' Builds a new parameter array on every call and resets the index fields. If anything
        ''' throws, the error is logged and the Get ends without a Return, so it yields Nothing. The
        ''' Finally block forces a collection and waits for finalizers, which lets finalizers of COM
        ''' wrappers created here run.
        ''' </summary>
        ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray

            Get
                Try
                    ' Kept in a field so later Validate, UpdateParameters and Execute calls reuse
                    ' this instance.
                    If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass()

                    ' Prefers the program manager already attached to the map; without one, a
                    ' fresh manager loads HECGeoHMS.xml from the application path.
                    If ApConfigGP.ApProgMgrInMap Is Nothing Then
                        m_apProgMgr = New ApProgWorkMgrClass
                        m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        'Get ApProgMgr from Map
                        m_apProgMgr = ApConfigGP.ApProgMgrInMap
                        m_configNodeName = "GeoHMSConfig"
                        ' Project name is derived from the active map's element name and passed to
                        ' every GetApLayer call below.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                    End If

                    Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                    Dim paramInputLayer As IGPParameterEdit3 = New GPParameterClass
                    Dim paramCentroidalLongestFlowPath As IGPParameterEdit3 = New GPParameterClass

                    Dim apLyr As ApLayer
                    Dim apLyrInProject As String

                    ' Each parameter is built from the configured ApLayer with the same tag. Only
                    ' the output parameter gets apLyrInProject as its location argument; the
                    ' inputs pass an empty string.
                    apLyr = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subbasin", apLyrInProject, True)
                    paramInputLayer = ApConfigGP.GetGPParameterFromApLayer("", apLyr, "in_subbasin_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                    [paramArray].Add(paramInputLayer)
                    ' Position in paramArray just filled; Execute reads the subbasin value through
                    ' this index.
                    m_subbasinIndex = 0

                    apLyr = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Centroid", apLyrInProject, True)
                    paramInputLayer = ApConfigGP.GetGPParameterFromApLayer("", apLyr, "in_centroid_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                    [paramArray].Add(paramInputLayer)
                    m_centroidIndex = 1

                    apLyr = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LongestFlowPath", apLyrInProject, True)
                    paramInputLayer = ApConfigGP.GetGPParameterFromApLayer("", apLyr, "in_longestflowpath_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                    [paramArray].Add(paramInputLayer)
                    m_longestFlowPathIndex = 2

                    apLyr = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CentroidalLongestFlowPath", apLyrInProject, True)
                    ' Direction Output distinguishes this from the three inputs; its default value
                    ' is then adjusted for the active project below.
                    paramCentroidalLongestFlowPath = ApConfigGP.GetGPParameterFromApLayer(apLyrInProject, apLyr, "out_centroidallongestflowpath_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                    Dim activeProjectId As String
                    activeProjectId = m_apProgMgr.GetFunctionParam(m_configNodeName, "GenerateProject", "ActiveProjectID", "")
                    ' When ActiveProjectID is numeric and the alias does not already end with it,
                    ' the default output becomes <apLyrInProject>\<alias><id>. For example, alias
                    ' CentroidalLongestFlowPath with id 3 gives ...\CentroidalLongestFlowPath3. A
                    ' non-numeric or empty id leaves the default from GetGPParameterFromApLayer
                    ' unchanged.
                    If IsNumeric(activeProjectId) Then
                        ' An alias that already ends with the id text keeps its default. For
                        ' example, Path13 with id 3 matches and is left alone.
                        If Not apLyr.Alias.EndsWith(activeProjectId) Then
                            paramCentroidalLongestFlowPath.Value = m_gpUtilities.CreateParameterValue(apLyrInProject & "\" & apLyr.Alias & activeProjectId, _
                                New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                        End If
                    End If
                    [paramArray].Add(paramCentroidalLongestFlowPath)
                    m_centroidalLongestFlowPathIndex = 3

                    Return [paramArray]

                Catch ex As Exception
                    ' After logging, the Get returns Nothing to the caller.
                    ApConfigBasic.write2Log(ex.ToString, False, -1, True)
                Finally
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                End Try

            End Get

        End Property

        ''' <summary>
        ''' On the first call, ParameterInfo is cached, which also creates m_gpUtilities. When
        ''' updateValues is set, UpdateParameters runs first; it replaces m_parameters with
        ''' paramvalues, so InternalValidate then receives the current values as its parameter list.
        ''' On an exception, the error is logged and the function returns Nothing.
        ''' </summary>
        Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
            Try
                If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
                If updateValues Then Me.UpdateParameters(paramvalues, envMgr)

                Dim itemValidate As IGPMessages

                itemValidate = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

                Me.UpdateMessages(paramvalues, envMgr, itemValidate)

                Return itemValidate
            Catch ex As Exception
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            End Try
        End Function

        ''' <summary>
        ''' Describes the output schema as string fields DRAINID and CENTROIDALFL, created if
        ''' missing. When an output value is present, it applies that schema to the output parameter
        ''' together with the configured layer of the same tag.
        ''' </summary>
        Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
            Try
                m_parameters = paramvalues

                Dim apLyrs As ApLayers
                apLyrs = New ApLayers

                Dim apLyr As ApLayer
                Dim apFld As ApField

                apLyr = apLyrs.Create("CentroidalLongestFlowPath", False)

                With apLyr.Fields
                    apFld = .Create("DRAINID", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
                    .Add(apFld, apFld.TagName)
                    apFld = .Create("CENTROIDALFL", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
                    .Add(apFld, apFld.TagName)
                End With
                apLyrs.Add(apLyr, apLyr.TagName)

                Dim gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
                Dim gpVal As IGPValue
                ' Reads the output by its stored index, so this depends on ParameterInfo having
                ' set m_centroidalLongestFlowPathIndex.
                gpParam = paramvalues.Element(m_centroidalLongestFlowPathIndex)
                gpVal = m_gpUtilities.UnpackGPValue(gpParam)
                ' An empty output value is left untouched; fields are attached only once an output
                ' location exists.
                If Not gpVal.IsEmpty Then
                    ApConfigGP.UpdateGPParameterWithFields(gpParam, apLyr, ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLyr.TagName, "", True))
                End If

            Catch ex As Exception
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            End Try
        End Sub

        Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
            Try

                ' The message collection is cast to a single IGPMessage; when it is an error the
                ' method stops. Otherwise nothing more is done, so the messages from
                ' InternalValidate pass through unchanged.
                If CType(Messages, IGPMessage).IsError Then Exit Sub

            Catch ex As Exception
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            End Try
        End Sub

        ''' <summary>
        ''' Resolves the program manager the same way as ParameterInfo, describes each layer's
        ''' required fields, and resolves the four layers. It then runs CentroidalLongestFlowpathWk
        ''' and, on success, adds the output to the map with its layer file renderer. Every failure
        ''' is reported as an error message with code 2.
        ''' </summary>
        Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

            Dim errMessage As String
            Try

                'Get ApProgMgr from Map if it has not initialized yet
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgrClass
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If

                Dim debug As Integer = m_apProgMgr.iProgDebug

                Dim gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
                Dim gpVal As IGPValue
                ' Maps each tag name to the user's value; GetApLayersByGPValueCollection pairs it
                ' with apLayers by the same tag. Hashtable.Add throws on a repeated tag.
                Dim dicLayerGPValue As Hashtable = New Hashtable()
                Dim apLayers As ApLayers
                apLayers = New ApLayers

                Dim apLyr As ApLayer
                Dim apFlds As ApFields
                Dim apFld As ApField

                'Get GPValue of subbasin layer
                gpParam = paramvalues.Element(m_subbasinIndex)
                gpVal = m_gpUtilities.UnpackGPValue(gpParam)
                ' Input fields use apFieldMustExist while output fields use
                ' apFieldCreateIfMissing. Subbasin needs HYDROID; centroid and longest flow path
                ' need DRAINID, which CentroidalLongestFlowpathWk matches against HYDROID.
                apLyr = apLayers.Create("Subbasin", True)
                apFlds = apLyr.Fields
                apFld = apFlds.Create("HYDROID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
                apFlds.Add(apFld, apFld.TagName)
                apLayers.Add(apLyr, apLyr.TagName)
                dicLayerGPValue.Add(apLyr.TagName, gpVal)

                'Get GPValue of centroid layer
                gpParam = paramvalues.Element(m_centroidIndex)
                gpVal = m_gpUtilities.UnpackGPValue(gpParam)
                apLyr = apLayers.Create("Centroid", True)
                apFlds = apLyr.Fields
                apFld = apFlds.Create("DRAINID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
                apFlds.Add(apFld, apFld.TagName)
                apLayers.Add(apLyr, apLyr.TagName)
                dicLayerGPValue.Add(apLyr.TagName, gpVal)

                'Get GPValue of LongestFlowpath layer
                gpParam = paramvalues.Element(m_longestFlowPathIndex)
                gpVal = m_gpUtilities.UnpackGPValue(gpParam)
                apLyr = apLayers.Create("LongestFlowPath", True)
                apFlds = apLyr.Fields
                apFld = apFlds.Create("DRAINID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
                apFlds.Add(apFld, apFld.TagName)
                apLayers.Add(apLyr, apLyr.TagName)
                dicLayerGPValue.Add(apLyr.TagName, gpVal)

                'Get GPValue of CentroidalLongestFlowPath layer
                Dim gpCentroidalLongestFlowPath As ESRI.ArcGIS.Geoprocessing.IGPParameter
                gpCentroidalLongestFlowPath = paramvalues.Element(m_centroidalLongestFlowPathIndex)
                Dim gpValCentroidalLongestFlowPath As IGPValue
                gpValCentroidalLongestFlowPath = m_gpUtilities.UnpackGPValue(gpCentroidalLongestFlowPath)
                ' The output layer is created with False where the three inputs pass True, and its
                ' two fields may be added when missing.
                apLyr = apLayers.Create("CentroidalLongestFlowPath", False)
                apFlds = apLyr.Fields
                apFld = apFlds.Create("CENTROIDALFL", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
                apFlds.Add(apFld, apFld.TagName)
                apFld = apFlds.Create("DRAINID", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
                apFlds.Add(apFld, apFld.TagName)
                apLayers.Add(apLyr, apLyr.TagName)
                dicLayerGPValue.Add(apLyr.TagName, gpValCentroidalLongestFlowPath)

                ' Any resolution error is reported and Execute stops before any feature is edited.
                Dim theAplayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, dicLayerGPValue, errMessage)
                If errMessage <> "" Then
                    message.AddError(2, errMessage)
                    Exit Sub
                End If
                ' The returned status string is discarded. Success is judged only by errMessage,
                ' which the worker fills through its ByRef argument on failure or cancellation.
                CentroidalLongestFlowpathWk(theAplayers, m_apProgMgr.iProgDebug, trackcancel, message, errMessage)
                If errMessage <> "" Then
                    message.AddError(2, errMessage)
                    Exit Sub
                Else
                    'Output data to ArcMap
                    If m_gpUtilities.CanAddToMap() AndAlso Not gpValCentroidalLongestFlowPath.IsEmpty Then
                        Dim rendererName As String
                        Dim pLayer As ILayer

                        'Get ApLayer by tagName
                        apLyr = theAplayers.GetApLayerByTagName("CentroidalLongestFlowPath")
                        ' Rebuilds the output value from the resolved layer's target location and
                        ' name, so the map receives the path of the class that was written.
                        gpValCentroidalLongestFlowPath = m_gpUtilities.CreateParameterValue(apLyr.TargetLocation & "\" & apLyr.Name, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)

                        m_gpUtilities.PackGPValue(gpValCentroidalLongestFlowPath, gpCentroidalLongestFlowPath)
                        m_gpUtilities.AddToMap(gpValCentroidalLongestFlowPath, apLyr.Name, False)

                        'Alternative: Adding data to ArcMap from the output parameter
                        gpCentroidalLongestFlowPath.Value.SetAsText(apLyr.TargetLocation & "\" & apLyr.Name)
                        pLayer = ApConfigGP.GetLayerFromMap(apLyr.Alias, errMessage)
                        rendererName = ApConfigBasic.getAppPath & "lyrfiles\" & apLyr.TagName & ".lyr"
                        HMSConfig.setLayerRenderer(pLayer, rendererName, Nothing, "")
                    End If
                End If

            Catch ex As Exception
                ' Exceptions are both logged and returned to the tool as error code 2 with the
                ' full exception text.
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
                message.AddError(2, ex.ToString)
            End Try

        End Sub

        ''' <summary>
        ''' Interface implementations from here on forward to the public members above, so behaviour
        ''' changes belong there.
        ''' </summary>
        Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer, ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
            Return Nothing
        End Function

        Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo, ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo

            Get
                ' Rebuilds the parameter array on each call and resets the four index fields.
                Return Me.ParameterInfo
            End Get

        End Property

        Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID, ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID

            Get
                Return Me.DialogCLSID
            End Get
        End Property

        Private ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName, ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName

            Get
                Return Me.DisplayName

            End Get

        End Property

        Private Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute, ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

            ' Forwards to Execute, which carries all the tool's run-time behaviour.
            Me.Execute(paramvalues, trackcancel, envMgr, message)

        End Sub

        Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName, ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
            Get
                Dim FullName As ESRI.ArcGIS.esriSystem.IName
                FullName = Me.FullName
                Return FullName

            End Get
        End Property

        Private ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext, ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
            Get
                Return Me.HelpContext
            End Get
        End Property

        Private ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile, ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
            Get
                Return Me.HelpFile
            End Get
        End Property

        Private Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed, ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
            Return Me.IsLicensed
        End Function

        Private ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile, ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
            Get
                Return Me.MetadataFile
            End Get

        End Property

        Private ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name, ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
            Get
                Return Me.Name
            End Get
        End Property

        Private Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate, ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
            Return Me.Validate(paramvalues, updateValues, envMgr)
        End Function

        ''' <summary>
        ''' Visits each selected subbasin, or every subbasin when none is selected. It finds the
        ''' longest flow path and centroid whose DRAINID equals the subbasin's HYDROID. It deletes
        ''' output lines already lying inside that subbasin, then stores the flow path from the
        ''' point nearest the centroid to its end. Returns a success text, or returns the error or
        ''' cancel text after also putting it in exMessage. One missing match stops the whole run.
        ''' </summary>
        Public Function CentroidalLongestFlowpathWk(ByVal apLayers As ApLayers, ByVal debug As Integer, _
                                       ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                       ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                                       ByRef exMessage As String) As String

            Dim pGPUtilities2 As IGPUtilities2 = New GPUtilitiesClass
            Dim pSubbasinCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
            Dim pCentroidFeatCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
            Dim pSubbasinFlowFC As ESRI.ArcGIS.Geodatabase.IFeatureCursor

            Try

                'Assign feature class
                Dim pSubbasinAP As ApLayer = apLayers.GetApLayerByTagName("Subbasin")
                Dim pSubbasinFL As IFeatureLayer = pSubbasinAP.pLayer
                Dim pSubbasinFC As IFeatureClass = pSubbasinFL.FeatureClass
                ' Refreshes field indexes against the actual class so the .index reads below
                ' address the right columns.
                pSubbasinAP.Fields.UpdateFieldsIndex(pSubbasinFC)

                Dim pLongestFlowPathAP As ApLayer = apLayers.GetApLayerByTagName("LongestFlowpath")
                Dim pLongestFlowPathFL As IFeatureLayer = pLongestFlowPathAP.pLayer
                Dim pLongestFlowPathFC As IFeatureClass = pLongestFlowPathFL.FeatureClass
                pLongestFlowPathAP.Fields.UpdateFieldsIndex(pLongestFlowPathFC)

                Dim pCentroidAP As ApLayer = apLayers.GetApLayerByTagName("Centroid")
                Dim pCentroidFL As IFeatureLayer = pCentroidAP.pLayer
                Dim pCentroidFC As IFeatureClass = pCentroidFL.FeatureClass
                pCentroidAP.Fields.UpdateFieldsIndex(pCentroidFC)

                Dim pCentroidalLongestAP As ApLayer = apLayers.GetApLayerByTagName("CentroidalLongestFlowPath")
                Dim pCentroidalLongestFL As IFeatureLayer = pCentroidalLongestAP.pLayer
                Dim pCentroidalLongestFC As IFeatureClass = pCentroidalLongestFL.FeatureClass
                pCentroidalLongestAP.Fields.UpdateFieldsIndex(pCentroidalLongestFC)


                'Get fields
                Dim pSubbasinHydroIDField As ApField = pSubbasinAP.Fields.GetApFieldByTagName("HYDROID")
                Dim pCentroidalFlField As ApField = pCentroidalLongestAP.Fields.GetApFieldByTagName("CENTROIDALFL")
                ' Despite its name, this holds the output layer's DRAINID field, which receives
                ' the subbasin's HYDROID.
                Dim pCentroidSubbasinIDField As ApField = pCentroidalLongestAP.Fields.GetApFieldByTagName("DRAINID")
                Dim pCentroidSB_IDField As ApField = pCentroidAP.Fields.GetApFieldByTagName("DRAINID")
                ' Despite its name, this is the DRAINID field of the longest-flow-path layer, used
                ' in the flow path query.
                Dim pSubbasinSbIDField As ApField = pLongestFlowPathAP.Fields.GetApFieldByTagName("DRAINID")

                ' Open a Workspace 
                Dim thisDataset As IDataset = pCentroidalLongestFC
                ' Workspace of the output class, passed to Select below when every subbasin must
                ' be taken.
                Dim pWs As ESRI.ArcGIS.Geodatabase.IWorkspace = thisDataset.Workspace

                'Get selection set
                Dim thisSelect As ESRI.ArcGIS.Carto.IFeatureSelection = pSubbasinFL
                Dim pSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet = thisSelect.SelectionSet

                ' Get the number of selected features. If none selected, then select all
                Dim numSelected As Long = pSelSet.Count
                Dim selectAll As Boolean
                ' With no selection, a null filter selects every subbasin into an ID set;
                ' numSelected itself remains 0.
                If numSelected = 0 Then
                    pSelSet = pSubbasinFC.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, pWs)
                    selectAll = True
                End If

                ' Loop through the features in the selection sets
                pSelSet.Search(Nothing, False, pSubbasinCursor)
                Dim thisSubbasinFeature As ESRI.ArcGIS.Geodatabase.IFeature = pSubbasinCursor.NextFeature

                'Enable editing
                pGPUtilities2.SetupEditSession(pSubbasinFC)

                'Set progressor
                Dim pStepprogressor As ESRI.ArcGIS.esriSystem.IStepProgressor
                If Not trackcancel Is Nothing Then
                    ' The cancel tracker doubles as a step progressor that advances once per
                    ' stored feature.
                    pStepprogressor = trackcancel
                    pStepprogressor.MinRange = 0
                    pStepprogressor.MaxRange = numSelected
                    pStepprogressor.StepValue = 1
                    pStepprogressor.Message = "Computing centroidal longest flowpath.."
                    pStepprogressor.Position = 0
                    pStepprogressor.Show()
                End If
                messages.AddMessage("Computing centroidal longest flowpath..")

                Dim HydroId As Object
                Dim pSubbasinQF As ESRI.ArcGIS.Geodatabase.IQueryFilter
                Dim thisSubbasinFlowFeature As ESRI.ArcGIS.Geodatabase.IFeature
                Dim pCentroidQF As ESRI.ArcGIS.Geodatabase.IQueryFilter
                Dim apCentroidFeature As ESRI.ArcGIS.Geodatabase.IFeature
                Dim numdeleted As Long
                Dim numEdits As Long

                While Not thisSubbasinFeature Is Nothing

                    If Not trackcancel Is Nothing Then
                        ' The cancel check runs once per subbasin; the returned text reaches
                        ' Execute through exMessage and is reported as an error.
                        If Not trackcancel.Continue Then
                            exMessage = "Operation cancelled by the user!"
                            pGPUtilities2.CleanupEditSession(True)
                            Return exMessage
                        End If
                    End If

                    HydroId = thisSubbasinFeature.Value(pSubbasinHydroIDField.index)
                    ' Subbasins without a HYDROID are skipped without producing output or
                    ' advancing the progressor.
                    If IsDBNull(HydroId) Then
                        thisSubbasinFeature = pSubbasinCursor.NextFeature
                        Continue While
                    End If
                    If Not IsDBNull(HydroId) Then
                        'Find the corresponsing longest flow path
                        pSubbasinQF = New ESRI.ArcGIS.Geodatabase.QueryFilterClass()
                        ' Builds an unquoted numeric comparison from Val(HydroId). For example,
                        ' "105" gives DRAINID = 105, "12A" gives DRAINID = 12, and non-numeric
                        ' text gives DRAINID = 0. Only the first matching flow path is used.
                        pSubbasinQF.WhereClause = pSubbasinSbIDField.Name & " = " & Val(HydroId) & ""

                        pSubbasinFlowFC = pLongestFlowPathFC.Search(pSubbasinQF, False)
                        thisSubbasinFlowFeature = pSubbasinFlowFC.NextFeature

                        ' Relase the pSubbasinQF and pSubbasinCursor otherwise they get locked
                        If thisSubbasinFlowFeature Is Nothing Then
                            ' A subbasin without a flow path aborts the entire run, not just this
                            ' subbasin.
                            exMessage = "Compute flow path for the drainage area and try again!"
                            pGPUtilities2.CleanupEditSession(True)
                            Return exMessage
                        Else
                            ' Only the cursor is released; the feature already read from it stays
                            ' in use for the geometry below.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pSubbasinFlowFC)
                            pSubbasinFlowFC = Nothing
                        End If

                        'Find the corresponsing centroid
                        pCentroidQF = New ESRI.ArcGIS.Geodatabase.QueryFilterClass()
                        pCentroidQF.WhereClause = pCentroidSB_IDField.Name & " = " & Val(HydroId) & ""

                        pCentroidFeatCursor = pCentroidFC.Search(pCentroidQF, False)
                        apCentroidFeature = pCentroidFeatCursor.NextFeature

                        ' Relase the pCentroidQF and pCentroidaCursor otherwise they get locked
                        If apCentroidFeature Is Nothing Then
                            ' As with the flow path, a missing centroid ends the run and closes
                            ' the edit session.
                            exMessage = "Compute centroid for the drainage area and try again!"
                            pGPUtilities2.CleanupEditSession(True)
                            Return exMessage
                        Else
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCentroidFeatCursor)
                            pCentroidFeatCursor = Nothing
                        End If
                    End If

                    ' Find the intersecting stream segments and delete them
                    Dim pTocheckFlowCursor As IFeatureCursor = HMSFunctions.SpatialQuery(pCentroidalLongestFC, thisSubbasinFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelIntersects, numdeleted)
                    Dim pTocheckFlowFeature As IFeature = pTocheckFlowCursor.NextFeature
                    Dim ptheOpertor As IRelationalOperator = thisSubbasinFeature.ShapeCopy
                    While Not pTocheckFlowFeature Is Nothing
                        Dim pSegmentCurve As ICurve = pTocheckFlowFeature.ShapeCopy
                        Dim pTmpCurve As ICurve
                        ' Trims 0.1% from each end by fraction; for example, a 1000-unit line
                        ' keeps 1 to 999. A line whose trimmed start or end lies inside the
                        ' subbasin is deleted, so lines that only touch its boundary at an
                        ' endpoint are kept.
                        pSegmentCurve.GetSubcurve(0.001, 0.999, True, pTmpCurve)
                        If ptheOpertor.Contains(pTmpCurve.FromPoint) Then
                            pTocheckFlowFeature.Delete()
                        ElseIf ptheOpertor.Contains(pTmpCurve.ToPoint) Then
                            pTocheckFlowFeature.Delete()
                        End If
                        pTocheckFlowFeature = pTocheckFlowCursor.NextFeature
                    End While
                    ' Releasing the cursor here keeps it from holding a lock while the new feature
                    ' is created.
                    If Not pTocheckFlowCursor Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pTocheckFlowCursor)
                        pTocheckFlowCursor = Nothing
                    End If

                    'Snap the centroid to flow path
                    Dim pInputLF As ESRI.ArcGIS.Geometry.ICurve
                    Dim pInputSubcurve As ESRI.ArcGIS.Geometry.ICurve
                    pInputLF = thisSubbasinFlowFeature.ShapeCopy
                    Dim pInputCentroidPt As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.PointClass
                    Dim distalongPath As Double
                    Dim distfrompoint As Double
                    Dim bRightside As Boolean
                    ' With no extension and asRatio False, distalongPath is the distance in map
                    ' units from the flow path's start to the point on it nearest the centroid.
                    pInputLF.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, _
                                                    apCentroidFeature.ShapeCopy, _
                                                    False, _
                                                    pInputCentroidPt, _
                                                    distalongPath, _
                                                    distfrompoint, _
                                                    bRightside)

                    ' Create a Centroidal Longest flowpath and add to layer
                    pInputLF.GetSubcurve(distalongPath, pInputLF.Length, False, pInputSubcurve)
                    Dim pCentroidalLongestFlowpathFeature As ESRI.ArcGIS.Geodatabase.IFeature
                    pCentroidalLongestFlowpathFeature = pCentroidalLongestFC.CreateFeature
                    pCentroidalLongestFlowpathFeature.Shape = pInputSubcurve
                    ' Stores the numeric value of HydroId, the same value used in the queries
                    ' above, as the output's DRAINID.
                    pCentroidalLongestFlowpathFeature.Value(pCentroidSubbasinIDField.index) = Val(HydroId)
                    pCentroidalLongestFlowpathFeature.Value(pCentroidalFlField.index) = pInputSubcurve.Length
                    pCentroidalLongestFlowpathFeature.Store()

                    numEdits = numEdits + 1
                    ' After every 5000 stored features the edit session is closed with False and
                    ' reopened, and the counter restarts at zero.
                    If numEdits = 5000 Then
                        pGPUtilities2.CleanupEditSession(False)
                        pGPUtilities2.SetupEditSession(pSubbasinFC)
                        numEdits = 0
                    End If

                    If Not pStepprogressor Is Nothing Then
                        pStepprogressor.Step()
                    End If
                    thisSubbasinFeature = pSubbasinCursor.NextFeature

                End While

                ' Clearing the variable after release keeps the Finally block from releasing the
                ' cursor a second time.
                If Not pSubbasinCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pSubbasinCursor)
                    pSubbasinCursor = Nothing
                End If

                If Not pStepprogressor Is Nothing Then
                    pStepprogressor.Hide()
                End If

                pGPUtilities2.CleanupEditSession(False)
                ' Records the subbasin layer's alias under the tag Subbasin on the output ApLayer.
                pCentroidalLongestAP.SetTagValue("Subbasin", pSubbasinAP.Alias)
                Return "Centroidal longest flowpath computed successfully!"

            Catch ex As Exception
                ' Any exception ends the session with True and returns the exception text, which
                ' also goes back through exMessage.
                pGPUtilities2.CleanupEditSession(True)
                exMessage = ex.ToString
                Return exMessage
            Finally
                ' Releases any cursor still held after an early return or exception. For example,
                ' when no flow path matched, its cursor was never released in the loop.
                If Not (pSubbasinCursor Is Nothing) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pSubbasinCursor)
                    pSubbasinCursor = Nothing
                End If
                If Not (pCentroidFeatCursor Is Nothing) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCentroidFeatCursor)
                    pCentroidFeatCursor = Nothing
                End If
                If Not (pSubbasinFlowFC Is Nothing) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pSubbasinFlowFC)
                    pSubbasinFlowFC = Nothing
                End If
            End Try
        End Function

    End Class
End Namespace
