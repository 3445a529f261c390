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
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices

Namespace HECGeoHMS9
''' <summary>
''' COM-visible toolbar command. The ComClass class ID must equal ClassId, because registration writes the
''' category key under this GUID.
''' </summary>
<ComClass(BasinCentroid.ClassId, BasinCentroid.InterfaceId, BasinCentroid.EventsId), _
ProgId("ESRI.PRIREFEN.QuareVik.BasinCentroid")> _
Public NotInheritable Class BasinCentroid
    Inherits BaseCommand

#Region "COM Registration Function(s)"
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
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal, giving a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{2CCDC2BF-2044-47E0-B62D-F116A837C21F}.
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
    ''' Must stay equal to the ComClass class ID. A different value registers a different COM class.
    ''' </summary>
    Public Const ClassId As String = "2CCDC2BF-2044-47E0-B62D-F116A837C21F"
    Public Const InterfaceId As String = "286C0ADC-7DA0-406B-B993-D13DF5DDC82F"
    Public Const EventsId As String = "AA501EAD-8474-4E0D-824F-336FF908756F"

    Private m_application As IApplication

    Public Sub New()
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Basin Centroid"
        m_message = m_caption
        m_toolTip = m_caption
        ' Gives "GARNEMEX-GeoHMS_Basin Centroid".
        m_name = m_category & "_" & m_caption

    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)

        ' With no hook, m_application stays Nothing and OnClick fails inside its outer Try.
        If Not hook Is Nothing Then
            ' The cast comes before the ArcMap test, so a hook that is not an IApplication fails
            ' here rather than just disabling the command.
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
            ' Any failure to get the extension or its toolbox is reported by the outer Catch with
            ' the full exception text.
            Dim m_toolExt As IArcToolboxExtension = CType(m_application.FindExtensionByCLSID(appUID), IArcToolboxExtension)

            ' Retrieve default ArcToolbox instance from ArcToolboxExtension
            Dim m_toolbox As IArcToolbox = m_toolExt.ArcToolbox

            ' Find the tool inside the toolbox
            Try
                ' Lookup errors are swallowed on purpose, so a missing tool reaches the Nothing
                ' check below and gets a readable message instead of a stack trace.
                Tool = m_toolbox.GetToolbyNameString("BasinCentroid_geohms")
            Catch ex As Exception
            End Try

            ' Tool is Nothing both when the lookup returned nothing and when it threw.
            If Tool Is Nothing Then
                MsgBox("BasinCentroid tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If

            ' Run the tool in ArcMap
            Dim cmdHelper As IGPToolCommandHelper
            cmdHelper = New GPToolCommandHelper
            cmdHelper.SetTool(Tool)
            ' No preset parameter values are passed, so the user supplies them in the tool.
            cmdHelper.Invoke(Nothing)

        Catch ex As Exception
            ' ToString includes the exception type and stack trace, not only the message.
            MsgBox(ex.ToString())
        End Try
    End Sub

End Class
End Namespace
