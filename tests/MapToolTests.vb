Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.HECGeoHMS9

''' <summary>
''' The map tools of the tool strip on the basin scene. Each tool is created and started as the host
''' does, then the map is clicked at a point given in window pixels, as the host's map panel hands it on.
''' </summary>
Public Class MapToolTests

    ''' <summary>The basin scene with what the tools read too: stream links, reach nodes, a project area and its points.</summary>
    Friend Class ToolScene
        Inherits BasinCharacteristicsTests.Scene

        Public ReadOnly Points As FeatureLayer = TestHost.AddLayer(Map, "ProjectPoint", esriGeometryType.esriGeometryPoint, "HYDROID", "TYPE", "PROJECTID", "ISDONE", "ISINTERACTIVE")
        Public ReadOnly Area As FeatureLayer = TestHost.AddLayer(Map, "ProjectArea", esriGeometryType.esriGeometryPolygon, "HYDROID")

        Public Sub New()
            ' The window shows 80 x 60 m, a tenth of a meter per pixel.
            Map.Extent = New Envelope() With {.XMin = 0, .YMin = 0, .XMax = 80, .YMax = 60}
            Dim links(5, 5) As Double
            For r As Integer = 0 To 5
                For c As Integer = 0 To 5
                    links(r, c) = If(c <> 2, Double.NaN, If(r < 3, 1, 2))
                Next
            Next
            TestHost.AddGrid(Map, "StreamLink", 10, links)
            Subbasins.FeatureClass.AddField(New Field() With {.Name = "DRAINID", .Type = esriFieldType.esriFieldTypeInteger})
            For Each name In {"FROM_NODE", "TO_NODE"}
                Rivers.FeatureClass.AddField(New Field() With {.Name = name, .Type = esriFieldType.esriFieldTypeInteger})
            Next
            For Each reach In {11, 12}
                Dim feature = Rivers.FeatureClass.Search(New QueryFilter() With {.WhereClause = "HYDROID = " & reach}, False).NextFeature()
                feature.Value(Rivers.FeatureClass.FindField("FROM_NODE")) = reach - 10
                feature.Value(Rivers.FeatureClass.FindField("TO_NODE")) = reach - 9
                feature.Store()
            Next
            For Each name In {"NAME", "DESCRIPTION"}
                Points.FeatureClass.AddField(New Field() With {.Name = name, .Type = esriFieldType.esriFieldTypeString})
            Next
            Area.FeatureClass.AddField(New Field() With {.Name = "NAME", .Type = esriFieldType.esriFieldTypeString})
            TestHost.AddFeature(Area, TestHost.Shape(True, 0, 0, 0, 60, 60, 60, 60, 0, 0, 0), "NAME", "Creek", "HYDROID", 100)
            ' The scene's IDs were drawn before; the project "Creek" is started: its geodatabase holds the schema's domains, its form the name.
            Dim workspace = CType(Points.FeatureClass, IDataset).Workspace
            Call New ApUniqueIDMgr.ApUIDGen().GetNextID(workspace, "HYDROID", 100)
            ESRI.PRIREFEN.ApHydro.ApFunctions.CopyAllDomains(New HMSFunctions().GetHMSInstallWorkspace(TestHost.App), workspace)
            HMSNewProjectForms.newProjectForm = New frmStartNewProject(TestHost.App, New Hashtable())
            HMSNewProjectForms.newProjectForm.Controls.Find("cboProjectName", True)(0).Text = "Creek"
        End Sub

        ''' <summary>
        ''' Picks a tool on the tool strip as the host does (it becomes the current tool unless its
        ''' OnClick drops it), then clicks the map at x, y; the dialogs and messages seen. The
        ''' document is saved meanwhile, and left unsaved again for the next test.
        ''' </summary>
        Public Function Use(ByVal tool As ICommand, ByVal x As Double, ByVal y As Double, ByVal answer As Action(Of Form)) As List(Of String)
            TestHost.App.HostDocument.Save(IO.Path.Combine(IO.Path.GetTempPath(), Map.Name, "Basin.mxd"))
            Using watcher As New DialogWatcher() With {.Answer = answer}
                tool.OnCreate(TestHost.App)
                TestHost.App.CurrentTool = New ESRI.ArcGIS.Framework.CommandItem(tool)
                tool.OnClick()
                If TestHost.App.CurrentTool IsNot Nothing Then
                    Dim px, py As Integer
                    Dim p As New Point()
                    p.PutCoords(x, y)
                    Map.ScreenDisplay.DisplayTransformation.FromMapPoint(p, px, py)
                    CType(tool, ITool).OnMouseDown(1, 0, px, py)
                    CType(tool, ITool).OnMouseUp(1, 0, px, py)
                End If
                TestHost.App.HostDocument.FilePath = ""
                Return watcher.Seen
            End Using
        End Function
    End Class

    ''' <summary>OK in the layer dialog; the point's name and OK in the project point dialog, or Cancel there for no name.</summary>
    Private Shared Function Named(ByVal pointName As String) As Action(Of Form)
        Return Sub(dialog)
                   If TypeOf dialog Is frmProjectPoints AndAlso pointName Is Nothing Then
                       CType(dialog.CancelButton, Button).PerformClick()
                   Else
                       If TypeOf dialog Is frmProjectPoints Then dialog.Controls.Find("txtPointName", True)(0).Text = pointName
                       CType(dialog.AcceptButton, Button).PerformClick()
                   End If
               End Sub
    End Function

    ''' <summary>The values of some fields of the feature whose key field has a value.</summary>
    Private Shared Function Values(ByVal layer As FeatureLayer, ByVal keyField As String, ByVal key As Object, ByVal ParamArray fields As String()) As Object()
        Return fields.Select(Function(f) BasinCharacteristicsTests.Value(layer, keyField, key, f)).ToArray()
    End Function

    ''' <summary>The text of the contributing area board, "" when none is open; the board is closed.</summary>
    Private Shared Function Board() As String
        Dim form = Application.OpenForms.OfType(Of frmDisplayBoard)().SingleOrDefault()
        If form Is Nothing Then Return ""
        Dim text = form.Controls.Find("lblMessage", True)(0).Text
        form.Close()
        Return text
    End Function

    ''' <summary>Picks an element in the list that the tool strip shows.</summary>
    Private Shared Sub Choose(ByVal element As String)
        Dim list As New HMSElementList()
        list.OnCreate(TestHost.App)
        CType(Control.FromHandle(New IntPtr(list.hWnd)), ComboBox).SelectedItem = element
    End Sub

    <Fact>
    Public Sub AddProjectPointsAddsTheNamedOutletOfTheProject()
        Dim scene As New ToolScene()
        Assert.Equal({"Add Project Points", "Project Points for Creek"}, scene.Use(New AddProjectPoints(), 25, 5, Named("Mouth")))
        ' An outlet (TYPE 0) of the project's HydroID, its element the domain's code of Sink.
        Assert.Equal(New Object() {0, 5, 100}, Values(scene.Points, "NAME", "'Mouth'", "TYPE", "HYELEMTYPE", "PROJECTID"))
    End Sub

    <Fact>
    Public Sub AddProjectPointsInANewProjectStoresTheSinkCode()
        ' Start New Project makes the project layers in a new geodatabase beside the saved document.
        Dim scene As New ToolScene()
        scene.Map.DeleteLayer(scene.Points)
        scene.Map.DeleteLayer(scene.Area)
        TestHost.App.HostDocument.Save(IO.Path.Combine(IO.Path.GetTempPath(), scene.Map.Name, "Main.mxd"))
        HMSConfig.MainProjectViewName = ""
        ProjectTests.StartNewProject("Upper")
        Assert.Equal({"Add Project Points", "Project Points for Upper"}, scene.Use(New AddProjectPoints(), 25, 5, Named("Mouth")))
        Assert.Equal(New Object() {0, 5}, Values(scene.Layer("ProjectPoint"), "NAME", "'Mouth'", "TYPE", "HYELEMTYPE"))
    End Sub

    <Fact>
    Public Sub AddProjectPointsCancelledAddsNothing()
        Dim scene As New ToolScene()
        scene.Use(New AddProjectPoints(), 25, 5, Named(Nothing))
        Assert.Equal(0, scene.Points.FeatureClass.FeatureCount(Nothing))
    End Sub

    <Fact>
    Public Sub SubbasinDivideSplitsTheSubbasinAndItsReachAtTheClick()
        Dim scene As New ToolScene()
        Assert.Equal({"Subbasin Divide", "Project Points"}, scene.Use(New SubbasinDivideTool(), 25, 45, Named("Gage")))
        ' Upstream of the cell at (25, 45) drain the two upper rows: a new subbasin (HydroID 102);
        ' the rest of the upper one gets HydroID 101. The reach is split there, its upper part new (103).
        Assert.Equal(New Object() {1200.0, 102}, Values(scene.Subbasins, "HYDROID", 102, "Shape_Area", "DRAINID"))
        Assert.Equal(New Object() {600.0, 101}, Values(scene.Subbasins, "HYDROID", 101, "Shape_Area", "DRAINID"))
        Assert.Equal(New Object() {15.0, 103, 11, 1, 4}, Values(scene.Rivers, "DRAINID", 102, "Shape_Length", "HYDROID", "NEXTDOWNID", "FROM_NODE", "TO_NODE"))
        Assert.Equal(New Object() {15.0, 101, 12, 4, 2}, Values(scene.Rivers, "HYDROID", 11, "Shape_Length", "DRAINID", "NEXTDOWNID", "FROM_NODE", "TO_NODE"))
        Assert.Equal(New Object() {2, 1}, Values(scene.Points, "NAME", "'Gage'", "TYPE", "ISINTERACTIVE"))
    End Sub

    <Fact>
    Public Sub SubbasinDivideOffTheRiverSplitsNothing()
        Dim scene As New ToolScene()
        Dim seen = scene.Use(New SubbasinDivideTool(), 45, 45, Named("Gage"))
        Assert.StartsWith("Point: x=45,y=45 is not near a river line.", seen.Last())
        Assert.Equal(2, scene.Subbasins.FeatureClass.FeatureCount(Nothing))
    End Sub

    <Fact>
    Public Sub InteractiveFlowpathStoresThePathFromTheClickToTheSubbasinOutlet()
        Dim scene As New ToolScene()
        scene.Use(New LongestFpInteractive(), 5, 55, Named(""))
        ' Two cells east, then down the middle to the upper subbasin's outlet at (25, 30): 45 m;
        ' on to the last cell of the grid: 70 m.
        Dim paths = scene.Layer("LongestFlowpath999")
        Assert.Equal(New Object() {45.0, 45.0, 70.0, 140.0, 60.0}, Values(paths, "DRAINID", 1, "Shape_Length", "LONGESTFL", "LENGTHDOWN", "ELEVUP", "ELEVDS"))
    End Sub

    <Fact>
    Public Sub InteractiveFlowpathOutsideTheSubbasinsSaysSo()
        Dim scene As New ToolScene()
        Assert.Equal("No drainage area found for the clicked point!", scene.Use(New LongestFpInteractive(), 70, 30, Named("")).Last())
    End Sub

    <Fact>
    Public Sub IdentifyContributingAreaShowsTheCellsAndAreaUpstream()
        Dim scene As New ToolScene()
        scene.Use(New IdentifyContributingArea(), 25, 45, Named(""))
        Assert.Equal("Contributing cells = 11, Area = 0.0011 square kilometer, Area = 0.0004 square mile.", Board())
    End Sub

    ''' <summary>Cancel in the layer dialog drops the tool quietly.</summary>
    <Fact>
    Public Sub IdentifyContributingAreaCancelledDropsTheTool()
        Dim scene As New ToolScene()
        Assert.Equal({"Identify Contributing Area"}, scene.Use(New IdentifyContributingArea(), 25, 45, Sub(dialog) dialog.DialogResult = DialogResult.Cancel))
        Assert.Null(TestHost.App.CurrentTool)
        Assert.Equal("", Board())
    End Sub

    ''' <summary>On the host's tool strip, a tool that drops itself leaves no tool to take the next map click.</summary>
    <Fact>
    Public Sub AHostToolThatDropsItselfLeavesNoActiveTool()
        Dim scene As New ToolScene()
        TestHost.App.HostDocument.Save(IO.Path.Combine(IO.Path.GetTempPath(), scene.Map.Name, "Basin.mxd"))
        Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) dialog.DialogResult = DialogResult.Cancel},
              host As New DesktopHost.MainForm(TestHost.App)
            For Each caption In {"Add Project Points", "Identify Contributing Area"}
                host.ToolBar.Items.OfType(Of ToolStripButton)().First(Function(i) i.Text = caption).PerformClick()
            Next
            Dim px, py As Integer
            scene.Map.ScreenDisplay.DisplayTransformation.FromMapPoint(ModelExportTests.At(25, 5), px, py)
            For Each handler In {"OnMouseDown", "OnMouseUp"}
                GetType(Control).GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(host.MapPanel, {New MouseEventArgs(MouseButtons.Left, 1, px, py, 0)})
            Next
            Assert.Equal({"Identify Contributing Area"}, watcher.Seen)
        End Using
        TestHost.App.HostDocument.FilePath = ""
    End Sub

    <Fact>
    Public Sub AddHMSElementsChangesTheClickedPointToTheChosenElement()
        Dim scene As New ToolScene()
        scene.Use(New AddProjectPoints(), 25, 5, Named("Mouth"))
        Choose("Diversion")
        Assert.Equal({"Add HMS Elements", "Add HMS Element"}, scene.Use(New AddHMSElements(), 25, 5, Named("Weir")))
        Assert.Equal(New Object() {6, 3, 1, 1}, Values(scene.Points, "NAME", "'Weir'", "TYPE", "HYELEMTYPE", "ISDONE", "ISINTERACTIVE"))
    End Sub

    <Fact>
    Public Sub AddHMSElementsOffAnyPointSaysSo()
        Dim scene As New ToolScene()
        scene.Use(New AddProjectPoints(), 25, 5, Named("Mouth"))
        Choose("Reservoir")
        Dim seen = scene.Use(New AddHMSElements(), 45, 45, Named("Weir"))
        Assert.Equal("Click on an existing project point to re-assign to HMS element Reservoir!", seen.Last())
    End Sub

    <Fact>
    Public Sub AddHMSElementsWithoutProjectPointsSaysSoOnce()
        Dim scene As New ToolScene()
        scene.Map.DeleteLayer(scene.Points)
        Dim seen = scene.Use(New AddHMSElements(), 25, 5, Named(""))
        Assert.Equal(2, seen.Count)
        Assert.EndsWith("Problem with input themes.  Operation cancelled!", seen.Last())
    End Sub

End Class
