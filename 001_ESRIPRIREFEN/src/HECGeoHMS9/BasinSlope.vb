' Toolbar command that opens the BasinSlope_geohms geoprocessing tool from ArcToolbox in ArcMap.
' The shared registration functions add or remove the class under the MxCommands category, keyed
' by the class GUID. The constructor fixes the caption, category and name. OnCreate stores the
' application and enables the command only for ArcMap. OnClick finds the ArcToolbox extension,
' looks up the tool by name and hands it to a GPToolCommandHelper to run.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports System.Data.OleDb
Imports ESRI.ArcGIS.Utility.Converters
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Drawing
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.CATIDs

Namespace HECGeoHMS9
''' <summary>
''' COM-visible toolbar command. The ComClass class ID must equal ClassId, which registration uses for the
''' category key.
''' </summary>
<ComClass(BasinSlope.ClassId, BasinSlope.InterfaceId, BasinSlope.EventsId), _
ProgId("ESRI.PRIREFEN.QuareVik.BasinSlope")> _
Public NotInheritable Class BasinSlope
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, adding the class to the MxCommands component
    ''' category.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' The counterpart run on unregistration, removing that category entry.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces emit literal braces, giving a key like
        ' HKEY_CLASSES_ROOT\CLSID\{FEFBA47F-CB8B-4B70-856D-CC71F23328B8}.
        Dim key As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(key)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim key As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(key)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Must stay equal to the ComClass class ID, or a different COM class is registered.
    ''' </summary>
    Public Const ClassId As String = "FEFBA47F-CB8B-4B70-856D-CC71F23328B8"
    Public Const InterfaceId As String = "2A1A7583-F570-4925-B13B-721CEA3C8C34"
    Public Const EventsId As String = "673D5D0B-3249-49A8-8100-923AC0AD943E"
    ''' <summary>
    ''' Set only by OnCreate when the hook is not Nothing; OnClick depends on it being set.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Basin Slope"
        m_message = m_caption
        m_toolTip = m_caption
        ' Gives "GARNEMEX-GeoHMS_Basin Slope".
        m_name = m_category & "_" & m_caption
    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)

        ' With a null hook the command keeps its default state and m_application remains Nothing.
        If Not hook Is Nothing Then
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
        Dim Tool As IGPTool

        Try

            ' Find the ArcToolbox extension
            Dim appUID As New UID
            appUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            ' If the extension is not loaded the cast yields Nothing and reading ArcToolbox
            ' throws, which the outer Catch reports as the full exception text.
            Dim m_toolExt As IArcToolboxExtension = CType(m_application.FindExtensionByCLSID(appUID), IArcToolboxExtension)

            ' Retrieve default ArcToolbox instance from ArcToolboxExtension
            Dim m_toolbox As IArcToolbox = m_toolExt.ArcToolbox

            ' Find the tool inside the toolbox
            Try
                ' A failed lookup is swallowed so that it reaches the Nothing check below, which
                ' shows a readable message.
                Tool = m_toolbox.GetToolbyNameString("BasinSlope_geohms")
            Catch ex As Exception
            End Try

            If Tool Is Nothing Then
                MsgBox("BasinSlope tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If

            ' Run the tool in ArcMap
            Dim cmdHelper As IGPToolCommandHelper
            cmdHelper = New GPToolCommandHelper
            cmdHelper.SetTool(Tool)
            ' SetTool must come before Invoke, which runs the chosen tool.
            cmdHelper.Invoke(Nothing)

        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try

    End Sub

End Class
End Namespace
