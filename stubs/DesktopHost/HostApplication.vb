' Stand-in for the host's application object, handed to every command's OnCreate. It holds the
' document, the status bar and the started extensions: the toolbox, the framework's work manager
' and the editor with its extensions.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem

Public Class HostApplication
    Implements IApplication, IMxApplication, IApplicationWindows, ITemplates, IAppDisplay

    Private ReadOnly m_extensions As New List(Of IExtension)
    Public ReadOnly HostDocument As New HostDocument()
    Public ReadOnly Editor As New ESRI.ArcGIS.Editor.Editor()
    Private ReadOnly m_statusBar As New HostStatusBar()

    Public Property CurrentTool() As ICommandItem Implements IApplication.CurrentTool
    Public Property hWnd() As Integer Implements IApplication.hWnd

    ''' <summary>Starts the extensions the plug-in registers; the editor's own extensions are started by the editor.</summary>
    Public Sub New()
        ComRuntime.Allow()
        FormsRuntime.Allow()
        ' Programs the plug-in starts by name (the text viewer, notepad) are found in the host's folder,
        ' as the system folder is on the search path of the host's own system.
        Dim folder = IO.Path.GetDirectoryName(GetType(HostApplication).Assembly.Location)
        Dim searchPath = Environment.GetEnvironmentVariable("PATH")
        If Not searchPath.Split(IO.Path.PathSeparator).Contains(folder) Then Environment.SetEnvironmentVariable("PATH", folder & IO.Path.PathSeparator & searchPath)
        HostDocument.CommandBars = New HostCommandBars(Me)
        AppRef.Current = Me
        m_extensions.Add(New ArcToolboxExtension())
        m_extensions.Add(Editor)
        Dim workManager As New ApFramework9.ApProgWorkMgr()
        workManager.Startup(CObj(Me))
        m_extensions.Add(workManager)
        Editor.AddExtension(New ApUniqueIDMgrExt.UniqueIDMgr())
    End Sub

    ''' <summary>Finds a started extension by the ProgId or type name that the UID holds.</summary>
    Public Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
        For Each extension As IExtension In m_extensions
            If ItemResolver.Matches(extension.GetType(), CStr(extensionCLSID.Value)) Then Return extension
        Next
        Return Nothing
    End Function

    Public ReadOnly Property Document() As IDocument Implements IApplication.Document
        Get
            Return HostDocument
        End Get
    End Property

    Public ReadOnly Property StatusBar() As IStatusBar Implements IApplication.StatusBar
        Get
            Return m_statusBar
        End Get
    End Property

    ''' <summary>The templates of the document: the normal template, then the document itself once it is saved.</summary>
    Public ReadOnly Property Templates() As ITemplates Implements IApplication.Templates
        Get
            Return Me
        End Get
    End Property

    Private ReadOnly Property TemplateCount() As Integer Implements ITemplates.Count
        Get
            Return If(HostDocument.FilePath = "", 1, 2)
        End Get
    End Property

    Private ReadOnly Property TemplateItem(ByVal index As Integer) As String Implements ITemplates.Item
        Get
            Return If(index = 0, IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Normal.mxt"), HostDocument.FilePath)
        End Get
    End Property

    Public ReadOnly Property Display() As IAppDisplay Implements IMxApplication.Display
        Get
            Return Me
        End Get
    End Property

    ''' <summary>The screen of the focus map.</summary>
    Public ReadOnly Property FocusScreen() As ESRI.ArcGIS.Display.IScreenDisplay Implements IAppDisplay.FocusScreen
        Get
            Return HostDocument.ActiveView.ScreenDisplay
        End Get
    End Property

    ''' <summary>The host shows no table windows.</summary>
    Public ReadOnly Property DataWindows() As ISet Implements IApplicationWindows.DataWindows
        Get
            Return New SetClass()
        End Get
    End Property

    ''' <summary>The status bar: the message of each pane is kept; the progress bar counts its steps.</summary>
    Private Class HostStatusBar
        Implements IStatusBar

        Private ReadOnly m_messages As New Dictionary(Of Integer, String)
        Private ReadOnly m_progressBar As New ESRI.ArcGIS.Display.StepProgressor()

        Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Return If(m_messages.ContainsKey(pane), m_messages(pane), "")
            End Get
            Set(ByVal value As String)
                m_messages(pane) = value
            End Set
        End Property

        Public ReadOnly Property ProgressBar() As IStepProgressor Implements IStatusBar.ProgressBar
            Get
                Return m_progressBar
            End Get
        End Property
    End Class

End Class
