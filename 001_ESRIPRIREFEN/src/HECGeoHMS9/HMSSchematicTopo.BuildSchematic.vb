Namespace HECGeoHMS9
Partial Public Class HMSSchematicTopo

    ''' <summary>
    ''' What a point of the river network stands for; isRelPoint picks the HMS node type and the
    ''' network test by it. Project points get theirs from their TYPE through PointFunction.
    ''' </summary>
    Public Enum GeoFunction
        ADinlet
        ADoutlet
        Confluence
        Headwater
        IntermittentStream
        OverlandFlow
        Retention
        StreamOnly
        ConcentrationPoint
        ADCsubbasinpoint
        ADpondcenter
        ADarcadalinecenter
        ADCSHapeCenter
        ADCellCenter
    End Enum

#Region "Schematic Data"
    Private m_fcNode As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Private m_fcLink As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Private m_fcRiver As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Private m_fcPoint As ESRI.ArcGIS.Geodatabase.IFeatureClass
    Private m_searchTol As Double
    Private m_idGen As ApUniqueIDMgr.IApUIDGen
    ' HYDROID of the HMSNode made at each river node (FROM_NODE/TO_NODE number).
    Private m_htNodes As Hashtable
#End Region

    ''' <summary>
    ''' Builds the HMS schematic of the project. Every subbasin gets a basin node at its centroid
    ''' and a basin link to the node at the lower end of its outlet river; a river that carries
    ''' water from outside its own subbasin (or starts at an inlet) becomes a reach link between
    ''' the nodes at its ends. The nodes at river ends are junctions, or the sink, source,
    ''' reservoir or diversion that the project point there or the network asks for. Rivers get
    ''' ISHEAD (no river above) and ISDONE (made a reach). Returns False with strError blank when
    ''' the user cancels.
    ''' </summary>
    Private Function doSchematic(ByRef strError As String) As Boolean
        Dim cApLayers As ApFramework9.ApLayers
        Dim fcSubbasin As ESRI.ArcGIS.Geodatabase.IFeatureClass, fcCentroid As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeaCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor, pFea As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pSubbasin As ESRI.ArcGIS.Geodatabase.IFeature, pOutlet As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pPolyline As ESRI.ArcGIS.Geometry.IPolyline, pCentroid As ESRI.ArcGIS.Geometry.IPoint
        Dim pLine As ESRI.ArcGIS.Geometry.IPointCollection
        Dim lstSubbasins As New List(Of ESRI.ArcGIS.Geodatabase.IFeature), lstRivers As New List(Of ESRI.ArcGIS.Geodatabase.IFeature)
        Dim htCentroids As New Hashtable, htToNodes As New Hashtable, htRivers As Hashtable
        Dim lOIDs As List(Of Integer)
        Dim strHydroID As String, strDrainID As String, strName As String, nodeType As String
        Dim lHydroID As Integer, lBasinNode As Integer, lJunction As Integer, nLoops As Integer, intType As Integer, lPointID As Integer
        Dim bReach As Boolean
        Dim lCostStart As Long = System.DateTime.Now.Ticks

        m_progMgr = ApConfig.apProgMgr
        m_utilsGen = ApConfig.apUtilsGen
        strError = ""

        Select Case FindLayers(cApLayers)
            Case 1
                Return False
            Case 2
                strError = "The input layers were not found, or the HMSNode and HMSLink layers could not be made."
                Return False
        End Select

        Try
            m_fcPoint = CType(cApLayers.GetApLayerByTagName("ProjectPoint").pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            fcCentroid = CType(cApLayers.GetApLayerByTagName("Centroid").pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            m_fcRiver = CType(cApLayers.GetApLayerByTagName("River").pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            fcSubbasin = CType(cApLayers.GetApLayerByTagName("Subbasin").pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            m_fcLink = CType(cApLayers.GetApLayerByTagName("HMSLink").pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            m_fcNode = CType(cApLayers.GetApLayerByTagName("HMSNode").pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
            strHydroID = cApLayers.GetApLayerByTagName("Subbasin").Fields.GetApFieldByTagName("HYDROID").Name
            strDrainID = cApLayers.GetApLayerByTagName("Centroid").Fields.GetApFieldByTagName("DRAINID").Name
            m_searchTol = m_doc.SearchTolerance

            ' The first centroid of each subbasin, by its DRAINID.
            pFeaCursor = fcCentroid.Search(Nothing, False)
            pFea = pFeaCursor.NextFeature
            While Not pFea Is Nothing
                If Not htCentroids.ContainsKey(GetIntValue(pFea, strDrainID)) Then htCentroids.Add(GetIntValue(pFea, strDrainID), pFea.ShapeCopy)
                pFea = pFeaCursor.NextFeature
            End While
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeaCursor)

            pFeaCursor = m_fcRiver.Search(Nothing, False)
            pFea = pFeaCursor.NextFeature
            While Not pFea Is Nothing
                lstRivers.Add(pFea)
                htToNodes(GetIntValue(pFea, "TO_NODE")) = True
                pFea = pFeaCursor.NextFeature
            End While
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeaCursor)

            pFeaCursor = fcSubbasin.Search(Nothing, False)
            pFea = pFeaCursor.NextFeature
            While Not pFea Is Nothing
                lstSubbasins.Add(pFea)
                pFea = pFeaCursor.NextFeature
            End While
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeaCursor)
            pFeaCursor = Nothing

            ' Every subbasin needs its centroid and a river before anything is written.
            If lstSubbasins.Count = 0 Then
                strError = "The Subbasin layer has no features."
                Return False
            End If
            For Each pSubbasin In lstSubbasins
                lHydroID = GetIntValue(pSubbasin, strHydroID)
                If Not htCentroids.ContainsKey(lHydroID) Then
                    strError = "Subbasin " & lHydroID & " has no centroid (no Centroid with DRAINID=" & lHydroID & ")."
                    Return False
                End If
                If Not lstRivers.Exists(Function(r) GetIntValue(r, "DRAINID") = lHydroID) Then
                    strError = "Subbasin " & lHydroID & " has no river (no River with DRAINID=" & lHydroID & ")."
                    Return False
                End If
            Next

            ' A river is a head when no river ends where it starts.
            For Each pFea In lstRivers
                m_utilsGen.SetValue(pFea, "ISHEAD", IIf(htToNodes.ContainsKey(GetIntValue(pFea, "FROM_NODE")), 0, 1))
                m_utilsGen.SetValue(pFea, "ISDONE", 0)
                pFea.Store()
            Next

            ' A new schematic replaces the one before.
            CType(m_fcNode, ESRI.ArcGIS.Geodatabase.ITable).DeleteSearchedRows(Nothing)
            CType(m_fcLink, ESRI.ArcGIS.Geodatabase.ITable).DeleteSearchedRows(Nothing)
            m_htNodes = New Hashtable
            m_idGen = New ApUniqueIDMgr.ApUIDGen

            For Each pSubbasin In lstSubbasins
                lHydroID = GetIntValue(pSubbasin, strHydroID)
                strName = Trim(CStr(IIf(IsDBNull(m_utilsGen.GetValue(pSubbasin, "NAME")), "", m_utilsGen.GetValue(pSubbasin, "NAME"))))
                If strName = "" Then strName = "W" & lHydroID

                htRivers = New Hashtable
                lOIDs = New List(Of Integer)
                For Each pFea In lstRivers
                    If GetIntValue(pFea, "DRAINID") = lHydroID Then
                        htRivers.Add(pFea.OID, pFea)
                        lOIDs.Add(pFea.OID)
                    End If
                Next
                ApConfigBasic.write2Log("Subbasin " & lHydroID & ": rivers (OID) " & GetOIDs(htRivers), True, lCostStart, True)

                ' The outlet river ends where no other river of the subbasin starts.
                pOutlet = Nothing
                For Each pFea In htRivers.Values
                    If Not lstRivers.Exists(Function(r) lOIDs.Contains(r.OID) AndAlso GetIntValue(r, "FROM_NODE") = GetIntValue(pFea, "TO_NODE")) Then
                        pOutlet = pFea
                        Exit For
                    End If
                Next
                If pOutlet Is Nothing Then
                    strError = "The rivers of subbasin " & lHydroID & " have no outlet."
                    Return False
                End If

                pPolyline = pOutlet.ShapeCopy
                lJunction = GetNode(GetIntValue(pOutlet, "TO_NODE"), pPolyline.ToPoint)
                pCentroid = htCentroids(lHydroID)
                lBasinNode = AddNode(pCentroid, strName, HMSConfig.HMSNodeType.BasinNode, HMSConfig.C_SUBBASIN, lHydroID, GetIntValue(pOutlet, "TO_NODE"))
                pLine = New ESRI.ArcGIS.Geometry.Polyline
                pLine.AddPoint(pCentroid)
                pLine.AddPoint(pPolyline.ToPoint)
                AddLink(pLine, strName, HMSConfig.HMSLinkType.BasinLink, HMSConfig.C_SUBBASIN, lBasinNode, lJunction, lHydroID)

                ' A river fed only by heads of its own subbasin carries the subbasin's own water,
                ' which enters at the outlet junction; any other river is a reach. A head river is
                ' a reach only when it starts at an inlet.
                For Each pFea In htRivers.Values
                    pPolyline = pFea.ShapeCopy
                    If GetIntValue(pFea, "ISHEAD") = 0 Then
                        nLoops = 0
                        bReach = Not IsFromHead(pFea, m_fcRiver, lOIDs, nLoops)
                    Else
                        bReach = False
                        If ProjectPointAt(pPolyline.FromPoint, intType, "", lPointID) AndAlso intType = GeoFunction.Headwater Then
                            bReach = isRelPoint(pPolyline.FromPoint, intType, m_fcRiver, m_searchTol, nodeType)
                        End If
                    End If

                    If bReach Then
                        strName = Trim(CStr(IIf(IsDBNull(m_utilsGen.GetValue(pFea, "NAME")), "", m_utilsGen.GetValue(pFea, "NAME"))))
                        If strName = "" Then strName = "R" & GetIntValue(pFea, "HYDROID")
                        AddLink(pPolyline, strName, HMSConfig.HMSLinkType.ReachLink, "Reach", _
                            GetNode(GetIntValue(pFea, "FROM_NODE"), pPolyline.FromPoint), GetNode(GetIntValue(pFea, "TO_NODE"), pPolyline.ToPoint), GetIntValue(pFea, "HYDROID"))
                        m_utilsGen.SetValue(pFea, "ISDONE", 1)
                        pFea.Store()
                    End If
                Next
            Next

            ApConfigBasic.write2Log("HMS Schematic: " & m_fcNode.FeatureCount(Nothing) & " nodes, " & m_fcLink.FeatureCount(Nothing) & " links.", True, lCostStart, True)
            m_activeview.Refresh()
            Return True
        Catch ex As Exception
            ApConfigBasic.write2Log(Me.GetType.ToString & ", " & ex.ToString, True, -1, True)
            strError = ex.Message
            Return False
        Finally
            If pFeaCursor IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeaCursor)
        End Try
    End Function

    ''' <summary>
    ''' The HMSNode at a river node, made on first use: a project point there gives the node its
    ''' function and name; without one it is a junction, or the sink where no river goes on.
    ''' </summary>
    Private Function GetNode(ByVal lRiverNode As Integer, ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint) As Integer
        Dim intType As Integer, strName As String, lPointID As Integer, nodeType As String

        If m_htNodes.ContainsKey(lRiverNode) Then Return m_htNodes(lRiverNode)

        intType = GeoFunction.Confluence
        strName = ""
        lPointID = HMSConfig.HMSJunctionID
        ProjectPointAt(pPoint, intType, strName, lPointID)

        nodeType = HMSConfig.C_JUNCTION
        If Not isRelPoint(pPoint, intType, m_fcRiver, m_searchTol, nodeType) Then
            If intType = GeoFunction.Confluence Then isRelPoint(pPoint, GeoFunction.ADoutlet, m_fcRiver, m_searchTol, nodeType)
        End If

        m_htNodes.Add(lRiverNode, AddNode(pPoint, strName, HMSConfig.HMSNodeType.JunctionNode, nodeType, lPointID, lRiverNode))
        Return m_htNodes(lRiverNode)
    End Function

    ''' <summary>
    ''' Finds a project point within the search tolerance; gives its function (from TYPE), NAME
    ''' and HYDROID. Returns False, leaving the arguments alone, when there is none.
    ''' </summary>
    Private Function ProjectPointAt(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByRef intType As Integer, ByRef strName As String, ByRef lPointID As Integer) As Boolean
        Dim pSPF As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pFeaCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor, pFea As ESRI.ArcGIS.Geodatabase.IFeature

        pSPF = New ESRI.ArcGIS.Geodatabase.SpatialFilter
        pSPF.Geometry = CType(pPoint, ESRI.ArcGIS.Geometry.ITopologicalOperator).Buffer(m_searchTol)
        pSPF.GeometryField = m_fcPoint.ShapeFieldName
        pSPF.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
        pFeaCursor = m_fcPoint.Search(pSPF, False)
        pFea = pFeaCursor.NextFeature
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeaCursor)
        If pFea Is Nothing Then Return False

        intType = PointFunction(GetIntValue(pFea, "TYPE"))
        If Not IsDBNull(m_utilsGen.GetValue(pFea, "NAME")) Then strName = Trim(CStr(m_utilsGen.GetValue(pFea, "NAME")))
        lPointID = GetIntValue(pFea, "HYDROID")
        Return True
    End Function

    ''' <summary>The network function of a project point of the given TYPE.</summary>
    Private Function PointFunction(ByVal nType As Integer) As GeoFunction
        Select Case nType
            Case HMSConfig.HMSPointType.Outlet
                Return GeoFunction.ADoutlet
            Case HMSConfig.HMSPointType.Source
                Return GeoFunction.Headwater
            Case HMSConfig.HMSPointType.Reservoir
                Return GeoFunction.Retention
            Case HMSConfig.HMSPointType.Diversion
                Return GeoFunction.ADCellCenter
            Case Else
                Return GeoFunction.Confluence
        End Select
    End Function

    ''' <summary>Stores an HMSNode and returns its new HYDROID; a blank name becomes type and ID.</summary>
    Private Function AddNode(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal strName As String, ByVal nRole As HMSConfig.HMSNodeType, ByVal strType As String, ByVal lFeatureID As Integer, ByVal lJunctionID As Integer) As Integer
        Dim pFea As ESRI.ArcGIS.Geodatabase.IFeature, lID As Integer

        lID = m_idGen.GetNextID(CType(m_fcNode, ESRI.ArcGIS.Geodatabase.IDataset).Workspace, "HYDROID", 1)
        If strName = "" Then strName = IIf(strType = HMSConfig.C_JUNCTION, "J", strType) & lID

        pFea = m_fcNode.CreateFeature
        pFea.Shape = pPoint
        m_utilsGen.SetValue(pFea, HMSConfig.FN_HYDROID, lID)
        m_utilsGen.SetValue(pFea, HMSConfig.FN_NAME, strName)
        m_utilsGen.SetValue(pFea, HMSConfig.FN_SCHEMAROLE, CInt(nRole))
        m_utilsGen.SetValue(pFea, HMSConfig.FN_SRCTYPE, strType)
        m_utilsGen.SetValue(pFea, HMSConfig.FN_FEATUREID, lFeatureID)
        m_utilsGen.SetValue(pFea, HMSConfig.FN_JUNCTIONID, lJunctionID)
        m_utilsGen.SetValue(pFea, HMSConfig.FN_PROJECTID, m_HMSConfig.ProjectID)
        pFea.Store()
        Return lID
    End Function

    ''' <summary>Stores an HMSLink from one HMSNode to another and returns its new HYDROID.</summary>
    Private Function AddLink(ByVal pGeometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal strName As String, ByVal nType As HMSConfig.HMSLinkType, ByVal strType As String, ByVal lFromNode As Integer, ByVal lToNode As Integer, ByVal lFeatureID As Integer) As Integer
        Dim pFea As ESRI.ArcGIS.Geodatabase.IFeature, lID As Integer

        lID = m_idGen.GetNextID(CType(m_fcLink, ESRI.ArcGIS.Geodatabase.IDataset).Workspace, "HYDROID", 1)
        pFea = m_fcLink.CreateFeature
        pFea.Shape = pGeometry
        m_utilsGen.SetValue(pFea, HMSConfig.FN_HYDROID, lID)
        m_utilsGen.SetValue(pFea, HMSConfig.FN_NAME, strName)
        m_utilsGen.SetValue(pFea, HMSConfig.FN_LINKTYPE, CInt(nType))
        m_utilsGen.SetValue(pFea, HMSConfig.FN_SRCTYPE, strType)
        m_utilsGen.SetValue(pFea, HMSConfig.FN_FROMNODEID, lFromNode)
        m_utilsGen.SetValue(pFea, HMSConfig.FN_TONODEID, lToNode)
        m_utilsGen.SetValue(pFea, HMSConfig.FN_FEATUREID, lFeatureID)
        m_utilsGen.SetValue(pFea, HMSConfig.FN_PROJECTID, m_HMSConfig.ProjectID)
        pFea.Store()
        Return lID
    End Function

    ''' <summary>An integer field's value, or -1 when it is null or the field is missing.</summary>
    Private Function GetIntValue(ByVal pRow As ESRI.ArcGIS.Geodatabase.IRow, ByVal strField As String) As Integer
        Dim vValue As Object = m_utilsGen.GetValue(pRow, strField)
        If vValue Is Nothing OrElse IsDBNull(vValue) Then Return -1
        Return CInt(vValue)
    End Function

End Class
End Namespace
