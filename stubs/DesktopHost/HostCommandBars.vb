' Part of the host stand-in: finds a command by the ID a UID holds, the host's own commands first,
' then the plug-in's. A command found is created with the application and handed back as an item.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem

Public Class HostCommandBars
    Implements ICommandBars

    ''' <summary>The host's zoom to full extent command, known to the code by its class ID.</summary>
    Public Const FullExtentID As String = "{0830FB35-7EE6-11D0-87EC-080009EC732A}"
    ''' <summary>The command that shows the geoprocessing command line; the host has none to show.</summary>
    Public Const CommandLineID As String = "esriGeoprocessingUI.GPCommandLineCmd"

    Private ReadOnly m_app As HostApplication

    Public Sub New(ByVal app As HostApplication)
        m_app = app
    End Sub

    Public Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem Implements ICommandBars.Find
        Dim id As String = CStr(If(TypeOf identifier Is UID, CType(identifier, UID).Value, identifier))
        Dim command As ICommand
        If String.Equals(id, FullExtentID, StringComparison.OrdinalIgnoreCase) Then
            command = New HostCommand("Full Extent", AddressOf ZoomToFullExtent)
        ElseIf String.Equals(id, CommandLineID, StringComparison.OrdinalIgnoreCase) Then
            command = New HostCommand("Command Line", Sub() Return)
        Else
            command = TryCast(ItemResolver.Create(id), ICommand)
            If command Is Nothing Then Return Nothing
            command.OnCreate(m_app)
        End If
        Return New CommandItem(command)
    End Function

    Private Sub ZoomToFullExtent()
        Dim map As Map = CType(m_app.HostDocument.FocusMap, Map)
        map.Extent = map.FullExtent
        map.Refresh()
    End Sub

    ''' <summary>A command of the host itself: a caption and what a click does.</summary>
    Private Class HostCommand
        Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

        Private ReadOnly m_click As Action

        Public Sub New(ByVal caption As String, ByVal click As Action)
            m_caption = caption
            m_click = click
        End Sub

        Public Overrides Sub OnCreate(ByVal hook As Object)
        End Sub

        Public Overrides Sub OnClick()
            m_click()
        End Sub
    End Class

End Class
