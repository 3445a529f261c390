' Stand-in for the host's ESRI.ArcGIS.Framework: the application and its extensions. The application
' object itself is made by the host program (stubs/DesktopHost).
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Framework

    Public Interface IExtension
        ReadOnly Property Name() As String
        Sub Startup(ByRef initializationData As Object)
        Sub Shutdown()
    End Interface

    Public Interface IApplication
        Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension
    End Interface

End Namespace
