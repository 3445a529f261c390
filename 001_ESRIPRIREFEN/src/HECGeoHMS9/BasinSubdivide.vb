Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApHydro
Imports System.Drawing.Bitmap
Namespace HECGeoHMS9
''' <summary>
''' Command that works in ArcMap/Map/PageLayout
''' </summary>
<ComClass(BasinSubdivide.ClassId, BasinSubdivide.InterfaceId, BasinSubdivide.EventsId), _
ProgId("ESRI.PRIREFEN.HECGeoHMS9.BasinSubdivide")> _
Public NotInheritable Class BasinSubdivide
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "407909b5-7f84-4546-9b2b-9b5798fe18f4"
    Public Const InterfaceId As String = "ef145c61-6dc0-40c7-afc7-ce252c4c15c1"
    Public Const EventsId As String = "2b6c171e-2a75-4ac8-944d-0daaf09ab471"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' ComRegisterFunction makes regasm run this during registration; ComVisible(False) keeps these
    ''' helpers off the class's COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces print as literal braces, so this ClassId gives
        ' "HKEY_CLASSES_ROOT\CLSID\{407909b5-7f84-4546-9b2b-9b5798fe18f4}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Lists the class in the ArcMap commands category so it can be placed on a toolbar.
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Builds the same key as registration so that the same entry is removed.
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region
    Private m_application As IApplication
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGen


    Public Sub New()
        MyBase.New()
        m_category = "HEC-GeoHMS"
        m_caption = "Basin Subdivide"
        m_message = m_caption
        m_toolTip = m_caption
        ' Gives "HEC-GeoHMS_Basin Subdivide", so renaming the category or caption changes this
        ' name.
        m_name = m_category + "_" + m_caption
    End Sub

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With no hook, m_application stays Nothing and m_enabled keeps its prior value.
        If hook Is Nothing Then
            Exit Sub
        End If

        ' The cast runs before the ArcMap check, so a hook that is not an IApplication throws here
        ' instead of disabling the command.
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            ' Only ArcMap implements IMxApplication, so other ArcGIS applications get the command
            ' disabled.
            m_enabled = True
        Else
            m_enabled = False
        End If

    End Sub
    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
    End Sub

#End Region
End Class
End Namespace
