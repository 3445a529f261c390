' Defines two ArcMap commands in the HEC-GeoHMS category and a set of holders that share single
' form instances across the program. HMSDataManagement sets its captions in the constructor and
' enables itself in OnCreate only when hosted by ArcMap, and clicking it does nothing.
' HMSElementList is a toolbar control: OnCreate builds an HMSConfig from the hook and publishes
' its own frmHMSElementList through the shared HMSConfig.FRM_HMSELEMENTLIST. hWnd and OnFocus read
' that shared form, so OnCreate must run before them. Each remaining class keeps one form in a
' private shared field behind a public shared property, so every caller sees whichever instance
' was stored last.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB 'SetWorkspace version dialog with file gdb
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.PRIREFEN.ApHydro
'----------------------------------------------------
'***Imports for this particular tool only -- add as needed
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.IO
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.ComponentModel

Namespace HECGeoHMS9
''' <summary>
''' COM registration takes the class, interface and events identifiers from the three constants
''' below, and the ProgId is the name the class is registered under.
''' </summary>
<ComClass(HMSDataManagement.ClassId, HMSDataManagement.InterfaceId, HMSDataManagement.EventsId)> _
<ProgId("ESRI.PRIREFEN.HECGeoHMS9.HMSDataManagement")> _
Public NotInheritable Class HMSDataManagement
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' Changing these values makes COM treat the class as a new component, so registrations made
    ''' with the old identifiers no longer point to it.
    ''' </summary>
    Public Const ClassId As String = "0876ddba-6dce-48a2-a687-c3b696f0f873"
    Public Const InterfaceId As String = "fc2410b7-cbab-4d7a-a301-026a84985af3"
    Public Const EventsId As String = "12d41a97-2424-41e9-b072-8bf38608d643"
#End Region

    ''' <summary>
    ''' Receives the hook in OnCreate. Because Option Strict is off, the assignment is a runtime
    ''' cast, and a hook that does not implement IApplication throws InvalidCastException.
    ''' </summary>
    Private m_application As IApplication
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Created once per command object, when the command is constructed.
    ''' </summary>
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen

#Region "Component Category Registration"
    ''' <summary>
    ''' Called during COM registration of the assembly. ComVisible(False) keeps it off the COM
    ''' interface.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False)> _
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' The doubled braces are escapes in String.Format, so the key becomes
    ''' HKEY_CLASSES_ROOT\CLSID\{0876ddba-6dce-48a2-a687-c3b696f0f873} for this class.
    ''' MxCommands.Register then adds that class to the ArcMap commands component category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Builds the same key as registration so the class is removed from the same category it was
    ''' added to.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Fills the BaseCommand fields that ArcMap reads for menus and tooltips. m_name joins category
    ''' and caption, giving "HEC-GeoHMS_Data Management".
    ''' </summary>
    Public Sub New()

        MyBase.New()
        m_category = "HEC-GeoHMS" 'localizable text
        m_caption = "Data Management"
        m_message = m_caption 'localizable text
        m_toolTip = m_caption 'localizable text 
        m_name = m_category & "_" & m_caption 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

    End Sub

    ''' <summary>
    ''' When hook is Nothing, neither field is set, and m_enabled keeps whatever value BaseCommand
    ''' gave it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        If Not hook Is Nothing Then
            m_application = hook

            ' Enables the command only inside ArcMap. Any other host leaves it disabled.
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Clicking runs no code.
    ''' </summary>
    Public Overrides Sub OnClick()

    End Sub


End Class


'---------------------------------------------------------------------------------
'************Create HEC-GeoHMS Tool Control that will display list of HEC-HMS objects ***********
<ComClass(HMSElementList.ClassId, HMSElementList.InterfaceId, HMSElementList.EventsId)> _
Public Class HMSElementList
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    Implements ESRI.ArcGIS.SystemUI.IToolControl

#Region "COM GUIDs"
    Public Const ClassId As String = "129bffcb-40eb-4739-87a2-b72bb799d4e0"
    Public Const InterfaceId As String = "abfba931-a33a-44f7-acb6-771110aa110b"
    Public Const EventsId As String = "a2e0a9e1-70fe-4217-bcee-c27b7f2342c4"
#End Region

    ''' <summary>
    ''' Set in OnCreate from the hook. It is needed there to read ToolsCategory.
    ''' </summary>
    Private m_hmsConfig As HMSConfig
    Private m_app As IApplication
    Private m_helpTopic As String
    ''' <summary>
    ''' Created with the command object. OnCreate publishes it through the shared
    ''' HMSConfig.FRM_HMSELEMENTLIST, so a second instance of this control would replace the first
    ''' one's form there.
    ''' </summary>
    Private m_hmsElementListForm As New frmHMSElementList

    ''' <summary>
    ''' The first assignment sets the implicit return variable, but the Return that follows
    ''' overrides it. ArcGIS therefore receives the combo box handle, not the form handle. This
    ''' throws if OnCreate has not yet stored the shared form.
    ''' </summary>
    Public Overloads ReadOnly Property hWnd() As Integer Implements ESRI.ArcGIS.SystemUI.IToolControl.hWnd

        Get
            hWnd = HMSConfig.FRM_HMSELEMENTLIST.Handle.ToInt32
            Return HMSConfig.FRM_HMSELEMENTLIST.cboElements.Handle.ToInt32
        End Get
    End Property

    ''' <summary>
    ''' barType is not examined, so the answer is the same for every kind of bar.
    ''' </summary>
    Public Function OnDrop(ByVal barType As ESRI.ArcGIS.SystemUI.esriCmdBarType) As Boolean Implements ESRI.ArcGIS.SystemUI.IToolControl.OnDrop
        'If the toolbar that this item resides on is being docked or undocked
        'Then this function returns true, and false if not.
        'Return False if tool is not dockable 
        Return False
    End Function

    ''' <summary>
    ''' The notify object is stored on the shared form, not on this command's own field, so it goes
    ''' to whichever form OnCreate published last.
    ''' </summary>
    Public Sub OnFocus(ByVal complete As ESRI.ArcGIS.SystemUI.ICompletionNotify) Implements ESRI.ArcGIS.SystemUI.IToolControl.OnFocus
        'Pass a completion notify object to the tool control
        HMSConfig.FRM_HMSELEMENTLIST.completionNotify = complete
    End Sub

    Public Overrides Sub OnClick()
    End Sub


    ''' <summary>
    ''' The order matters. HMSConfig must exist before ToolsCategory is read, and the shared form
    ''' must be stored before init is called on it through the shared property.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app)

        HMSConfig.FRM_HMSELEMENTLIST = m_hmsElementListForm

        HMSConfig.FRM_HMSELEMENTLIST.init()
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Select HMS Element"
        m_message = "Select HMS Element" 'localizable text
        m_name = m_category & "_" & m_caption 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
        m_toolTip = "Select HMS Element"
        m_helpFile = ApConfig.helpFileName
        ' Without a program manager the help topic stays Nothing.
        If Not ApConfig.apProgMgr Is Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "CreateHMSElements", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic))
        End If
        ' In VB, Nothing compares equal to "", so a missing or empty topic falls back to the
        ' caption. For example, with apProgMgr Nothing, m_helpTopic becomes "Select HMS Element".
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic) 'help topic in a help file

    End Sub

End Class

''' <summary>
''' The field starts as Nothing until some caller stores a form. The setter replaces the previous
''' reference and does nothing else to the old form.
''' </summary>
Public Class HMSNewProjectForms
    Private Shared m_Form As frmStartNewProject
    Public Shared Property newProjectForm() As frmStartNewProject
        Get
            Return HMSNewProjectForms.m_Form
        End Get
        Set(ByVal Value As frmStartNewProject)
            HMSNewProjectForms.m_Form = Value
        End Set
    End Property
End Class
''' <summary>
''' Same shared-holder pattern. Readers get Nothing until a frmProjectPoints is assigned.
''' </summary>
Public Class HMSProjectPointsForms
    Private Shared m_Form As frmProjectPoints
    Public Shared Property projectPointsForm() As frmProjectPoints
        Get
            Return HMSProjectPointsForms.m_Form
        End Get
        Set(ByVal Value As frmProjectPoints)
            HMSProjectPointsForms.m_Form = Value
        End Set
    End Property
End Class
''' <summary>
''' Shares one frmStreamThreshold reference. Assigning a new form replaces it for every reader.
''' </summary>
Public Class HMSThresholdForms
    Private Shared m_Form As frmStreamThreshold
    Public Shared Property ThresholdForm() As frmStreamThreshold
        Get
            Return HMSThresholdForms.m_Form
        End Get
        Set(ByVal Value As frmStreamThreshold)
            HMSThresholdForms.m_Form = Value
        End Set
    End Property
End Class
''' <summary>
''' Holds the unit selection form for the whole process, not per command.
''' </summary>
Public Class HMSUnitSelectionForms
    Private Shared m_Form As frmHMSUnitSelection
    Public Shared Property UnitSelectionForm() As frmHMSUnitSelection
        Get
            Return HMSUnitSelectionForms.m_Form
        End Get
        Set(ByVal Value As frmHMSUnitSelection)
            HMSUnitSelectionForms.m_Form = Value
        End Set
    End Property
End Class
''' <summary>
''' Getter and setter touch only the shared field, with no checks or locking.
''' </summary>
Public Class HMSMuskingumForms
    Private Shared m_Form As frmMuskingumParam
    Public Shared Property MuskingumForm() As frmMuskingumParam
        Get
            Return HMSMuskingumForms.m_Form
        End Get
        Set(ByVal Value As frmMuskingumParam)
            HMSMuskingumForms.m_Form = Value
        End Set
    End Property
End Class
''' <summary>
''' Readers of DisplayBoardForm get the last assigned frmDisplayBoard, or Nothing.
''' </summary>
Public Class HMSDisplayBoardForms
    Private Shared m_Form As frmDisplayBoard
    Public Shared Property DisplayBoardForm() As frmDisplayBoard
        Get
            Return HMSDisplayBoardForms.m_Form
        End Get
        Set(ByVal Value As frmDisplayBoard)
            HMSDisplayBoardForms.m_Form = Value
        End Set
    End Property
End Class

''' <summary>
''' One shared frmCentroidMethod reference for any code that sets or reads it.
''' </summary>
Public Class HMSCentroidMethodForms
    Private Shared m_Form As frmCentroidMethod
    Public Shared Property CentroidMethodForm() As frmCentroidMethod
        Get
            Return HMSCentroidMethodForms.m_Form
        End Get
        Set(ByVal Value As frmCentroidMethod)
            HMSCentroidMethodForms.m_Form = Value
        End Set
    End Property
End Class

''' <summary>
''' Same pattern, for frmModClarkMethod.
''' </summary>
Public Class HMSModClarkMethodForms
    Private Shared m_Form As frmModClarkMethod
    Public Shared Property ModClarkMethodForm() As frmModClarkMethod
        Get
            Return HMSModClarkMethodForms.m_Form
        End Get
        Set(ByVal Value As frmModClarkMethod)
            HMSModClarkMethodForms.m_Form = Value
        End Set
    End Property
End Class

''' <summary>
''' Stores a SelectHMSProcess form so separate callers can reach the same instance.
''' </summary>
Public Class HMSSelectHMSProcessForms
    Private Shared m_Form As SelectHMSProcess
    Public Shared Property SelectHMSProcessForm() As SelectHMSProcess
        Get
            Return HMSSelectHMSProcessForms.m_Form
        End Get
        Set(ByVal Value As SelectHMSProcess)
            HMSSelectHMSProcessForms.m_Form = Value
        End Set
    End Property
End Class

''' <summary>
''' Storing Nothing clears the shared reference.
''' </summary>
Public Class HMSSelectProjectForms
    Private Shared m_Form As frmSelectProject
    Public Shared Property hmsSelectProjectForm() As frmSelectProject
        Get
            Return HMSSelectProjectForms.m_Form
        End Get
        Set(ByVal Value As frmSelectProject)
            HMSSelectProjectForms.m_Form = Value
        End Set
    End Property
End Class

''' <summary>
''' The shared frmGageSelection reference lives as long as the AppDomain unless it is reassigned.
''' </summary>
Public Class HMSGageSelectionForms
    Private Shared m_Form As frmGageSelection
    Public Shared Property GageSelectionForm() As frmGageSelection
        Get
            Return HMSGageSelectionForms.m_Form
        End Get
        Set(ByVal Value As frmGageSelection)
            HMSGageSelectionForms.m_Form = Value
        End Set
    End Property
End Class

''' <summary>
''' Same pattern, for frmSubbasinParamsFromVector.
''' </summary>
Public Class HMSParamsVectorForms
    Private Shared m_Form As frmSubbasinParamsFromVector
    Public Shared Property ParamsVectorForm() As frmSubbasinParamsFromVector
        Get
            Return HMSParamsVectorForms.m_Form
        End Get
        Set(ByVal Value As frmSubbasinParamsFromVector)
            HMSParamsVectorForms.m_Form = Value
        End Set
    End Property
End Class
''' <summary>
''' Holds the terrain preprocessing selection form as one shared reference.
''' </summary>
Public Class HMSTerrainPreproSelectionForms
    Private Shared m_Form As frmTerrainPreProSelection
    Public Shared Property TerrainMethodForm() As frmTerrainPreProSelection
        Get
            Return HMSTerrainPreproSelectionForms.m_Form
        End Get
        Set(ByVal Value As frmTerrainPreProSelection)
            HMSTerrainPreproSelectionForms.m_Form = Value
        End Set
    End Property
End Class
''' <summary>
''' Holds frmSelectLookupParam. The last assignment wins.
''' </summary>
Public Class HMSParamSelectionForms
    Private Shared m_Form As frmSelectLookupParam
    Public Shared Property SelectLookupForm() As frmSelectLookupParam
        Get
            Return HMSParamSelectionForms.m_Form
        End Get
        Set(ByVal Value As frmSelectLookupParam)
            HMSParamSelectionForms.m_Form = Value
        End Set
    End Property
End Class
''' <summary>
''' The property name differs from the type it stores, a frmFeaturesToRaster form.
''' </summary>
Public Class HMSFeaturesToRasterForms
    Private Shared m_Form As frmFeaturesToRaster
    Public Shared Property FeaturesSelection() As frmFeaturesToRaster
        Get
            Return HMSFeaturesToRasterForms.m_Form
        End Get
        Set(ByVal Value As frmFeaturesToRaster)
            HMSFeaturesToRasterForms.m_Form = Value
        End Set
    End Property
End Class
''' <summary>
''' MetFilePathForm returns the shared frmMetFileSelection, or Nothing before any assignment.
''' </summary>
Public Class HMSMetFileSelectionForms
    Private Shared m_Form As frmMetFileSelection
    Public Shared Property MetFilePathForm() As frmMetFileSelection
        Get
            Return HMSMetFileSelectionForms.m_Form
        End Get
        Set(ByVal Value As frmMetFileSelection)
            HMSMetFileSelectionForms.m_Form = Value
        End Set
    End Property
End Class
''' <summary>
''' Same pattern, for frmAsciiToDSSForm.
''' </summary>
Public Class HMSASCIIToDSSForms
    Private Shared m_Form As frmAsciiToDSSForm
    Public Shared Property AsciiToDSSForm() As frmAsciiToDSSForm
        Get
            Return HMSASCIIToDSSForms.m_Form
        End Get
        Set(ByVal Value As frmAsciiToDSSForm)
            HMSASCIIToDSSForms.m_Form = Value
        End Set
    End Property
End Class
''' <summary>
''' The property CreateHMSProject returns the shared frmCreateHMSProject instance.
''' </summary>
Public Class HMSCreateHMSProjectForms
    Private Shared m_Form As frmCreateHMSProject
    Public Shared Property CreateHMSProject() As frmCreateHMSProject
        Get
            Return HMSCreateHMSProjectForms.m_Form
        End Get
        Set(ByVal Value As frmCreateHMSProject)
            HMSCreateHMSProjectForms.m_Form = Value
        End Set
    End Property
End Class

''' <summary>
''' One shared frmSelectDirectory reference for the whole program.
''' </summary>
Public Class HMSSelectDirectoryForms
    Private Shared m_Form As frmSelectDirectory
    Public Shared Property SelectDirectoryForm() As frmSelectDirectory
        Get
            Return HMSSelectDirectoryForms.m_Form
        End Get
        Set(ByVal Value As frmSelectDirectory)
            HMSSelectDirectoryForms.m_Form = Value
        End Set
    End Property
End Class

''' <summary>
''' Same pattern. SelectFileLocation stores and returns one frmSelectFileLocation.
''' </summary>
Public Class HMSSelectFileForms
    Private Shared m_Form As frmSelectFileLocation
    Public Shared Property SelectFileLocation() As frmSelectFileLocation
        Get
            Return HMSSelectFileForms.m_Form
        End Get
        Set(ByVal Value As frmSelectFileLocation)
            HMSSelectFileForms.m_Form = Value
        End Set
    End Property
End Class
End Namespace
