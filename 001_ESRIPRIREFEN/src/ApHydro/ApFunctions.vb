Namespace ApHydro

    ''' <summary>
    ''' The shared hydro functions that the project's function classes inherit.
    ''' </summary>
    Public Class ApFunctions
        Inherits ApFramework9.ApConfig

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        ''' <summary>
        ''' Asks the framework for the layers a command works on, described the wrapper's way. Of the
        ''' ten comma lists in layerSpec (one entry per layer, in order) [0] holds the tags, [2] a code
        ''' other than 0 (2; 1 and 6 for the grid cell outputs) for an output the command creates, [4]
        ''' the kind (1 point, 3 polyline, 4 polygon layer, 7 raster) and [7] the name an output gets.
        ''' The header holds the dialog's title, help file,
        ''' help topic, display flag, map element name and configuration node. Each field spec reads
        ''' "Layer,FIELD, read (1) or written (0), esriFieldType code, width, precision, 1, name,
        ''' alias, description"; a written field is created when missing. The result is the
        ''' framework's: the layers under 0, or Nothing and the error under 1.
        ''' </summary>
        Public Function GetApLayersByWrapper(ByVal apProgMgr As ApFramework9.ApProgWorkMgr, ByVal layerSpec() As Object, ByVal header() As Object, ByVal fieldSpecs As Collection) As ApFramework9.dCollection
            Dim tags() As String = Split(CStr(layerSpec(0)), ",")
            Dim layers As New ApFramework9.ApLayers
            For i As Integer = 0 To tags.Length - 1
                Dim kind As Integer = CInt(Val(Entry(layerSpec(4), i)))
                Dim layer As ApFramework9.ApLayer = layers.Create(Trim(tags(i)), Val(Entry(layerSpec(2), i)) = 0, _
                    IIf(kind = 7, ApFramework9.ApLayerType.apRasterLayer, ApFramework9.ApLayerType.apFeatureLayer))
                If kind <> 7 Then layer.ShapeType = kind
                If Not layer.ForInput Then layer.Name = Entry(layerSpec(7), i)
                layers.Add(layer)
            Next
            For Each spec As String In fieldSpecs
                Dim parts() As String = Split(spec, ",")
                Dim layer As ApFramework9.ApLayer = layers.GetApLayerByTagName(Trim(parts(0)))
                If layer Is Nothing Then Continue For
                layer.Fields.Add(layer.Fields.Create(Trim(parts(1)), _
                    IIf(Trim(parts(2)) = "1", ApFramework9.ApFieldMustExist.apFieldMustExist, ApFramework9.ApFieldMustExist.apFieldCreateIfMissing), _
                    CInt(Val(parts(3))), Nothing, Trim(parts(8)), CInt(Val(parts(4))), CInt(Val(parts(5))), Trim(parts(9))))
            Next
            Dim request As New ApFramework9.dCollection
            request.Add(header(0), apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkCaption))
            request.Add(header(1), apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpFile))
            request.Add(header(2), apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic))
            request.Add(header(3), apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkProgDebug))
            request.Add(header(4), apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkMapName))
            request.Add(header(5), apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkConfigNodeName))
            Return apProgMgr.GetApLayersByCollection(layers, request)
        End Function

        ''' <summary>The entry at a position of a comma list, trimmed; "" past its end.</summary>
        Private Shared Function Entry(ByVal list As Object, ByVal index As Integer) As String
            Dim entries() As String = Split(CStr(list), ",")
            Return IIf(index < entries.Length, Trim(entries(index)), "")
        End Function

        ''' <summary>Deletes a folder with everything in it; True when it is gone.</summary>
        Public Shared Function DeleteFolder(ByVal folderPath As String) As Boolean
            Try
                If IO.Directory.Exists(folderPath) Then IO.Directory.Delete(folderPath, True)
                Return Not IO.Directory.Exists(folderPath)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Deletes a dataset (a feature dataset with its classes); True when it could be deleted.</summary>
        Public Shared Function DeleteDataset(ByVal dataset As ESRI.ArcGIS.Geodatabase.IDataset) As Boolean
            Try
                If dataset Is Nothing OrElse Not dataset.CanDelete Then Return False
                dataset.Delete()
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Deletes a file, or a geodatabase kept as a folder; True when it is gone.</summary>
        Public Shared Function DeleteFile(ByVal filePath As String) As Boolean
            Try
                If IO.File.Exists(filePath) Then IO.File.Delete(filePath)
                If IO.Directory.Exists(filePath) Then IO.Directory.Delete(filePath, True)
                Return Not IO.File.Exists(filePath) AndAlso Not IO.Directory.Exists(filePath)
            Catch ex As Exception
                Return False
            End Try
        End Function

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
