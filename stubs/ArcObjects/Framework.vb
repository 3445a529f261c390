' Stand-in for the host's ESRI.ArcGIS.Framework: the application, its document, extensions, status
' bar, mouse cursor and dockable windows. The application object is made by the host program
' (stubs/DesktopHost).
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Framework

    Public Interface IExtension
        ReadOnly Property Name() As String
        Sub Startup(ByRef initializationData As Object)
        Sub Shutdown()
    End Interface

    Public Interface IApplication
        Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension
        ReadOnly Property Document() As IDocument
        ReadOnly Property StatusBar() As IStatusBar
        ReadOnly Property hWnd() As Integer
        Property CurrentTool() As ICommandItem
        ReadOnly Property Templates() As ITemplates
    End Interface

    Public Interface IDocument
        ReadOnly Property CommandBars() As ICommandBars
        Property Title() As String
    End Interface

    Public Interface ITemplates
        ReadOnly Property Count() As Integer
        ReadOnly Property Item(ByVal index As Integer) As String
    End Interface

    Public Interface ICommandBars
        Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem
    End Interface

    Public Interface ICommandItem
        Sub Execute()
        ReadOnly Property Caption() As String
    End Interface

    Public Interface IDataWindow
    End Interface

    ''' <summary>A command placed on a command bar; executing it clicks the command.</summary>
    Public Class CommandItem
        Implements ICommandItem

        Private ReadOnly m_command As ESRI.ArcGIS.SystemUI.ICommand

        Public Sub New(ByVal command As ESRI.ArcGIS.SystemUI.ICommand)
            m_command = command
        End Sub

        Public ReadOnly Property Command() As ESRI.ArcGIS.SystemUI.ICommand
            Get
                Return m_command
            End Get
        End Property

        Public Sub Execute() Implements ICommandItem.Execute
            m_command.OnClick()
        End Sub

        Public ReadOnly Property Caption() As String Implements ICommandItem.Caption
            Get
                Return m_command.Caption
            End Get
        End Property
    End Class

    Public Interface IMouseCursor
        Sub SetCursor(ByVal cursor As Object)
    End Interface

    ''' <summary>Sets the wait cursor while an operation runs; the host keeps its own cursor.</summary>
    Public Class MouseCursor
        Implements IMouseCursor

        ''' <summary>
        ''' The cursor is never changed in this stub. In ArcObjects, SetCursor shows the given
        ''' cursor, such as the wait cursor, while the operation runs.
        ''' </summary>
        Public Sub SetCursor(ByVal cursor As Object) Implements IMouseCursor.SetCursor
        End Sub
    End Class

    Public Class MouseCursorClass
        Inherits MouseCursor
    End Class

    ''' <summary>
    ''' A reference to the running application: every AppRef answers as the application the host
    ''' program registered at its start.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("esriFramework.AppRef")>
    Public Class AppRef
        Implements IApplication, ESRI.ArcGIS.ArcMapUI.IMxApplication

        Private Shared s_current As IApplication

        ''' <summary>The running application, or Nothing outside the host.</summary>
        Public Shared Property Current() As IApplication
            Get
                Return s_current
            End Get
            Set(ByVal value As IApplication)
                s_current = value
            End Set
        End Property

        Private ReadOnly Property App() As IApplication
            Get
                If s_current Is Nothing Then Throw New InvalidOperationException("No application is running.")
                Return s_current
            End Get
        End Property

        Public Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
            Return App.FindExtensionByCLSID(extensionCLSID)
        End Function

        Public ReadOnly Property Document() As IDocument Implements IApplication.Document
            Get
                Return App.Document
            End Get
        End Property

        Public ReadOnly Property StatusBar() As IStatusBar Implements IApplication.StatusBar
            Get
                Return App.StatusBar
            End Get
        End Property

        Public ReadOnly Property hWnd() As Integer Implements IApplication.hWnd
            Get
                Return App.hWnd
            End Get
        End Property

        Public Property CurrentTool() As ICommandItem Implements IApplication.CurrentTool
            Get
                Return App.CurrentTool
            End Get
            Set(ByVal value As ICommandItem)
                App.CurrentTool = value
            End Set
        End Property

        Public ReadOnly Property Templates() As ITemplates Implements IApplication.Templates
            Get
                Return App.Templates
            End Get
        End Property

        Public ReadOnly Property Display() As ESRI.ArcGIS.ArcMapUI.IAppDisplay Implements ESRI.ArcGIS.ArcMapUI.IMxApplication.Display
            Get
                Return CType(App, ESRI.ArcGIS.ArcMapUI.IMxApplication).Display
            End Get
        End Property
    End Class

    Public Interface IApplicationWindows
        ReadOnly Property DataWindows() As ISet
    End Interface

    Public Enum esriDockFlags
        esriDockFloat = 0
        esriDockLeft = 1
        esriDockRight = 2
        esriDockTop = 4
        esriDockBottom = 8
        esriDockShow = 128
    End Enum

    Public Interface IDockableWindowDef
        ReadOnly Property Caption() As String
        ReadOnly Property ChildHWND() As Integer
        ReadOnly Property Name() As String
        Sub OnCreate(ByVal hook As Object)
        Sub OnDestroy()
        ReadOnly Property UserData() As Object
    End Interface

    Public Interface IDockableWindow
        Sub Show(ByVal Show As Boolean)
        Function IsVisible() As Boolean
        Sub Dock(ByVal dockFlags As esriDockFlags)
        ReadOnly Property UserData() As Object
    End Interface

    Public Interface IDockableWindowManager
        Function GetDockableWindow(ByVal guid As UID) As IDockableWindow
    End Interface

End Namespace

Namespace ESRI.ArcGIS.esriSystem

    Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
        ReadOnly Property ProgressBar() As IStepProgressor
    End Interface

End Namespace
