Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem

Namespace HECGeoHMS9
<ComClass(Help.ClassId, Help.InterfaceId, Help.EventsId)> _
Public Class Help
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "3F6D5634-A15B-4B18-B5CE-DC936F5EFFCC"
    Public Const InterfaceId As String = "E1D4A55D-8639-417B-98B9-88FD4D3A0326"
    Public Const EventsId As String = "EED3AE61-C3BB-4315-8EDC-6A51653F80C4"
#End Region

#Region "Data members"
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor

    'user defined functions
    Private m_hmsFunctions As New HMSFunctions()


    'Help topic specifically for this command
    Private m_helpTopic As String

    'Utilities from HMS framework
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass()
#End Region


#Region "Constructor"
    ''' <summary>
    ''' COM creation needs a public parameterless constructor.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

#Region "Overridden Class Methods"

    ''' 
    ''' Preforms the required setup of the class properties
    ''' 
    ''' <param name="hook">Identifies the running ArcGIS application. Can typically 
    ''' be an IApplication, IPersonalToolbar, or ICommandBars object</param>
    ''' <remarks></remarks>
    ''' 
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' The hook must be an IApplication, or CType throws.
        m_app = CType(hook, IApplication)
        ' This must run before m_category is read below, because the category comes from this
        ' config.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        '------------------------------------------------
        'Define command properties
        '------------------------------------------------
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Help"
        m_message = "GeoHMS Help"
        ' The name is built from category and caption, so renaming the caption also changes the
        ' command name.
        m_name = m_category & "_" & m_caption
        m_toolTip = "GeoHMS Help"
    End Sub

    ''' 
    ''' Defines the action performed when the command is executed
    ''' 
    ''' <remarks></remarks>
    ''' 
    Public Overrides Sub OnClick()
        Try
            '-------------------------------------------------------
            Dim pExt As ApFramework9.ApProgWorkMgr
            Dim aUID As UIDClass
            aUID = New UIDClass
            aUID.Value = "ApFramework9.ApProgWorkMgr"
            ' The UID is given the ProgID, not a GUID. Nothing comes back when the framework
            ' extension is not loaded, and the next check stops the click there.
            pExt = m_app.FindExtensionByCLSID(aUID)
            If pExt Is Nothing Then
                ApConfigBasic.ShowMsg("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If
            Dim utilsGen As ApFramework9.ApUtilsGen
            With pExt
                utilsGen = .pUtils
            End With
            '-----------------------------
            utilsGen.OpenHelpFile(0, ApConfigBasic.getAppPath & ApConfig.helpFileName, Nothing)
        Catch ex As Exception
            ' Exceptions whose message text equals "20000" (case-insensitive) are not shown; any
            ' other error appears in an information box titled with the caption.
            If StrComp(ex.Message, 20000, vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try

    End Sub

#End Region

End Class
End Namespace
