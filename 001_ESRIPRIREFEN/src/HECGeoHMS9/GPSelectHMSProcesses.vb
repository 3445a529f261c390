' Assigns HEC-HMS process method names to subbasin and river features as a geoprocessing tool:
' loss, transform and baseflow go to subbasins, and route goes to rivers. ParameterInfo builds six
' parameters: two feature inputs and four string choices filled from the configuration's method
' lists. It also sets up the utilities object, the program manager and the parameter index fields
' that UpdateParameters and Execute rely on. Validate calls UpdateParameters to bind field
' templates to the chosen layers before internal validation runs. Execute resolves the real layers
' from template ApLayers and hands them to SelectHMSProcessWk, which writes the values feature by
' feature inside batched edit sessions.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.IO
Imports ApFramework9
Imports MSXML2
Imports System.Data
Imports ESRI.ArcGIS.ADF

Namespace HECGeoHMS9
''' <summary>
''' The members whose names end in 1 satisfy the IGPFunction interface by forwarding to their
''' IGPFunction2 counterparts, so both interfaces return the same values and run the same code.
''' </summary>
Public Class GPSelectHMSProcesses
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    Private m_geoProcessor As GeoProcessor
    ''' <summary>
    ''' Created only inside ParameterInfo, yet Validate and Execute call it without a null check, so
    ''' ParameterInfo must have run on this instance before either of them.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the result of ParameterInfo after the first Validate. From then on it is replaced by
    ''' the live values each time UpdateParameters runs, and it is what InternalValidate receives as
    ''' the parameter definitions.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    

#Region "Constructors"
    Public Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub


#End Region

#Region "IGPFunction Members"

    Private m_metaDataFile As String = "SelectHMSProcess_geohms.xml"
    Private m_helpContextID As Long = 60030018

    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager already lives in the map; in the standalone branch it stays
    ''' Nothing and is passed on to GetApLayer that way.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Shared by ParameterInfo, UpdateParameters, Execute and SelectHMSProcessWk; whichever of
    ''' ParameterInfo or Execute runs first decides which manager is used.
    ''' </summary>
    Private m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Either the value LoadXml returns for the standalone configuration file or the fixed
    ''' "GeoHMSConfig" for the in-map manager; every configuration lookup in this class passes it.
    ''' </summary>
    Private m_configNodeName As String

    Public ReadOnly Property Name As String Implements Geoprocessing.IGPFunction2.Name
        Get
            Return "SelectHMSProcesses"
        End Get
    End Property

    Public ReadOnly Property DisplayName As String Implements Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Select HMS Processes"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements Geoprocessing.IGPFunction2.FullName
        Get
            ' The factory is looked up by the same string that Name returns, so the two literals
            ' must stay identical or the tool's name object will not resolve.
            Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return factory.GetFunctionName("SelectHMSProcesses")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As Geoprocessing.IGPParameter) As Object Implements Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext As Integer Implements Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile As String Implements Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile As String Implements Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds a new parameter array on every call and assigns the six index fields as a side
    ''' effect, so later reads by index depend on this order of Add calls.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim paramArr As IArray
            Dim exMessage As String

            Try
                'Init gpUtilities
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Two modes: with no manager in the map, a fresh manager loads the HECGeoHMS.xml
                ' file next to the application; otherwise the map's manager is reused and the
                ' project name is taken from the map element.
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgrClass
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If

                

                'Init parameter array
                paramArr = New ESRI.ArcGIS.esriSystem.ArrayClass

                'Init Parameters
                Dim paramSubbasin As IGPParameterEdit3 = New GPParameterClass
                Dim paramRiver As IGPParameterEdit3
                Dim paramTemplate As IGPParameterEdit3 = New GPParameterClass

                Dim subbasinFCLayer As ApLayer = Nothing
                Dim riverFCLayer As ApLayer = Nothing


                'Subbasin
                subbasinFCLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subbasin", exMessage, True)
                paramSubbasin = ApConfigGP.GetGPParameterFromApLayer("", subbasinFCLayer, "in_subbasin_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(paramSubbasin)
                ' Each index must equal the element's position in paramArr. If a parameter is
                ' inserted or moved, the matching index here and in the later blocks must change
                ' with it.
                m_subbasinIndex = 0

                'River
                riverFCLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "River", exMessage, True)
                paramRiver = ApConfigGP.GetGPParameterFromApLayer("", riverFCLayer, "in_river_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(paramRiver)
                m_riverIndex = 1

                Dim paramNode As IXMLDOMNode
                Dim apLayer As ApLayer
                Dim apLayerList As ApLayers
                Dim stringList As ArrayList
                Dim stringArray() As String
                Dim domain As IGPDomain
                
                ' The choice list is the TagName of each ApLayer under the configuration's
                ' LossMethods node, followed by two fixed entries. If the configuration lists A
                ' and B, the domain becomes A, B, "[Current Method]", "None", with "[Current
                ' Method]" as the default.
                paramNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "PrepareDataForModelExport", "ModelTables/ApLayers[@TagName='LossMethods']", "")
                apLayerList = m_apProgMgr.GetApLayers(paramNode, "TagName")
                stringList = New ArrayList()
                For Each apLayer In apLayerList
                    stringList.Add(apLayer.TagName)
                Next
                ' These two strings act as commands in SelectHMSProcessWk. "[Current Method]" must
                ' match exactly and leaves the field unchanged; "None", compared without regard to
                ' case or surrounding spaces, clears the field to null.
                stringList.Add("[Current Method]")
                stringList.Add("None")
                stringArray = stringList.ToArray(GetType(String))
                domain = ApConfigGP.ReturnStringDomain(stringArray)
                paramTemplate = ApConfigGP.GetGPParameterStringDomain(domain, "[Current Method]", "loss_method", "Subbasin - Loss Method", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(paramTemplate)
                m_subbasinLossMethodIndex = 2

                ' Same pattern for transform methods, read from the TransformMethods node of the
                ' same function entry.
                paramNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "PrepareDataForModelExport", "ModelTables/ApLayers[@TagName='TransformMethods']", "")
                apLayerList = m_apProgMgr.GetApLayers(paramNode, "TagName")
                stringList = New ArrayList()
                For Each apLayer In apLayerList
                    stringList.Add(apLayer.TagName)
                Next
                stringList.Add("[Current Method]")
                stringList.Add("None")
                stringArray = stringList.ToArray(GetType(String))
                domain = ApConfigGP.ReturnStringDomain(stringArray)
                paramTemplate = ApConfigGP.GetGPParameterStringDomain(domain, "[Current Method]", "transform_method", "Subbasin - Transform Method", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(paramTemplate)
                m_subbasinTransformMethodIndex = 3

                ' Same pattern for baseflow methods.
                paramNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "PrepareDataForModelExport", "ModelTables/ApLayers[@TagName='BaseflowMethods']", "")
                apLayerList = m_apProgMgr.GetApLayers(paramNode, "TagName")
                stringList = New ArrayList()
                For Each apLayer In apLayerList
                    stringList.Add(apLayer.TagName)
                Next
                stringList.Add("[Current Method]")
                stringList.Add("None")
                stringArray = stringList.ToArray(GetType(String))
                domain = ApConfigGP.ReturnStringDomain(stringArray)
                paramTemplate = ApConfigGP.GetGPParameterStringDomain(domain, "[Current Method]", "baseflow_method", "Subbasin - Baseflow Method", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(paramTemplate)
                m_subbasinBaseflowMethodIndex = 4

                ' Same pattern for the river routing methods, which SelectHMSProcessWk writes to
                ' the river layer and not to subbasins.
                paramNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "PrepareDataForModelExport", "ModelTables/ApLayers[@TagName='RouteMethods']", "")
                apLayerList = m_apProgMgr.GetApLayers(paramNode, "TagName")
                stringList = New ArrayList()
                For Each apLayer In apLayerList
                    stringList.Add(apLayer.TagName)
                Next
                stringList.Add("[Current Method]")
                stringList.Add("None")
                stringArray = stringList.ToArray(GetType(String))
                domain = ApConfigGP.ReturnStringDomain(stringArray)
                paramTemplate = ApConfigGP.GetGPParameterStringDomain(domain, "[Current Method]", "route_method", "River - Route Method", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(paramTemplate)
                m_riverRouteMethodIndex = 5
                
                Return paramArr
            Catch ex As Exception
                ' On an exception the error is only logged and the property returns Nothing, so a
                ' caller such as Validate receives no parameter array.
                ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
            Finally
                ' A full collection with finalizers runs on every call, success or failure,
                ' releasing the COM wrappers created while the array was built.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try


        End Get
    End Property
  
    ''' <summary>
    ''' Runs UpdateParameters first when updateValues is set, so field mappings are in place before
    ''' InternalValidate checks the values. The messages then pass through UpdateMessages before
    ''' being returned.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements Geoprocessing.IGPFunction2.Validate
        Try
            'Set the global variable for parameters
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            If updateValues Then UpdateParameters(paramvalues, envMgr)

            'Internally validate
            Dim vMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            ' The messages go here after internal validation, so anything this hook adds would sit
            ' on top of the framework's own checks.
            UpdateMessages(paramvalues, envMgr, vMessages)

            'Return the messages
            Return vMessages
        Catch ex As Exception
            ' On failure the error is logged and the function returns Nothing instead of a message
            ' set.
            ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds template layers that describe the fields this tool needs and, for each input the
    ''' user has filled in, merges them with the configured layer into the parameter.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As Geoprocessing.IGPEnvironmentManager) Implements Geoprocessing.IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
            Dim paramValue As IGPValue
            Dim param As IGPParameter
            Dim subbasinTempLayer As ApLayer
            Dim riverTempLayer As ApLayer
            Dim templateTempLayer As ApLayer
            Dim apFields As ApFields
            Dim apLayers As ApLayers
            Dim tempField As ApField

            'Init Hard-code Subbasin Layer
            apLayers = New ApLayersClass
            ' The subbasin template is a polygon feature layer that must exist. Its LOSSMET,
            ' TRANSMET and BASEMET string fields are flagged to be created if missing, and Execute
            ' builds the same schema, so the two must change together.
            subbasinTempLayer = apLayers.Create("Subbasin", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            apFields = subbasinTempLayer.Fields
            tempField = apFields.Create("LOSSMET", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            apFields.Add(tempField, tempField.TagName)
            tempField = apFields.Create("TRANSMET", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            apFields.Add(tempField, tempField.TagName)
            tempField = apFields.Create("BASEMET", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            apFields.Add(tempField, tempField.TagName)
            apLayers.Add(subbasinTempLayer, subbasinTempLayer.TagName)


            'Update Subbasin
            param = paramvalues.Element(m_subbasinIndex)
            paramValue = m_gpUtilities.UnpackGPValue(param)
            ' Empty inputs are skipped, so the field binding happens only once the user has chosen
            ' a subbasin layer.
            If Not paramValue.IsEmpty Then
                templateTempLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, subbasinTempLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(param, subbasinTempLayer, templateTempLayer)
            End If

            'Init Hard-code River Layer
            apLayers = New ApLayersClass
            ' The river template is a line layer with a single ROUTEMET string field, mirrored in
            ' Execute.
            riverTempLayer = apLayers.Create("River", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryLine, esriFeatureType.esriFTSimple, False)
            apFields = riverTempLayer.Fields
            tempField = apFields.Create("ROUTEMET", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            apFields.Add(tempField, tempField.TagName)
            apLayers.Add(riverTempLayer, riverTempLayer.TagName)


            'Update River
            param = paramvalues.Element(m_riverIndex)
            paramValue = m_gpUtilities.UnpackGPValue(param)
            If Not paramValue.IsEmpty Then
                templateTempLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, riverTempLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(param, riverTempLayer, templateTempLayer)
            End If
            

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the message set as a single IGPMessage and returns early when it reports an error;
    ''' beyond that check it adds or changes nothing.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements Geoprocessing.IGPFunction2.UpdateMessages
        Try

            Dim gpMsg As IGPMessage = Messages
            If gpMsg.IsError Then Exit Sub

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
        End Try
    End Sub

    ''' <summary>
    ''' These stay at 0 until ParameterInfo assigns them, so reading parameters by index before
    ''' ParameterInfo runs would hit element 0 for every field.
    ''' </summary>
    Private m_subbasinIndex As Integer
    Private m_riverIndex As Integer

    Private m_riverRouteMethodIndex As Integer
    Private m_subbasinLossMethodIndex As Integer
    Private m_subbasinTransformMethodIndex As Integer
    Private m_subbasinBaseflowMethodIndex As Integer
    
    ''' <summary>
    ''' Gets the manager if needed, maps the user's inputs onto template layers, resolves the real
    ''' layers, then runs the worker. Any error stops the run with code 2 before or during editing.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements Geoprocessing.IGPFunction2.Execute
        Try
            Dim exMessage As String
            ' Sets up the manager in the same two modes as ParameterInfo, for an instance on which
            ' ParameterInfo never ran.
            If m_apProgMgr Is Nothing Then
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgrClass
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If
            End If
            Dim pDebug As Integer
            pDebug = m_apProgMgr.iProgDebug

            Dim subbasinTempLayer As ApLayer
            Dim riverTempLayer As ApLayer

            ' Keyed by layer tag name and holding the GP value the user chose for that layer;
            ' GetApLayersByGPValueCollection receives it with the templates and returns the
            ' ApLayers used by the worker.
            Dim hmsTable As Hashtable = New Hashtable

            Dim paramValue As IGPValue
            Dim param As IGPParameter

            Dim apLayers As ApLayers

            Dim apFields As ApFields
            Dim tempField As ApField

            Const Subbasin As String = "Subbasin"

            apLayers = New ApLayersClass
            param = paramvalues.Element(m_subbasinIndex)
            paramValue = m_gpUtilities.UnpackGPValue(param)

            ' Same template schema as in UpdateParameters. The field tag names are looked up again
            ' by name in SelectHMSProcessWk.
            subbasinTempLayer = apLayers.Create(Subbasin, True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            apFields = subbasinTempLayer.Fields
            tempField = apFields.Create("LOSSMET", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            apFields.Add(tempField, tempField.TagName)
            tempField = apFields.Create("TRANSMET", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            apFields.Add(tempField, tempField.TagName)
            tempField = apFields.Create("BASEMET", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            apFields.Add(tempField, tempField.TagName)
            apLayers.Add(subbasinTempLayer, subbasinTempLayer.TagName)
            ' Hashtable.Add throws on a duplicate key; the two tags used here, "Subbasin" and
            ' "River", are distinct.
            hmsTable.Add(subbasinTempLayer.TagName, paramValue)

            param = paramvalues.Element(m_riverIndex)
            paramValue = m_gpUtilities.UnpackGPValue(param)

            riverTempLayer = apLayers.Create("River", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryLine, esriFeatureType.esriFTSimple, False)
            apFields = riverTempLayer.Fields
            tempField = apFields.Create("ROUTEMET", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            apFields.Add(tempField, tempField.TagName)
            apLayers.Add(riverTempLayer, riverTempLayer.TagName)
            hmsTable.Add(riverTempLayer.TagName, paramValue)


            ' The method choices are taken as plain text, and the worker compares them verbatim
            ' against its fixed strings.
            Dim subbasinLossMethod As String
            param = paramvalues.Element(m_subbasinLossMethodIndex)
            paramValue = m_gpUtilities.UnpackGPValue(param)
            subbasinLossMethod = paramValue.GetAsText

            Dim subbasinTransformationMethod As String
            param = paramvalues.Element(m_subbasinTransformMethodIndex)
            paramValue = m_gpUtilities.UnpackGPValue(param)
            subbasinTransformationMethod = paramValue.GetAsText

            Dim subbasinBaseflowMethod As String
            param = paramvalues.Element(m_subbasinBaseflowMethodIndex)
            paramValue = m_gpUtilities.UnpackGPValue(param)
            subbasinBaseflowMethod = paramValue.GetAsText

            Dim riverRouteMethod As String
            param = paramvalues.Element(m_riverRouteMethodIndex)
            paramValue = m_gpUtilities.UnpackGPValue(param)
            riverRouteMethod = paramValue.GetAsText

            apLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, hmsTable, exMessage)
            ' A non-empty message from the layer lookup is reported as error code 2, and the run
            ' stops before any feature is edited.
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If

            ' The arguments follow the worker's parameter order, loss then baseflow then transform
            ' then route. This differs from the order the values were read in, so it must be
            ' checked whenever either list changes.
            SelectHMSProcessWk(apLayers, subbasinLossMethod, subbasinBaseflowMethod, subbasinTransformationMethod, riverRouteMethod, m_apProgMgr.iProgDebug, trackcancel, message, exMessage)
            ' Only exMessage is checked. The worker sets it on cancellation or on an exception,
            ' and its return string is not used here.
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If


        Catch ex As Exception
            ' Unexpected exceptions are logged and also surface to the tool as error code 2 with
            ' the full exception text.
            ApConfigBasic.write2Log(ex.ToString(), False, -1, True)
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    Public Function GetRenderer1(ByVal pParam As Geoprocessing.IGPParameter) As Object Implements Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As IArray Implements Geoprocessing.IGPFunction.ParameterInfo
        Get
            Return Me.ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As UID Implements Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Me.DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements Geoprocessing.IGPFunction.DisplayName
        Get
            Return Me.DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As Geoprocessing.IGPEnvironmentManager, ByVal message As IGPMessages) Implements Geoprocessing.IGPFunction.Execute
        Me.Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As IName Implements Geoprocessing.IGPFunction.FullName
        Get
            Return Me.FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer Implements Geoprocessing.IGPFunction.HelpContext
        Get
            Return Me.HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements Geoprocessing.IGPFunction.HelpFile
        Get
            Return Me.HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements Geoprocessing.IGPFunction.IsLicensed
        Return Me.IsLicensed
    End Function

    Public ReadOnly Property MetadataFile1() As String Implements Geoprocessing.IGPFunction.MetadataFile
        Get
            Return Me.MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements Geoprocessing.IGPFunction.Name
        Get
            Return Me.Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As Geoprocessing.IGPEnvironmentManager) As IGPMessages Implements Geoprocessing.IGPFunction.Validate
        Return Me.Validate(paramvalues, updateValues, envMgr)
    End Function

    ''' <summary>
    ''' Writes the chosen methods into the selected features, or into all features when none are
    ''' selected: first subbasins, then rivers. The edit session is closed and reopened every 5000
    ''' stores. It returns a status string and sets exMessage on cancellation or failure.
    ''' </summary>
    Public Function SelectHMSProcessWk(ByVal apLayers As ApLayers, _
                                ByVal lossMethod As String, _
                                ByVal baseflowMethod As String, _
                                ByVal transformMethod As String, _
                                ByVal routeMethod As String, _
                                ByVal debug As Integer, _
                                ByRef trackcancel As ITrackCancel, _
                                ByRef messages As IGPMessages, _
                                ByRef exMessage As String) As String

        Dim pGpUtilities As IGPUtilities2
        pGpUtilities = New GPUtilitiesClass

        Dim pSubbasinFeatCur As IFeatureCursor
        Dim pSubbasinFeat As IFeature

        Dim pRiverFeatCur As IFeatureCursor
        Dim pRiverFeat As IFeature

        Try
            Dim pField As IField
            Dim pCVDLoss As ICodedValueDomain
            Dim pCVDTransform As ICodedValueDomain
            Dim pCVDBaseflow As ICodedValueDomain
            Dim pCVDRoute As ICodedValueDomain

            Dim subbasinLossField As Long
            Dim subbasinTransformField As Long
            Dim subbasinBaseflowField As Long
            Dim riverRouteField As Long

            Dim routeNode As IXMLDOMNode

            Dim apLayer As ApLayer
            Dim riverApLayer As ApLayer
            Dim pSubbasinFC As IFeatureClass
            Dim pSubbasinFL As IFeatureLayer

            Dim pRiverFC As IFeatureClass
            Dim pRiverFL As IFeatureLayer

            apLayer = apLayers.GetApLayerByTagName("Subbasin")
            pSubbasinFL = apLayer.pLayer
            pSubbasinFC = pSubbasinFL.FeatureClass
            ' Field indexes are refreshed against the actual feature class, so the index values
            ' read below point to real field positions in that class.
            apLayer.Fields.UpdateFieldsIndex(pSubbasinFC)

            riverApLayer = apLayers.GetApLayerByTagName("River")
            pRiverFL = riverApLayer.pLayer
            pRiverFC = pRiverFL.FeatureClass
            riverApLayer.Fields.UpdateFieldsIndex(pRiverFC)


            ' GetApFieldByTagName looks the fields up by these tag names, so they must match the
            ' ones added to the templates in Execute.
            subbasinLossField = apLayer.Fields.GetApFieldByTagName("LOSSMET").index
            subbasinTransformField = apLayer.Fields.GetApFieldByTagName("TRANSMET").index
            subbasinBaseflowField = apLayer.Fields.GetApFieldByTagName("BASEMET").index
            riverRouteField = riverApLayer.Fields.GetApFieldByTagName("ROUTEMET").index

            pField = pSubbasinFC.Fields.Field(subbasinLossField)
            pCVDLoss = pField.Domain
            pField = pSubbasinFC.Fields.Field(subbasinTransformField)
            pCVDTransform = pField.Domain
            pField = pSubbasinFC.Fields.Field(subbasinBaseflowField)
            pCVDBaseflow = pField.Domain
            pField = pRiverFC.Fields.Field(riverRouteField)
            pCVDRoute = pField.Domain

            'Calculate Subbasin & River
            Dim selSet As ISelectionSet
            Dim pFeatureSelection As IFeatureSelection
            Dim lCount As Long
            ' Every 5000 stored features the edit session is closed with False and reopened. With
            ' 12000 features this happens after 5000 and 10000, and the last 2000 are closed by
            ' the call after the loop.
            Const lShortCircuit As Integer = 5000
            Dim lCountShort As Long = 0

            'Calculate Subbasin
            pFeatureSelection = pSubbasinFL
            selSet = pFeatureSelection.SelectionSet
            lCount = selSet.Count
            ' An empty layer selection falls back to selecting every feature with no filter. Three
            ' selected features means only those three are edited; none selected means the whole
            ' class is.
            If lCount = 0 Then selSet = pSubbasinFC.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            lCount = selSet.Count
            ' Recycling is off, so each fetched feature is its own object that can be edited and
            ' stored.
            selSet.Search(Nothing, False, pSubbasinFeatCur)
            pSubbasinFeat = pSubbasinFeatCur.NextFeature

            pGpUtilities.SetupEditSession(pSubbasinFC)

            'Stepprogressor
            Dim pStepProgressor As IStepProgressor
            ' The progressor comes from trackcancel; when trackcancel is Nothing it stays Nothing,
            ' which is why each later Step and Hide call checks for it.
            If Not trackcancel Is Nothing Then
                pStepProgressor = trackcancel
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = lCount
                pStepProgressor.StepValue = 1
                pStepProgressor.Message = "Assigning HMS process to subbasin.."
                pStepProgressor.Position = 0
                pStepProgressor.Show()
            End If

            messages.AddMessage("Assigning HMS process to subbasin..")

            While Not pSubbasinFeat Is Nothing

                'Abort the process if the user hit the cancel button
                If Not trackcancel Is Nothing Then
                    ' Cancelling closes the current session with True and returns at once. Batches
                    ' already closed every 5000 stores are not reopened, and a cancel during the
                    ' river pass leaves the subbasin pass already closed.
                    If Not trackcancel.Continue Then
                        pGpUtilities.CleanupEditSession(True)
                        pStepProgressor.Hide()
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If

                'SetValue
                If lossMethod <> "[Current Method]" Then
                    If Trim(UCase(lossMethod)) <> "NONE" Then
                        pSubbasinFeat.Value(subbasinLossField) = lossMethod
                    Else
                        pSubbasinFeat.Value(subbasinLossField) = System.DBNull.Value

                    End If
                End If

                If transformMethod <> "[Current Method]" Then
                    If Trim(UCase(transformMethod)) <> "NONE" Then
                        pSubbasinFeat.Value(subbasinTransformField) = transformMethod
                    Else
                        pSubbasinFeat.Value(subbasinTransformField) = System.DBNull.Value
                    End If
                End If

                If baseflowMethod <> "[Current Method]" Then
                    If Trim(UCase(baseflowMethod)) <> "NONE" Then
                        pSubbasinFeat.Value(subbasinBaseflowField) = baseflowMethod
                    Else
                        pSubbasinFeat.Value(subbasinBaseflowField) = System.DBNull.Value
                    End If
                End If

                ' Store runs for every feature, even when all three choices are "[Current Method]"
                ' and nothing changed, so each feature counts toward the 5000 batch.
                pSubbasinFeat.Store()
                lCountShort += 1
                If lCountShort = lShortCircuit Then
                    pGpUtilities.CleanupEditSession(False)
                    pGpUtilities.SetupEditSession(pSubbasinFC)
                    lCountShort = 0
                End If

                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Step()
                End If
                pSubbasinFeat = pSubbasinFeatCur.NextFeature
            End While
            ' The cursor is released and set to Nothing here, so the Finally block does not
            ' release it a second time.
            If Not pSubbasinFeatCur Is Nothing Then
                Marshal.ReleaseComObject(pSubbasinFeatCur)
                pSubbasinFeatCur = Nothing
            End If
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If

            ' Closes the subbasin session with False before the river pass opens its own on a
            ' different feature class.
            pGpUtilities.CleanupEditSession(False)

            'Calculate Rivers
            pFeatureSelection = pRiverFL
            selSet = pFeatureSelection.SelectionSet
            lCount = selSet.Count
            If lCount = 0 Then selSet = pRiverFC.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            lCount = selSet.Count
            selSet.Search(Nothing, False, pRiverFeatCur)
            pRiverFeat = pRiverFeatCur.NextFeature

            pGpUtilities.SetupEditSession(pRiverFC)

            'Stepprogressor
            If Not trackcancel Is Nothing Then
                pStepProgressor = trackcancel
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = lCount
                pStepProgressor.StepValue = 1
                pStepProgressor.Message = "Assigning HMS process to river.."
                pStepProgressor.Position = 0
                pStepProgressor.Show()
            End If

            messages.AddMessage("Assigning HMS process to river..")

            ' The batch counter is reset so river batches count from zero rather than continuing
            ' from the subbasin remainder.
            lCountShort = 0
            While Not pRiverFeat Is Nothing

                'Abort the process if the user hit the cancel button
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        pGpUtilities.CleanupEditSession(True)
                        pStepProgressor.Hide()
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If

                'SetValue
                If routeMethod <> "[Current Method]" Then
                    If Trim(UCase(routeMethod)) <> "NONE" Then
                        pRiverFeat.Value(riverRouteField) = routeMethod
                    Else
                        pRiverFeat.Value(riverRouteField) = System.DBNull.Value
                    End If
                End If

                pRiverFeat.Store()
                lCountShort += 1
                If lCountShort = lShortCircuit Then
                    pGpUtilities.CleanupEditSession(False)
                    pGpUtilities.SetupEditSession(pRiverFC)
                    lCountShort = 0
                End If

                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Step()
                End If
                pRiverFeat = pRiverFeatCur.NextFeature
            End While
            If Not pRiverFeatCur Is Nothing Then
                Marshal.ReleaseComObject(pRiverFeatCur)
                pRiverFeatCur = Nothing
            End If
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If

            pGpUtilities.CleanupEditSession(False)

            'Assign LossMethod to Current
            routeNode = m_apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "SubbasinParams", "LossMethods/LossMethod[@TagName='" & lossMethod & "']", "")
            If Not routeNode Is Nothing Then routeNode.attributes.getNamedItem("Current").text = "True"

            routeNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "SubbasinParams", "LossMethods/LossMethod[@TagName='" & lossMethod & "']", "")
            If Not routeNode Is Nothing Then routeNode.attributes.getNamedItem("Current").text = "True"

            ' This string is returned on success, but Execute only looks at exMessage, which is
            ' left untouched on this path.
            Return "Selecting HMS processes completed successfully!"

        Catch ex As Exception
            ' Any exception closes the open edit session with True and hands the full exception
            ' text back through exMessage and the return value.
            pGpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString()
            Return exMessage
        Finally
            ' Releases whichever cursor was not already released, covering exceptions thrown
            ' partway through either loop.
            If Not pSubbasinFeatCur Is Nothing Then
                Marshal.ReleaseComObject(pSubbasinFeatCur)
                pSubbasinFeatCur = Nothing
            End If

            If Not pRiverFeatCur Is Nothing Then
                Marshal.ReleaseComObject(pRiverFeatCur)
                pRiverFeatCur = Nothing
            End If

        End Try
    End Function

#End Region
End Class
End Namespace
