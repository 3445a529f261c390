' Adds an ArcMap command in the HEC-GeoHMS category that opens the geoprocessing dialog for the
' toolbox tool named "GageThiessenPolygon_geohms". OnCreate stores the host application and
' enables the command only when the host is ArcMap. OnClick then uses that stored application to
' reach the ArcToolbox extension, look up the tool and pass it to a command helper that shows the
' dialog. The COM registration hooks add or remove the class's CLSID in the MxCommands component
' category when the assembly is registered or unregistered.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoprocessingUI

Namespace HECGeoHMS9
''' <summary>
''' Summary description for GageThiessenPolygon.
''' </summary>
<ComClass(GageThiessenPolygon.ClassId, GageThiessenPolygon.InterfaceId, GageThiessenPolygon.EventsId), _
ProgId("ESRI.PRIREFEN.HECGeoHMS9.GageThiessenPolygon")> _
Public NotInheritable Class GageThiessenPolygon
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs feed the ComClass attribute; ClassId becomes the CLSID that the registration
    ''' helpers write under HKEY_CLASSES_ROOT.
    ''' </summary>
    Public Const ClassId As String = "ea7cbc98-61a9-4c3a-b05d-7fdd336151ab"
    Public Const InterfaceId As String = "53c9dde4-bd1d-4c27-b055-79dee19b5339"
    Public Const EventsId As String = "5ecb78ac-25b6-4dcf-8f32-921a67564e25"
#End Region
#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute(), _
     System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute(), _
     System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, so the key comes out as
        ' HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region
    ''' <summary>
    ''' Assigned only in OnCreate; OnClick calls FindExtensionByCLSID on it.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication
    Public Sub New()

        m_category = "HEC-GeoHMS" 'localizable text
        m_caption = "Gage Thiessen Polygon"
        m_message = m_caption 'localizable text 
        m_toolTip = m_caption 'localizable text 
        ' This yields the id "HEC-GeoHMS_Gage Thiessen Polygon".
        m_name = m_category & "_" & m_caption   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then

            ' The cast runs before the ArcMap test, so a hook that is not an IApplication throws
            ' here.
            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub
    Public Overrides Sub OnClick()
        Dim pGPTool As IGPTool
        Try
            Dim pUID As UID = New UID
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            ' If the extension is not loaded, the next line throws and the outer Catch shows the
            ' exception text.
            Dim pArcToolboxEx As IArcToolboxExtension = CType(m_application.FindExtensionByCLSID(pUID), IArcToolboxExtension)
            'Get the toolbox
            Dim pArcToolBox As IArcToolbox = pArcToolboxEx.ArcToolbox
            'Get the tool
            Try
                ' Lookup errors are swallowed so a missing tool reaches the Nothing check and gets
                ' the short message, not a stack trace.
                pGPTool = pArcToolBox.GetToolbyNameString("GageThiessenPolygon_geohms")
            Catch ex As Exception
            End Try
            If pGPTool Is Nothing Then
                MsgBox("GageThiessenPolygon tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If
            'Show the tool dialog
            Dim dlg As IGPToolCommandHelper = New GPToolCommandHelperClass
            dlg.SetTool(pGPTool)
            ' Passing Nothing opens the tool dialog.
            dlg.Invoke(Nothing)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub
End Class
End Namespace
