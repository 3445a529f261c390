' Implements a geoprocessing tool that computes an area-weighted curve number for each soil and
' land-use polygon, then converts the polygons into a curve number grid. ParameterInfo declares
' four parameters in a fixed order: the HydroDEM raster, the soil/land-use polygons, the CN lookup
' table and the output grid. It records their positions in index fields that Validate,
' UpdateParameters and Execute read back. Execute maps each parameter value to a configured layer
' tag, resolves these into layers through the program manager, and passes them to
' GenerateCNGridWk. That method builds a land-use lookup from the table, writes CN into each
' selected polygon inside edit sessions, and rasterizes the polygons into a GRID dataset named by
' the output layer.
Imports System.Runtime.InteropServices
Imports System.IO
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry.esriGeometryType
Imports ESRI.ArcGIS.Geodatabase.esriFieldType
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Editor

Namespace HECGeoHMS9
Public Class GPGenerateCNGrid
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New GeoProcessorClass()
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, UpdateParameters and Execute all use it to unpack
    ''' and pack parameter values, so ParameterInfo must have run on this instance first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate, then replaced by the live values each time
    ''' UpdateParameters runs.
    ''' </summary>
    Private m_parameters As IArray 'Array of Parameters
    Private m_metaDataFile As String = "GenerateCNGrid_geohms.xml"
    Private m_helpContextID As Long = 60030018
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager is already open in the map; in the standalone branch it
    ''' keeps its previous value, which is Nothing on a fresh instance, and is passed that way to
    ''' GetApLayer.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Comes either from the manager already attached to the map or from a new one loaded from
    ''' HECGeoHMS.xml; ParameterInfo and Execute each resolve it again.
    ''' </summary>
    Private m_apProgMgr As ApProgWorkMgr
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions in the array built by ParameterInfo: 0 HydroDEM, 1 soil polygons, 2 lookup table,
    ''' 3 output grid. Every paramvalues.Element call depends on this order staying in step with the
    ''' Add calls.
    ''' </summary>
    Private m_hydrodemIndex As Integer
    Private m_cnLookupIndex As Integer
    Private m_soilLUPolyIndex As Integer
    Private m_cnGridIndex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "GenerateCNGrid"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Generate CN Grid"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The function name is looked up through the factory with the same string that Name
            ' returns, so both must be changed together.
            Dim factoryIn As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return factoryIn.GetFunctionName("GenerateCNGrid")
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
        Return True 'can add license strategy here if wish to have licensing
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ' Dialog object is not used in ArcGIS Desktop. In ArcGIS Pro and ArcGIS Server the dialog object is 
    ' used instead of the parameter object in ParameterInfo. Note that the dialog must be a ManagedType object.
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    'the various parameters
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Created here because ParameterInfo is the first member Validate reaches, and the
                ' later members use this object without checking it for Nothing.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass()

                ' Without a map-hosted manager the configuration is read from the XML in the
                ' application folder, and LoadXml supplies the node name. Otherwise the fixed node
                ' "GeoHMSConfig" is used, and the project name is taken from the active map.
                If ApConfigGP.ApProgMgrInMap Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgrClass
                    m_ahdName = ApConfig.appPath + "HECGeoHMS.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_apProgMgr = ApConfigGP.ApProgMgrInMap
                    m_configNodeName = "GeoHMSConfig"
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
                End If


                ' Required input Raster (Hydrodem Grid Layer)
                Dim paramArr As IArray = New ArrayClass
                Dim inPara As IGPParameterEdit3 = New GPParameterClass
                Dim outPara As IGPParameterEdit3 = New GPParameterClass
                Dim strShortName As String
                Dim layer As ApLayer

                ' Each input parameter is built from the configured layer for its tag with an
                ' empty first argument; only the output parameter below is given strShortName.
                layer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", strShortName, True)
                inPara = ApConfigGP.GetGPParameterFromApLayer("", layer, "in_hydrodem_rasters", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(inPara)
                m_hydrodemIndex = 0

                layer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPoly", strShortName, True)
                inPara = ApConfigGP.GetGPParameterFromApLayer("", layer, "in_soilLUpoly_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                 esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(inPara)
                m_soilLUPolyIndex = 1

                layer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CNLookUp", strShortName, True)
                inPara = ApConfigGP.GetGPParameterFromApLayer("", layer, "in_cnlookup_table", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                 esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(inPara)
                m_cnLookupIndex = 2

                'the output curve number grid
                layer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CNGrid", strShortName, True)
                outPara = ApConfigGP.GetGPParameterFromApLayer(strShortName, layer, "out_cn_raster" _
                        , esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(outPara)
                m_cnGridIndex = 3
                ' Assigning to the property name sets the result; if any step throws, the error is
                ' logged and the property returns Nothing.
                ParameterInfo = paramArr
            Catch ex As System.Exception
                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            Finally
                ' Forces a collection and waits for finalizers so runtime wrappers around the COM
                ' objects created above are let go before returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
    ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try

            ' Validate can be called before ParameterInfo has been read on this instance, so the
            ' parameter definitions are fetched on demand.
            If (m_parameters Is Nothing) Then m_parameters = ParameterInfo
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            ' Runs after UpdateParameters, so the internal checks see the field lists and output
            ' properties that it has just written into the values.
            Dim intermessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, intermessages)

            Return intermessages
        Catch ex As System.Exception
            ' On an exception the error is logged and the function falls through, returning
            ' Nothing instead of a message set.
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try

    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues
            Dim configApLayer As ApLayer
            Dim layers As ApLayers = New ApLayersClass
            ' A template soil layer that asks for a CN field, created if missing; it is used to
            ' push that field requirement into the soil parameter's field list.
            Dim soilsClipApLayer As ApLayer = layers.Create("SoilLUPoly", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, _
                                             Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", 1)

            Dim field As ApField
            Dim fields As ApFields = soilsClipApLayer.Fields
            field = fields.Create("CN", ApFieldMustExist.apFieldCreateIfMissing, esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)


            layers.Add(soilsClipApLayer, soilsClipApLayer.TagName)
            Dim soilsGPParameter As IGPParameter = paramvalues.Element(m_soilLUPolyIndex)
            Dim inputSoils As IGPValue = m_gpUtilities.UnpackGPValue(soilsGPParameter)
            ' Field information is only updated once a soil layer has been chosen; an empty value
            ' leaves the parameter as it is.
            If Not inputSoils.IsEmpty Then
                configApLayer = ApConfigGPHMS.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, soilsClipApLayer.TagName, "", True)
                ApConfigGP.UpdateGPParameterWithFields(soilsGPParameter, soilsClipApLayer, configApLayer)
            End If

            Dim hydroDEMParameter As IGPParameter = paramvalues.Element(m_hydrodemIndex)
            Dim hydroDEMValue As IGPValue = m_gpUtilities.UnpackGPValue(hydroDEMParameter)
            ' When a HydroDEM raster is set, the output grid's properties are derived from it and
            ' packed back into the output parameter. As a result, the output follows the DEM each
            ' time validation runs with updateValues.
            If Not hydroDEMValue.IsEmpty Then
                hydroDEMValue = m_gpUtilities.UnpackGPValue(hydroDEMParameter)
                Dim curveNumberGP As IGPParameter = paramvalues.Element(m_cnGridIndex)
                Dim curveNumberOutput As IGPValue = m_gpUtilities.UnpackGPValue(curveNumberGP)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, hydroDEMValue, curveNumberOutput)
                m_gpUtilities.PackGPValue(curveNumberOutput, curveNumberGP)

            End If
        Catch ex As System.Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            Dim mes As IGPMessage
            ' The message set is cast to a single message and checked for an error, but both paths
            ' end without adding anything, so no messages are changed here.
            mes = CType(Messages, IGPMessage)
            If (mes.IsError) Then Exit Sub
        Catch ex As System.Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            ' Same resolution as in ParameterInfo, repeated so that execution uses the manager,
            ' node and project that are current when the tool runs.
            If ApConfigGP.ApProgMgrInMap Is Nothing Then
                m_apProgMgr = New ApProgWorkMgrClass
                m_ahdName = ApConfig.appPath + "HECGeoHMS.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                'overwrite m_apProgMgr,m_configNodeName,m_ahProjName with the current values
                m_apProgMgr = ApConfigGP.ApProgMgrInMap
                m_configNodeName = "GeoHMSConfig"
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(ApConfigGP.ApProgMgrInMap.pMxDoc, ApConfigGP.ApProgMgrInMap.pMap.Name, ApConfigGP.ApProgMgrInMap.pMap)
            End If


            Dim debug As Integer = m_apProgMgr.iProgDebug 'the debug value pass to the workingProcedure

            Dim layers As ApLayers = New ApLayersClass

            ' Maps each layer tag to the raw parameter value, while the layers collection declares
            ' which fields each layer must carry; both go to GetApLayersByGPValueCollection
            ' together.
            Dim aplayer2Param As Hashtable = New Hashtable()
            'first get paramters into hashtable and then update the old paramter and add new parameters
            Dim layer As ApLayer = layers.Create("HydroDEM", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, _
                Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)

            layers.Add(layer, layer.TagName)
            Dim gpPara As IGPParameter
            Dim gpValue As IGPValue
            gpPara = paramvalues.Element(m_hydrodemIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpPara)
            aplayer2Param.Add(layer.TagName, gpValue)


            layer = layers.Create("SoilLUPoly", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, _
                                                         Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", 1)

            Dim field As ApField
            Dim fields As ApFields = layer.Fields
            ' LANDUSE and PCTA to PCTD must already exist on the soil layer, whereas CN may be
            ' added. The later loop reads the first five fields and writes the last.
            field = fields.Create("LANDUSE", ApFieldMustExist.apFieldMustExist, esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)


            field = fields.Create("PCTA", ApFieldMustExist.apFieldMustExist, esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("PCTB", ApFieldMustExist.apFieldMustExist, esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("PCTC", ApFieldMustExist.apFieldMustExist, esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("PCTD", ApFieldMustExist.apFieldMustExist, esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("CN", ApFieldMustExist.apFieldCreateIfMissing, esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)


            layers.Add(layer, layer.TagName)
            gpPara = paramvalues.Element(m_soilLUPolyIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpPara)
            aplayer2Param.Add(layer.TagName, gpValue)


            layer = layers.Create("CNLookUp", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, _
                                            Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)


            fields = layer.Fields
            ' The lookup table must provide one curve number column per hydrologic soil group (A
            ' to D) and the LUVALUE key that is matched against LANDUSE.
            field = fields.Create("A", ApFieldMustExist.apFieldMustExist, esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("B", ApFieldMustExist.apFieldMustExist, esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("C", ApFieldMustExist.apFieldMustExist, esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("D", ApFieldMustExist.apFieldMustExist, esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("LUVALUE", ApFieldMustExist.apFieldMustExist, esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)


            layers.Add(layer, layer.TagName)
            gpPara = paramvalues.Element(m_cnLookupIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpPara)
            aplayer2Param.Add(layer.TagName, gpValue)

            layer = layers.Create("CNGrid", False, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, _
            Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, _
                False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)

            layers.Add(layer, layer.TagName)
            gpPara = paramvalues.Element(m_cnGridIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpPara)
            aplayer2Param.Add(layer.TagName, gpValue)

            Dim strMessage As String
            ' Resolves the tag-to-value pairs into opened layers; any text in strMessage means
            ' resolution failed, and the tool stops with that error before touching data.
            Dim apLayers2 As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, layers, aplayer2Param, _
                                                                  strMessage)
            If strMessage <> "" Then
                message.AddError(2, strMessage)
                Return
            End If

            ' The success text returned by GenerateCNGridWk is discarded. Failure is signalled
            ' only through strMessage, which is set on cancel or exception, so a cancel is also
            ' reported as an error.
            GenerateCNGridWk(apLayers2, m_apProgMgr.iProgDebug, trackcancel, message, strMessage)
            If strMessage <> "" Then
                message.AddError(2, strMessage)
                Return
            End If


            If m_gpUtilities.CanAddToMap AndAlso Not gpValue.IsEmpty Then
                layer = apLayers2.GetApLayerByTagName("CNGrid")
                gpValue = m_gpUtilities.CreateParameterValue(layer.TargetLocation & "\" & layer.Name, New GPRasterLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(gpValue, gpPara)
                m_gpUtilities.AddToMap(gpValue, layer.Name, False, Nothing)
                gpPara.Value.SetAsText(layer.TargetLocation & "\" & layer.Name)
            End If
        Catch ex As System.Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            ' Besides logging, the full exception text is returned to the tool's messages, so a
            ' failure during setup or computation shows up as a tool error.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Does the actual work for Execute. It returns a status string and also copies failure text
    ''' into exMessage, which is how Execute detects cancellation or an exception. Polygons get CN
    ''' before rasterization, so the grid reflects the values stored in this run.
    ''' </summary>
    Public Function GenerateCNGridWk(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, _
                                               ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim pFeatCursor As IFeatureCursor
        ' Its own GPUtilities instance owns the edit sessions opened and closed below, separate
        ' from the tool's m_gpUtilities.
        Dim gpUtilities As IGPUtilities2 = New GPUtilitiesClass
        Dim stepProgressor As IStepProgressor
        Dim counter As Long
        Dim pCursor As ICursor
        Try

            'Prepare CN lookup table
            Dim soilApLayer As ApLayer = apLayers.GetApLayerByTagName("SoilLUPoly")
            Dim soilFeatureLayer As IFeatureLayer = soilApLayer.pLayer
            Dim pFeatureClass1 = soilFeatureLayer.FeatureClass
            ' Resolves the configured field tags to column positions in the actual feature class;
            ' the .index reads below rely on this having run first, as does UpdateFieldsIndex2 for
            ' the table.
            soilApLayer.Fields.UpdateFieldsIndex(pFeatureClass1)

            Dim apLayer2 = apLayers.GetApLayerByTagName("CNLookUp")
            Dim lookUpTable As ITable = apLayer2.pTable
            apLayer2.Fields.UpdateFieldsIndex2(lookUpTable)

            Dim apLayer3 = apLayers.GetApLayerByTagName("HydroDEM")
            Dim hydroGridLayer As IRasterLayer = apLayer3.pLayer
            ' The HydroDEM raster is used only to build the raster analysis environment before
            ' conversion.
            Dim hydroGrid1 As IGeoDataset = hydroGridLayer.Raster

            Dim apLayer1 = apLayers.GetApLayerByTagName("CNGrid")

            Dim PCTA_index As Long = soilApLayer.Fields.GetApFieldByTagName("PCTA").index
            Dim PCTB_index As Long = soilApLayer.Fields.GetApFieldByTagName("PCTB").index
            Dim PCTC_index As Long = soilApLayer.Fields.GetApFieldByTagName("PCTC").index
            Dim PCTD_index As Long = soilApLayer.Fields.GetApFieldByTagName("PCTD").index

            Dim landUse_index As Long = soilApLayer.Fields.GetApFieldByTagName("LANDUSE").index
            Dim cn_index As Long = soilApLayer.Fields.GetApFieldByTagName("CN").index

            Dim lu_index As Long = apLayer2.Fields.GetApFieldByTagName("LUVALUE").index


            Dim A_index As Long = apLayer2.Fields.GetApFieldByTagName("A").index
            Dim B_index As Long = apLayer2.Fields.GetApFieldByTagName("B").index
            Dim C_index As Long = apLayer2.Fields.GetApFieldByTagName("C").index
            Dim D_index As Long = apLayer2.Fields.GetApFieldByTagName("D").index
            Dim pCurRow As IRow
            ' Keys are LUVALUE strings; each entry is a Hashtable holding the raw A to D column
            ' values of that row.
            Dim lookupInfo As Hashtable = New Hashtable

            pCursor = lookUpTable.Search(Nothing, False)
            pCurRow = pCursor.NextRow
            While Not pCurRow Is Nothing
                Dim cnNumbers As Hashtable = New Hashtable
                cnNumbers.Add("A", pCurRow.Value(A_index))
                cnNumbers.Add("B", pCurRow.Value(B_index))
                cnNumbers.Add("C", pCurRow.Value(C_index))
                cnNumbers.Add("D", pCurRow.Value(D_index))
                Dim obj1 = pCurRow.Value(lu_index)
                ' Rows with a null LUVALUE are skipped. A repeated LUVALUE makes Hashtable.Add
                ' throw, which ends the run in the outer catch.
                If (Not IsDBNull(obj1)) Then
                    Dim lu_value As String
                    lu_value = obj1
                    lookupInfo.Add(lu_value, cnNumbers)
                End If


                pCurRow = pCursor.NextRow
            End While
            ' Released right away and set to Nothing so the Finally block does not release the
            ' same cursor a second time.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)

            pCursor = Nothing

            'Select CN feature layer 
            Dim pFeatureSelection As IFeatureSelection
            pFeatureSelection = soilFeatureLayer
            Dim pSelSet As ISelectionSet = pFeatureSelection.SelectionSet
            Dim selectedCount As Long = pSelSet.Count
            ' With no features selected in the soil layer, every feature of the class is selected,
            ' so the tool works on either the user's selection or the whole layer.
            If (selectedCount = 0) Then
                pSelSet = pFeatureClass1.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
            End If
            ' Counted again because pSelSet may now be the full-class set; this count becomes the
            ' progressor range.
            selectedCount = pSelSet.Count

            pSelSet.Search(Nothing, False, pFeatCursor)
            'Compute Curve Numbers
            gpUtilities.SetupEditSession(pFeatureClass1)
            If Not trackcancel Is Nothing Then
                ' The cancel tracker is used as a step progressor whose range runs from 0 to the
                ' number of selected features, one step per feature.
                stepProgressor = trackcancel
                stepProgressor.MinRange = 0
                stepProgressor.MaxRange = selectedCount
                stepProgressor.StepValue = 1
                stepProgressor.Message = "Computing  curve number.."
                stepProgressor.Position = 0
                stepProgressor.Show()
            End If

            Dim pCNFeature As IFeature
            Dim CnNumber As Double
            Dim landUseIndex As String
            Dim A As Double
            Dim B As Double
            Dim C As Double
            Dim D As Double
            Dim totalPCT As Double
            Dim pctA As Double
            Dim pctB As Double
            Dim pctC As Double
            Dim pctD As Double
            messages.AddMessage("Computing  curve number..")
            pCNFeature = pFeatCursor.NextFeature
            While Not pCNFeature Is Nothing
                If Not trackcancel Is Nothing Then
                    ' On cancel the progressor is hidden and the edit session is closed with True,
                    ' unlike the normal path which passes False; the message is returned and also
                    ' placed in exMessage for Execute.
                    If trackcancel.Continue = False Then

                        If Not stepProgressor Is Nothing Then
                            stepProgressor.Hide()
                        End If
                        gpUtilities.CleanupEditSession(True)
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If


                Dim obj1 = pCNFeature.Value(landUse_index)
                ' Features with a null LANDUSE, or a land use absent from the lookup, keep their
                ' existing CN value.
                If Not IsDBNull(obj1) Then
                    landUseIndex = obj1

                    If lookupInfo.ContainsKey(landUseIndex) Then
                        Dim cnNumbers As Hashtable = lookupInfo(landUseIndex)
                        ' Assigning the stored objects to Double converts them implicitly; a value
                        ' that cannot be converted, such as a null in the lookup or a PCT field,
                        ' throws and ends the run in the catch block.
                        A = cnNumbers("A")
                        B = cnNumbers("B")
                        C = cnNumbers("C")
                        D = cnNumbers("D")
                        pctA = pCNFeature.Value(PCTA_index)
                        pctB = pCNFeature.Value(PCTB_index)
                        pctC = pCNFeature.Value(PCTC_index)
                        pctD = pCNFeature.Value(PCTD_index)
                        'retrieve pctA-D and lu value from CA Tables given the landuse grid value

                        totalPCT = pctA + pctB + pctC + pctD


                        ' For example, pctA 50, pctB 30, pctC 20, pctD 0 with A 39, B 61, C 74, D
                        ' 80 gives (1950 + 1830 + 1480 + 0) / 100 = 52.6. Because the sum is
                        ' divided by totalPCT, fractions such as 0.5, 0.3, 0.2 give the same
                        ' result.
                        CnNumber = (pctA * A + pctB * B + pctC * C + pctD * D) / totalPCT


                        'calculate CN Number and assign to feature
                        If totalPCT <> 0 Then
                            pCNFeature.Value(cn_index) = CnNumber
                            pCNFeature.Store()
                        End If
                    End If
                End If
                counter += 1
                ' Every 5000 processed features, stored or not, the session is closed with False
                ' and reopened, so edits are grouped into sessions of at most 5000 features.
                If counter = 5000 Then
                    gpUtilities.CleanupEditSession(False)
                    gpUtilities.SetupEditSession(pFeatureClass1)
                    counter = 0
                End If

                If Not stepProgressor Is Nothing Then
                    stepProgressor.Step()
                End If

                pCNFeature = pFeatCursor.NextFeature
            End While
            If Not stepProgressor Is Nothing Then
                stepProgressor.Hide()
            End If
            'Done.
            gpUtilities.CleanupEditSession(False)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
            pFeatCursor = Nothing


            Dim rasterConversion As IConversionOp
            Dim descriptor As IFeatureClassDescriptor

            ' Builds a raster analysis environment from the HydroDEM dataset; failure text, if
            ' any, goes into exMessage.
            Dim demEnv As IRasterAnalysisEnvironment = RasterHelper.SetNewDefaultEnvironment(hydroGrid1, exMessage)
            Dim pUtils As ApUtilsGen = New ApUtilsGen
            ' The output workspace is TargetLocation joined with TargetDatasets, and the grid
            ' itself is named by the output layer's Name.
            Dim outDir As String = apLayer1.TargetLocation & "\" & apLayer1.TargetDatasets
            Dim outws As IWorkspace = pUtils.OpenRasterWorkspace(outDir)
            Dim pDataset As IDataset
            pDataset = gpUtilities.OpenDatasetFromLocation(System.IO.Path.Combine(outws.PathName, apLayer1.Name))
            ' An existing dataset with the output name is deleted first, if it allows deletion, so
            ' the conversion can write a new grid under the same name.
            If Not pDataset Is Nothing Then
                If pDataset.CanDelete Then
                    pDataset.Delete()
                End If
            End If
            rasterConversion = New RasterConversionOpClass()
            descriptor = New FeatureClassDescriptorClass()
            ' The descriptor converts only the features in pSelSet and takes cell values from the
            ' actual CN field name, which may differ from the "CN" tag.
            descriptor.CreateFromSelectionSet(pSelSet, Nothing, soilApLayer.Fields.GetApFieldByTagName("CN").Name)
            ' Writes the polygons as an Esri GRID raster into the output workspace; the returned
            ' dataset is not used further, and success is reported through the return text alone.
            Dim outputRasterDataset As IRasterDataset = rasterConversion.ToRasterDataset(descriptor, "GRID", outws, _
                                                       apLayer1.Name)
            Return "Generating curve number completed successfully!"

        Catch ex As Exception
            ' Any failure closes the open edit session with True, as on cancel, and passes the
            ' exception text to Execute through exMessage.
            gpUtilities.CleanupEditSession(True)

            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Releases whichever cursors are still held when the method leaves early through
            ' cancel or an exception; on the normal path both are already Nothing.
            If (Not pFeatCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function


#Region "Interface methods for IGPFunction"

    ''' <summary>
    ''' The members in this region implement the older IGPFunction interface by forwarding each call
    ''' to the matching IGPFunction2 member, so both interfaces behave the same.
    ''' </summary>
    Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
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

    Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                 ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
                 Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Return FullName
        End Get
    End Property

    ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return HelpContext
        End Get
    End Property

    ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return HelpFile
        End Get
    End Property

    Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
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

    Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
                                   ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region
End Class
End Namespace
