' An ArcMap command that puts a "Start New Project" entry in the HEC-GeoHMS command category. COM
' registration and unregistration add and remove the class under the MxCommands component
' category, keyed on the class GUID. The constructor sets the caption, tooltip and unique name.
' OnCreate stores the hook and enables the command only when it runs inside ArcMap.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.SystemUI
Imports ApFramework9

Namespace HECGeoHMS9

'''<summary>
'''HMSStartNewProject implementation class
'''</summary>
<ComClass(HMSStartNewProject.ClassId, HMSStartNewProject.InterfaceId, HMSStartNewProject.EventsId), _
 ProgId("ESRI.PRIREFEN.HECGeoHMS9.HMSStartNewProject")> _
Public NotInheritable Class HMSStartNewProject
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "Component Category Registration"
    ''' <summary>
    ''' COM calls this during assembly registration with the class type, and it passes the type to
    ''' the category helper below.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> Shared Sub RegisterFunction(ByVal registerType As Type)
        'Reqiured for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' The doubled braces in the format string produce literal braces, so a GUID g gives the key
    ''' HKEY_CLASSES_ROOT\CLSID\{g}, which is the key shape MxCommands.Register expects.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Builds the same key shape as the registration helper, so unregistering removes exactly the
    ''' category entry that registration added.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "Embedded GeoWMS COM Registration"
    ''' <summary>
    ''' Keep these equal to the ComClass class ID and the ComClass arguments, because COM registration
    ''' is keyed on ClassId.
    ''' </summary>
    Public Const ClassId As String = "79e67971-226a-4e89-ac26-31f0aa134be8"
    Public Const InterfaceId As String = "28375eea-7d8e-4902-b1d3-29220a0b63e3"
    Public Const EventsId As String = "d1836055-97a5-4719-aa9f-0446a17d0bba"
#End Region
    ''' <summary>
    ''' Set only from the hook in OnCreate, through the late-bound conversion that Option Strict Off
    ''' allows.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen

    ''' <summary>
    ''' Sets the BaseCommand fields ArcMap reads for display, so m_name becomes "HEC-GeoHMS_Start
    ''' New Project".
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_category = "HEC-GeoHMS"
        m_caption = "Start New Project"
        m_message = m_caption
        m_toolTip = m_caption
        m_name = m_category & "_" & m_caption 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
    End Sub
#Region "ESRI.ArcGIS.ADF.BaseClasses.BaseCommand Overrides"

    ''' <summary>
    ''' A Nothing hook leaves both m_application and m_enabled at their defaults, and any hook that
    ''' is not an IMxApplication leaves the command disabled.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook
            'Disable if it is not MAP control
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub
    Public Overrides Sub OnClick()

    End Sub
#End Region
End Class

End Namespace
