' Defines an ArcGIS geoprocessing tool that converts an ASCII grid file into a DSS file by running
' the external asc2dssGrid.exe converter. ParameterInfo builds twelve parameters and records the
' position of each one in an index field. It fills the Part C, unit, data type and grid type
' choice lists from the ASCIIToDSSParameters entries of the GeoHMS configuration XML. Validate
' builds that list once and hands it to the geoprocessing utilities for checking. Execute unpacks
' the values by the recorded indices, joins them into a command line, waits for the converter and
' sets a derived completion flag. The IGPFunction2 members forward to their IGPFunction
' counterparts, so both interfaces behave the same.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

Imports System.Xml

Imports MSXML2
Imports ApFramework9
Imports ApUniqueIDMgr

Namespace HECGeoHMS9

''' <summary>
''' An instance keeps state between calls. m_gpUtilities, m_parameters and the index fields are set
''' while the parameter list is built, and Validate and Execute read them later, so ParameterInfo
''' must have run on the same instance before Execute.
''' </summary>
Public Class GPGenerateDSSFromASCIIGrid

    Implements IGPFunction2

    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo. Validate and Execute call it without a null check, so they
    ''' depend on ParameterInfo having run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter definitions cached by the first Validate call and reused for every later
    ''' validation.
    ''' </summary>
    Private m_parameters As IArray

    '//Localization implementation
    Private m_metaDataFile As String = "GenerateDSSFromASCIIGrid_geohms.xml" 'Name of the XML file
    ''' <summary>
    ''' Handed to the geoprocessing framework through HelpContext after narrowing with CInt,
    ''' alongside the help file named by HelpFile.
    ''' </summary>
    Private m_helpContextID As Long = 60030018

    ''' <summary>
    ''' Set by ParameterInfo and Execute from whichever configuration source is active. m_ahdName is
    ''' set only when a configuration file is loaded from disk, and m_ahProjName only when a
    ''' map-level manager exists.
    ''' </summary>
    Private m_ahdName, m_ahProjName As String
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of each parameter within the array built by ParameterInfo. Execute reads values at
    ''' these positions, so they must match the order of the Add calls there; each stays 0 until
    ''' ParameterInfo has run on this instance.
    ''' </summary>
    Private m_asciiGridIndex As Integer
    Private m_dssFileIndex As Integer

    Private m_dssPartAIndex As Integer
    Private m_dssPartBIndex As Integer
    Private m_dssPartCIndex As Integer
    Private m_dssPartDIndex As Integer
    Private m_dssPartEIndex As Integer
    Private m_dssPartFIndex As Integer
    Private m_dataUnitIndex As Integer
    Private m_dataTypeIndex As Integer
    Private m_gridTypeIndex As Integer
    Private m_outputCompleteIndex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Same string as the factory lookup in FullName; change both together.
            Return "GenerateDSSfromASCIIGrid"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Generate DSS from ASCII Grid"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Asks the toolbox factory for the function name registered under the tool's Name and
            ' returns it as an IName.
            Dim gpFunFactory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS()
            Return CType(gpFunFactory.GetFunctionName("GenerateDSSfromASCIIGrid"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    '//Localization for Help
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    '//Localization for Help
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        'Use this to define if extension license needs to be checked out.
        Return True
    End Function

    '//Localization implementation for xml file
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Builds the parameter list afresh on every read and assigns every index field in step
            ' with the Add calls. Inserting or reordering a parameter therefore means updating
            ' both its index value here and nothing else, since Execute reads only through the
            ' index fields.
            Dim [paramArray] As IArray
            Dim inGridParam, outGridParam As IGPParameterEdit3
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                ' Selects the configuration source. With no map-level program manager, a new
                ' manager loads HECGeoHMS.xml from the application folder and the node name it
                ' returns is kept. Otherwise the map's manager is reused with the fixed root name,
                ' and the map element name is looked up. Execute repeats this same selection.
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig" '// this has to be the root of geohmsconfig.xml
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If

                [paramArray] = New ESRI.ArcGIS.esriSystem.Array

                '1. Input ASCII Grid File
                inGridParam = New GPParameter
                outGridParam = New GPParameter

                '  1st parameter
                ' input ASCII grid
                Dim inASCIIGridFileDomain As IGPFileDomain
                inASCIIGridFileDomain = New GPFileDomain
                ' Restricts the input file choice to the asc extension.
                inASCIIGridFileDomain.AddType("asc")
                inGridParam = ApConfigGP.GetGPParameterFile(inASCIIGridFileDomain, "", "in_asciiGrid_file", "Input ASCII Grid File", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inGridParam)
                m_asciiGridIndex = 0

                '  2nd parameter DSS Part-C
                Dim dssPartCStringArray() As String = Nothing
                Dim dssPartCDomain As IGPDomain

                ' Each choice list comes from the child nodes of the named ASCIIToDSSParameters
                ' entry, and its first item becomes the default. An entry with no children yields
                ' an empty array, so GetValue(0) throws and the whole getter logs the error and
                ' returns Nothing.
                dssPartCStringArray = GetListFromGeoHMSConfigXML("ASCIIToDSSParameters", "CValues")

                dssPartCDomain = ApConfigGP.ReturnStringDomain(dssPartCStringArray)
                inGridParam = ApConfigGP.GetGPParameterStringDomain(dssPartCDomain, dssPartCStringArray.GetValue(0), "in_dsspartC", "Input DSS Part C", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inGridParam)
                m_dssPartCIndex = 1

                '  3rd parameter DSS Unit
                Dim dssDataUnitStringArray() As String = Nothing
                Dim dssDataUnitDomain As IGPDomain

                dssDataUnitStringArray = GetListFromGeoHMSConfigXML("ASCIIToDSSParameters", "DUnits")

                dssDataUnitDomain = ApConfigGP.ReturnStringDomain(dssDataUnitStringArray)
                inGridParam = ApConfigGP.GetGPParameterStringDomain(dssDataUnitDomain, dssDataUnitStringArray.GetValue(0), "in_dssdataunit", "Input DSS Data Unit", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inGridParam)
                m_dataUnitIndex = 2

                '  4th parameter DSS data Type
                Dim dssDataTypeStringArray() As String = Nothing
                Dim dssDataTypeDomain As IGPDomain

                dssDataTypeStringArray = GetListFromGeoHMSConfigXML("ASCIIToDSSParameters", "DTypes")

                dssDataTypeDomain = ApConfigGP.ReturnStringDomain(dssDataTypeStringArray)
                inGridParam = ApConfigGP.GetGPParameterStringDomain(dssDataTypeDomain, dssDataTypeStringArray.GetValue(0), "in_dssdatatype", "Input DSS Data Type", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inGridParam)
                m_dataTypeIndex = 3

                '  5th parameter DSS Grid Type
                Dim dssGridTypeStringArray As String() = Nothing
                Dim dssGridTypeDomain As IGPDomain

                ' Same pattern as the three lists above; the grid type list supplies the GRIDTYPE
                ' argument passed to the converter.
                dssGridTypeStringArray = GetListFromGeoHMSConfigXML("ASCIIToDSSParameters", "GRIDTypes")

                dssGridTypeDomain = ApConfigGP.ReturnStringDomain(dssGridTypeStringArray)
                inGridParam = ApConfigGP.GetGPParameterStringDomain(dssGridTypeDomain, dssGridTypeStringArray.GetValue(0), "in_dssgridtype", "Input DSS Grid Type", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(inGridParam)
                m_gridTypeIndex = 4

                ' output DSS file
                Dim outDssFileDomain As IGPFileDomain
                outDssFileDomain = New GPFileDomain
                outDssFileDomain.AddType("dss")
                ' Output direction with a dss filter. It sits after the four choice lists, so its
                ' index is 5 even though Parts A and B follow it.
                outGridParam = ApConfigGP.GetGPParameterFile(outDssFileDomain, "", "output_dss_file", "Output DSS File", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(outGridParam)
                m_dssFileIndex = 5

                ' Parts A, B, D, E and F are optional free text with empty defaults; Part C alone
                ' is chosen from the configured list and is required.
                inGridParam = ApConfigGP.GetGPParameterString("", "in_dsspartA", "Input DSS Part A", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(inGridParam)
                m_dssPartAIndex = 6

                inGridParam = ApConfigGP.GetGPParameterString("", "in_dsspartB", "Input DSS Part B", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(inGridParam)
                m_dssPartBIndex = 7

                inGridParam = ApConfigGP.GetGPParameterString("", "in_dsspartD", "Input DSS Part D", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(inGridParam)
                m_dssPartDIndex = 8

                inGridParam = ApConfigGP.GetGPParameterString("", "in_dsspartE", "Input DSS Part E", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(inGridParam)
                m_dssPartEIndex = 9

                inGridParam = ApConfigGP.GetGPParameterString("", "in_dsspartF", "Input DSS Part F", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(inGridParam)
                m_dssPartFIndex = 10

                ' Derived Boolean output with default False; Execute writes True or False into it
                ' after the converter returns.
                outGridParam = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                [paramArray].Add(outGridParam)
                m_outputCompleteIndex = 11

                Return [paramArray]
            Catch ex As Exception
                ' Any failure while building, including the configuration lookups, is logged and
                ' the getter returns Nothing instead of a partial list.
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
                Return Nothing
            Finally
                ' Runs in every case, success or failure: forces a full collection and waits for
                ' pending finalizers before the getter returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pGPMessages As IGPMessages
        Try

            ' The definitions are built only on the first call. That call also creates
            ' m_gpUtilities, which the InternalValidate call below needs.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            If updateValues = True Then
                Me.UpdateParameters(paramvalues, envMgr)
            End If

            ' Checks the supplied values against the cached definitions and returns one message
            ' set, which UpdateMessages then receives.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            '//Update Messages
            UpdateMessages(paramvalues, envMgr, pGPMessages)

            Validate = pGPMessages
        Catch ex As Exception
            ' On an exception the error is logged and the function returns Nothing, since Validate
            ' is never assigned on that path.
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim gpMessage As IGPMessage
            gpMessage = CType(Messages, IGPMessage)

            If gpMessage.IsError Then
                Exit Sub
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try

            ' Repeats ParameterInfo's configuration selection so these fields are set for this
            ' run.
            If ApConfigGP.ApProgMgrInMap Is Nothing Then
                m_apProgMgr = New ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_apProgMgr = ApConfigGP.ApProgMgrInMap
                m_configNodeName = "GeoHMSConfig" '// this has to be the root of geohmsconfig.xml
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
            End If

            Dim inGridParameterValue As IGPValue
            Dim inGridParameter As IGPParameter

            Dim asciiGrid, dssFile As String
            Dim dssA, dssB, dssC, dssD, dssE, dssF As String
            Dim dataUnit, dataType, gridType As String

            Dim exMessage As String

            ' 1. asciiGrid file. 
            inGridParameter = paramvalues.Element(m_asciiGridIndex)
            ' Each value is unpacked from its parameter and read as text. The positions come from
            ' the index fields set in ParameterInfo, not from the order of these reads.
            inGridParameterValue = m_gpUtilities.UnpackGPValue(inGridParameter)
            asciiGrid = inGridParameterValue.GetAsText()

            ' output 
            inGridParameter = paramvalues.Element(m_dssFileIndex)
            inGridParameterValue = m_gpUtilities.UnpackGPValue(inGridParameter)
            dssFile = inGridParameterValue.GetAsText()

            ' Parts A, B, D, E and F are optional; whatever text they hold becomes the matching
            ' path segment in Ascii2GridExeute.
            inGridParameter = paramvalues.Element(m_dssPartAIndex)
            inGridParameterValue = m_gpUtilities.UnpackGPValue(inGridParameter)
            dssA = inGridParameterValue.GetAsText()

            inGridParameter = paramvalues.Element(m_dssPartBIndex)
            inGridParameterValue = m_gpUtilities.UnpackGPValue(inGridParameter)
            dssB = inGridParameterValue.GetAsText()

            inGridParameter = paramvalues.Element(m_dssPartCIndex)
            inGridParameterValue = m_gpUtilities.UnpackGPValue(inGridParameter)
            dssC = inGridParameterValue.GetAsText()

            inGridParameter = paramvalues.Element(m_dssPartDIndex)
            inGridParameterValue = m_gpUtilities.UnpackGPValue(inGridParameter)
            dssD = inGridParameterValue.GetAsText()

            inGridParameter = paramvalues.Element(m_dssPartEIndex)
            inGridParameterValue = m_gpUtilities.UnpackGPValue(inGridParameter)
            dssE = inGridParameterValue.GetAsText()

            inGridParameter = paramvalues.Element(m_dssPartFIndex)
            inGridParameterValue = m_gpUtilities.UnpackGPValue(inGridParameter)
            dssF = inGridParameterValue.GetAsText()

            inGridParameter = paramvalues.Element(m_dataUnitIndex)
            inGridParameterValue = m_gpUtilities.UnpackGPValue(inGridParameter)
            dataUnit = inGridParameterValue.GetAsText()

            inGridParameter = paramvalues.Element(m_dataTypeIndex)
            inGridParameterValue = m_gpUtilities.UnpackGPValue(inGridParameter)
            dataType = inGridParameterValue.GetAsText()

            inGridParameter = paramvalues.Element(m_gridTypeIndex)
            inGridParameterValue = m_gpUtilities.UnpackGPValue(inGridParameter)
            gridType = inGridParameterValue.GetAsText()

            ' Runs the converter synchronously. exMessage stays unassigned on success and holds an
            ' error text otherwise.
            Ascii2GridExeute(asciiGrid, dssFile, dssA, dssB, dssC, dssD, dssE, dssF, dataUnit, dataType, gridType, exMessage)


            Dim pGPParam As IGPParameter = paramvalues.Element(m_outputCompleteIndex)
            ' VB compares Nothing as equal to "", so an exMessage that was never assigned counts
            ' as success. Output Complete then reflects whether the converter ran and exited with code 0.
            If exMessage <> "" Then
                ' On failure, Output Complete is set to False and the converter's message is
                ' reported as an error with code 2.
                pGPParam.Value.SetAsText("False")
                message.AddError(2, exMessage)
            Else
                pGPParam.Value.SetAsText("True")
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            ' Exceptions from reading parameters are logged and also reported to the tool as an
            ' error with the full exception text. Output Complete is not touched on this path.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The IGPFunction2 members from here down forward to the IGPFunction implementations above, so
    ''' a change there applies to both interfaces.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return DisplayName
        End Get
    End Property

    ''' <summary>
    ''' All real work happens in Execute; this only routes the IGPFunction2 call there with the same
    ''' arguments.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Return Me.FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return Me.HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return Me.HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return Me.IsLicensed
    End Function

    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return Me.MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return Me.Name
        End Get
    End Property

    ''' <summary>
    ''' Validation through IGPFunction2 shares Validate's cached parameter list and its error
    ''' handling.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#Region "Private functions"
    ''' <summary>
    ''' Looks up the paramName entry under functionName through the global configuration manager and
    ''' returns the text of the first attribute of each child node, in document order. For example,
    ''' an entry with three children yields a three-element array whose element 0 becomes the
    ''' parameter's default. If no node comes back, or a child has no attributes, the access fails
    ''' and the exception reaches the caller.
    ''' </summary>
    Private Function GetListFromGeoHMSConfigXML(ByVal functionName As String, ByVal paramName As String) As String()
        Dim paramNode As MSXML2.IXMLDOMNode
        Dim initValueNode As MSXML2.IXMLDOMNode
        Dim strName As String
        Dim initStringArray() As String = Nothing

        paramNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), functionName, paramName, "")
        ' Using length - 1 as the upper bound gives exactly one slot per child, so zero children
        ' give an empty array.
        ReDim initStringArray(paramNode.childNodes.length - 1)
        For i As Integer = 0 To paramNode.childNodes.length - 1 Step 1
            initValueNode = paramNode.childNodes.item(i)
            strName = initValueNode.attributes.item(0).text
            initStringArray.SetValue(strName, i)
        Next
        Return initStringArray
    End Function

    ''' <summary>
    ''' Removes every double-quote character so each value stays inside the quotes Ascii2GridExeute
    ''' wraps around it; Nothing becomes an empty string. Example: C:\my "grid".asc becomes C:\my
    ''' grid.asc.
    ''' </summary>
    Private Function StripQuotes(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace(Chr(34), "")
    End Function

    Private Sub Ascii2GridExeute(ByVal asciiGrid As String, ByVal dssFile As String, ByVal dssA As String, ByVal dssB As String, _
                                    ByVal dssC As String, ByVal dssD As String, ByVal dssE As String, ByVal dssF As String, _
                                    ByVal dataUnit As String, ByVal dataType As String, ByVal gridType As String, _
                                    ByRef exMessage As String)
        ' Builds the converter's key=value command line in the form shown below, wrapping each
        ' value in quotes after StripQuotes.
        Try
            'asc2dssGrid INPUT="$INPUTASCIIGRIDFILE" DSSFILE="$OUTDSSFILE" PATHNAME="/A/B/C/D/E/F/" DTYPE="$DSSDTYPE" DUNIT="$DSSDUNIT" GRIDTYPE="$GRIDTYPE"
            Dim pArguments As String = "INPUT=" & Chr(34) & StripQuotes(asciiGrid) & Chr(34)
            pArguments = pArguments & " DSSFILE=" & Chr(34) & StripQuotes(dssFile) & Chr(34)
            ' The six parts are joined between slashes in A to F order, and an empty part leaves
            ' an empty segment. Example: A empty, B BASIN, C PRECIP, and D, E and F empty give
            ' PATHNAME="//BASIN/PRECIP////".
            pArguments = pArguments & " PATHNAME=" & Chr(34) & "/" & StripQuotes(dssA) & "/"
            pArguments = pArguments & StripQuotes(dssB) & "/"
            pArguments = pArguments & StripQuotes(dssC) & "/"
            pArguments = pArguments & StripQuotes(dssD) & "/"
            pArguments = pArguments & StripQuotes(dssE) & "/"
            pArguments = pArguments & StripQuotes(dssF) & "/" & Chr(34)
            ' DTYPE, DUNIT and GRIDTYPE are appended only when non-empty, so an unset choice sends
            ' no key at all rather than an empty quoted value.
            If dataType <> "" Then
                pArguments = pArguments & " DTYPE=" & Chr(34) & StripQuotes(dataType) & Chr(34)
            End If
            If dataUnit <> "" Then
                pArguments = pArguments & " DUNIT=" & Chr(34) & StripQuotes(dataUnit) & Chr(34)
            End If
            If gridType <> "" Then
                pArguments = pArguments & " GRIDTYPE=" & Chr(34) & StripQuotes(gridType) & Chr(34)
            End If

            ' Using disposes of the process object after the wait, whether the run succeeds or
            ' fails.
            Using pProcess As New Process

            ' The executable and its working directory are both in the application folder, so
            ' relative paths used by the converter resolve there.
            pProcess.StartInfo.FileName = ApConfig.appPath & "asc2dssGrid.exe"
            pProcess.StartInfo.Arguments = pArguments
            pProcess.StartInfo.WorkingDirectory = ApConfig.appPath
            ' Start is followed by a wait for the converter to exit. exMessage is set when
            ' building the arguments or starting the process throws, or the exit code is not 0.
            Dim pRunExe As Boolean = pProcess.Start()
            ' Blocks with no timeout until the converter ends; ExitCode can be read only after
            ' this wait.
            pProcess.WaitForExit()
            If pProcess.ExitCode <> 0 Then
                exMessage = "asc2dssGrid.exe exited with code " & pProcess.ExitCode
            End If
            End Using
        Catch ex As Exception
            ' Any exception, including a missing executable at Start, sets exMessage to the full
            ' exception text.
            exMessage = ex.ToString
        End Try

    End Sub
#End Region

End Class

End Namespace
