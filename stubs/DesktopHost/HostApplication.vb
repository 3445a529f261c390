' Stand-in for the host's application object, handed to every command's OnCreate.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem

Public Class HostApplication
    Implements IApplication, IMxApplication

    Private ReadOnly m_extensions As New List(Of IExtension)

    Public Sub New()
        m_extensions.Add(New ArcToolboxExtension())
    End Sub

    ''' <summary>Finds a started extension by the ProgId or type name that the UID holds.</summary>
    Public Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
        For Each extension As IExtension In m_extensions
            If ItemResolver.Matches(extension.GetType(), CStr(extensionCLSID.Value)) Then Return extension
        Next
        Return Nothing
    End Function

End Class
