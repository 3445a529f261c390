Imports ApFramework9
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Public Class FrameworkTests

    Private Shared ReadOnly Property WorkManager() As ApProgWorkMgr
        Get
            Return CType(TestHost.App.FindExtensionByCLSID(New UID() With {.Value = "ApFramework9.ApProgWorkMgr"}), ApProgWorkMgr)
        End Get
    End Property

    <Fact>
    Public Sub AliasSpellingsReadOneKey()
        For Each key As Object In {102, ApKeyConstants.kHelpInfoKey, ApKeyConstants.ApplicationParameter, ApKeyConstants.ApKeyParam}
            Assert.Equal("Data Management HMS", WorkManager.GetFunctionParam(ApConfig.configNodeName, "DataManagementHMS", WorkManager.GetResString(key)))
        Next
        Assert.Equal(WorkManager.GetResString(143), WorkManager.GetResString(ApKeyConstants.APLAYERS))
        Assert.Equal(WorkManager.GetResString(143), WorkManager.GetResString(ApKeyConstants.C_AP_LAYERS))
    End Sub

    <Fact>
    Public Sub MissingRequiredFieldIsAnErrorNotALayer()
        Dim map = TestHost.NewMap()
        TestHost.AddLayer(map, "Basins", esriGeometryType.esriGeometryPolygon, "HYDROID")
        Dim layers As New ApLayers()
        Dim subbasin = layers.Create("Subbasin", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPolygon)
        subbasin.Fields.Add(subbasin.Fields.Create("HYDROID"))
        subbasin.Fields.Add(subbasin.Fields.Create("AREA", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeDouble))
        layers.Add(subbasin)
        Dim request As New dCollection()
        request.Add("Missing field", WorkManager.GetResString(101))
        request.Add(ApConfig.configNodeName, WorkManager.GetResString(132))
        Dim result As dCollection
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog)
                                                                   dialog.Controls.Find("Subbasin", True)(0).Text = "Basins"
                                                                   dialog.DialogResult = DialogResult.OK
                                                               End Sub}
            result = WorkManager.GetApLayersByCollection(layers, request)
        End Using
        Assert.Null(result.GetValue(0))
        Assert.Contains("AREA", CType(result.GetValue(1), ApError).Description)
    End Sub

End Class
