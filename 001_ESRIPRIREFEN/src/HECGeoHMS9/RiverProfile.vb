' Defines an ArcMap command titled River Profile in the HEC-GeoHMS tools category. OnCreate sets
' its captions, help file and help topic from HMSConfig and ApConfig. OnClick reads the document
' and focus map again and looks up the ApFramework9.ApProgWorkMgr extension. If the extension is
' loaded, OnClick shows a message naming the command's caption.
Imports System

Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase

Imports ESRI.PRIREFEN.HECGeoHMS9

Namespace HECGeoHMS9

<ComClass("B5589698-662E-4286-965B-594459A5DAEC", "4A7704E9-3028-4ED1-8905-792B7F207AB5", "311A9050-E3A9-4553-9693-6151A5BA4325")> _
Public Class RiverProfile
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "B5589698-662E-4286-965B-594459A5DAEC"
    Public Const InterfaceId As String = "4A7704E9-3028-4ED1-8905-792B7F207AB5"
    Public Const EventsId As String = "311A9050-E3A9-4553-9693-6151A5BA4325"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen

    Public Sub New()
        MyBase.New()

    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)

        ' HMSConfig supplies ToolsCategory, which also becomes the first part of m_name, joined to
        ' the caption by an underscore.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "River Profile"
        m_message = "River Profile"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName

        ' ApConfig.apProgMgr may not be set yet when the command is created; the help topic
        ' is then left empty.
        If ApConfig.apProgMgr IsNot Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam( _
                                                ApConfig.configNodeName, _
                                                Me.GetType.Name, _
                                                ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), _
                                                "")
        End If
        ' With no configured topic, including when the manager was absent, the caption "River
        ' Profile" is used.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub
    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            Dim apProgMgr As ApFramework9.ApProgWorkMgr
            Dim pRegister As ESRI.ArcGIS.esriSystem.UIDClass
            pRegister = New ESRI.ArcGIS.esriSystem.UIDClass()
            pRegister = New UIDClass
            ' Unlike RiverMerge, this command finds the manager as an application extension by
            ' ProgID rather than through ApConfig.
            pRegister.Value = "ApFramework9.ApProgWorkMgr"

            ' FindExtensionByCLSID returns Nothing when the extension is not loaded, and the check
            ' below turns that into a message.
            apProgMgr = m_app.FindExtensionByCLSID(pRegister)
            If (apProgMgr Is Nothing) Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If

            MsgBox("function: " + Caption & " is to be implemented.")

        Catch ex As Exception
            ' A message equal to "20000", compared case-insensitively, is hidden. Any other
            ' message is shown in an information box titled with the caption.
            If (StrComp(ex.Message, 20000, CompareMethod.Text) <> 0) Then _
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally

        End Try
    End Sub

End Class
End Namespace
