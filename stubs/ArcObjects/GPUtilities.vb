' Stand-in for the host's geoprocessing utilities and geoprocessor (ESRI.ArcGIS.Geoprocessing): values
' are turned into datasets, layers and tables of the running application's map or of the disk; the
' geoprocessor runs the system tools registered with it, each by a small real implementation.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>The description of a dataset: its path, name and (for tables) fields.</summary>
    Public Class DataElement
        Implements IDEFeatureClass

        Public Property Name() As String = "" Implements IDataElement.Name
        Public Property CatalogPath() As String = "" Implements IDataElement.CatalogPath
        Public Property Fields() As IFields = New Fields() Implements IDETable.Fields
        Public Property OIDFieldName() As String = "" Implements IDETable.OIDFieldName
        Public Property Extent() As IEnvelope Implements IDEGeoDataset.Extent
        Public Property SpatialReference() As ISpatialReference Implements IDEGeoDataset.SpatialReference
        Public Property ShapeType() As esriGeometryType Implements IDEFeatureClass.ShapeType
        Public Property FeatureType() As esriFeatureType = esriFeatureType.esriFTSimple Implements IDEFeatureClass.FeatureType
        Public Property ShapeFieldName() As String = "Shape" Implements IDEFeatureClass.ShapeFieldName

        Public Function GetPath() As String Implements IDataElement.GetPath
            Return CatalogPath
        End Function

        Public Function GetBaseName() As String Implements IDataElement.GetBaseName
            Return IO.Path.GetFileNameWithoutExtension(Name)
        End Function

        ''' <summary>The description of an opened dataset.</summary>
        Public Shared Function Describe(ByVal dataset As IDataset) As DataElement
            Dim e As New DataElement() With {.Name = dataset.Name}
            e.CatalogPath = If(dataset.Workspace Is Nothing, dataset.Name, dataset.Workspace.PathName & "\" & dataset.Name)
            If TypeOf dataset Is IClass Then
                e.Fields = CType(dataset, IClass).Fields
                e.OIDFieldName = CType(dataset, IClass).OIDFieldName
            End If
            If TypeOf dataset Is IGeoDataset Then
                e.Extent = CType(dataset, IGeoDataset).Extent
                e.SpatialReference = CType(dataset, IGeoDataset).SpatialReference
            End If
            If TypeOf dataset Is IFeatureClass Then
                e.ShapeType = CType(dataset, IFeatureClass).ShapeType
                e.ShapeFieldName = CType(dataset, IFeatureClass).ShapeFieldName
            End If
            Return e
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    Public Interface IGPUtilities
        Function UnpackGPValue(ByVal value As Object) As IGPValue
        Sub PackGPValue(ByVal value As IGPValue, ByVal param As IGPParameter)
        Function OpenDataset(ByVal value As IGPValue) As Object
        Function OpenDatasetFromLocation(ByVal catalogPath As String) As Object
        Function OpenFeatureClassFromString(ByVal catalogPath As String) As IFeatureClass
        Function OpenTableFromString(ByVal catalogPath As String) As ITable
        Function OpenFromString(ByVal catalogPath As String) As Object
        Sub DecodeFeatureLayer(ByVal value As IGPValue, ByRef featureClass As IFeatureClass, ByRef queryFilter As IQueryFilter)
        Sub DecodeRasterLayer(ByVal value As IGPValue, ByRef raster As Object)
        Sub DecodeTableView(ByVal value As IGPValue, ByRef table As ITable, ByRef queryFilter As IQueryFilter)
        Function DecodeLayer(ByVal value As IGPValue) As ILayer
        Function DecodeDETable(ByVal value As IGPValue) As IDETable
        Function Exists(ByVal value As Object) As Boolean
        Function FindMapLayer(ByVal name As String) As ILayer
        Function FindMapTable(ByVal name As String) As IStandaloneTable
        Function GetMapLayers() As IEnumLayer
        Function CreateParameterValue(ByVal text As String, ByVal dataType As IGPDataType, ByVal direction As esriGPParameterDirection) As IGPValue
        Function CreateDataElement(ByVal catalogPath As String, ByVal dataType As IGPDataType, ByVal container As Object) As IDataElement
        Function FindField(ByVal table As Object, ByVal name As String) As IField
        Function InternalValidate(ByVal parameters As IArray, ByVal values As IArray, ByVal updateValues As Boolean, ByVal validateOutput As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Sub AddToMap(ByVal value As IGPValue, ByVal name As String, ByVal temporary As Boolean, Optional ByVal renderer As Object = Nothing)
        Function CanAddToMap() As Boolean
    End Interface

    Public Interface IGPUtilities2
        Inherits IGPUtilities
        Sub SetupEditSession(ByVal dataset As Object)
        Sub CleanupEditSession(Optional ByVal abort As Boolean = False)
    End Interface

    Public Class GPUtilities
        Implements IGPUtilities2

        Private Shared ReadOnly Property Map() As IMap
            Get
                Dim app = AppRef.Current
                If app Is Nothing Then Return Nothing
                Return CType(app.Document, IMxDocument).FocusMap
            End Get
        End Property

        ''' <summary>The value of a parameter (or the value itself).</summary>
        Public Function UnpackGPValue(ByVal value As Object) As IGPValue Implements IGPUtilities.UnpackGPValue
            If TypeOf value Is IGPParameter Then Return CType(value, IGPParameter).Value
            Return CType(value, IGPValue)
        End Function

        Public Sub PackGPValue(ByVal value As IGPValue, ByVal param As IGPParameter) Implements IGPUtilities.PackGPValue
            CType(param, IGPParameterEdit).Value = value
        End Sub

        ''' <summary>The dataset a value names: a map layer's data, or the dataset at a path.</summary>
        Public Function OpenDataset(ByVal value As IGPValue) As Object Implements IGPUtilities.OpenDataset
            Dim layer = FindMapLayer(value.GetAsText())
            If TypeOf layer Is IFeatureLayer Then Return CType(layer, IFeatureLayer).FeatureClass
            If TypeOf layer Is IRasterLayer Then Return CType(layer, IRasterLayer).Raster
            Return OpenDatasetFromLocation(value.GetAsText())
        End Function

        ''' <summary>The dataset at a path "workspace\name": a feature class, table or grid; Nothing if none.</summary>
        Public Function OpenDatasetFromLocation(ByVal catalogPath As String) As Object Implements IGPUtilities.OpenDatasetFromLocation
            Dim local = catalogPath.Replace("\"c, IO.Path.DirectorySeparatorChar)
            ' Only ASCII grid (.asc) files open as rasters here, so any other raster path is
            ' treated as a table or feature class. ArcObjects opens every raster format it
            ' supports.
            If local.EndsWith(".asc", StringComparison.OrdinalIgnoreCase) OrElse IO.File.Exists(local & ".asc") Then Return RasterDataset.Open(local)
            ' Inside a geodatabase the workspace is the .gdb or .mdb part, whatever feature dataset follows it.
            Dim database = System.Text.RegularExpressions.Regex.Match(local, "^.*?\.(gdb|mdb)(?=[\\/]|$)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim folder = If(database.Success, database.Value, IO.Path.GetDirectoryName(local))
            If String.IsNullOrEmpty(folder) Then Return Nothing
            Dim name = If(database.Success, IO.Path.GetFileName(local), IO.Path.GetFileNameWithoutExtension(local))
            Dim ws = CType(WorkspaceFactoryBase.OpenPath(folder), ESRI.ArcGIS.Geodatabase.Workspace)
            Return ws.OpenTableOrClass(name)
        End Function

        Public Function OpenFeatureClassFromString(ByVal catalogPath As String) As IFeatureClass Implements IGPUtilities.OpenFeatureClassFromString
            Return TryCast(OpenDatasetFromLocation(catalogPath), IFeatureClass)
        End Function

        Public Function OpenTableFromString(ByVal catalogPath As String) As ITable Implements IGPUtilities.OpenTableFromString
            Return TryCast(OpenDatasetFromLocation(catalogPath), ITable)
        End Function

        ''' <summary>A workspace or a dataset, whichever the path names.</summary>
        Public Function OpenFromString(ByVal catalogPath As String) As Object Implements IGPUtilities.OpenFromString
            Dim local = catalogPath.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If IO.Directory.Exists(local) OrElse local.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) OrElse local.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) Then Return WorkspaceFactoryBase.OpenPath(catalogPath)
            Return OpenDatasetFromLocation(catalogPath)
        End Function

        Public Sub DecodeFeatureLayer(ByVal value As IGPValue, ByRef featureClass As IFeatureClass, ByRef queryFilter As IQueryFilter) Implements IGPUtilities.DecodeFeatureLayer
            Dim layer = TryCast(FindMapLayer(value.GetAsText()), IFeatureLayer)
            featureClass = If(layer Is Nothing, OpenFeatureClassFromString(value.GetAsText()), layer.FeatureClass)
            Dim definition = TryCast(layer, IFeatureLayerDefinition)
            queryFilter = If(definition Is Nothing OrElse definition.DefinitionExpression = "", Nothing, New QueryFilter() With {.WhereClause = definition.DefinitionExpression})
        End Sub

        Public Sub DecodeRasterLayer(ByVal value As IGPValue, ByRef raster As Object) Implements IGPUtilities.DecodeRasterLayer
            Dim layer = TryCast(FindMapLayer(value.GetAsText()), IRasterLayer)
            raster = If(layer Is Nothing, OpenDatasetFromLocation(value.GetAsText()), layer.Raster)
        End Sub

        Public Sub DecodeTableView(ByVal value As IGPValue, ByRef table As ITable, ByRef queryFilter As IQueryFilter) Implements IGPUtilities.DecodeTableView
            Dim standalone = FindMapTable(value.GetAsText())
            Dim layer = TryCast(FindMapLayer(value.GetAsText()), IFeatureLayer)
            table = If(standalone IsNot Nothing, standalone.Table, If(layer IsNot Nothing, CType(layer.FeatureClass, ITable), OpenTableFromString(value.GetAsText())))
            ' The filter is always Nothing here, so a layer's definition expression is dropped and
            ' the whole table comes back. In ArcObjects the returned filter carries the table
            ' view's definition query.
            queryFilter = Nothing
        End Sub

        ''' <summary>The map layer a value names, or a new layer on the dataset at its path.</summary>
        Public Function DecodeLayer(ByVal value As IGPValue) As ILayer Implements IGPUtilities.DecodeLayer
            Dim layer = FindMapLayer(value.GetAsText())
            If layer IsNot Nothing Then Return layer
            Dim data = OpenDatasetFromLocation(value.GetAsText())
            If TypeOf data Is IFeatureClass Then Return New FeatureLayer() With {.FeatureClass = CType(data, IFeatureClass)}
            If TypeOf data Is RasterDataset Then
                Dim r As New RasterLayer()
                r.CreateFromRaster(CType(data, IRaster))
                Return r
            End If
            Return Nothing
        End Function

        Public Function DecodeDETable(ByVal value As IGPValue) As IDETable Implements IGPUtilities.DecodeDETable
            If TypeOf value Is IDETable Then Return CType(value, IDETable)
            Dim data = TryCast(OpenDataset(value), IDataset)
            Return If(data Is Nothing, New DataElement() With {.CatalogPath = value.GetAsText(), .Name = IO.Path.GetFileName(value.GetAsText())}, DataElement.Describe(data))
        End Function

        Public Function Exists(ByVal value As Object) As Boolean Implements IGPUtilities.Exists
            Dim text = If(TypeOf value Is IGPValue, CType(value, IGPValue).GetAsText(), CStr(value))
            Return FindMapLayer(text) IsNot Nothing OrElse FindMapTable(text) IsNot Nothing OrElse OpenDatasetFromLocation(text) IsNot Nothing
        End Function

        Public Function FindMapLayer(ByVal name As String) As ILayer Implements IGPUtilities.FindMapLayer
            If Map Is Nothing Then Return Nothing
            For i As Integer = 0 To Map.LayerCount - 1
                If Map.Layer(i).Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then Return Map.Layer(i)
            Next
            Return Nothing
        End Function

        Public Function FindMapTable(ByVal name As String) As IStandaloneTable Implements IGPUtilities.FindMapTable
            Dim tables = TryCast(Map, IStandaloneTableCollection)
            If tables Is Nothing Then Return Nothing
            For i As Integer = 0 To tables.StandaloneTableCount - 1
                If tables.StandaloneTable(i).Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then Return tables.StandaloneTable(i)
            Next
            Return Nothing
        End Function

        Public Function GetMapLayers() As IEnumLayer Implements IGPUtilities.GetMapLayers
            If Map Is Nothing Then Return New EnumLayer(New List(Of ILayer))
            Return Map.Layers(Nothing, True)
        End Function

        Public Function CreateParameterValue(ByVal text As String, ByVal dataType As IGPDataType, ByVal direction As esriGPParameterDirection) As IGPValue Implements IGPUtilities.CreateParameterValue
            Return dataType.CreateValue(text)
        End Function

        Public Function CreateDataElement(ByVal catalogPath As String, ByVal dataType As IGPDataType, ByVal container As Object) As IDataElement Implements IGPUtilities.CreateDataElement
            Dim data = TryCast(OpenDatasetFromLocation(catalogPath), IDataset)
            If data IsNot Nothing Then Return DataElement.Describe(data)
            Return New DataElement() With {.CatalogPath = catalogPath, .Name = IO.Path.GetFileName(catalogPath.Replace("\"c, IO.Path.DirectorySeparatorChar))}
        End Function

        Public Function FindField(ByVal table As Object, ByVal name As String) As IField Implements IGPUtilities.FindField
            Dim fields = If(TypeOf table Is IDETable, CType(table, IDETable).Fields, CType(table, IClass).Fields)
            Dim i = fields.FindField(name)
            Return If(i < 0, Nothing, fields.Field(i))
        End Function

        ''' <summary>
        ''' Checks every parameter's value: a required one must be set, a value must belong to its
        ''' domain, an input dataset must exist. One message per parameter, in order.
        ''' </summary>
        Public Function InternalValidate(ByVal parameters As IArray, ByVal values As IArray, ByVal updateValues As Boolean, ByVal validateOutput As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPUtilities.InternalValidate
            ' updateValues, validateOutput and envMgr are ignored in this stub. No value is
            ' updated, output parameters get no further check, and no environment is read, whereas
            ' ArcObjects honours each of these when asked.
            Dim messages As New GPMessages()
            For i As Integer = 0 To parameters.Count - 1
                Dim p = CType(parameters.Element(i), IGPParameter)
                Dim v = UnpackGPValue(If(values Is Nothing, p, values.Element(i)))
                Dim problem As IGPMessage = Nothing
                If p.ParameterType = esriGPParameterType.esriGPParameterTypeRequired AndAlso (v Is Nothing OrElse v.IsEmpty) Then
                    problem = New GPMessage(2, 735, p.DisplayName & ": value is required")
                ElseIf v IsNot Nothing AndAlso p.Domain IsNot Nothing Then
                    problem = p.Domain.MemberOf(v)
                End If
                If problem Is Nothing AndAlso v IsNot Nothing AndAlso Not v.IsEmpty AndAlso p.Direction = esriGPParameterDirection.esriGPParameterDirectionInput AndAlso IsDatasetType(p.DataType) AndAlso Not Exists(v) Then
                    problem = New GPMessage(2, 732, p.DisplayName & ": dataset " & v.GetAsText() & " does not exist")
                End If
                messages.Add(If(problem, New GPMessage(0, 0, "")))
            Next
            Return messages
        End Function

        Private Shared Function IsDatasetType(ByVal t As IGPDataType) As Boolean
            Return TypeOf t Is GPFeatureLayerType OrElse TypeOf t Is GPRasterLayerType OrElse TypeOf t Is GPTableViewType
        End Function

        ''' <summary>Adds the dataset a value names to the running application's map.</summary>
        Public Sub AddToMap(ByVal value As IGPValue, ByVal name As String, ByVal temporary As Boolean, Optional ByVal renderer As Object = Nothing) Implements IGPUtilities.AddToMap
            ' temporary and renderer are ignored here, so the new layer always gets default
            ' drawing and is not marked temporary. In ArcObjects a renderer given here sets the
            ' layer's symbology.
            If Map Is Nothing Then Return
            Dim existing = FindMapLayer(name)
            If existing IsNot Nothing Then Map.DeleteLayer(existing)
            Dim layer = DecodeLayer(value)
            If layer Is Nothing Then Return
            layer.Name = name
            Map.AddLayer(layer)
        End Sub

        Public Function CanAddToMap() As Boolean Implements IGPUtilities.CanAddToMap
            Return Map IsNot Nothing
        End Function

        Private m_editor As ESRI.ArcGIS.Editor.IEditor

        ''' <summary>Opens an edit session on the dataset's workspace through the application's editor, unless this object's session is still open.</summary>
        Public Sub SetupEditSession(ByVal dataset As Object) Implements IGPUtilities2.SetupEditSession
            Dim app = AppRef.Current
            If app Is Nothing OrElse m_editor IsNot Nothing Then Return
            m_editor = TryCast(app.FindExtensionByCLSID(New UID() With {.Value = "esriEditor.Editor"}), ESRI.ArcGIS.Editor.IEditor)
            If m_editor Is Nothing OrElse m_editor.EditState <> ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then
                m_editor = Nothing
                Return
            End If
            m_editor.StartEditing(CType(dataset, IDataset).Workspace)
            m_editor.StartOperation()
        End Sub

        ''' <summary>Closes the session SetupEditSession opened: saved, or discarded when aborting.</summary>
        Public Sub CleanupEditSession(Optional ByVal abort As Boolean = False) Implements IGPUtilities2.CleanupEditSession
            If m_editor Is Nothing Then Return
            m_editor.StopOperation("")
            m_editor.StopEditing(Not abort)
            m_editor = Nothing
        End Sub
    End Class

    Public Class GPUtilitiesClass
        Inherits GPUtilities
    End Class

    Public Interface IGeoProcessorResult
        ReadOnly Property MaxSeverity() As Integer
        ReadOnly Property MessageCount() As Integer
        Function GetMessage(ByVal index As Integer) As String
        ReadOnly Property ReturnValue() As Object
    End Interface

    Public Interface IGeoProcessor
        Function Execute(ByVal name As String, ByVal parameters As IVariantArray, ByVal trackCancel As ITrackCancel) As IGeoProcessorResult
        Property AddOutputsToMap() As Boolean
        Property OverwriteOutput() As Boolean
        Sub SetEnvironmentValue(ByVal environmentName As String, ByVal value As Object)
        Function GetEnvironmentValue(ByVal environmentName As String) As Object
    End Interface

    Public Class GeoProcessorResult
        Implements IGeoProcessorResult

        Friend ReadOnly Messages As New GPMessages()
        Friend Value As Object

        Public ReadOnly Property MaxSeverity() As Integer Implements IGeoProcessorResult.MaxSeverity
            Get
                Return Messages.MaxSeverity
            End Get
        End Property

        Public ReadOnly Property MessageCount() As Integer Implements IGeoProcessorResult.MessageCount
            Get
                Return Messages.Count
            End Get
        End Property

        Public Function GetMessage(ByVal index As Integer) As String Implements IGeoProcessorResult.GetMessage
            Return Messages.GetMessage(index).Description
        End Function

        Public ReadOnly Property ReturnValue() As Object Implements IGeoProcessorResult.ReturnValue
            Get
                Return Value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Runs tools by name. The system tools the plug-in calls are registered in Tools, each a small
    ''' real implementation; a name with no tool gives an error result.
    ''' </summary>
    Public Class GeoProcessor
        Implements IGeoProcessor

        ''' <summary>A tool: takes the argument list and the result to fill.</summary>
        Public Delegate Sub Tool(ByVal arguments As IVariantArray, ByVal result As GeoProcessorResult)

        Public Shared ReadOnly Tools As New Dictionary(Of String, Tool)(StringComparer.OrdinalIgnoreCase)

        Shared Sub New()
            SystemTools.Register(Tools)
            ArcHydroTools.Register(Tools)
        End Sub

        ''' <summary>The tools run in this session, in order, each with its arguments, as the host's results window lists them.</summary>
        Public Shared ReadOnly Results As New List(Of String)
        Private Shared ReadOnly Environment As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Property AddOutputsToMap() As Boolean = True Implements IGeoProcessor.AddOutputsToMap
        ''' <summary>
        ''' This value is only stored. Execute never reads it, and tools receive only their
        ''' arguments and result, so no output is overwritten or protected because of it. In
        ''' ArcObjects it decides whether existing outputs may be overwritten.
        ''' </summary>
        Public Property OverwriteOutput() As Boolean Implements IGeoProcessor.OverwriteOutput

        ''' <summary>
        ''' trackCancel is neither checked nor handed to the tool, so a run here cannot be
        ''' cancelled, unlike ArcObjects, which stops the tool when its tracker is cancelled.
        ''' </summary>
        Public Function Execute(ByVal name As String, ByVal parameters As IVariantArray, ByVal trackCancel As ITrackCancel) As IGeoProcessorResult Implements IGeoProcessor.Execute
            Dim result As New GeoProcessorResult()
            Dim run As Tool = Nothing
            Results.Add(name & "(" & String.Join(", ", Enumerable.Range(0, If(parameters Is Nothing, 0, parameters.Count)).Select(Function(i) Convert.ToString(parameters.Element(i)))) & ")")
            ' Only names registered in Tools run, while ArcObjects finds any tool in the system
            ' and loaded toolboxes. An unknown name or a failing tool gives an error result here.
            ' In ArcObjects under .NET, Execute throws an exception when the tool fails, with the
            ' messages left on the geoprocessor.
            If Not Tools.TryGetValue(name, run) Then
                result.Messages.AddError(1, "The tool " & name & " is not available.")
                Return result
            End If
            Try
                result.Messages.AddMessage("Executing: " & name)
                run(parameters, result)
                If result.MaxSeverity < 2 Then result.Messages.AddMessage("Succeeded: " & name)
                ' A new output (the result's value) joins the focus map as a layer named after its dataset.
                If AddOutputsToMap AndAlso result.MaxSeverity < 2 AndAlso TypeOf result.Value Is String AndAlso CStr(result.Value) <> "" Then
                    Dim output As New GPString() With {.Value = CStr(result.Value)}, utilities As New GPUtilities()
                    Dim layerName = IO.Path.GetFileNameWithoutExtension(output.Value.Replace("\"c, IO.Path.DirectorySeparatorChar))
                    If utilities.FindMapLayer(layerName) Is Nothing Then utilities.AddToMap(output, layerName, False)
                End If
            Catch ex As Exception
                result.Messages.AddError(1, name & " failed: " & ex.Message)
            End Try
            Return result
        End Function

        Public Sub SetEnvironmentValue(ByVal environmentName As String, ByVal value As Object) Implements IGeoProcessor.SetEnvironmentValue
            Environment(environmentName) = value
        End Sub

        Public Function GetEnvironmentValue(ByVal environmentName As String) As Object Implements IGeoProcessor.GetEnvironmentValue
            Dim value As Object = Nothing
            Return If(Environment.TryGetValue(environmentName, value), value, "")
        End Function
    End Class

    Public Class GeoProcessorClass
        Inherits GeoProcessor
    End Class

End Namespace
