Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Namespace HECGeoHMS9
''' <summary>
''' A command that opens a geoprocessing tool dialog.
''' </summary>
<ProgId("ESRI.PRIREFEN.HECGeoHMS9.StreamDefinition")> _
<ComClass(StreamDefinition.ClassId, StreamDefinition.InterfaceId, StreamDefinition.EventsId)> _
Public NotInheritable Class StreamDefinition
    Inherits BaseCommand

#Region "Class GUIDs"
    ''' <summary>
    ''' These IDs must match the ComClass class ID on the class.
    ''' </summary>
    Public Const ClassId As String = "c25c9f31-6be3-41ef-9ada-4617f466547b"
    Public Const InterfaceId As String = "b3f780e9-18f6-4fec-a8a4-d09318cd146a"
    Public Const EventsId As String = "6c45def3-d705-487a-807e-9ef5097e4f86"
#End Region

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal, giving
        ' "HKEY_CLASSES_ROOT\CLSID\{c25c9f31-6be3-41ef-9ada-4617f466547b}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    Private m_application As IApplication

    Public Sub New()
        MyBase.New()

        m_category = "HEC-GeoHMS"
        m_caption = "Stream Definition"
        m_message = m_caption
        m_toolTip = m_caption
        m_name = m_category + "_" + m_caption
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As [Object])
        ' With no hook, the application stays Nothing and the command is never configured.
        If hook Is Nothing Then
            Return
        End If

        m_application = CType(hook, IApplication)

        ' The command is enabled only when the host is ArcMap.
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            Dim appUID As New UIDClass()
            appUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            Dim arcToolBoxExt As IArcToolboxExtension
            ' If the toolbox extension is missing, the cast yields Nothing and the next line
            ' throws. The outer handler then reports that exception.
            arcToolBoxExt = CType(m_application.FindExtensionByCLSID(appUID), IArcToolboxExtension)

            Dim arcToolBox As IArcToolbox
            arcToolBox = arcToolBoxExt.ArcToolbox

            Dim tool As IGPTool = Nothing
            ' A missing tool may throw or return Nothing. The exception is swallowed so both cases
            ' lead to the same message below.
            Try
                ' The tool is found by its name plus the toolbox alias, so it appears only after
                ' Arc Hydro Tools is added to ArcToolbox.
                tool = arcToolBox.GetToolByNameString("StreamDefinition_archydro")
            Catch ex As Exception
            End Try

            If tool Is Nothing Then
                MsgBox("StreamDefinition tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Exit Sub
            End If

            ' The helper opens the tool's own dialog rather than running the tool directly.
            Dim hECGPToolCommandHelper As IGPToolCommandHelper = New GPToolCommandHelperClass()
            hECGPToolCommandHelper.SetTool(tool)
            hECGPToolCommandHelper.Invoke(Nothing)

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

End Class
End Namespace
