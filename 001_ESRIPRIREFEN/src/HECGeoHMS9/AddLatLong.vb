' An ArcMap command that, when clicked, finds the AddLatitudeLongitude_geohms geoprocessing tool
' through the ArcToolbox extension and runs it through a GP tool command helper. OnCreate stores
' the host application that OnClick later uses to reach the extension, and it enables the command
' only when the hook is an ArcMap application. COM registration adds the class to the MxCommands
' category so ArcMap can offer it. Failures are shown to the user in message boxes rather than
' raised.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoprocessingUI
Imports System.Windows.Forms
Namespace HECGeoHMS9
<ComClass(AddLatLong.ClassId, AddLatLong.InterfaceId, AddLatLong.EventsId), _
 ProgId("ESRI.PRIREFEN.HECGeoHMS9.AddLatLong")> _
Public NotInheritable Class AddLatLong
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' With ComClass, this value becomes the type's GUID, which the registration functions put into
    ''' the CLSID registry key.
    ''' </summary>
    Public Const ClassId As String = "55566f3b-7ca4-432b-ba56-7a040ebdd854"
    Public Const InterfaceId As String = "d5e875a3-8932-4c51-9a60-e866fb70baed"
    Public Const EventsId As String = "8afeae85-b162-4931-a802-6b590af9173b"
#End Region

    Private m_application As IApplication
    Public Sub New()
        MyBase.New()
        MyBase.m_category = "HEC-GeoHMS"
        MyBase.m_caption = "Add Latitude Longitude"
        MyBase.m_message = MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption
        ' With the values above, the name becomes "HEC-GeoHMS_Add Latitude Longitude".
        MyBase.m_name = m_category & "_" & m_caption   'unique id, non-localizable
    End Sub
#Region "COMRegistration Function(s)"
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As [Type])
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction, ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As [Type])
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces, so the key reads HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region
   
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then
            Exit Sub
        End If
        ' Kept for OnClick, which needs the application to look up the ArcToolbox extension.
        Me.m_application = CType(hook, IApplication)
        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub
    Public Overrides Sub OnClick()
        Dim gpTool As IGPTool = Nothing
        Try
            'Get add lat long tool
            Dim pUID As UID
            Dim arcTbxExt As IArcToolboxExtension
            pUID = New UID
            ' A UID takes a ProgID string as well as a GUID.
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            arcTbxExt = CType(Me.m_application.FindExtensionByCLSID(pUID), ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension)
            Dim arcToolbox As IArcToolbox
            arcToolbox = arcTbxExt.ArcToolbox
            ' Lookup errors are swallowed here, so a missing tool reaches the Nothing check below
            ' and gets the specific message instead of the generic handler.
            Try
                gpTool = arcToolbox.GetToolbyNameString("AddLatitudeLongitude_geohms")
            Catch ex As Exception
            End Try
            If gpTool Is Nothing Then
                MsgBox("AddLatitudeLongitude_geohms tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If

            'Execute GP tool
            Dim pGPToolCommand As IGPToolCommandHelper
            pGPToolCommand = New GPToolCommandHelper
            pGPToolCommand.SetTool(gpTool)

            ' Nothing is passed, so no parameter values are preset for the tool.
            pGPToolCommand.Invoke(Nothing)
        Catch ex As Exception
            ' ToString includes the exception type and stack trace, not just the message.
            MsgBox(ex.ToString)
        End Try

    End Sub

End Class
End Namespace
