' Displays a distance–elevation profile of a line in a chart and ties it to the map. setPoints
' receives two index-aligned point collections, one with map coordinates and one with profile
' points (X as distance, Y as elevation), and plots the profile. Moving the pointer over the chart
' reports the coordinates, slope figures and relative position of the vertex or interpolated point
' under it, and with Shift held marks that point on the map. A right click either exports the
' profile to a text file (with Shift) or, after layer and field checks, splits the river feature
' at the chosen map point inside an edit session. init must run first, because every chart handler
' exits while the program manager is unset.
Imports System.Math
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ApFramework9
Imports ApUniqueIDMgr


Namespace HECGeoHMS9
Public Class frmProfileWin

    ''' <summary>
    ''' Program manager supplied by init; the mouse handlers return at once while it is Nothing.
    ''' </summary>
    Private pApProgMgr As ApProgWorkMgr
    Private pApp As IApplication
    Private pMap As IMap
    Private pActiveView As IActiveView
    Private pUtils As ApUtilsGen
    ''' <summary>
    ''' Map-coordinate vertices of the profiled line; index i here matches index i in cPointsZ, so
    ''' one chart hit index works for both collections.
    ''' </summary>
    Private cPoints As IPointCollection
    ''' <summary>
    ''' Profile points: X is distance along the line and Y is the plotted elevation, while Z is read
    ''' for the average slope and for the export.
    ''' </summary>
    Private cPointsZ As IPointCollection
    ''' <summary>
    ''' True between a Shift key-down and key-up on the chart; while it is set, pointer moves place
    ''' the marker on the chart and on the map.
    ''' </summary>
    Private bShiftKeyDown As Boolean = False
    Private pMoveColor As IRgbColor
    Private pSplitColor As IRgbColor
    Private m_hmsConfig As HMSConfig
    Private sMsg As String
    Private m_apLayers As ApLayers
    ''' <summary>
    ''' Search distance from init; the split passes it enlarged by 5 percent.
    ''' </summary>
    Private nSearch As Double
    Private pRivFC As IFeatureClass
    ''' <summary>
    ''' Counts Shift presses; it is only shown in status messages.
    ''' </summary>
    Private nTickCnt As Long
    ''' <summary>
    ''' Average slope computed by setPoints from the first profile point to each later one.
    ''' </summary>
    Private dSlp As Double
    ''' <summary>
    ''' Local slope at the last clicked point; -9999 means none and hides the Slope(p) text.
    ''' </summary>
    Private ddslp As Double
    ''' <summary>
    ''' First and last profile points, used for the r and rz ratios while the pointer moves.
    ''' </summary>
    Private pPointStart As IPoint
    Private pPointEnd As IPoint

    ''' <summary>
    ''' Set by the caller; when False, a right click without Shift refuses to split and lists the
    ''' layers that are not set.
    ''' </summary>
    Public bAllLayersOK As Boolean = False

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Fills the chart with placeholder data until setPoints supplies a real profile.
        loadSampleData()

    End Sub

    Private Sub frmProfileWin_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        pApp = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the same 30 sample points as loadSampleData when the form loads; only the marker
    ''' series is cleared first, and any failure is ignored.
    ''' </summary>
    Private Sub frmProfileWin_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim nCount As Long = DateTime.Now.Ticks
        Dim aSeries1 As Steema.TeeChart.Styles.Series = Points1
        Dim aSeries2 As Steema.TeeChart.Styles.Series = FastLine1
        Dim nValX, nValY As Double
        Dim I As Long
        Dim pPnt As IPoint

        Try
            Points2.Clear()

            cPoints = New Polyline
            cPointsZ = New Polyline

            For I = 1 To 30
                nValX = I
                nValY = 20 - 0.002 * I ^ 0.5
                aSeries1.Add(nValX, nValY)
                aSeries2.Add(nValX, nValY)

                pPnt = New Point
                pPnt.X = nValX
                pPnt.Y = nValY
                cPoints.AddPoint(pPnt)
                cPointsZ.AddPoint(pPnt)
            Next

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Plots 30 sample points with Y = 20 - 0.002 * sqrt(I), so I = 4 gives 19.996. Each point goes
    ''' into both cPoints and cPointsZ so that hit indexes stay aligned.
    ''' </summary>
    Private Sub loadSampleData()
        Dim nCount As Long = DateTime.Now.Ticks
        Dim aSeries1 As Steema.TeeChart.Styles.Series = Points1
        Dim aSeries2 As Steema.TeeChart.Styles.Series = FastLine1
        Dim nValX, nValY As Double
        Dim I As Long
        Dim pPnt As IPoint

        Try
            Points2.Clear()

            cPoints = New Polyline
            cPointsZ = New Polyline

            For I = 1 To 30
                nValX = I
                nValY = 20 - 0.002 * I ^ 0.5
                aSeries1.Add(nValX, nValY)
                aSeries2.Add(nValX, nValY)

                pPnt = New Point
                pPnt.X = nValX
                pPnt.Y = nValY
                cPoints.AddPoint(pPnt)
                cPointsZ.AddPoint(pPnt)
            Next

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Supplies the map used for the unit titles, the graphics and the status messages, so it must
    ''' be called before setPoints and before any chart interaction.
    ''' </summary>
    Public Sub init(ByVal pApProgMgrIn As ApProgWorkMgr, ByVal m_HMSConfigIn As HMSConfig, ByVal nSearchIn As Double)
        Dim nCount As Long = DateTime.Now.Ticks

        pApProgMgr = pApProgMgrIn
        nSearch = nSearchIn

        pApp = pApProgMgr.pApp
        pMap = pApProgMgr.pMap
        ' The map object doubles as the active view that is refreshed after graphics are removed.
        pActiveView = pMap
        ' Marker colour for the selected point; the split colour below marks the chosen split
        ' point.
        pMoveColor = pApProgMgr.pUtils.GetRGBColor(255, 10, 10)
        pSplitColor = pApProgMgr.pUtils.GetRGBColor(20, 10, 255)
    End Sub

    ''' <summary>
    ''' Loads a new profile: both series are cleared and refilled from cPointsZ, then the average
    ''' slope and the end points are computed and the axis titles get map units. Any failure is
    ''' written to the log.
    ''' </summary>
    Public Sub setPoints(ByVal cPointsZIn As IPointCollection, ByVal cPointsIn As IPointCollection, ByVal cApLayers As ApLayers, ByVal pFCRiver As IFeatureClass)
        Dim nCount As Long = DateTime.Now.Ticks

        Try
            Dim aSeries1 As Steema.TeeChart.Styles.Series
            Dim aSeries2 As Steema.TeeChart.Styles.Series
            Dim nValX, nValY As Double

            Dim pPntz As IPoint
            Dim pClone As IClone
            Dim pPnt0 As Point
            Dim I As Integer
            Dim nDim As Integer
            Dim nTickCnta As Integer
            Dim sUnits As String

            ' A new profile has no local slope until a point is clicked.
            ddslp = -9999
            m_apLayers = cApLayers
            pRivFC = pFCRiver
            cPoints = cPointsIn
            cPointsZ = cPointsZIn

            aSeries1 = Points1
            aSeries2 = FastLine1
            aSeries1.Clear()
            aSeries2.Clear()
            nDim = cPointsZ.PointCount
            dSlp = 0
            nTickCnta = 0
            ' For each point after the first, the slope from the first point is (Z0 - Zi) / (Xi -
            ' X0), and spans of zero distance are skipped. With X at 0, 10 and 20 and Z at 100, 99
            ' and 97, the slopes are 0.1 and 0.15.
            For I = 0 To nDim - 1
                pPntz = cPointsZ.Point(I)
                pClone = pPntz
                If I = 0 Then
                    ' The first point is cloned so that later points are compared against a fixed
                    ' copy.
                    pPnt0 = pClone.Clone
                Else
                    nValY = pPntz.X - pPnt0.X
                    nValX = pPnt0.Z - pPntz.Z
                    If nValY <> 0 Then
                        dSlp += nValX / nValY
                        nTickCnta += 1
                    End If
                End If

                aSeries1.Add(pPntz.X, pPntz.Y)
                aSeries2.Add(pPntz.X, pPntz.Y)
            Next
            pPointStart = cPointsZ.Point(0)
            pPointEnd = cPointsZ.Point(nDim - 1)

            ' Averages the slopes counted above, so 0.1 and 0.15 give dSlp = 0.125; with no usable
            ' span dSlp stays 0.
            If nTickCnta > 0 Then
                dSlp /= nTickCnta
            End If

            ' Titles change only while the bottom title is still exactly Distance, so the units
            ' are appended once. If the units cannot be read, the titles stay as they are.
            If TChart1.Axes.Bottom.Title.Text = "Distance" Then
                Try
                    sUnits = ApFunctions.GetMapUnitsName(pMap.MapUnits, False)
                    If sUnits <> "" Then
                        TChart1.Axes.Bottom.Title.Text = "Distance (" & sUnits & ")"
                        TChart1.Axes.Left.Title.Text = "Elevation (" & sUnits & ")"
                        TChart1.Axes.Bottom.Visible = True
                        TChart1.Axes.Left.Visible = True
                    End If
                Catch ex As Exception
                End Try
            End If
            TChart1.Refresh()

        Catch ex As Exception
            ApConfigBasic.write2Log(Me.GetType.ToString & ", " & ex.ToString, False, -1L, True)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Reports what lies under the pointer. A hit on the first series gives a vertex; a hit on the
    ''' second series, the line, interpolates between vertices j and j+1 of both collections by the
    ''' same fraction.
    ''' </summary>
    Private Sub TChart1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TChart1.MouseMove
        Dim dSlp0 As Double
        Dim nCount As Long = DateTime.Now.Ticks
        If pApProgMgr Is Nothing Then Exit Sub
        Try
            Dim i, j, k As Integer
            Dim pPoint As System.Drawing.Point
            Dim pPnt1, pPnt2, pPntZ, pPnt As IPoint
            Dim dTmp As Double
            Dim sText As String
            Dim dScreenX As Double

            dTmp = 0
            pPntZ = Nothing
            pPnt = Nothing
            pPoint = New System.Drawing.Point(e.X, e.Y)

            ' Clicked returns the index of the hit point or segment, or a negative value on a
            ' miss.
            i = TChart1.Series(0).Clicked(pPoint)
            j = TChart1.Series(1).Clicked(pPoint)
            k = TChart1.Series(2).Clicked(pPoint)
            If i >= 0 Or j >= 0 Or k >= 0 Then
                Me.Cursor = Cursors.Cross
            Else
                Me.Cursor = Cursors.Default
            End If

            ' Only the third series was hit, which holds the marked point.
            If i < 0 And j < 0 And k >= 0 Then
                pApProgMgr.SetMsg("Click on the point to remove it. ")
            End If
            If i >= 0 Or j >= 0 Then
                If i >= 0 Then
                    pPntZ = cPoints.Point(i)
                    pPnt = cPointsZ.Point(i)
                ElseIf j < TChart1.Series(1).Count - 1 Then
                    ' Vertices at distance 10 and 20 with the pointer at 12.5 give dTmp = 0.25, so
                    ' both the elevation and the map point are taken 25 percent along their
                    ' segments. A segment with zero distance span leaves both points unset, and
                    ' nothing is reported.
                    dScreenX = TChart1.Series(1).XScreenToValue(e.X)
                    pPnt1 = cPointsZ.Point(j)
                    pPnt2 = cPointsZ.Point(j + 1)
                    If pPnt2.X - pPnt1.X <> 0 Then
                        dTmp = (dScreenX - pPnt1.X) / (pPnt2.X - pPnt1.X)
                        pPnt = New Point
                        pPnt.X = pPnt1.X + (pPnt2.X - pPnt1.X) * dTmp
                        pPnt.Y = pPnt1.Y + (pPnt2.Y - pPnt1.Y) * dTmp
                        pPnt1 = cPoints.Point(j)
                        pPnt2 = cPoints.Point(j + 1)
                        pPntZ = New Point
                        pPntZ.X = pPnt1.X + (pPnt2.X - pPnt1.X) * dTmp
                        pPntZ.Y = pPnt1.Y + (pPnt2.Y - pPnt1.Y) * dTmp
                    End If
                End If

            End If
            ' pPntZ holds the map point and pPnt the profile point, whatever the names suggest.
            If (pPntZ IsNot Nothing) Then
                sText = "x=" & Format(pPntZ.X, "0.0000") & ", y=" & Format(pPntZ.Y, "0.0000")
                sText &= " Distance=" & Format(pPnt.X, "0.00") & " Elevation=" & Format(pPnt.Y, "0.00")
                ' While Shift is held, the marker series is replaced by this single point and an
                ' mvpnt graphic is drawn on the map.
                If bShiftKeyDown Then
                    Points2.Clear()
                    Points2.Add(pPnt.X, pPnt.Y)
                    pApProgMgr.pUtils.AddGraphicPoint(pPntZ, pMap, 8, pMoveColor, 0, "mvpnt", True, 0, True)
                End If
                ' r is the pointer's fraction of the total distance, and rz is its height above
                ' the end over the total drop. Start (0, 100), end (200, 80) and pointer (50, 95)
                ' give r = 0.25 and rz = 0.75. When either span is zero, the raw differences are
                ' shown instead.
                If Not pPointStart Is Nothing And Not pPointEnd Is Nothing Then
                    dSlp0 = pPointStart.Y - pPointEnd.Y
                    dTmp = pPointEnd.X - pPointStart.X
                    If dSlp0 <> 0 And dTmp <> 0 Then
                        dSlp0 = (pPnt.Y - pPointEnd.Y) / dSlp0
                        dTmp = (pPnt.X - pPointStart.X) / dTmp
                    End If
                End If
                sText = sText & " Slope=" & Format(dSlp, "0.000") & IIf(ddslp = -9999, "", ", Slope(p)=" & Format(ddslp, Format("0.000", "")))
                sText &= " ( n=" & cPointsZ.PointCount & ", r=" & Format(dTmp, "0.000") & ", rz=" & Format(dSlp0, "0.000") & ")"
                pApProgMgr.SetMsg(sText)
            End If

        Catch ex As Exception
            pApProgMgr.SetMsg("Chart_MouseMove: " & ex.ToString)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Key code 16 is Shift. The handler detaches itself after the first press, so repeated
    ''' key-down events while Shift is held are ignored; KeyUp reattaches it.
    ''' </summary>
    Private Sub TChart1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TChart1.KeyDown
        If Not bShiftKeyDown Then
            If e.KeyValue = 16 Then
                bShiftKeyDown = True
                nTickCnt += 1
                pApProgMgr.SetMsg("From TChart1_KeyDown: nTickcnt=" & nTickCnt)
                RemoveHandler TChart1.KeyDown, AddressOf TChart1_KeyDown
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releasing Shift re-enables the key-down handler and stops marker placement on pointer moves.
    ''' </summary>
    Private Sub TChart1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TChart1.KeyUp
        If e.KeyValue = 16 Then
            AddHandler TChart1.KeyDown, AddressOf TChart1_KeyDown
            pApProgMgr.SetMsg("From TChart1_KeyUp: nTickcnt=" & nTickCnt)
            bShiftKeyDown = False
        End If
    End Sub

    Private Sub TChart1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TChart1.MouseDown
    End Sub

    ''' <summary>
    ''' Handles a click. A confirmed click on the marker alone removes it. Otherwise the vertex or
    ''' interpolated point is selected, its local slope is computed and it is marked on the map, and
    ''' a right click then exports (with Shift) or splits.
    ''' </summary>
    Private Sub TChart1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TChart1.MouseUp
        Dim res, x, z, k As Integer
        Dim nCount As Long = DateTime.Now.Ticks
        Dim bEditting As Boolean = False
        Dim s As String
        Dim pPntX, pPnt1, pPnt2, pPnt, pPntZ, pPntZ1, pPntZ2 As IPoint
        Dim dDiv, dDrop, dTmp, dTMp1 As Double
        Dim ws As IWorkspace

        If pApProgMgr Is Nothing Then Exit Sub
        Try
            Dim pPoint As System.Drawing.Point
            Dim aPoints As Hashtable
            ' Each click starts without a local slope.
            ddslp = -9999
            dTmp = 0
            pPntZ = Nothing
            pPnt = Nothing
            bEditting = False
            pPoint = New System.Drawing.Point(e.X, e.Y)
            x = TChart1.Series(0).Clicked(pPoint)
            z = TChart1.Series(1).Clicked(pPoint)
            k = TChart1.Series(2).Clicked(pPoint)
            If x < 0 And z < 0 And k >= 0 Then
                res = MsgBox("Remove the selected points ?", MsgBoxStyle.YesNo)
                If res = MsgBoxResult.Yes Then
                    Points2.Clear()
                    pApProgMgr.pUtils.RemoveElementsByName(pMap, "mvpnt")
                    pActiveView.Refresh()
                End If
            End If
            If x >= 0 Or z >= 0 Then
                Points2.Clear()
                If x >= 0 Then
                    pPntZ = cPoints.Point(x)
                    pPnt = cPointsZ.Point(x)
                    Points2.Add(pPnt.X, pPnt.Y)
                    ' The local slope uses the vertex's neighbours: the first vertex pairs with
                    ' the next one, the last with the previous one, and any other with both
                    ' neighbours. Neighbours at (40, 102) and (60, 98) give ddslp = 4 / 20 = 0.2.
                    If x = 0 Then
                        pPntZ1 = cPointsZ.Point(x)
                        pPntZ2 = cPointsZ.Point(x + 1)
                    ElseIf x = cPoints.PointCount - 1 Then
                        pPntZ1 = cPointsZ.Point(x - 1)
                        pPntZ2 = cPointsZ.Point(x)
                    Else
                        pPntZ1 = cPointsZ.Point(x - 1)
                        pPntZ2 = cPointsZ.Point(x + 1)
                    End If
                ElseIf z < TChart1.Series(1).Count - 1 Then
                    dTMp1 = TChart1.Series(1).XScreenToValue(e.X)
                    pPnt1 = cPointsZ.Point(z)
                    pPnt2 = cPointsZ.Point(z + 1)
                    ' On a segment hit, the local slope is the slope of that segment.
                    pPntZ1 = pPnt1
                    pPntZ2 = pPnt2
                    If pPnt2.X - pPnt1.X <> 0 Then
                        dTmp = (dTMp1 - pPnt1.X) / (pPnt2.X - pPnt1.X)
                        pPnt = New Point
                        pPnt.X = pPnt1.X + (pPnt2.X - pPnt1.X) * dTmp
                        pPnt.Y = pPnt1.Y + (pPnt2.Y - pPnt1.Y) * dTmp
                        pPnt1 = cPoints.Point(z)
                        pPnt2 = cPoints.Point(z + 1)
                        pPntZ = New Point
                        pPntZ.X = pPnt1.X + (pPnt2.X - pPnt1.X) * dTmp
                        pPntZ.Y = pPnt1.Y + (pPnt2.Y - pPnt1.Y) * dTmp
                        Points2.Add(pPnt.X, pPnt.Y)
                    End If
                End If
                If Not pPntZ1 Is Nothing And Not pPntZ2 Is Nothing Then
                    dDiv = pPntZ2.X - pPntZ1.X
                    ' Only a positive distance span yields a slope; otherwise ddslp stays -9999.
                    If dDiv > 0 Then
                        dDrop = pPntZ1.Y - pPntZ2.Y
                        ddslp = dDrop / dDiv
                    End If
                End If
            End If

            ' Nothing more happens unless a vertex or a point on a segment with nonzero span was
            ' chosen.
            If Not pPntZ Is Nothing Then
                s = "x=" & Format(pPntZ.X, "0.0000") & ", y=" & Format(pPntZ.Y, "0.0000")
                pApProgMgr.pUtils.AddGraphicPoint(pPntZ, pMap, 8, pMoveColor, 0, "mvpnt", True, 0, True)
                s &= " Distance=" & Format(pPnt.X, "0.00") & " Elevation=" & Format(pPnt.Y, "0.00")
                s = s & " Slope=" & Format(dSlp, "0.000") & IIf(ddslp = -9999, "", ", Slope(p)=" & Format(ddslp, Format("0.000", "")))
                s = s & " ( n=" & cPointsZ.PointCount & ", r=" & Format(dTmp, "0.000") & ")"
                pApProgMgr.SetMsg(s)

                If e.Button = Windows.Forms.MouseButtons.Right AndAlso pMap IsNot Nothing Then
                    Dim keyboardDevice As New Microsoft.VisualBasic.Devices.Keyboard()
                    'remove element
                    If Not bAllLayersOK AndAlso Not keyboardDevice.ShiftKeyDown Then
                        s = "The split function is disabled. " & vbCrLf & _
                        "Please set the following layers and try again: "
                        x = 1
                        For Each aLayer As ApLayer In m_apLayers
                            If (aLayer.pLayer Is Nothing And aLayer.pTable Is Nothing) Then
                                s &= vbCrLf & x & ". " & aLayer.TagName & "[" & aLayer.Name & "]"
                                x += 1
                            End If
                        Next
                        ApConfigBasic.ShowMsg(s, MsgBoxStyle.OkOnly, "Split a river line at the selected location.", False, -1L)
                    Else
                        Dim bFieldsOK As Boolean = True
                        ' The split needs the Line2Profile layer and every field from
                        ' GetRiverFieldsForSplitting with a non-negative index. The message lists
                        ' all required fields, not only the missing ones.
                        If Not keyboardDevice.ShiftKeyDown Then
                            Dim apFields As ApFields = HMSFunctions.GetRiverFieldsForSplitting()
                            Dim apLayerLine As ApLayer = m_apLayers.GetApLayerByTagName("Line2Profile")
                            If apLayerLine Is Nothing OrElse apLayerLine.Fields Is Nothing Then bFieldsOK = False
                            If bFieldsOK Then
                                For Each field As ApField In apFields
                                    Dim apFld As ApField = apLayerLine.Fields.GetApFieldByTagName(field.TagName)
                                    If apFld Is Nothing Then
                                        bFieldsOK = False
                                        Exit For
                                    Else
                                        If apFld.index < 0 Then
                                            bFieldsOK = False
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                            If bFieldsOK = False Then
                                s = "The split function is disabled - required fields not found." & vbCrLf & _
                                "Check the following required fields on " & If(apLayerLine Is Nothing, " the line", apLayerLine.Name) & " layer:"
                                x = 0
                                For Each field As ApField In apFields
                                    x += 1
                                    s &= vbCrLf & x & ". " & field.TagName
                                Next
                                ApConfigBasic.ShowMsg(s, MsgBoxStyle.OkOnly, "Split a river line at the selected location.", False, -1L)
                            End If
                        End If

                        If bFieldsOK Then
                            If keyboardDevice.ShiftKeyDown Then
                                Dim bSaveOK As Boolean = True
                                Dim dlgSaveImage As New SaveFileDialog
                                Dim sFileName As String
                                Dim sLine As String
                                Dim pPntZa As IPoint
                                Dim dLen As Double

                                ' Each row holds the map X and Y, the profile Z and the cumulative
                                ' straight-line distance between map vertices: (0,0), (3,4) and
                                ' (6,8) give lengths 0, 5 and 10.
                                dlgSaveImage.Title = "Select a file to save the profile (X,Y,Z and Length measured from starting point of the line)."
                                dlgSaveImage.Filter = "(*.txt) |*.txt|(*.*) |*.*"
                                If dlgSaveImage.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                                    sFileName = dlgSaveImage.FileName
                                    File.Exists(sFileName)
                                    Dim fs As FileStream
                                    Dim sw As StreamWriter
                                    Try
                                        fs = New FileStream(sFileName, FileMode.Create)
                                        sw = New StreamWriter(fs)
                                        x = 0
                                        dLen = 0
                                        sLine = "X, Y, Z, Length"
                                        sw.WriteLine(sLine)
                                        For x = 0 To cPoints.PointCount - 1
                                            ' A row that fails is skipped, and the next length is
                                            ' measured from the last vertex written.
                                            Try
                                                pPntX = cPoints.Point(x)
                                                pPnt = cPointsZ.Point(x)
                                                If x = 0 Then
                                                    dLen = 0
                                                Else
                                                    dLen += ((pPntX.X - pPntZa.X) * (pPntX.X - pPntZa.X) + (pPntX.Y - pPntZa.Y) * (pPntX.Y - pPntZa.Y)) ^ 0.5
                                                End If
                                                sLine = pPntX.X & ", " & pPntX.Y & ", " & pPnt.Z & ", " & dLen
                                                sw.WriteLine(sLine)
                                                pPntZa = pPntX
                                            Catch ex As Exception
                                            End Try
                                        Next
                                        bSaveOK = True
                                    Catch ex As Exception
                                        ' A stream error is written into the file itself when the
                                        ' writer exists and to the log otherwise, and the prompt
                                        ' to open the file is suppressed.
                                        If sw Is Nothing Then
                                            ApConfigBasic.write2Log(Me.GetType.ToString & ", " & ex.ToString, False, -1L, True)
                                        Else
                                            sw.WriteLine(ex.ToString)
                                        End If
                                        bSaveOK = False
                                    Finally
                                        'Release the file stream objects
                                        If Not sw Is Nothing Then
                                            ' Closing the writer before the stream flushes the
                                            ' buffered rows to the file.
                                            sw.Close()
                                        End If
                                        If Not fs Is Nothing Then
                                            fs.Close()
                                        End If
                                        sw = Nothing
                                        fs = Nothing
                                        GC.Collect()
                                    End Try
                                    If bSaveOK Then
                                        sLine = "Would you like to open the file ? " & vbCrLf & "Profile = " & sFileName
                                        x = ApConfigBasic.ShowMsg(sLine, MsgBoxStyle.YesNo, "Export a line profile.", False, -1L)
                                        If x = MsgBoxResult.Yes Then
                                            ' Opens the saved file in Notepad, with the path
                                            ' quoted so that spaces survive.
                                            sLine = "notepad """ & sFileName & """"
                                            Shell(sLine, AppWinStyle.NormalFocus)
                                        End If
                                    End If
                                End If
                            Else
                                ' The split point is drawn in the split colour as an sppnt
                                ' graphic; declining removes it again.
                                pApProgMgr.pUtils.AddGraphicPoint(pPntZ, pMap, 10, pSplitColor, 2, "sppnt", True, 0, True)
                                res = MsgBox("Split the river at the specified point ? ", MsgBoxStyle.YesNo)
                                If res = MsgBoxResult.No Then
                                    pApProgMgr.pUtils.RemoveElementsByName(pMap, "sppnt")
                                    pActiveView.Refresh()
                                Else
                                    ' The edit session opens on the river feature class's
                                    ' workspace. The Hashtable passes the manager, the map, the
                                    ' layers, the chosen map point and a search distance of
                                    ' nSearch * 1.05 to doRiverSplit, whose result becomes
                                    ' bEditting.
                                    Dim ds As IDataset = pRivFC
                                    ws = ds.Workspace
                                    aPoints = New Hashtable
                                    aPoints.Add(HMSConfig.C_APPROGMGR, pApProgMgr)
                                    aPoints.Add(HMSConfig.C_APPLICATION, pApp)
                                    aPoints.Add(HMSConfig.C_MAP, pMap)
                                    aPoints.Add(HMSConfig.C_MSG, sMsg)
                                    aPoints.Add(HMSConfig.C_NAME, "")
                                    aPoints.Add(pApProgMgr.GetResString(ApKeyConstants.apkApLayers), m_apLayers)
                                    aPoints.Add("ISBATCH", False)
                                    aPoints.Add("USERPNT", pPntZ)
                                    aPoints.Add("SEARCHDIST", nSearch * 1.05)
                                    ApConfig.startEditor(ws, pRivFC)
                                    bEditting = HMSFunctions.doRiverSplit(aPoints)
                                End If
                            End If

                            keyboardDevice = Nothing
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            pApProgMgr.SetMsg("Chart_MouseDown: " & ex.ToString)
            bEditting = False
        Finally
            ' ws is set only on the split path, so the editor is stopped only there. It receives
            ' the split result, or False if any step threw.
            If Not ws Is Nothing Then
                ApConfig.stopEditor(ws, bEditting, sMsg)
            End If
        End Try

    End Sub

    Private Sub TChart1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TChart1.Click

    End Sub

End Class
End Namespace
