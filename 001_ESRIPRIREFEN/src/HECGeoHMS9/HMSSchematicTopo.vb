' Adds an HMS Schematic toolbar command whose click takes the focus map, sets the HMS project ID,
' calls doSchematic and shows either a success message or the returned error text. OnCreate must
' run first because it stores the application hook and builds m_HMSConfig, which OnClick and
' FindLayers both read. The private helpers serve the schematic build: FindLayers resolves the
' source layers and the project-named HMSLink and HMSNode output layers, isRelPoint and isNetPoint
' test whether a point sits on the river network for its node type, IsFromHead walks river reaches
' upstream, and GetOIDs joins feature OIDs into a list.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace HECGeoHMS9
<ComClass(HMSSchematicTopo.ClassId, HMSSchematicTopo.InterfaceId, HMSSchematicTopo.EventsId)> _
Public Class HMSSchematicTopo
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "23AA006E-C5E5-4211-A258-5449D61E9745"
    Public Const InterfaceId As String = "DB8ECDD4-6FE6-4B76-A956-03D81252B0B2"
    Public Const EventsId As String = "799A13EC-B033-43F6-88DA-115448008E13"
#End Region

#Region "Class Data"
    ''' <summary>
    ''' Set once in OnCreate; the document, map and active view fields below are refreshed from it
    ''' on every click so they follow the current focus map.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_HMSConfig As HMSConfig 'Configuration info for HMS Toolbar
    Private m_mousecursor As IMouseCursor
    Private m_HMSFunctions As New HMSFunctions

    ''' <summary>
    ''' Cached help topic; FindLayers turns it into the help URL anchor, so it must be set before
    ''' FindLayers runs.
    ''' </summary>
    Private m_helpTopic As String
    Private m_progMgr As ApFramework9.ApProgWorkMgr
    Private m_utilsGen As ApFramework9.ApUtilsGen
    Private m_strTemp As String
#End Region

    Public Sub New()

    End Sub

    Public Overrides Sub OnClick()
        Dim bSchematic As Boolean, strProjectID As String, strError As String

        ' The configured topic is looked up only while the field is still empty, falling back to
        ' the caption when the configuration returns nothing.
        If m_helpTopic = "" Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "HMSSchematic", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        End If
        m_helpTopic = "HEC HMS Basin Schematic"

        m_doc = m_app.Document
        m_map = m_doc.FocusMap
        m_activeview = m_map

        ' The active project ID is stored per map name; if the configuration returns an empty
        ' string the ID falls back to 999, and a non-numeric value leaves m_HMSConfig.ProjectID as
        ' it was.
        strProjectID = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GenerateProject", "ActiveProjectID", m_map.Name)
        strProjectID = IIf(strProjectID = "", 999, strProjectID)
        If IsNumeric(strProjectID) Then m_HMSConfig.ProjectID = strProjectID

        ' doSchematic reports failure through its ByRef error text; a False result with blank text
        ' is treated as a silent stop and shows no message.
        bSchematic = doSchematic(strError)

        If bSchematic Then
            ApConfigBasic.ShowMsg("HMS Schematic is created.", MsgBoxStyle.OkOnly, "", False, -1)
        Else
            If Trim(strError) <> "" Then
                ApConfigBasic.ShowMsg("HMS Schematic: " + strError, MsgBoxStyle.OkOnly, "", False, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The hook is cast to IApplication, so the command only works when hosted by an application
    ''' object.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)

        'Configuration info for HMS
        m_HMSConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_HMSConfig.ToolsCategory
        m_caption = "HMS Schematic"
        m_message = "HMS Schematic"
        m_name = "HMSSchematic"
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
    End Sub

    ''' <summary>
    ''' Decides whether a point of a given GeoFunction type lies on the river network and sets
    ''' nodeType by ByRef for the HMS node it would become. Rivers are counted inside a buffer of
    ''' searchTol around the point, and endpoint tests in isNetPoint then refine the count.
    ''' </summary>
    Private Function isRelPoint(ByVal pPoint As IPoint, ByVal intType As Integer, ByVal fcRiver As IFeatureClass, ByVal searchTol As Double, ByRef nodeType As String) As Boolean
        Dim bIntersect As Boolean, lCostStart As Long, nCount As Integer
        Dim dt As DateTime
        Dim pGeometry As IGeometry
        Dim pRelOperator As IRelationalOperator
        Dim pSPF As ISpatialFilter, pTOperator As ITopologicalOperator
        dt = System.DateTime.Now
        lCostStart = dt.Ticks
        bIntersect = False

        pTOperator = pPoint
        ' The buffer turns an exact point into a small polygon, so lines that pass within
        ' searchTol of the point still count as touching it.
        pGeometry = pTOperator.Buffer(searchTol)
        pRelOperator = pGeometry
        pSPF = New SpatialFilter
        pSPF.Geometry = pGeometry
        pSPF.GeometryField = fcRiver.ShapeFieldName
        pSPF.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
        nCount = fcRiver.FeatureCount(pSPF)

        bIntersect = False

        Try
            Select Case intType
                Case GeoFunction.ADinlet
                    nodeType = HMSConfig.C_JUNCTION
                    ' Junction-like types need at least two reaches meeting; the endpoint check
                    ' with type 3 then confirms a reach ends there, or starts there without being
                    ' a head reach.
                    bIntersect = nCount >= 2

                    If nCount >= 2 Then
                        bIntersect = isNetPoint(pRelOperator, pSPF, fcRiver, 3)
                    End If
                Case GeoFunction.ADoutlet
                    nodeType = HMSConfig.C_SINK
                    ' An outlet with exactly one touching reach is accepted on the count alone;
                    ' with two or more, some reach must end at the point.
                    bIntersect = nCount >= 1

                    If nCount >= 2 Then
                        bIntersect = isNetPoint(pRelOperator, pSPF, fcRiver, 2)
                    End If
                Case GeoFunction.Confluence 'For Hydrology
                    nodeType = HMSConfig.C_JUNCTION
                    bIntersect = nCount >= 2

                    If nCount >= 2 Then
                        bIntersect = isNetPoint(pRelOperator, pSPF, fcRiver, 3)
                    End If
                Case GeoFunction.Headwater
                    nodeType = HMSConfig.C_SOURCE
                    ' With no touching reach the jump leaves bIntersect False and skips the
                    ' endpoint test; otherwise some reach must start at the point.
                    If nCount < 1 Then GoTo Label_Exit

                    bIntersect = isNetPoint(pRelOperator, pSPF, fcRiver, 1)
                Case GeoFunction.IntermittentStream
                    nodeType = HMSConfig.C_JUNCTION
                    bIntersect = nCount >= 2

                    If nCount >= 2 Then
                        bIntersect = isNetPoint(pRelOperator, pSPF, fcRiver, 3)
                    End If
                Case GeoFunction.OverlandFlow
                    nodeType = HMSConfig.C_JUNCTION
                    bIntersect = nCount >= 2

                    If nCount >= 2 Then
                        bIntersect = isNetPoint(pRelOperator, pSPF, fcRiver, 3)
                    End If
                Case GeoFunction.Retention 'For Hydrology
                    nodeType = HMSConfig.C_RESERVOIR
                    bIntersect = nCount >= 2

                    If nCount >= 2 Then
                        bIntersect = isNetPoint(pRelOperator, pSPF, fcRiver, 3)
                    End If

                ' These Case lines have empty bodies, so only ADCellCenter reaches the diversion
                ' test; the types listed above it return False and leave nodeType as the caller
                ' passed it.
                Case GeoFunction.StreamOnly
                Case GeoFunction.ConcentrationPoint
                Case GeoFunction.ADCsubbasinpoint 'For DA_Concentration_Point
                Case GeoFunction.ADpondcenter
                Case GeoFunction.ADarcadalinecenter
                Case GeoFunction.ADCSHapeCenter 'For IDF zone
                Case GeoFunction.ADCellCenter
                    nodeType = HMSConfig.C_DIVERSION
                    bIntersect = nCount >= 2

                    If nCount >= 2 Then
                        bIntersect = isNetPoint(pRelOperator, pSPF, fcRiver, 3)
                    End If
            End Select
        Catch ex As Exception
            ' Any geometry or query error is reported as not on the network rather than passed up.
            bIntersect = False
        End Try

Label_Exit:
        ' Logged for each call with the point coordinates, the result and the start ticks captured
        ' on entry.
        ApConfigBasic.write2Log("x,y=" & pPoint.X & "," & pPoint.Y & " InNet=" & bIntersect, True, lCostStart, True)
        Return bIntersect
    End Function

    ''' <summary>
    ''' Searches the rivers selected by the buffer filter and checks their endpoints against the
    ''' buffer. chkType 1 needs a from-point inside it, 2 a to-point, and 3 a to-point, or a
    ''' from-point on a reach whose ISHEAD value is 0; any other chkType returns False.
    ''' </summary>
    Private Function isNetPoint(ByRef pSprel As IRelationalOperator, ByRef pSPF As ISpatialFilter, ByRef fcRiver As IFeatureClass, ByVal chkType As Integer) As Boolean
        Dim pFeaCursor As IFeatureCursor, pFea As IFeature
        Dim pPolyline As IPolyline
        Dim pPointF As IPoint, pPointT As IPoint
        Dim nIsHead As Integer

        isNetPoint = True

        Try
            ' The cursor is not recycling, so each returned feature is separate and ShapeCopy
            ' gives a geometry that can be held while the loop moves on.
            pFeaCursor = fcRiver.Search(pSPF, False)
            pFea = pFeaCursor.NextFeature

            If chkType = 3 Then
                isNetPoint = False
                While Not pFea Is Nothing
                    pPolyline = pFea.ShapeCopy
                    pPointF = New ESRI.ArcGIS.Geometry.Point
                    pPointT = New ESRI.ArcGIS.Geometry.Point

                    pPolyline.QueryFromPoint(pPointF)
                    pPolyline.QueryToPoint(pPointT)

                    ' Not disjoint means the endpoint lies inside or on the buffer polygon.
                    If Not pSprel.Disjoint(pPointT) Then
                        isNetPoint = True
                        ' Leaving the Try by GoTo still runs the Finally block, so the cursor is
                        ' released on this early exit too.
                        GoTo Label_Exit
                    Else
                        If Not pSprel.Disjoint(pPointF) Then
                            ' A reach starting at the point counts only when ISHEAD is 0; a head
                            ' reach that merely begins there does not make the point a junction.
                            nIsHead = ApConfig.apUtilsGen.GetValue(pFea, "ISHEAD")
                            If nIsHead = 0 Then
                                isNetPoint = True
                                GoTo Label_Exit
                            End If
                        End If
                    End If
                    pFea = pFeaCursor.NextFeature
                End While
                GoTo Label_Exit
            End If

            isNetPoint = False
            While Not pFea Is Nothing
                pPolyline = pFea.ShapeCopy
                pPointF = New ESRI.ArcGIS.Geometry.Point
                pPointT = New ESRI.ArcGIS.Geometry.Point

                pPolyline.QueryFromPoint(pPointF)
                pPolyline.QueryToPoint(pPointT)

                If chkType = 1 Then
                    ' The empty Then branch means nothing is done while the from-point lies
                    ' outside the buffer.
                    If pSprel.Disjoint(pPointF) Then
                    Else
                        isNetPoint = True
                        Exit While
                    End If
                ElseIf chkType = 2 Then
                    If Not pSprel.Disjoint(pPointT) Then
                        isNetPoint = True
                        Exit While
                    End If
                End If
                pFea = pFeaCursor.NextFeature
            End While

        Catch ex As Exception
            ApConfigBasic.write2Log(Me.GetType.ToString & ", " & ex.ToString, True, -1, True)
            isNetPoint = False
        Finally
            ' The COM cursor is released explicitly instead of waiting for garbage collection, on
            ' success, early exit and error alike.
            If pFeaCursor IsNot Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeaCursor)
            pFeaCursor = Nothing
        End Try

Label_Exit:
        Return isNetPoint
    End Function

    ''' <summary>
    ''' Builds a comma-separated OID list such as "12,15,40" from the hashtable values; the order
    ''' follows the hashtable's enumeration, an empty table gives "", and an error returns whatever
    ''' was joined before it occurred.
    ''' </summary>
    Private Function GetOIDs(ByVal htFeatures As Hashtable) As String
        Dim sOIDs As String = ""
        Dim pFea As IFeature
        Dim lCostStart As Long = System.DateTime.Now.Ticks

        Try
            For Each pFea In htFeatures.Values
                If sOIDs = "" Then
                    sOIDs = pFea.OID
                Else
                    sOIDs = sOIDs + "," & pFea.OID
                End If
            Next
        Catch ex As Exception

        End Try

        Return sOIDs
    End Function

    ''' <summary>
    ''' Resolves the layers the schematic needs through the framework and returns 0 on success, 1 if
    ''' the user cancels and 2 on any error; on success cApLayers holds the resolved layers.
    ''' </summary>
    Private Function FindLayers(ByRef cApLayers As ApFramework9.ApLayers) As Integer
        Dim pApLayer As ApFramework9.ApLayer
        Dim dAPLayers As ApFramework9.dCollection
        Dim apError As ApFramework9.ApError, pApField As ApFramework9.ApField, pApFields As ApFramework9.ApFields

        Try
            FindLayers = 0
            cApLayers = New ApFramework9.ApLayers

            pApLayer = cApLayers.Create("ProjectPoint", True, , , , esriGeometryType.esriGeometryPoint, , , , , , , , , , True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("Centroid", True, , , , esriGeometryType.esriGeometryPoint, , , , , , , , , , True)
            pApFields = pApLayer.Fields
            ' DRAINID must already exist on the centroid layer, whereas ISHEAD and ISDONE on the
            ' river layer are added when missing.
            pApField = pApFields.Create("DRAINID", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("River", True, , , , esriGeometryType.esriGeometryPolyline, , , , , , , , , , True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("ISHEAD", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeSmallInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISDONE", ApFramework9.ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeSmallInteger)
            pApFields.Add(pApField, pApField.TagName)

            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("Subbasin", True, , , , esriGeometryType.esriGeometryPolygon, , , , , , , , , , True)

            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' Output layers are named by project, so ProjectID 999 gives HMSLink999 and
            ' HMSNode999, and other projects keep separate outputs in the same map.
            pApLayer = cApLayers.Create("HMSLink", False, , ApFramework9.ApLayerCreation.apLayerCreate, , esriGeometryType.esriGeometryPolyline, , , "HMSLink" & CStr(m_HMSConfig.ProjectID), , , , , , , True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("HMSNode", False, , ApFramework9.ApLayerCreation.apLayerCreate, , esriGeometryType.esriGeometryPoint, , , "HMSNode" & CStr(m_HMSConfig.ProjectID), , , , , , , True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            dAPLayers = New ApFramework9.dCollection
            dAPLayers.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkCaption))
            ' The help anchor replaces spaces with underscores, so "HEC HMS Basin Schematic"
            ' becomes "HEC_HMS_Basin_Schematic".
            dAPLayers.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), m_progMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpFile))
            dAPLayers.Add("", m_progMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic))
            dAPLayers.Add(0, m_progMgr.GetResString(ApFramework9.ApKeyConstants.apkProgDebug))
            dAPLayers.Add(m_map.Name, m_progMgr.GetResString(ApFramework9.ApKeyConstants.apkMapName))
            dAPLayers.Add(ApConfig.configNodeName, m_progMgr.GetResString(ApFramework9.ApKeyConstants.apkConfigNodeName))

            dAPLayers = m_progMgr.GetApLayersByCollection(cApLayers, dAPLayers)
            ' The returned collection holds the resolved layers under key "0" and, when they are
            ' missing, an error object under key "1".
            cApLayers = dAPLayers.GetValue(CStr(0))

            If cApLayers Is Nothing Then
                apError = dAPLayers.GetValue(CStr(1))
                If Not apError Is Nothing Then
                    If apError.Number = ApFramework9.ApConstants.ApConst_UserCancel Then
                        'User cancel
                        Return 1
                    Else
                        'Error
                        Throw (New System.ApplicationException(apError.Description))
                    End If
                Else
                    ' Throwing inside the Try sends both the framework error and this empty case
                    ' to the Catch, which turns them into result 2.
                    Throw (New System.ApplicationException(""))
                End If
            End If

        Catch ex As Exception
            Return 2

        End Try
    End Function

    ''' <summary>
    ''' Walks upstream from a river reach to decide whether every path above it stays inside lOIDs
    ''' and ends at reaches with a non-zero ISHEAD. nLoops is shared ByRef across the recursion and
    ''' counts every call.
    ''' </summary>
    Private Function IsFromHead(ByVal pFeatureRiver As IFeature, ByVal fcRiver As IFeatureClass, ByVal lOIDs As List(Of Integer), ByRef nLoops As Integer) As Boolean
        Dim pFeaCursor As IFeatureCursor
        Dim nCol As Integer, lOID As Integer
        Dim qF As IQueryFilter, pFea As IFeature
        qF = New QueryFilter

        IsFromHead = True

        Try
            nLoops = nLoops + 1
            ' After 500 calls the function returns its initial True without searching further,
            ' which bounds the recursion on looped or very long networks.
            If nLoops >= 500 Then Exit Function

            nCol = m_utilsGen.GetValue(pFeatureRiver, "FROM_NODE")
            ' Upstream reaches are those whose TO_NODE equals this reach's FROM_NODE; for example,
            ' a reach with FROM_NODE 5 finds every reach with TO_NODE 5.
            qF.WhereClause = "TO_NODE=" & nCol
            pFeaCursor = fcRiver.Search(qF, False)
            pFea = pFeaCursor.NextFeature

            ' A reach with nothing upstream returns False, so a path that ends at a non-head reach
            ' fails the test.
            If pFea Is Nothing Then Return False

            While Not pFea Is Nothing
                lOID = pFea.OID
                ' Any upstream reach outside lOIDs fails the whole test at once; reaches with a
                ' non-zero ISHEAD are accepted without recursion.
                If lOIDs.Contains(lOID) Then
                    If m_utilsGen.GetValue(pFea, "ISHEAD") = 0 Then
                        ' A single False from any branch ends the search, so True requires every
                        ' upstream branch to pass.
                        IsFromHead = IsFromHead(pFea, fcRiver, lOIDs, nLoops)
                        If IsFromHead = False Then GoTo Label_Exit
                    End If
                Else
                    IsFromHead = False
                    GoTo Label_Exit
                End If
                pFea = pFeaCursor.NextFeature
            End While
        Catch ex As Exception
            IsFromHead = False
        Finally
            If Not pFeaCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeaCursor)
                pFeaCursor = Nothing
            End If
        End Try
Label_Exit:
    End Function

End Class
End Namespace
