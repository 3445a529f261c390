' Part of the host stand-in: the main window. Its menu bar and tool strip are built from the
' plug-in's toolbar; the map panel hands mouse events to the active tool.
Public Class MainForm
    Inherits Form

    Public Const ToolbarID As String = "ESRI.PRIREFEN.HECGeoHMS9.ToolbarGeoHMS"

    Public ReadOnly MenuBar As New MenuStrip()
    Public ReadOnly ToolBar As New ToolStrip()
    Public ReadOnly MapPanel As New Panel() With {.Dock = DockStyle.Fill, .BackColor = Drawing.Color.White}

    Private ReadOnly m_app As HostApplication
    Private m_activeTool As ITool

    Public Sub New(ByVal app As HostApplication)
        m_app = app
        Size = New Drawing.Size(1200, 700)
        Controls.Add(MapPanel)
        Dim view As New MapPanelView(MapPanel, app)
        Controls.Add(ToolBar)
        Controls.Add(MenuBar)
        MainMenuStrip = MenuBar

        Dim toolbarDef As IToolBarDef = ItemResolver.Create(ToolbarID)
        Text = toolbarDef.Caption
        For Each itemDef As ItemDef In ItemDefs(toolbarDef.ItemCount, AddressOf toolbarDef.GetItemInfo)
            Dim item As Object = ItemResolver.Create(itemDef.ID)
            If TypeOf item Is IMenuDef Then
                MenuBar.Items.Add(BuildMenu(item))
            ElseIf TypeOf item Is IToolControl Then
                ToolBar.Items.Add(BuildControl(itemDef.ID, item))
            Else
                ToolBar.Items.Add(BuildItem(itemDef.ID, item, New ToolStripButton()))
            End If
        Next

        MenuBar.Items.Add(BuildToolbox())

        ' Only mouse down, move and up on the map panel reach the active tool; double clicks, keys
        ' and context menus go to no tool here, while the real host also calls the tool's
        ' OnDblClick, OnKeyDown, OnKeyUp and OnContextMenu.
        AddHandler MapPanel.MouseDown, Sub(s, e) If m_activeTool IsNot Nothing Then m_activeTool.OnMouseDown(ButtonCode(e), ShiftCode(), e.X, e.Y)
        AddHandler MapPanel.MouseMove, Sub(s, e) If m_activeTool IsNot Nothing Then m_activeTool.OnMouseMove(ButtonCode(e), ShiftCode(), e.X, e.Y)
        AddHandler MapPanel.MouseUp, Sub(s, e) If m_activeTool IsNot Nothing Then m_activeTool.OnMouseUp(ButtonCode(e), ShiftCode(), e.X, e.Y)
    End Sub

    Private Function BuildMenu(ByVal menuDef As IMenuDef) As ToolStripMenuItem
        Dim menu As New ToolStripMenuItem(menuDef.Caption)
        For Each itemDef As ItemDef In ItemDefs(menuDef.ItemCount, AddressOf menuDef.GetItemInfo)
            If itemDef.Group AndAlso menu.DropDownItems.Count > 0 Then menu.DropDownItems.Add(New ToolStripSeparator())
            Dim item As Object = ItemResolver.Create(itemDef.ID)
            If TypeOf item Is IMenuDef Then
                menu.DropDownItems.Add(BuildMenu(item))
            Else
                menu.DropDownItems.Add(BuildItem(itemDef.ID, item, New ToolStripMenuItem()))
            End If
        Next
        Return menu
    End Function

    ''' <summary>The Toolbox menu: the tools of the plug-ins' function factories by category; a click opens the tool's dialog.</summary>
    Private Function BuildToolbox() As ToolStripMenuItem
        Dim toolbox As New ToolStripMenuItem("Toolbox")
        For Each factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory In ArcToolboxExtension.Factories()
            Dim names As ESRI.ArcGIS.Geoprocessing.IEnumGPName = factory.GetFunctionNames()
            Dim name As ESRI.ArcGIS.Geoprocessing.IGPName = names.Next()
            Do While name IsNot Nothing
                Dim category As ToolStripMenuItem = toolbox.DropDownItems.OfType(Of ToolStripMenuItem)().FirstOrDefault(Function(i) i.Text = name.Category)
                If category Is Nothing Then
                    category = New ToolStripMenuItem(name.Category)
                    toolbox.DropDownItems.Add(category)
                End If
                Dim toolName As String = name.Name & "_" & factory.Alias
                category.DropDownItems.Add(name.DisplayName, Nothing, Sub() OpenTool(toolName))
                name = names.Next()
            Loop
        Next
        Return toolbox
    End Function

    Private Sub OpenTool(ByVal toolName As String)
        Dim helper As New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper()
        helper.SetTool(New ArcToolboxExtension().GetToolByNameString(toolName))
        helper.Invoke(0)
    End Sub

    ''' <summary>The items of a toolbar or menu, by position; a position with no ID is passed over.</summary>
    Private Shared Function ItemDefs(ByVal count As Integer, ByVal getItemInfo As Action(Of Integer, IItemDef)) As List(Of ItemDef)
        Dim defs As New List(Of ItemDef)
        For pos As Integer = 0 To count - 1
            Dim itemDef As New ItemDef()
            getItemInfo(pos, itemDef)
            If Not String.IsNullOrEmpty(itemDef.ID) Then defs.Add(itemDef)
        Next
        Return defs
    End Function

    ''' <summary>A command gets OnCreate, then shows its caption and enabled state; a click runs it.</summary>
    Private Function BuildItem(ByVal id As String, ByVal item As Object, ByVal control As ToolStripItem) As ToolStripItem
        Dim command As ICommand = TryCast(item, ICommand)
        control.Text = id.Substring(id.LastIndexOf("."c) + 1) & " (unresolved)"
        control.Enabled = False
        If command Is Nothing Then Return control
        Try
            command.OnCreate(m_app)
            control.Text = command.Caption
            control.ToolTipText = command.Tooltip
            ' Enabled is read only once, when the item is built, so a command that later turns
            ' enabled or disabled keeps its first state on the strip or menu; the real host asks
            ' every command for Enabled again and again while it runs.
            control.Enabled = command.Enabled
            control.Tag = command
            AddHandler control.Click, Sub() Run(command, control)
        Catch ex As Exception
            control.Text = id & " (failed to start: " & ex.Message & ")"
        End Try
        Return control
    End Function

    ''' <summary>A tool control gets OnCreate, then its window stands on the tool strip.</summary>
    Private Function BuildControl(ByVal id As String, ByVal item As Object) As ToolStripItem
        Try
            CType(item, ICommand).OnCreate(m_app)
            Return New ToolStripControlHost(Control.FromHandle(New IntPtr(CType(item, IToolControl).hWnd)))
        Catch ex As Exception
            Return New ToolStripLabel(id & " (failed to start: " & ex.Message & ")")
        End Try
    End Function

    ''' <summary>A click runs the command; a tool becomes the current one, unless its OnClick drops it from the application, which leaves no tool active.</summary>
    Private Sub Run(ByVal command As ICommand, ByVal control As ToolStripItem)
        If TypeOf command Is ITool Then m_app.CurrentTool = New CommandItem(command)
        command.OnClick()
        If TypeOf command Is ITool Then
            If m_activeTool IsNot Nothing AndAlso m_activeTool IsNot command AndAlso Not m_activeTool.Deactivate() Then Return
            m_activeTool = If(m_app.CurrentTool Is Nothing, Nothing, command)
            For Each other As ToolStripItem In ToolBar.Items
                If TypeOf other Is ToolStripButton Then CType(other, ToolStripButton).Checked = other Is control AndAlso m_activeTool IsNot Nothing
            Next
        End If
    End Sub

    Private Shared Function ButtonCode(ByVal e As MouseEventArgs) As Integer
        Return If(e.Button = MouseButtons.Left, 1, If(e.Button = MouseButtons.Right, 2, If(e.Button = MouseButtons.Middle, 4, 0)))
    End Function

    Private Shared Function ShiftCode() As Integer
        Return If((ModifierKeys And Keys.Shift) <> 0, 1, 0) Or If((ModifierKeys And Keys.Control) <> 0, 2, 0) Or If((ModifierKeys And Keys.Alt) <> 0, 4, 0)
    End Function

    Private Class ItemDef
        Implements IItemDef

        Public Property ID As String Implements IItemDef.ID
        Public Property Group As Boolean Implements IItemDef.Group
    End Class

End Class
