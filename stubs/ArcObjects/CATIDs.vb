' Stand-in for the host's ESRI.ArcGIS.ADF.CATIDs: component-category registration helpers. There is
' no registry of categories here; the host finds classes by ProgId or type name, so these do nothing.
Namespace ESRI.ArcGIS.ADF.CATIDs

    Public NotInheritable Class MxCommands
        Public Shared Sub Register(ByVal regKey As String)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
        End Sub
    End Class

    Public NotInheritable Class MxCommandBars
        Public Shared Sub Register(ByVal regKey As String)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
        End Sub
    End Class

    Public NotInheritable Class EditorExtensions
        Public Shared Sub Register(ByVal regKey As String)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
        End Sub
    End Class

    Public NotInheritable Class MxDockableWindows
        Public Shared Sub Register(ByVal regKey As String)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
        End Sub
    End Class

End Namespace
