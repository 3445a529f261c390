' Helper routines for the map tools that read and create rows in model tables, copy missing model
' tables into the project workspace, and find standalone tables, folders and unit settings. They
' also restyle layers from .lyr files, wrap file and folder checks, and convert row values with
' fallbacks. Several methods share the install schema workspace returned by GetHMSInstallWorkspace
' and the application path in ApConfig.appPath. Most methods catch their own exceptions and report
' failure through return values such as Nothing, False, an empty string or a default.
#Region "Imports"

Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.Display

Imports TeeChart
Imports TeeChart.Lite
Imports ESRI.ArcGIS.Editor
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ApGeometry
Imports System.Reflection.Emit
Imports ApFramework9

#End Region

Namespace HECGeoHMS9
Partial Public Class HMSFunctions
    Inherits ApFunctions

#Region "Control Point Definitions"

#Region "Return ModelTable Row for feature"

    ''' <summary>
    ''' Returns the row of the named model table whose FEATUREID equals featureID. If no such row
    ''' exists, it returns a new row created in that table, so callers always get a row to fill in
    ''' when the table is found.
    ''' </summary>
    Public Function ReturnRowFromModelTables(ByVal modelMethodTables As Hashtable, ByVal featureID As Long, ByVal currentTableName As String) As IRow
        Dim pITable As ITable
        Dim pICursor As ICursor
        Dim pIRow As IRow
        Dim pQueryFilter As IQueryFilter
        Dim pIRowToReturn As IRow
        Dim hmsConfigSettings As New HMSConfig(Nothing, True, "hms")
        Dim enumerator As IDictionaryEnumerator

        Try

            pQueryFilter = New QueryFilter
            ' For example, featureID 17 builds the where clause "FEATUREID = 17".
            pQueryFilter.WhereClause = "FEATUREID = " & featureID

            enumerator = modelMethodTables.GetEnumerator
            enumerator.Reset()
            While enumerator.MoveNext()
                pITable = enumerator.Value
                ' Table keys are compared without regard to case, so "subbasin" selects the entry
                ' stored as "Subbasin"; if more than one key matches, the one enumerated last
                ' decides the result.
                If StrComp(enumerator.Key, currentTableName, CompareMethod.Text) = 0 Then
                    If pITable.FindField("FEATUREID") > 0 Then
                        pICursor = pITable.Search(pQueryFilter, False)
                        pIRow = pICursor.NextRow
                        If pIRow Is Nothing Then
                            ' The new row gets an object ID from the table; attribute values the
                            ' caller sets persist only after the caller calls Store on it.
                            pIRowToReturn = pITable.CreateRow
                        Else
                            pIRowToReturn = pIRow
                        End If
                        ' The cursor is released inside the loop so the COM search resources are
                        ' freed before the next table is examined.
                        Marshal.ReleaseComObject(pICursor)
                        pICursor = Nothing
                    End If
                End If
            End While
            Return pIRowToReturn

        Catch ex As Exception

        End Try
    End Function

#End Region

#End Region

#Region "Return workspace of GeoHMS model"
    ''' <summary>
    ''' Makes sure every model table listed under modelMethodsNode exists in the edit workspace by
    ''' copying any missing one from the install schema workspace. Returns 0 when the loop completes
    ''' and 20003 after showing a message if anything outside a single copy fails.
    ''' </summary>
    Public Function CopyModelTables(ByVal app As IApplication, ByVal modelMethodsNode As MSXML2.IXMLDOMNode, ByVal editWorkSpace As IWorkspace) As Long
        Dim pffLayer As ApLayer
        Dim pfwHms As IFeatureWorkspace
        Dim pApLayers As ApLayers

        Dim tbleProject As ITable
        Dim gp As IGeoProcessor
        Dim pfw As IFeatureWorkspace
        Dim arguments As IVariantArray
        Dim pWorkspace As IWorkspace
        Try
            pWorkspace = GetHMSInstallWorkspace(app)
            pfwHms = pWorkspace
            gp = New GeoProcessor
            pfw = editWorkSpace

            If Not (modelMethodsNode Is Nothing) Then
                pApLayers = ApConfig.apProgMgr.GetApLayers(modelMethodsNode, "TagName")
                For Each pffLayer In pApLayers

                    ' A table already present in the project workspace is kept as is and is never
                    ' overwritten.
                    tbleProject = OpenTable(pfw, pffLayer.Name)

                    If tbleProject Is Nothing Then
                        tbleProject = OpenTable(pfwHms, pffLayer.Name)
                        If Not tbleProject Is Nothing Then

                            app.StatusBar.Message(0) = "Copying model table " & pffLayer.Name & " to project workspace..."
                            arguments = New VarArray
                            arguments.Add(tbleProject)
                            ' The copy target is the workspace path joined with the layer name,
                            ' e.g. "D:\proj\model.gdb" and "Subbasin" give
                            ' "D:\proj\model.gdb\Subbasin".
                            arguments.Add(editWorkSpace.PathName & "\" & pffLayer.Name)
                            Try
                                ' A failed copy is only logged, so the remaining tables are still
                                ' processed and the function can still return 0.
                                gp.Execute("CopyRows_management", arguments, Nothing)
                            Catch ex As Exception
                                ApConfigBasic.write2Log(ex.ToString, False, -1, True)
                            End Try
                        End If
                    End If
                Next
            End If
            Return 0
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "CopyModelModelTables")
            Return 20003
        Finally
        End Try
    End Function

#End Region

#Region "Get List of fields for splitstream layer"

    ''' <summary>
    ''' Builds the set of five required integer fields, each keyed by its tag name, that a river
    ''' layer must carry before it can be split. If creation fails partway, the fields added so far
    ''' are still returned.
    ''' </summary>
    Public Shared Function GetRiverFieldsForSplitting() As ApFields
        Dim pApField As ApField
        Dim ApFields As ApFields


        Try
            ApFields = New ApFields()

            pApField = ApFields.Create("DRAINID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            ApFields.Add(pApField, pApField.TagName)

            pApField = ApFields.Create("FROM_NODE", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            ApFields.Add(pApField, pApField.TagName)

            pApField = ApFields.Create("TO_NODE", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            ApFields.Add(pApField, pApField.TagName)

            pApField = ApFields.Create("NEXTDOWNID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            ApFields.Add(pApField, pApField.TagName)
            pApField = ApFields.Create("HYDROID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeInteger, Nothing, Nothing, 0, 0, Nothing, 1)
            ApFields.Add(pApField, pApField.TagName)


        Catch ex As Exception

        End Try

        Return ApFields

    End Function

#End Region

#Region "Standalone Tables"

    ''' <summary>
    ''' Finds a standalone table by name, ignoring case, and returns Nothing when none matches or
    ''' the collection cannot be read.
    ''' </summary>
    Public Function ReturnStandAloneTable(ByVal standAloneTableColl As IStandaloneTableCollection, ByVal tableName As String) As IStandaloneTable
        Try
            Dim i As Integer
            Dim standAloneTable As IStandaloneTable
            Dim standAloneTableToReturn As IStandaloneTable = Nothing
            For i = 0 To standAloneTableColl.StandaloneTableCount - 1
                standAloneTable = standAloneTableColl.StandaloneTable(i)
                ' The loop does not stop at the first match, so with duplicate names the last one
                ' in the collection is returned.
                If StrComp(tableName, standAloneTable.Name, CompareMethod.Text) = 0 Then
                    standAloneTableToReturn = standAloneTable
                End If
            Next
            Return standAloneTableToReturn
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "Return Path  "

    ''' <summary>
    ''' Shows the folder picker modally with the given caption and optional starting folder, then
    ''' returns the text left in its location box, or "" on any error.
    ''' </summary>
    Public Function ReturnPath(ByVal path As String, ByVal title As String) As String
        Try

            ' Only one picker is kept in the shared HMSSelectDirectoryForms field, so any earlier
            ' instance is closed before a fresh one replaces it.
            If Not HMSSelectDirectoryForms.SelectDirectoryForm Is Nothing Then
                HMSSelectDirectoryForms.SelectDirectoryForm.Close()
            End If

            HMSSelectDirectoryForms.SelectDirectoryForm = New frmSelectDirectory()
            HMSSelectDirectoryForms.SelectDirectoryForm.lblLocation.Text = title

            ' An empty path leaves the dialog and its text box at their defaults.
            If Not path = "" Then
                Dim prjdirInfo As New IO.DirectoryInfo(path)
                HMSSelectDirectoryForms.SelectDirectoryForm.fldrDlg.SelectedPath = path
                HMSSelectDirectoryForms.SelectDirectoryForm.txtLocation.Text = path
            End If
            ' The returned value is whatever the form leaves in txtLocation after it closes, so
            ' cancel handling depends on the form itself.
            HMSSelectDirectoryForms.SelectDirectoryForm.ShowDialog()

            If HMSSelectDirectoryForms.SelectDirectoryForm Is Nothing Then
                Return ""
            Else
                Return HMSSelectDirectoryForms.SelectDirectoryForm.txtLocation.Text
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

#End Region

#Region "Return HMS Unit"

    ''' <summary>
    ''' Reads the unit setting from the first row of the basin header table and falls back to
    ''' "English" when it cannot be read.
    ''' </summary>
    Public Function ReturnHMSUnit(ByVal workspace As IWorkspace, ByVal basinHeaderTableName As String, ByVal unitFieldName As String) As String
        Dim pICursor As ICursor = Nothing
        Dim unitValue As Object = Nothing
        Try
            Dim pITable As ITable = OpenTable(CType(workspace, IFeatureWorkspace), basinHeaderTableName)
            If Not pITable Is Nothing Then
                ' A Nothing filter searches all rows, but only the first row returned is examined.
                pICursor = pITable.Search(Nothing, False)
                Dim pIRow As IRow = pICursor.NextRow
                If Not pIRow Is Nothing Then
                    Dim fieldIndex As Integer = pITable.FindField(unitFieldName)
                    If fieldIndex >= 0 Then
                        unitValue = pIRow.Value(fieldIndex)
                    End If
                End If
            End If
            ' A missing table, empty table, missing field, null value or non-string value all lead
            ' to "English".
            If TypeOf unitValue Is String Then
                Return CStr(unitValue)
            End If
            Return "English"
        Catch ex As Exception

        Finally
            ' Releasing the cursor in Finally frees it on the normal path and after an exception
            ' alike.
            If Not pICursor Is Nothing Then
                Marshal.ReleaseComObject(pICursor)
                pICursor = Nothing
            End If
        End Try
    End Function

#End Region

#Region "Layer Renderer"

    ''' <summary>
    ''' Applies the renderer from the layer file named after the layer's tag under the application's
    ''' lyrfiles folder. True only means no exception escaped, because setLayerRenderer's own result
    ''' is not checked.
    ''' </summary>
    Public Function setApLayerRenderer(ByVal apLayer As ApLayer, Optional ByVal layerFile As IGxLayer = Nothing, Optional ByVal alternatePath As String = "") As Boolean
        Try
            Dim layerFileFullName As String
            Dim layerFilePath As String = ApConfig.appPath
            ' Adds a trailing backslash when missing, so appPath "C:\App" and "C:\App\" both lead
            ' to "C:\App\lyrfiles\Watershed.lyr" for tag Watershed.
            layerFilePath = CStr(IIf(Right(layerFilePath, 1) = "\", layerFilePath, layerFilePath & "\"))
            layerFilePath &= "lyrfiles\"
            layerFileFullName = layerFilePath & apLayer.TagName & ".lyr"
            setLayerRenderer(apLayer.pLayer, layerFileFullName, layerFile, alternatePath)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same as the overload above, for a bare ILayer with its tag supplied separately.
    ''' </summary>
    Public Function setApLayerRenderer(ByVal pLayer As ILayer, ByVal tagName As String, Optional ByVal layerFile As IGxLayer = Nothing, Optional ByVal alternatePath As String = "") As Boolean
        Try
            Dim layerFileFullName As String
            Dim layerFilePath As String = ApConfig.appPath
            layerFilePath = CStr(IIf(Right(layerFilePath, 1) = "\", layerFilePath, layerFilePath & "\"))
            layerFilePath &= "lyrfiles\"
            layerFileFullName = layerFilePath & tagName & ".lyr"
            setLayerRenderer(pLayer, layerFileFullName, layerFile, alternatePath)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Copies the renderer from a layer file onto pLayerIn. A layerFile passed in is used directly;
    ''' otherwise the file is looked for at layerFileFullName and then under alternatePath.
    ''' </summary>
    Public Function setLayerRenderer(ByVal pLayerIn As ILayer, ByVal layerFileFullName As String, Optional ByVal layerFile As IGxLayer = Nothing, Optional ByVal alternatePath As String = "") As Boolean
        Dim pGeoFLayerFile As IGeoFeatureLayer
        Dim filePath As String
        Dim bExist As Boolean
        Try
            Dim fieldCount As Integer
            Dim pRenderer As IFeatureRenderer
            Dim pGeoFLayer As IGeoFeatureLayer
            Dim pGxFile As IGxFile
            Dim pUVRenderer As IUniqueValueRenderer
            ' Lookup order: the full path first, then the same file name in alternatePath, but
            ' only when that folder exists.
            If layerFile Is Nothing Then
                bExist = fileExist(layerFileFullName)
                If Not bExist AndAlso dirExist(alternatePath) Then
                    alternatePath = CStr(IIf(Right(alternatePath, 1) = "\", alternatePath, alternatePath & "\"))
                    Dim shortFileName As String = getFileName(layerFileFullName, filePath)
                    bExist = fileExist(alternatePath & shortFileName)
                    ' The name is switched to the alternate location even if that file is missing;
                    ' it is used only when bExist is True.
                    layerFileFullName = alternatePath & shortFileName
                End If
                If bExist Then
                    ' Setting the path on a new GxLayer loads the .lyr file so its layer and
                    ' renderer can be read.
                    layerFile = New GxLayer
                    pGxFile = layerFile
                    pGxFile.Path = layerFileFullName
                End If
            End If
            If Not layerFile Is Nothing Then
                Try
                    If TypeOf pLayerIn Is FeatureLayer Then
                        pGeoFLayer = pLayerIn
                        pGeoFLayerFile = layerFile.Layer
                        ' An invalid feature layer keeps its renderer, yet the function still
                        ' returns True.
                        If pGeoFLayer.Valid Then
                            pRenderer = pGeoFLayerFile.Renderer
                            If TypeOf pRenderer Is UniqueValueRenderer Then
                                pUVRenderer = pRenderer
                                fieldCount = pUVRenderer.FieldCount
                                If fieldCount > 0 Then
                                    ' A unique value renderer is copied only if the target has the
                                    ' renderer's last field; with two renderer fields, Field(1) is
                                    ' the one checked.
                                    If pGeoFLayer.FeatureClass.FindField(pUVRenderer.Field(fieldCount - 1)) >= 0 Then
                                        pGeoFLayer.Renderer = pGeoFLayerFile.Renderer
                                    End If
                                End If
                            Else
                                pGeoFLayer.Renderer = pGeoFLayerFile.Renderer
                            End If
                        End If
                    Else
                        ' Other layer types get the renderer with no field check; if the layer is
                        ' not a geo feature layer, the cast fails and False is returned.
                        pGeoFLayer = pLayerIn
                        pGeoFLayerFile = layerFile.Layer
                        pGeoFLayer.Renderer = pGeoFLayerFile.Renderer
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "File and Directory Utilities"

    ''' <summary>
    ''' Returns False for a missing file and for a name that cannot form a valid path.
    ''' </summary>
    Public Function fileExist(ByVal fileName As String) As Boolean
        Try
            Dim fInfo As New IO.FileInfo(fileName)
            Return fInfo.Exists
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the file name and puts its folder in filePath, e.g. "C:\a\b.lyr" gives "b.lyr" and
    ''' "C:\a".
    ''' </summary>
    Public Shared Function getFileName(ByVal fileName As String, ByRef filePath As String) As String
        Dim bExist As Boolean
        Dim fInfo As IO.FileInfo
        Dim shortFileName As String
        Try
            fInfo = getFileInfo(fileName, bExist)
            shortFileName = fInfo.Name
            filePath = fInfo.DirectoryName
        Catch ex As Exception
            ' The fallback keeps the trailing backslash, so "C:\a\b.lyr" sets filePath to "C:\a\"
            ' here, unlike DirectoryName above.
            Dim slashPos As Integer = InStrRev(fileName, "\")
            If slashPos > 0 Then
                filePath = Left(fileName, slashPos)
                shortFileName = Right(fileName, Len(fileName) - Len(filePath))
            End If
        End Try
        Return shortFileName
    End Function

    ''' <summary>
    ''' Builds a FileInfo and reports existence through bExist, which is False when the name cannot
    ''' form a valid path.
    ''' </summary>
    Public Shared Function getFileInfo(ByVal fileName As String, ByRef bExist As Boolean) As IO.FileInfo
        Dim fInfo As IO.FileInfo
        Try
            fInfo = New IO.FileInfo(fileName)
            bExist = fInfo.Exists
        Catch ex As Exception
            bExist = False
        End Try
        Return fInfo
    End Function

    ''' <summary>
    ''' Empty or invalid paths make DirectoryInfo throw, which is reported as False.
    ''' </summary>
    Public Function dirExist(ByVal sPath As String) As Boolean
        Try
            Dim dInfo As New IO.DirectoryInfo(sPath)
            Return dInfo.Exists
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ensures the folder exists and returns its DirectoryInfo, or Nothing on failure. bExist tells
    ''' whether it was already there before this call.
    ''' </summary>
    Public Shared Function makeSureDirExist(ByVal sPath As String, ByRef bExist As Boolean) As IO.DirectoryInfo
        Dim dInfo As IO.DirectoryInfo
        Try
            dInfo = New IO.DirectoryInfo(sPath)
            bExist = dInfo.Exists
            ' CreateDirectory also succeeds for an existing folder, so this line is safe to reach
            ' either way and returns that folder.
            dInfo = IO.Directory.CreateDirectory(sPath)
        Catch ex As Exception
            bExist = False
            dInfo = Nothing
        End Try
        Return dInfo
    End Function

#End Region

#Region "Row Value Readers"

    ''' <summary>
    ''' Converts a field value to Integer and returns missingValue (default -99) when the read or
    ''' conversion throws, e.g. for a null value or missing field.
    ''' </summary>
    Public Shared Function getIntValue(ByVal pUtils As ApUtilsGen, ByVal pRow As IRow, ByVal fieldName As String, Optional ByVal missingValue As Integer = -99) As Integer
        Try
            Return CInt(pUtils.GetValue(pRow, fieldName))
        Catch ex As Exception
            Return missingValue
        End Try
    End Function

    ''' <summary>
    ''' Long version of getIntValue with the same -99 fallback.
    ''' </summary>
    Public Shared Function getLongValue(ByVal pUtils As ApUtilsGen, ByVal pRow As IRow, ByVal fieldName As String, Optional ByVal missingValue As Long = -99) As Long
        Try
            Return CLng(pUtils.GetValue(pRow, fieldName))
        Catch ex As Exception
            Return missingValue
        End Try
    End Function

    ''' <summary>
    ''' Double version of getIntValue with the same -99 fallback.
    ''' </summary>
    Public Shared Function getDoubleValue(ByVal pUtils As ApUtilsGen, ByVal pRow As IRow, ByVal fieldName As String, Optional ByVal missingValue As Double = -99) As Double
        Try
            Return CDbl(pUtils.GetValue(pRow, fieldName))
        Catch ex As Exception
            Return missingValue
        End Try
    End Function

#End Region

#Region "Element Type"

    ''' <summary>
    ''' Returns the element type value to store for NodeType in the point class's element type
    ''' field. It passes NodeType through ReturnCodedValueDomainCode2 when that field has a domain;
    ''' otherwise it uses NodeType unchanged.
    ''' </summary>
    Public Shared Function getElemType(ByVal pFCPoint As IFeatureClass, ByVal elemTypeFieldName As String, ByVal NodeType As String, ByVal mHmsFunctions As HMSFunctions) As String
        Dim pCodedValueDomain As ICodedValueDomain
        Dim elemType As String
        Try
            Dim fieldIndex As Integer = pFCPoint.FindField(elemTypeFieldName)
            ' When the field lookup does not give a positive index, elemType is never assigned and
            ' Nothing is returned; errors give "".
            If fieldIndex > 0 Then
                pCodedValueDomain = pFCPoint.Fields.Field(fieldIndex).Domain
                If Not pCodedValueDomain Is Nothing Then
                    elemType = ReturnCodedValueDomainCode2(pCodedValueDomain, NodeType)
                Else
                    elemType = NodeType
                End If
            End If
        Catch ex As Exception
            elemType = ""
        End Try
        Return elemType
    End Function

#End Region

#Region "Delete Field"

    ''' <summary>
    ''' Deletes the field from the feature class; any error is swallowed, leaving the schema
    ''' unchanged.
    ''' </summary>
    Public Function DeleteField(ByVal intersectReprojFC As IFeatureClass, ByVal field As IField) As Object
        Try
            intersectReprojFC.DeleteField(field)
        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "Projected Origin Point"

    ''' <summary>
    ''' Builds a fixed point in a geographic coordinate system and returns it projected into the
    ''' given spatial reference, or Nothing if creation or projection fails.
    ''' </summary>
    Public Function GetProjectedOriginPoint(ByVal spatialReference As ISpatialReference) As IPoint
        Try
            Dim pGeographicCS As IGeographicCoordinateSystem
            Dim pGeometry As IGeometry
            Dim pPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
            pPoint.PutCoords(-96, 23)
            pGeometry = pPoint
            Dim pSpatialRef As ISpatialReference
            Dim pSREnv As New SpatialReferenceEnvironment
            ' The geographic system comes from the factory code, so the point's coordinates are
            ' read as longitude and latitude in that system.
            pGeographicCS = pSREnv.CreateGeographicCoordinateSystem(4269)
            pSpatialRef = pGeographicCS
            ' A false origin of (-180, -90) with 1000000 units gives the source reference a domain
            ' that holds the point before it is projected.
            pSpatialRef.SetFalseOriginAndUnits(-180, -90, 1000000)
            pGeometry.SpatialReference = pSpatialRef
            ' Project changes the point in place, so the returned point now has coordinates in the
            ' target reference.
            pPoint.Project(spatialReference)
            Return pPoint
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "HMS Install Workspace"

    ''' <summary>
    ''' Returns the schema workspace registered for the default config node and, if none, opens
    ''' GeoHMSSchema.mdb in the application folder.
    ''' </summary>
    Public Function GetHMSInstallWorkspace(ByVal app As IApplication) As IWorkspace
        Dim pWorkspace As IWorkspace
        Try
            pWorkspace = ApConfig.apProgMgr.GetSchemaWorkspace(ApConfig.configNodeName(""))
            If pWorkspace Is Nothing Then
                ' The file name is added directly to ApConfig.appPath, so appPath must already end
                ' with a backslash for this path to resolve.
                pWorkspace = ApConfig.apProgMgr.pUtils.OpenAccessWorkSpace(ApConfig.appPath & "GeoHMSSchema.mdb", 0)
            End If
            Return pWorkspace
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

#End Region

#Region "Selection and Table Windows"

    ''' <summary>
    ''' Replaces the layer's selection with the given set and tells the map that the selection
    ''' changed. Returns True on success.
    ''' </summary>
    Public Function ReAssignSelectionSet(ByVal map As IMap, ByVal featureLayer As IFeatureLayer, ByVal selectionset As ISelectionSet) As Boolean
        Try
            Dim pFeatureSelection As IFeatureSelection = featureLayer
            pFeatureSelection.SelectionSet = selectionset
            Dim pSelectionEvents As ISelectionEvents = map
            ' Raising SelectionChanged makes map listeners react to a selection set that was
            ' assigned directly instead of through a selection call.
            pSelectionEvents.SelectionChanged()
            Return True
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Makes open table windows show current data after edits to pTable by reloading every table
    ''' window's cache and then redrawing a table view bound to pTable.
    ''' </summary>
    Public Function RefreshTableWindows(ByVal app As IApplication, ByVal pTable As ITable) As Object
        Dim pDataWindow As IDataWindow
        Dim pAppWindows As IApplicationWindows = app
        Dim pTableControl As ITableControl
        Dim pTableView As ITableView
        Dim pSet As ISet = pAppWindows.DataWindows
        pSet.Reset()
        pDataWindow = pSet.Next
        Do While Not pDataWindow Is Nothing
            ' Only table windows have a table control to reload; other data windows are skipped.
            If TypeOf pDataWindow Is ITableWindow Then
                Dim pTableWindow As ITableWindow = pDataWindow
                pTableWindow.TableControl.RemoveAndReloadCache()
            End If
            pDataWindow = pSet.Next
        Loop
        ' A separate view bound to pTable receives the reload, edit-changed and redraw calls as
        ' well.
        pTableView = New TableView
        pTableView.Table = pTable
        pTableControl = pTableView
        pTableControl.RemoveAndReloadCache()
        pTableControl.EditChanged()
        pTableControl.Redraw()
    End Function

#End Region

End Class
End Namespace
