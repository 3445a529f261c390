' Adds an ArcMap command that opens a geoprocessing tool's dialog when clicked. COM registration
' adds the command to the MxCommands category, so ArcMap can list it. OnCreate keeps the
' application hook and enables the command only inside ArcMap. OnClick uses that hook to find the
' ArcToolbox extension, look up the tool by name and launch its dialog. OnCreate must therefore
' run before OnClick.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices

Namespace HECGeoHMS9
''' <summary>
''' Command that opens the Arc Hydro Stream Segmentation tool dialog
''' </summary>
<ComClass(StreamSegmentation.ClassId, StreamSegmentation.InterfaceId, StreamSegmentation.EventsId), ProgId("ESRI.PRIREFEN.HECGeoHMS9.StreamSegmentation")> _
Public NotInheritable Class StreamSegmentation
    Inherits BaseCommand

    ''' <summary>
    ''' ClassId is the CLSID written into the registry key. Changing any of these GUIDs makes this a
    ''' different COM class, so existing registrations would no longer match.
    ''' </summary>
    Public Const ClassId As String = "04d36263-2911-4abd-835e-046c3e618220"
    Public Const InterfaceId As String = "33349dcc-a9ab-4cdb-8d2f-224c2e2f905d"
    Public Const EventsId As String = "79d4146e-316c-47e2-ab20-d2ae624c7aa8"

    ''' <summary>
    ''' Set in OnCreate and read in OnClick. It stays Nothing when the hook is Nothing.
    ''' </summary>
    Private m_application As IApplication
#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Runs when the assembly is registered for COM.
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal braces, giving
        ' HKEY_CLASSES_ROOT\CLSID\{04d36263-2911-4abd-835e-046c3e618220}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    Public Sub New()
        MyBase.m_category = "HEC-GeoHMS" 'localizable text
        MyBase.m_caption = "Stream Segmentation"   'localizable text
        MyBase.m_message = MyBase.m_caption  'localizable text 
        MyBase.m_toolTip = MyBase.m_caption 'localizable text 
        ' Yields "HEC-GeoHMS_Stream Segmentation".
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption    'unique command name
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' This cast comes before the type test, so a hook that is not an IApplication throws
            ' here.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim tool As IGPTool = Nothing
        Try
            'Get ArcToolbox
            Dim uidArcToolbox As UID = New UID()
            uidArcToolbox.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            Dim exArcToolbox As IArcToolboxExtension = CType(m_application.FindExtensionByCLSID(uidArcToolbox), IArcToolboxExtension)

            'Get tool
            Dim arctoolbox As IArcToolbox = exArcToolbox.ArcToolbox
            ' The lookup failure is swallowed so that a missing tool reaches the Nothing check and
            ' its specific message.
            Try
                tool = arctoolbox.GetToolbyNameString("StreamSegmentation_archydro")
            Catch ex As Exception
            End Try


            If tool Is Nothing Then
                MsgBox("StreamSegmentation tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Exit Sub
            End If


            'Launch Stream Segmentation dialog
            Dim gpHelper As IGPToolCommandHelper = New GPToolCommandHelper
            ' SetTool must come before Invoke, which opens the tool's dialog.
            gpHelper.SetTool(tool)
            gpHelper.Invoke(Nothing)

        Catch ex As Exception
            ' Other failures land here and are shown as full exception text, such as a missing
            ' extension causing a null reference.
            MsgBox(ex.ToString)
        End Try
    End Sub

End Class

End Namespace
