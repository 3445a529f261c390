' Adds an ArcMap command captioned "Build Walls" that finds the Arc Hydro geoprocessing tool
' BuildWalls_archydro in ArcToolbox and launches it through the geoprocessing command helper. COM
' registration places the class in ArcMap's command category. OnCreate keeps the hosting
' application and enables the command only when that host is ArcMap. OnClick then reads the kept
' application to reach the ArcToolbox extension and the tool, so OnCreate has to run before
' OnClick.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem

Namespace HECGeoHMS9
''' <summary>
''' The ComClass attribute ties the class, its interface and its events to the three GUID constants
''' below, and the ProgId is the name under which COM clients can create it.
''' </summary>
<ComClass(BuildWalls.ClassId, BuildWalls.InterfaceId, BuildWalls.EventsId), _
 ProgId("ESRI.PRIREFEN.QuareVik.BuildWalls")> _
Public NotInheritable Class BuildWalls
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces.
    Public Const ClassId As String = "110bbbaa-8bd7-4dfb-b266-2f8a5452a137"
    Public Const InterfaceId As String = "4e3d6805-f5c8-4ee5-ac9a-8c4f0a0a39c1"
    Public Const EventsId As String = "3ec2b83a-95ee-4d13-99ed-d06f1be6c9a6"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces, so the key takes the form
        ' HKEY_CLASSES_ROOT\CLSID\{guid} with the type's GUID in the middle.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommands enters this CLSID in ArcMap's commands component category, which is where
        ' ArcMap looks for commands it can offer.
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

#Region "Command implementation"
#Region "Variables"
    ''' <summary>
    ''' Filled only by OnCreate when it receives a hook; until then it is Nothing, and OnClick's
    ''' first use of it throws into the outer Catch.
    ''' </summary>
    Private m_application As IApplication
#End Region

    ' A creatable COM class must have a Public Sub New()
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject. 
    Public Sub New()
        MyBase.New()

        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Build Walls"
        m_message = m_caption 'localizable text

        m_toolTip = m_caption
        ' Gives "GARNEMEX-GeoHMS_Build Walls".
        m_name = m_category & "_" & m_caption
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim pToolbox As IArcToolbox
        Dim pTool As IGPTool

        Try
            Dim pToolboxExtension As IArcToolboxExtension
            Dim pUID As UID = New UIDClass()
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            pToolboxExtension = CType(m_application.FindExtensionByCLSID(pUID), IArcToolboxExtension)
            pToolbox = pToolboxExtension.ArcToolbox
            Try
                ' Lookup errors are swallowed here so that a missing tool reaches the Nothing
                ' check below and gets the explanatory message rather than a stack trace.
                pTool = pToolbox.GetToolbyNameString("BuildWalls_archydro")
            Catch anyException As Exception
            End Try
            If pTool Is Nothing Then
                MsgBox("BuildWalls tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Return
            End If

            Dim gpHelper As IGPToolCommandHelper = New GPToolCommandHelperClass()
            gpHelper.SetTool(pTool)
            gpHelper.Invoke(Nothing)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
        End Try
    End Sub
#End Region

End Class
End Namespace
