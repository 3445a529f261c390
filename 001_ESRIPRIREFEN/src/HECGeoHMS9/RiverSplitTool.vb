Namespace HECGeoHMS9

''' <summary>
''' The toolbar's River Split tool: a click on a river reach splits the reach there, with the
''' subbasin around it and a new junction point, through HMSFunctions.doRiverSplit, as the subbasin
''' divide tool does for a click in a subbasin.
''' </summary>
<ComClass(RiverSplitTool.ClassId, RiverSplitTool.InterfaceId, RiverSplitTool.EventsId)> _
Public Class RiverSplitTool
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute as the class, interface and events IDs, so
    ''' changing any of them changes the tool's COM identity.
    ''' </summary>
    Public Const ClassId As String = "318FEE8E-7A15-49D6-B443-3455D615E806"
    Public Const InterfaceId As String = "C20D179E-AE9C-4D59-94DA-28B4B2FCC1E4"
    Public Const EventsId As String = "2D4EBF1F-2BA9-4A1F-B840-A257C4C5EC0C"

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_hmsConfig As HMSConfig
    ''' <summary>
    ''' This is set in OnClick and not in OnCreate, and OnMouseUp ignores every click while it is
    ''' Nothing, so the tool does nothing until it has been chosen once.
    ''' </summary>
    Private m_progMgr As ApProgWorkMgr
    ''' <summary>
    ''' This is empty until the first OnClick looks it up, and it is kept for later clicks.
    ''' </summary>
    Private m_helpTopic As String

    ''' <summary>
    ''' The hook is taken as the ArcMap application, and its document becomes m_doc. The tools
    ''' category comes from the HMS configuration, and the name is that category joined to the
    ''' caption with an underscore.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_doc = m_app.Document
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "River Split"
        m_message = "Click=Split the river at the point."
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        m_cursor = Cursors.Cross
    End Sub

    Public Overrides Sub OnClick()
        m_progMgr = ApConfig.apProgMgr
        If m_progMgr Is Nothing Then
            MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
            Exit Sub
        End If
        If m_helpTopic = "" Then
            ' The help topic is read from the configuration entry "River Split" only once, on the
            ' first OnClick.
            m_helpTopic = m_progMgr.GetFunctionParam(ApConfig.configNodeName, "River Split", m_progMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
            ' With no configured topic the caption is used, so the help link later ends in
            ' "River_Split" after the spaces are replaced.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        End If
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Dim bFinishedOK As Boolean = False
        Dim sMsg As String = ""
        ' Only the left button (1) splits anything.
        If Button <> 1 OrElse m_progMgr Is Nothing Then Exit Sub
        ' The focus map is fetched again on each click, because the user may have switched maps
        ' since the last one.
        m_map = m_doc.FocusMap
        Try
            ' The layers doRiverSplit works on: the grids of the watershed and the three layers it edits.
            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer
            ' Both grids must already exist, and each is keyed by its tag in the collection.
            For Each sTag In {"FlowDirGrid", "StreamLink"}
                pApLayer = pApLayers.Create(sTag, True, ApLayerType.apRasterLayer, ApLayerCreation.apLayerMustExist)
                pApLayers.Add(pApLayer, pApLayer.TagName)
            Next
            pApLayer = pApLayers.Create("ProjectPoint", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = pApLayers.Create("River", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = pApLayers.Create("Subbasin", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            ' The collection returned here replaces the one built above, and it is the one passed
            ' to doRiverSplit and searched for River below.
            pApLayers = ApConfig.findLayers(pApLayers, m_caption, "", 1, ApConfigBasic.getAppPath & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), m_progMgr.iProgDebug, m_map.Name, ApConfig.configNodeName)

            ' This turns the clicked pixel into map coordinates through the focus screen's display
            ' transformation.
            Dim pPoint As ESRI.ArcGIS.Geometry.IPoint = CType(m_app, ESRI.ArcGIS.ArcMapUI.IMxApplication).Display.FocusScreen.DisplayTransformation.ToMapPoint(X, Y)
            ' The search distance is at least one 450th of the visible width, as for the subbasin divide.
            Dim dSearch As Double = m_doc.SearchTolerance
            ' For a visible width of 9000 map units the floor is 9000/450 = 20. A tolerance of 5
            ' therefore becomes 20, and after the 1.05 factor below it becomes 21.
            If dSearch < CType(m_map, ESRI.ArcGIS.Carto.IActiveView).Extent.Width / 450 Then dSearch = CType(m_map, ESRI.ArcGIS.Carto.IActiveView).Extent.Width / 450

            ' If the edit state check fails, the Finally block skips stopEditor because pWorkspace
            ' is still Nothing, and it only refreshes the view.
            If Not m_progMgr.pUtils.ChkEditState(m_app) Then Exit Sub
            ' Editing is started on the workspace of the River layer's feature class.
            pWorkspace = CType(CType(pApLayers.GetApLayerByTagName("River").pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass, ESRI.ArcGIS.Geodatabase.IDataset).Workspace
            ApConfig.startEditor(pWorkspace, Nothing)

            ' doRiverSplit takes all its inputs through this table. C_MSG and C_NAME start out
            ' empty, and C_MSG is read back afterwards.
            Dim ht As New Hashtable
            ht.Add(HMSConfig.C_APPROGMGR, m_progMgr)
            ht.Add(HMSConfig.C_APPLICATION, m_app)
            ht.Add(HMSConfig.C_MAP, m_map)
            ht.Add(HMSConfig.C_HMSCONFIG, m_hmsConfig)
            ht.Add(HMSConfig.C_MSG, "")
            ht.Add(HMSConfig.C_NAME, "")
            ht.Add(m_progMgr.GetResString(ApKeyConstants.apkApLayers), pApLayers)
            ht.Add("ISBATCH", False)
            ht.Add("USERPNT", pPoint)
            ht.Add("SEARCHDIST", dSearch * 1.05)
            ' The returned flag decides in Finally whether the edits are kept.
            bFinishedOK = HMSFunctions.doRiverSplit(ht)
            sMsg = ht.Item(HMSConfig.C_MSG)
            If sMsg <> "" Then MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
        Catch ex As Exception
            ' An exception whose message is exactly the text "20000" (compared without regard to
            ' case) is not shown. All other exceptions are shown.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
            ' The edits are kept only when the split went through.
            If Not pWorkspace Is Nothing Then ApConfig.stopEditor(pWorkspace, bFinishedOK, sMsg)
            ' The refresh runs on every path, including an early Exit Sub or an exception.
            CType(m_map, ESRI.ArcGIS.Carto.IActiveView).Refresh()
        End Try
    End Sub

End Class

End Namespace
