' Stand-in for the host's ESRI.ArcGIS.ArcMapUI: the marker of the map application, which the
' commands test for before they enable themselves.
Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxApplication
    End Interface

End Namespace
