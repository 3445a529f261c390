' Defines an ArcMap command, captioned "Remove Project" under the "HEC-GeoHMS" category, that the
' framework creates through COM. When the assembly is registered for COM, the shared hooks add the
' class's CLSID to the ArcMap command category so it can be placed on toolbars. The framework then
' calls OnCreate with the application hook, which decides whether the command is enabled, and
' calls OnClick when the user runs it.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices


Namespace HECGeoHMS9
<ComClass(HMSRemoveProject.ClassId, HMSRemoveProject.InterfaceId, HMSRemoveProject.EventsId), _
 ProgId("ESRI.PRIREFEN.HECGeoHMS9.HMSRemoveProject")> _
Public NotInheritable Class HMSRemoveProject
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' ClassId is the CLSID written under HKEY_CLASSES_ROOT by the registration methods; changing
    ''' it registers a different COM class.
    ''' </summary>
    Public Const ClassId As String = "afb7327b-5ef3-4043-b9b1-49f5be8f22c3"
    Public Const InterfaceId As String = "e0853c0c-80bc-4b57-86f1-a613501be770"
    Public Const EventsId As String = "552a902e-ae5a-45bf-b6ef-12e3bf6101b0"
#End Region

#Region "COM Registration Function(s)"
    <ComVisible(False)> _
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registration 
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComVisible(False)> _
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Unregistration 
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces escape literal braces in String.Format, so a GUID g gives the key
        ' "HKEY_CLASSES_ROOT\CLSID\{g}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' This builds the same key as registration, so unregistering removes exactly the category
        ' entry that was added.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Private m_application As ESRI.ArcGIS.Framework.IApplication
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen


    Public Sub New()
        MyBase.New()
        m_category = "HEC-GeoHMS" 'localizable text
        m_caption = "Remove Project" 'localizable text
        m_message = m_caption 'localizable text 
        m_toolTip = m_caption 'localizable text 
        ' Joins category and caption, giving "HEC-GeoHMS_Remove Project".
        m_name = m_category & "_" & m_caption

    End Sub


    ''' <summary>
    ''' Keeps the hook as the application and enables the command only when the host is ArcMap; if
    ''' hook is Nothing, m_enabled keeps its base-class value.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when the command is clicked; the body is empty, so a click changes no state.
    ''' </summary>
    Public Overloads Overrides Sub OnClick()
    End Sub

End Class
End Namespace
