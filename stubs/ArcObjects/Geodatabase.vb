' Stand-in for the host's ESRI.ArcGIS.Geodatabase: the contracts of workspaces, datasets, tables,
' feature classes, rows, cursors, fields, filters and domains, and the geoprocessing value contracts
' that live in this namespace. The classes that hold the data are in GeodatabaseData.vb.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
        esriFieldTypeBlob = 8
        esriFieldTypeRaster = 9
        esriFieldTypeGUID = 10
        esriFieldTypeGlobalID = 11
        esriFieldTypeXML = 12
    End Enum

    ''' <summary>
    ''' Only some of the library's dataset types are listed here, such as topologies, TINs and
    ''' geometric networks being absent, so code built against this stub cannot name them; the
    ''' listed members keep the library's numeric values.
    ''' </summary>
    Public Enum esriDatasetType
        esriDTAny = 1
        esriDTContainer = 2
        esriDTGeo = 3
        esriDTFeatureDataset = 4
        esriDTFeatureClass = 5
        esriDTTable = 10
        esriDTRelationshipClass = 11
        esriDTRasterDataset = 12
        esriDTRasterBand = 13
        esriDTRasterCatalog = 16
    End Enum

    Public Enum esriWorkspaceType
        esriFileSystemWorkspace = 0
        esriLocalDatabaseWorkspace = 1
        esriRemoteDatabaseWorkspace = 2
    End Enum

    Public Enum esriSpatialRelEnum
        esriSpatialRelUndefined = 0
        esriSpatialRelIntersects = 1
        esriSpatialRelEnvelopeIntersects = 2
        esriSpatialRelIndexIntersects = 3
        esriSpatialRelTouches = 4
        esriSpatialRelOverlaps = 5
        esriSpatialRelCrosses = 6
        esriSpatialRelWithin = 7
        esriSpatialRelContains = 8
        esriSpatialRelRelation = 9
    End Enum

    Public Enum esriSelectionType
        esriSelectionTypeIDSet = 1
        esriSelectionTypeSnapshot = 2
        esriSelectionTypeHybrid = 3
    End Enum

    Public Enum esriSelectionOption
        esriSelectionOptionNormal = 1
        esriSelectionOptionOnlyOne = 2
        esriSelectionOptionEmpty = 3
    End Enum

    ''' <summary>
    ''' Only simple, simple junction, simple edge and annotation feature types exist here, while the
    ''' library also defines complex junctions, complex edges, dimensions and others, so any code
    ''' that switches on this enum sees fewer cases than the real one.
    ''' </summary>
    Public Enum esriFeatureType
        esriFTSimple = 1
        esriFTSimpleJunction = 7
        esriFTSimpleEdge = 8
        esriFTAnnotation = 11
    End Enum

    Public Enum esriRelCardinality
        esriRelCardinalityOneToOne = 1
        esriRelCardinalityOneToMany = 2
        esriRelCardinalityManyToMany = 3
    End Enum

    Public Interface IField
        ReadOnly Property Name() As String
        ReadOnly Property AliasName() As String
        ReadOnly Property Type() As esriFieldType
        ReadOnly Property Length() As Integer
        ReadOnly Property Precision() As Integer
        ReadOnly Property Scale() As Integer
        ReadOnly Property IsNullable() As Boolean
        ReadOnly Property Editable() As Boolean
        ReadOnly Property Domain() As IDomain
        ReadOnly Property GeometryDef() As IGeometryDef
        ReadOnly Property DefaultValue() As Object
    End Interface

    Public Interface IFieldEdit
        Inherits IField
        Shadows Property Name() As String
        Shadows Property AliasName() As String
        Shadows Property Type() As esriFieldType
        Shadows Property Length() As Integer
        Shadows Property Precision() As Integer
        Shadows Property Scale() As Integer
        Shadows Property IsNullable() As Boolean
        Shadows Property Editable() As Boolean
        Shadows Property Domain() As IDomain
        Shadows Property GeometryDef() As IGeometryDef
        Shadows Property DefaultValue() As Object
    End Interface

    Public Interface IFields
        ReadOnly Property FieldCount() As Integer
        ReadOnly Property Field(ByVal index As Integer) As IField
        Function FindField(ByVal Name As String) As Integer
        Function FindFieldByAliasName(ByVal Name As String) As Integer
    End Interface

    Public Interface IFieldsEdit
        Inherits IFields
        Sub AddField(ByVal Field As IField)
        Sub DeleteAllFields()
    End Interface

    Public Interface IGeometryDef
        ReadOnly Property GeometryType() As esriGeometryType
        ReadOnly Property SpatialReference() As ISpatialReference
        ReadOnly Property HasZ() As Boolean
        ReadOnly Property HasM() As Boolean
    End Interface

    Public Interface IGeometryDefEdit
        Inherits IGeometryDef
        Shadows Property GeometryType() As esriGeometryType
        Shadows Property SpatialReference() As ISpatialReference
        Shadows Property HasZ() As Boolean
        Shadows Property HasM() As Boolean
    End Interface

    Public Interface IDomain
        Property Name() As String
        Property Description() As String
        Property FieldType() As esriFieldType
    End Interface

    Public Interface ICodedValueDomain
        Inherits IDomain
        ReadOnly Property CodeCount() As Integer
        Shadows ReadOnly Property Name(ByVal index As Integer) As String
        ReadOnly Property Value(ByVal index As Integer) As Object
        Sub AddCode(ByVal Value As Object, ByVal Name As String)
    End Interface

    ''' <summary>
    ''' The library's IWorkspace also offers ExecuteSQL, DatasetNames, IsDirectory and
    ''' ConnectionProperties; this stub leaves them out, so code that calls them will not compile
    ''' against it.
    ''' </summary>
    Public Interface IWorkspace
        ReadOnly Property PathName() As String
        ReadOnly Property Type() As esriWorkspaceType
        ReadOnly Property WorkspaceFactory() As IWorkspaceFactory
        ReadOnly Property Datasets(ByVal datasetType As esriDatasetType) As IEnumDataset
        Function Exists() As Boolean
    End Interface

    ''' <summary>
    ''' Opening or creating relationship classes is part of the library's IFeatureWorkspace but is
    ''' not declared here, so related tables can only be reached through IRelationshipClass values
    ''' obtained some other way.
    ''' </summary>
    Public Interface IFeatureWorkspace
        Function OpenTable(ByVal Name As String) As ITable
        Function OpenFeatureClass(ByVal Name As String) As IFeatureClass
        Function OpenFeatureDataset(ByVal Name As String) As IFeatureDataset
        Function CreateTable(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal ConfigKeyword As String) As ITable
        Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, ByVal ConfigKeyword As String) As IFeatureClass
        Function CreateFeatureDataset(ByVal Name As String, ByVal SpatialReference As ISpatialReference) As IFeatureDataset
        Function CreateQueryDef() As IQueryDef
    End Interface

    Public Interface IWorkspaceDomains
        Function DomainByName(ByVal Name As String) As IDomain
        Function AddDomain(ByVal Domain As IDomain) As Integer
        ReadOnly Property Domains() As IEnumDomain
    End Interface

    Public Interface IEnumDomain
        Function [Next]() As IDomain
        Sub Reset()
    End Interface

    Public Interface IWorkspaceFactory
        Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
        Function Open(ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace
        Function Create(ByVal parentDirectory As String, ByVal Name As String, ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspaceName
        Function IsWorkspace(ByVal fileName As String) As Boolean
        ReadOnly Property WorkspaceType() As esriWorkspaceType
    End Interface

    Public Interface IScratchWorkspaceFactory
        ReadOnly Property DefaultScratchWorkspace() As IWorkspace
    End Interface

    Public Interface IWorkspaceName
        Inherits IName
        Property PathName() As String
        Property WorkspaceFactoryProgID() As String
    End Interface

    Public Interface IDatasetName
        Property Name() As String
        Property WorkspaceName() As IWorkspaceName
    End Interface

    Public Interface IFeatureClassName
        Property FeatureType() As esriFeatureType
        Property ShapeType() As esriGeometryType
        Property ShapeFieldName() As String
    End Interface

    Public Interface IDataset
        ReadOnly Property Name() As String
        ReadOnly Property BrowseName() As String
        ReadOnly Property Workspace() As IWorkspace
        ReadOnly Property Type() As esriDatasetType
        ReadOnly Property FullName() As IName
        Function CanDelete() As Boolean
        Sub Delete()
    End Interface

    Public Interface IDERasterDataset
        Inherits IDEGeoDataset
    End Interface

    Public Interface IDERasterCatalog
        Inherits IDEGeoDataset
    End Interface

    Public Interface IFeatureSort
    End Interface

    ''' <summary>
    ''' This interface declares no members, unlike the library, where IRowChanges reports
    ''' ValueChanged and OriginalValue for each field of an edited row.
    ''' </summary>
    Public Interface IRowChanges
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property Extent() As IEnvelope
        ReadOnly Property SpatialReference() As ISpatialReference
    End Interface

    Public Interface IFeatureDataset
        Inherits IDataset
    End Interface

    Public Interface IEnumDataset
        Function [Next]() As IDataset
        Sub Reset()
    End Interface

    Public Interface IClass
        ReadOnly Property Fields() As IFields
        Function FindField(ByVal Name As String) As Integer
        Sub AddField(ByVal Field As IField)
        Sub DeleteField(ByVal Field As IField)
        ReadOnly Property HasOID() As Boolean
        ReadOnly Property OIDFieldName() As String
        ReadOnly Property CLSID() As UID
        ReadOnly Property EXTCLSID() As UID
    End Interface

    Public Interface IObjectClass
        Inherits IClass
        ReadOnly Property AliasName() As String
        ReadOnly Property ObjectClassID() As Integer
    End Interface

    ''' <summary>
    ''' The library's ITable also has CreateRowBuffer, GetRows and UpdateSearchedRows, none of which
    ''' this stub declares, so bulk inserts here must go through CreateRow or an insert cursor's
    ''' buffer.
    ''' </summary>
    Public Interface ITable
        Inherits IClass
        Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Function Update(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
        Function Insert(ByVal useBuffering As Boolean) As ICursor
        Function CreateRow() As IRow
        Function GetRow(ByVal OID As Integer) As IRow
        Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer
        Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter)
        Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
    End Interface

    Public Interface IFeatureClass
        Inherits IObjectClass
        ReadOnly Property ShapeType() As esriGeometryType
        ReadOnly Property ShapeFieldName() As String
        ReadOnly Property FeatureType() As esriFeatureType
        ReadOnly Property FeatureDataset() As IFeatureDataset
        ReadOnly Property AreaField() As IField
        ReadOnly Property LengthField() As IField
        Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function Update(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function Insert(ByVal useBuffering As Boolean) As IFeatureCursor
        Function CreateFeature() As IFeature
        Function CreateFeatureBuffer() As IFeatureBuffer
        Function GetFeature(ByVal ID As Integer) As IFeature
        Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer
        Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
    End Interface

    Public Interface IRowBuffer
        Property Value(ByVal Index As Integer) As Object
        ReadOnly Property Fields() As IFields
    End Interface

    Public Interface IRow
        Inherits IRowBuffer
        ReadOnly Property OID() As Integer
        ReadOnly Property HasOID() As Boolean
        ReadOnly Property Table() As ITable
        Sub Store()
        Sub Delete()
    End Interface

    Public Interface IObject
        Inherits IRow
        ReadOnly Property [Class]() As IObjectClass
    End Interface

    Public Interface IFeatureBuffer
        Inherits IRowBuffer
        Property Shape() As IGeometry
    End Interface

    Public Interface IFeature
        Inherits IObject
        Property Shape() As IGeometry
        ReadOnly Property ShapeCopy() As IGeometry
        ReadOnly Property Extent() As IEnvelope
        ReadOnly Property FeatureType() As esriFeatureType
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
        Function InsertRow(ByVal buffer As IRowBuffer) As Object
        Sub UpdateRow(ByVal Row As IRow)
        Sub DeleteRow()
        Sub Flush()
        ReadOnly Property Fields() As IFields
        Function FindField(ByVal Name As String) As Integer
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
        Function InsertFeature(ByVal buffer As IFeatureBuffer) As Object
        Sub UpdateFeature(ByVal Feature As IFeature)
        Sub DeleteFeature()
        Sub Flush()
        ReadOnly Property Fields() As IFields
        Function FindField(ByVal Name As String) As Integer
    End Interface

    Public Interface IEnumFeature
        Function [Next]() As IFeature
        Sub Reset()
    End Interface

    Public Interface IEnumIDs
        Function [Next]() As Integer
        Sub Reset()
    End Interface

    Public Interface ISelectionSet
        ReadOnly Property Count() As Integer
        ReadOnly Property IDs() As IEnumIDs
        ReadOnly Property Target() As ITable
        Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor)
        Sub Add(ByVal OID As Integer)
        Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
    End Interface

    ''' <summary>
    ''' Only WhereClause and SubFields are declared, whereas the library's IQueryFilter also has
    ''' AddField and OutputSpatialReference, so subfield lists must be set as one string here.
    ''' </summary>
    Public Interface IQueryFilter
        Property WhereClause() As String
        Property SubFields() As String
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry() As IGeometry
        Property GeometryField() As String
        Property SpatialRel() As esriSpatialRelEnum
    End Interface

    Public Interface IQueryDef
        Property Tables() As String
        Property SubFields() As String
        Property WhereClause() As String
        Function Evaluate() As ICursor
    End Interface

    Public Interface ITableSort
        Property Table() As ITable
        Property Fields() As String
        Property Ascending(ByVal Field As String) As Boolean
        Property QueryFilter() As IQueryFilter
        Sub Sort(ByVal TrackCancel As ITrackCancel)
        ReadOnly Property Rows() As ICursor
    End Interface

    Public Interface IRelationshipClass
        Function GetObjectsRelatedToObject(ByVal anObject As IObject) As ISet
    End Interface

    Public Interface IDisplayTable
        ReadOnly Property DisplayTable() As ITable
        Function SearchDisplayTable(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
    End Interface

    Public Interface IFeatureEdit
        Function Split(ByVal geometry As IGeometry) As ISet
    End Interface

    Public Interface IControlPrecision2
        Property IsHighPrecision() As Boolean
    End Interface

    Public Interface INetworkCollection
        ReadOnly Property GeometricNetworkCount() As Integer
    End Interface

    Public Interface IRaster
    End Interface

    Public Interface IRasterDataset
        Function CreateDefaultRaster() As IRaster
    End Interface

    ' The geoprocessing value contracts that the host keeps in this namespace.

    Public Interface IGPMessage
        ReadOnly Property Description() As String
        ReadOnly Property ErrorCode() As Integer
        ReadOnly Property Type() As Integer
        ReadOnly Property IsError() As Boolean
    End Interface

    Public Interface IGPMessages
        Inherits IGPMessage
        ReadOnly Property Count() As Integer
        Function GetMessage(ByVal index As Integer) As IGPMessage
        Sub AddMessage(ByVal message As String)
        Sub AddWarning(ByVal message As String)
        Sub AddError(ByVal errorCode As Integer, ByVal message As String)
        Sub AddAbort(ByVal message As String)
        Sub ReplaceError(ByVal index As Integer, ByVal errorCode As Integer, ByVal message As String)
        ReadOnly Property MaxSeverity() As Integer
        Sub Clear()
    End Interface

    Public Interface IGPValue
        ReadOnly Property DataType() As IGPDataType
        Function GetAsText() As String
        Function SetAsText(ByVal text As String) As IGPMessage
        ReadOnly Property IsEmpty() As Boolean
        Sub Empty()
    End Interface

    Public Interface IGPDataType
        ReadOnly Property Name() As String
        ReadOnly Property DisplayName() As String
        Function CreateValue(ByVal text As String) As IGPValue
    End Interface

    Public Interface IGPDomain
        Function MemberOf(ByVal Value As IGPValue) As IGPMessage
    End Interface

    Public Interface IDataElement
        Property Name() As String
        Property CatalogPath() As String
        Function GetPath() As String
        Function GetBaseName() As String
    End Interface

    Public Interface IDETable
        Inherits IDataElement
        Property Fields() As IFields
        Property OIDFieldName() As String
    End Interface

    Public Interface IDEGeoDataset
        Inherits IDataElement
        Property Extent() As IEnvelope
        Property SpatialReference() As ISpatialReference
    End Interface

    Public Interface IDEFeatureClass
        Inherits IDETable, IDEGeoDataset
        Property ShapeType() As esriGeometryType
        Property FeatureType() As esriFeatureType
        Property ShapeFieldName() As String
    End Interface

End Namespace
