' Stand-in for the outside framework ApFramework9: ApUtilsGen, the general helpers on the map
' document, layers, graphics, workspaces and rows.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ApGisUtility

Namespace ApFramework9

    ''' <summary>
    ''' Gives the rest of the program general helpers over a map document and its maps and layers,
    ''' workspaces on disk, map graphics, raster cells and row values, each working on the objects
    ''' passed in. Maps are found by name either ignoring case or through ElementNameOf, which turns
    ''' every character other than a letter, digit, underscore or hyphen into an underscore and puts
    ''' an underscore in front when the result is empty or does not start with a letter or
    ''' underscore, so "2 Rivers" becomes "_2_Rivers". The document's path is the application's last
    ''' template, and GetMxdPath and IsDocumentSaved both build on it. Each graphic method adds its
    ''' element to the map's graphics container through AddNamed, which names it and refreshes on
    ''' request; with bDelete and a name, elements of that name are removed first through
    ''' RemoveElementsByName. The workspace creators set bCreated from whether the folder or file
    ''' was missing before the call.
    ''' </summary>
    Public Class ApUtilsGen

        Friend Property App() As IApplication

        ''' <summary>The name a map has in the configuration: spaces become underscores.</summary>
        Friend Shared Function ElementNameOf(ByVal mapName As String) As String
            Dim chars = mapName.Trim().Select(Function(c) If(Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "-"c, c, "_"c)).ToArray()
            Dim name = New String(chars)
            If name = "" OrElse Not (Char.IsLetter(name(0)) OrElse name(0) = "_"c) Then name = "_" & name
            Return name
        End Function

        ''' <summary>The map of the document with this name, or Nothing.</summary>
        Public Function GetMapByName(ByVal doc As IMxDocument, ByVal mapName As String) As IMap
            For i As Integer = 0 To doc.Maps.Count - 1
                If doc.Maps.Item(i).Name.Equals(mapName, StringComparison.OrdinalIgnoreCase) Then Return doc.Maps.Item(i)
            Next
            Return Nothing
        End Function

        ''' <summary>The workspace of the map's first feature layer, or Nothing.</summary>
        Public Function getWorkSpace(ByVal map As IMap) As IWorkspace
            For i As Integer = 0 To map.LayerCount - 1
                Dim layer = TryCast(map.Layer(i), IFeatureLayer)
                If layer IsNot Nothing AndAlso layer.FeatureClass IsNot Nothing Then Return CType(layer.FeatureClass, IDataset).Workspace
            Next
            Return Nothing
        End Function

        Public Function GetMapElementName(ByVal doc As IMxDocument, ByVal mapName As String, Optional ByVal map As IMap = Nothing) As String
            Return ElementNameOf(mapName)
        End Function

        ''' <summary>The path of the map document: the application's last template.</summary>
        Public Function GetMxdFullName(ByVal app As IApplication) As String
            If app Is Nothing OrElse app.Templates Is Nothing OrElse app.Templates.Count = 0 Then Return ""
            Return app.Templates.Item(app.Templates.Count - 1)
        End Function

        ''' <summary>The folder of the map document, with a trailing separator.</summary>
        Public Function GetMxdPath(ByVal app As IApplication) As String
            Dim path As String = ""
            ApConfigBasic.getFileName(GetMxdFullName(app), path)
            Return path
        End Function

        ''' <summary>True when the map document has been saved to a file; otherwise tells the user.</summary>
        Public Function IsDocumentSaved(ByVal app As IApplication, Optional ByVal msg As String = "", Optional ByVal caption As String = "", Optional ByVal bShowMsg As Boolean = True) As Boolean
            Dim full = GetMxdFullName(app)
            If full <> "" AndAlso IO.File.Exists(full.Replace("\"c, IO.Path.DirectorySeparatorChar)) Then Return True
            If bShowMsg Then ApConfigBasic.ShowMsg(If(msg = "", ApMessages.MSG_SAVE_DOCUMENT, msg), MsgBoxStyle.Information, caption)
            Return False
        End Function

        ''' <summary>True while the editor is not editing, so that data may be changed outside it.</summary>
        Public Function ChkEditState(ByVal app As IApplication) As Boolean
            Return ApConfig.Editor Is Nothing OrElse ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing
        End Function

        Public Function ElementNameExist(ByVal doc As IMxDocument, ByVal name As String) As Boolean
            Return GetMapByElementName(doc, name, False) IsNot Nothing
        End Function

        Public Function GetMapByElementName(ByVal doc As IMxDocument, ByVal name As String, Optional ByVal bActivate As Boolean = False) As IMap
            For i As Integer = 0 To doc.Maps.Count - 1
                If ElementNameOf(doc.Maps.Item(i).Name) = ElementNameOf(name) Then
                    If bActivate Then doc.FocusMap = doc.Maps.Item(i)
                    Return doc.Maps.Item(i)
                End If
            Next
            Return Nothing
        End Function

        Public Function CreateMap(ByVal doc As IMxDocument, ByVal name As String, Optional ByVal bActivate As Boolean = True, Optional ByVal elementName As String = "") As IMap
            Dim map As New Map() With {.Name = name}
            doc.Maps.Add(map)
            If bActivate Then doc.FocusMap = map
            Return map
        End Function

        Public Sub AddLayer(ByVal app As IApplication, ByVal layer As ILayer)
            CType(app.Document, IMxDocument).FocusMap.AddLayer(layer)
        End Sub

        Public Function AddRasterLayer(ByVal app As IApplication, ByVal dataset As Object, Optional ByVal name As String = Nothing, Optional ByVal bVisible As Boolean = True, Optional ByVal bRefresh As Boolean = True) As IRasterLayer
            Dim layer As New RasterLayer()
            layer.CreateFromRaster(CType(dataset, IRaster))
            If Not String.IsNullOrEmpty(name) Then layer.Name = name
            layer.Visible = bVisible
            AddLayer(app, layer)
            Return layer
        End Function

        ''' <summary>A dataset of a workspace by name and type, or Nothing.</summary>
        Public Function GetDatasetByName(ByVal bAny As Object, ByVal owner As String, ByVal database As String, ByVal name As String, ByVal datasetType As esriDatasetType, ByVal workspace As IWorkspace) As IDataset
            Dim all = workspace.Datasets(datasetType)
            Dim d = all.Next()
            While d IsNot Nothing
                If d.Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then Return d
                d = all.Next()
            End While
            If datasetType = esriDatasetType.esriDTFeatureDataset Then
                Try
                    Return CType(workspace, IFeatureWorkspace).OpenFeatureDataset(name)
                Catch ex As COMException
                End Try
            End If
            Return Nothing
        End Function

        ''' <summary>A table of a workspace, or Nothing when it has none of that name.</summary>
        Public Function OpenTable(ByVal workspace As IWorkspace, ByVal name As String, Optional ByVal extra As Object = Nothing) As ITable
            Return CType(workspace, ESRI.ArcGIS.Geodatabase.Workspace).OpenTableOrClass(ApConfigBasic.GetBaseName(name))
        End Function

        Public Function OpenAccessWorkSpace(ByVal path As String, Optional ByVal hWnd As Integer = 0) As IWorkspace
            Return New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory().OpenFromFile(path, hWnd)
        End Function

        Public Function OpenRasterWorkspace(ByVal path As String) As IWorkspace
            Return New RasterWorkspaceFactory().OpenFromFile(path, 0)
        End Function

        Public Function OpenVectorWorkSpace(ByVal path As String, Optional ByVal hWnd As Integer = 0) As IWorkspace
            Return WorkspaceFactoryBase.OpenPath(path)
        End Function

        ''' <summary>Opens a file geodatabase in a folder, creating it when missing.</summary>
        Public Function Try2OpenOrCreateFileGDB(ByVal folder As String, ByVal name As String, ByVal hWnd As Integer, ByRef bCreated As Boolean, Optional ByVal extra As Object = Nothing, Optional ByVal bCreate As Boolean = True) As IWorkspace
            Dim path = IO.Path.Combine(folder.Replace("\"c, IO.Path.DirectorySeparatorChar), name)
            bCreated = Not IO.Directory.Exists(path)
            If bCreated AndAlso Not bCreate Then Return Nothing
            Dim factory As New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory()
            If bCreated Then factory.Create(folder, name, Nothing, hWnd)
            Return New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(path, hWnd)
        End Function

        Public Function CreateMDBWorkSpace(ByVal name As String, ByRef bCreated As Boolean, ByVal folder As String) As IWorkspace
            Dim file = If(name.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase), name, name & ".mdb")
            Dim path = IO.Path.Combine(folder.Replace("\"c, IO.Path.DirectorySeparatorChar), file)
            bCreated = Not IO.File.Exists(path)
            Dim ws = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory().OpenFromFile(path, 0)
            If bCreated Then CType(ws, ESRI.ArcGIS.Geodatabase.Workspace).Save()
            Return ws
        End Function

        Public Function CreateRasterWorkspace(ByVal path As String, ByRef bCreated As Boolean) As IWorkspace
            bCreated = Not IO.Directory.Exists(path.Replace("\"c, IO.Path.DirectorySeparatorChar))
            IO.Directory.CreateDirectory(path.Replace("\"c, IO.Path.DirectorySeparatorChar))
            Return OpenRasterWorkspace(path)
        End Function

        Public Function CreateDataset(ByVal name As String, ByVal workspace As IWorkspace, ByVal spatialReference As ISpatialReference) As IFeatureDataset
            Return CType(workspace, IFeatureWorkspace).CreateFeatureDataset(name, spatialReference)
        End Function

        ''' <summary>Versions are not kept here; every dataset is already editable.</summary>
        Public Function Try2RegisterAsVersioned(ByVal dataset As Object, Optional ByVal bRegister As Boolean = True) As Boolean
            Return True
        End Function

        ''' <summary>A name not yet used by a dataset of the workspace: prefix, prefix1, prefix2 …</summary>
        Public Function GetUniqueFeatureClassName(ByVal workspace As IWorkspace, ByVal prefix As String) As String
            Dim ws = CType(workspace, ESRI.ArcGIS.Geodatabase.Workspace)
            Dim name = prefix
            Dim n As Integer = 0
            While ws.OpenTableOrClass(name) IsNot Nothing
                n += 1
                name = prefix & n
            End While
            Return name
        End Function

        ''' <summary>A file name in a folder not yet used: prefix1, prefix2 …</summary>
        Public Function GetUniqueName(ByVal prefix As String, ByVal folder As String) As String
            Dim n As Integer = 1
            While IO.Directory.GetFiles(folder.Replace("\"c, IO.Path.DirectorySeparatorChar), prefix & n & ".*").Length > 0
                n += 1
            End While
            Return prefix & n
        End Function

        ''' <summary>Deletes the feature classes of a workspace whose names start with a prefix.</summary>
        Public Sub try2RemoveTempFeatureClasses(ByVal workspace As IWorkspace, ByVal prefix As String, ByVal extra As String)
            If workspace Is Nothing OrElse prefix = "" Then Return
            Dim all = workspace.Datasets(esriDatasetType.esriDTFeatureClass)
            Dim doomed As New List(Of IDataset)
            Dim d = all.Next()
            While d IsNot Nothing
                If d.Name.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then doomed.Add(d)
                d = all.Next()
            End While
            For Each x In doomed
                x.Delete()
            Next
        End Sub

        ''' <summary>Deletes files of a folder whose names start with a prefix.</summary>
        Public Sub try2RemoveTempFiles(ByVal folder As String, ByVal prefix As String)
            If folder = "" OrElse prefix = "" OrElse Not IO.Directory.Exists(folder) Then Return
            For Each f In IO.Directory.GetFiles(folder, prefix & "*")
                IO.File.Delete(f)
            Next
        End Sub

        Public Function GetRGBColor(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As IRgbColor
            Return New RgbColor() With {.Red = red, .Green = green, .Blue = blue}
        End Function

        Public Function CreateSimpleMarkerSymbol(ByVal color As IColor, ByVal style As Integer, ByVal size As Double) As ISimpleMarkerSymbol
            Return New SimpleMarkerSymbol() With {.Color = color, .Style = CType(style, esriSimpleMarkerStyle), .Size = size}
        End Function

        Public Function CreateMarkerElement2(ByVal point As IPoint, ByVal color As IColor, ByVal size As Double, ByVal style As Object) As IElement
            Return New MarkerElement() With {.Geometry = point, .Symbol = CreateSimpleMarkerSymbol(color, CInt(style), size)}
        End Function

        Private Shared Sub AddNamed(ByVal map As IMap, ByVal element As ElementBase, ByVal name As String, ByVal bRefresh As Boolean)
            element.Name = If(name, "")
            CType(map, IActiveView).GraphicsContainer.AddElement(element, 0)
            If bRefresh Then CType(map, IActiveView).Refresh()
        End Sub

        Public Sub AddGraphicPoint(ByVal point As IPoint, ByVal map As IMap, Optional ByVal size As Double = 6, Optional ByVal color As IColor = Nothing, Optional ByVal style As Integer = 0,
                                   Optional ByVal name As String = "", Optional ByVal bRefresh As Boolean = True, Optional ByVal x As Integer = 0, Optional ByVal bDelete As Boolean = False)
            If bDelete AndAlso name <> "" Then RemoveElementsByName(map, name)
            AddNamed(map, New MarkerElement() With {.Geometry = point, .Symbol = CreateSimpleMarkerSymbol(If(color, GetRGBColor(255, 0, 0)), style, size)}, name, bRefresh)
        End Sub

        Public Sub AddGraphicLine(ByVal line As IGeometry, ByVal map As IMap, Optional ByVal width As Double = 1, Optional ByVal color As IColor = Nothing, Optional ByVal style As Integer = 0,
                                  Optional ByVal name As String = "", Optional ByVal bRefresh As Boolean = True, Optional ByVal x As Integer = 0, Optional ByVal bDelete As Boolean = False)
            If bDelete AndAlso name <> "" Then RemoveElementsByName(map, name)
            AddNamed(map, New LineElement() With {.Geometry = line, .Symbol = New SimpleLineSymbol() With {.Width = width, .Color = color, .Style = CType(style, esriSimpleLineStyle)}}, name, bRefresh)
        End Sub

        Public Sub AddGraphicPolygon(ByVal polygon As IGeometry, ByVal map As IMap, Optional ByVal lineStyle As esriSimpleLineStyle = esriSimpleLineStyle.esriSLSSolid, Optional ByVal lineWidth As Double = 1,
                                     Optional ByVal lineColor As IColor = Nothing, Optional ByVal fillStyle As esriSimpleFillStyle = esriSimpleFillStyle.esriSFSNull, Optional ByVal fillColor As IColor = Nothing,
                                     Optional ByVal name As String = "", Optional ByVal bRefresh As Boolean = True, Optional ByVal x As Integer = 0, Optional ByVal bDelete As Boolean = False)
            If bDelete AndAlso name <> "" Then RemoveElementsByName(map, name)
            Dim outline As New SimpleLineSymbol() With {.Style = lineStyle, .Width = lineWidth, .Color = lineColor}
            AddNamed(map, New PolygonElement() With {.Geometry = polygon, .Symbol = New SimpleFillSymbol() With {.Style = fillStyle, .Color = fillColor, .Outline = outline}}, name, bRefresh)
        End Sub

        Public Sub DrawExtent(ByVal extent As IEnvelope, ByVal map As IMap, Optional ByVal bRefresh As Boolean = True, Optional ByVal name As String = "", Optional ByVal bDelete As Boolean = True)
            Dim ring As New Polygon()
            For Each p In {New Point(extent.XMin, extent.YMin), New Point(extent.XMin, extent.YMax), New Point(extent.XMax, extent.YMax), New Point(extent.XMax, extent.YMin), New Point(extent.XMin, extent.YMin)}
                ring.AddPoint(p)
            Next
            AddGraphicPolygon(ring, map, esriSimpleLineStyle.esriSLSSolid, 1, Nothing, esriSimpleFillStyle.esriSFSNull, Nothing, name, bRefresh, 0, bDelete)
        End Sub

        Public Sub RemoveElementsByName(ByVal map As IMap, ByVal name As String)
            Dim graphics = CType(map, IActiveView).GraphicsContainer
            Dim doomed As New List(Of IElement)
            graphics.Reset()
            Dim e = graphics.Next()
            While e IsNot Nothing
                If TypeOf e Is IElementProperties AndAlso CType(e, IElementProperties).Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then doomed.Add(e)
                e = graphics.Next()
            End While
            For Each x In doomed
                graphics.DeleteElement(x)
            Next
        End Sub

        ''' <summary>Shows a geometry: the map's extent becomes its envelope grown by a ratio.</summary>
        Public Sub Zoom2Geometry(ByVal geometry As IGeometry, ByVal map As IMap, Optional ByVal ratio As Double = 0.1, Optional ByVal x As Integer = 0, Optional ByVal bRefresh As Boolean = True, Optional ByVal y As Integer = 0)
            Dim env = CType(CType(geometry.Envelope, IClone).Clone(), IEnvelope)
            env.Expand(1 + ratio, 1 + ratio, True)
            CType(map, IActiveView).Extent = env
        End Sub

        ''' <summary>An analysis environment with a raster's cell size and the given extent.</summary>
        Public Function SetAnalysisEnvironment(ByVal raster As Object, ByVal extent As IEnvelope) As IRasterAnalysisEnvironment
            Dim env As New RasterAnalysis()
            env.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, raster)
            env.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, extent, raster)
            Return env
        End Function

        ''' <summary>Moves a point to the center of the raster cell it lies in.</summary>
        Public Function SnapToCellCenter(ByVal point As IPoint, ByVal raster As Object) As IPoint
            Dim grid = CType(raster, RasterDataset)
            Dim row, column As Integer
            grid.CellOf(point.X, point.Y, row, column)
            If row >= 0 Then point.PutCoords(grid.XLowerLeft + (column + 0.5) * grid.CellSize, grid.YLowerLeft + (grid.Rows - row - 0.5) * grid.CellSize)
            Return point
        End Function

        Public Function GetValue(ByVal row As IRow, ByVal fieldName As String) As Object
            Dim i = row.Fields.FindField(fieldName)
            Return If(i < 0, Nothing, row.Value(i))
        End Function

        ''' <summary>Sets a value of a row without storing it.</summary>
        Public Sub SetValue(ByVal row As IRow, ByVal fieldName As String, ByVal value As Object)
            Dim i = row.Fields.FindField(fieldName)
            If i >= 0 Then row.Value(i) = value
        End Sub

        ''' <summary>The HydroID of a feature, or -1 when it has none.</summary>
        Public Function GetHydroID(ByVal row As IRow, ByVal fieldName As String) As Integer
            Dim value = GetValue(row, fieldName)
            Return If(value Is Nothing OrElse value Is DBNull.Value, -1, CInt(value))
        End Function

        ''' <summary>A new empty feature class in a workspace with the fields of another (the caller copies the features).</summary>
        Public Function CopyFeatureClass2Workspace(ByVal workspace As IWorkspace, ByVal source As IFeatureClass, ByVal name As String) As IFeatureClass
            Return CopyFeatureClass(CType(workspace, IFeatureWorkspace), source, name, Nothing, CType(source, IGeoDataset).SpatialReference)
        End Function

        ''' <summary>The same in a feature dataset, in the dataset's spatial reference, leaving out the fields named.</summary>
        Public Function CopyFeatureClass2Dataset(ByVal dataset As IFeatureDataset, ByVal source As IFeatureClass, ByVal name As String, Optional ByVal excludedFields As Object = Nothing) As IFeatureClass
            Dim sr = CType(dataset, FeatureDataset).SpatialReference
            If TypeOf sr Is UnknownCoordinateSystem Then sr = CType(source, IGeoDataset).SpatialReference
            Return CopyFeatureClass(CType(dataset.Workspace, IFeatureWorkspace), source, name, TryCast(excludedFields, IFields), sr)
        End Function

        Private Shared Function CopyFeatureClass(ByVal target As IFeatureWorkspace, ByVal source As IFeatureClass, ByVal name As String, ByVal excluded As IFields, ByVal sr As ISpatialReference) As IFeatureClass
            Dim fields As New Fields()
            For i As Integer = 0 To source.Fields.FieldCount - 1
                Dim f = source.Fields.Field(i)
                If f.Type = esriFieldType.esriFieldTypeOID Then Continue For
                If excluded IsNot Nothing AndAlso excluded.FindField(f.Name) >= 0 Then Continue For
                If f.Type = esriFieldType.esriFieldTypeGeometry Then
                    f = New Field() With {.Name = f.Name, .Type = f.Type, .GeometryDef = New GeometryDef() With {.GeometryType = source.ShapeType, .SpatialReference = sr, .HasZ = f.GeometryDef.HasZ}}
                End If
                fields.AddField(f)
            Next
            Return target.CreateFeatureClass(name, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, source.ShapeFieldName, "")
        End Function

        ''' <summary>Opens the help: a window with the text of the help page the path names.</summary>
        Public Sub OpenHelpFile(ByVal hWnd As Integer, ByVal path As String, ByVal topic As Object)
            Dim file = path
            Dim anchor = ""
            Dim cut = path.IndexOf("::")
            If cut >= 0 Then
                file = path.Substring(0, cut)
                Dim page = path.Substring(cut + 2)
                If page.Contains("#") Then anchor = page.Substring(page.IndexOf("#"c) + 1)
            End If
            Dim local = file.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If Not IO.File.Exists(local) Then Throw New IO.FileNotFoundException("The help file " & file & " was not found.", file)
            Dim pageText = System.Text.RegularExpressions.Regex.Replace(IO.File.ReadAllText(local), "<[^>]+>", "")
            Dim window As New Form() With {.Text = IO.Path.GetFileName(local) & If(anchor = "", "", " - " & anchor.Replace("_", " ")), .Size = New Drawing.Size(600, 400)}
            window.Controls.Add(New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill, .Text = Net.WebUtility.HtmlDecode(pageText).Trim()})
            window.Show()
        End Sub
    End Class

    Public Class ApUtilsGenClass
        Inherits ApUtilsGen
    End Class

End Namespace
