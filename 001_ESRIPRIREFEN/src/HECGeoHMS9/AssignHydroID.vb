' Adds an ArcMap toolbar command that opens the geoprocessing tool named "AssignHydroID_archydro"
' from ArcToolbox. The shared COM registration functions put the class into the MxCommands
' category so that ArcMap can list it. OnCreate stores the hook as the application and enables the
' command only when the host is ArcMap. OnClick needs that stored application to find the
' ArcToolbox extension, then looks up the tool and hands it to a command helper that runs it.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoprocessingUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing

Namespace HECGeoHMS9
<ComClass("29051ea7-a470-4b6b-a206-6b60f2261a2a", "dec2b1dd-a74d-404c-8c38-4deb17cd420c", "e3a027f1-9ecd-476f-9395-3a3514ffea3d"), ProgId("ESRI.PRIREFEN.HECGeoHMS9.AssignHydroID")> _
Public NotInheritable Class AssignHydroID
Inherits BaseCommand

#Region "Class Constants"
 ''' <summary>
 ''' These three GUIDs repeat the ones in the ComClass attribute above, so a change to one must be
 ''' made to both.
 ''' </summary>
 Public Const ClassId As String = "29051ea7-a470-4b6b-a206-6b60f2261a2a"
    Public Const InterfaceId As String = "dec2b1dd-a74d-404c-8c38-4deb17cd420c"
    Public Const EventsId As String = "e3a027f1-9ecd-476f-9395-3a3514ffea3d"
#End Region

#Region "Class Variables"
    ''' <summary>
    ''' Set once in OnCreate and read in OnClick; if the hook was Nothing it stays Nothing, and
    ''' OnClick's extension lookup then fails into the outer Catch.
    ''' </summary>
    Private m_application As IApplication
#End Region

#Region "COM Registration Function(s)"
    <ComVisible(False), ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False), ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string give literal braces, so the key becomes
        ' HKEY_CLASSES_ROOT\CLSID\{29051ea7-...} with the type's GUID inside.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        m_category = "HEC-GeoHMS" 'localizable text
        m_caption = "Assign HydroID" 'localizable text
        m_message = m_caption 'localizable text
        m_toolTip = m_caption 'localizable text
        m_name = m_category & "_" & m_caption  'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' An early return leaves both the application and m_enabled at their defaults.
        If hook Is Nothing Then Return

        'save the application object
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            ' The command is enabled only when the hook also implements IMxApplication, which
            ' means ArcMap.
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub


    Public Overrides Sub OnClick()
        Try
            Dim m_tool As IGPTool              'GeoHMS tool
            Dim m_eArcToolbox As IArcToolbox   'GeoHMS toolbox
            Dim m_eArcToolboxExtension As IArcToolboxExtension      'Toolbox that implements GeoHMS        
            Dim m_pUID As UID          'Access to GeoHMS
            Dim m_gpHelper As IGPToolCommandHelper

            m_pUID = New UIDClass
            m_pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            ' The ArcToolbox extension is looked up by its ProgID string. If nothing is found,
            ' reading ArcToolbox on the next line throws and the outer Catch shows the exception
            ' text.
            m_eArcToolboxExtension = m_application.FindExtensionByCLSID(m_pUID)
            m_eArcToolbox = m_eArcToolboxExtension.ArcToolbox
            ' The inner Try swallows a failed lookup so that m_tool stays Nothing, and the user
            ' sees the plain message below instead of an exception dump.
            Try
                m_tool = m_eArcToolbox.GetToolbyNameString("AssignHydroID_archydro")
            Catch ex As Exception
            End Try

            If m_tool Is Nothing Then
                MsgBox("AssignHydroID tool not found. Please add ArcHydro Tools to the toolbox and try again!")
            Else
                ' SetTool must come before Invoke, because the helper can only launch the tool it
                ' has been given.
                m_gpHelper = New GPToolCommandHelperClass()
                m_gpHelper.SetTool(m_tool)
                m_gpHelper.Invoke(Nothing)
            End If

        Catch ex As Exception
            ' Shows the whole exception, including its stack text, rather than only the message.
            MsgBox(ex.ToString())
        End Try


    End Sub


End Class
End Namespace
