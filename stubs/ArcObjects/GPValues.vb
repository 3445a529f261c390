' Stand-in for the host's geoprocessing parameters: messages, data types, values, domains and the
' parameter object (ESRI.ArcGIS.Geoprocessing, with the pieces the code names in ESRI.ArcGIS.Geodatabase
' and ESRI.ArcGIS.DataSourcesFile). A value keeps its text; layer and dataset values hold a path or
' a layer name.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Class GPMessage
        Implements IGPMessage

        Private ReadOnly m_description As String
        Private ReadOnly m_errorCode As Integer
        Private ReadOnly m_type As Integer

        ''' <summary>Type 0 is a message, 1 a warning, 2 an error.</summary>
        Public Sub New(ByVal type As Integer, ByVal errorCode As Integer, ByVal description As String)
            m_type = type
            m_errorCode = errorCode
            m_description = description
        End Sub

        Public ReadOnly Property Description() As String Implements IGPMessage.Description
            Get
                Return m_description
            End Get
        End Property

        Public ReadOnly Property ErrorCode() As Integer Implements IGPMessage.ErrorCode
            Get
                Return m_errorCode
            End Get
        End Property

        Public ReadOnly Property Type() As Integer Implements IGPMessage.Type
            Get
                Return m_type
            End Get
        End Property

        Public ReadOnly Property IsError() As Boolean Implements IGPMessage.IsError
            Get
                Return m_type = 2
            End Get
        End Property
    End Class

    ''' <summary>The messages of a tool run or a validation, one per parameter where validated.</summary>
    Public Class GPMessages
        Implements IGPMessages

        Private ReadOnly m_messages As New List(Of IGPMessage)

        Public ReadOnly Property Count() As Integer Implements IGPMessages.Count
            Get
                Return m_messages.Count
            End Get
        End Property

        Public Function GetMessage(ByVal index As Integer) As IGPMessage Implements IGPMessages.GetMessage
            Return m_messages(index)
        End Function

        Public Sub Add(ByVal message As IGPMessage)
            m_messages.Add(message)
        End Sub

        Public Sub AddMessage(ByVal message As String) Implements IGPMessages.AddMessage
            m_messages.Add(New GPMessage(0, 0, message))
        End Sub

        Public Sub AddWarning(ByVal message As String) Implements IGPMessages.AddWarning
            m_messages.Add(New GPMessage(1, 0, message))
        End Sub

        Public Sub AddError(ByVal errorCode As Integer, ByVal message As String) Implements IGPMessages.AddError
            m_messages.Add(New GPMessage(2, errorCode, message))
        End Sub

        Public Sub AddAbort(ByVal message As String) Implements IGPMessages.AddAbort
            m_messages.Add(New GPMessage(2, -1, message))
        End Sub

        Public Sub ReplaceError(ByVal index As Integer, ByVal errorCode As Integer, ByVal message As String) Implements IGPMessages.ReplaceError
            m_messages(index) = New GPMessage(2, errorCode, message)
        End Sub

        Public Sub Clear() Implements IGPMessages.Clear
            m_messages.Clear()
        End Sub

        Public ReadOnly Property MaxSeverity() As Integer Implements IGPMessages.MaxSeverity
            Get
                Return If(m_messages.Count = 0, 0, m_messages.Max(Function(m) m.Type))
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IGPMessage.Description
            Get
                Return String.Join(Environment.NewLine, m_messages.Select(Function(m) m.Description))
            End Get
        End Property

        Public ReadOnly Property ErrorCode() As Integer Implements IGPMessage.ErrorCode
            Get
                Dim first = m_messages.FirstOrDefault(Function(m) m.IsError)
                Return If(first Is Nothing, 0, first.ErrorCode)
            End Get
        End Property

        Public ReadOnly Property Type() As Integer Implements IGPMessage.Type
            Get
                Return MaxSeverity
            End Get
        End Property

        Public ReadOnly Property IsError() As Boolean Implements IGPMessage.IsError
            Get
                Return MaxSeverity = 2
            End Get
        End Property
    End Class

    ''' <summary>A data type whose values are plain text (paths, names, numbers as written).</summary>
    Public Class GPDataTypeBase
        Implements IGPDataType

        Private ReadOnly m_name As String

        Public Sub New(ByVal name As String)
            m_name = name
        End Sub

        Public ReadOnly Property Name() As String Implements IGPDataType.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property DisplayName() As String Implements IGPDataType.DisplayName
            Get
                Return m_name
            End Get
        End Property

        Public Overridable Function CreateValue(ByVal text As String) As IGPValue Implements IGPDataType.CreateValue
            Dim value As New GPValueBase(Me)
            value.SetAsText(text)
            Return value
        End Function
    End Class

    ''' <summary>A value that keeps its text.</summary>
    Public Class GPValueBase
        Implements IGPValue

        Private ReadOnly m_dataType As IGPDataType
        Protected m_text As String = ""

        Public Sub New(ByVal dataType As IGPDataType)
            m_dataType = dataType
        End Sub

        Public ReadOnly Property DataType() As IGPDataType Implements IGPValue.DataType
            Get
                Return m_dataType
            End Get
        End Property

        Public Overridable Function GetAsText() As String Implements IGPValue.GetAsText
            Return m_text
        End Function

        Public Overridable Function SetAsText(ByVal text As String) As IGPMessage Implements IGPValue.SetAsText
            m_text = If(text, "")
            Return Nothing
        End Function

        Public ReadOnly Property IsEmpty() As Boolean Implements IGPValue.IsEmpty
            Get
                Return GetAsText() = ""
            End Get
        End Property

        Public Sub Empty() Implements IGPValue.Empty
            SetAsText("")
        End Sub
    End Class

    ''' <summary>The data type of a field parameter.</summary>
    Public Class FieldType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("Field")
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile

    Public Class DEFolderType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("Folder")
        End Sub
    End Class

    Public Class DEFileType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("File")
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    Public Interface IGPString
        Inherits IGPValue
        Property Value() As String
    End Interface

    Public Interface IGPLong
        Inherits IGPValue
        Property Value() As Integer
    End Interface

    Public Interface IGPDouble
        Inherits IGPValue
        Property Value() As Double
    End Interface

    Public Interface IGPBoolean
        Inherits IGPValue
        Property Value() As Boolean
    End Interface

    Public Interface IGPDate
        Inherits IGPValue
        Property Value() As Date
    End Interface

    Public Interface IGPExtent
        Inherits IGPValue
        Sub SetExtent(ByVal extentType As esriGPExtentEnum, ByVal map As Object, ByVal extent As IEnvelope)
        Function GetExtent(ByVal sr As ISpatialReference) As IEnvelope
    End Interface

    Public Enum esriGPExtentEnum
        esriGPExtentDefault = 0
        esriGPExtentValue = 1
        esriGPExtentMaxOf = 2
        esriGPExtentMinOf = 3
    End Enum

    Public Interface IGPLinearUnit
        Inherits IGPValue
        Property Value() As Double
        Property Units() As esriUnits
    End Interface

    Public Interface IGPSpatialReference
        Inherits IGPValue
        Property SpatialReference() As ISpatialReference
    End Interface

    Public Interface IGPCoordinateSystem
        Inherits IGPValue
        Property SpatialReference() As ISpatialReference
    End Interface

    Public Interface IGPMultiValue
        Inherits IGPValue
        Property MemberDataType() As IGPDataType
        ReadOnly Property Count() As Integer
        ReadOnly Property Value(ByVal index As Integer) As IGPValue
        Sub AddValue(ByVal value As IGPValue)
    End Interface

    Public Interface IGPMultiValueType
        Inherits IGPDataType
        Property MemberDataType() As IGPDataType
    End Interface

    Public Interface IGPFeatureLayer
        Inherits IGPValue
    End Interface

    Public Interface IGPRasterLayer
        Inherits IGPValue
    End Interface

    Public Interface IGPTableView
        Inherits IGPValue
    End Interface

    Public Interface IGPRasterCatalogLayer
        Inherits IGPValue
    End Interface

    Public Class GPStringType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("String")
        End Sub

        Public Overrides Function CreateValue(ByVal text As String) As IGPValue
            Return New GPString() With {.Value = text}
        End Function
    End Class

    Public Class GPLongType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("Long")
        End Sub

        Public Overrides Function CreateValue(ByVal text As String) As IGPValue
            Dim v As New GPLong()
            v.SetAsText(text)
            Return v
        End Function
    End Class

    Public Class GPDoubleType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("Double")
        End Sub

        Public Overrides Function CreateValue(ByVal text As String) As IGPValue
            Dim v As New GPDouble()
            v.SetAsText(text)
            Return v
        End Function
    End Class

    Public Class GPBooleanType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("Boolean")
        End Sub

        Public Overrides Function CreateValue(ByVal text As String) As IGPValue
            Dim v As New GPBoolean()
            v.SetAsText(text)
            Return v
        End Function
    End Class

    ''' <summary>
    ''' No CreateValue override here, so a date text becomes a plain GPValueBase that does not
    ''' implement IGPDate, whereas the ArcObjects GPDateType creates a GPDate value; casting the
    ''' result to IGPDate fails in this stub.
    ''' </summary>
    Public Class GPDateType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("Date")
        End Sub
    End Class

    ''' <summary>
    ''' CreateValue is not overridden, so the value created is a GPValueBase rather than the
    ''' GPExtent that the ArcObjects extent type returns.
    ''' </summary>
    Public Class GPExtentType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("Extent")
        End Sub
    End Class

    Public Class GPLinearUnitType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("Linear Unit")
        End Sub
    End Class

    Public Class GPSpatialReferenceType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("Spatial Reference")
        End Sub
    End Class

    ''' <summary>
    ''' CreateValue is inherited, so it gives a plain GPValueBase that does not implement
    ''' IGPFeatureLayer, unlike the ArcObjects type, whose values are feature layer values.
    ''' </summary>
    Public Class GPFeatureLayerType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("Feature Layer")
        End Sub
    End Class

    Public Class GPFeatureLayerTypeClass
        Inherits GPFeatureLayerType
    End Class

    Public Class GPRasterLayerType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("Raster Layer")
        End Sub
    End Class

    Public Class GPRasterLayerTypeClass
        Inherits GPRasterLayerType
    End Class

    Public Class GPTableViewType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("Table View")
        End Sub
    End Class

    Public Class GPRasterCatalogLayerType
        Inherits GPDataTypeBase

        Public Sub New()
            MyBase.New("Raster Catalog Layer")
        End Sub
    End Class

    Public Class GPMultiValueType
        Inherits GPDataTypeBase
        Implements IGPMultiValueType

        Public Sub New()
            MyBase.New("Multiple Value")
        End Sub

        Public Property MemberDataType() As IGPDataType Implements IGPMultiValueType.MemberDataType

        Public Overrides Function CreateValue(ByVal text As String) As IGPValue
            Dim v As New GPMultiValue() With {.MemberDataType = MemberDataType}
            v.SetAsText(text)
            Return v
        End Function
    End Class

    Public Class GPString
        Inherits GPValueBase
        Implements IGPString

        Public Sub New()
            MyBase.New(New GPDataTypeBase("String"))
        End Sub

        Public Property Value() As String Implements IGPString.Value
            Get
                Return m_text
            End Get
            Set(ByVal value As String)
                m_text = If(value, "")
            End Set
        End Property
    End Class

    Public Class GPLong
        Inherits GPValueBase
        Implements IGPLong

        Public Sub New()
            MyBase.New(New GPDataTypeBase("Long"))
        End Sub

        Public Property Value() As Integer Implements IGPLong.Value
            Get
                Return If(m_text = "", 0, CInt(m_text))
            End Get
            Set(ByVal value As Integer)
                m_text = CStr(value)
            End Set
        End Property
    End Class

    Public Class GPDouble
        Inherits GPValueBase
        Implements IGPDouble

        Public Sub New()
            MyBase.New(New GPDataTypeBase("Double"))
        End Sub

        Public Property Value() As Double Implements IGPDouble.Value
            Get
                Return If(m_text = "", 0, CDbl(m_text))
            End Get
            Set(ByVal value As Double)
                m_text = CStr(value)
            End Set
        End Property
    End Class

    Public Class GPBoolean
        Inherits GPValueBase
        Implements IGPBoolean

        Public Sub New()
            MyBase.New(New GPDataTypeBase("Boolean"))
        End Sub

        Public Property Value() As Boolean Implements IGPBoolean.Value
            Get
                Return m_text.Equals("true", StringComparison.OrdinalIgnoreCase)
            End Get
            Set(ByVal value As Boolean)
                m_text = If(value, "true", "false")
            End Set
        End Property
    End Class

    Public Class GPDate
        Inherits GPValueBase
        Implements IGPDate

        Public Sub New()
            MyBase.New(New GPDataTypeBase("Date"))
        End Sub

        Public Property Value() As Date Implements IGPDate.Value
            Get
                Return If(m_text = "", Date.MinValue, CDate(m_text))
            End Get
            Set(ByVal value As Date)
                m_text = CStr(value)
            End Set
        End Property
    End Class

    ''' <summary>An extent kept as text "xmin ymin xmax ymax".</summary>
    Public Class GPExtent
        Inherits GPValueBase
        Implements IGPExtent

        Public Sub New()
            MyBase.New(New GPDataTypeBase("Extent"))
        End Sub

        ''' <summary>
        ''' extentType and map are ignored, so the text always comes from the envelope passed in;
        ''' the ArcObjects value uses the extent type to choose which extent it holds.
        ''' </summary>
        Public Sub SetExtent(ByVal extentType As esriGPExtentEnum, ByVal map As Object, ByVal extent As IEnvelope) Implements IGPExtent.SetExtent
            m_text = If(extent Is Nothing OrElse extent.IsEmpty, "", String.Join(" ", extent.XMin, extent.YMin, extent.XMax, extent.YMax))
        End Sub

        Public Function GetExtent(ByVal sr As ISpatialReference) As IEnvelope Implements IGPExtent.GetExtent
            Dim env As New Envelope()
            Dim parts = m_text.Split(" "c)
            If parts.Length = 4 Then env.PutCoords(CDbl(parts(0)), CDbl(parts(1)), CDbl(parts(2)), CDbl(parts(3)))
            Return env
        End Function
    End Class

    ''' <summary>A distance and its unit, kept as text "value unit".</summary>
    Public Class GPLinearUnit
        Inherits GPValueBase
        Implements IGPLinearUnit

        Private m_units As esriUnits = esriUnits.esriMeters

        Public Sub New()
            MyBase.New(New GPDataTypeBase("Linear Unit"))
        End Sub

        Public Property Value() As Double Implements IGPLinearUnit.Value
            Get
                Return If(m_text = "", 0, CDbl(m_text.Split(" "c)(0)))
            End Get
            Set(ByVal value As Double)
                m_text = value & " " & m_units.ToString().Substring(4)
            End Set
        End Property

        Public Property Units() As esriUnits Implements IGPLinearUnit.Units
            Get
                Return m_units
            End Get
            Set(ByVal value As esriUnits)
                m_units = value
                If m_text <> "" Then Me.Value = Me.Value
            End Set
        End Property
    End Class

    Public Class GPSpatialReference
        Inherits GPValueBase
        Implements IGPSpatialReference, IGPCoordinateSystem

        Private m_sr As ISpatialReference

        Public Sub New()
            MyBase.New(New GPDataTypeBase("Spatial Reference"))
        End Sub

        Public Property SpatialReference() As ISpatialReference Implements IGPSpatialReference.SpatialReference, IGPCoordinateSystem.SpatialReference
            Get
                Return m_sr
            End Get
            Set(ByVal value As ISpatialReference)
                m_sr = value
                m_text = If(value Is Nothing, "", value.Name)
            End Set
        End Property
    End Class

    ''' <summary>Several values of one type, kept as text separated by ";".</summary>
    Public Class GPMultiValue
        Inherits GPValueBase
        Implements IGPMultiValue

        Private ReadOnly m_values As New List(Of IGPValue)

        Public Sub New()
            MyBase.New(New GPDataTypeBase("Multiple Value"))
        End Sub

        Public Property MemberDataType() As IGPDataType Implements IGPMultiValue.MemberDataType

        Public ReadOnly Property Count() As Integer Implements IGPMultiValue.Count
            Get
                Return m_values.Count
            End Get
        End Property

        Public ReadOnly Property Value(ByVal index As Integer) As IGPValue Implements IGPMultiValue.Value
            Get
                Return m_values(index)
            End Get
        End Property

        Public Sub AddValue(ByVal value As IGPValue) Implements IGPMultiValue.AddValue
            m_values.Add(value)
        End Sub

        Public Overrides Function GetAsText() As String
            Return String.Join(";", m_values.Select(Function(v) v.GetAsText()))
        End Function

        Public Overrides Function SetAsText(ByVal text As String) As IGPMessage
            m_values.Clear()
            For Each part In If(text, "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                m_values.Add(If(MemberDataType, New GPStringType()).CreateValue(part))
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>A layer or dataset value: the name of a map layer or the path of a dataset.</summary>
    Public Class GPFeatureLayer
        Inherits GPValueBase
        Implements IGPFeatureLayer

        Public Sub New()
            MyBase.New(New GPFeatureLayerType())
        End Sub
    End Class

    ''' <summary>The coded values a string or number parameter may take.</summary>
    Public Interface IGPCodedValueDomain
        Inherits IGPDomain
        ReadOnly Property CodeCount() As Integer
        ReadOnly Property Value(ByVal index As Integer) As IGPValue
        ReadOnly Property Name(ByVal index As Integer) As String
        Sub AddCode(ByVal Value As IGPValue, ByVal Name As String)
        Sub AddStringCode(ByVal Value As String, ByVal Name As String)
    End Interface

    Public Interface IGPNumericDomain
        Inherits IGPDomain
        Property LowLimit() As Double
        Property LowLimitInclusive() As Boolean
        Sub SetHighLimit(ByVal inclusive As Boolean, ByVal limit As Double)
    End Interface

    Public Interface IGPFieldDomain
        Inherits IGPDomain
        Sub AddType(ByVal fieldType As esriFieldType)
        Sub AddExcludeField(ByVal fieldName As String)
    End Interface

    Public Interface IGPFeatureClassDomain
        Inherits IGPDomain
        Sub AddType(ByVal shapeType As esriGeometryType)
    End Interface

    Public Interface IGPFileDomain
        Inherits IGPDomain
        Sub AddType(ByVal extension As String)
    End Interface

    Public Class GPCodedValueDomain
        Implements IGPCodedValueDomain

        Private ReadOnly m_values As New List(Of IGPValue)
        Private ReadOnly m_names As New List(Of String)

        Public ReadOnly Property CodeCount() As Integer Implements IGPCodedValueDomain.CodeCount
            Get
                Return m_values.Count
            End Get
        End Property

        Public ReadOnly Property Value(ByVal index As Integer) As IGPValue Implements IGPCodedValueDomain.Value
            Get
                Return m_values(index)
            End Get
        End Property

        Public ReadOnly Property Name(ByVal index As Integer) As String Implements IGPCodedValueDomain.Name
            Get
                Return m_names(index)
            End Get
        End Property

        Public Sub AddCode(ByVal Value As IGPValue, ByVal Name As String) Implements IGPCodedValueDomain.AddCode
            m_values.Add(Value)
            m_names.Add(Name)
        End Sub

        Public Sub AddStringCode(ByVal Value As String, ByVal Name As String) Implements IGPCodedValueDomain.AddStringCode
            AddCode(New GPString() With {.Value = Value}, Name)
        End Sub

        Public Function MemberOf(ByVal Value As IGPValue) As IGPMessage Implements IGPDomain.MemberOf
            If Value Is Nothing OrElse Value.IsEmpty Then Return Nothing
            Dim texts = Value.GetAsText().Split(";"c)
            For Each t In texts
                If Not m_values.Any(Function(v) v.GetAsText() = t) AndAlso Not m_names.Contains(t) Then
                    Return New GPMessage(2, 1, "The value " & t & " is not a member of the list.")
                End If
            Next
            Return Nothing
        End Function
    End Class

    Public Class GPNumericDomain
        Implements IGPNumericDomain

        Private m_low As Double = Double.MinValue
        Private m_high As Double = Double.MaxValue
        Private m_highInclusive As Boolean = True

        Public Property LowLimit() As Double Implements IGPNumericDomain.LowLimit
            Get
                Return m_low
            End Get
            Set(ByVal value As Double)
                m_low = value
            End Set
        End Property

        Public Property LowLimitInclusive() As Boolean Implements IGPNumericDomain.LowLimitInclusive

        Public Sub SetHighLimit(ByVal inclusive As Boolean, ByVal limit As Double) Implements IGPNumericDomain.SetHighLimit
            m_high = limit
            m_highInclusive = inclusive
        End Sub

        Public Function MemberOf(ByVal Value As IGPValue) As IGPMessage Implements IGPDomain.MemberOf
            If Value Is Nothing OrElse Value.IsEmpty Then Return Nothing
            Dim number As Double
            If Not Double.TryParse(Value.GetAsText(), number) Then Return New GPMessage(2, 1, "The value is not a number.")
            Dim lowOk = If(LowLimitInclusive, number >= m_low, number > m_low)
            Dim highOk = If(m_highInclusive, number <= m_high, number < m_high)
            If lowOk AndAlso highOk Then Return Nothing
            Return New GPMessage(2, 1, "The value is out of the range of the parameter.")
        End Function
    End Class

    Public Class GPFieldDomain
        Implements IGPFieldDomain

        Private ReadOnly m_types As New List(Of esriFieldType)
        Private ReadOnly m_excluded As New List(Of String)

        Public Sub AddType(ByVal fieldType As esriFieldType) Implements IGPFieldDomain.AddType
            m_types.Add(fieldType)
        End Sub

        Public Sub AddExcludeField(ByVal fieldName As String) Implements IGPFieldDomain.AddExcludeField
            m_excluded.Add(fieldName)
        End Sub

        ''' <summary>
        ''' Only the excluded names are checked, and the types given to AddType are never used, so a
        ''' field of any type passes here; the ArcObjects field domain also rejects fields whose
        ''' type was not added.
        ''' </summary>
        Public Function MemberOf(ByVal Value As IGPValue) As IGPMessage Implements IGPDomain.MemberOf
            If Value IsNot Nothing AndAlso m_excluded.Contains(Value.GetAsText(), StringComparer.OrdinalIgnoreCase) Then
                Return New GPMessage(2, 1, "The field " & Value.GetAsText() & " may not be used.")
            End If
            Return Nothing
        End Function
    End Class

    Public Class GPFeatureClassDomain
        Implements IGPFeatureClassDomain

        Friend ReadOnly ShapeTypes As New List(Of esriGeometryType)

        Public Sub AddType(ByVal shapeType As esriGeometryType) Implements IGPFeatureClassDomain.AddType
            ShapeTypes.Add(shapeType)
        End Sub

        ''' <summary>
        ''' Always returns Nothing, so no value is rejected whatever shape types were added; the
        ''' ArcObjects feature class domain reports an error for a feature class whose geometry type
        ''' is not among them.
        ''' </summary>
        Public Function MemberOf(ByVal Value As IGPValue) As IGPMessage Implements IGPDomain.MemberOf
            Return Nothing
        End Function
    End Class

    Public Class GPFileDomain
        Implements IGPFileDomain

        Private ReadOnly m_extensions As New List(Of String)

        Public Sub AddType(ByVal extension As String) Implements IGPFileDomain.AddType
            m_extensions.Add(extension.TrimStart("."c))
        End Sub

        Public Function MemberOf(ByVal Value As IGPValue) As IGPMessage Implements IGPDomain.MemberOf
            If Value Is Nothing OrElse Value.IsEmpty OrElse m_extensions.Count = 0 Then Return Nothing
            Dim ext = IO.Path.GetExtension(Value.GetAsText()).TrimStart("."c)
            If m_extensions.Contains(ext, StringComparer.OrdinalIgnoreCase) Then Return Nothing
            Return New GPMessage(2, 1, "The file must be of type " & String.Join(", ", m_extensions) & ".")
        End Function
    End Class

    Public Interface IGPParameterEdit
        Inherits IGPParameter
        Shadows Property Name() As String
        Shadows Property DisplayName() As String
        Shadows Property DataType() As IGPDataType
        Shadows Property Value() As IGPValue
        Shadows Property Direction() As esriGPParameterDirection
        Shadows Property ParameterType() As esriGPParameterType
        Shadows Property Domain() As IGPDomain
        Sub AddDependency(ByVal dependencyName As String)
    End Interface

    Public Interface IGPParameterEdit2
        Inherits IGPParameterEdit
        Shadows Property Enabled() As Boolean
    End Interface

    Public Interface IGPParameterEdit3
        Inherits IGPParameterEdit2
        Property ControlCLSID() As UID
        Shadows Property Category() As String
    End Interface

    Public Class GPParameter
        Implements IGPParameterEdit3

        Private m_enabled As Boolean = True
        Private m_category As String = ""
        Friend ReadOnly Dependencies As New List(Of String)

        Public Property Name() As String Implements IGPParameterEdit.Name, IGPParameter.Name
        Public Property DisplayName() As String Implements IGPParameterEdit.DisplayName, IGPParameter.DisplayName
        Public Property DataType() As IGPDataType Implements IGPParameterEdit.DataType, IGPParameter.DataType
        Public Property Value() As IGPValue Implements IGPParameterEdit.Value, IGPParameter.Value
        Public Property Direction() As esriGPParameterDirection Implements IGPParameterEdit.Direction, IGPParameter.Direction
        Public Property ParameterType() As esriGPParameterType Implements IGPParameterEdit.ParameterType, IGPParameter.ParameterType
        Public Property Domain() As IGPDomain Implements IGPParameterEdit.Domain, IGPParameter.Domain
        Public Property ControlCLSID() As UID Implements IGPParameterEdit3.ControlCLSID

        Public Property Enabled() As Boolean Implements IGPParameterEdit2.Enabled, IGPParameter.Enabled
            Get
                Return m_enabled
            End Get
            Set(ByVal value As Boolean)
                m_enabled = value
            End Set
        End Property

        Public Property Category() As String Implements IGPParameterEdit3.Category, IGPParameter.Category
            Get
                Return m_category
            End Get
            Set(ByVal value As String)
                m_category = value
            End Set
        End Property

        Public Sub AddDependency(ByVal dependencyName As String) Implements IGPParameterEdit.AddDependency
            Dependencies.Add(dependencyName)
        End Sub
    End Class

    Public Class GPParameterClass
        Inherits GPParameter
    End Class

End Namespace
