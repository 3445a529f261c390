' Adds an ArcMap toolbar command that opens the geoprocessing tool named "BasinAutoName_geohms"
' from ArcToolbox. The COM registration functions add the class to the MxCommands category so that
' ArcMap lists it. OnCreate keeps the hook as the application and enables the command only in
' ArcMap. OnClick uses that application to reach the ArcToolbox extension, finds the tool and runs
' it through a command helper.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoprocessingUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Namespace HECGeoHMS9
<ComClass("C324E4F0-E2A6-4CBE-B996-871EB9CD6FB9", "C74BD58E-EBF8-4895-919A-ED4CF6D84FD8", "2DF9A1FD-95D4-4181-808D-24679156F758"), ProgId("ESRI.PRIREFEN.HECGeoHMS9.BasinAutoName")> _
Public NotInheritable Class BasinAutoName
	Inherits BaseCommand

#Region "Class Constants"
    ''' <summary>
    ''' These three GUIDs repeat those in the ComClass attribute, so the two must change together.
    ''' </summary>
    Public Const ClassId As String = "C324E4F0-E2A6-4CBE-B996-871EB9CD6FB9"
    Public Const InterfaceId As String = "C74BD58E-EBF8-4895-919A-ED4CF6D84FD8"
    Public Const EventsId As String = "2DF9A1FD-95D4-4181-808D-24679156F758"
#End Region

#Region "Class Variables"
	''' <summary>
	''' Set in OnCreate and needed by OnClick; it stays Nothing if the hook was Nothing.
	''' </summary>
	Private m_application As IApplication
#End Region

#Region "COM Registration Function(s)"
	<ComRegisterFunction(), ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryRegistration(registerType)

	End Sub

	<ComUnregisterFunction(), ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryUnregistration(registerType)

	End Sub

#Region "ArcGIS Component Category Registrar generated code"
	Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
		' The doubled braces produce literal braces around the GUID in the registry key path.
		Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Register(regKey)

	End Sub
	Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
		Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Unregister(regKey)

	End Sub

#End Region
#End Region

	Public Sub New()
		MyBase.New()

        m_category = "HEC-GeoHMS" 'localizable text
        m_caption = "Basin Auto Name" 'localizable text
        m_message = m_caption 'localizable text
        m_toolTip = m_caption 'localizable text
        m_name = m_category & "_" & m_caption  'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

	End Sub

	Public Overrides Sub OnCreate(ByVal hook As Object)
		' With no hook, the method returns before storing anything, so the command keeps its
		' default enabled state.
		If hook Is Nothing Then Return

		'save the application object
		m_application = CType(hook, IApplication)

		'Disable if it is not ArcMap
		If TypeOf hook Is IMxApplication Then
			' The command is enabled only in ArcMap, where the hook implements IMxApplication.
			m_enabled = True
		Else
			m_enabled = False
		End If

	End Sub

	Public Overrides Sub OnClick()
		Try
            Dim m_Tool As IGPTool              'GeoHMS tool
            Dim m_eArcToolbox As IArcToolbox   'GeoHMS toolbox
            Dim m_eArcToolboxExtension As IArcToolboxExtension        'Toolbox that implements GeoHMS        
            Dim m_pUID As UID          'Access to GeoHMS
            Dim m_gpHelper As IGPToolCommandHelper

            m_pUID = New UIDClass
            m_pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            ' If the ArcToolbox extension is not found, the next line throws and the outer Catch
            ' shows the exception.
            m_eArcToolboxExtension = m_application.FindExtensionByCLSID(m_pUID)
            m_eArcToolbox = m_eArcToolboxExtension.ArcToolbox
            ' A failed tool lookup is swallowed so that m_Tool stays Nothing and the message below
            ' explains what to add.
            Try
                m_Tool = m_eArcToolbox.GetToolbyNameString("BasinAutoName_geohms")
            Catch ex As Exception
            End Try

            If m_Tool Is Nothing Then
                MsgBox("BasinAutoName tool not found. Please add GeoHMS Tools to the toolbox and try again!")
            Else
                ' The tool must be set on the helper before Invoke launches it.
                m_gpHelper = New GPToolCommandHelperClass()
                m_gpHelper.SetTool(m_Tool)
                m_gpHelper.Invoke(Nothing)
            End If

        Catch ex As Exception
            MsgBox(ex.ToString())
        End Try

	End Sub

End Class
End Namespace
