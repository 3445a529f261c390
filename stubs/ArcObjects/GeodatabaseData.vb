' Stand-in for the host's geodatabase data: tables and feature classes are System.Data.DataTables (a
' feature class keeps its shape as well-known text in one column), where clauses are evaluated with
' DataView.RowFilter, spatial filters run the relation through the geometry stand-in. A geodatabase
' (a .gdb folder or an .mdb file) is stored as one XML file written by DataSet.WriteXml with its
' schema, domains in a table of their own; shapefiles are read and written with
' NetTopologySuite.IO.Esri.Shapefile.
Imports System.Data
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports NetTopologySuite.IO

Namespace ESRI.ArcGIS.Geodatabase

    Public Class Field
        Implements IFieldEdit, IClone

        Public Property Name() As String Implements IFieldEdit.Name, IField.Name
        Public Property Type() As esriFieldType Implements IFieldEdit.Type, IField.Type
        Public Property Length() As Integer Implements IFieldEdit.Length, IField.Length
        Public Property Precision() As Integer Implements IFieldEdit.Precision, IField.Precision
        Public Property Scale() As Integer Implements IFieldEdit.Scale, IField.Scale
        Public Property IsNullable() As Boolean = True Implements IFieldEdit.IsNullable, IField.IsNullable
        Public Property Editable() As Boolean = True Implements IFieldEdit.Editable, IField.Editable
        Public Property Domain() As IDomain Implements IFieldEdit.Domain, IField.Domain
        Public Property GeometryDef() As IGeometryDef Implements IFieldEdit.GeometryDef, IField.GeometryDef
        Public Property DefaultValue() As Object Implements IFieldEdit.DefaultValue, IField.DefaultValue

        Private m_alias As String

        Public Property AliasName() As String Implements IFieldEdit.AliasName, IField.AliasName
            Get
                Return If(String.IsNullOrEmpty(m_alias), Name, m_alias)
            End Get
            Set(ByVal value As String)
                m_alias = value
            End Set
        End Property

        Public Function Clone() As IClone Implements IClone.Clone
            Return CType(MemberwiseClone(), Field)
        End Function

        ''' <summary>
        ''' Assign does nothing in this stub, so the field keeps its own properties. In ArcObjects,
        ''' IClone.Assign copies the properties of the given object into this one.
        ''' </summary>
        Public Sub Assign(ByVal src As IClone) Implements IClone.Assign
        End Sub

        Public Function IsEqual(ByVal other As IClone) As Boolean Implements IClone.IsEqual
            ' Two fields count as equal here when only their name and type match; length, alias,
            ' domain and the other properties are not compared. In ArcObjects, IsEqual compares
            ' the objects' properties.
            Return TypeOf other Is Field AndAlso CType(other, Field).Name = Name AndAlso CType(other, Field).Type = Type
        End Function

        Public Function IsIdentical(ByVal other As IClone) As Boolean Implements IClone.IsIdentical
            Return other Is Me
        End Function
    End Class

    Public Class FieldClass
        Inherits Field
    End Class

    Public Class Fields
        Implements IFieldsEdit, IClone

        Friend ReadOnly Items As New List(Of IField)

        Public ReadOnly Property FieldCount() As Integer Implements IFields.FieldCount
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property Field(ByVal index As Integer) As IField Implements IFields.Field
            Get
                Return Items(index)
            End Get
        End Property

        Public Function FindField(ByVal Name As String) As Integer Implements IFields.FindField
            Return Items.FindIndex(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function FindFieldByAliasName(ByVal Name As String) As Integer Implements IFields.FindFieldByAliasName
            Return Items.FindIndex(Function(f) String.Equals(f.AliasName, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub AddField(ByVal Field As IField) Implements IFieldsEdit.AddField
            Items.Add(Field)
        End Sub

        Public Sub DeleteAllFields() Implements IFieldsEdit.DeleteAllFields
            Items.Clear()
        End Sub

        Public Function Clone() As IClone Implements IClone.Clone
            Dim copy As New Fields()
            copy.Items.AddRange(Items)
            Return copy
        End Function

        ''' <summary>
        ''' Assign does nothing in this stub, so the field list is left unchanged. In ArcObjects,
        ''' IClone.Assign copies the given object's properties into the receiver.
        ''' </summary>
        Public Sub Assign(ByVal src As IClone) Implements IClone.Assign
        End Sub

        ''' <summary>
        ''' IsEqual is true here only for the very same object, so two field lists with the same
        ''' fields compare unequal. In ArcObjects, IsEqual compares properties and IsIdentical
        ''' compares identity.
        ''' </summary>
        Public Function IsEqual(ByVal other As IClone) As Boolean Implements IClone.IsEqual
            Return other Is Me
        End Function

        Public Function IsIdentical(ByVal other As IClone) As Boolean Implements IClone.IsIdentical
            Return other Is Me
        End Function
    End Class

    Public Class FieldsClass
        Inherits Fields
    End Class

    Public Class GeometryDef
        Implements IGeometryDefEdit

        Public Property GeometryType() As esriGeometryType Implements IGeometryDefEdit.GeometryType, IGeometryDef.GeometryType
        Public Property SpatialReference() As ISpatialReference Implements IGeometryDefEdit.SpatialReference, IGeometryDef.SpatialReference
        Public Property HasZ() As Boolean Implements IGeometryDefEdit.HasZ, IGeometryDef.HasZ
        Public Property HasM() As Boolean Implements IGeometryDefEdit.HasM, IGeometryDef.HasM
    End Class

    Public Class GeometryDefClass
        Inherits GeometryDef
    End Class

    Public Class CodedValueDomain
        Implements ICodedValueDomain

        Friend ReadOnly Codes As New List(Of Object)
        Friend ReadOnly Names As New List(Of String)

        Public Property Name() As String Implements IDomain.Name
        Public Property Description() As String Implements IDomain.Description
        Public Property FieldType() As esriFieldType = esriFieldType.esriFieldTypeString Implements IDomain.FieldType

        Public ReadOnly Property CodeCount() As Integer Implements ICodedValueDomain.CodeCount
            Get
                Return Codes.Count
            End Get
        End Property

        Public ReadOnly Property CodeName(ByVal index As Integer) As String Implements ICodedValueDomain.Name
            Get
                Return Names(index)
            End Get
        End Property

        Public ReadOnly Property Value(ByVal index As Integer) As Object Implements ICodedValueDomain.Value
            Get
                Return Codes(index)
            End Get
        End Property

        Public Sub AddCode(ByVal Value As Object, ByVal Name As String) Implements ICodedValueDomain.AddCode
            Codes.Add(Value)
            Names.Add(Name)
        End Sub
    End Class

    Public Class CodedValueDomainClass
        Inherits CodedValueDomain
    End Class

    Public Class QueryFilter
        Implements IQueryFilter

        Private m_where As String = ""
        Private m_subFields As String = "*"

        Public Property WhereClause() As String Implements IQueryFilter.WhereClause
            Get
                Return m_where
            End Get
            Set(ByVal value As String)
                m_where = If(value, "")
            End Set
        End Property

        Public Property SubFields() As String Implements IQueryFilter.SubFields
            Get
                Return m_subFields
            End Get
            Set(ByVal value As String)
                m_subFields = value
            End Set
        End Property
    End Class

    Public Class QueryFilterClass
        Inherits QueryFilter
    End Class

    Public Class SpatialFilter
        Inherits QueryFilter
        Implements ISpatialFilter

        Public Property Geometry() As IGeometry Implements ISpatialFilter.Geometry
        Public Property GeometryField() As String Implements ISpatialFilter.GeometryField
        Public Property SpatialRel() As esriSpatialRelEnum = esriSpatialRelEnum.esriSpatialRelIntersects Implements ISpatialFilter.SpatialRel
    End Class

    Public Class SpatialFilterClass
        Inherits SpatialFilter
    End Class

    ''' <summary>Where the data of a workspace is kept on disk.</summary>
    Public Enum WorkspaceKind
        FileGeodatabase
        PersonalGeodatabase
        Shapefiles
        Rasters
        Memory
    End Enum

    ''' <summary>
    ''' A workspace: a geodatabase (one XML file), a folder of shapefiles beside grids, or memory.
    ''' Outside an edit session every change is written at once; inside one, on StopEditing(True).
    ''' </summary>
    Partial Public Class Workspace
        Implements IWorkspace, IFeatureWorkspace, IWorkspaceDomains, IDataset

        Friend ReadOnly Kind As WorkspaceKind
        Private ReadOnly m_path As String
        Private ReadOnly m_factory As IWorkspaceFactory
        Friend ReadOnly Data As New DataSet("Workspace")
        Private ReadOnly m_tables As New Dictionary(Of String, Table)(StringComparer.OrdinalIgnoreCase)
        Private m_snapshot As DataSet
        Private m_editing As Boolean

        ''' <summary>Raised for each row stored for the first time while an edit session is open.</summary>
        Friend Event RowCreated(ByVal row As Row)

        Friend Sub New(ByVal path As String, ByVal kind As WorkspaceKind, ByVal factory As IWorkspaceFactory)
            m_path = path
            ' A folder opened for its grids holds shapefiles too.
            Me.Kind = If(kind = WorkspaceKind.Rasters, WorkspaceKind.Shapefiles, kind)
            m_factory = factory
            Data.EnforceConstraints = False
            Load()
        End Sub

        Private ReadOnly Property StoreFile() As String
            Get
                Return If(Kind = WorkspaceKind.FileGeodatabase, IO.Path.Combine(m_path, "gdb.xml"), m_path)
            End Get
        End Property

        Private Sub Load()
            Select Case Kind
                Case WorkspaceKind.FileGeodatabase, WorkspaceKind.PersonalGeodatabase
                    If IO.File.Exists(StoreFile) Then Data.ReadXml(StoreFile, XmlReadMode.ReadSchema)
                Case WorkspaceKind.Shapefiles
                    If IO.Directory.Exists(m_path) Then
                        For Each shp In IO.Directory.GetFiles(m_path, "*.shp")
                            ShapefileStore.Read(Me, shp)
                        Next
                    End If
            End Select
            If Not Data.Tables.Contains(DomainsTable) Then
                Dim t = Data.Tables.Add(DomainsTable)
                t.Columns.Add("DomainName", GetType(String))
                t.Columns.Add("Code", GetType(String))
                t.Columns.Add("CodeName", GetType(String))
                t.Columns.Add("FieldType", GetType(Integer))
            End If
        End Sub

        Friend Const DomainsTable As String = "GDB_Domains"

        ''' <summary>Writes the workspace to disk unless an edit session keeps the changes.</summary>
        Friend Sub Changed()
            If Not m_editing Then Save()
        End Sub

        Public Sub Save()
            Select Case Kind
                Case WorkspaceKind.FileGeodatabase, WorkspaceKind.PersonalGeodatabase
                    Dim dir = IO.Path.GetDirectoryName(StoreFile)
                    If dir <> "" Then IO.Directory.CreateDirectory(dir)
                    Data.WriteXml(StoreFile, XmlWriteMode.WriteSchema)
                Case WorkspaceKind.Shapefiles
                    For Each t In m_tables.Values.OfType(Of FeatureClass)()
                        ShapefileStore.Write(t, IO.Path.Combine(m_path, t.Name & ".shp"))
                    Next
            End Select
        End Sub

        Friend Sub BeginEdit()
            m_snapshot = Data.Copy()
            m_editing = True
        End Sub

        Friend Sub EndEdit(ByVal save As Boolean)
            m_editing = False
            If save Then
                Me.Save()
            ElseIf m_snapshot IsNot Nothing Then
                For Each t As DataTable In m_snapshot.Tables
                    If Data.Tables.Contains(t.TableName) Then
                        Dim current = Data.Tables(t.TableName)
                        current.Clear()
                        For Each r As DataRow In t.Rows
                            current.ImportRow(r)
                        Next
                    End If
                Next
            End If
            m_snapshot = Nothing
        End Sub

        Friend ReadOnly Property IsEditing() As Boolean
            Get
                Return m_editing
            End Get
        End Property

        Friend Sub OnRowCreated(ByVal row As Row)
            If m_editing Then RaiseEvent RowCreated(row)
        End Sub

        Public ReadOnly Property PathName() As String Implements IWorkspace.PathName
            Get
                Return m_path
            End Get
        End Property

        Public ReadOnly Property Type() As esriWorkspaceType Implements IWorkspace.Type
            Get
                Return m_factory.WorkspaceType
            End Get
        End Property

        Public ReadOnly Property WorkspaceFactory() As IWorkspaceFactory Implements IWorkspace.WorkspaceFactory
            Get
                Return m_factory
            End Get
        End Property

        Public Function Exists() As Boolean Implements IWorkspace.Exists
            Return Kind = WorkspaceKind.Memory OrElse IO.Directory.Exists(m_path) OrElse IO.File.Exists(m_path)
        End Function

        Public ReadOnly Property Datasets(ByVal datasetType As esriDatasetType) As IEnumDataset Implements IWorkspace.Datasets
            Get
                Dim all As New List(Of IDataset)
                For Each t As DataTable In Data.Tables
                    If t.TableName = DomainsTable Then Continue For
                    Dim opened = OpenTableOrClass(t.TableName)
                    Dim isFeature = TypeOf opened Is FeatureClass
                    If datasetType = esriDatasetType.esriDTAny OrElse (datasetType = esriDatasetType.esriDTFeatureClass AndAlso isFeature) OrElse (datasetType = esriDatasetType.esriDTTable AndAlso Not isFeature) Then all.Add(opened)
                Next
                If Kind = WorkspaceKind.Shapefiles AndAlso IO.Directory.Exists(m_path) AndAlso (datasetType = esriDatasetType.esriDTAny OrElse datasetType = esriDatasetType.esriDTRasterDataset) Then
                    For Each gridFile In IO.Directory.GetFiles(m_path, "*.asc")
                        all.Add(CType(ESRI.ArcGIS.DataSourcesRaster.RasterDataset.Open(gridFile), IDataset))
                    Next
                End If
                Return New EnumDataset(all)
            End Get
        End Property

        ''' <summary>The table or feature class of this name, opened once and shared.</summary>
        Public Function OpenTableOrClass(ByVal name As String) As Table
            Dim found As Table = Nothing
            If m_tables.TryGetValue(name, found) Then Return found
            If Not Data.Tables.Contains(name) Then Return Nothing
            Dim dt = Data.Tables(name)
            found = If(dt.ExtendedProperties.ContainsKey("ShapeType"), New FeatureClass(Me, dt), New Table(Me, dt))
            m_tables(name) = found
            Return found
        End Function

        Public Function OpenTable(ByVal Name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Dim t = OpenTableOrClass(BaseName(Name))
            If t Is Nothing Then Throw New COMException("Table " & Name & " not found in " & m_path & ".")
            Return t
        End Function

        Public Function OpenFeatureClass(ByVal Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim fc = TryCast(OpenTableOrClass(BaseName(Name)), FeatureClass)
            If fc Is Nothing Then Throw New COMException("Feature class " & Name & " not found in " & m_path & ".")
            Return fc
        End Function

        Private Shared Function BaseName(ByVal name As String) As String
            name = name.Substring(name.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
            If name.EndsWith(".shp", StringComparison.OrdinalIgnoreCase) OrElse name.EndsWith(".dbf", StringComparison.OrdinalIgnoreCase) Then name = name.Substring(0, name.Length - 4)
            Return name
        End Function

        Public Function OpenFeatureDataset(ByVal Name As String) As IFeatureDataset Implements IFeatureWorkspace.OpenFeatureDataset
            Dim list = CType(Data.ExtendedProperties("FeatureDatasets"), String)
            If list Is Nothing OrElse Not list.Split("|"c).Contains(Name, StringComparer.OrdinalIgnoreCase) Then
                Throw New COMException("Feature dataset " & Name & " not found in " & m_path & ".")
            End If
            Return New FeatureDataset(Me, Name)
        End Function

        Public Function CreateFeatureDataset(ByVal Name As String, ByVal SpatialReference As ISpatialReference) As IFeatureDataset Implements IFeatureWorkspace.CreateFeatureDataset
            Dim list = CType(Data.ExtendedProperties("FeatureDatasets"), String)
            Data.ExtendedProperties("FeatureDatasets") = If(String.IsNullOrEmpty(list), Name, list & "|" & Name)
            Dim sr = TryCast(SpatialReference, CoordinateSystemReference)
            Data.ExtendedProperties("FeatureDatasetSR_" & Name) = If(sr Is Nothing, "", sr.Wkt)
            Changed()
            Return New FeatureDataset(Me, Name)
        End Function

        Public Function CreateTable(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal ConfigKeyword As String) As ITable Implements IFeatureWorkspace.CreateTable
            Dim dt = NewDataTable(Name, Fields)
            Changed()
            Return OpenTableOrClass(dt.TableName)
        End Function

        Public Function CreateFeatureClass(ByVal Name As String, ByVal Fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal FeatureType As esriFeatureType, ByVal ShapeFieldName As String, ByVal ConfigKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            Dim fc = CreateFeatureClassInMemory(Name, Fields, ShapeFieldName)
            Changed()
            Return fc
        End Function

        ''' <summary>Defines a feature class without writing the workspace out.</summary>
        Friend Function CreateFeatureClassInMemory(ByVal Name As String, ByVal Fields As IFields, ByVal ShapeFieldName As String) As IFeatureClass
            Dim dt = NewDataTable(Name, Fields)
            Dim shapeIndex = Fields.FindField(ShapeFieldName)
            Dim def = If(shapeIndex >= 0, Fields.Field(shapeIndex).GeometryDef, Nothing)
            dt.ExtendedProperties("ShapeType") = CStr(CInt(If(def Is Nothing, esriGeometryType.esriGeometryPolygon, def.GeometryType)))
            dt.ExtendedProperties("ShapeField") = ShapeFieldName
            ' Geodatabase classes of lines and polygons keep the length (and area) of their shapes.
            Dim kind = If(def Is Nothing, esriGeometryType.esriGeometryPolygon, def.GeometryType)
            If Me.Kind <> WorkspaceKind.Shapefiles AndAlso (kind = esriGeometryType.esriGeometryPolygon OrElse kind = esriGeometryType.esriGeometryPolyline) AndAlso Not dt.Columns.Contains("Shape_Length") Then
                Table.AddColumn(dt, New Field() With {.Name = "Shape_Length", .Type = esriFieldType.esriFieldTypeDouble})
                If kind = esriGeometryType.esriGeometryPolygon Then Table.AddColumn(dt, New Field() With {.Name = "Shape_Area", .Type = esriFieldType.esriFieldTypeDouble})
            End If
            dt.ExtendedProperties("HasZ") = CStr(def IsNot Nothing AndAlso def.HasZ)
            Dim sr = If(def Is Nothing, Nothing, TryCast(def.SpatialReference, CoordinateSystemReference))
            dt.ExtendedProperties("SpatialReference") = If(sr Is Nothing, "", sr.Wkt)
            Return CType(OpenTableOrClass(dt.TableName), IFeatureClass)
        End Function

        ''' <summary>A new empty table with one column per field; the object ID counts up by itself.</summary>
        Friend Function NewDataTable(ByVal name As String, ByVal fields As IFields) As DataTable
            If Data.Tables.Contains(name) Then Throw New COMException("A table named " & name & " already exists in " & m_path & ".")
            Dim dt = Data.Tables.Add(name)
            For i As Integer = 0 To fields.FieldCount - 1
                Table.AddColumn(dt, fields.Field(i))
            Next
            ' A shapefile (a class made in a folder) keeps at least one attribute besides its shape: the host adds "Id" when none is given.
            If (Kind = WorkspaceKind.Shapefiles OrElse Kind = WorkspaceKind.Rasters) AndAlso dt.Columns.Cast(Of DataColumn)().All(Function(c) Table.FieldTypeOf(c) = esriFieldType.esriFieldTypeGeometry OrElse Table.FieldTypeOf(c) = esriFieldType.esriFieldTypeOID) Then
                Table.AddColumn(dt, New Field() With {.Name = "Id", .Type = esriFieldType.esriFieldTypeInteger})
            End If
            If Not dt.Columns.Cast(Of DataColumn)().Any(Function(c) Table.FieldTypeOf(c) = esriFieldType.esriFieldTypeOID) Then
                Table.AddColumn(dt, New Field() With {.Name = If(Kind = WorkspaceKind.Shapefiles, "FID", "OBJECTID"), .Type = esriFieldType.esriFieldTypeOID})
            End If
            ' Shapefile rows are numbered from 0, geodatabase rows from 1.
            If Kind = WorkspaceKind.Shapefiles Then dt.Columns.Cast(Of DataColumn)().First(Function(c) c.AutoIncrement).AutoIncrementSeed = 0
            Return dt
        End Function

        Friend Sub DropTable(ByVal name As String)
            m_tables.Remove(name)
            If Data.Tables.Contains(name) Then Data.Tables.Remove(name)
            If Kind = WorkspaceKind.Shapefiles Then
                For Each ext In {".shp", ".shx", ".dbf", ".prj"}
                    Dim f = IO.Path.Combine(m_path, name & ext)
                    If IO.File.Exists(f) Then IO.File.Delete(f)
                Next
            End If
            Changed()
        End Sub

        Public Function CreateQueryDef() As IQueryDef Implements IFeatureWorkspace.CreateQueryDef
            Return New QueryDef(Me)
        End Function

        Public Function DomainByName(ByVal Name As String) As IDomain Implements IWorkspaceDomains.DomainByName
            Dim rows = Data.Tables(DomainsTable).Select("DomainName = '" & Name.Replace("'", "''") & "'")
            If rows.Length = 0 Then Return Nothing
            Dim domain As New CodedValueDomain() With {.Name = Name, .FieldType = CType(CInt(rows(0)("FieldType")), esriFieldType)}
            For Each r In rows
                Dim code As Object = r("Code")
                If domain.FieldType <> esriFieldType.esriFieldTypeString Then code = CInt(code)
                domain.AddCode(code, CStr(r("CodeName")))
            Next
            Return domain
        End Function

        Public Function AddDomain(ByVal Domain As IDomain) As Integer Implements IWorkspaceDomains.AddDomain
            Dim coded = CType(Domain, ICodedValueDomain)
            Dim t = Data.Tables(DomainsTable)
            For i As Integer = 0 To coded.CodeCount - 1
                t.Rows.Add(Domain.Name, CStr(coded.Value(i)), coded.Name(i), CInt(Domain.FieldType))
            Next
            Changed()
            Return t.Rows.Count
        End Function

        Public ReadOnly Property Domains() As IEnumDomain Implements IWorkspaceDomains.Domains
            Get
                Dim names = Data.Tables(DomainsTable).AsEnumerable().Select(Function(r) CStr(r("DomainName"))).Distinct()
                Return New EnumDomain(names.Select(Function(n) DomainByName(n)).ToList())
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements IDataset.Name
            Get
                Return IO.Path.GetFileName(m_path.TrimEnd("\"c, "/"c))
            End Get
        End Property

        Public ReadOnly Property BrowseName() As String Implements IDataset.BrowseName
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property DatasetType() As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTContainer
            End Get
        End Property

        Public ReadOnly Property FullName() As IName Implements IDataset.FullName
            Get
                Return New WorkspaceName() With {.PathName = m_path}
            End Get
        End Property

        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return False
        End Function

        Public Sub Delete() Implements IDataset.Delete
            Throw New COMException("A workspace cannot be deleted here.")
        End Sub
    End Class

    ''' <summary>The error the host raises for a failed data call.</summary>
    Public Class COMException
        Inherits System.Runtime.InteropServices.COMException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class EnumDataset
        Implements IEnumDataset

        Private ReadOnly m_items As List(Of IDataset)
        Private m_position As Integer

        Public Sub New(ByVal items As List(Of IDataset))
            m_items = items
        End Sub

        Public Function [Next]() As IDataset Implements IEnumDataset.Next
            If m_position >= m_items.Count Then Return Nothing
            m_position += 1
            Return m_items(m_position - 1)
        End Function

        Public Sub Reset() Implements IEnumDataset.Reset
            m_position = 0
        End Sub
    End Class

    Public Class EnumDomain
        Implements IEnumDomain

        Private ReadOnly m_items As List(Of IDomain)
        Private m_position As Integer

        Public Sub New(ByVal items As List(Of IDomain))
            m_items = items
        End Sub

        Public Function [Next]() As IDomain Implements IEnumDomain.Next
            If m_position >= m_items.Count Then Return Nothing
            m_position += 1
            Return m_items(m_position - 1)
        End Function

        Public Sub Reset() Implements IEnumDomain.Reset
            m_position = 0
        End Sub
    End Class

    ''' <summary>A named group of feature classes in a geodatabase.</summary>
    Public Class FeatureDataset
        Implements IFeatureDataset

        Private ReadOnly m_workspace As Workspace
        Private ReadOnly m_name As String

        Friend Sub New(ByVal workspace As Workspace, ByVal name As String)
            m_workspace = workspace
            m_name = name
        End Sub

        Public ReadOnly Property Name() As String Implements IDataset.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property BrowseName() As String Implements IDataset.BrowseName
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return m_workspace
            End Get
        End Property

        ''' <summary>The spatial reference the dataset was created with, which its feature classes share.</summary>
        Public ReadOnly Property SpatialReference() As ISpatialReference
            Get
                Return CoordinateSystemReference.FromWkt(CStr(m_workspace.Data.ExtendedProperties("FeatureDatasetSR_" & m_name)))
            End Get
        End Property

        Public ReadOnly Property Type() As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTFeatureDataset
            End Get
        End Property

        Public ReadOnly Property FullName() As IName Implements IDataset.FullName
            Get
                ' FullName is Nothing for a feature dataset in this stub. In ArcObjects,
                ' IDataset.FullName returns a name object for the dataset that can reopen it.
                Return Nothing
            End Get
        End Property

        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return True
        End Function

        Public Sub Delete() Implements IDataset.Delete
            ' Deleting only drops the name from the workspace's list of feature datasets; the
            ' feature classes and their rows stay in the workspace. In ArcObjects, deleting a
            ' feature dataset deletes the classes it holds.
            Dim list = CStr(m_workspace.Data.ExtendedProperties("FeatureDatasets")).Split("|"c).Where(Function(n) Not n.Equals(m_name, StringComparison.OrdinalIgnoreCase))
            m_workspace.Data.ExtendedProperties("FeatureDatasets") = String.Join("|", list)
            m_workspace.Changed()
        End Sub
    End Class

    ''' <summary>A table: its rows are the rows of a DataTable, its fields its columns.</summary>
    Public Class Table
        Implements ITable, IObjectClass, IDataset

        Friend ReadOnly Owner As Workspace
        Friend ReadOnly Data As DataTable

        Friend Sub New(ByVal owner As Workspace, ByVal data As DataTable)
            Me.Owner = owner
            Me.Data = data
        End Sub

        Friend Shared Function FieldTypeOf(ByVal c As DataColumn) As esriFieldType
            Return CType(CInt(c.ExtendedProperties("esriFieldType")), esriFieldType)
        End Function

        Friend Shared Sub AddColumn(ByVal dt As DataTable, ByVal f As IField)
            Dim clrType As Type
            Select Case f.Type
                Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID : clrType = GetType(Integer)
                Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble : clrType = GetType(Double)
                Case esriFieldType.esriFieldTypeDate : clrType = GetType(Date)
                Case Else : clrType = GetType(String)
            End Select
            Dim c = dt.Columns.Add(f.Name, clrType)
            c.ExtendedProperties("esriFieldType") = CStr(CInt(f.Type))
            c.ExtendedProperties("AliasName") = f.AliasName
            c.ExtendedProperties("Length") = CStr(f.Length)
            If f.Domain IsNot Nothing Then c.ExtendedProperties("Domain") = f.Domain.Name
            If f.Type = esriFieldType.esriFieldTypeOID Then
                c.AutoIncrement = True
                c.AutoIncrementSeed = 1
                c.AllowDBNull = False
            End If
        End Sub

        Friend Function FieldOf(ByVal c As DataColumn) As IField
            Dim f As New Field() With {.Name = c.ColumnName, .Type = FieldTypeOf(c), .AliasName = CStr(c.ExtendedProperties("AliasName")), .Length = CInt(Val(c.ExtendedProperties("Length")))}
            Dim domainName = CStr(c.ExtendedProperties("Domain"))
            If Not String.IsNullOrEmpty(domainName) Then f.Domain = Owner.DomainByName(domainName)
            If f.Type = esriFieldType.esriFieldTypeGeometry Then
                f.GeometryDef = New GeometryDef() With {.GeometryType = CType(Me, FeatureClass).ShapeType, .SpatialReference = CType(Me, FeatureClass).SpatialReference, .HasZ = CType(Me, FeatureClass).HasZ}
            End If
            Return f
        End Function

        Public ReadOnly Property Fields() As IFields Implements IClass.Fields
            Get
                Dim result As New Fields()
                For Each c As DataColumn In Data.Columns
                    result.AddField(FieldOf(c))
                Next
                Return result
            End Get
        End Property

        Public Function FindField(ByVal Name As String) As Integer Implements IClass.FindField
            Dim index = Data.Columns.IndexOf(Name)
            ' A joined table also finds a field by its bare name when one column alone holds it.
            Dim qualified = Data.Columns.Cast(Of DataColumn)().Where(Function(c) c.ColumnName.EndsWith("." & Name, StringComparison.OrdinalIgnoreCase) OrElse c.ColumnName.EndsWith(":" & Name, StringComparison.OrdinalIgnoreCase)).ToList()
            If index < 0 AndAlso qualified.Count = 1 Then index = qualified(0).Ordinal
            Return index
        End Function

        Public Sub AddField(ByVal Field As IField) Implements IClass.AddField
            If Data.Columns.Contains(Field.Name) Then Throw New COMException("Field " & Field.Name & " already exists.")
            AddColumn(Data, Field)
            Owner.Changed()
        End Sub

        Public Sub DeleteField(ByVal Field As IField) Implements IClass.DeleteField
            ' The object ID, the shape and the fields the geodatabase keeps of it are required.
            Dim f = Fields.Field(FindField(Field.Name))
            If f.Type = esriFieldType.esriFieldTypeOID OrElse f.Type = esriFieldType.esriFieldTypeGeometry OrElse f.Name = "Shape_Length" OrElse f.Name = "Shape_Area" Then Throw New COMException("The required field " & f.Name & " cannot be deleted.")
            Data.Columns.Remove(Field.Name)
            Owner.Changed()
        End Sub

        Public ReadOnly Property HasOID() As Boolean Implements IClass.HasOID
            Get
                Return OIDFieldName <> ""
            End Get
        End Property

        Public ReadOnly Property OIDFieldName() As String Implements IClass.OIDFieldName
            Get
                Dim c = Data.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(x) FieldTypeOf(x) = esriFieldType.esriFieldTypeOID)
                Return If(c Is Nothing, "", c.ColumnName)
            End Get
        End Property

        Public ReadOnly Property CLSID() As UID Implements IClass.CLSID
            Get
                Return New UID() With {.Value = If(TypeOf Me Is FeatureClass, "esriGeoDatabase.Feature", "esriGeoDatabase.Object")}
            End Get
        End Property

        Public ReadOnly Property EXTCLSID() As UID Implements IClass.EXTCLSID
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property AliasName() As String Implements IObjectClass.AliasName
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property ObjectClassID() As Integer Implements IObjectClass.ObjectClassID
            Get
                Return Owner.Data.Tables.IndexOf(Data) + 1
            End Get
        End Property

        ''' <summary>The rows a filter keeps: its where clause, then its spatial relation.</summary>
        Friend Overridable Function Matching(ByVal filter As IQueryFilter) As List(Of DataRow)
            Dim where = If(filter Is Nothing, "", filter.WhereClause)
            Dim rows = If(String.IsNullOrWhiteSpace(where), Data.Select("", OIDFieldName), Data.Select(ToRowFilter(where), OIDFieldName))
            Return rows.ToList()
        End Function

        ''' <summary>A where clause in the form DataView.RowFilter reads: "FIELD" becomes [FIELD].</summary>
        Friend Shared Function ToRowFilter(ByVal where As String) As String
            Return System.Text.RegularExpressions.Regex.Replace(where, """([^""]+)""", "[$1]")
        End Function

        Friend Overridable Function Wrap(ByVal r As DataRow) As Row
            Return New Row(Me, r)
        End Function

        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            ' Recycling is ignored, and every row gets its own Row object. In ArcObjects, a
            ' recycling cursor hands back the same object, refilled, on each NextRow. The filter's
            ' SubFields is also ignored, so every column is filled rather than only the listed
            ' ones.
            Return New Cursor(Me, Matching(QueryFilter).Select(Function(r) Wrap(r)).ToList(), False)
        End Function

        Public Function Update(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Update
            ' As in Search, Recycling and SubFields are ignored. Each row comes back as a separate
            ' object that is written by its own Store.
            Return New Cursor(Me, Matching(QueryFilter).Select(Function(r) Wrap(r)).ToList(), False)
        End Function

        Public Function Insert(ByVal useBuffering As Boolean) As ICursor Implements ITable.Insert
            ' useBuffering is ignored. Each InsertRow on the cursor stores its row and, outside an
            ' edit session, writes the workspace at once. In ArcObjects, a buffered insert cursor
            ' may hold rows until Flush.
            Return New Cursor(Me, New List(Of Row), True)
        End Function

        Public Function CreateRow() As IRow Implements ITable.CreateRow
            Return Wrap(Data.NewRow())
        End Function

        Public Function GetRow(ByVal OID As Integer) As IRow Implements ITable.GetRow
            Dim rows = Data.Select("[" & OIDFieldName & "] = " & OID)
            If rows.Length = 0 Then Throw New COMException("No row with object ID " & OID & " in " & Name & ".")
            Return Wrap(rows(0))
        End Function

        Public Function RowCount(ByVal QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return Matching(QueryFilter).Count
        End Function

        Public Sub DeleteSearchedRows(ByVal QueryFilter As IQueryFilter) Implements ITable.DeleteSearchedRows
            For Each r In Matching(QueryFilter)
                Data.Rows.Remove(r)
            Next
            Owner.Changed()
        End Sub

        Public Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements ITable.Select
            Dim ids = If(selOption = esriSelectionOption.esriSelectionOptionEmpty, New List(Of Integer), Matching(QueryFilter).Select(Function(r) CInt(r(OIDFieldName))).ToList())
            If selOption = esriSelectionOption.esriSelectionOptionOnlyOne Then ids = ids.Take(1).ToList()
            Return New SelectionSet(Me, ids)
        End Function

        Public ReadOnly Property Name() As String Implements IDataset.Name
            Get
                Return Data.TableName
            End Get
        End Property

        Public ReadOnly Property BrowseName() As String Implements IDataset.BrowseName
            Get
                Return Data.TableName
            End Get
        End Property

        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return Owner
            End Get
        End Property

        Public Overridable ReadOnly Property DatasetType() As esriDatasetType Implements IDataset.Type
            Get
                Return esriDatasetType.esriDTTable
            End Get
        End Property

        Public ReadOnly Property FullName() As IName Implements IDataset.FullName
            Get
                Return New FeatureClassName() With {.Name = Name, .WorkspaceName = New WorkspaceName() With {.PathName = Owner.PathName}}
            End Get
        End Property

        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return True
        End Function

        Public Sub Delete() Implements IDataset.Delete
            Owner.DropTable(Name)
        End Sub
    End Class

    Public Class FeatureClass
        Inherits Table
        Implements IFeatureClass, IGeoDataset

        Friend Sub New(ByVal owner As Workspace, ByVal data As DataTable)
            MyBase.New(owner, data)
        End Sub

        Public ReadOnly Property ShapeType() As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Return CType(CInt(Data.ExtendedProperties("ShapeType")), esriGeometryType)
            End Get
        End Property

        Public ReadOnly Property ShapeFieldName() As String Implements IFeatureClass.ShapeFieldName
            Get
                Return CStr(Data.ExtendedProperties("ShapeField"))
            End Get
        End Property

        Friend ReadOnly Property HasZ() As Boolean
            Get
                Return CStr(Data.ExtendedProperties("HasZ")) = "True"
            End Get
        End Property

        Public ReadOnly Property SpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return CoordinateSystemReference.FromWkt(CStr(Data.ExtendedProperties("SpatialReference")))
            End Get
        End Property

        Public ReadOnly Property Extent() As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim env As New Envelope() With {.SpatialReference = SpatialReference}
                For Each r As DataRow In Data.Rows
                    Dim g = ShapeOf(r)
                    If g IsNot Nothing AndAlso Not g.IsEmpty Then env.Union(g.Envelope)
                Next
                Return env
            End Get
        End Property

        Public ReadOnly Property FeatureType() As esriFeatureType Implements IFeatureClass.FeatureType
            Get
                Return esriFeatureType.esriFTSimple
            End Get
        End Property

        Public ReadOnly Property FeatureDataset() As IFeatureDataset Implements IFeatureClass.FeatureDataset
            Get
                Dim name = CStr(Data.ExtendedProperties("FeatureDataset"))
                Return If(String.IsNullOrEmpty(name), Nothing, New FeatureDataset(Owner, name))
            End Get
        End Property

        Public ReadOnly Property AreaField() As IField Implements IFeatureClass.AreaField
            Get
                Return If(Data.Columns.Contains("Shape_Area"), New Field() With {.Name = "Shape_Area", .Type = esriFieldType.esriFieldTypeDouble, .Editable = False}, Nothing)
            End Get
        End Property

        Public ReadOnly Property LengthField() As IField Implements IFeatureClass.LengthField
            Get
                Return If(Data.Columns.Contains("Shape_Length"), New Field() With {.Name = "Shape_Length", .Type = esriFieldType.esriFieldTypeDouble, .Editable = False}, Nothing)
            End Get
        End Property

        Public Overrides ReadOnly Property DatasetType() As esriDatasetType
            Get
                Return esriDatasetType.esriDTFeatureClass
            End Get
        End Property

        Friend Function ShapeOf(ByVal r As DataRow) As IGeometry
            Dim wkt = TryCast(r(ShapeFieldName), String)
            If String.IsNullOrEmpty(wkt) Then Return Nothing
            Return NtsBridge.FromNts(New WKTReader().Read(wkt), SpatialReference, ShapeType)
        End Function

        Friend Shared Function ToWkt(ByVal g As IGeometry) As Object
            If g Is Nothing OrElse g.IsEmpty Then Return DBNull.Value
            Return New WKTWriter(3).Write(NtsBridge.ToNts(g))
        End Function

        Friend Overrides Function Matching(ByVal filter As IQueryFilter) As List(Of DataRow)
            Dim rows = MyBase.Matching(filter)
            Dim spatial = TryCast(filter, ISpatialFilter)
            If spatial Is Nothing OrElse spatial.Geometry Is Nothing Then Return rows
            Dim probe = NtsBridge.ToNts(spatial.Geometry)
            Return rows.Where(Function(r) Relates(ShapeOf(r), probe, spatial.SpatialRel)).ToList()
        End Function

        ''' <summary>Whether a feature's shape stands in the relation to the filter's geometry.</summary>
        Private Shared Function Relates(ByVal shape As IGeometry, ByVal probe As NetTopologySuite.Geometries.Geometry, ByVal rel As esriSpatialRelEnum) As Boolean
            If shape Is Nothing Then Return False
            Dim g = NtsBridge.ToNts(shape)
            Select Case rel
                Case esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects, esriSpatialRelEnum.esriSpatialRelIndexIntersects
                    Return g.EnvelopeInternal.Intersects(probe.EnvelopeInternal)
                Case esriSpatialRelEnum.esriSpatialRelTouches : Return g.Touches(probe)
                Case esriSpatialRelEnum.esriSpatialRelOverlaps : Return g.Overlaps(probe)
                Case esriSpatialRelEnum.esriSpatialRelCrosses : Return g.Crosses(probe)
                ' Within and contains read with the query geometry first: the query lies within, or contains, the feature.
                Case esriSpatialRelEnum.esriSpatialRelWithin : Return probe.Within(g)
                Case esriSpatialRelEnum.esriSpatialRelContains : Return probe.Contains(g)
                Case Else : Return g.Intersects(probe)
            End Select
        End Function

        Friend Overrides Function Wrap(ByVal r As DataRow) As Row
            Return New Feature(Me, r)
        End Function

        Public Shadows Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return CType(MyBase.Search(filter, Recycling), IFeatureCursor)
        End Function

        Public Shadows Function Update(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Update
            Return CType(MyBase.Update(filter, Recycling), IFeatureCursor)
        End Function

        Public Shadows Function Insert(ByVal useBuffering As Boolean) As IFeatureCursor Implements IFeatureClass.Insert
            Return CType(MyBase.Insert(useBuffering), IFeatureCursor)
        End Function

        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Return CType(CreateRow(), IFeature)
        End Function

        Public Function CreateFeatureBuffer() As IFeatureBuffer Implements IFeatureClass.CreateFeatureBuffer
            Return CType(CreateRow(), IFeatureBuffer)
        End Function

        Public Function GetFeature(ByVal ID As Integer) As IFeature Implements IFeatureClass.GetFeature
            Return CType(GetRow(ID), IFeature)
        End Function

        Public Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return RowCount(QueryFilter)
        End Function

        Public Shadows Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements IFeatureClass.Select
            Return MyBase.Select(QueryFilter, selType, selOption, selectionContainer)
        End Function
    End Class

    ''' <summary>A row of a table. A row made by CreateRow joins the table when it is first stored.</summary>
    Public Class Row
        Implements IObject, IFeatureBuffer

        Friend ReadOnly Owner As Table
        Friend ReadOnly Data As DataRow

        Friend Sub New(ByVal owner As Table, ByVal data As DataRow)
            Me.Owner = owner
            Me.Data = data
        End Sub

        Private ReadOnly Property IsShapeColumn(ByVal index As Integer) As Boolean
            Get
                Return ESRI.ArcGIS.Geodatabase.Table.FieldTypeOf(Owner.Data.Columns(index)) = esriFieldType.esriFieldTypeGeometry
            End Get
        End Property

        Public Property Value(ByVal Index As Integer) As Object Implements IRowBuffer.Value
            Get
                If IsShapeColumn(Index) Then
                    Dim g = CType(Owner, FeatureClass).ShapeOf(Data)
                    Return If(g, CObj(DBNull.Value))
                End If
                Return Data(Index)
            End Get
            Set(ByVal value As Object)
                If IsShapeColumn(Index) Then
                    Data(Index) = FeatureClass.ToWkt(CType(value, IGeometry))
                ElseIf value Is Nothing OrElse value Is DBNull.Value OrElse (TypeOf value Is String AndAlso CStr(value) = "" AndAlso Owner.Data.Columns(Index).DataType IsNot GetType(String)) Then
                    Data(Index) = DBNull.Value
                Else
                    Data(Index) = Convert.ChangeType(value, Owner.Data.Columns(Index).DataType)
                End If
            End Set
        End Property

        Public ReadOnly Property Fields() As IFields Implements IRowBuffer.Fields
            Get
                Return Owner.Fields
            End Get
        End Property

        ''' <summary>The object ID a deleted row had: its object still answers with it.</summary>
        Private m_deletedOID As Integer = -1

        Public ReadOnly Property OID() As Integer Implements IRow.OID
            Get
                If Data.RowState = DataRowState.Detached AndAlso m_deletedOID >= 0 Then Return m_deletedOID
                Dim v = Data(Owner.OIDFieldName)
                Return If(v Is DBNull.Value, -1, CInt(v))
            End Get
        End Property

        Public ReadOnly Property HasOID() As Boolean Implements IRow.HasOID
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Table() As ITable Implements IRow.Table
            Get
                Return Owner
            End Get
        End Property

        Public ReadOnly Property [Class]() As IObjectClass Implements IObject.Class
            Get
                Return Owner
            End Get
        End Property

        Public Sub Store() Implements IRow.Store
            If Data.RowState = DataRowState.Detached Then
                Owner.Data.Rows.Add(Data)
                Owner.Owner.OnRowCreated(Me)
            End If
            Owner.Owner.Changed()
        End Sub

        Public Sub Delete() Implements IRow.Delete
            If Data.RowState <> DataRowState.Detached Then
                m_deletedOID = OID
                Owner.Data.Rows.Remove(Data)
            End If
            Owner.Owner.Changed()
        End Sub

        Public Property Shape() As IGeometry Implements IFeatureBuffer.Shape
            Get
                Return CType(Owner, FeatureClass).ShapeOf(Data)
            End Get
            Set(ByVal value As IGeometry)
                Data(CType(Owner, FeatureClass).ShapeFieldName) = FeatureClass.ToWkt(value)
                ' A geodatabase keeps the length and area of each shape in fields of their own.
                Dim g = If(value Is Nothing, Nothing, NtsBridge.ToNts(value))
                If Owner.Data.Columns.Contains("Shape_Length") Then Data("Shape_Length") = If(g Is Nothing, CObj(DBNull.Value), g.Length)
                If Owner.Data.Columns.Contains("Shape_Area") Then Data("Shape_Area") = If(g Is Nothing, CObj(DBNull.Value), g.Area)
            End Set
        End Property
    End Class

    Public Class Feature
        Inherits Row
        Implements IFeature, IFeatureEdit

        Friend Sub New(ByVal owner As Table, ByVal data As DataRow)
            MyBase.New(owner, data)
        End Sub

        Public Shadows Property Shape() As IGeometry Implements IFeature.Shape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal value As IGeometry)
                MyBase.Shape = value
            End Set
        End Property

        Public ReadOnly Property ShapeCopy() As IGeometry Implements IFeature.ShapeCopy
            Get
                Return MyBase.Shape
            End Get
        End Property

        Public ReadOnly Property Extent() As IEnvelope Implements IFeature.Extent
            Get
                Dim g = MyBase.Shape
                Return If(g Is Nothing, New Envelope(), g.Envelope)
            End Get
        End Property

        Public ReadOnly Property FeatureType() As esriFeatureType Implements IFeature.FeatureType
            Get
                Return esriFeatureType.esriFTSimple
            End Get
        End Property

        ''' <summary>
        ''' Splits a line feature at a point: two new features, from its start to the point and from
        ''' the point to its end, take its attributes (and, in an edit session, new IDs from the
        ''' editor's extensions); the feature itself is deleted.
        ''' </summary>
        Public Function Split(ByVal geometry As IGeometry) As ISet Implements IFeatureEdit.Split
            Dim curve = CType(MyBase.Shape, ICurve)
            Dim near As New Point(), along As Double, from As Double, right As Boolean
            curve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, CType(geometry, IPoint), False, near, along, from, right)
            Dim first As ICurve = Nothing, second As ICurve = Nothing
            curve.GetSubcurve(0, along, False, first)
            curve.GetSubcurve(along, curve.Length, False, second)
            Dim result As New [Set]()
            For Each part In {first, second}
                Dim piece = CType(Owner.CreateRow(), Feature)
                For i As Integer = 0 To Owner.Data.Columns.Count - 1
                    If Not Owner.Data.Columns(i).AutoIncrement Then piece.Data(i) = Data(i)
                Next
                piece.Shape = part
                piece.Store()
                result.Add(piece)
            Next
            Delete()
            Return result
        End Function
    End Class

    ''' <summary>Rows read in order; an insert cursor stores the buffers it is given.</summary>
    Public Class Cursor
        Implements ICursor, IFeatureCursor

        Private ReadOnly m_table As Table
        Private ReadOnly m_rows As List(Of Row)
        Private m_position As Integer
        Private ReadOnly m_insert As Boolean

        Friend Sub New(ByVal table As Table, ByVal rows As List(Of Row), ByVal insert As Boolean)
            m_table = table
            m_rows = rows
            m_insert = insert
        End Sub

        Private Function Advance() As Row
            If m_position >= m_rows.Count Then Return Nothing
            m_position += 1
            Return m_rows(m_position - 1)
        End Function

        Public Function NextRow() As IRow Implements ICursor.NextRow
            Return Advance()
        End Function

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return CType(Advance(), IFeature)
        End Function

        Public Function InsertRow(ByVal buffer As IRowBuffer) As Object Implements ICursor.InsertRow
            Dim source = CType(buffer, Row)
            Dim copy = m_table.Wrap(m_table.Data.NewRow())
            For i As Integer = 0 To m_table.Data.Columns.Count - 1
                If Not m_table.Data.Columns(i).AutoIncrement Then copy.Data(i) = source.Data(i)
            Next
            copy.Store()
            Return copy.OID
        End Function

        Public Function InsertFeature(ByVal buffer As IFeatureBuffer) As Object Implements IFeatureCursor.InsertFeature
            Return InsertRow(buffer)
        End Function

        Public Sub UpdateRow(ByVal Row As IRow) Implements ICursor.UpdateRow
            Row.Store()
        End Sub

        Public Sub UpdateFeature(ByVal Feature As IFeature) Implements IFeatureCursor.UpdateFeature
            Feature.Store()
        End Sub

        Public Sub DeleteRow() Implements ICursor.DeleteRow
            If m_position > 0 Then m_rows(m_position - 1).Delete()
        End Sub

        Public Sub DeleteFeature() Implements IFeatureCursor.DeleteFeature
            DeleteRow()
        End Sub

        Public Sub Flush() Implements ICursor.Flush, IFeatureCursor.Flush
            m_table.Owner.Changed()
        End Sub

        Public ReadOnly Property Fields() As IFields Implements ICursor.Fields, IFeatureCursor.Fields
            Get
                Return m_table.Fields
            End Get
        End Property

        Public Function FindField(ByVal Name As String) As Integer Implements ICursor.FindField, IFeatureCursor.FindField
            Return m_table.FindField(Name)
        End Function
    End Class

    Public Class SelectionSet
        Implements ISelectionSet

        Private ReadOnly m_table As Table
        Friend ReadOnly IDList As List(Of Integer)

        Friend Sub New(ByVal table As Table, ByVal ids As List(Of Integer))
            m_table = table
            IDList = ids
        End Sub

        Public ReadOnly Property Count() As Integer Implements ISelectionSet.Count
            Get
                Return IDList.Count
            End Get
        End Property

        Public ReadOnly Property IDs() As IEnumIDs Implements ISelectionSet.IDs
            Get
                Return New EnumIDs(IDList)
            End Get
        End Property

        Public ReadOnly Property Target() As ITable Implements ISelectionSet.Target
            Get
                Return m_table
            End Get
        End Property

        Public Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor) Implements ISelectionSet.Search
            Dim oid = m_table.OIDFieldName
            Dim rows = m_table.Matching(QueryFilter).Where(Function(r) IDList.Contains(CInt(r(oid)))).Select(Function(r) m_table.Wrap(r)).ToList()
            Cursor = New Cursor(m_table, rows, False)
        End Sub

        Public Sub Add(ByVal OID As Integer) Implements ISelectionSet.Add
            If Not IDList.Contains(OID) Then IDList.Add(OID)
        End Sub

        Public Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements ISelectionSet.Select
            Dim oid = m_table.OIDFieldName
            Return New SelectionSet(m_table, m_table.Matching(QueryFilter).Select(Function(r) CInt(r(oid))).Where(Function(i) IDList.Contains(i)).ToList())
        End Function
    End Class

    Public Class EnumIDs
        Implements IEnumIDs

        Private ReadOnly m_ids As List(Of Integer)
        Private m_position As Integer

        Public Sub New(ByVal ids As List(Of Integer))
            m_ids = ids
        End Sub

        ''' <summary>The next object ID, or -1 after the last.</summary>
        Public Function [Next]() As Integer Implements IEnumIDs.Next
            If m_position >= m_ids.Count Then Return -1
            m_position += 1
            Return m_ids(m_position - 1)
        End Function

        Public Sub Reset() Implements IEnumIDs.Reset
            m_position = 0
        End Sub
    End Class

    ''' <summary>A query over one table of the workspace.</summary>
    Public Class QueryDef
        Implements IQueryDef

        Private ReadOnly m_workspace As Workspace

        Friend Sub New(ByVal workspace As Workspace)
            m_workspace = workspace
        End Sub

        Public Property Tables() As String Implements IQueryDef.Tables
        Public Property SubFields() As String = "*" Implements IQueryDef.SubFields
        Public Property WhereClause() As String = "" Implements IQueryDef.WhereClause

        Public Function Evaluate() As ICursor Implements IQueryDef.Evaluate
            ' Tables must name one table here, because it goes whole to OpenTable, and SubFields
            ' is ignored. In ArcObjects, Tables may list several comma-separated tables that the
            ' where clause joins.
            Return m_workspace.OpenTable(Tables).Search(New QueryFilter() With {.WhereClause = WhereClause}, False)
        End Function
    End Class

    ''' <summary>Rows of a table ordered by one or more fields.</summary>
    Public Class TableSort
        Implements ITableSort

        Private ReadOnly m_ascending As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Private m_rows As List(Of Row)

        Public Property Table() As ITable Implements ITableSort.Table
        Public Property Fields() As String Implements ITableSort.Fields
        Public Property QueryFilter() As IQueryFilter Implements ITableSort.QueryFilter

        Public Property Ascending(ByVal Field As String) As Boolean Implements ITableSort.Ascending
            Get
                Return Not m_ascending.ContainsKey(Field) OrElse m_ascending(Field)
            End Get
            Set(ByVal value As Boolean)
                m_ascending(Field) = value
            End Set
        End Property

        Public Sub Sort(ByVal TrackCancel As ITrackCancel) Implements ITableSort.Sort
            Dim t = CType(Table, Table)
            Dim order = String.Join(", ", Fields.Split(","c).Select(Function(f) "[" & f.Trim() & "]" & If(Ascending(f.Trim()), " ASC", " DESC")))
            ' Only the filter's where clause is applied, so a spatial filter's geometry and
            ' relation have no effect on the sorted rows. TrackCancel is never consulted.
            Dim where = If(QueryFilter Is Nothing, "", ESRI.ArcGIS.Geodatabase.Table.ToRowFilter(QueryFilter.WhereClause))
            m_rows = t.Data.Select(where, order).Select(Function(r) t.Wrap(r)).ToList()
        End Sub

        Public ReadOnly Property Rows() As ICursor Implements ITableSort.Rows
            Get
                Return New Cursor(CType(Table, Table), m_rows, False)
            End Get
        End Property
    End Class

    Public Class TableSortClass
        Inherits TableSort
    End Class

    Public Class WorkspaceName
        Implements IWorkspaceName

        Public Property PathName() As String Implements IWorkspaceName.PathName
        Public Property WorkspaceFactoryProgID() As String Implements IWorkspaceName.WorkspaceFactoryProgID

        Public Function Open() As Object Implements IName.Open
            Return WorkspaceFactoryBase.OpenPath(PathName)
        End Function
    End Class

    Public Class WorkspaceNameClass
        Inherits WorkspaceName
    End Class

    Public Class FeatureClassName
        Implements IFeatureClassName, IDatasetName, IName

        Public Property Name() As String Implements IDatasetName.Name
        Public Property WorkspaceName() As IWorkspaceName Implements IDatasetName.WorkspaceName
        Public Property FeatureType() As esriFeatureType = esriFeatureType.esriFTSimple Implements IFeatureClassName.FeatureType
        Public Property ShapeType() As esriGeometryType Implements IFeatureClassName.ShapeType
        Public Property ShapeFieldName() As String = "Shape" Implements IFeatureClassName.ShapeFieldName

        Public Function Open() As Object Implements IName.Open
            Return CType(WorkspaceName.Open(), Workspace).OpenTableOrClass(Name)
        End Function
    End Class

    Public Class FeatureClassNameClass
        Inherits FeatureClassName
    End Class

    ''' <summary>Opens a workspace of one kind; a path opened twice gives the same workspace.</summary>
    Public MustInherit Class WorkspaceFactoryBase
        Implements IWorkspaceFactory

        Private Shared ReadOnly Opened As New Dictionary(Of String, Workspace)(StringComparer.OrdinalIgnoreCase)

        Protected MustOverride ReadOnly Property Kind() As WorkspaceKind

        Public MustOverride ReadOnly Property WorkspaceType() As esriWorkspaceType Implements IWorkspaceFactory.WorkspaceType

        Friend Shared Function Normalize(ByVal path As String) As String
            Return IO.Path.GetFullPath(path.Replace("\"c, IO.Path.DirectorySeparatorChar)).TrimEnd(IO.Path.DirectorySeparatorChar)
        End Function

        Friend Shared Function Acquire(ByVal path As String, ByVal kind As WorkspaceKind, ByVal factory As IWorkspaceFactory) As Workspace
            Dim key = If(kind = WorkspaceKind.Memory, "memory:" & path, Normalize(path))
            Dim ws As Workspace = Nothing
            If Not Opened.TryGetValue(key, ws) Then
                ws = New Workspace(If(kind = WorkspaceKind.Memory, path, key), kind, factory)
                Opened(key) = ws
            End If
            Return ws
        End Function

        ''' <summary>Opens whatever workspace a path names: .gdb folder, .mdb file, or folder.</summary>
        Public Shared Function OpenPath(ByVal path As String) As IWorkspace
            ' A feature dataset inside a geodatabase (gdb\dataset) stands for the geodatabase itself.
            Dim inside = Text.RegularExpressions.Regex.Match(path, "^(.*?\.(gdb|mdb))[\\/][^\\/]+$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If inside.Success Then path = inside.Groups(1).Value
            If path.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) Then Return New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(path, 0)
            If path.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) Then Return New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory().OpenFromFile(path, 0)
            If IO.Directory.Exists(path) AndAlso IO.Directory.GetFiles(path, "*.asc").Length > 0 AndAlso IO.Directory.GetFiles(path, "*.shp").Length = 0 Then
                Return New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory().OpenFromFile(path, 0)
            End If
            Return New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory().OpenFromFile(path, 0)
        End Function

        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return Acquire(fileName, Kind, Me)
        End Function

        Public Function Open(ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Dim path = CStr(If(ConnectionProperties.GetProperty("DATABASE"), ConnectionProperties.GetProperty("Database")))
            Return Acquire(path, Kind, Me)
        End Function

        Public Function Create(ByVal parentDirectory As String, ByVal Name As String, ByVal ConnectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Dim path = IO.Path.Combine(parentDirectory.Replace("\"c, IO.Path.DirectorySeparatorChar), Name)
            Select Case Kind
                Case WorkspaceKind.FileGeodatabase, WorkspaceKind.Shapefiles, WorkspaceKind.Rasters
                    IO.Directory.CreateDirectory(path)
            End Select
            Acquire(path, Kind, Me).Save()
            Return New WorkspaceName() With {.PathName = path, .WorkspaceFactoryProgID = Me.GetType().FullName}
        End Function

        Public Function IsWorkspace(ByVal fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            ' Any existing folder or file counts as a workspace here, whatever the factory. In
            ' ArcObjects, IsWorkspace is true only when the path holds a workspace of the kind
            ' this factory opens.
            Return IO.Directory.Exists(fileName) OrElse IO.File.Exists(fileName)
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB

    Public Class FileGDBWorkspaceFactory
        Inherits ESRI.ArcGIS.Geodatabase.WorkspaceFactoryBase

        Protected Overrides ReadOnly Property Kind() As ESRI.ArcGIS.Geodatabase.WorkspaceKind
            Get
                Return ESRI.ArcGIS.Geodatabase.WorkspaceKind.FileGeodatabase
            End Get
        End Property

        Public Overrides ReadOnly Property WorkspaceType() As ESRI.ArcGIS.Geodatabase.esriWorkspaceType
            Get
                Return ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace
            End Get
        End Property
    End Class

    Public Class FileGDBWorkspaceFactoryClass
        Inherits FileGDBWorkspaceFactory
    End Class

    Public Class AccessWorkspaceFactory
        Inherits ESRI.ArcGIS.Geodatabase.WorkspaceFactoryBase

        Protected Overrides ReadOnly Property Kind() As ESRI.ArcGIS.Geodatabase.WorkspaceKind
            Get
                Return ESRI.ArcGIS.Geodatabase.WorkspaceKind.PersonalGeodatabase
            End Get
        End Property

        Public Overrides ReadOnly Property WorkspaceType() As ESRI.ArcGIS.Geodatabase.esriWorkspaceType
            Get
                Return ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace
            End Get
        End Property
    End Class

    Public Class AccessWorkspaceFactoryClass
        Inherits AccessWorkspaceFactory
    End Class

    Public Class InMemoryWorkspaceFactory
        Inherits ESRI.ArcGIS.Geodatabase.WorkspaceFactoryBase

        Protected Overrides ReadOnly Property Kind() As ESRI.ArcGIS.Geodatabase.WorkspaceKind
            Get
                Return ESRI.ArcGIS.Geodatabase.WorkspaceKind.Memory
            End Get
        End Property

        Public Overrides ReadOnly Property WorkspaceType() As ESRI.ArcGIS.Geodatabase.esriWorkspaceType
            Get
                Return ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace
            End Get
        End Property
    End Class

    ''' <summary>The scratch workspace: a file geodatabase in the temporary folder.</summary>
    Public Class ScratchWorkspaceFactory
        Implements ESRI.ArcGIS.Geodatabase.IScratchWorkspaceFactory

        Public ReadOnly Property DefaultScratchWorkspace() As ESRI.ArcGIS.Geodatabase.IWorkspace Implements ESRI.ArcGIS.Geodatabase.IScratchWorkspaceFactory.DefaultScratchWorkspace
            Get
                Return New FileGDBWorkspaceFactory().OpenFromFile(IO.Path.Combine(IO.Path.GetTempPath(), "scratch.gdb"), 0)
            End Get
        End Property
    End Class

    Public Class ScratchWorkspaceFactoryClass
        Inherits ScratchWorkspaceFactory
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile

    Public Class ShapefileWorkspaceFactory
        Inherits ESRI.ArcGIS.Geodatabase.WorkspaceFactoryBase

        Protected Overrides ReadOnly Property Kind() As ESRI.ArcGIS.Geodatabase.WorkspaceKind
            Get
                Return ESRI.ArcGIS.Geodatabase.WorkspaceKind.Shapefiles
            End Get
        End Property

        Public Overrides ReadOnly Property WorkspaceType() As ESRI.ArcGIS.Geodatabase.esriWorkspaceType
            Get
                Return ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace
            End Get
        End Property
    End Class

    Public Class ShapefileWorkspaceFactoryClass
        Inherits ShapefileWorkspaceFactory
    End Class

End Namespace
