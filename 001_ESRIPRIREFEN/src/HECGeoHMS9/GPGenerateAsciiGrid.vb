' Geoprocessing tool that writes an ESRI ASCII grid from a grid-cell intersect feature class,
' giving each cell the area-weighted mean of a chosen attribute. ParameterInfo reads the parameter
' tags from the GeoHMS XML configuration into m_paramHash and builds three parameters: the tag,
' the intersect features and a derived completion flag. Validate builds that parameter list on
' first use. Execute looks up the chosen tag's field, layer tag and grid name, resolves the layer
' and hands it to GenerateASCIIGridWk. The worker collects the distinct CELL_X and CELL_Y values,
' writes the header, then queries every cell row by row from north to south.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ApFramework9
Imports ApUniqueIDMgr
Imports ApUniqueIDMgrExt
Imports ESRI.PRIREFEN.HECGeoHMS9
Imports System.ComponentModel

Namespace HECGeoHMS9

  Public Class GPGenerateAsciiGrid
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "Declaration"
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created on the first read of ParameterInfo; Validate and Execute use it afterwards, so
    ''' ParameterInfo must have run before either.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Cached parameter definitions from ParameterInfo, filled on the first Validate and passed to
    ''' InternalValidate on every later call.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_metaDataFile As String
    Private m_helpContextID As Long
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Program manager and XML node name; taken from the map's manager when one exists, otherwise
    ''' from a fresh manager that loads HECGeoHMS.xml.
    ''' </summary>
    Private m_apProgMgr As ApProgWorkMgr
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the parameter array, set to match the order in which ParameterInfo adds the
    ''' parameters (tag 0, intersect features 1, output flag 2); Execute reads paramvalues by these.
    ''' </summary>
    Private m_gridcellintersectIndex As Integer
    Private m_parameterNameIndex As Integer
    Private m_outputCompleteIndex As Integer
    ''' <summary>
    ''' Per-run values taken from the selected tag's entry: the attribute field to average, the tag
    ''' of the layer holding it, and the suffix of the output file name.
    ''' </summary>
    Private m_paramField As String
    Private m_paramPolygon As String
    Private m_paramGrid As String
    ''' <summary>
    ''' Maps each parameter tag to an ArrayList of field, layer tag and grid name from the XML; it
    ''' lives as long as the object, so later reads of ParameterInfo only add tags not already
    ''' present.
    ''' </summary>
    Private m_paramHash As New Hashtable
#End Region

#Region "IGPFunction2 Implementations"
#Region "Constructor"

    Public Sub New()
      m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

      ' Returned by MetadataFile and HelpContext.
      m_metaDataFile = "GenerateASCIIGrid_geohms"
      m_helpContextID = 60030018

    End Sub
#End Region

#Region "IGPFunction2 Members"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
      Get
        Return "GenerateASCIIGrid"
      End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
      Get
        Return "Generate ASCII Grid"
      End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
      Get
        Dim factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
        ' The name passed to the factory matches Name, so the factory resolves this same tool;
        ' both strings must change together.
        factory = New GPFunctionFactoryGeoHMS

        Return factory.GetFunctionName("GenerateASCIIGrid")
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
        Dim m_inParameters As ESRI.ArcGIS.esriSystem.IArray
        Dim uniqueName As String
        Try

          If m_gpUtilities Is Nothing Then
            m_gpUtilities = New GPUtilities
          End If

          'reads the configNode name from ArcMSApplication property of the current map
          If ApConfigGP.ApProgMgrInMap Is Nothing Then
            m_apProgMgr = New ApProgWorkMgr
            m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
          Else
            m_apProgMgr = ApConfigGP.ApProgMgrInMap
            m_configNodeName = "GeoHMSConfig"
            m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
          End If

          m_inParameters = New ESRI.ArcGIS.esriSystem.ArrayClass

          Dim parameter As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
          Dim parameterOutput As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter

          Dim parameterList As Collections.ICollection
          Dim parameterName As String
          Dim parameterArr(-1) As String

          'reads parameters into a hashtable holder from XML and matched field value extracted from xml as well
          Dim parameterXMLNodes As MSXML2.IXMLDOMNode
          Dim parameterXMLNode As MSXML2.IXMLDOMNode
          Dim parameterValues As ArrayList

          ' Each child of the ASCIIGridParameters node contributes one tag: attribute 0 is the
          ' key, and attributes 1 to 3 become field, layer tag and grid name in that order, which
          ' Execute reads back by position. A repeated tag keeps its first entry.
          parameterXMLNodes = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "ASCIIGridParameters", "Parameters", "")
          Dim XMLIndex As Integer
          For XMLIndex = 0 To parameterXMLNodes.childNodes.length - 1
            parameterXMLNode = parameterXMLNodes.childNodes.item(XMLIndex)
            If m_paramHash.ContainsKey(parameterXMLNode.attributes.item(0).text) = False Then
              parameterValues = New ArrayList
              parameterValues.Add(parameterXMLNode.attributes.item(1).text)
              parameterValues.Add(parameterXMLNode.attributes.item(2).text)
              parameterValues.Add(parameterXMLNode.attributes.item(3).text)
              m_paramHash.Add(parameterXMLNode.attributes.item(0).text, parameterValues)
            End If

          Next

          'populate combo box
          parameterList = m_paramHash.Keys
          ' Hashtable key order is not defined, so the list order, and the default value
          ' parameterArr(0), follow the table's enumeration rather than the XML order. An empty
          ' node gives a zero-length array and parameterArr(0) throws, which the Catch logs.
          ReDim parameterArr(parameterList.Count - 1)

          XMLIndex = -1
          For Each parameterName In parameterList
            XMLIndex = XMLIndex + 1
            parameterArr.SetValue(parameterName, XMLIndex)
          Next

          Dim gpDomain As ESRI.ArcGIS.Geodatabase.IGPDomain
          gpDomain = ApConfigGP.ReturnStringDomain(parameterArr)
          parameter = ApConfigGP.GetGPParameterStringDomain(gpDomain, parameterArr(0), "in_parameter_tag", "Select parameter tag to create ASCII grid", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
          m_inParameters.Add(parameter)
          ' Must equal this parameter's position in m_inParameters.
          m_parameterNameIndex = 0


          'Second parameter grid cell intersect featureclass

          Dim pLayer As ApLayer
          ' The intersect layer is looked up under the GridCellIntersect tag in the project's
          ' configuration and offered as the input features.
          pLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GridCellIntersect", uniqueName, True)
          parameter = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_gridcellintersect_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
          m_inParameters.Add(parameter)
          m_gridcellintersectIndex = 1

          'Finally, output complete parameter

          'Output complete
          parameterOutput = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeDerived)
          m_inParameters.Add(parameterOutput)
          m_outputCompleteIndex = 2

          ParameterInfo = m_inParameters

        Catch ex As Exception
          ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        Finally
          ' A full collection and a finalizer wait run on every read, whether or not building
          ' succeeded.
          System.GC.Collect()
          System.GC.WaitForPendingFinalizers()
        End Try

      End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
      Try
        ' Parameter definitions are built once and reused across validations.
        If m_parameters Is Nothing Then
          m_parameters = Me.ParameterInfo
        End If
        If updateValues Then
          Me.UpdateParameters(paramvalues, envMgr)
        End If

        Dim messages As ESRI.ArcGIS.Geodatabase.IGPMessages
        ' Framework validation runs against the cached definitions, and UpdateMessages then
        ' receives the resulting messages. An exception is logged and Validate returns Nothing.
        messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        Me.UpdateMessages(paramvalues, envMgr, messages)
        Validate = messages

      Catch ex As Exception
        ApConfigBasic.write2Log(ex.ToString, False, -1, True)
      End Try
    End Function


    ''' <summary>
    ''' Left empty, so parameter values are never changed during validation, even when updateValues
    ''' is True.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
    End Sub


    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
      Try
        ' Messages is cast to IGPMessage; whether or not it reports an error, no message is added
        ' or changed.
        Dim gpMessage As ESRI.ArcGIS.Geodatabase.IGPMessage = Messages

        If gpMessage.IsError Then
          Exit Sub
        End If

      Catch ex As Exception
        ApConfigBasic.write2Log(ex.ToString, False, -1, True)
      End Try
    End Sub

    ''' <summary>
    ''' Turns the chosen tag into a field, a layer and a grid name, and builds a one-layer
    ''' description with the cell fields the worker reads. It resolves that description against the
    ''' input features, then runs the worker and sets the completion flag. Any exception is logged
    ''' and added as an error message.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
      Try
        'reads the configNode name from ArcMSApplication property of the current map
        If ApConfigGP.ApProgMgrInMap Is Nothing Then
          m_apProgMgr = New ApProgWorkMgr
          m_ahdName = ApConfig.appPath & "HECGeoHMS.xml"
          m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
        Else
          m_apProgMgr = ApConfigGP.ApProgMgrInMap
          m_configNodeName = "GeoHMSConfig"
          m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
        End If

        Dim debugCode As Integer = m_apProgMgr.iProgDebug
        Dim fields As ApFields
        Dim field As ApField
        Dim layer As ApLayer
        Dim layers As ApLayers
        Dim paramValue As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim parameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim gpValueHash As New Hashtable

        layers = New ApLayers
        parameter = paramvalues.Element(m_parameterNameIndex)
        paramValue = m_gpUtilities.UnpackGPValue(parameter)
        ' The tag text is the key into m_paramHash; a tag absent from the table gives Nothing, and
        ' the next line throws into the Catch.
        Dim sParameterTag As String = paramValue.GetAsText
        Dim tagValues As ArrayList
        tagValues = CType(m_paramHash.Item(sParameterTag), ArrayList)
        m_paramField = CType(tagValues(0), String)
        m_paramPolygon = CType(tagValues(1), String)
        m_paramGrid = CType(tagValues(2), String)

        parameter = paramvalues.Element(m_gridcellintersectIndex)
        paramValue = m_gpUtilities.UnpackGPValue(parameter)
        ' The layer is created under the tag from the XML, and CELL_Area, CELL_X, CELL_Y and the
        ' user field are registered so GenerateASCIIGridWk can find their indexes by tag name.
        layer = layers.Create(m_paramPolygon)
        fields = layer.Fields
        field = fields.Create("CELL_Area")
        fields.Add(field, field.TagName)
        field = fields.Create("CELL_X")
        fields.Add(field, field.TagName)
        field = fields.Create("CELL_Y")
        fields.Add(field, field.TagName)
        field = fields.Create(m_paramField)
        fields.Add(field, field.TagName)
        layers.Add(layer, layer.TagName)
        ' Keys the chosen intersect features by the same layer tag, so the lookup binds that
        ' dataset to this layer description.
        gpValueHash.Add(layer.TagName, paramValue)

        Dim sProject As String
        ' A non-empty sProject after the call means the layers could not be resolved; it is
        ' reported as an error and the worker is not run.
        Dim ploc As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, layers, gpValueHash, sProject)

        If sProject <> "" Then
          message.AddError(2, sProject)
        Else
          ' sProject is passed ByRef as exMessage; the worker sets it only on failure or cancel,
          ' so it stays empty on success. The worker's return string is not used here.
          GenerateASCIIGridWk(ploc, m_apProgMgr.iProgDebug, trackcancel, message, sProject)
          Dim outValue As ESRI.ArcGIS.Geoprocessing.IGPParameter
          outValue = paramvalues.Element(m_outputCompleteIndex)
          ' Example: a cancel leaves sProject holding the cancel text, so the flag becomes False
          ' and that text is reported as an error.
          If sProject <> "" Then
            outValue.Value.SetAsText("False")
            message.AddError(2, sProject)
          Else
            outValue.Value.SetAsText("True")
          End If
        End If

      Catch ex As Exception
        ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        message.AddError(2, ex.ToString)
      End Try
    End Sub

    ''' <summary>
    ''' Members ending in 1 implement the older IGPFunction interface by forwarding to the
    ''' IGPFunction2 members, so both interfaces behave the same.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
      Return Nothing
    End Function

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
      Me.Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
      Get
        Return Me.FullName
      End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
      Get
        Return Me.HelpContext
      End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
      Get
        Return Me.HelpFile
      End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
      Return Me.IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
      Get
        Return Me.MetadataFile
      End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
      Get
        Return Me.Name
      End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
      Return Me.Validate(paramvalues, updateValues, envMgr)
    End Function
#End Region
#End Region


    ''' <summary>
    ''' Writes the grid file for the resolved layer and returns a status string; on failure or
    ''' cancel it also sets exMessage to that same text. The header comes from the distinct sorted
    ''' cell indexes and the configured cell size. Each value is the area-weighted mean of the user
    ''' field over the features sharing that cell's CELL_X and CELL_Y.
    ''' </summary>
    Public Function GenerateASCIIGridWk(ByVal apLayers As ApLayers, ByVal debug As Integer, _
                           ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                           ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                           ByRef exMessage As String) As String

      Dim pCursor As IFeatureCursor = Nothing
      Dim fsOutput As System.IO.FileStream = Nothing
      Dim sw As System.IO.StreamWriter = Nothing

      Try

        'Create index grid for beginning mapRow and mapCol
        Dim pParamLayer As ApLayer = apLayers.GetApLayerByTagName(m_paramPolygon)

        Dim area As Object
        Dim areaIndex As Double
        Dim cellSize As Double
        Dim fldCELLX As Long
        Dim fldCELLY As Long
        Dim fieldUserValue As Double

        Dim pParamFeatureLayer As IFeatureLayer = pParamLayer.pLayer
        Dim ipFClass As IFeatureClass = pParamFeatureLayer.FeatureClass
        ' Field indexes are refreshed against the live feature class before they are read; a
        ' user-field index below zero means the field is missing, which ends the run with a
        ' message.
        pParamLayer.Fields.UpdateFieldsIndex(ipFClass)
        fldCELLX = pParamLayer.Fields.GetApFieldByTagName("CELL_X").index
        fldCELLY = pParamLayer.Fields.GetApFieldByTagName("CELL_Y").index
        areaIndex = pParamLayer.Fields.GetApFieldByTagName("CELL_Area").index
        fieldUserValue = pParamLayer.Fields.GetApFieldByTagName(m_paramField).index
        If fieldUserValue < 0 Then
          exMessage = m_paramField & " field not found in " & pParamLayer.Name & "!"
          GenerateASCIIGridWk = exMessage
          Exit Function
        End If

        Dim sPath As String
        Dim sFileName As String

        'Open textfile
        sPath = m_apProgMgr.GetRasterLocation(m_configNodeName, m_ahProjName)
        ' Ensures a trailing backslash so the project name and grid name join onto the folder.
        sPath = IIf(Right(sPath, 1) = "\", sPath, sPath & "\")

        ' The file name is the folder, then the project name, then the grid name from the tag's
        ' XML entry.
        sFileName = sPath & m_ahProjName & m_paramGrid

        Dim fAsciiOutput As New System.IO.FileInfo(sFileName)
        ' Deleting first matters because OpenOrCreate does not truncate; a shorter new grid would
        ' otherwise leave the tail of the old file.
        If fAsciiOutput.Exists Then fAsciiOutput.Delete()
        fsOutput = New System.IO.FileStream(sFileName, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
        sw = New System.IO.StreamWriter(fsOutput)

        Dim cellXList As ArrayList
        Dim cellYList As ArrayList

        cellXList = New ArrayList
        cellYList = New ArrayList

        pCursor = ipFClass.Search(Nothing, False)
        Dim featureCount As Long = ipFClass.FeatureCount(Nothing)
        messages.AddMessage("Sorting cells..")

        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        pFeature = pCursor.NextFeature()

        ' The hashtables remove duplicate indexes while the lists keep them for sorting. Values
        ' are converted with CLng, so non-integer indexes are rounded, and features with
        ' non-numeric values are left out of the grid extent.
        Dim cellXHash As New Hashtable
        Dim cellYHash As New Hashtable
        Dim i As Long = 0

        'create indexes for each field value & put the array into list: cellXList, cellYList
        Dim cellXValue As Object
        Dim cellYValue As Object
        Do While Not pFeature Is Nothing

          ' A cancel returns at once; Finally still closes the writer, which leaves an empty
          ' output file at this stage.
          If Not trackcancel Is Nothing Then
            If trackcancel.Continue = False Then
              exMessage = "Operation cancelled by the user!"
              GenerateASCIIGridWk = exMessage
              Exit Function
            End If
          End If

          i = i + 1
          cellXValue = pFeature.Value(fldCELLX)
          cellYValue = pFeature.Value(fldCELLY)

          If IsNumeric(cellXValue) Then
            If cellXHash.ContainsKey(CLng(cellXValue)) = False Then
              cellXList.Add(CLng(cellXValue))
              cellXHash.Add(CLng(cellXValue), cellXValue)
            End If
          End If

          If IsNumeric(cellYValue) Then
            If cellYHash.ContainsKey(CLng(cellYValue)) = False Then
              cellYList.Add(CLng(cellYValue))
              cellYHash.Add(CLng(cellYValue), cellYValue)
            End If
          End If

          If i = 1 Then
            area = pFeature.Value(areaIndex)
          End If

          pFeature = pCursor.NextFeature

        Loop


        ' Ascending order makes index 0 the smallest cell and makes list positions the column and
        ' row order of the grid. For CELL_X values 12, 10, 11 the list becomes 10, 11, 12, ncols
        ' is 3 and the first column is 10.
        cellXList.Sort()
        cellYList.Sort()

        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        pCursor = Nothing

        'cell size
        Dim sCellSize As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GridCellProcess", "CellSize", "")
        If IsNumeric(sCellSize) Then
          cellSize = CType(sCellSize, Double)
        End If

        If cellSize = 0 Then
          exMessage = "Please specify the cell size of the Modclark grid in the XML and try again"
          GenerateASCIIGridWk = exMessage
          Exit Function
        End If

        'Get smallest cellID in index list
        Dim smallestCellX As Double
        Dim smallestCellY As Double

        ' The lower-left corner is the smallest index times the cell size: with a smallest CELL_X
        ' of 10 and a cell size of 2000, xllcorner is 20000. An empty list throws here, and the
        ' Catch returns the exception text.
        smallestCellX = cellXList(0) * cellSize
        smallestCellY = cellYList(0) * cellSize

        'write header info in textfile
        sw.WriteLine("ncols         " & CStr(cellXList.Count))
        sw.WriteLine("nrows         " & CStr(cellYList.Count))
        sw.WriteLine("xllcorner     " & CStr(smallestCellX))
        sw.WriteLine("yllcorner     " & CStr(smallestCellY))
        sw.WriteLine("cellsize      " & CStr(cellSize))
        sw.WriteLine("NODATA_value  -9999")

        'do the loop for ascendant index
        'loop different cellY first, then loop different cellX, write the table like left up corder is the
        'north-west coordinator, left bottomer is the south-west coordinator
        If Not trackcancel Is Nothing Then
          ' Progress advances one step per output row.
          Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor = trackcancel
          pStepProgressor.MinRange = 0
          pStepProgressor.MaxRange = cellYList.Count
          pStepProgressor.StepValue = 1
          pStepProgressor.Message = "Creating ASCII grid.."
          pStepProgressor.Position = 0
          pStepProgressor.Show()
        End If

        messages.AddMessage("Creating ASCII grid..")
        Dim k As Long
        ' Rows run from the largest CELL_Y to the smallest, so the first data line is the northern
        ' row; columns run west to east in ascending CELL_X.
        For k = cellYList.Count - 1 To 0 Step -1
          ' Each value is appended with a leading space, so every row starts with one space.
          Dim strValue As String = ""

          For i = 0 To cellXList.Count - 1

            If Not trackcancel Is Nothing Then
              If trackcancel.Continue = False Then
                exMessage = "Operation cancelled by the user!"
                GenerateASCIIGridWk = exMessage
                Exit Function
              End If
            End If

            cellXValue = cellXList(i)
            cellYValue = cellYList(k)

            'Searcing
            Dim pQueryFilter As IQueryFilter
            pQueryFilter = New QueryFilterClass
            ' The indexes come from Long values, so they appear unquoted in the filter. One query
            ' runs per grid cell, which is ncols times nrows queries in all.
            pQueryFilter.WhereClause = pParamLayer.Fields.GetApFieldByTagName("CELL_X").Name & " = " & cellXValue & _
                  " AND " & pParamLayer.Fields.GetApFieldByTagName("CELL_Y").Name & " = " & cellYValue

            pCursor = ipFClass.Search(pQueryFilter, False)
            pFeature = pCursor.NextFeature

            'Overlay the grid cell processing polygon layer and grid cell intersect layer,
            'the layer's cellxy can not match the gridcellintersce's cellxy unless it is a grid cell with linked filter
            Dim areaTemp As Double = 0.0
            Dim globalPolySum As Double = 0.0
            Dim pGeo As ESRI.ArcGIS.Geometry.IArea

            ' Several intersect pieces can share one cell; each piece with a numeric user value
            ' adds its shape area and its value times area. Example: pieces with value 3 over area
            ' 100 and value 5 over area 300 give (300 + 1500) / 400 = 4.5.
            Do While Not pFeature Is Nothing
              Dim value As Object = pFeature.Value(fieldUserValue)
              If IsNumeric(value) Then
                pGeo = CType(pFeature.ShapeCopy, ESRI.ArcGIS.Geometry.IArea)
                areaTemp = areaTemp + pGeo.Area
                globalPolySum = globalPolySum + value * pGeo.Area
              End If
              pFeature = pCursor.NextFeature
            Loop

            Dim GlobalAvg As Double
            ' A cell with no matching feature, or with only non-numeric values, gets -9999.
            If areaTemp = 0 Then
              GlobalAvg = -9999
            Else
              GlobalAvg = globalPolySum / areaTemp
            End If

            strValue = strValue & " " & CStr(GlobalAvg)

            ' Each per-cell cursor is released before the next query, so only one is open at a
            ' time.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing

          Next

          sw.WriteLine(strValue)
          If Not trackcancel Is Nothing Then
            Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor = trackcancel
            pStepProgressor.Step()
          End If

        Next

        ' Progress is hidden only on normal completion; the early returns skip this step.
        If Not trackcancel Is Nothing Then
          Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor = trackcancel
          pStepProgressor.Hide()
        End If

        If Not pCursor Is Nothing Then
          System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
          pCursor = Nothing
        End If

        GenerateASCIIGridWk = "Generating ASCII grid completed successfully!"

      Catch ex As Exception

        exMessage = ex.ToString
        GenerateASCIIGridWk = exMessage

      Finally

        ' Runs on success, cancel and error alike, so whatever rows were already written are
        ' flushed to disk.
        If Not sw Is Nothing Then
          sw.Flush()
          sw.Close()
          sw = Nothing
        End If

        If Not fsOutput Is Nothing Then
          fsOutput.Close()
          fsOutput = Nothing
        End If

        If Not pCursor Is Nothing Then
          System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
          pCursor = Nothing
        End If
      End Try
    End Function

  End Class
End Namespace
