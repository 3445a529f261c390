Option Strict Off
Imports System.IO
Imports System.Xml
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9
Imports ApUniqueIDMgrExt

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Utility

Namespace HECGeoHMS9

Partial Public Class ApConfigGP
    Inherits ApConfig


#Region "Update Methods"

    ''' <summary>
    ''' Update the input ap layer from a IGPValue. It will update all the related fields.
    ''' </summary>
    ''' <param name="mapElementName">Name of map element of which set the prjLocation</param>
    ''' <param name="gpValue">Input IGPValue. It should be a file directory</param>
    ''' <param name="aplayer">Input ApLayer</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -path: "C:\Arc_Hydro_and_Geodatabase\2D_Model\HDF_Data\subsurface.gdb"
    ''' -name: "dem_lay"
    ''' -type: "Raster Layer"
    Public Shared Function UpdateInputApLayerWithData( _
                ByRef apProgMgr As ApProgWorkMgr, _
                ByVal configNodeName As String, _
                ByVal mapElementName As String, _
                ByVal gpValue As IGPValue, _
                ByRef aplayer As ApLayer, _
                ByRef exMessage As String) As Boolean
        ' Each Dim starts as Nothing, and the Finally block relies on that: it releases only what
        ' a branch actually assigned, so a COM object that was never reached is never released.
        Dim pFeatLyr As IFeatureLayer
        Dim pFClass As IFeatureClass
        Dim pTable As ITable
        Dim pWorkspace As IWorkspace
        Dim sErrMsg As String

        Dim oldApLayerInCfg As ApLayer
        Dim oldField As ApField
        Dim newField As ApField
        Dim gpFields As ApFields
        Dim pDataset As IDataset
        Dim sName As String
        Dim sPath As String
        Dim pFDSet As IFeatureDataset
        Dim sFDession As String
        Dim pFSlect As IFeatureSelection
        Dim pUtil As IGPUtilities2
        Dim pQueryF As IQueryFilter
        Dim sFDName As String
        Dim pRaster As IRasterDataset
        Dim pRasterLayer As IRasterLayer

        Try
            ' An input left blank, either Nothing or empty, counts as success, and the ApLayer and
            ' the configuration stay as they were.
            If gpValue Is Nothing Then Return True
            If gpValue.IsEmpty Then Return True

            pUtil = New GPUtilities

            ' The configuration's own copy of the layer, found by the same TagName, is the
            ' reference for field names and domains below. If it is missing, the reason is added
            ' to exMessage and the function returns False before any data is opened.
            oldApLayerInCfg = ApConfigGP.GetApLayer(apProgMgr, configNodeName, mapElementName, aplayer.TagName, "", True)
            If oldApLayerInCfg Is Nothing Then
                exMessage = exMessage & "Input layer not correctly set. Make sure you Arc Hydro environment is correctly set."
                Return False
            End If

            ' Or evaluates both TypeOf tests. A layer value and a feature class data element share
            ' this branch, and the two cases differ only in how the class is decoded.
            If TypeOf gpValue Is IGPFeatureLayer Or TypeOf gpValue Is IDEFeatureClass Then
                ' If decoding the value as a layer throws, the exception is swallowed and pFeatLyr
                ' stays Nothing, so the fallback below runs instead.
                Try
                    pFeatLyr = pUtil.DecodeLayer(gpValue)
                    pFSlect = pFeatLyr
                    pFClass = pFeatLyr.FeatureClass
                Catch ex As Exception
                End Try
                If pFeatLyr Is Nothing Then
                    ' The fallback builds an empty layer named after the ApLayer and decodes the
                    ' class and query filter straight from the value through ByRef arguments. The
                    ' class is attached to this layer further down, once the configuration has
                    ' been updated.
                    pFeatLyr = New FeatureLayer
                    pFeatLyr.Name = aplayer.Name

                    pUtil.DecodeFeatureLayer(gpValue, pFClass, pQueryF)
                End If
                ' When no class could be decoded, the ApLayer is left untouched and the function
                ' still returns True.
                If Not pFClass Is Nothing Then
                    pDataset = pFClass
                    pWorkspace = pDataset.Workspace
                    ' The dataset name goes in as both name arguments. The workspace path is the
                    ' location. The feature dataset name, or "" for a standalone class, tells the
                    ' configuration where the class sits.
                    sFDName = pDataset.Name
                    sPath = pWorkspace.PathName
                    pFDSet = pFClass.FeatureDataset
                    If pFDSet Is Nothing Then
                        sFDession = ""
                    Else
                        sFDession = pFDSet.Name
                    End If

                    Call UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, _
                                       sFDName, sFDName, sPath, sFDession)
                    pFeatLyr.FeatureClass = pFClass

                    aplayer.pLayer = pFeatLyr

                    ' The configuration copy first takes the new location and name, so it
                    ' describes the chosen data before any missing field is added to it.
                    gpFields = aplayer.Fields
                    oldApLayerInCfg.TargetLocation = aplayer.TargetLocation
                    oldApLayerInCfg.Name = aplayer.Name
                    ' Only fields with a matching TagName in the configuration are checked. Fields
                    ' unknown to the configuration keep their current definition.
                    For Each newField In gpFields
                        oldField = oldApLayerInCfg.Fields.GetApFieldByTagName(newField.TagName)
                        If Not (oldField Is Nothing) Then
                            ' With MustExist 1 or 2, a missing column is only reported and
                            ' processing goes on. Field checks never make the function return
                            ' False, so callers must read exMessage as well as the result.
                            If newField.MustExist = 2 Or _
                               newField.MustExist = 1 Then
                                ' FindField returns -1 when no column has that name. The check
                                ' uses the configured name, not the GP side's name.
                                If pFClass.FindField(oldField.Name) = -1 Then
                                    exMessage &= vbCrLf & newField.Name & " does not exist for " & oldApLayerInCfg.TagName & "!"
                                End If
                            End If
                            ' With MustExist 3, a missing column is created. If creation fails,
                            ' its error text is appended and the loop continues with the next
                            ' field.
                            If newField.MustExist = 3 Then
                                If pFClass.FindField(oldField.Name) = -1 Then
                                    If Not AddFieldAO(pFClass, oldApLayerInCfg, oldField.TagName, sErrMsg) Then
                                        exMessage &= vbCrLf & sErrMsg
                                    End If
                                End If
                            End If
                            ' The configuration's definition overwrites the GP side's. For
                            ' example, a field tagged T whose configured name is ABC leaves this
                            ' loop named ABC, along with the configured alias, description and
                            ' domain.
                            newField.Alias = oldField.Alias
                            newField.Name = oldField.Name
                            newField.Desc = oldField.Desc
                            newField.DomainName = oldField.DomainName
                            newField.AdditionalParams = oldField.AdditionalParams
                        End If
                    Next
                End If

            ElseIf TypeOf gpValue Is IGPTableView Or TypeOf gpValue Is IDETable Then
                ' DecodeTableView fills pTable and pQueryF through its ByRef arguments. When the
                ' value is not a table view, pTable stays Nothing and the ApLayer is not changed.
                Call pUtil.DecodeTableView(gpValue, pTable, pQueryF)

                If Not (pTable Is Nothing) Then
                    pDataset = pTable
                    pWorkspace = pDataset.Workspace
                    sPath = pWorkspace.PathName
                    sName = pDataset.Name
                    ' This path calls both UpdateApLayer and UpdateApLayerAndNode with the same
                    ' name and path and an empty feature dataset. The feature class path calls
                    ' only the second one.
                    Call UpdateApLayer(apProgMgr, aplayer, sName, sName, sPath, "")
                    Call UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, sName, _
                            sName, sPath, "")

                    ' The table is stored on the ApLayer. The Finally block therefore keeps it
                    ' alive, because aplayer.pTable is the same object.
                    aplayer.pTable = pTable

                    gpFields = aplayer.Fields
                    oldApLayerInCfg.TargetLocation = aplayer.TargetLocation
                    oldApLayerInCfg.Name = aplayer.Name
                    For Each newField In gpFields
                        oldField = oldApLayerInCfg.Fields.GetApFieldByTagName(newField.TagName)
                        If Not (oldField Is Nothing) Then
                            If newField.MustExist = 2 Or _
                               newField.MustExist = 1 Then
                                ' This loop works like the feature class loop, except that missing
                                ' MustExist 3 columns are added through AddFieldGP.
                                If pTable.FindField(oldField.Name) = -1 Then
                                    exMessage &= vbCrLf & newField.Name & " does not exist for " & oldApLayerInCfg.TagName & "!"
                                End If
                            End If
                            If newField.MustExist = 3 Then
                                If pTable.FindField(oldField.Name) = -1 Then
                                    If Not AddFieldGP(oldApLayerInCfg, oldField.TagName, sErrMsg) Then
                                        exMessage &= vbCrLf & sErrMsg
                                    End If
                                End If
                            End If
                            newField.Alias = oldField.Alias
                            newField.Name = oldField.Name
                            newField.Desc = oldField.Desc
                            newField.DomainName = oldField.DomainName
                            newField.AdditionalParams = oldField.AdditionalParams
                        End If
                    Next
                End If

            End If

            ' This test is a separate If, not part of the ElseIf chain above. The raster check
            ' therefore runs after that chain no matter which branch ran, and it acts only on
            ' raster layers or raster dataset elements.
            If TypeOf gpValue Is IGPRasterLayer Or TypeOf gpValue Is IDERasterDataset Then
                Call pUtil.DecodeRasterLayer(gpValue, pRaster)
                If Not (pRaster Is Nothing) Then
                    pDataset = pRaster
                    sPath = pDataset.Workspace.PathName
                    sName = pDataset.Name
                    ' A new raster layer is built from the decoded dataset and stored as the
                    ' ApLayer's layer before the configuration is updated. Raster inputs get no
                    ' field checks.
                    pRasterLayer = New RasterLayer
                    pRasterLayer.CreateFromDataset(pRaster)
                    aplayer.pLayer = pRasterLayer

                    Call UpdateApLayer(apProgMgr, aplayer, sName, sName, sPath, "")
                    Call UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, sName, _
                            sName, sPath, "")
                End If
            End If

            ' True is returned even when exMessage has collected missing-field or add-field
            ' messages.
            Return True

        Catch ex As Exception
            ' The exception text replaces exMessage outright, so any warnings gathered earlier are
            ' lost.
            exMessage = ex.ToString
            Return False
        Finally
            ' The workspace is never stored in the ApLayer, so it is released every time it was
            ' obtained.
            If Not pWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
            ' A class or table handed on in the ApLayer stays in use by the caller.
            If Not pFClass Is Nothing AndAlso Not aplayer.pLayer Is pFeatLyr Then
                Marshal.ReleaseComObject(pFClass)
                pFClass = Nothing
            End If
            If Not pTable Is Nothing AndAlso Not aplayer.pTable Is pTable Then
                Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If
        End Try
    End Function


    ''' <summary>
    ''' Update the Ap Output config infor for one layer if it is not in GDB.
    ''' Only used for transferring shapefile def files!
    ''' Note: the output layer/FC in the GDB should not be updated!!
    ''' </summary>
    ''' <param name="apProgMgr"></param>
    ''' <param name="configNodeName"></param>
    ''' <param name="mapElementName"></param>
    ''' <param name="gpValue">Should be a file directory</param>
    ''' <param name="aplayer">ApLayer</param>
    ''' <param name="exMessage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateOutputApLayerWithData( _
                ByRef apProgMgr As ApProgWorkMgr, _
                ByVal configNodeName As String, _
                ByVal mapElementName As String, _
                ByVal gpValue As IGPValue, _
                ByRef aplayer As ApLayer, _
                ByRef exMessage As String) As Boolean
        ' Output counterpart of the input update. It records where the output goes, then opens or
        ' creates the target data and reconciles its fields with the configuration.
        Dim pFClass As IFeatureClass
        Dim pTable As ITable
        Dim pDataset As IDataset
        Dim sName As String
        Dim sPath As String
        Dim pFDSet As IFeatureDataset
        Dim sFDession As String
        Dim pUtil As IGPUtilities2
        Dim aplayerCfg As ApLayer
        Dim featLyr As IFeatureLayer
        Dim oldField As ApField
        Dim newField As ApField
        Dim gpFields As ApFields
        Dim sErrMsg As String
        Try
            ' An empty output value returns True without changes. A gpValue of Nothing throws
            ' here, and the catch returns False with the exception text.
            If Not gpValue.IsEmpty Then
                pUtil = New GPUtilities
                aplayerCfg = ApConfigGP.GetApLayer(apProgMgr, configNodeName, mapElementName, aplayer.TagName, "", True)
                ' -- if matched data type, we will not update the shape type, otherwise
                ' -- if a shapetpye exists in cfg, copy the cfg data to avoid shape type
                ' -- changing.
                aplayer.ShapeType = aplayerCfg.ShapeType
                ' Z and M flags are copied together with the shape type, so a class created below
                ' follows the configured geometry.
                aplayer.hasZ = aplayerCfg.hasZ
                aplayer.hasM = aplayerCfg.hasM


                If TypeOf gpValue Is IGPFeatureLayer Or TypeOf gpValue Is IDEFeatureClass Then
                    ' A backslash in the value's text marks a full catalog path. Any other text is
                    ' treated as a bare name placed in the configured vector location.
                    If gpValue.GetAsText.Contains("\") Then
                        Dim gpDataElement As IDataElement
                        ' The data element splits the full path into a location and a name. When
                        ' the location from GetPath opens as a feature dataset, that dataset's
                        ' name is recorded and the path becomes its workspace path.
                        gpDataElement = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPFeatureLayerType, "")
                        sPath = gpDataElement.GetPath
                        pDataset = pUtil.OpenDatasetFromLocation(gpDataElement.GetPath)

                        If TypeOf pDataset Is IFeatureDataset Then
                            pFDSet = pDataset
                            sFDession = pFDSet.Name
                            sPath = pDataset.Workspace.PathName 'from other database
                        End If
                        sName = gpDataElement.Name
                    Else
                        ' For example, a configured location C:\p\p.gdb with map element Layers
                        ' becomes C:\p\p.gdb\Layers. A location already ending in \Layers is kept
                        ' as is.
                        sPath = apProgMgr.GetVectorLocation(configNodeName, mapElementName)
                        If Not sPath.EndsWith("\" & mapElementName) Then sPath &= "\" & mapElementName
                        sName = gpValue.GetAsText
                    End If
                    Call UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, _
                                       sName, sName, sPath, sFDession)
                    ' When CanCreate is 1, only the configuration is updated. No data is opened or
                    ' created, and no fields are checked.
                    If aplayer.CanCreate = 1 Then Return True

                    ' The dataset is looked up at the location and name now held in the ApLayer.
                    ' Existing data is reused, and otherwise it is created from the ApLayer's
                    ' definition.
                    pDataset = pUtil.OpenDatasetFromLocation(aplayer.TargetLocation & "\" & aplayer.Name)
                    If Not pDataset Is Nothing Then
                        pFClass = pDataset
                    Else
                        If TypeOf gpValue Is IGPRasterCatalogLayer Or TypeOf gpValue Is IDERasterCatalog Then
                            pFClass = CreateRasterCatalogGP(aplayer, exMessage)
                        Else
                            pFClass = CreateFeatureClassGP(aplayer, exMessage)
                        End If
                    End If

                    ' The create helpers receive exMessage, so a False result here may carry their
                    ' reason.
                    If (pFClass Is Nothing) Then ' -- FC has not been created yet.
                        Return False
                    End If

                    ' The class is wrapped in a new layer named after the ApLayer. Because
                    ' aplayer.pLayer is that layer, the Finally block does not release the class.
                    featLyr = New FeatureLayer
                    featLyr.FeatureClass = pFClass
                    featLyr.Name = aplayer.Name

                    aplayer.pLayer = featLyr

                    gpFields = aplayer.Fields
                    aplayerCfg.TargetLocation = aplayer.TargetLocation
                    aplayerCfg.Name = aplayer.Name
                    ' Same reconciliation as the input path. Missing MustExist 3 columns are added
                    ' through AddFieldGP against the configuration copy.
                    For Each newField In gpFields
                        oldField = aplayerCfg.Fields.GetApFieldByTagName(newField.TagName)
                        If Not (oldField Is Nothing) Then
                            If newField.MustExist = 2 Or _
                               newField.MustExist = 1 Then
                                If pFClass.FindField(oldField.Name) = -1 Then
                                    exMessage &= vbCrLf & newField.Name & " does not exist for " & aplayerCfg.TagName & "!"
                                End If
                            End If
                            If newField.MustExist = 3 Then
                                If pFClass.FindField(oldField.Name) = -1 Then
                                    If Not AddFieldGP(aplayerCfg, oldField.TagName, sErrMsg) Then
                                        exMessage &= vbCrLf & sErrMsg
                                    End If
                                End If
                            End If
                            newField.Alias = oldField.Alias
                            newField.Name = oldField.Name
                            newField.Desc = oldField.Desc
                            newField.DomainName = oldField.DomainName
                            newField.AdditionalParams = oldField.AdditionalParams
                        End If
                    Next
                ElseIf TypeOf gpValue Is IGPTableView Or TypeOf gpValue Is IDETable Then
                    ' Tables follow the feature class pattern. A full path is split by a data
                    ' element typed as a table view, and a bare name uses the configured vector
                    ' location.
                    If gpValue.GetAsText.Contains("\") Then
                        Dim gpDataElement As IDataElement
                        gpDataElement = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPTableViewType, "")
                        sPath = gpDataElement.GetPath
                        sName = gpDataElement.Name
                    Else
                        sPath = apProgMgr.GetVectorLocation(configNodeName, mapElementName)
                        sName = gpValue.GetAsText

                        ' The last segment of the location is cut off. For example,
                        ' C:\p\p.gdb\Layers loses "Layers" plus its separator, 6 + 1 characters,
                        ' and becomes C:\p\p.gdb. Forward slashes are tried when the path has no
                        ' backslash.
                        Dim sArray As String()
                        sArray = sPath.Split("\"c)
                        If sArray.Length = 1 Then
                            sArray = sPath.Split("/"c)
                        End If
                        sPath = sPath.Substring(0, sPath.Length - (sArray(sArray.Length - 1).Length + 1))
                    End If

                    Call UpdateApLayer(apProgMgr, aplayer, sName, sName, sPath, "")
                    Call UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, sName, _
                            sName, sPath, "")
                    If aplayer.CanCreate = 1 Then Return True

                    ' Whether to open or create is decided by whether the GP value exists. Opening
                    ' uses the ApLayer's target location and name rather than the value's text.
                    If pUtil.Exists(gpValue) Then
                        pTable = pUtil.OpenTableFromString(aplayer.TargetLocation & "\" & aplayer.Name)
                    Else
                        pTable = CreateTableGP(aplayer, exMessage)
                    End If
                    ' Here too the create helper may have written its reason into exMessage.
                    If (pTable Is Nothing) Then ' -- Table has not been created yet.
                        Return False
                    End If

                    aplayer.pTable = pTable
                    gpFields = aplayer.Fields
                    aplayerCfg.TargetLocation = aplayer.TargetLocation
                    aplayerCfg.Name = aplayer.Name
                    For Each newField In gpFields
                        oldField = aplayerCfg.Fields.GetApFieldByTagName(newField.TagName)
                        If Not (oldField Is Nothing) Then
                            If newField.MustExist = 2 Or _
                               newField.MustExist = 1 Then
                                If pTable.FindField(oldField.Name) = -1 Then
                                    exMessage &= vbCrLf & newField.Name & " does not exist for " & aplayerCfg.TagName & "!"
                                End If
                            End If
                            If newField.MustExist = 3 Then
                                If pTable.FindField(oldField.Name) = -1 Then
                                    If Not AddFieldGP(aplayerCfg, oldField.TagName, sErrMsg) Then
                                        exMessage &= vbCrLf & sErrMsg
                                    End If
                                End If
                            End If
                            newField.Alias = oldField.Alias
                            newField.Name = oldField.Name
                            newField.Desc = oldField.Desc
                            newField.DomainName = oldField.DomainName
                            newField.AdditionalParams = oldField.AdditionalParams
                        End If
                    Next
                End If
                ' Raster outputs only get their location and name recorded in the configuration.
                ' No raster is opened or created and no layer is attached to the ApLayer.
                If TypeOf gpValue Is IGPRasterLayer Or TypeOf gpValue Is IDERasterDataset Then
                    If gpValue.GetAsText.Contains("\") Then
                        Dim gpDataElement As IDataElement
                        gpDataElement = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPRasterLayerType, "")
                        sPath = gpDataElement.GetPath
                        sName = gpDataElement.Name
                    Else
                        ' The raster location follows the same rule as vectors: the map element
                        ' name is appended unless the path already ends with it.
                        sPath = apProgMgr.GetRasterLocation(configNodeName, mapElementName)
                        If Not sPath.EndsWith("\" & mapElementName) Then sPath &= "\" & mapElementName
                        sName = gpValue.GetAsText
                    End If

                    Call UpdateApLayer(apProgMgr, aplayer, sName, sName, sPath, "")
                    Call UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, sName, _
                            sName, sPath, "")

                End If
            End If
            ' True covers every non-empty value, including types that matched no branch.
            Return True
        Catch ex As Exception
            ' As in the input path, the exception text replaces anything already in exMessage.
            exMessage = ex.ToString
            Return False
        Finally
            ' A class or table handed on in the ApLayer stays in use by the caller.
            If Not pTable Is Nothing AndAlso Not aplayer.pTable Is pTable Then
                Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If
            If Not pFClass Is Nothing AndAlso Not aplayer.pLayer Is featLyr Then
                Marshal.ReleaseComObject(pFClass)
                pFClass = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets one attribute on an MSXML node. An existing attribute has its text overwritten, and a
    ''' missing one is created. A node of Nothing returns False. Any exception ends in the empty
    ''' catch, and the function then returns the default False.
    ''' </summary>
    Public Shared Function UpdateAttribute(ByRef xmlNode As MSXML2.IXMLDOMNode, _
            ByVal name As String, ByVal value As String) As Boolean
        Try
            If xmlNode Is Nothing Then Return False
            Dim xmlAttri As MSXML2.IXMLDOMNode = xmlNode.attributes.getNamedItem(name)
            If xmlAttri Is Nothing Then
                ' Only elements accept setAttribute, so the cast is needed to create an attribute
                ' that is not yet there.
                CType(xmlNode, MSXML2.IXMLDOMElement).setAttribute(name, value)
            Else
                xmlAttri.text = value
            End If
            Return True
        Catch ex As Exception
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Gives the output data element its spatial reference and extent. Each one comes from the
    ''' geoprocessing environment when that environment is set, and otherwise from the input. The
    ''' result is True on success and the default False after any exception.
    ''' </summary>
    Public Shared Function UpdateOutputProperties(ByVal envMgr As IGPEnvironmentManager, _
                ByVal inputGPValue As IGPValue, _
                ByRef outputGPValue As IGPValue) As Boolean

        Dim spRef As ISpatialReference
        Dim enve As IEnvelope
        Try
            ' An empty output is left as it is and reported as success.
            If outputGPValue.IsEmpty Then Return True

            Dim inputGPDE As IDEGeoDataset
            Dim outputGPDE As IDEGeoDataset
            Dim gpEnvironment As IGPEnvironment
            Dim gpCoordSys As IGPCoordinateSystem
            Dim gpExt As IGPExtent

            ' Under Option Strict Off these assignments are runtime casts. Values that are not geo
            ' dataset elements throw and end in the catch.
            inputGPDE = inputGPValue
            outputGPDE = outputGPValue

            ' -- uses the output coordinate system to set the indata's.
            gpEnvironment = envMgr.FindEnvironment(K_ENVNAME_COORDSYS)
            ' When the coordinate system environment is empty, the input's spatial reference is
            ' passed through. When it is set, it overrides the input for the output.
            If gpEnvironment.Value.IsEmpty Then
                spRef = inputGPDE.SpatialReference
            Else
                gpCoordSys = gpEnvironment.Value
                spRef = gpCoordSys.SpatialReference
            End If
            outputGPDE.SpatialReference = spRef

            ' -- get the extent set by environment
            gpEnvironment = envMgr.FindEnvironment(K_ENVNAME_EXTENT)
            ' The extent follows the same rule: the environment's extent when set, otherwise the
            ' input's extent.
            If gpEnvironment.Value.IsEmpty Then
                enve = inputGPDE.Extent
            Else
                gpExt = gpEnvironment.Value
                enve = gpExt.GetExtent(Nothing)
            End If
            outputGPDE.Extent = enve

            Return True
        Catch ex As Exception
        Finally
            If Not spRef Is Nothing Then
                Marshal.ReleaseComObject(spRef)
                spRef = Nothing
            End If

            If Not enve Is Nothing Then
                Marshal.ReleaseComObject(enve)
                enve = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Update Geoprocessing parameter with fields that are defined 
    ''' in Ap config file from ap layer.
    ''' The gpParameter will be changed.
    ''' </summary>
    ''' <param name="gpPararam"></param>
    ''' <param name="apLayer">ApLayer</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateGPParameterWithFields( _
            ByRef gpPararam As IGPParameter, _
            ByVal apLayer As ApLayer) As Boolean

        ' Adds to a GP table parameter every ApLayer field its schema lacks, by name and type. The
        ' parameter is rewritten in place, and an exception returns the default False.
        Dim newField As ApField
        Dim pApFields As ApFields
        Dim gpDetableView As IDETable
        Dim gpValue As IGPValue
        Dim gpDET1 As IGPValue
        Dim clone1 As IClone
        Dim pField1 As IField
        Dim pFieldE1 As IFieldEdit
        Dim pFieldsE2 As IFieldsEdit
        Try
            ' The unpacked value is cloned and only the clone is edited. The clone is then packed
            ' back, so the parameter ends up holding the clone.
            gpValue = m_gpUtilities.UnpackGPValue(gpPararam)
            clone1 = gpValue
            gpDET1 = clone1.Clone
            gpDetableView = m_gpUtilities.DecodeDETable(gpDET1)
            pApFields = apLayer.Fields
            ' A value that does not decode as a table data element leaves the parameter unchanged
            ' and still returns True.
            If Not (gpDetableView Is Nothing) Then
                For Each newField In pApFields
                    pField1 = m_gpUtilities.FindField(gpDET1, newField.Name)
                    ' Fields are matched by name only. An existing field of the same name is kept
                    ' even if its type differs from the ApLayer's.
                    If pField1 Is Nothing Then
                        pFieldsE2 = gpDetableView.Fields
                        ' A new field gets only a name and a type. Alias, length and domain from
                        ' the ApLayer are not set.
                        pFieldE1 = New Field
                        pFieldE1.Name = newField.Name
                        pFieldE1.Type = newField.FieldType
                        pFieldsE2.AddField(pFieldE1)
                        gpDetableView.Fields = pFieldsE2
                    End If
                    ' Packing happens on every pass through the loop, including passes that added
                    ' nothing. The parameter therefore holds the clone whenever the ApLayer has at
                    ' least one field.
                    m_gpUtilities.PackGPValue(gpDET1, gpPararam)
                Next
            End If
            Return True
        Catch ex As Exception
        End Try
    End Function
#End Region

End Class
End Namespace
