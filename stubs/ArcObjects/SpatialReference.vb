' Stand-in for the host's ESRI.ArcGIS.Geometry spatial references: projected and geographic
' coordinate systems read from well-known text, their units and false origins. Moving coordinates
' between systems hands on to ProjNet.
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>
    ''' Well-known text is read by ProjNet and wrapped as a projected, geographic or unknown
    ''' reference that keeps the source text, its name, authority code and a stored false origin and
    ''' units. The factory builds NAD83, WGS84 and one Albers system from fixed text. Points move
    ''' between two references through a ProjNet transformation of X and Y, with Z carried over.
    ''' LatLonFormat splits decimal degrees into degrees, minutes and seconds.
    ''' </summary>
    Public Enum esriSRGeoCSType
        esriSRGeoCS_NAD1983 = 4269
        esriSRGeoCS_WGS1984 = 4326
    End Enum

    Public Interface ILinearUnit
        ReadOnly Property Name() As String
        ReadOnly Property MetersPerUnit() As Double
    End Interface

    Public Interface ISpatialReference
        ReadOnly Property Name() As String
        ReadOnly Property FactoryCode() As Integer
        Sub GetFalseOriginAndUnits(ByRef falseX As Double, ByRef falseY As Double, ByRef xyUnits As Double)
        Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double)
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property CoordinateUnit() As ILinearUnit
        ReadOnly Property ZCoordinateUnit() As ILinearUnit
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface ISpatialReferenceFactory
        Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem
    End Interface

    Public Interface ISpatialReferenceFactory2
        Inherits ISpatialReferenceFactory
        Function CreateSpatialReference(ByVal wkid As Integer) As ISpatialReference
    End Interface

    Public Class LinearUnit
        Implements ILinearUnit

        Private ReadOnly m_name As String
        Private ReadOnly m_meters As Double

        Public Sub New(ByVal name As String, ByVal metersPerUnit As Double)
            m_name = name
            m_meters = metersPerUnit
        End Sub

        Public ReadOnly Property Name() As String Implements ILinearUnit.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property MetersPerUnit() As Double Implements ILinearUnit.MetersPerUnit
            Get
                Return m_meters
            End Get
        End Property
    End Class

    ''' <summary>A coordinate system given by its well-known text.</summary>
    Public MustInherit Class CoordinateSystemReference
        Implements ISpatialReference, ESRI.ArcGIS.Geodatabase.IControlPrecision2

        Private ReadOnly m_system As CoordinateSystem
        ''' <summary>The text the system was read from, kept because the reader does not take back every text its writer gives.</summary>
        Friend SourceWkt As String
        Private m_falseX As Double, m_falseY As Double, m_units As Double = 1

        Protected Sub New(ByVal system As CoordinateSystem)
            m_system = system
        End Sub

        ''' <summary>Reads well-known text, as a .prj file holds it; Nothing for empty text.</summary>
        Public Shared Function FromWkt(ByVal wkt As String) As ISpatialReference
            If String.IsNullOrWhiteSpace(wkt) Then Return New UnknownCoordinateSystem()
            Dim system = CType(New CoordinateSystemFactory().CreateFromWkt(wkt), CoordinateSystem)
            If TypeOf system Is ProjectedCoordinateSystem Then Return New ProjectedCoordinateSystemReference(system) With {.SourceWkt = wkt}
            If TypeOf system Is GeographicCoordinateSystem Then Return New GeographicCoordinateSystemReference(system) With {.SourceWkt = wkt}
            Return New UnknownCoordinateSystem()
        End Function

        Public ReadOnly Property Wkt() As String
            Get
                Return If(m_system Is Nothing, "", If(SourceWkt, m_system.WKT))
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements ISpatialReference.Name
            Get
                Return If(m_system Is Nothing, "Unknown", m_system.Name)
            End Get
        End Property

        Public ReadOnly Property FactoryCode() As Integer Implements ISpatialReference.FactoryCode
            Get
                Return If(m_system Is Nothing, 0, CInt(m_system.AuthorityCode))
            End Get
        End Property

        ''' <summary>
        ''' The three values are only stored, starting at 0, 0 and 1, and nothing here applies them
        ''' to coordinates, whereas ArcObjects ties them to the reference's XY domain and
        ''' resolution.
        ''' </summary>
        Public Sub GetFalseOriginAndUnits(ByRef falseX As Double, ByRef falseY As Double, ByRef xyUnits As Double) Implements ISpatialReference.GetFalseOriginAndUnits
            falseX = m_falseX
            falseY = m_falseY
            xyUnits = m_units
        End Sub

        Public Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double) Implements ISpatialReference.SetFalseOriginAndUnits
            m_falseX = falseX
            m_falseY = falseY
            m_units = xyUnits
        End Sub

        ''' <summary>A point moved from one system into another.</summary>
        Friend Shared Function Convert(ByVal source As CoordinateSystemReference, ByVal target As CoordinateSystemReference, ByVal p As Point) As Point
            If source.m_system Is Nothing OrElse target.m_system Is Nothing OrElse source.Wkt = target.Wkt Then Return New Point(p.X, p.Y, p.Z)
            Dim transform = New CoordinateTransformationFactory().CreateFromCoordinateSystems(source.m_system, target.m_system)
            Dim xy = transform.MathTransform.Transform(New Double() {p.X, p.Y})
            Return New Point(xy(0), xy(1), p.Z)
        End Function

        ''' <summary>Coordinates are kept as doubles here, so the precision is only remembered.</summary>
        Public Property IsHighPrecision() As Boolean Implements ESRI.ArcGIS.Geodatabase.IControlPrecision2.IsHighPrecision

        Protected ReadOnly Property System() As CoordinateSystem
            Get
                Return m_system
            End Get
        End Property
    End Class

    Public Class ProjectedCoordinateSystemReference
        Inherits CoordinateSystemReference
        Implements IProjectedCoordinateSystem

        Public Sub New(ByVal system As CoordinateSystem)
            MyBase.New(system)
        End Sub

        Public ReadOnly Property CoordinateUnit() As ILinearUnit Implements IProjectedCoordinateSystem.CoordinateUnit
            Get
                Dim unit = CType(System, ProjectedCoordinateSystem).LinearUnit
                Return New LinearUnit(unit.Name, unit.MetersPerUnit)
            End Get
        End Property

        ''' <summary>Heights are taken in the same unit as the coordinates.</summary>
        Public ReadOnly Property ZCoordinateUnit() As ILinearUnit Implements IProjectedCoordinateSystem.ZCoordinateUnit
            Get
                Return CoordinateUnit
            End Get
        End Property
    End Class

    Public Class GeographicCoordinateSystemReference
        Inherits CoordinateSystemReference
        Implements IGeographicCoordinateSystem

        Public Sub New(ByVal system As CoordinateSystem)
            MyBase.New(system)
        End Sub
    End Class

    Public Class UnknownCoordinateSystem
        Inherits CoordinateSystemReference

        Public Sub New()
            MyBase.New(Nothing)
        End Sub
    End Class

    Public Class SpatialReferenceEnvironment
        Implements ISpatialReferenceFactory2

        Private Const Nad83 As String = "GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433],AUTHORITY[""EPSG"",4269]]"
        Private Const Wgs84 As String = "GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433],AUTHORITY[""EPSG"",4326]]"

        Public Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem Implements ISpatialReferenceFactory.CreateGeographicCoordinateSystem
            Select Case gcsType
                Case esriSRGeoCSType.esriSRGeoCS_NAD1983 : Return CType(CoordinateSystemReference.FromWkt(Nad83), IGeographicCoordinateSystem)
                Case esriSRGeoCSType.esriSRGeoCS_WGS1984 : Return CType(CoordinateSystemReference.FromWkt(Wgs84), IGeographicCoordinateSystem)
            End Select
            ' Only these two codes are built here; the ArcObjects factory also builds its many
            ' other predefined geographic systems, which throw here instead.
            Throw New ArgumentException("Geographic coordinate system " & gcsType & " is not known here.")
        End Function

        ''' <summary>The standard hydrologic grid's Albers equal-area system (NAD83, meters).</summary>
        Private Const ShgAlbers As String = "PROJCS[""USA_Contiguous_Albers_Equal_Area_Conic_USGS_version"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Albers_Conic_Equal_Area""],PARAMETER[""False_Easting"",0.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-96.0],PARAMETER[""Standard_Parallel_1"",29.5],PARAMETER[""Standard_Parallel_2"",45.5],PARAMETER[""Latitude_Of_Origin"",23.0],UNIT[""Meter"",1.0]]"

        ''' <summary>A coordinate system by its well-known ID; the geographic ones above and the standard hydrologic grid's (5070, 102039) are the ones known here.</summary>
        Public Function CreateSpatialReference(ByVal wkid As Integer) As ISpatialReference Implements ISpatialReferenceFactory2.CreateSpatialReference
            ' Both IDs come from one shared text that has no authority, so they report the same
            ' name and factory code, while ArcObjects reports each ID as its own code. Any other
            ' ID goes to the geographic lookup and throws unless it is 4269 or 4326.
            If wkid = 5070 OrElse wkid = 102039 Then Return CoordinateSystemReference.FromWkt(ShgAlbers)
            Return CreateGeographicCoordinateSystem(wkid)
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geometry

    Public Interface ILatLonFormat
        Sub GetDMS(ByVal value As Double, ByRef degrees As Integer, ByRef minutes As Integer, ByRef seconds As Double)
    End Interface

    ''' <summary>Splits decimal degrees into whole degrees, whole minutes and seconds (the sign goes with the degrees).</summary>
    Public Class LatLonFormat
        Implements ILatLonFormat

        Public Sub GetDMS(ByVal value As Double, ByRef degrees As Integer, ByRef minutes As Integer, ByRef seconds As Double) Implements ILatLonFormat.GetDMS
            Dim magnitude = Math.Abs(value)
            degrees = CInt(Math.Floor(magnitude)) * Math.Sign(value)
            minutes = CInt(Math.Floor((magnitude - Math.Floor(magnitude)) * 60))
            seconds = (magnitude - Math.Floor(magnitude)) * 3600 - minutes * 60
        End Sub
    End Class

    Public Class LatLonFormatClass
        Inherits LatLonFormat
    End Class

End Namespace
