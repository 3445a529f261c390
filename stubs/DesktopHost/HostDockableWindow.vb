' Part of the host stand-in: the dockable windows that the plug-in defines (IDockableWindowDef),
' found by their class ID and shown as plain tool windows over the main window.
Imports System.Runtime.InteropServices

Partial Public Class HostApplication
    Implements IDockableWindowManager

    Private ReadOnly m_dockableWindows As New Dictionary(Of String, HostDockableWindow)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The dockable window whose definition class has the class ID (or ProgId, or type name) that the
    ''' UID holds; made once, its definition created with this application as hook. Nothing when no
    ''' plug-in class has it.
    ''' </summary>
    Public Function GetDockableWindow(ByVal guid As ESRI.ArcGIS.esriSystem.UID) As IDockableWindow Implements IDockableWindowManager.GetDockableWindow
        Dim id As String = CStr(guid.Value).Trim("{"c, "}"c)
        If Not m_dockableWindows.ContainsKey(id) Then
            Dim type As Type = ItemResolver.PlugInTypes().FirstOrDefault(Function(t) GetType(IDockableWindowDef).IsAssignableFrom(t) AndAlso (ClassId(t) = id.ToUpperInvariant() OrElse ItemResolver.Matches(t, id)))
            If type Is Nothing Then Return Nothing
            Dim definition As IDockableWindowDef = Activator.CreateInstance(type)
            definition.OnCreate(Me)
            m_dockableWindows(id) = New HostDockableWindow(definition)
        End If
        Return m_dockableWindows(id)
    End Function

    ''' <summary>The class ID of a type, from its ComClass or Guid attribute, upper case; "" without one.</summary>
    Private Shared Function ClassId(ByVal type As Type) As String
        Dim comClass = CType(Attribute.GetCustomAttribute(type, GetType(Microsoft.VisualBasic.ComClassAttribute)), Microsoft.VisualBasic.ComClassAttribute)
        If comClass IsNot Nothing AndAlso comClass.ClassID IsNot Nothing Then Return comClass.ClassID.ToUpperInvariant()
        Dim guidAttribute = CType(Attribute.GetCustomAttribute(type, GetType(GuidAttribute)), GuidAttribute)
        Return If(guidAttribute Is Nothing, "", guidAttribute.Value.ToUpperInvariant())
    End Function

End Class

''' <summary>A dockable window: a tool window holding the definition's child window; closing it hides it.</summary>
Public Class HostDockableWindow
    Implements IDockableWindow

    Private ReadOnly m_definition As IDockableWindowDef
    Public ReadOnly Window As New Form() With {.FormBorderStyle = FormBorderStyle.SizableToolWindow, .ShowInTaskbar = False, .Size = New Drawing.Size(700, 350)}

    Public Sub New(ByVal definition As IDockableWindowDef)
        m_definition = definition
        Window.Text = definition.Caption
        Dim child As Control = Control.FromHandle(New IntPtr(definition.ChildHWND))
        If TypeOf child Is Form Then
            CType(child, Form).TopLevel = False
            CType(child, Form).FormBorderStyle = FormBorderStyle.None
        End If
        child.Dock = DockStyle.Fill
        Window.Controls.Add(child)
        child.Visible = True
        AddHandler Window.FormClosing, Sub(s, e)
                                           e.Cancel = True
                                           Window.Hide()
                                       End Sub
    End Sub

    Public Sub Show(ByVal show As Boolean) Implements IDockableWindow.Show
        Window.Visible = show
    End Sub

    Public Function IsVisible() As Boolean Implements IDockableWindow.IsVisible
        Return Window.Visible
    End Function

    ''' <summary>Every window floats; the flags are not kept.</summary>
    Public Sub Dock(ByVal dockFlags As esriDockFlags) Implements IDockableWindow.Dock
    End Sub

    Public ReadOnly Property UserData() As Object Implements IDockableWindow.UserData
        Get
            Return m_definition.UserData
        End Get
    End Property

End Class
