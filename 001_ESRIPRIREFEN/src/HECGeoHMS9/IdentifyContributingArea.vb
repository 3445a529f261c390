' An ArcMap tool that reads the flow-accumulation cell value at a clicked point and turns it into
' a contributing drainage area. Selecting the tool (OnClick) checks that the document is saved,
' captures the map's graphics container and runs the preparation routine, which resolves the
' "FlowAccGrid" raster through ApFramework9 into m_apLayers or clears the current tool on failure.
' Each left click then converts the screen position to m_point, replaces the "FlowAccPoint" marker
' and calls the work function, which identifies the raster cell and shows the cell count and area
' in a display-board form. OnClick must run before any click because the clicks depend on
' m_graphCon and m_apLayers. Deactivate closes the form and removes the marker.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Windows.Forms 'Cursors
Imports System.Drawing 'Bitmap
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ApFramework9
Imports ESRI.ArcGIS.Editor

Namespace HECGeoHMS9

'''<summary>
'''IdentifyContributingArea implementation class
'''</summary>
<ComClass(IdentifyContributingArea.ClassId, IdentifyContributingArea.InterfaceId, IdentifyContributingArea.EventsId)> _
Public NotInheritable Class IdentifyContributingArea
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM calls this with the registry key, which goes straight to the MxCommands category
    ''' registration.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        '''<summary>
        '''Required method for ArcGIS Component Category registration -
        '''Place any code required for COM registration.
        '''Add any additional functionality in Register/Unregister functions
        '''in your Extension's Custom Document
        '''</summary>
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Removes the MxCommands category entry under the same key that Reg used.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        '''<summary>
        '''Required method for ArcGIS Component Category unregistration -
        '''Place any code required for COM unregistration.
        '''Add any additional functionality in Register/Unregister functions
        '''in your Extension's Custom Document
        '''</summary>
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region
    ' The application object is used for obtaining the ICommandItem
    ' whose Id is saved in the current document and setting the
    ' current tool.
    Public Const ClassId As String = "B044C6D3-0CE0-434F-A025-D1B4ECFEA7F4"
    ''' <summary>
    ''' These are passed to ComClass together with ClassId, so changing any of them changes the
    ''' tool's COM identity.
    ''' </summary>
    Public Const InterfaceId As String = "C936AD3F-9E16-4529-B043-61972D7DED24"
    Public Const EventsId As String = "1C459EB8-1682-48BC-8C60-A9E88EB3D371"

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_editor As ESRI.ArcGIS.Editor.IEditor
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    ''' <summary>
    ''' Built in OnCreate, where it supplies the category under which the tool is listed.
    ''' </summary>
    Private m_hmsConfig As HMSConfig
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' Captured in OnClick, and used by OnMouseDown and Deactivate to add and delete the named
    ''' marker element.
    ''' </summary>
    Private m_graphCon As IGraphicsContainer
    Private m_dispTrans As IDisplayTransformation
    ''' <summary>
    ''' The clicked location in map units, written by OnMouseDown and read by
    ''' IdentifyContributingAreaWk.
    ''' </summary>
    Private m_point As IPoint
    ''' <summary>
    ''' Filled by IdentifyContributingAreaWp, and stays Nothing if preparation fails.
    ''' </summary>
    Private m_apLayers As ApLayers
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen

    Private m_isInlet As Boolean

    Public Sub New()
    End Sub

#Region "ESRI.ArcGIS.ADF.BaseClasses.BaseTool Overrides"
    ''' <summary>
    ''' The empty Catch lets the tool be created even if a step fails, but every field after the
    ''' failing line keeps its default.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'These are the overrides you should implement as they are called when the control is instantiated:
            m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
            m_hmsConfig = New HMSConfig(m_app, True, "hms")
            m_category = m_hmsConfig.ToolsCategory
            m_caption = "Identify Contributing Area"
            m_message = "Identify the contributing area at a selected cell in square kilometer"
            m_name = m_category & "_" & m_caption
            m_toolTip = m_caption
            m_helpFile = helpFileName
            ' The resource name must match the embedded pin bitmap, or the Bitmap constructor
            ' throws and the cursor and help topic are never set.
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.HECGeoHMS9.pin.bmp"))
            m_cursor = Cursors.Cross

            If Not apProgMgr Is Nothing Then
                ' Reads a help topic from this tool's config node, but only when the framework's
                ' program manager is loaded.
                m_helpTopic = apProgMgr.GetFunctionParam(configNodeName, Name, apProgMgr.GetResString(ApKeyConstants.apkHelpTopic))
            End If
            ' An empty config value falls back to the caption.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

            ' The preparation routine builds the help anchor from this value, turning it into
            ' "Start_New_Project".
            m_helpTopic = "Start New Project"
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Runs when the user selects the tool, and refreshes the document, map and graphics container
    ''' before the layer is prepared.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_graphCon = m_activeview.GraphicsContainer
            ' The message 20000 works as a silent-cancel marker: the integer becomes the text
            ' "20000", and the Catch skips the message box for that text.
            If Not m_utilsGen.IsDocumentSaved(m_app, "", m_caption) Then
                Throw New System.ApplicationException(20000)
            End If
            IdentifyContributingAreaWp(1)

        Catch ex As Exception
            ' Any failure clears the current tool, so ArcMap does not stay on a tool whose layer
            ' was never resolved.
            If Not m_app Is Nothing Then m_app.CurrentTool = Nothing
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            ' Repeats the saved-document check on every click, because the document may have
            ' changed since the tool was selected.
            If Not m_utilsGen.IsDocumentSaved(m_app, "", m_caption) Then
                Throw New System.ApplicationException(20000)
            End If
            If Button = 1 Then
                ' mark the clicked point on the map and report the contributing area there
                With apProgMgr.pUtils
                    Dim aDoc As IMxApplication = m_app
                    Dim aScreenDisplay As IScreenDisplay = aDoc.Display.FocusScreen
                    m_dispTrans = aScreenDisplay.DisplayTransformation
                    ' Converts pixel coordinates on the focus screen into map coordinates, which
                    ' Identify needs.
                    m_point = m_dispTrans.ToMapPoint(X, Y)
                    Dim aColor As IColor = .GetRGBColor(255, 0, 0)
                    Dim aElement As IElement = .CreateMarkerElement2(m_point, aColor, 6, 0)
                    ' Deleting by name before adding keeps at most one "FlowAccPoint" marker on
                    ' the map, and Deactivate removes it by the same name.
                    m_hmsFunctions.DeleteElementsByName(m_graphCon, "FlowAccPoint")
                    m_hmsFunctions.SetElementName(aElement, "FlowAccPoint")
                    m_graphCon.AddElement(aElement, 0)
                    ' Refreshing before the identify makes the red marker appear before the result
                    ' board opens.
                    m_activeview.Refresh()
                    Dim iVal As Long
                    ' The work function reports its own errors, so the return code is only stored
                    ' locally.
                    iVal = IdentifyContributingAreaWk(m_apLayers, "Identify Contributing Area")
                End With
            End If
        Catch ex As Exception
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub

    ' Sub to prepare the flow accumulation layer used by the tool
    Private Sub IdentifyContributingAreaWp(ByVal silent As Integer)
        ' Any failure sets this flag, and the Finally block uses it to decide whether to clear the
        ' current tool.
        Dim hasError As Boolean
        Try

            With apProgMgr
                If apProgMgr Is Nothing Then
                    MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                    Exit Sub
                End If

                ' check ApUniqueIDMgrExt
                Dim pUID As New UID
                ' Looks up the unique-ID extension by its ProgID, and a missing extension only
                ' produces a message while preparation continues.
                pUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
                Dim pUniqueIDMgr As ApUniqueIDMgrExt.UniqueIDMgr = ApConfig.Editor.FindExtension(pUID)
                If pUniqueIDMgr Is Nothing Then
                    MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                End If

                Dim layers As New ApLayers
                ' Declares the single raster layer this tool needs, and IdentifyContributingAreaWk
                ' later fetches it back by the tag "FlowAccGrid".
                Dim layer As ApLayer = layers.Create("FlowAccGrid", True, ApLayerType.apRasterLayer)
                layers.Add(layer, layer.TagName)

                ' prepare apLayers from Collection
                Dim sKey As String
                ' The map element name serves as both source and target key, so layer choices
                ' stored under the HydroConfig node are copied into this tool's node for the same
                ' map.
                sKey = .pUtils.GetMapElementName(m_doc, m_map.Name, m_map)

                HMSFunctions.try2CopyApLayersNode("HydroConfig", configNodeName, layers, sKey, sKey, "TagName", False)
                Dim dc As New dCollection, vReturn As dCollection
                dc.Add(m_caption, .GetResString(ApKeyConstants.apkCaption))
                ' Help link example: application path, help file and "::/HEC-GeoHMS4.2.htm#", with
                ' "Start New Project" becoming the anchor "Start_New_Project".
                dc.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), .GetResString(ApKeyConstants.apkHelpFile))
                dc.Add("", .GetResString(ApKeyConstants.apkHelpTopic))
                dc.Add(.iProgDebug, .GetResString(ApKeyConstants.apkProgDebug))
                dc.Add(m_map.Name, .GetResString(ApKeyConstants.apkMapName))
                dc.Add(configNodeName, .GetResString(ApKeyConstants.apkConfigNodeName))

                ' A returned collection holds the resolved ApLayers at index 0 and, when
                ' resolution fails, an ApError at index 1.
                vReturn = .GetApLayersByCollection(layers, dc)
                If vReturn Is Nothing Then
                    Dim errString As String = "Problem with input themes.  Operation cancelled!"
                    Throw New ApplicationException(errString)
                Else
                    m_apLayers = vReturn.GetValue(0)
                    hasError = False
                    If m_apLayers Is Nothing Then
                        hasError = True
                        Dim layerError As ApError = vReturn.GetValue(1)
                        If Not layerError Is Nothing Then
                            Dim errString As String = "Problem with input themes.  Operation cancelled!"
                            ' Error number 20000 marks a user cancel, so the routine exits without
                            ' a message, but hasError is already True, so Finally still clears the
                            ' tool.
                            If layerError.Number <> 20000 Then
                                errString = layerError.toString & " " & errString
                                Throw New ApplicationException(errString)
                            Else
                                Exit Sub
                            End If
                        End If
                    ElseIf m_apLayers.Count = 0 Then
                        hasError = True
                        Dim errString As String = "Problem with input layers,Operation cancelled!"
                        Throw New ApplicationException(errString)
                    End If
                End If
            End With
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "IdentifyContributingArea")
            hasError = True
        Finally
            If hasError Then
                If Not m_app Is Nothing Then m_app.CurrentTool = Nothing
            End If
        End Try
    End Sub
    ' Function to report the contributing cells and area at the clicked point
    Private Function IdentifyContributingAreaWk(ByVal layers As ApLayers, ByVal title As String) As Long

        Try
            Dim acell As Double
            Dim aArea As Double
            Dim outString As String
            Dim aGridLayer As IRasterLayer
            Dim aGeoDataset As IGeoDataset
            Dim layer As ApLayer
            Dim aPropset As IRasterProps

            layer = layers.GetApLayerByTagName("FlowAccGrid")
            aGridLayer = layer.pLayer
            aGeoDataset = aGridLayer.Raster

            'get current cell x,y
            Dim iden As IIdentify
            iden = aGridLayer
            Dim rast As IArray
            ' Identify returns an array of identify objects, and the first one's MapTip holds the
            ' cell value as text.
            rast = iden.Identify(m_point)
            If Not rast Is Nothing Then
                Dim rastProps As IRasterIdentifyObj = rast.Element(0)
                ' A NoData cell or an empty result leaves acell at 0, so the report shows zero
                ' contributing cells.
                If rastProps.MapTip <> "NoData" Then
                    acell = CDbl(rastProps.MapTip)
                End If
            End If

            aPropset = aGeoDataset
            ' Only the X cell size is used, so the area per cell is computed as a square cell.
            Dim cellsize As Object = aPropset.MeanCellSize.X
            Dim sBar As IStatusBar = m_app.StatusBar
            Dim sref As ISpatialReference = aGeoDataset.SpatialReference
            If TypeOf sref Is IProjectedCoordinateSystem Then
                Dim projs As IProjectedCoordinateSystem
                Dim aunit As ILinearUnit
                projs = sref
                aunit = projs.CoordinateUnit
                ' Worked example: with metre units and 30-unit cells, (1×30)²/1,000,000 = 0.0009
                ' km² per cell, so 1000 cells give 0.9000 km² and, times 0.386102159, 0.3475
                ' square miles.
                aArea = (aunit.MetersPerUnit * cellsize) ^ 2 / 1000000
                outString = "Contributing cells = " & CStr(CLng(acell)) & ", Area = " + Format(acell * aArea, "0.0000") & " square kilometer, Area = " + Format(acell * aArea * 0.386102159, "0.0000") & " square mile."
            Else
                ' A non-projected reference has no linear unit, so only the cell count is
                ' reported.
                outString = "Contributing cells = " & CStr(CLng(acell))
            End If
            ' Closes the board from the previous click so only one result form is open.
            If Not DisplayBoardForm Is Nothing Then
                DisplayBoardForm.Close()
            End If
            DisplayBoardForm = New frmDisplayBoard
            DisplayBoardForm.Text = m_caption
            DisplayBoardForm.Show()
            DisplayBoardForm.lblMessage.Text = outString
            If DisplayBoardForm Is Nothing Then
                Throw New ApplicationException(20000)
            End If
            Return 0
        Catch ex As Exception
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, title)
            End If
            Return 20003
        End Try
    End Function
    ''' <summary>
    ''' Always returns True so ArcMap can switch tools, even when cleanup throws; if OnClick never
    ''' ran, the Nothing graphics container makes the delete fail inside the swallowed Try.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Try
            If Not DisplayBoardForm Is Nothing Then
                DisplayBoardForm.Close()
            End If
            m_hmsFunctions.DeleteElementsByName(m_graphCon, "FlowAccPoint")
            If Not m_activeview Is Nothing Then
                m_activeview.Refresh()
            End If

        Catch ex As Exception
        End Try
        Return True
    End Function

#End Region
End Class

End Namespace
