Namespace ApHydro

    ''' <summary>
    ''' The shared hydro functions that the project's function classes inherit.
    ''' </summary>
    Public Class ApFunctions
        Inherits ApFramework9.ApConfig

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        ''' <summary>Adds to the target workspace every domain of the source workspace that it does not hold yet.</summary>
        Public Shared Sub CopyAllDomains(ByVal sourceWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspaceDomains, ByVal targetWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspaceDomains)
            Dim domains As ESRI.ArcGIS.Geodatabase.IEnumDomain = sourceWorkspace.Domains
            Dim domain As ESRI.ArcGIS.Geodatabase.IDomain = domains.Next
            Do While Not domain Is Nothing
                If targetWorkspace.DomainByName(domain.Name) Is Nothing Then targetWorkspace.AddDomain(domain)
                domain = domains.Next
            Loop
        End Sub

        ''' <summary>
        ''' The factor that turns the dataset's Z values (meters) into its XY units: 1 / meters per
        ''' unit for a projected system, the degrees of one meter at the equator for a geographic one.
        ''' False when the dataset has no spatial reference.
        ''' </summary>
        Public Shared Function GetDatasetZFactor(ByVal geoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset, ByRef zFactor As Double, ByVal sMsg As String) As Boolean
            Dim spatialReference As ESRI.ArcGIS.Geometry.ISpatialReference = geoDataset.SpatialReference
            If TypeOf spatialReference Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem Then
                zFactor = 1 / CType(spatialReference, ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem).CoordinateUnit.MetersPerUnit
            ElseIf TypeOf spatialReference Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem Then
                zFactor = 1 / 111320.0
            Else
                Return False
            End If
            Return True
        End Function

    End Class

End Namespace
