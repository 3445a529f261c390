' Stand-in for the host's older ESRI.ArcGIS.Utility.BaseClasses namespace: its base command is the
' same as the ADF one (BaseClasses.vb), under the older name.

Namespace ESRI.ArcGIS.Utility.BaseClasses

    Public MustInherit Class BaseCommand
        Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    End Class

End Namespace
