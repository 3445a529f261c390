Imports ESRI.ArcGIS.Geometry

Public Class AddLatLongTests

    ''' <summary>Sets the tool dialog's parameters by name and presses OK.</summary>
    Friend Shared Function Fill(ByVal ParamArray nameValues As String()) As Action(Of Form)
        ' The returned action is used as a DialogWatcher answer: names and values alternate, so an
        ' odd count makes nameValues(i + 1) throw, and a name that no control in the dialog or its
        ' children has makes the (0) index throw.
        Return Sub(dialog)
                   For i As Integer = 0 To nameValues.Length - 1 Step 2
                       dialog.Controls.Find(nameValues(i), True)(0).Text = nameValues(i + 1)
                   Next
                   ' Clicking the accept button, rather than setting DialogResult, lets the
                   ' dialog's own OK handler run on the values just typed.
                   CType(dialog.AcceptButton, Button).PerformClick()
               End Sub
    End Function

    <Fact>
    Public Sub AddLatitudeLongitudeWritesDegreesMinutesSeconds()
        Dim map = TestHost.NewMap()
        Dim points = TestHost.AddLayer(map, "Outlets", esriGeometryType.esriGeometryPoint)
        Dim outlet = points.FeatureClass.CreateFeature()
        Dim p As New ESRI.ArcGIS.Geometry.Point()
        p.PutCoords(500000, 3930000)
        outlet.Shape = p
        outlet.Store()
        Using watcher As New DialogWatcher() With {.Answer = Fill("in_point_features", "Outlets")}
            ' Click returns the texts the watcher saw, in order: the tool dialog's title, then the
            ' message the tool shows.
            Assert.Equal({"AddLatitudeLongitude", "Adding latitude and logitude for points.."}, TestHost.Click(watcher, "Utility", "Add Latitude Longitude"))
        End Using
        Dim stored = points.FeatureClass.GetFeature(outlet.OID)
        ' Degrees, minutes and whole seconds are joined by underscores, and a negative longitude
        ' keeps its minus sign on the degrees.
        Assert.Equal("35_30_49", stored.Value(points.FeatureClass.FindField("LATDMS")))
        Assert.Equal("-93_0_0", stored.Value(points.FeatureClass.FindField("LONGDMS")))
    End Sub

End Class
