' An ArcMap tool that shows the elevation profile of river lines picked on the map. OnCreate sets
' the tool's caption, cursor and bitmap and looks up the dockable window that hosts the profile
' form. OnClick checks that the document is saved, binds that form, resolves the DEM tag name and
' verifies the layers. OnMouseUp finds the river under the click, builds an ordered set of lines
' according to the modifier key, drapes them on the DEM raster and passes the resulting points to
' the form. m_apLayers and the two layer flags are shared by VerifyLayers, BasicLayersOK and
' FindLayers, and OnClick must run before OnMouseUp, which reads fields set there.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ApFramework9
Imports ApUniqueIDMgr
Imports ApUniqueIDMgrExt
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices

Namespace HECGeoHMS9
''' <summary>
''' The three constants below give the COM identities of the class, its interface and its events, so
''' the registered command keeps the same identity across builds.
''' </summary>
<ComClass(RiverProfileTool.ClassId, RiverProfileTool.InterfaceId, RiverProfileTool.EventsId)> _
Public Class RiverProfileTool
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

    Public Const ClassId As String = "006A3173-9734-40DA-B446-CA0D5A51963A"
    Public Const InterfaceId As String = "2200286D-D756-49DF-A95A-0AA93AA44299"
    Public Const EventsId As String = "28BD67FC-EE7C-4D01-95FA-C7FDC569FAF4"

    ''' <summary>
    ''' Function name used as the key when reading this tool's ProfileDEM and help topic parameters
    ''' from the configuration.
    ''' </summary>
    Private c_ToolName As String = "RiverProfileTool"
    ''' <summary>
    ''' Tag name of the DEM raster layer, resolved once in OnClick. FindLayers registers the raster
    ''' under this tag and BasicLayersOK and OnMouseUp look it up by the same tag, so all three must
    ''' see the same value.
    ''' </summary>
    Private k_ProfileDEM As String

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_progMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Its own instance serves the first IsDocumentSaved check in OnClick; after that OnClick
    ''' replaces it with the progress manager's utilities.
    ''' </summary>
    Private m_utilsGen As ApUtilsGen = New ApUtilsGenClass
    Private s As String

    ''' <summary>
    ''' Stays Nothing until FindLayers resolves the layer set, and Deactivate clears it again.
    ''' </summary>
    Private m_apLayers As ApLayers
    ''' <summary>
    ''' bELayersOk means the river and DEM layers are bound; bAllLayersOk means every layer also
    ''' passed ApConfig.allLayersOk. VerifyLayers only ever sets them to True.
    ''' </summary>
    Private bELayersOk As Boolean
    Private bAllLayersOk As Boolean

    Dim m_pDockWinMgr As IDockableWindowManager
    Dim m_pDockWin As IDockableWindow
    Dim m_frmProfileWin As frmProfileWin

    ''' <summary>
    ''' Registers the class in the ArcMap commands category so it can be added to toolbars; Unreg
    ''' removes it.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

    Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' The hook is the ArcMap application, which also serves as the dockable window manager. Any
    ''' exception ends setup at the failing step with no message.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            m_app = hook
            m_hmsConfig = New HMSConfig(m_app, True, "hms")
            m_pDockWinMgr = hook
            Dim pUID As UID
            pUID = New UIDClass
            ' Identifies the dockable window whose UserData OnClick casts to frmProfileWin.
            pUID.Value = "{3AEF329C-46F1-4252-B480-98D68B151126}"
            m_pDockWin = m_pDockWinMgr.GetDockableWindow(pUID)

            m_category = m_hmsConfig.ToolsCategory
            m_caption = "River Profile"
            m_message = "Shift+Click to select more than one river, Control+Click to trace downstream for profile."
            m_name = m_category & "_" & m_caption
            m_toolTip = m_caption
            m_helpFile = ApConfig.helpFileName
            m_cursor = Cursors.Cross
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.HECGeoHMS9.RiverProfile.bmp"))

            ' Passing the current visibility leaves the window shown or hidden as it already is.
            m_pDockWin.Show(m_pDockWin.IsVisible)
        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Sub OnClick()
        Dim bSaved As Boolean
        Dim startTicks As Long = DateTime.Now.Ticks()
        Dim sErr As String
        Dim appError As System.ApplicationException
        Try
            m_progMgr = ApConfig.apProgMgr
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            ' An unsaved document throws the message "20000", which the Catch treats as a silent
            ' cancel.
            bSaved = m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False)
            If Not bSaved Then
                sErr = CStr(20000)
                appError = New System.ApplicationException(sErr)
                Throw appError
            End If

            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor
            m_mousecursor.SetCursor(2)

            ' OnMouseUp depends on m_doc, m_progMgr (set first, as Finally reads it) and
            ' m_frmProfileWin, which are set in this method.
            m_utilsGen = m_progMgr.pUtils()

            ' The form is bound and initialised only on the first activation and then reused, so
            ' later changes to the search tolerance do not reach it.
            If m_frmProfileWin Is Nothing Then
                m_frmProfileWin = m_pDockWin.UserData
                m_frmProfileWin.init(m_progMgr, m_hmsConfig, m_doc.SearchTolerance)
            End If
            ' The configured value is read only while the name is still empty, and "HydroDEM" is
            ' the fallback when the configuration gives nothing.
            If k_ProfileDEM = "" Then
                k_ProfileDEM = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, c_ToolName, "ProfileDEM", "")
            End If
            If k_ProfileDEM = "" Then k_ProfileDEM = "HydroDEM"

            ' Both flags are cleared first, because VerifyLayers can only raise them and would
            ' otherwise keep results from an earlier activation.
            bELayersOk = False
            bAllLayersOk = False
            VerifyLayers()
            m_frmProfileWin.bAllLayersOK = bAllLayersOk
            If m_helpTopic = "" Then m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, c_ToolName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            ' FindLayers builds the help link from this value with spaces replaced by underscores,
            ' giving "#River_Profile".
            m_helpTopic = "River Profile"

            ' On the first use the hidden window is opened floating instead of docked.
            If Not m_pDockWin.IsVisible Then
                m_pDockWin.Dock(esriDockFlags.esriDockFloat)
                m_pDockWin.Show(True)
            End If
            Exit Sub
        Catch ex As Exception
            ' StrComp compares the message with the text "20000", so only other errors are shown
            ' and logged.
            If StrComp(ex.Message, 20000, vbTextCompare) <> 0 Then
                MsgBox(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.Information, m_caption)
                ApConfigBasic.write2Log(Me.GetType.ToString & ", " & ex.ToString, True, startTicks, True)
            End If
        Finally
            If m_progMgr.iProgDebug <> 0 Then
                ApConfigBasic.write2Log(Me.GetType.ToString & " completed.", True, startTicks, True)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Clearing the layer set makes the next OnClick resolve the layers again from the current map.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Dim startTicks As Long = DateTime.Now.Ticks()
        m_apLayers = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Returns 0 when the layers are usable or were resolved, 1 when FindLayers reports error
    ''' 20000, and 2 on any failure. It tries the cached set with allLayersOk first, rebuilds it
    ''' through FindLayers when it is missing or the river/DEM pair is unbound, and records partial
    ''' success in bELayersOk.
    ''' </summary>
    Private Function VerifyLayers() As Integer
        Dim sMsg As String
        Dim bGood As Boolean
        Dim startTicks As Long = DateTime.Now.Ticks()
        Dim iReturn As Integer

        bGood = True
        Try
            ' If allLayersOk throws on a missing set, the Catch turns that into return code 2.
            bGood = ApConfig.allLayersOk(m_apLayers, s)
            If bGood Then
                bELayersOk = True
                bAllLayersOk = True
                Exit Function
            End If

            If bGood = False Then
                ' A nonzero result from FindLayers is returned unchanged and both flags stay
                ' False.
                If m_apLayers Is Nothing Then
                    iReturn = FindLayers(m_apLayers)
                    If iReturn = 0 Then
                        bGood = ApConfig.allLayersOk(m_apLayers, s)
                        If bGood Then
                            bELayersOk = True
                            bAllLayersOk = True
                        Else
                            bELayersOk = BasicLayersOK(m_apLayers)
                        End If
                    End If
                Else
                    ' With an existing set, only the two required layers are checked before paying
                    ' for a rebuild.
                    bGood = BasicLayersOK(m_apLayers)
                    If bGood = False Then
                        iReturn = FindLayers(m_apLayers)
                        If iReturn = 0 Then
                            bGood = ApConfig.allLayersOk(m_apLayers, s)
                            If bGood Then
                                bELayersOk = True
                                bAllLayersOk = True
                            Else
                                bELayersOk = BasicLayersOK(m_apLayers)
                            End If
                        End If
                    Else
                        ' River and DEM are bound, so profiling can go ahead even though
                        ' bAllLayersOk stays False.
                        bELayersOk = True
                        iReturn = 0
                    End If

                End If
            End If
        Catch ex As Exception
            ' Code 2 makes OnMouseUp show the "not properly setup" message.
            bGood = False
            iReturn = 2
            ApConfigBasic.write2Log(Me.GetType.ToString & ", " & ex.ToString, True, startTicks, True)
        End Try
        Return iReturn
    End Function
    ''' <summary>
    ''' True only when both the "Line2Profile" tag and the k_ProfileDEM tag exist with a bound
    ''' pLayer; the optional layers are not checked, and any exception yields False.
    ''' </summary>
    Private Function BasicLayersOK(ByVal pApLayers As ApLayers) As Boolean
        Dim sMsg As String
        Dim bGood As Boolean
        Dim i As Integer
        Dim apLayer As ApLayer
        Dim layer As ILayer
        Dim iCount As Integer

        bGood = True
        Try
            apLayer = pApLayers.GetApLayerByTagName("Line2Profile")
            If Not apLayer Is Nothing Then
                If apLayer.pLayer Is Nothing Then bGood = False
            Else
                bGood = False
            End If

            If bGood Then
                apLayer = pApLayers.GetApLayerByTagName(k_ProfileDEM)
                If Not apLayer Is Nothing Then
                    If apLayer.pLayer Is Nothing Then bGood = False
                Else
                    bGood = False
                End If
            End If

        Catch ex As Exception
            bGood = False
        End Try
        Return bGood
    End Function
    ''' <summary>
    ''' The ByRef parameter shadows the field of the same name, and VerifyLayers passes that field,
    ''' so the resolved set replaces it. The method declares a required polyline river layer and the
    ''' DEM raster, plus optional flow direction, flow accumulation, stream link, project point and
    ''' subbasin layers, then asks the progress manager to bind them against the focus map.
    ''' </summary>
    Private Function FindLayers(ByRef m_apLayers As ApLayers, Optional ByVal verbose As Integer = 1) As Integer
        Dim gvc As Integer = IIf(m_progMgr.iProgDebug = 0, 0, 1)
        Dim iReturn As Integer = 0
        Dim m_Errors As ApError
        Dim apLayer As ApLayer
        Dim apFields As ApFields
        Dim apField As ApField
        Dim dControl As dCollection, m_Errors_2tag As dCollection

        Try
            m_apLayers = New ApLayers
            apLayer = m_apLayers.Create("Line2Profile", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "Line2Profile", "River (Line) Layer:")
            apFields = HMSFunctions.GetRiverFieldsForSplitting()
            For Each apField In apFields
                ' Sets the requirement level of every river field to 2, overriding the value that
                ' GetRiverFieldsForSplitting supplied.
                apField.MustExist = 2
            Next
            apLayer.Fields = apFields
            m_apLayers.Add(apLayer, apLayer.TagName)

            apLayer = m_apLayers.Create(k_ProfileDEM, True, ApLayerType.apRasterLayer)
            m_apLayers.Add(apLayer, apLayer.TagName)

            apLayer = m_apLayers.Create("FlowDirGrid", True, ApLayerType.apRasterLayer)
            ' AllowNull lets resolution succeed when this layer is absent; the same holds for the
            ' other optional layers below.
            apLayer.AllowNull = True
            m_apLayers.Add(apLayer, apLayer.TagName)

            apLayer = m_apLayers.Create("FlowAccGrid", True, ApLayerType.apRasterLayer)
            apLayer.AllowNull = True
            m_apLayers.Add(apLayer, apLayer.TagName)

            apLayer = m_apLayers.Create("StreamLink", True, ApLayerType.apRasterLayer)
            apLayer.AllowNull = True
            m_apLayers.Add(apLayer, apLayer.TagName)

            apLayer = m_apLayers.Create("ProjectPoint", True, ApLayerType.apFeatureLayer)
            apLayer.AllowNull = True
            m_apLayers.Add(apLayer, apLayer.TagName)

            apLayer = m_apLayers.Create("Subbasin", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon)
            apLayer.AllowNull = True
            m_apLayers.Add(apLayer, apLayer.TagName)

            apFields = New ApFields
            apField = apFields.Create("HIDORG", ApFieldMustExist.apFieldCreateIfMissing, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, "HIDORG", "HIDORG", 8, 0, "HIDORG", 1)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("HIDNEW", ApFieldMustExist.apFieldCreateIfMissing, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, "HIDNEW", "HIDNEW", 8, 0, "HIDNEW", 1)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("STATUS", ApFieldMustExist.apFieldCreateIfMissing, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, "STATUS", "STATUS", 4, 0, "STATUS", 1)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("DATETIME", ApFieldMustExist.apFieldCreateIfMissing, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, "DATETIME", "DATETIME", 24, 0, "DATETIME", 1)
            apFields.Add(apField, apField.TagName)

            ' The control collection passes caption, help link, verbosity, map name and
            ' configuration node to GetApLayersByCollection, each keyed by a resource string.
            dControl = New dCollection
            dControl.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apkCaption))

            ' Built from the application path, help file, page anchor and topic; a topic of "River
            ' Profile" ends the link in "#River_Profile".
            dControl.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), m_progMgr.GetResString(ApKeyConstants.apkHelpFile))
            dControl.Add("", m_progMgr.GetResString(ApKeyConstants.apkHelpTopic))
            dControl.Add(verbose, m_progMgr.GetResString(ApKeyConstants.apkProgDebug))

            dControl.Add(m_map.Name, m_progMgr.GetResString(ApKeyConstants.apkMapName))
            dControl.Add(ApConfig.configNodeName, m_progMgr.GetResString(ApKeyConstants.apkConfigNodeName))
            ' Item 0 of the result is the bound layer set, or Nothing on failure, in which case
            ' item 1 holds the ApError.
            m_Errors_2tag = m_progMgr.GetApLayersByCollection(m_apLayers, dControl)

            m_apLayers = m_Errors_2tag.GetValue(0)
            If m_apLayers Is Nothing Then
                m_Errors = m_Errors_2tag.GetValue(1)
                If Not m_Errors Is Nothing Then
                    ' Error 20000 maps to return code 1, which OnMouseUp turns into a silent
                    ' cancel; any other error is rethrown and becomes code 2.
                    If m_Errors.Number = 20000 Then
                        iReturn = 1
                    Else
                        Throw New System.ApplicationException(m_Errors.Description)
                    End If
                Else
                    Throw New System.ApplicationException("")
                End If
            End If
        Catch ex As Exception
            ' Any exception, including a missing error object, yields 2 and may leave the set
            ' unbound or Nothing.
            iReturn = 2
        End Try

        Return iReturn
    End Function

    ''' <summary>
    ''' Shift is the ArcObjects key mask: 1 (Shift) adds the clicked river to the selection and
    ''' profiles the whole selection in downstream order, 2 (Ctrl) traces downstream from the
    ''' clicked river, and any other value, such as 3 for both keys, profiles only the clicked
    ''' river.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim appError As System.ApplicationException = Nothing
        Dim startTicks As Long = DateTime.Now.Ticks()
        Dim featureCursor As IFeatureCursor = Nothing
        Dim selectFeatures As IFeatureSelection = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim bGood As Boolean
        Dim bSaved As Boolean
        Dim sErr As String
        Dim zFactor As Double = -1
        Try

            Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pMouseCursor.SetCursor(2)

            bGood = False
            bSaved = m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False)
            If Not bSaved Then
                sErr = CStr(20000)
                appError = New System.ApplicationException(sErr)
                Throw appError
            End If
            Dim searchTol As Double = m_doc.SearchTolerance
            ' Layers are verified again only while the river/DEM pair is unresolved, so a usable
            ' set costs nothing on later clicks.
            If bELayersOk = False Then
                Dim returnVal As Integer = VerifyLayers()
                If returnVal = 2 Then
                    ApConfigBasic.ShowMsg("Layers (River, DEM) needed for river profiling are not properly setup.", MsgBoxStyle.OkOnly, "", False, -1)
                    Exit Sub
                ElseIf returnVal = 1 Then
                    sErr = CStr(20000)
                    appError = New System.ApplicationException(sErr)
                    Throw appError
                End If
            End If

            Dim apLayerRiver As ApLayer
            Dim apLayerDEM As ApLayer
            apLayerRiver = m_apLayers.GetApLayerByTagName("Line2Profile")
            apLayerDEM = m_apLayers.GetApLayerByTagName(k_ProfileDEM)

            Dim pMxApp As IMxApplication
            Dim featurelayer As IFeatureLayer = apLayerRiver.pLayer
            Dim featureClass As IFeatureClass = featurelayer.FeatureClass
            Dim rasterLayer As IRasterLayer = apLayerDEM.pLayer
            Dim raster As IRaster = rasterLayer.Raster

            pMxApp = m_app
            Dim screenDisplay As IScreenDisplay = pMxApp.Display.FocusScreen
            Dim displayTransformation As IDisplayTransformation = screenDisplay.DisplayTransformation
            ' The click is converted from screen pixels to map coordinates and buffered by the
            ' document search tolerance, so any river within that distance counts as hit; only the
            ' first feature the cursor returns is used.
            Dim mapPoint As IPoint = displayTransformation.ToMapPoint(X, Y)
            Dim pTopoOperator As ITopologicalOperator = mapPoint
            Dim searchPolygon As IGeometry = pTopoOperator.Buffer(searchTol)

            Dim spaFilter As SpatialFilter = New SpatialFilter
            spaFilter.Geometry = searchPolygon
            spaFilter.GeometryField = featureClass.ShapeFieldName
            spaFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects

            ' A non-recycling cursor keeps each returned feature valid after NextFeature moves on,
            ' which the hashtables below rely on.
            featureCursor = featureClass.Search(spaFilter, False)
            Dim feature As IFeature = featureCursor.NextFeature
            ' When no river is hit, the selection and the form stay as they were, and only the
            ' refresh and window check run.
            If Not feature Is Nothing Then
                selectFeatures = featurelayer
                Dim h_IDFeatures As New Hashtable
                Dim h_LastIDs As New Hashtable
                Dim h_downIDFeatures As New Hashtable
                Dim h_Lines As New Hashtable
                Dim h_riverOrders As New Hashtable
                Dim i As Integer
                Dim n As Integer
                Dim entry As DictionaryEntry

                If Shift = 1 Or Shift = 2 Then
                    selectFeatures.Add(feature)
                    If Shift = 1 Then

                        ' Every selected feature is keyed by OID, with -1 in h_LastIDs as its
                        ' not-yet-ordered marker, so a duplicate OID is never added twice.
                        Dim selections As ISelectionSet = selectFeatures.SelectionSet
                        Dim pCursor As ICursor
                        Dim feature2 As IFeature
                        selections.Search(Nothing, False, pCursor)
                        pFeatureCursor = pCursor
                        feature2 = pFeatureCursor.NextFeature
                        While (Not feature2 Is Nothing)
                            If h_downIDFeatures.ContainsKey(feature2.OID) = False Then
                                h_downIDFeatures.Add(feature2.OID, feature2)
                                h_LastIDs.Add(feature2.OID, -1)
                            End If
                            feature2 = pFeatureCursor.NextFeature
                        End While
                        ' Orders the selected rivers through the NEXTDOWNID and HYDROID fields,
                        ' writing each feature's position into h_LastIDs and the highest position
                        ' into n.
                        bGood = ApFunctions.getRiverOrdersViaNextDownID(h_downIDFeatures, h_LastIDs, "NEXTDOWNID", "HYDROID", 50, n)
                        If bGood Then
                            Try
                                ' Lines are keyed by position, so two rivers that share a position
                                ' (for example two branches both at 1) make Hashtable.Add throw,
                                ' and that reaches the message below.
                                For i = 0 To n
                                    For Each entry In h_LastIDs
                                        If CInt(entry.Value) = i Then
                                            feature = h_downIDFeatures.Item(entry.Key)
                                            h_IDFeatures.Add(feature.OID, feature)
                                            h_Lines.Add(i, feature.Shape)
                                        End If
                                    Next
                                Next

                            Catch exr As Exception
                                ApConfigBasic.ShowMsg("Make sure the selected rivers are connected and without branches.", MsgBoxStyle.Information, "River Profiling Tool", False, -1)
                                ' "HANDLEDERR" tells the outer Catch that the user has already
                                ' been told, so nothing more is shown or logged.
                                appError = New System.ApplicationException("HANDLEDERR")
                                Throw appError
                            End Try
                        Else
                            ' If ordering fails, h_Lines stays empty, so no profile points are
                            ' produced for this click.
                            h_IDFeatures = h_downIDFeatures
                        End If
                    Else
                        ' The clicked river is stored at index 0, and the trace appends the
                        ' downstream rivers it finds to both tables.
                        Dim iID As Integer = 0
                        h_IDFeatures.Add(iID, feature)
                        h_Lines.Add(iID, feature.Shape)

                        bGood = HMSFunctions.TracingViaNextDownID(m_progMgr, feature, h_IDFeatures, h_Lines, featureClass, iID, "NEXTDOWNID", "HYDROID", True, False)

                        ' The layer selection is replaced by the traced rivers, so the map
                        ' highlights exactly what is profiled.
                        selectFeatures.Clear()
                        For Each entry In h_IDFeatures
                            feature = entry.Value
                            selectFeatures.Add(feature)
                        Next entry
                    End If
                Else
                    ' A plain click replaces the selection with the clicked river and profiles its
                    ' single line at index 0.
                    h_IDFeatures.Add(feature.OID, feature)
                    Dim pline As IPolyline = feature.Shape
                    h_Lines.Add(0, pline)
                    selectFeatures.Clear()
                    selectFeatures.Add(feature)
                End If

                h_riverOrders = New Hashtable
                Dim incPoint As IPointCollection = Nothing
                Dim provenPolyline As IPointCollection = Nothing
                ' Drapes each indexed line on the DEM raster into h_riverOrders, then combines
                ' them into the point collection provenPolyline and incPoint for the form.
                bGood = HMSFunctions.Get3DPolylinesIndex(h_Lines, h_riverOrders, m_progMgr, rasterLayer, zFactor)
                If bGood Then
                    HMSFunctions.GetLengthPointsIndex(h_riverOrders, provenPolyline, incPoint)
                End If

                ' The form is updated only when points were produced; otherwise the previous
                ' profile stays on screen.
                If Not provenPolyline Is Nothing Then
                    If provenPolyline.PointCount > 0 Then
                        Me.m_frmProfileWin.setPoints(provenPolyline, incPoint, m_apLayers, featureClass)
                    End If
                End If
            End If
            ' The refresh redraws the map so the changed selection shows.
            m_activeview.Refresh()

            If Not m_pDockWin.IsVisible Then
                m_pDockWin.Show(True)
            End If
            Exit Sub
        Catch ex As Exception
            Dim bCancel As Boolean = False
            ' A "20000" message (unsaved document or unresolved layers) and the "HANDLEDERR"
            ' marker both end the click with no further message.
            If StrComp(ex.Message, 20000, vbTextCompare) = 0 Then
                bCancel = True
            End If
            If Not appError Is Nothing Then
                If appError.Message = "HANDLEDERR" Then bCancel = True
            End If
            If Not bCancel Then
                ApConfigBasic.ShowMsg(ex.Message, MsgBoxStyle.Information, m_caption, False, -1)
                ApConfigBasic.write2Log(Me.GetType.ToString & ", " & ex.ToString, True, startTicks, True)
            End If
        Finally
            ' Releases the COM references this call obtained, whether it ended normally or through
            ' an exception.
            If Not selectFeatures Is Nothing Then Marshal.ReleaseComObject(selectFeatures)
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not featureCursor Is Nothing Then
                Marshal.ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If
        End Try

    End Sub

End Class
End Namespace
