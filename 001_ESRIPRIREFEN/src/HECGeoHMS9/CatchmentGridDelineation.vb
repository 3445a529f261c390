' Gives ArcMap a command, "Catchment Grid Delineation", that opens the Arc Hydro tool
' CatchmentGridDelineation_archydro from ArcToolbox. The shared registration methods add the class
' to ArcMap's command category, or remove it, when the assembly is registered or unregistered for
' COM. At run time ArcMap calls OnCreate with its application object, which is stored and decides
' whether the command is enabled. A click then goes from that application to the ArcToolbox
' extension, to the named tool, and into a geoprocessing command helper that runs it.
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
<ComClass(CatchmentGridDelineation.ClassId, CatchmentGridDelineation.InterfaceId, CatchmentGridDelineation.EventsId), _
 ProgId("ESRI.PRIREFEN.QuareVik.CatchmentGridDelineation")> _
Public NotInheritable Class CatchmentGridDelineation
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces.
    Public Const ClassId As String = "107724ee-6d18-46ae-8c7a-217286fc92ba"
    Public Const InterfaceId As String = "f0b56159-ae5b-49d3-a612-f9fc417ed628"
    Public Const EventsId As String = "7cce652b-1b5d-4791-9bf3-a3ce19848071"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM; ComVisible False keeps the method itself out
    ''' of the COM interface.
    ''' </summary>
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
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Builds the same key as the registration helper, so unregistering removes the category entry
    ''' that registration made.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

#Region "Command implementation"
#Region "Variables"
    Private m_application As IApplication
#End Region

    ' A creatable COM class must have a Public Sub New()
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject. 
    Public Sub New()
        MyBase.New()

        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Catchment Grid Delineation"
        m_message = m_caption 'localizable text

        m_toolTip = m_caption
        ' Gives "GARNEMEX-GeoHMS_Catchment Grid Delineation".
        m_name = m_category & "_" & m_caption
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then
            ' The cast comes before the ArcMap test, so a hook that is not an IApplication throws
            ' here rather than leaving the command disabled.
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
            ' The UID holds a ProgID, which FindExtensionByCLSID resolves to the loaded ArcToolbox
            ' extension; if that returns Nothing, reading ArcToolbox on the next line throws and
            ' the outer Catch shows the error.
            pToolboxExtension = CType(m_application.FindExtensionByCLSID(pUID), IArcToolboxExtension)
            pToolbox = pToolboxExtension.ArcToolbox
            Try
                pTool = pToolbox.GetToolbyNameString("CatchmentGridDelineation_archydro")
            Catch anyException As Exception
            End Try
            If pTool Is Nothing Then
                MsgBox("CatchmentGridDelineation tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Return
            End If

            Dim gpHelper As IGPToolCommandHelper = New GPToolCommandHelperClass()
            gpHelper.SetTool(pTool)
            gpHelper.Invoke(Nothing)
        Catch ex As Exception
            ' Any failure outside the tool lookup, including a missing application or extension,
            ' is shown as the full exception text with its stack trace.
            MsgBox(ex.ToString)
        Finally
        End Try
    End Sub
#End Region

End Class
End Namespace
