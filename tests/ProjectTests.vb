Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.HECGeoHMS9

''' <summary>
''' Start New Project and Generate Project on a saved main view whose geodatabase holds the project
''' areas and points, and (for Generate Project) the terrain of BasinCharacteristicsTests: a 6 x 6
''' grid of 10 m cells draining to the bottom of its middle column, with an upper and a lower
''' catchment and a drainage line down the middle of each.
''' </summary>
Public Class ProjectTests

    ''' <summary>A saved main view; disposed, the document is unsaved again, as the other tests expect it.</summary>
    Friend Class MainView
        Implements IDisposable
        ''' <summary>
        ''' The folder is named after the map, so the saved document, its geodatabase and the
        ''' project folders that Start New Project reports all sit under one temporary folder for
        ''' each view.
        ''' </summary>
        Public ReadOnly Map As Map = TestHost.NewMap()
        Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Map.Name)
        Public ReadOnly Gdb As IFeatureWorkspace
        Public ReadOnly Areas As FeatureLayer
        Public ReadOnly Points As FeatureLayer

        ''' <summary>The project settings Generate Project writes, as they were; the other tests read them.</summary>
        Private ReadOnly m_settings As Dictionary(Of String, String) = {"ActiveProjectID", "InsideMain", "MainViewName"}.ToDictionary(Function(n) n, Function(n) ApFramework9.ApConfig.apProgMgr.GetFunctionParam(ApFramework9.ApConfig.configNodeName, "GenerateProject", n, ""))

        ''' <summary>
        ''' The order matters: the document is saved first so the tools find a saved main view, then
        ''' the geodatabase beside it is opened and the project layers are added to it.
        ''' </summary>
        Public Sub New()
            IO.Directory.CreateDirectory(Folder)
            ' Dispose sets the file path back to empty, which undoes this save for the tests that
            ' follow.
            TestHost.App.HostDocument.Save(IO.Path.Combine(Folder, "Main.mxd"))
            ' Cleared so that each view starts with no main project view name, whatever an earlier
            ' test left in this shared setting.
            HMSConfig.MainProjectViewName = ""
            Gdb = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory().OpenFromFile(IO.Path.Combine(Folder, "Main.gdb"), 0), IFeatureWorkspace)
            ' The project area layer carries the ID and the done and removed flags; the point
            ' layer below ties each outlet to an area through PROJECTID.
            Areas = TestHost.AddLayerIn(Gdb, Map, "ProjectArea", esriGeometryType.esriGeometryPolygon, "HYDROID", "ISDONE", "ISREMOVED")
            Points = TestHost.AddLayerIn(Gdb, Map, "ProjectPoint", esriGeometryType.esriGeometryPoint, "HYDROID", "TYPE", "PROJECTID", "ISDONE")
            ' The text the new-project dialog writes goes into these string fields, which the
            ' tests read back through Value.
            For Each name In {"NAME", "DESCRIPTION", "METADATA"}
                Areas.FeatureClass.AddField(New Field() With {.Name = name, .Type = esriFieldType.esriFieldTypeString})
            Next
        End Sub

        ''' <summary>The grids and catchments of the terrain and an outlet of the project at the foot of the upper catchment.</summary>
        Public Sub AddTerrain(ByVal projectID As Integer)
            ' Each array is indexed (row, column) over the 6 x 6 grid; row 0 is the highest row,
            ' since elevation falls as r grows.
            Dim directions(5, 5) As Double, elevations(5, 5) As Double, accumulations(5, 5) As Double, links(5, 5) As Double
            For r As Integer = 0 To 5
                For c As Integer = 0 To 5
                    ' D8 codes: 1 (east) for the two left columns, 4 (south) for the middle column
                    ' and 16 (west) for the three right ones, so all flow gathers in the middle
                    ' column and runs down it.
                    directions(r, c) = If(c < 2, 1, If(c = 2, 4, 16))
                    ' Elevation falls 20 per row downward and rises 10 per column away from the
                    ' middle; row 0 in the middle gives 120, and row 5 in column 0 gives 20 + 20 =
                    ' 40.
                    elevations(r, c) = 20 * (6 - r) + 10 * Math.Abs(c - 2)
                    ' These are counts of upstream cells. Column 1 gets the one cell west of it
                    ' and column 3 the two cells east of it. A middle cell gets its row's other
                    ' five cells plus all six cells of each row above, so row 0 gives 5 and row 5
                    ' gives 35.
                    accumulations(r, c) = If(c < 2, c, If(c = 2, 6 * r + 5, 5 - c))
                    ' Stream link 1 covers the upper three middle cells and link 2 the lower
                    ' three; NaN marks every cell off the stream.
                    links(r, c) = If(c = 2, If(r < 3, 1, 2), Double.NaN)
                Next
            Next
            TestHost.AddGrid(Map, "RawDEM", 10, elevations)
            TestHost.AddGrid(Map, "FlowDirGrid", 10, directions)
            TestHost.AddGrid(Map, "FlowAccGrid", 10, accumulations)
            TestHost.AddGrid(Map, "StreamLink", 10, links)
            Dim catchments = TestHost.AddLayerIn(Gdb, Map, "Catchment", esriGeometryType.esriGeometryPolygon, "HYDROID", "GRIDID")
            Dim lines = TestHost.AddLayerIn(Gdb, Map, "DrainageLine", esriGeometryType.esriGeometryPolyline, "HYDROID", "DRAINID", "NEXTDOWNID")
            ' The upper catchment spans y 30 to 60 and the lower one y 0 to 30, each 60 x 30 =
            ' 1800 square meters; GRIDID pairs them with stream links 1 and 2.
            TestHost.AddFeature(catchments, TestHost.Shape(True, 0, 30, 0, 60, 60, 60, 60, 30, 0, 30), "HYDROID", 1, "GRIDID", 1)
            TestHost.AddFeature(catchments, TestHost.Shape(True, 0, 0, 0, 30, 60, 30, 60, 0, 0, 0), "HYDROID", 2, "GRIDID", 2)
            TestHost.AddFeature(lines, TestHost.Shape(False, 25, 60, 25, 30), "HYDROID", 11, "DRAINID", 1, "NEXTDOWNID", 12)
            TestHost.AddFeature(lines, TestHost.Shape(False, 25, 30, 25, 0), "HYDROID", 12, "DRAINID", 2, "NEXTDOWNID", -1)
            ' (25, 35) is the center of the lowest middle cell of the upper catchment, so the
            ' outlet's watershed is that catchment alone; PROJECTID ties the point to the area
            ' that Start New Project created.
            TestHost.AddFeature(Points, New ESRI.ArcGIS.Geometry.Point(25, 35), "PROJECTID", projectID, "TYPE", 0)
        End Sub

        ''' <summary>
        ''' Clears the document's path again and writes back, one by one, the three Generate Project
        ''' settings read when the view was built.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            TestHost.App.HostDocument.FilePath = ""
            For Each setting In m_settings
                ApFramework9.ApConfig.apProgMgr.SetFunctionParam(ApFramework9.ApConfig.configNodeName, "GenerateProject", setting.Key, setting.Value)
            Next
        End Sub

        ''' <summary>
        ''' Reads a field of the first feature an unfiltered search returns, so the layer must hold
        ''' at least one feature; for a layer with a single feature this is that feature's value.
        ''' </summary>
        Public Function Value(ByVal layer As FeatureLayer, ByVal field As String) As Object
            Return layer.FeatureClass.Search(Nothing, False).NextFeature().Value(layer.FeatureClass.FindField(field))
        End Function
    End Class

    ''' <summary>Answers the layer dialog with OK and the new-project dialog with a name and description.</summary>
    Friend Shared Function NameProject(ByVal name As String) As Action(Of Form)
        ' The watcher calls this for each dialog it sees. The new-project form is filled in and
        ' confirmed through its own OK button, so its click handler runs; any other dialog is just
        ' closed with OK.
        Return Sub(dialog)
                   If TypeOf dialog Is frmStartNewProject Then
                       dialog.Controls.Find("cboProjectName", True)(0).Text = name
                       dialog.Controls.Find("txtDescription", True)(0).Text = "Upper part"
                       CType(dialog.Controls.Find("btnOK", True)(0), Button).PerformClick()
                   Else
                       dialog.DialogResult = DialogResult.OK
                   End If
               End Sub
    End Function

    ''' <summary>
    ''' Clicks the Start New Project menu item (its text has a trailing space) with the naming
    ''' answer and returns what the watcher saw; the last entry is the final message.
    ''' </summary>
    Friend Shared Function StartNewProject(ByVal name As String) As List(Of String)
        Using watcher As New DialogWatcher() With {.Answer = NameProject(name)}
            Return TestHost.Click(watcher, "HMS Project Setup", "Start New Project ")
        End Using
    End Function

    <Fact>
    Public Sub StartNewProjectAddsAProjectArea()
        Using main As New MainView()
            Dim seen = StartNewProject("Upper Creek")
            ' The space in "Upper Creek" is dropped from the project name that the message and the
            ' NAME field show.
            Assert.StartsWith("Project UpperCreek has been successfully defined.", seen.Last())
            Assert.Equal("UpperCreek", main.Value(main.Areas, "NAME"))
            Assert.Equal("Upper part", main.Value(main.Areas, "DESCRIPTION"))
            ' The first area in an empty class is numbered 1.
            Assert.Equal(1, main.Value(main.Areas, "HYDROID"))
        End Using
    End Sub

    <Fact>
    Public Sub StartNewProjectRefusesTheNameOfAFinishedProject()
        Using main As New MainView()
            ' A finished area already named Upper exists, so reusing that name must be refused.
            TestHost.AddFeature(main.Areas, TestHost.Shape(True, 0, 0, 0, 10, 10, 10, 10, 0, 0, 0), "NAME", "Upper", "ISDONE", 1)
            Dim seen = StartNewProject("Upper")
            Assert.Equal("Project with the same name exists. Please enter a new name!", seen.Last())
            ' Only the existing area remains, so nothing was added after the refusal.
            Assert.Equal(1, main.Areas.FeatureClass.FeatureCount(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub StartNewProjectTakesAnotherNameAfterARefusal()
        Using main As New MainView()
            TestHost.AddFeature(main.Areas, TestHost.Shape(True, 0, 0, 0, 10, 10, 10, 10, 0, 0, 0), "NAME", "Upper", "ISDONE", 1)
            ' On the new-project form both answers run in turn on the same form: first OK with
            ' Upper, which is refused, then OK with Lower. Any other dialog gets only the first
            ' answer's OK.
            Using watcher As New DialogWatcher() With {.Answer = Sub(dialog)
                                                                     NameProject("Upper")(dialog)
                                                                     If TypeOf dialog Is frmStartNewProject Then NameProject("Lower")(dialog)
                                                                 End Sub}
                Dim seen = TestHost.Click(watcher, "HMS Project Setup", "Start New Project ")
                Assert.StartsWith("Project Lower has been successfully defined.", seen.Last())
                ' The target location ends in a folder named Lower under the view's folder, which
                ' carries the map name.
                Assert.Matches("Its target location is \S*" & main.Map.Name & "\W*Lower\.", seen.Last())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub StartNewProjectCancelledAddsNothing()
        Using main As New MainView()
            Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) If TypeOf dialog Is frmStartNewProject Then CType(dialog.Controls.Find("btnCancel", True)(0), Button).PerformClick() Else dialog.DialogResult = DialogResult.OK}
                ' Only the menu item and the new-project form are seen, so no message follows a
                ' cancel.
                Assert.Equal({"Start New Project", "Define a New Project"}, TestHost.Click(watcher, "HMS Project Setup", "Start New Project "))
            End Using
            Assert.Equal(0, main.Areas.FeatureClass.FeatureCount(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub GenerateProjectMakesTheProjectMapOfTheOutletsWatershed()
        Using main As New MainView()
            ' The project must exist first, since AddTerrain takes the new area's HYDROID for its
            ' outlet.
            StartNewProject("Upper")
            main.AddTerrain(CInt(main.Value(main.Areas, "HYDROID")))
            Using watcher As New DialogWatcher() With {.Answer = Sub(dialog) dialog.DialogResult = DialogResult.OK}
                Assert.Equal("Project generated successfully!", TestHost.Click(watcher, "HMS Project Setup", "Generate Project").Last())
            End Using
            ' The outlet at the foot of the upper catchment drains exactly that catchment.
            Dim project = TestHost.App.HostDocument.FocusMap
            Assert.Equal("Upper", project.Name)
            ' The dictionary is keyed by layer name, so two feature layers with the same name
            ' would make ToDictionary throw.
            Dim layers = Enumerable.Range(0, project.LayerCount).Select(Function(i) project.Layer(i)).OfType(Of FeatureLayer)().ToDictionary(Function(l) l.Name)
            Assert.Equal(1, layers("Subbasin").FeatureClass.FeatureCount(Nothing))
            ' One subbasin of 1800 square meters, which is exactly the upper catchment.
            Assert.Equal(1800.0, CType(layers("Subbasin").FeatureClass.Search(Nothing, False).NextFeature().Shape, IArea).Area, 6)
            ' The project's river is the upper drainage line, with HydroID 11.
            Assert.Equal(11, main.Value(layers("River"), "HYDROID"))
            Assert.Equal(1, layers("ProjectPoint").FeatureClass.FeatureCount(Nothing))
            ' The flow accumulation grid is written to the project folder with 3 rows: the upper
            ' catchment's 30 m height over 10 m cells.
            Assert.Contains("nrows 3", IO.File.ReadAllText(IO.Path.Combine(main.Folder, "Upper", "FlowAccGrid.asc")))
            ' The area takes the watershed's shape and is done; the tools of the project read its ID.
            Assert.Equal(1, main.Value(main.Areas, "ISDONE"))
            Assert.Equal(1800.0, CType(main.Areas.FeatureClass.Search(Nothing, False).NextFeature().Shape, IArea).Area, 6)
            ' ActiveProjectID holds the area's HydroID, 1; Dispose restores the earlier values of
            ' these settings.
            Assert.Equal("1", ApFramework9.ApConfig.apProgMgr.GetFunctionParam(ApFramework9.ApConfig.configNodeName, "GenerateProject", "ActiveProjectID", ""))
            Assert.Equal("0", ApFramework9.ApConfig.apProgMgr.GetFunctionParam(ApFramework9.ApConfig.configNodeName, "GenerateProject", "InsideMain", ""))
        End Using
    End Sub

    <Fact>
    Public Sub GenerateProjectWithoutANewProjectSaysSo()
        Using main As New MainView()
            ' Cleared so that a form left in this shared field by an earlier Start New Project
            ' does not count as a defined project.
            HMSNewProjectForms.newProjectForm = Nothing
            Using watcher As New DialogWatcher()
                ' With no answer set, the watcher sees only this message.
                Assert.Equal({"No new project defined, start a new project and try again!"}, TestHost.Click(watcher, "HMS Project Setup", "Generate Project"))
            End Using
        End Using
    End Sub

    ''' <summary>Subbasin W10 and reach R20 in a geodatabase with the SCS and lag method tables, and a basin file naming them.</summary>
    Friend Shared Function BasinScene(ByVal main As MainView) As String
        ' The subbasin and river layers that the import updates, in the view's geodatabase; method
        ' names go in text fields and parameters in number fields.
        Dim subbasins = TestHost.AddLayerIn(main.Gdb, main.Map, "Subbasin", esriGeometryType.esriGeometryPolygon, "HYDROID")
        Dim rivers = TestHost.AddLayerIn(main.Gdb, main.Map, "River", esriGeometryType.esriGeometryPolyline, "HYDROID")
        For Each name In {"NAME", "LOSSMET", "TRANSMET", "BASEMET"}
            subbasins.FeatureClass.AddField(New Field() With {.Name = name, .Type = esriFieldType.esriFieldTypeString})
        Next
        For Each name In {"Area_HMS", "BasinCN", "BasinLag"}
            subbasins.FeatureClass.AddField(New Field() With {.Name = name, .Type = esriFieldType.esriFieldTypeDouble})
        Next
        For Each name In {"NAME", "ROUTEMET"}
            rivers.FeatureClass.AddField(New Field() With {.Name = name, .Type = esriFieldType.esriFieldTypeString})
        Next
        ' W10 gets HydroID 7 and R20 gets HydroID 8; the basin file refers to them by these names.
        TestHost.AddFeature(subbasins, TestHost.Shape(True, 0, 0, 0, 10, 10, 10, 10, 0, 0, 0), "HYDROID", 7, "NAME", "W10")
        TestHost.AddFeature(rivers, TestHost.Shape(False, 5, 10, 5, 0), "HYDROID", 8, "NAME", "R20")
        ' Each entry is "table,field": an SCS loss table with BasinCN, and an SCS transform table
        ' and a lag routing table with BasinLag, each keyed by FeatureID.
        For Each table In {"LossRate_SCS,BasinCN", "Transform_SCS,BasinLag", "Route_Lag,BasinLag"}
            Dim fields As New Fields()
            fields.AddField(New Field() With {.Name = "FeatureID", .Type = esriFieldType.esriFieldTypeInteger})
            fields.AddField(New Field() With {.Name = table.Split(","c)(1), .Type = esriFieldType.esriFieldTypeDouble})
            main.Gdb.CreateTable(table.Split(","c)(0), fields, Nothing, Nothing, "")
        Next
        Dim file = IO.Path.Combine(main.Folder, "Model.basin")
        ' W10 gives area 1.5, curve number 75 and lag 90; R20 gives a routing lag of 12.
        IO.File.WriteAllLines(file, {"Basin: Model", "End:", "", "Subbasin: W10", "     Area: 1.5", "     LossRate: SCS", "     Curve Number: 75", "     Transform: SCS", "     Lag: 90", "End:", "",
                                     "Reach: R20", "     Route: Lag", "     Lag: 12", "End:"})
        Return file
    End Function

    ''' <summary>Answers the layer dialog with OK and the file dialog with a file.</summary>
    Friend Shared Function ChooseFile(ByVal file As String) As Action(Of Form)
        ' On the file-location form the path is typed in before its OK button is clicked, so the
        ' form reads it when confirming; every other dialog is closed with OK.
        Return Sub(dialog)
                   If TypeOf dialog Is frmSelectFileLocation Then dialog.Controls.Find("txtLocation", True)(0).Text = file
                   If TypeOf dialog Is frmSelectFileLocation Then CType(dialog.Controls.Find("btnOK", True)(0), Button).PerformClick() Else dialog.DialogResult = DialogResult.OK
               End Sub
    End Function

    <Fact>
    Public Sub ImportBasinFileWritesSubbasinAndReachParameters()
        Using main As New MainView()
            Dim file = BasinScene(main)
            Using watcher As New DialogWatcher() With {.Answer = ChooseFile(file)}
                Assert.Equal("HMS file is successfully imported!", TestHost.Click(watcher, "HMS", "Import").Last())
            End Using
            ' Layers count from the last one added, so the river is layer 0 and the subbasin layer
            ' is layer 1.
            Dim subbasins = CType(main.Map.Layer(1), FeatureLayer)
            ' The subbasin lag of 90 comes back as 1.5, that is 90 / 60, while the area and curve
            ' number are copied as written.
            Assert.Equal({"1.5", "SCS", "SCS", "75", "1.5"}, {"Area_HMS", "LOSSMET", "TRANSMET", "BasinCN", "BasinLag"}.Select(Function(f) CStr(main.Value(subbasins, f))))
            Assert.Equal("Lag", main.Value(CType(main.Map.Layer(0), FeatureLayer), "ROUTEMET"))
            ' Each entry is "table,field,FeatureID,value": the subbasin's rows carry its HydroID 7
            ' and the reach's row carries HydroID 8; the reach keeps its lag of 12 unscaled.
            For Each expected In {"LossRate_SCS,BasinCN,7,75", "Transform_SCS,BasinLag,7,1.5", "Route_Lag,BasinLag,8,12"}
                Dim parts = expected.Split(","c)
                Dim row = main.Gdb.OpenTable(parts(0)).Search(Nothing, False).NextRow()
                Assert.Equal({parts(2), parts(3)}, {CStr(row.Value(row.Fields.FindField("FeatureID"))), CStr(row.Value(row.Fields.FindField(parts(1))))})
            Next
        End Using
    End Sub

    ''' <summary>A second subbasin with other methods writes no row into the first one's method tables.</summary>
    <Fact>
    Public Sub ImportBasinFileKeepsEachSubbasinsMethods()
        Using main As New MainView()
            Dim file = BasinScene(main)
            TestHost.AddFeature(CType(main.Map.Layer(1), FeatureLayer), TestHost.Shape(True, 10, 0, 10, 10, 20, 10, 20, 0, 10, 0), "HYDROID", 9, "NAME", "W11")
            ' W11 uses Initial+Constant rather than SCS loss, so the SCS loss table must still
            ' hold only W10's row.
            IO.File.AppendAllLines(file, {"", "Subbasin: W11", "     LossRate: Initial+Constant", "     Percent Impervious Area: 5", "End:"})
            Using watcher As New DialogWatcher() With {.Answer = ChooseFile(file)}
                Assert.Equal("HMS file is successfully imported!", TestHost.Click(watcher, "HMS", "Import").Last())
            End Using
            Dim rows = main.Gdb.OpenTable("LossRate_SCS").Search(Nothing, False)
            Dim ids As New List(Of String)
            Dim row = rows.NextRow()
            While row IsNot Nothing
                ids.Add(CStr(row.Value(row.Fields.FindField("FeatureID"))))
                row = rows.NextRow()
            End While
            ' The IDs are collected over every row, so a row added for W11 (HydroID 9) would show
            ' up here.
            Assert.Equal({"7"}, ids)
        End Using
    End Sub

    <Fact>
    Public Sub ImportBasinFileOfAMissingFileSaysSo()
        Using main As New MainView()
            BasinScene(main)
            Dim missing = IO.Path.Combine(main.Folder, "None.basin")
            Using watcher As New DialogWatcher() With {.Answer = ChooseFile(missing)}
                ' The message is the chosen path followed by " does not exist.".
                Assert.Equal(missing & " does not exist.", TestHost.Click(watcher, "HMS", "Import").Last())
            End Using
        End Using
    End Sub

End Class
