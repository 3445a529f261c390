' Stand-in for the outside framework ApFramework9: the keyed collection, the error object, and the
' layer and field requests the code builds and the framework fills.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ApFramework9

    ''' <summary>Values under string keys, in the order added; a number key is its text.</summary>
    Public Class dCollection
        Implements IEnumerable

        Private ReadOnly m_keys As New List(Of String)
        Private ReadOnly m_values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Private Shared Function KeyOf(ByVal key As Object) As String
            If TypeOf key Is [Enum] Then Return CStr(CInt(key))
            Return CStr(key)
        End Function

        ''' <summary>Adds a value; a key already present gets the new value.</summary>
        Public Sub Add(ByVal value As Object, Optional ByVal key As Object = Nothing)
            Dim k = If(key Is Nothing, CStr(m_keys.Count), KeyOf(key))
            If Not m_values.ContainsKey(k) Then m_keys.Add(k)
            m_values(k) = value
        End Sub

        Public Sub SetValue(ByVal value As Object, ByVal key As Object)
            Add(value, key)
        End Sub

        Public Function GetValue(ByVal key As Object) As Object
            Dim value As Object = Nothing
            m_values.TryGetValue(KeyOf(key), value)
            Return value
        End Function

        Public Function GetValueString(ByVal key As Object) As String
            Dim value = GetValue(key)
            Return If(value Is Nothing, "", CStr(value))
        End Function

        Default Public ReadOnly Property Item(ByVal key As Object) As Object
            Get
                Return GetValue(key)
            End Get
        End Property

        Public ReadOnly Property Value(ByVal key As Object) As Object
            Get
                Return GetValue(key)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return m_keys.Count
            End Get
        End Property

        Public ReadOnly Property Keys() As IList(Of String)
            Get
                Return m_keys
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_keys.Select(Function(k) m_values(k)).GetEnumerator()
        End Function
    End Class

    Public Class DCollectionClass
        Inherits dCollection
    End Class

    ''' <summary>An error of a framework call: 20000 means the user cancelled.</summary>
    Public Class ApError
        Public Property Number() As Integer
        Public Property Description() As String = ""
        Public Property Source() As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal number As Integer, ByVal description As String)
            Me.Number = number
            Me.Description = description
        End Sub

        Public Overrides Function ToString() As String
            Return Number & ": " & Description
        End Function
    End Class

    ''' <summary>A field mapping from a source to a target table.</summary>
    Public Class TrnField
        Public FromField As String
        Public ToField As String
        Public lFromField As Integer
        Public lToField As Integer
    End Class

    ''' <summary>"key=value" pairs split on a separator into a dCollection.</summary>
    Friend NotInheritable Class ParamText
        Friend Shared Function Parse(ByVal text As String, ByVal separator As String, ByVal equals As String) As dCollection
            Dim result As New dCollection()
            For Each pair In If(text, "").Split(New String() {separator}, StringSplitOptions.RemoveEmptyEntries)
                Dim cut = pair.IndexOf(equals)
                If cut > 0 Then result.Add(pair.Substring(cut + equals.Length).Trim(), pair.Substring(0, cut).Trim())
            Next
            Return result
        End Function
    End Class

    ''' <summary>A requested field: its tag, the name it has in the data, and whether it must exist.</summary>
    Public Class ApField
        Public Property TagName() As String = ""
        Public Property [Alias]() As String = ""
        Public Property Desc() As String = ""
        Public Property DomainName() As String = ""
        Public Property AdditionalParams() As String = ""
        Public Property MustExist() As ApFieldMustExist
        Public Property FieldType() As esriFieldType = esriFieldType.esriFieldTypeString
        Public Property FieldWidth() As Integer
        Public Property Precision() As Integer
        Public Property Required() As Boolean
        Public Property Value() As Object
        ''' <summary>The index of the field in the table it was last matched with; -1 when missing.</summary>
        Public Property index() As Integer = -1

        Private m_name As String = ""

        Public Property Name() As String
            Get
                Return If(m_name = "", TagName, m_name)
            End Get
            Set(ByVal value As String)
                m_name = If(value, "")
            End Set
        End Property

        Public ReadOnly Property FieldExist() As Boolean
            Get
                Return index >= 0
            End Get
        End Property

        ''' <summary>The additional parameters ("key=value;…") by key.</summary>
        Public Function GetAdditionalParams(Optional ByVal extra As String = "", Optional ByVal separator As String = ";", Optional ByVal equals As String = "=", Optional ByVal caseSensitive As Boolean = False) As dCollection
            Return ParamText.Parse(AdditionalParams, separator, equals)
        End Function

        Public Function Copy() As ApField
            Return CType(MemberwiseClone(), ApField)
        End Function
    End Class

    ''' <summary>Requested fields by tag, in order.</summary>
    Public Class ApFields
        Implements IEnumerable

        Private ReadOnly m_items As New List(Of ApField)

        Public Function Create(ByVal TagName As String, Optional ByVal MustExist As ApFieldMustExist = ApFieldMustExist.apFieldMustExist, Optional ByVal FieldType As esriFieldType = esriFieldType.esriFieldTypeString,
                               Optional ByVal Name As String = Nothing, Optional ByVal [Alias] As String = Nothing, Optional ByVal Width As Integer = 0, Optional ByVal Precision As Integer = 0,
                               Optional ByVal Desc As String = Nothing, Optional ByVal Flags As Integer = 0) As ApField
            Return New ApField() With {.TagName = TagName, .MustExist = MustExist, .FieldType = FieldType, .Name = Name, .Alias = If([Alias], ""), .FieldWidth = Width, .Precision = Precision, .Desc = If(Desc, "")}
        End Function

        ''' <summary>Adds a field; one with the same tag is replaced.</summary>
        Public Sub Add(ByVal field As ApField, Optional ByVal key As String = Nothing)
            Dim i = m_items.FindIndex(Function(f) f.TagName.Equals(field.TagName, StringComparison.OrdinalIgnoreCase))
            If i >= 0 Then m_items(i) = field Else m_items.Add(field)
        End Sub

        Public Sub Remove(ByVal tagName As String)
            m_items.RemoveAll(Function(f) f.TagName.Equals(tagName, StringComparison.OrdinalIgnoreCase))
        End Sub

        Public Function GetApFieldByTagName(ByVal tagName As String) As ApField
            Return m_items.FirstOrDefault(Function(f) f.TagName.Equals(tagName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetApFieldByName(ByVal name As String) As ApField
            Return m_items.FirstOrDefault(Function(f) f.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Looks each field up by name in a table and keeps its index (-1 when missing).</summary>
        Public Sub UpdateFieldsIndex(ByVal table As Object)
            Dim cls = CType(table, IClass)
            For Each f In m_items
                f.index = cls.FindField(f.Name)
            Next
        End Sub

        ''' <summary>The same for a table.</summary>
        Public Sub UpdateFieldsIndex2(ByVal table As Object)
            UpdateFieldsIndex(table)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        ''' <summary>The field at a 1-based position, or with a tag.</summary>
        Default Public ReadOnly Property item(ByVal index As Object) As ApField
            Get
                If TypeOf index Is String Then Return GetApFieldByTagName(CStr(index))
                Return m_items(CInt(index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_items.GetEnumerator()
        End Function
    End Class

    Public Class ApFieldsClass
        Inherits ApFields
    End Class

    ''' <summary>
    ''' A requested layer: what the code asks for (tag, kind, shape, fields) and what the framework
    ''' found for it (the layer or table, its name and where it is stored).
    ''' </summary>
    Public Class ApLayer
        Public Property TagName() As String = ""
        Public Property [Alias]() As String = ""
        Public Property Desc() As String = ""
        Public Property LayerType() As ApLayerType
        Public Property Creation() As ApLayerCreation
        Public Property ShapeType() As esriGeometryType = esriGeometryType.esriGeometryAny
        Public Property FeatureType() As esriFeatureType = esriFeatureType.esriFTSimple
        Public Property ForInput() As Boolean = True
        Public Property AllowNull() As Boolean
        Public Property hasZ() As ApHas = ApHas.apHasNA
        Public Property hasM() As ApHas = ApHas.apHasNA
        Public Property TargetLocation() As String = ""
        Public Property TargetDatasets() As String = ""
        Public Property Fields() As New ApFields()
        ''' <summary>The map layer found or made for the request.</summary>
        Public Property pLayer() As ILayer
        ''' <summary>The table found for a table request.</summary>
        Public Property pTable() As ITable

        Private m_name As String = ""
        Private ReadOnly m_tags As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Property Name() As String
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = If(value, "")
            End Set
        End Property

        ''' <summary>1 when the layer may be created as a new output.</summary>
        Public ReadOnly Property CanCreate() As Integer
            Get
                Return If(Creation = ApLayerCreation.apLayerCreate, 1, 0)
            End Get
        End Property

        ''' <summary>Any other setting of the layer in the configuration, by name.</summary>
        Public Function GetTagValue(ByVal tag As String) As String
            Dim v As String = Nothing
            Return If(m_tags.TryGetValue(tag, v), v, "")
        End Function

        Public Sub SetTagValue(ByVal tag As String, ByVal value As String)
            m_tags(tag) = value
        End Sub

        Friend ReadOnly Property Tags() As Dictionary(Of String, String)
            Get
                Return m_tags
            End Get
        End Property

        Public Function GetAdditionalParams(Optional ByVal extra As String = "", Optional ByVal separator As String = ";", Optional ByVal equals As String = "=", Optional ByVal caseSensitive As Boolean = False) As dCollection
            Return ParamText.Parse(GetTagValue("AdditionalParams"), separator, equals)
        End Function

        ''' <summary>Writes the layer's choice under the map's view of the configuration.</summary>
        Public Sub Save2XML(ByVal xmlMgr As ApXmlMgr)
            xmlMgr.SaveLayerChoice(Me)
        End Sub

        Public Overloads Function ToString(Optional ByVal indent As String = "") As String
            Dim text = indent & TagName & " = " & Name
            For Each f As ApField In Fields
                text &= Environment.NewLine & indent & "  " & f.TagName & " = " & f.Name
            Next
            Return text
        End Function
    End Class

    ''' <summary>Requested layers by tag (tags compared without case), in order.</summary>
    Public Class ApLayers
        Implements IEnumerable

        Private ReadOnly m_items As New List(Of ApLayer)

        Public Function Create(ByVal TagName As String, Optional ByVal ForInput As Boolean = True, Optional ByVal LayerType As ApLayerType = ApLayerType.apFeatureLayer,
                               Optional ByVal Creation As ApLayerCreation = ApLayerCreation.apLayerMustExist, Optional ByVal Layer As Object = Nothing,
                               Optional ByVal ShapeType As esriGeometryType = esriGeometryType.esriGeometryAny, Optional ByVal FeatureType As esriFeatureType = esriFeatureType.esriFTSimple,
                               Optional ByVal AllowNull As Boolean = False, Optional ByVal Name As String = "", Optional ByVal [Alias] As String = "", Optional ByVal Desc As String = "",
                               Optional ByVal TargetLocation As String = "", Optional ByVal hasZ As ApHas = ApHas.apHasNA, Optional ByVal hasM As ApHas = ApHas.apHasNA,
                               Optional ByVal TargetDatasets As String = "", Optional ByVal AddToMap As Boolean = True) As ApLayer
            Return New ApLayer() With {.TagName = TagName, .ForInput = ForInput, .LayerType = LayerType, .Creation = Creation, .pLayer = TryCast(Layer, ILayer),
                .ShapeType = ShapeType, .FeatureType = FeatureType, .AllowNull = AllowNull, .Name = Name, .Alias = If([Alias], ""), .Desc = If(Desc, ""),
                .TargetLocation = If(TargetLocation, ""), .hasZ = hasZ, .hasM = hasM, .TargetDatasets = If(TargetDatasets, "")}
        End Function

        ''' <summary>Adds a layer; one already present under the same tag is replaced.</summary>
        Public Sub Add(ByVal layer As ApLayer, Optional ByVal key As String = Nothing)
            Dim i = m_items.FindIndex(Function(l) l.TagName.Equals(layer.TagName, StringComparison.OrdinalIgnoreCase))
            If i >= 0 Then m_items(i) = layer Else m_items.Add(layer)
        End Sub

        Public Function GetApLayerByTagName(ByVal tagName As String) As ApLayer
            Return m_items.FirstOrDefault(Function(l) l.TagName.Equals(tagName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        ''' <summary>The layer at a 1-based position, or with a tag.</summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As ApLayer
            Get
                If TypeOf index Is String Then Return GetApLayerByTagName(CStr(index))
                Return m_items(CInt(index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_items.GetEnumerator()
        End Function
    End Class

    Public Class ApLayersClass
        Inherits ApLayers
    End Class

    ''' <summary>The framework's function service; the code only declares a variable of this type.</summary>
    Public Class ApFunctionService
    End Class

End Namespace
