' Stand-in for the host's map objects: the map with its layers, graphics and standalone tables,
' feature and raster layers with their selections, graphic elements, and the display
' transformation between window pixels and map coordinates. Renderers and symbols are plain holders.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace ESRI.ArcGIS.Carto

    Public Class Map
        Implements IMap, IActiveView, IGraphicsContainer, IStandaloneTableCollection, IActiveViewEvents_Event, ISelectionEvents

        Private ReadOnly m_layers As New List(Of ILayer)
        Private ReadOnly m_elements As New List(Of IElement)
        Private ReadOnly m_tables As New List(Of IStandaloneTable)
        Private m_elementPosition As Integer
        Private ReadOnly m_display As New ScreenDisplay()

        Public Property Name() As String = "Layers" Implements IMap.Name
        Public Property SpatialReference() As ISpatialReference Implements IMap.SpatialReference
        Public Property MapUnits() As esriUnits = esriUnits.esriMeters Implements IMap.MapUnits

        Public Event SelectionChanged() Implements IActiveViewEvents_Event.SelectionChanged
        Public Event FocusMapChanged() Implements IActiveViewEvents_Event.FocusMapChanged

        ''' <summary>Raised when the map's contents or graphics change, so that a window can redraw.</summary>
        Public Event Refreshed()

        Public ReadOnly Property LayerCount() As Integer Implements IMap.LayerCount
            Get
                Return m_layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements IMap.Layer
            Get
                Return m_layers(index)
            End Get
        End Property

        ''' <summary>All layers, group layers opened when asked to recurse.</summary>
        Public ReadOnly Property Layers(Optional ByVal uid As UID = Nothing, Optional ByVal recursive As Boolean = False) As IEnumLayer Implements IMap.Layers
            Get
                Dim all As New List(Of ILayer)
                For Each l In m_layers
                    all.Add(l)
                    ' Only one level of grouping is opened here: a group layer nested inside
                    ' another group is listed, but its own layers are not. The host's map walks
                    ' nested groups to any depth when asked to recurse.
                    If recursive AndAlso TypeOf l Is ICompositeLayer Then
                        Dim group = CType(l, ICompositeLayer)
                        For i As Integer = 0 To group.Count - 1
                            all.Add(group.Layer(i))
                        Next
                    End If
                Next
                If uid IsNot Nothing Then
                    Dim wanted = CStr(uid.Value)
                    If wanted.Contains("40A9E885") Then all = all.Where(Function(l) TypeOf l Is IFeatureLayer).ToList()
                    If wanted.Contains("D02371C7") Then all = all.Where(Function(l) TypeOf l Is IRasterLayer).ToList()
                End If
                Return New EnumLayer(all)
            End Get
        End Property

        ''' <summary>New layers go on top, as the host adds them.</summary>
        Public Sub AddLayer(ByVal Layer As ILayer) Implements IMap.AddLayer
            m_layers.Insert(0, Layer)
            If SpatialReference Is Nothing AndAlso TypeOf Layer Is IGeoDataset Then SpatialReference = CType(Layer, IGeoDataset).SpatialReference
            RaiseEvent Refreshed()
        End Sub

        Public Sub DeleteLayer(ByVal Layer As ILayer) Implements IMap.DeleteLayer
            m_layers.Remove(Layer)
            RaiseEvent Refreshed()
        End Sub

        Public ReadOnly Property FeatureSelection() As ISelection Implements IMap.FeatureSelection
            Get
                Dim selected As New List(Of IFeature)
                ' Only layers held directly by the map are read, so features selected in a layer
                ' that sits inside a group layer are missing from this result. The host's map
                ' gathers the selection from every feature layer. SelectionCount and
                ' ClearSelection below use the same top-level scan.
                For Each fl In m_layers.OfType(Of FeatureLayer)()
                    Dim cursor As ICursor = Nothing
                    fl.SelectionSet.Search(Nothing, False, cursor)
                    Dim r = cursor.NextRow()
                    While r IsNot Nothing
                        selected.Add(CType(r, IFeature))
                        r = cursor.NextRow()
                    End While
                Next
                Return New EnumFeature(selected)
            End Get
        End Property

        Public ReadOnly Property SelectionCount() As Integer Implements IMap.SelectionCount
            Get
                ' Reading SelectionSet on a layer with no selection creates an empty set, so
                ' summing the counts has that side effect on each layer.
                Return m_layers.OfType(Of FeatureLayer)().Sum(Function(l) l.SelectionSet.Count)
            End Get
        End Property

        Public Sub ClearSelection() Implements IMap.ClearSelection
            For Each fl In m_layers.OfType(Of FeatureLayer)()
                fl.Clear()
            Next
            RaiseEvent SelectionChanged()
        End Sub

        Friend Sub OnSelectionChanged() Implements ISelectionEvents.SelectionChanged
            RaiseEvent SelectionChanged()
        End Sub

        Public Property Extent() As IEnvelope Implements IActiveView.Extent
            Get
                Return m_display.DisplayTransformation.VisibleBounds
            End Get
            Set(ByVal value As IEnvelope)
                m_display.DisplayTransformation.VisibleBounds = value
                RaiseEvent Refreshed()
            End Set
        End Property

        ''' <summary>The envelope of all layers.</summary>
        Public ReadOnly Property FullExtent() As IEnvelope
            Get
                Dim env As New Envelope()
                For Each l In m_layers.OfType(Of IGeoDataset)()
                    env.Union(l.Extent)
                Next
                Return env
            End Get
        End Property

        Public ReadOnly Property GraphicsContainer() As IGraphicsContainer Implements IActiveView.GraphicsContainer
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ScreenDisplay() As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return m_display
            End Get
        End Property

        Public ReadOnly Property FocusMap() As IMap Implements IActiveView.FocusMap
            Get
                Return Me
            End Get
        End Property

        Public Sub Refresh() Implements IActiveView.Refresh
            RaiseEvent Refreshed()
        End Sub

        ''' <summary>The table of contents would redraw; the host shows none.</summary>
        Public Sub ContentsChanged() Implements IActiveView.ContentsChanged
        End Sub

        ''' <summary>
        ''' The draw phase, the data and the envelope are all ignored, and the whole map is
        ''' announced as refreshed. The host redraws only the given phase within the given area.
        ''' </summary>
        Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveView.PartialRefresh
            RaiseEvent Refreshed()
        End Sub

        Public ReadOnly Property Elements() As IList(Of IElement)
            Get
                Return m_elements
            End Get
        End Property

        ''' <summary>
        ''' The new element is always appended, so it is drawn above all earlier ones whatever
        ''' zorder is passed.
        ''' </summary>
        Public Sub AddElement(ByVal Element As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
            m_elements.Add(Element)
        End Sub

        Public Sub DeleteElement(ByVal Element As IElement) Implements IGraphicsContainer.DeleteElement
            m_elements.Remove(Element)
        End Sub

        Public Sub DeleteAllElements() Implements IGraphicsContainer.DeleteAllElements
            m_elements.Clear()
        End Sub

        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            If m_elementPosition >= m_elements.Count Then Return Nothing
            m_elementPosition += 1
            Return m_elements(m_elementPosition - 1)
        End Function

        Public Sub Reset() Implements IGraphicsContainer.Reset
            m_elementPosition = 0
        End Sub

        Public ReadOnly Property StandaloneTableCount() As Integer Implements IStandaloneTableCollection.StandaloneTableCount
            Get
                Return m_tables.Count
            End Get
        End Property

        Public ReadOnly Property StandaloneTable(ByVal index As Integer) As IStandaloneTable Implements IStandaloneTableCollection.StandaloneTable
            Get
                Return m_tables(index)
            End Get
        End Property

        Public Sub AddStandaloneTable(ByVal table As IStandaloneTable) Implements IStandaloneTableCollection.AddStandaloneTable
            m_tables.Add(table)
        End Sub

        Public Sub RemoveStandaloneTable(ByVal table As IStandaloneTable) Implements IStandaloneTableCollection.RemoveStandaloneTable
            m_tables.Remove(table)
        End Sub
    End Class

    Public Class MapClass
        Inherits Map
    End Class

    Public Class EnumLayer
        Implements IEnumLayer

        Private ReadOnly m_items As List(Of ILayer)
        Private m_position As Integer

        Public Sub New(ByVal items As List(Of ILayer))
            m_items = items
        End Sub

        Public Function [Next]() As ILayer Implements IEnumLayer.Next
            If m_position >= m_items.Count Then Return Nothing
            m_position += 1
            Return m_items(m_position - 1)
        End Function

        Public Sub Reset() Implements IEnumLayer.Reset
            m_position = 0
        End Sub
    End Class

    ''' <summary>The selected features of a map, read with Reset/Next.</summary>
    Public Class EnumFeature
        Implements IEnumFeature, ISelection

        Private ReadOnly m_items As List(Of IFeature)
        Private m_position As Integer

        Public Sub New(ByVal items As List(Of IFeature))
            m_items = items
        End Sub

        Public Function [Next]() As IFeature Implements IEnumFeature.Next
            If m_position >= m_items.Count Then Return Nothing
            m_position += 1
            Return m_items(m_position - 1)
        End Function

        Public Sub Reset() Implements IEnumFeature.Reset
            m_position = 0
        End Sub
    End Class

    ''' <summary>A layer of features with its selection, definition expression and display settings.</summary>
    Public Class FeatureLayer
        Implements IGeoFeatureLayer, IFeatureSelection, IFeatureLayerDefinition, IDisplayTable, IGeoDataset, ILegendInfo, IDataset, IDisplayRelationshipClass

        Private m_featureClass As IFeatureClass
        Private m_selection As ISelectionSet
        Private m_name As String

        Public Property Visible() As Boolean = True Implements ILayer.Visible
        Public Property Renderer() As IFeatureRenderer Implements IGeoFeatureLayer.Renderer
        Public Property DisplayField() As String Implements IGeoFeatureLayer.DisplayField
        Public Property DisplayAnnotation() As Boolean Implements IGeoFeatureLayer.DisplayAnnotation
        Public Property RendererPropertyPageClassID() As UID Implements IGeoFeatureLayer.RendererPropertyPageClassID
        Public Property DefinitionExpression() As String = "" Implements IFeatureLayerDefinition.DefinitionExpression
        Private ReadOnly m_annotation As New AnnotateLayerPropertiesCollection()
        Private ReadOnly m_legend As New LegendGroup()

        ''' <summary>The map whose selection events this layer raises.</summary>
        Public Property Map() As Map

        Public Property Name() As String Implements ILayer.Name
            Get
                If m_name Is Nothing AndAlso m_featureClass IsNot Nothing Then Return CType(m_featureClass, IDataset).Name
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public Property FeatureClass() As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return m_featureClass
            End Get
            Set(ByVal value As IFeatureClass)
                m_featureClass = value
                m_selection = Nothing
            End Set
        End Property

        Public ReadOnly Property Valid() As Boolean Implements ILayer.Valid
            Get
                Return m_featureClass IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property AreaOfInterest() As IEnvelope Implements ILayer.AreaOfInterest
            Get
                Return Extent
            End Get
        End Property

        Private Function Filtered(ByVal filter As IQueryFilter) As IQueryFilter
            If String.IsNullOrEmpty(DefinitionExpression) Then Return filter
            Dim combined As IQueryFilter = If(TypeOf filter Is ISpatialFilter, New SpatialFilter() With {.Geometry = CType(filter, ISpatialFilter).Geometry, .SpatialRel = CType(filter, ISpatialFilter).SpatialRel, .GeometryField = CType(filter, ISpatialFilter).GeometryField}, New QueryFilter())
            Dim where = If(filter Is Nothing, "", filter.WhereClause)
            combined.WhereClause = If(where = "", DefinitionExpression, "(" & DefinitionExpression & ") AND (" & where & ")")
            Return combined
        End Function

        Public Function Search(ByVal queryFilter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor Implements IFeatureLayer.Search
            Return m_featureClass.Search(Filtered(queryFilter), recycling)
        End Function

        Public ReadOnly Property AnnotationProperties() As IAnnotateLayerPropertiesCollection Implements IGeoFeatureLayer.AnnotationProperties
            Get
                Return m_annotation
            End Get
        End Property

        Public Property SelectionSet() As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                If m_selection Is Nothing Then m_selection = m_featureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionEmpty, Nothing)
                Return m_selection
            End Get
            Set(ByVal value As ISelectionSet)
                m_selection = value
            End Set
        End Property

        Public Sub Add(ByVal Feature As IFeature) Implements IFeatureSelection.Add
            SelectionSet.Add(Feature.OID)
        End Sub

        Public Sub Clear() Implements IFeatureSelection.Clear
            m_selection = Nothing
        End Sub

        Public Sub SelectFeatures(ByVal Filter As IQueryFilter, ByVal Method As esriSelectionResultEnum, ByVal justOne As Boolean) Implements IFeatureSelection.SelectFeatures
            Dim found = m_featureClass.Select(Filtered(Filter), esriSelectionType.esriSelectionTypeIDSet, If(justOne, esriSelectionOption.esriSelectionOptionOnlyOne, esriSelectionOption.esriSelectionOptionNormal), Nothing)
            ' Only the add method is honoured. Every other method, including subtract, intersect
            ' and exclusive-or, replaces the selection with the new result, whereas the host
            ' combines the two sets as the method asks.
            If Method = esriSelectionResultEnum.esriSelectionResultAdd AndAlso m_selection IsNot Nothing Then
                Dim ids = found.IDs
                Dim id = ids.Next()
                While id >= 0
                    m_selection.Add(id)
                    id = ids.Next()
                End While
            Else
                m_selection = found
            End If
            ' The map is told of the change only when Map has been set on this layer; a layer
            ' never given a map changes its selection silently.
            If Map IsNot Nothing Then Map.OnSelectionChanged()
        End Sub

        ''' <summary>The table the layer shows: its feature class, or the result of its joins.</summary>
        Private ReadOnly m_joins As New List(Of KeyValuePair(Of MemoryRelationshipClass, esriJoinType))

        ''' <summary>Joins a relationship class to the layer's table; Nothing removes every join.</summary>
        Public Sub DisplayRelationshipClass(ByVal relClass As IRelationshipClass, ByVal JoinType As esriJoinType) Implements IDisplayRelationshipClass.DisplayRelationshipClass
            If relClass Is Nothing Then m_joins.Clear() Else m_joins.Add(New KeyValuePair(Of MemoryRelationshipClass, esriJoinType)(CType(relClass, MemoryRelationshipClass), JoinType))
        End Sub

        Public ReadOnly Property RelationshipClass() As IRelationshipClass Implements IDisplayRelationshipClass.RelationshipClass
            Get
                Return If(m_joins.Count = 0, Nothing, m_joins(m_joins.Count - 1).Key)
            End Get
        End Property

        Public ReadOnly Property DisplayTable() As ITable Implements IDisplayTable.DisplayTable
            Get
                Return If(m_joins.Count = 0, CType(m_featureClass, ITable), JoinedTable.Build(CType(m_featureClass, Table), m_joins))
            End Get
        End Property

        Public Function SearchDisplayTable(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements IDisplayTable.SearchDisplayTable
            Return DisplayTable.Search(QueryFilter, Recycling)
        End Function

        Public ReadOnly Property Extent() As IEnvelope Implements IGeoDataset.Extent
            Get
                Return CType(m_featureClass, IGeoDataset).Extent
            End Get
        End Property

        Public ReadOnly Property SpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return CType(m_featureClass, IGeoDataset).SpatialReference
            End Get
        End Property

        Public ReadOnly Property LegendGroup(ByVal index As Integer) As ILegendGroup Implements ILegendInfo.LegendGroup
            Get
                Return m_legend
            End Get
        End Property

        Public ReadOnly Property LegendGroupCount() As Integer Implements ILegendInfo.LegendGroupCount
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property DatasetName() As String Implements IDataset.Name
            Get
                Return CType(m_featureClass, IDataset).Name
            End Get
        End Property

        Public ReadOnly Property BrowseName() As String Implements IDataset.BrowseName
            Get
                Return CType(m_featureClass, IDataset).BrowseName
            End Get
        End Property

        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return CType(m_featureClass, IDataset).Workspace
            End Get
        End Property

        Public ReadOnly Property DatasetType() As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTFeatureClass
            End Get
        End Property

        Public ReadOnly Property FullName() As IName Implements IDataset.FullName
            Get
                Return CType(m_featureClass, IDataset).FullName
            End Get
        End Property

        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return False
        End Function

        Public Sub Delete() Implements IDataset.Delete
        End Sub
    End Class

    Public Class FeatureLayerClass
        Inherits FeatureLayer
    End Class

    Public Class LegendGroup
        Implements ILegendGroup

        Public Property Visible() As Boolean = True Implements ILegendGroup.Visible
    End Class

    Public Class AnnotateLayerProperties
        Implements IAnnotateLayerProperties, ILabelEngineLayerProperties

        Public Property [Class]() As String = "Default" Implements IAnnotateLayerProperties.Class
        Public Property WhereClause() As String = "" Implements IAnnotateLayerProperties.WhereClause
        Public Property Expression() As String = "" Implements ILabelEngineLayerProperties.Expression
        Public Property Symbol() As ITextSymbol Implements ILabelEngineLayerProperties.Symbol
    End Class

    Public Class AnnotateLayerPropertiesCollection
        Implements IAnnotateLayerPropertiesCollection

        Private ReadOnly m_items As New List(Of IAnnotateLayerProperties) From {New AnnotateLayerProperties()}

        Public ReadOnly Property Count() As Integer Implements IAnnotateLayerPropertiesCollection.Count
            Get
                Return m_items.Count
            End Get
        End Property

        ''' <summary>
        ''' Only the properties are filled in. The placed and unplaced element arguments come back
        ''' as passed, whereas the host returns the element collections for that class.
        ''' </summary>
        Public Sub QueryItem(ByVal index As Integer, ByRef properties As IAnnotateLayerProperties, ByRef placedElements As Object, ByRef unplacedElements As Object) Implements IAnnotateLayerPropertiesCollection.QueryItem
            properties = m_items(index)
        End Sub
    End Class

    ''' <summary>A layer showing one grid; identifying a point gives the value of its cell.</summary>
    Public Class RasterLayer
        Implements IRasterLayer, IIdentify, IGeoDataset, IDataset

        Private m_raster As RasterDataset
        Private m_name As String

        Public Property Visible() As Boolean = True Implements ILayer.Visible

        Public Property Name() As String Implements ILayer.Name
            Get
                If m_name Is Nothing AndAlso m_raster IsNot Nothing Then Return m_raster.Name
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public ReadOnly Property Valid() As Boolean Implements ILayer.Valid
            Get
                Return m_raster IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property AreaOfInterest() As IEnvelope Implements ILayer.AreaOfInterest
            Get
                Return m_raster.Extent
            End Get
        End Property

        Public ReadOnly Property Raster() As IRaster Implements IRasterLayer.Raster
            Get
                Return m_raster
            End Get
        End Property

        Public Sub CreateFromDataset(ByVal rasterDataset As IRasterDataset) Implements IRasterLayer.CreateFromDataset
            m_raster = CType(rasterDataset, RasterDataset)
        End Sub

        Public Sub CreateFromRaster(ByVal Raster As IRaster) Implements IRasterLayer.CreateFromRaster
            m_raster = CType(Raster, RasterDataset)
        End Sub

        Public Sub CreateFromFilePath(ByVal path As String) Implements IRasterLayer.CreateFromFilePath
            m_raster = RasterDataset.Open(path)
        End Sub

        ''' <summary>The cell under a point: its value as text, or "NoData"; nothing outside the grid.</summary>
        Public Function Identify(ByVal geom As IGeometry) As IArray Implements IIdentify.Identify
            Dim p = TryCast(geom, IPoint)
            If p Is Nothing Then p = New Point((geom.Envelope.XMin + geom.Envelope.XMax) / 2, (geom.Envelope.YMin + geom.Envelope.YMax) / 2)
            Dim row, column As Integer
            m_raster.CellOf(p.X, p.Y, row, column)
            If row < 0 Then Return Nothing
            Dim v = m_raster.Values(row, column)
            Dim result As New ESRI.ArcGIS.esriSystem.Array()
            result.Add(New RasterIdentifyObj(If(Double.IsNaN(v), "NoData", v.ToString(Globalization.CultureInfo.InvariantCulture)), p))
            Return result
        End Function

        Public ReadOnly Property Extent() As IEnvelope Implements IGeoDataset.Extent
            Get
                Return m_raster.Extent
            End Get
        End Property

        Public ReadOnly Property SpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return m_raster.SpatialReference
            End Get
        End Property

        Public ReadOnly Property DatasetName() As String Implements IDataset.Name
            Get
                Return m_raster.Name
            End Get
        End Property

        Public ReadOnly Property BrowseName() As String Implements IDataset.BrowseName
            Get
                Return m_raster.Name
            End Get
        End Property

        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return CType(m_raster, IDataset).Workspace
            End Get
        End Property

        Public ReadOnly Property DatasetType() As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTRasterDataset
            End Get
        End Property

        Public ReadOnly Property FullName() As IName Implements IDataset.FullName
            Get
                Return Nothing
            End Get
        End Property

        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return False
        End Function

        Public Sub Delete() Implements IDataset.Delete
        End Sub
    End Class

    Public Class RasterLayerClass
        Inherits RasterLayer
    End Class

    Public Class RasterIdentifyObj
        Implements IRasterIdentifyObj

        Private ReadOnly m_tip As String
        Private ReadOnly m_location As IPoint

        Public Sub New(ByVal mapTip As String, ByVal location As IPoint)
            m_tip = mapTip
            m_location = location
        End Sub

        Public ReadOnly Property MapTip() As String Implements IRasterIdentifyObj.MapTip
            Get
                Return m_tip
            End Get
        End Property

        Public ReadOnly Property Location() As IPoint Implements IRasterIdentifyObj.Location
            Get
                Return m_location
            End Get
        End Property
    End Class

    Public Class StandaloneTable
        Implements IStandaloneTable, IDisplayTable

        Public Property Table() As ITable Implements IStandaloneTable.Table

        Private m_name As String

        Public Property Name() As String Implements IStandaloneTable.Name
            Get
                Return If(m_name, If(Table Is Nothing, "", CType(Table, IDataset).Name))
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public ReadOnly Property DisplayTable() As ITable Implements IDisplayTable.DisplayTable
            Get
                Return Table
            End Get
        End Property

        Public Function SearchDisplayTable(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements IDisplayTable.SearchDisplayTable
            Return Table.Search(QueryFilter, Recycling)
        End Function
    End Class

    Public Class StandaloneTableClass
        Inherits StandaloneTable
    End Class

    ''' <summary>A graphic on the map: a shape, a name, a symbol.</summary>
    Public Class ElementBase
        Implements IElement, IElementProperties

        Public Property Geometry() As IGeometry Implements IElement.Geometry
        Public Property Name() As String = "" Implements IElementProperties.Name
    End Class

    Public Class MarkerElement
        Inherits ElementBase
        Implements IMarkerElement

        Public Property Symbol() As IMarkerSymbol Implements IMarkerElement.Symbol
    End Class

    Public Class MarkerElementClass
        Inherits MarkerElement
    End Class

    Public Class LineElement
        Inherits ElementBase
        Implements ILineElement

        Public Property Symbol() As ILineSymbol Implements ILineElement.Symbol
    End Class

    Public Class LineElementClass
        Inherits LineElement
    End Class

    Public Class PolygonElement
        Inherits ElementBase
        Implements IPolygonElement, IFillShapeElement

        Public Property Symbol() As IFillSymbol Implements IFillShapeElement.Symbol
    End Class

    Public Class PolygonElementClass
        Inherits PolygonElement
    End Class

    Public Class UniqueValueRenderer
        Implements IUniqueValueRenderer, IFeatureRenderer

        Private ReadOnly m_fields As New List(Of String)
        Private ReadOnly m_labels As New Dictionary(Of String, String)
        Private ReadOnly m_symbols As New Dictionary(Of String, ISymbol)

        Public Property FieldCount() As Integer Implements IUniqueValueRenderer.FieldCount
            Get
                Return m_fields.Count
            End Get
            Set(ByVal value As Integer)
                While m_fields.Count < value
                    m_fields.Add("")
                End While
            End Set
        End Property

        Public Property Field(ByVal index As Integer) As String Implements IUniqueValueRenderer.Field
            Get
                Return m_fields(index)
            End Get
            Set(ByVal value As String)
                m_fields(index) = value
            End Set
        End Property

        ''' <summary>
        ''' Whether a field holds text is neither stored nor reported: the setter discards its value
        ''' and the getter always gives False. The host keeps the flag set for each field.
        ''' </summary>
        Public Property FieldType(ByVal index As Integer) As Boolean Implements IUniqueValueRenderer.FieldType
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        Public Property DefaultSymbol() As ISymbol Implements IUniqueValueRenderer.DefaultSymbol
        Public Property UseDefaultSymbol() As Boolean Implements IUniqueValueRenderer.UseDefaultSymbol
        Public Property ColorScheme() As String Implements IUniqueValueRenderer.ColorScheme

        Public Property Label(ByVal valueText As String) As String Implements IUniqueValueRenderer.Label
            Get
                Return If(m_labels.ContainsKey(valueText), m_labels(valueText), valueText)
            End Get
            Set(ByVal value As String)
                m_labels(valueText) = value
            End Set
        End Property

        Public Property Symbol(ByVal valueText As String) As ISymbol Implements IUniqueValueRenderer.Symbol
            Get
                Return If(m_symbols.ContainsKey(valueText), m_symbols(valueText), DefaultSymbol)
            End Get
            Set(ByVal value As ISymbol)
                m_symbols(valueText) = value
            End Set
        End Property

        ''' <summary>
        ''' Heading is ignored and the value is not kept in any list of values. The value only
        ''' receives a symbol, so Label still returns the value text until a label is set. The host
        ''' records the value under its heading.
        ''' </summary>
        Public Sub AddValue(ByVal Value As String, ByVal Heading As String, ByVal Symbol As ISymbol) Implements IUniqueValueRenderer.AddValue
            m_symbols(Value) = Symbol
        End Sub
    End Class

    Public Class UniqueValueRendererClass
        Inherits UniqueValueRenderer
    End Class

    ''' <summary>Draws every feature with one symbol, shown in the legend under its label.</summary>
    Public Class SimpleRenderer
        Implements IFeatureRenderer

        Public Property Symbol() As ISymbol
        Public Property Label() As String
    End Class

    ''' <summary>Turns window pixels into map coordinates for the area the window shows.</summary>
    Public Class DisplayTransformation
        Implements IDisplayTransformation

        Private m_bounds As IEnvelope = New Envelope()

        ''' <summary>The size of the window in pixels.</summary>
        Public Property DeviceWidth() As Integer = 800
        ''' <summary>
        ''' The window size is fixed at 800 by 600 pixels unless code sets these two properties. The
        ''' host takes it from the real window.
        ''' </summary>
        Public Property DeviceHeight() As Integer = 600

        Public Property VisibleBounds() As IEnvelope Implements IDisplayTransformation.VisibleBounds
            Get
                Return m_bounds
            End Get
            Set(ByVal value As IEnvelope)
                ' The envelope is kept exactly as given and is not widened to the window's shape.
                ' Scale makes up for this by taking the larger of the two ratios, so any unused
                ' space lies beyond the right or bottom edge of the bounds.
                m_bounds = value
            End Set
        End Property

        ''' <summary>Map units per pixel: the larger of the two ratios, so that all of the bounds show.</summary>
        Private ReadOnly Property Scale() As Double
            Get
                ' With no bounds, one pixel counts as one map unit and the origin is 0,0. For
                ' example, pixel (10, 20) becomes the map point (10, -20), because map Y grows
                ' upward while pixel Y grows downward.
                If m_bounds.IsEmpty Then Return 1
                Return Math.Max(m_bounds.Width / Math.Max(1, DeviceWidth), m_bounds.Height / Math.Max(1, DeviceHeight))
            End Get
        End Property

        Public Function ToMapPoint(ByVal X As Integer, ByVal Y As Integer) As IPoint Implements IDisplayTransformation.ToMapPoint
            Dim left = If(m_bounds.IsEmpty, 0, m_bounds.XMin), top = If(m_bounds.IsEmpty, 0, m_bounds.YMax)
            Return New Point(left + X * Scale, top - Y * Scale)
        End Function

        Public Sub FromMapPoint(ByVal mapPoint As IPoint, ByRef X As Integer, ByRef Y As Integer) Implements IDisplayTransformation.FromMapPoint
            Dim left = If(m_bounds.IsEmpty, 0, m_bounds.XMin), top = If(m_bounds.IsEmpty, 0, m_bounds.YMax)
            X = CInt((mapPoint.X - left) / Scale)
            Y = CInt((top - mapPoint.Y) / Scale)
        End Sub
    End Class

    Public Class ScreenDisplay
        Implements IScreenDisplay

        Private ReadOnly m_transformation As New DisplayTransformation()

        Public ReadOnly Property DisplayTransformation() As IDisplayTransformation Implements IScreenDisplay.DisplayTransformation
            Get
                Return m_transformation
            End Get
        End Property

        Public Property hWnd() As Integer Implements IScreenDisplay.hWnd
    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    ''' <summary>Dissolves features: one output feature per value of the dissolve field, its shape the union of theirs.</summary>
    Public Class BasicGeoprocessor
        Implements IBasicGeoprocessor

        ''' <summary>
        ''' useSelected and summaryFields are ignored here. The output has only the shape field and
        ''' the dissolve field, whereas the host can dissolve just the selected features and add
        ''' summary statistics fields.
        ''' </summary>
        Public Function Dissolve(ByVal inputTable As ITable, ByVal useSelected As Boolean, ByVal dissolveField As String, ByVal summaryFields As String, ByVal outputName As IDatasetName) As ITable Implements IBasicGeoprocessor.Dissolve
            Dim input = CType(inputTable, IFeatureClass)
            Dim keyIndex = input.FindField(dissolveField)
            Dim shapes As New Dictionary(Of String, IGeometry)
            Dim keys As New Dictionary(Of String, Object)
            Dim cursor = input.Search(Nothing, False)
            Dim f = cursor.NextFeature()
            Do While f IsNot Nothing
                ' A null key is turned into an empty string, so features with a null value and
                ' features with an empty text value merge into one output feature. Its stored key
                ' is whichever of the two was read last.
                Dim key = CStr(If(f.Value(keyIndex), ""))
                keys(key) = f.Value(keyIndex)
                ' The first feature for a key starts the shape from a copy. Each later feature for
                ' that key is unioned into the shape built so far.
                shapes(key) = If(shapes.ContainsKey(key), CType(shapes(key), ITopologicalOperator).Union(f.Shape), f.ShapeCopy)
                f = cursor.NextFeature()
            Loop
            Dim fields As New Fields()
            fields.AddField(CType(CType(input.Fields.Field(input.FindField(input.ShapeFieldName)), IClone).Clone(), IField))
            fields.AddField(CType(CType(input.Fields.Field(keyIndex), IClone).Clone(), IField))
            Dim ws = CType(outputName.WorkspaceName.Open(), IFeatureWorkspace)
            Dim output = ws.CreateFeatureClass(outputName.Name, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, input.ShapeFieldName, "")
            Dim outKey = output.FindField(dissolveField)
            For Each key In shapes.Keys
                Dim nf = output.CreateFeature()
                nf.Shape = shapes(key)
                nf.Value(outKey) = keys(key)
                nf.Store()
            Next
            Return CType(output, ITable)
        End Function
    End Class

    Public Class BasicGeoprocessorClass
        Inherits BasicGeoprocessor
    End Class

End Namespace
