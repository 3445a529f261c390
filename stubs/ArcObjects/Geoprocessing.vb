' Stand-in for the host's ESRI.ArcGIS.Geoprocessing: a tool found in a toolbox.
Namespace ESRI.ArcGIS.Geoprocessing

    Public Interface IGPTool
        ReadOnly Property Name() As String
        ReadOnly Property DisplayName() As String
    End Interface

End Namespace
