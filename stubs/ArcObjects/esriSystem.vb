' Stand-in for the host's ESRI.ArcGIS.esriSystem: UIDs, arrays, sets, names, progress and cancel
' trackers, and the unit and color enumerations.
Namespace ESRI.ArcGIS.esriSystem

    Public Interface IUID
        Property Value() As Object
    End Interface

    Public Class UID
        Implements IUID

        Private m_value As Object

        ''' <summary>
        ''' Whatever is set is kept and read back unchanged, so a ProgId set here still reads as
        ''' that ProgId. The ArcObjects UID accepts a ProgId or a GUID string when set, and reads
        ''' back as the GUID string.
        ''' </summary>
        Public Property Value() As Object Implements IUID.Value
            Get
                Return m_value
            End Get
            Set(ByVal value As Object)
                m_value = value
            End Set
        End Property
    End Class

    Public Class UIDClass
        Inherits UID
    End Class

    Public Enum esriUnits
        esriUnknownUnits = 0
        esriInches = 1
        esriPoints = 2
        esriFeet = 3
        esriYards = 4
        esriMiles = 5
        esriNauticalMiles = 6
        esriMillimeters = 7
        esriCentimeters = 8
        esriMeters = 9
        esriKilometers = 10
        esriDecimalDegrees = 11
        esriDecimeters = 12
    End Enum

    Public Interface IArray
        ReadOnly Property Count() As Integer
        ReadOnly Property Element(ByVal index As Integer) As Object
        Sub Add(ByVal unk As Object)
        Sub Insert(ByVal index As Integer, ByVal unk As Object)
        Sub Remove(ByVal index As Integer)
        Sub RemoveAll()
        Sub Replace(ByVal index As Integer, ByVal unk As Object)
    End Interface

    ''' <summary>An ordered list of objects.</summary>
    Public Class Array
        Implements IArray

        Private ReadOnly m_items As New List(Of Object)

        Public ReadOnly Property Count() As Integer Implements IArray.Count
            Get
                Return m_items.Count
            End Get
        End Property

        Public ReadOnly Property Element(ByVal index As Integer) As Object Implements IArray.Element
            Get
                Return m_items(index)
            End Get
        End Property

        Public Sub Add(ByVal unk As Object) Implements IArray.Add
            m_items.Add(unk)
        End Sub

        Public Sub Insert(ByVal index As Integer, ByVal unk As Object) Implements IArray.Insert
            m_items.Insert(index, unk)
        End Sub

        Public Sub Remove(ByVal index As Integer) Implements IArray.Remove
            m_items.RemoveAt(index)
        End Sub

        Public Sub RemoveAll() Implements IArray.RemoveAll
            m_items.Clear()
        End Sub

        Public Sub Replace(ByVal index As Integer, ByVal unk As Object) Implements IArray.Replace
            m_items(index) = unk
        End Sub
    End Class

    Public Class ArrayClass
        Inherits Array
    End Class

    Public Interface IVariantArray
        ReadOnly Property Count() As Integer
        ReadOnly Property Element(ByVal index As Integer) As Object
        Sub Add(ByVal element As Object)
        Sub Insert(ByVal index As Integer, ByVal element As Object)
        Sub Remove(ByVal index As Integer)
        Sub RemoveAll()
        Sub Replace(ByVal index As Integer, ByVal element As Object)
    End Interface

    ''' <summary>An ordered list of values, as tool arguments are passed.</summary>
    Public Class VarArray
        Inherits Array
        Implements IVariantArray

        Public Shadows ReadOnly Property Count() As Integer Implements IVariantArray.Count
            Get
                Return MyBase.Count
            End Get
        End Property

        Public Shadows ReadOnly Property Element(ByVal index As Integer) As Object Implements IVariantArray.Element
            Get
                Return MyBase.Element(index)
            End Get
        End Property

        Public Shadows Sub Add(ByVal element As Object) Implements IVariantArray.Add
            MyBase.Add(element)
        End Sub

        Public Shadows Sub Insert(ByVal index As Integer, ByVal element As Object) Implements IVariantArray.Insert
            MyBase.Insert(index, element)
        End Sub

        Public Shadows Sub Remove(ByVal index As Integer) Implements IVariantArray.Remove
            MyBase.Remove(index)
        End Sub

        Public Shadows Sub RemoveAll() Implements IVariantArray.RemoveAll
            MyBase.RemoveAll()
        End Sub

        Public Shadows Sub Replace(ByVal index As Integer, ByVal element As Object) Implements IVariantArray.Replace
            MyBase.Replace(index, element)
        End Sub
    End Class

    Public Class VarArrayClass
        Inherits VarArray
    End Class

    Public Interface ISet
        ReadOnly Property Count() As Integer
        Sub Add(ByVal unk As Object)
        Function Find(ByVal unk As Object) As Boolean
        Function [Next]() As Object
        Sub Reset()
        Sub Remove(ByVal unk As Object)
        Sub RemoveAll()
    End Interface

    ''' <summary>An unordered collection read with Reset/Next.</summary>
    Public Class [Set]
        Implements ISet

        Private ReadOnly m_items As New List(Of Object)
        Private m_position As Integer

        Public ReadOnly Property Count() As Integer Implements ISet.Count
            Get
                Return m_items.Count
            End Get
        End Property

        Public Sub Add(ByVal unk As Object) Implements ISet.Add
            If Not m_items.Contains(unk) Then m_items.Add(unk)
        End Sub

        Public Function Find(ByVal unk As Object) As Boolean Implements ISet.Find
            Return m_items.Contains(unk)
        End Function

        Public Function [Next]() As Object Implements ISet.Next
            If m_position >= m_items.Count Then Return Nothing
            m_position += 1
            Return m_items(m_position - 1)
        End Function

        Public Sub Reset() Implements ISet.Reset
            m_position = 0
        End Sub

        Public Sub Remove(ByVal unk As Object) Implements ISet.Remove
            m_items.Remove(unk)
        End Sub

        Public Sub RemoveAll() Implements ISet.RemoveAll
            m_items.Clear()
        End Sub
    End Class

    Public Class SetClass
        Inherits [Set]
    End Class

    Public Interface IPropertySet
        ReadOnly Property Count() As Integer
        Sub SetProperty(ByVal Name As String, ByVal Value As Object)
        Function GetProperty(ByVal Name As String) As Object
    End Interface

    ''' <summary>Named values, names compared without case.</summary>
    Public Class PropertySet
        Implements IPropertySet

        Private ReadOnly m_values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Count() As Integer Implements IPropertySet.Count
            Get
                Return m_values.Count
            End Get
        End Property

        Public Sub SetProperty(ByVal Name As String, ByVal Value As Object) Implements IPropertySet.SetProperty
            m_values(Name) = Value
        End Sub

        Public Function GetProperty(ByVal Name As String) As Object Implements IPropertySet.GetProperty
            Dim value As Object = Nothing
            m_values.TryGetValue(Name, value)
            Return value
        End Function
    End Class

    Public Class PropertySetClass
        Inherits PropertySet
    End Class

    Public Interface IName
        Function Open() As Object
    End Interface

    Public Interface IClone
        Function Clone() As IClone
        Sub Assign(ByVal src As IClone)
        Function IsEqual(ByVal other As IClone) As Boolean
        Function IsIdentical(ByVal other As IClone) As Boolean
    End Interface

    Public Interface IStepProgressor
        Property MinRange() As Integer
        Property MaxRange() As Integer
        Property StepValue() As Integer
        Property Position() As Integer
        Property Message() As String
        Sub [Step]()
        Sub Show()
        Sub Hide()
        Function OffsetPosition(ByVal offset As Integer) As Integer
    End Interface

    Public Interface IProgressor
        Property Message() As String
        Sub Show()
        Sub Hide()
    End Interface

    Public Interface ITrackCancel
        Function [Continue]() As Boolean
        Sub Cancel()
        Sub Reset()
        Property CancelOnClick() As Boolean
        Property CancelOnKeyPress() As Boolean
        Property Progressor() As IProgressor
    End Interface

End Namespace
