Imports DesktopHost

Public Class HostStartTests

    ''' <summary>
    ''' Lists every menu item depth-first, each top menu before its drop-down items. OfType skips
    ''' separators inside drop-downs, while the top level is cast, so it must hold only menu items.
    ''' </summary>
    Friend Shared Function MenuItems(ByVal host As MainForm) As IEnumerable(Of ToolStripMenuItem)
        Return host.MenuBar.Items.Cast(Of ToolStripMenuItem)().SelectMany(Function(m) Flatten(m))
    End Function

    Private Shared Function Flatten(ByVal menu As ToolStripMenuItem) As IEnumerable(Of ToolStripMenuItem)
        Return {menu}.Concat(menu.DropDownItems.OfType(Of ToolStripMenuItem)().SelectMany(Function(m) Flatten(m)))
    End Function

    <Fact>
    Public Sub HostBuildsTheToolbarMenusWithTheirCommands()
        Using host As New MainForm(TestHost.App)
            Assert.Equal({"Terrain Preprocessing", "HMS Project Setup", "Basin Processing", "Basin Characteristics", "Hydrologic Parameters", "HMS", "Utility", "Toolbox"},
                         host.MenuBar.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
            ' Items that are enabled and carry a Tag count as commands, and each caption below
            ' must be among them.
            Dim enabled = MenuItems(host).Where(Function(i) i.Enabled AndAlso i.Tag IsNot Nothing).Select(Function(i) i.Text).ToList()
            For Each caption In {"DEM Reconditioning", "Build Walls", "Fill Sinks", "Flow Direction", "Flow Accumulation",
                                 "Stream Definition", "Stream Segmentation", "Catchment Grid Delineation",
                                 "Catchment Polygon Processing", "Drainage Line Processing", "Adjoint Catchment Processing",
                                 "Assign HydroID", "Generate CN Grid", "Generate ASCII Grid", "Add Latitude Longitude"}
                Assert.Contains(caption, enabled)
            Next
            ' Toggle Legend and Met Model File need only exist, enabled or not.
            Assert.Contains("Toggle Legend", MenuItems(host).Select(Function(i) i.Text))
            Assert.Contains("Met Model File", MenuItems(host).Select(Function(i) i.Text))
        End Using
        ' These checks run after the host form is disposed: no start-up messages were recorded,
        ' the work manager extension holds the application, the configuration node name is set,
        ' and the editor carries the unique ID extension.
        Dim workManager = CType(TestHost.App.FindExtensionByCLSID(New UID() With {.Value = "ApFramework9.ApProgWorkMgr"}), ApFramework9.ApProgWorkMgr)
        Assert.Empty(TestHost.StartMessages)
        Assert.Same(TestHost.App, workManager.pApp)
        Assert.Equal("GeoHMSConfig", ApFramework9.ApConfig.configNodeName)
        Assert.NotNull(TestHost.App.Editor.FindExtension(New UID() With {.Value = "ApUniqueIDMgrExt.UniqueIDMgr"}))
    End Sub

    <Fact>
    Public Sub EveryItemResolvesAndClicksWithoutCrashOnAnEmptyMap()
        TestHost.NewMap()
        ' The watcher closes modal dialogs that a click opens; the loop closes modeless top-level
        ' forms after each click, except the host.
        Using watcher As New DialogWatcher(), host As New MainForm(TestHost.App)
            Assert.Equal({"Add Project Points", "Identify Contributing Area", "Subbasin Divide", "River Profile", "Interactive flow path",
                          "River Split", "Reservoir", "Add HMS Elements", "Help"}, host.ToolBar.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
            Dim items = MenuItems(host).Cast(Of ToolStripItem)().Concat(host.ToolBar.Items.OfType(Of ToolStripButton)()).ToList()
            ' No caption may carry the unresolved or failed-to-start marks, checked before any
            ' item is clicked.
            Assert.DoesNotContain(items, Function(i) i.Text.Contains("(unresolved)") OrElse i.Text.Contains("failed to start"))
            For Each item In items.Where(Function(i) i.Enabled AndAlso i.Tag IsNot Nothing)
                ' Only enabled, tagged items are clicked, and the test passes when no click
                ' throws.
                item.PerformClick()
                For Each form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot host AndAlso f.TopLevel).ToList()
                    form.Close()
                Next
            Next
        End Using
    End Sub

End Class
