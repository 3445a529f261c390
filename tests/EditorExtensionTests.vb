Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Public Class EditorExtensionTests

    <Fact>
    Public Sub FeaturesCreatedWhileEditingGetTheNextIDs()
        Dim layer = TestHost.AddLayer(TestHost.NewMap(), "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID")
        Dim workspace = CType(layer.FeatureClass, IDataset).Workspace
        Dim editor = TestHost.App.Editor
        ' Both features are created inside one edit session, and StopEditing(True) saves the
        ' edits. The test expects HYDROID values 1 and 2 in the order of creation, read back
        ' through each feature's OID.
        editor.StartEditing(workspace)
        Dim first = layer.FeatureClass.CreateFeature()
        first.Store()
        Dim second = layer.FeatureClass.CreateFeature()
        second.Store()
        editor.StopEditing(True)
        Dim hydroID = layer.FeatureClass.FindField("HYDROID")
        Assert.Equal({1, 2}, {CInt(layer.FeatureClass.GetFeature(first.OID).Value(hydroID)), CInt(layer.FeatureClass.GetFeature(second.OID).Value(hydroID))})
    End Sub

End Class
