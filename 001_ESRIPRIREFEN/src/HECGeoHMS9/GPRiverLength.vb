' Geoprocessing tool that writes each river feature's polyline length into the configured length
' field of the project's River layer. ParameterInfo finds the program manager and configuration
' node, from HECGeoHMS.xml when no map-hosted manager exists or from the current map otherwise. It
' then declares a required input river parameter and a derived output parameter. Validate and
' UpdateParameters attach the River layer's field definitions to the input and refresh the output
' from it, while Execute resolves the chosen layer and passes it to RiverLengthWk, which walks
' every feature inside an edit session, storing lengths and reporting progress and cancellation.
' The members ending in "1" implement both IGPFunction and IGPFunction2 by forwarding to the
' unsuffixed members.
Imports System
Imports System.Windows.Forms
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Utility
Imports System.IO
Imports System.Xml


Namespace HECGeoHMS9
Public Class GPRiverLength
    Implements IGPFunction2
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, UpdateParameters and Execute use it without
    ''' creating it, so ParameterInfo must already have run on this instance.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter array last seen: Validate seeds it from ParameterInfo only while it is
    ''' Nothing, and UpdateParameters replaces it with the current values.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "RiverLength_geohms.xml"

    ''' <summary>
    ''' Stored as Long but narrowed with CInt when reported through HelpContext.
    ''' </summary>
    Private m_helpContextID As Long = 60030018


    Private m_ahdName As String
    ''' <summary>
    ''' Map element name used as the project name; it is only assigned on the map-hosted path, so it
    ''' stays Nothing or keeps an earlier value when configuration is loaded from file.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Program manager shared by ParameterInfo and Execute; each of them re-resolves it, preferring
    ''' the manager already hosted in the map.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Configuration node to read layers from: the value LoadXml returns outside a map, or
    ''' "GeoHMSConfig" inside one.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions of the input and output parameters in the array ParameterInfo builds; both stay 0
    ''' until ParameterInfo sets them to 0 and 1.
    ''' </summary>
    Private m_riverIndex As Int32
    Private m_outputIndex As Int32
    Private m_hmsConfig As HMSConfig

    Private m_utilsGen As ApUtilsGen = New ApUtilsGen

    ReadOnly Property Name() As String
        Get
            Return "RiverLength"
        End Get
    End Property

    ReadOnly Property DisplayName() As String

        Get
            DisplayName = "River Length"
        End Get

    End Property

    ReadOnly Property FullName() As IName
        Get
            Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS()
            ' Uses the same "RiverLength" key that Name returns, so the factory lookup and the
            ' tool name must change together.
            FullName = factory.GetFunctionName("RiverLength")
        End Get
    End Property

    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

        Return Nothing

    End Function

    ReadOnly Property HelpContext() As Integer

        Get
            Return CInt(m_helpContextID)
        End Get

    End Property

    ReadOnly Property HelpFile() As String

        Get
            Return "Arc_Hydro_toc.chm"        ' empty for page level help topics, or the name of a compiled help file
        End Get

    End Property

    Function IsLicensed() As Boolean

        ' Reports the tool as licensed unconditionally.
        IsLicensed = True

    End Function

    ReadOnly Property MetadataFile() As String

        Get

            MetadataFile = m_metaDataFile
        End Get

    End Property

    ReadOnly Property DialogCLSID() As UID

        Get
            ' Returns Nothing, so no custom dialog class is supplied.
            DialogCLSID = Nothing
        End Get

    End Property

    ''' <summary>
    ''' Rebuilds the parameter list on every call rather than caching it. If anything throws, the
    ''' exception is logged and the getter ends without a Return, so the caller receives Nothing.
    ''' </summary>
    ReadOnly Property ParameterInfo() As IArray
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
                ' Outside a map there is no hosted manager, so a new one loads HECGeoHMS.xml from
                ' the application folder, and LoadXml supplies the configuration node name.
                If ApConfigGP.ApProgMgrInMap Is Nothing Then

                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"                  'config node to store GeoHMS project information
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If
                'define parameter array
                Dim paramArr As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim inputFeatureClass As IGPParameterEdit3 = New GPParameter
                Dim outputFeatureClass As IGPParameterEdit3 = New GPParameter
                Dim inputApLayer As ApLayer
                Dim datasetName As String
                ' Looks up the layer registered under the "River" tag for this project so that the
                ' input parameter can be built from its definition.
                inputApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "River", datasetName, True)
                inputFeatureClass = ApConfigGP.GetGPParameterFromApLayer("", inputApLayer, "in_river_features", _
                       ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(inputFeatureClass)
                ' This index must match the order of the Add calls; UpdateParameters and Execute
                ' read the input parameter through it.
                m_riverIndex = 0
                outputFeatureClass = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_river_features", "Output River Features")
                paramArr.Add(outputFeatureClass)
                ' The derived output is added second, so index 1 is what UpdateParameters uses to
                ' refresh it from the input.
                m_outputIndex = 1
                Return paramArr
            Catch ex As Exception
                write2Log(ex.ToString)
            Finally
                ' Forces a full collection and waits for finalizers on every call, including
                ' failures, so that wrappers created while building parameters are finalized
                ' before the getter returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' The ParameterInfo array is cached only on the first call. When updateValues is True,
    ''' UpdateParameters runs before the internal validation so the field information it attaches
    ''' gets checked, and UpdateMessages runs last on the result. An exception is logged and Nothing
    ''' is returned.
    ''' </summary>
    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

        Try
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            If (updateValues) Then UpdateParameters(paramvalues, envMgr)

            'take the default validate
            Dim gpMessages As IGPMessages

            ' Validation uses m_parameters, which UpdateParameters may just have replaced with
            ' paramvalues, so with updateValues True both arguments refer to the same array.
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'update error messages by giving derived classes a chance.
            UpdateMessages(paramvalues, envMgr, gpMessages)

            Return gpMessages
        Catch ex As Exception
            write2Log(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Builds a template River layer that requires a RIVLEN field, created if missing. Once an
    ''' input is chosen, it merges the template with the configured River layer into the input
    ''' parameter's field information.
    ''' </summary>
    Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements _
             ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim riverFld As ApField
            Dim riverApFlds As ApFields
            Dim riverApLayer As ApLayer
            m_parameters = paramvalues

            Dim pApLayers As ApLayers


            pApLayers = New ApLayers

            riverApLayer = pApLayers.Create("River", True)
            riverApFlds = riverApLayer.Fields
            riverFld = riverApFlds.Create("RIVLEN", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            riverApFlds.Add(riverFld, riverFld.TagName)
            pApLayers.Add(riverApLayer, riverApLayer.TagName)

            Dim pGPParam As IGPParameter
            Dim pGPValue As IGPValue

            pGPParam = paramvalues.Element(m_riverIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)
            If Not pGPValue.IsEmpty Then 'Assume it is valid so long as it is not empty
                Dim outputApLayer As ApLayer
                ' Looks the layer up by the template's tag, "River", with no dataset name,
                ' matching the lookup that ParameterInfo performs.
                outputApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, riverApLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(pGPParam, riverApLayer, outputApLayer)
            End If

            Dim oGPParam As IGPParameter
            oGPParam = paramvalues.Element(m_outputIndex)
            ' Runs even when the input is empty, so the derived output is always refreshed from
            ' whatever the input parameter currently holds.
            ApConfigGP.UpdateOutputDETableWithInput(pGPParam, oGPParam)
        Catch ex As Exception
            write2Log(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Only checks whether the messages carry an error and returns; no message is added or changed
    ''' here.
    ''' </summary>
    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements _
             ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        Try
            Dim gpMessage As IGPMessage = Messages
            If gpMessage.IsError Then Return
        Catch ex As Exception
            write2Log(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Repeats ParameterInfo's manager and configuration lookup, then resolves the chosen river
    ''' layer and runs RiverLengthWk. Any failure, from lookup, worker or exception, is reported as
    ''' an error with code 2.
    ''' </summary>
    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Try
            'get common variables
            If ApConfigGP.ApProgMgrInMap Is Nothing Then
                '----------------------------------
                'this part is not running within map
                '----------------------------------

                m_apProgMgr = New ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Else
                m_apProgMgr = ApConfigGP.ApProgMgrInMap
                m_configNodeName = "GeoHMSConfig"                  'config node to store GeoHMS project information
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
            End If

            Dim iDebug As Integer
            iDebug = m_apProgMgr.iProgDebug

            Dim pGPParam As IGPParameter
            Dim pGPValue As IGPValue
            pGPParam = paramvalues.Element(m_riverIndex)
            ' Relies on m_gpUtilities, which exists only if ParameterInfo already ran on this
            ' instance.
            pGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

            Dim mapGPValue As System.Collections.Hashtable
            ' Maps each template layer tag to the value the user supplied; here the single entry
            ' "River" maps to the input river value.
            mapGPValue = New System.Collections.Hashtable

            'create an ApLayer
            Dim riverApLayers As ApLayers
            Dim riverApLayer As ApLayer
            Dim riverApFlds As ApFields
            Dim riverFld As ApField

            riverApLayers = New ApLayers
            ' Mirrors the template in UpdateParameters: a "River" layer whose RIVLEN field is
            ' created if missing.
            riverApLayer = riverApLayers.Create("River", True)
            riverApFlds = riverApLayer.Fields
            riverFld = riverApFlds.Create("RIVLEN", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString)
            riverApFlds.Add(riverFld, riverFld.TagName)
            riverApLayers.Add(riverApLayer, riverApLayer.TagName)
            mapGPValue.Add(riverApLayer.TagName, pGPValue)

            Dim exMessage As String
            ' Replaces the template collection with layers resolved against the project
            ' configuration and the supplied value; failure comes back through exMessage rather
            ' than as an exception.
            riverApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, riverApLayers, mapGPValue, exMessage)
            ' exMessage starts as Nothing, and Visual Basic string comparison treats Nothing as
            ' equal to "", so this branch runs only when a message was actually set.
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If

            ' The returned status string is ignored; only exMessage, set on cancellation or
            ' failure, decides whether an error is reported.
            RiverLengthWk(riverApLayers, m_apProgMgr.iProgDebug, trackcancel, message, exMessage)
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If

        Catch ex As Exception
            write2Log(ex.ToString)
            ' Besides being logged, the exception text is reported as an error with code 2, the
            ' same code used for lookup and worker failures.
            message.AddError(2, ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' This and the other suffixed members below implement both IGPFunction2 and IGPFunction and
    ''' only forward to the unsuffixed members, so behavior changes belong in those.
    ''' </summary>
    Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements _
             ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer, ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

        Return Nothing

    End Function

    ReadOnly Property ParameterInfo1() As IArray Implements _
             ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo, ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo

        Get
            Return ParameterInfo
        End Get

    End Property

    ReadOnly Property DialogCLSID1() As UID Implements _
              ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID, ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID

        Get
            Return DialogCLSID
        End Get
    End Property

    ReadOnly Property DisplayName1() As String Implements _
            ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName, ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName

        Get
            Return DisplayName
        End Get

    End Property

    Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements _
             ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute, ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Execute(paramvalues, trackcancel, envMgr, message)

    End Sub

    ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements _
              ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName, ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName

        Get
            Return FullName
        End Get
    End Property

    ReadOnly Property HelpContext1() As Integer Implements _
              ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext, ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext

        Get
            Return HelpContext
        End Get
    End Property

    ReadOnly Property HelpFile1() As String Implements _
              ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile, ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile

        Get
            Return HelpFile    ' empty for page level help topics, or the name of a compiled help file
        End Get
    End Property

    Function IsLicensed1() As Boolean Implements _
              ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed, ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed

        Return IsLicensed()
    End Function

    ReadOnly Property MetadataFile1() As String Implements _
              ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile, ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile

        Get
            Return MetadataFile
        End Get
    End Property

    ReadOnly Property Name1() As String Implements _
              ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name, ESRI.ArcGIS.Geoprocessing.IGPFunction.Name

        Get
            Return Name
        End Get

    End Property

    Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements _
             ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate, ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Return Validate(paramvalues, updateValues, envMgr)

    End Function

    ''' <summary>
    ''' Writes each feature's curve length into the field tagged RIVLEN and returns a status string.
    ''' On cancellation or error, the same text is also placed in exMessage, which is what Execute
    ''' checks.
    ''' </summary>
    Private Function RiverLengthWk(ByVal inputApLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, _
                                  ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim gpUtilities2 As IGPUtilities2 = New GPUtilities
        Dim progressor As IStepProgressor
        Dim pRiverCursor As IFeatureCursor
        Dim editCounter As Long

        Try

            Dim pRiverLayer As IFeatureLayer
            Dim pRiverFC As IFeatureClass
            Dim lenFld As ApField

            'get river length field
            Dim lenIndex As Integer
            Dim pRiverFeature As IFeature
            Dim pPolyline As ICurve

            Dim pRiverApLayer As ApLayer

            pRiverApLayer = inputApLayers.GetApLayerByTagName("River")
            pRiverLayer = pRiverApLayer.pLayer
            pRiverFC = pRiverLayer.FeatureClass

            lenFld = pRiverApLayer.Fields.GetApFieldByTagName("RIVLEN")
            ' The field is found by its configured name, which can differ from the RIVLEN tag; if
            ' that name is absent, FindField returns -1, and the first write throws and takes the
            ' catch path.
            lenIndex = pRiverFC.FindField(lenFld.Name)

            ' A non-recycling cursor (False) gives a separate feature object per row, which fits
            ' here because each feature is modified and stored individually.
            pRiverCursor = pRiverFC.Search(Nothing, False)
            pRiverFeature = pRiverCursor.NextFeature
            m_hmsConfig = New HMSConfig(Nothing, True, "hms")

            gpUtilities2.SetupEditSession(pRiverFC)

            If Not trackcancel Is Nothing Then
                progressor = trackcancel
                progressor.MinRange = 0
                ' The range is the total unfiltered feature count, so one Step per processed
                ' feature moves the bar from 0 to the end.
                progressor.MaxRange = pRiverFC.FeatureCount(Nothing)
                progressor.StepValue = 1
                progressor.Message = "Computing river length.."
                progressor.Position = 0
                progressor.Show()

            End If

            messages.AddMessage("Computing river length..")

            Do While Not pRiverFeature Is Nothing
                ' ShapeCopy gives a detached geometry whose Length is in the feature class's
                ' coordinate units; a polyline with segments of 300 and 400 units stores 700.
                pPolyline = pRiverFeature.ShapeCopy

                If Not trackcancel Is Nothing Then
                    ' Cancellation is checked before each feature; the edit session is closed with
                    ' False and the message goes back through exMessage so that Execute reports it
                    ' as an error.
                    If trackcancel.Continue = False Then
                        gpUtilities2.CleanupEditSession(False)
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If

                pRiverFeature.Value(lenIndex) = pPolyline.Length
                pRiverFeature.Store()
                editCounter = editCounter + 1
                ' Every 5000 stored features the edit session is closed and reopened, splitting
                ' the work into batches. With 12000 features this happens after the 5000th and
                ' 10000th, and the last 2000 are closed after the loop.
                If editCounter = 5000 Then
                    gpUtilities2.CleanupEditSession(False)
                    gpUtilities2.SetupEditSession(pRiverFC)
                    editCounter = 0
                End If

                If Not progressor Is Nothing Then progressor.Step()

                pRiverFeature = pRiverCursor.NextFeature
            Loop

            If Not progressor Is Nothing Then
                progressor.Hide()
            End If

            gpUtilities2.CleanupEditSession(False)
            If Not pRiverCursor Is Nothing Then
                Marshal.ReleaseComObject(pRiverCursor)
                pRiverCursor = Nothing
            End If

            Return "Computing river length completed successfully!"
        Catch ex As Exception
            ' The error path is the only one that passes True to CleanupEditSession; normal
            ' completion and cancellation both pass False.
            gpUtilities2.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Runs after every path, including success, where the cursor was already released and
            ' set to Nothing, so the check skips a second release.
            If Not pRiverCursor Is Nothing Then
                Marshal.ReleaseComObject(pRiverCursor)
                pRiverCursor = Nothing
            End If
        End Try

    End Function
End Class

End Namespace
