' An ArcMap command that exports TR-55 travel-time inputs for subbasins and their longest flow
' paths into a new Excel workbook made from a template. OnCreate sets up the command's caption,
' category and help topic. OnClick records the focused map, sets the cursor and calls the wrapper,
' which checks for the framework and the unique-ID extension, gets the Subbasin and
' LongestFlowpath layers through a parameter helper, and passes them to the worker. The worker
' writes each subbasin's fields and its matching flow path's fields into one worksheet column per
' feature, fills the header cells named in configuration, and then runs a macro in the workbook.
' An error number or message of 20000 is treated throughout as a quiet stop that shows no dialog.
Imports System.Xml
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.PRIREFEN.ApHydro
Imports VB = Microsoft.VisualBasic
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Utility
Imports ApFramework9

Namespace HECGeoHMS9
''' <summary>
''' Registered as a COM class under the three GUIDs below so ArcMap can create it as a command.
''' BaseCommand builds the toolbar entry from the m_ fields that OnCreate fills in.
''' </summary>
<ComClass(TR55ExportTt.ClassId, TR55ExportTt.InterfaceId, TR55ExportTt.EventsId)> _
Public Class TR55ExportTt
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "D3030DB7-6FD8-417E-9A22-B32BA775AD8F"
    Public Const InterfaceId As String = "2CF01741-04A1-44B2-BBE2-6502EF01237D"
    Public Const EventsId As String = "2D586A38-9BA2-4447-B0CD-A4232941D24F"
#End Region

    ''' <summary>
    ''' m_app is set once in OnCreate. The document, map and view fields below are set again on
    ''' every click, so they always refer to the map that was in focus at that click.
    ''' </summary>
    Private m_app As IApplication         'Hook Helper (Provides access to ArcMap)
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor

    ''' <summary>
    ''' Shared helper that both gathers the input layers and locates the Excel template.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGen

    Public Overrides Sub OnCreate(ByVal hook As Object)

        'The only action possible with the initial hook is to get the IApplication reference from ArcMap
        m_app = hook

        ' The configuration object supplies the tools category that becomes part of the command's
        ' name.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "TR55 Export to Excel"
        m_message = "TR55 Export to Excel"
        ' The name is the category and the caption joined by an underscore.
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption  'localizable text
        m_helpFile = ApConfig.helpFileName

        If Not apProgMgr Is Nothing Then
            ' A help topic is read from the function's configuration node only when the program
            ' manager is loaded.
            Me.m_helpTopic = apProgMgr.GetFunctionParam(configNodeName, "TR55ExportTt", apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
        End If
        ' An empty topic falls back to the caption. Later, the spaces in the topic become
        ' underscores to form the help anchor.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Reading the document and focus map at click time, not in OnCreate, makes the export
            ' follow whichever map is active when the user clicks.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            TR55ExportTtWp()
        Catch ex As Exception
            ' An exception whose message is exactly "20000" (compared without regard to case)
            ' counts as a quiet cancellation and is dropped. Any other message is shown to the
            ' user.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' A nonzero silent value hides the generic failure message after the worker returns. OnClick
    ''' passes nothing, so that message is shown.
    ''' </summary>
    Private Sub TR55ExportTtWp(Optional ByVal silent As Integer = 0)
        Try
            Dim pLayer As ApLayers
            Dim parCol As dCollection
            ' The whole routine depends on the framework's program manager for configuration and
            ' layer lookup, so it stops here when the manager is not loaded.
            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!", MsgBoxStyle.OkOnly)
                Exit Sub
            End If
            Dim pUidNdxMgr As ApUniqueIDMgrExt.UniqueIDMgr
            Dim pUID As New UID
            ' The unique-ID manager is looked up among the editor extensions by its ProgID. If it
            ' is not found, the routine stops with a message.
            pUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            pUidNdxMgr = ApConfig.Editor.FindExtension(pUID)
            If pUidNdxMgr Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!", MsgBoxStyle.OkOnly)
                Exit Sub
            End If

            ' Each comma-separated string below has one entry per tag, in the same order as the
            ' two tags.
            Dim TagNames As String = "Subbasin,LongestFlowpath"
            Dim paramDefTask As String = "1,1"
            Dim paramCell As String = "0,0"
            Dim paramCountCell As String = "0,0"
            Dim paramCellNDX As String = "4,3"
            Dim paramTaskNDX As String = "1,1"

            Dim Caption As String = ""

            Dim FieldNames As String = "DrainageArea,LongestFlowpath"
            Dim FieldRoles As String = "DrainageArea,LongestFlowpath"
            Dim FieldTypes As String = "DrainageArea,LongestFlowpath"
            ' The ten slots are passed by position, so their order must stay as it is.
            Dim paramElements(9) As Object
            paramElements(0) = TagNames
            paramElements(1) = paramDefTask
            paramElements(2) = paramCell
            paramElements(3) = paramCountCell
            paramElements(4) = paramCellNDX
            paramElements(5) = paramTaskNDX
            paramElements(6) = Caption
            paramElements(7) = FieldNames
            paramElements(8) = FieldRoles
            paramElements(9) = FieldTypes

            Dim stTitle As String = "TR55 Exporting Tt Parameters to Excel"
            Dim stEle As String = apProgMgr.GetElementName(apProgMgr.pMxDoc.FocusMap)

            Dim stMessage As String
            ' The six slots are the dialog title, the help link, an empty slot, "1", the element
            ' name of the focus map and the configuration node name, in that order.
            Dim paramObjects(5) As Object
            paramObjects(0) = stTitle
            ' The help link is the application path, then the help file, then
            ' "::/HEC-GeoHMS4.2.htm#", then the topic with spaces turned into underscores. For
            ' example, a topic of "TR55 Export to Excel" gives the anchor "TR55_Export_to_Excel".
            paramObjects(1) = getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(Me.m_helpTopic), " ", "_")
            paramObjects(2) = ""
            paramObjects(3) = CStr(1)
            paramObjects(4) = stEle
            paramObjects(5) = configNodeName
            Dim collXMLParams As New Collection
            With collXMLParams
                ' Each entry starts with the owning layer tag (Subbasin or LongestFlowpath) and a
                ' field tag. The worker joins the two layers by HYDROID on subbasins and DRAINID
                ' on flow paths.
                .Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
                .Add("Subbasin,BASINLAG, 0, 3, 12, 4, 1, BasinLag, BasinLag, BasinLag")
                .Add("Subbasin,LAGMETHOD, 0, 4, 25, 0, 1, LagMethod, LagMethod, LagMethod")
                .Add("Subbasin,TC, 0, 3, 12, 4, 1, Tc, Tc, Tc")
                .Add("LongestFlowpath,DRAINID, 1, 3, 12, 2, 1, DrainID, DrainID, DrainID")
                .Add("LongestFlowpath,SHSLPFPF, 1, 3, 12, 2, 1, ShSlopeFpf, ShSlopeFpf, ShSlopeFpf")
                .Add("LongestFlowpath,SHLENGTHFT, 1, 3, 12, 2, 1, ShLengthFt, ShLengthFt, ShLengthFt")
                .Add("LongestFlowpath,CONSHSLPFPF, 1, 3, 12, 2, 1, ConShSlopeFpf, ConShSlopeFpf, ConShSlopeFpf")
                .Add("LongestFlowpath,CONSHLENGTHFT, 1, 3, 12, 2, 1, ConShLengthFt, ConShLengthFt, ConShLengthFt")
                .Add("LongestFlowpath,CHSLPFPF, 1, 3, 12, 2, 1, ChSlopeFpf, ChSlopeFpf, ChSlopeFpf")
                .Add("LongestFlowpath,CHLENGTHFT, 1, 3, 12, 2, 1, ChLengthFt, ChLengthFt, ChLengthFt")
            End With

            ' In the returned collection, key "0" holds the chosen layers and key "1" holds an
            ' ApError when no layers came back.
            parCol = m_hmsFunctions.GetApLayersByWrapper(apProgMgr, paramElements, paramObjects, collXMLParams)
            If parCol Is Nothing Then
                stMessage = "Problem with input themes.  Operation cancelled!"
                Dim pError = New ApplicationException(stMessage)
                Throw pError
            Else
                ' When no layers and no error come back, the routine ends without any message.
                pLayer = parCol.GetValue(CStr(0))
                If pLayer Is Nothing Then
                    Dim pError As ApError = parCol.GetValue(CStr(1))
                    If Not pError Is Nothing Then
                        stMessage = "Problem with input themes.  Operation cancelled!"
                        ' Error 20000 means the user cancelled, so the routine returns quietly.
                        ' Any other error number is added to the front of the message and thrown.
                        If pError.Number <> 20000 Then
                            stMessage = pError.toString & " " & stMessage
                            Dim pErr As New ApplicationException(stMessage)
                            Throw pErr
                        Else
                            Exit Sub
                        End If
                    End If
                ElseIf pLayer.Count = 0 Then
                    ' A layer set that comes back empty is treated the same as a failure.
                    stMessage = "Problem with input layers,Operation cancelled!"
                    Dim pError = New ApplicationException(stMessage)
                    Throw pError
                Else
                    ' The worker returns 0 on success. Its exceptions are rethrown and reach the
                    ' Catch below, which shows them with this routine's name as the title.
                    Dim lngResult As Long = TR55ExportTtWk(pLayer, stTitle)
                    If lngResult = 20000 Then
                        Exit Sub
                    Else
                        If silent = 0 Then
                            ' The generic message appears only when the call is not silent and the
                            ' result is neither 0 nor 20000.
                            If lngResult <> 0 Then
                                MsgBox("Error occurred while TR55 flow path segment parameters export!", MsgBoxStyle.Information, stTitle)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "TR55ExportTtWp")
        End Try
    End Sub

    ''' <summary>
    ''' The result starts as 20003 and becomes 0 only after the workbook macro has run. On any
    ''' exception the code goes back to 20003 and the exception is rethrown, so callers see the
    ''' exception rather than the code.
    ''' </summary>
    Public Function TR55ExportTtWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        TR55ExportTtWk = 20003
        Dim TopLayer As ApLayer
        Dim topParamField As ApField
        Dim toLayer As ApLayer
        Dim toParamField As ApField
        Dim DFParams As dCollection
        Dim stFrom As String
        Dim toNDX, toROI, toCOL, fromNDX As Integer
        Dim toLay As IFeatureLayer
        Dim FromLay As IFeatureLayer
        Dim toFeatureClass As IFeatureClass
        Dim fromFeatureClass As IFeatureClass
        Dim fromFeatureCursor As IFeatureCursor
        Dim toFeatureCursor As IFeatureCursor

        Dim pDset As IDataset
        Dim pStepPro As IStepProgressor
        Dim lngCount As Long

        Dim pWSpace As IWorkspace
        Dim pQFilter As IQueryFilter

        Dim toFeatureGeoDataset As IGeoDataset

        Dim pSelection As ISelectionSet
        Dim pFeatureSelection As IFeatureSelection

        Dim pTrackCancel As ITrackCancel
        Dim stError As String
        Dim stFormatNm As String
        Dim pStatusBar As IStatusBar

        Dim idx As Integer
        Dim fromFeature, toFeature As IFeature
        Dim lngFlowLen As Long
        Dim ExcelApplication As Object
        Dim ExcelWorkbook As Object
        Dim ExcelWorksheet As Object
        Dim xlsFileODC As String
        Dim oldFVal As Object
        Dim xlsTemplateFile As String
        Dim TcSheet, xlsfilenameCurr, xlsDir, oMXDPath, pathName As String
        Dim tempPara As String

        Dim IDCell, CountCell As String
        Dim DatabasePathCell As String
        Dim TableNameCell As String
        Dim MXDPathCell As String

        Dim IDCellArr() As String
        Dim CountCellArr() As String
        Dim DatabasePathCellArr() As String, MXDPathCellArr() As String
        Dim TableNameCellArr() As String
        Dim MXDPathArray() As String

        Dim LayerCluster As ApLayers
        ' The edit state is captured before any work, so the Catch block stops only an edit
        ' session that began during the export.
        Dim wasEditing As Boolean = (ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing)

        Try
            'get feature layers
            With apLayers
                ' Layers are found by tag. UpdateFieldsIndex matches each layer's field
                ' definitions against its real feature class before any values are read.
                TopLayer = .GetApLayerByTagName("Subbasin")
                FromLay = TopLayer.pLayer
                fromFeatureClass = FromLay.FeatureClass
                TopLayer.Fields.UpdateFieldsIndex(fromFeatureClass)

                toLayer = .GetApLayerByTagName("LongestFlowpath")
                toLay = toLayer.pLayer
                toFeatureClass = toLay.FeatureClass
                toFeatureGeoDataset = toFeatureClass
                toLayer.Fields.UpdateFieldsIndex(toFeatureClass)
            End With
            topParamField = TopLayer.Fields.GetApFieldByTagName("HYDROID")
            ' The subbasin workspace is both released in Finally and written to the sheet as the
            ' database path.
            pDset = fromFeatureClass
            pWSpace = pDset.Workspace
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "TR55 flow path segment parameters exporting.."
            lngFlowLen = 0
            ' The cancel tracker is checked once per subbasin. When it reports false, the loop
            ' throws the cancellation message.
            pTrackCancel = New CancelTracker
            m_mousecursor.SetCursor(2)


            ' The output folder is the map document's folder with a trailing backslash ensured,
            ' then XLSFiles\. For example, a folder ending in proj becomes proj\XLSFiles\.
            xlsFileODC = apProgMgr.pUtils.GetMxdPath(m_app)
            xlsFileODC = IIf(Right(xlsFileODC, 1) = "\", xlsFileODC, xlsFileODC & "\")
            xlsDir = xlsFileODC & "XLSFiles\"
            ' The folder is created if needed before the workbook is saved into it.
            Call MakeSureDirectoryPathExists(xlsDir)

            ' The worksheet name comes from configuration and defaults to "Tc".
            TcSheet = apProgMgr.GetFunctionParam(configNodeName, "TR55ExportTt", "XLSWorkSheet", "")
            TcSheet = IIf(TcSheet = "", "Tc", TcSheet)

            ' Each cell setting must be a "row,column" pair. Entry 0 is used as the row and entry
            ' 1 as the column in Cells(row, column), so any other form makes the conversions after
            ' the loop throw.
            IDCell = apProgMgr.GetFunctionParam(configNodeName, "TR55ExportTt", "IDCell", "")
            IDCellArr = Split(IDCell, ",")

            CountCell = apProgMgr.GetFunctionParam(configNodeName, "TR55ExportTt", "CountCell", "")
            CountCellArr = Split(CountCell, ",")

            TableNameCell = apProgMgr.GetFunctionParam(configNodeName, "TR55ExportTt", "TableNameCell", "")
            TableNameCellArr = Split(TableNameCell, ",")

            DatabasePathCell = apProgMgr.GetFunctionParam(configNodeName, "TR55ExportTt", "DatabasePathCell", "")
            DatabasePathCellArr = Split(DatabasePathCell, ",")

            MXDPathCell = apProgMgr.GetFunctionParam(configNodeName, "TR55ExportTt", "MXDPathCell", "")
            MXDPathCellArr = Split(MXDPathCell, ",")

            xlsTemplateFile = m_hmsFunctions.GetXLSTemplateLocation()
            ' A unique base name starting with "Tc" is chosen inside the output folder, and ".xls"
            ' is added to it.
            xlsfilenameCurr = m_utilsGen.GetUniqueName("Tc", xlsDir)
            xlsfilenameCurr &= ".xls"

            ' The layer definitions in configuration, not the layers from the dialog, decide which
            ' fields are exported and which cells they go to, through each field's extra
            ' parameters.
            Dim pLayerClusterClusterNode As MSXML2.IXMLDOMNode = apProgMgr.GetFunctionParamNode(configNodeName, "TR55ExportTt", "ApLayers", "")

            If pLayerClusterClusterNode Is Nothing Then
                stError = "No layers defined in the XML for TR55 export function"
                Dim pError = New ApplicationException(stError)
                Throw pError
            Else
                LayerCluster = apProgMgr.GetApLayers(pLayerClusterClusterNode, "TagName")
            End If

            pathName = pDset.Workspace.PathName
            stFormatNm = pDset.Name


            With LayerCluster
                ' Both tagged layers must be defined in configuration. If either is missing, the
                ' export stops before Excel is started.
                Dim lyrSubbasin As ApLayer = .GetApLayerByTagName("Subbasin")
                If lyrSubbasin Is Nothing Then
                    stError = "ApLayer: Subbasin is not found."
                    Dim pError = New ApplicationException(stError)
                    Throw pError
                End If
                Dim lyrLongestFlowpath As ApLayer = .GetApLayerByTagName("LongestFlowpath")
                If lyrLongestFlowpath Is Nothing Then
                    stError = "ApLayer: LongestFlowpath is not found."
                    Dim pError = New ApplicationException(stError)
                    Throw pError
                End If

                ' Excel is started through late-bound COM and made visible, so every call on these
                ' objects is resolved at run time.
                ExcelApplication = CreateObject("Excel.Application")
                ExcelApplication.Visible = True
                ' The template is opened and at once saved under the new name. Later edits go to
                ' the copy, and the macro call below refers to the copy's file name.
                ExcelWorkbook = ExcelApplication.Workbooks.Open(xlsTemplateFile)
                ExcelWorkbook.SaveAs(xlsDir & xlsfilenameCurr)
                ' The worksheet is taken by its configured name, and all cell writes go to it.
                ExcelWorksheet = ExcelWorkbook.Sheets.Item(TcSheet)
                ExcelWorksheet.Activate()
                pStatusBar = m_app.StatusBar
                pFeatureSelection = FromLay
                pSelection = pFeatureSelection.SelectionSet
                lngCount = pSelection.Count
                ' With no selection, every subbasin is exported and counted. Otherwise only the
                ' selected features are exported, and the selection size is the count.
                If lngCount = 0 Then
                    fromFeatureCursor = fromFeatureClass.Search(Nothing, False)
                    lngCount = fromFeatureClass.FeatureCount(Nothing)
                Else
                    pSelection.Search(Nothing, False, fromFeatureCursor)
                End If
                pStepPro = pStatusBar.ProgressBar
                pStepPro.Show()
                ' The progress range, message and step are set only when there is more than one
                ' feature, and the bar is stepped on the same condition.
                If lngCount > 1 Then
                    pStepPro.MaxRange = lngCount
                    pStepPro.MinRange = 0
                    pStepPro.Message = "TR55 flow path parameters exporting for " & lyrSubbasin.Name & " [" & lyrLongestFlowpath.Name & "] ...."
                    pStepPro.StepValue = 1
                    pStepPro.Position = 0
                End If

                pQFilter = New QueryFilter
                fromFeature = fromFeatureCursor.NextFeature
                lngFlowLen = 0
                ' One pass per subbasin. It writes the subbasin fields, then its HydroID, then the
                ' fields of its first matching flow path. Every column is shifted right by the
                ' number of subbasins already written.
                Do While Not fromFeature Is Nothing
                    If Not pTrackCancel.Continue Then
                        stError = "Operation cancelled by the user!"
                        Dim pError = New ApplicationException(stError)
                        Throw pError
                    End If

                    For Each topParamField In lyrSubbasin.Fields
                        ' The field's extra parameters are split on ";" into key=value pairs, and
                        ' R, C and Format are read from them. For example, "R=5;C=3" on the third
                        ' subbasin (offset 2) writes to row 5, column 5.
                        DFParams = topParamField.GetAdditionalParams("", ";", "=", False)

                        Dim stRows As String = DFParams.GetValueString("R")
                        ' When a field has no numeric R, the row left over from the previous field
                        ' is reused. C behaves the same way.
                        If IsNumeric(stRows) Then
                            toNDX = CInt(stRows)
                        End If
                        If lngFlowLen = 0 Then
                            Dim stCellNDX As String = DFParams.GetValueString("C")
                            If IsNumeric(stCellNDX) Then
                                fromNDX = CInt(stCellNDX)
                            End If
                        Else
                            Dim stCN As String = DFParams.GetValueString("C")
                            If IsNumeric(stCN) Then
                                fromNDX = CInt(stCN)
                            End If
                            fromNDX = fromNDX + lngFlowLen
                        End If
                        ' A field that is not found gives -1, and position 0 is never written
                        ' either.
                        idx = fromFeature.Fields.FindField(topParamField.Name)
                        If idx > 0 Then
                            oldFVal = fromFeature.Value(idx)
                            ' Null values are skipped, as is a row or column of zero. Other values
                            ' are written as text formatted with the field's Format string.
                            If Not IsDBNull(oldFVal) AndAlso (Not toNDX = 0 And Not fromNDX = 0) Then
                                stFrom = DFParams.GetValueString("Format")
                                ExcelWorksheet.Cells(toNDX, fromNDX) = Format(oldFVal, stFrom)
                            End If
                        End If
                    Next
                    ' A null HydroID stops the whole export, because every flow path lookup
                    ' depends on it.
                    oldFVal = apProgMgr.pUtils.GetHydroID(fromFeature, "HYDROID")
                    If IsDBNull(oldFVal) Then
                        stError = "Null value found for HydroID field in " & TopLayer.Name & "!"
                        Dim pError = New ApplicationException(stError)
                        Throw pError
                    End If
                    ' The HydroID goes into the IDCell row, in the IDCell column plus the offset,
                    ' formatted as a whole number.
                    toROI = CLng(IDCellArr(0))
                    If lngFlowLen = 0 Then
                        toCOL = CInt(IDCellArr(1))
                    Else
                        toCOL = CInt(IDCellArr(1))
                        toCOL = toCOL + lngFlowLen
                    End If
                    ExcelWorksheet.Cells(toROI, toCOL) = Format(CInt(oldFVal), "0")

                    ' The ID is joined into the filter without quotes. For example, HydroID 42
                    ' gives "DRAINID=42", and only the first matching flow path is used.
                    pQFilter.WhereClause = "DRAINID=" & oldFVal
                    toFeatureCursor = toFeatureClass.Search(pQFilter, False)
                    toFeature = toFeatureCursor.NextFeature
                    ' A subbasin with no matching flow path still gets its own fields and ID
                    ' written, and still takes up a column.
                    If Not toFeature Is Nothing Then
                        For Each toParamField In lyrLongestFlowpath.Fields
                            DFParams = toParamField.GetAdditionalParams("", ";", "=", False)

                            Dim stRows As String = DFParams.GetValueString("R")
                            If IsNumeric(stRows) Then
                                toNDX = CInt(stRows)
                            End If

                            ' Unlike the subbasin loop, a flow path field whose C is not numeric
                            ' is skipped entirely.
                            Dim stCellNDX As String = DFParams.GetValueString("C")
                            If IsNumeric(stCellNDX) Then
                                fromNDX = CInt(stCellNDX)
                                If lngFlowLen <> 0 Then
                                    fromNDX = fromNDX + lngFlowLen
                                End If
                                idx = toFeature.Fields.FindField(toParamField.Name)
                                If idx > 0 Then
                                    oldFVal = toFeature.Value(idx)
                                    If Not IsDBNull(oldFVal) AndAlso (Not toNDX = 0 And Not fromNDX = 0) Then
                                        stFrom = DFParams.GetValueString("Format")
                                        ExcelWorksheet.Cells(toNDX, fromNDX) = Format(oldFVal, stFrom)
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' The flow path cursor is released on every pass, so cursors do not pile up
                    ' across features.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(toFeatureCursor)
                    toFeatureCursor = Nothing
                    ' This counter is the column offset for the next subbasin and, after the loop,
                    ' the number of subbasins written.
                    lngFlowLen += 1
                    If lngCount > 1 Then
                        pStepPro.Step()
                        pStepPro.Message = "TR55 flow path parameters exporting for " & lyrSubbasin.Name & " [" & lyrLongestFlowpath.Name & "]  nCnt=" & lngFlowLen & " ... Hit Esc to Cancel"
                    End If
                    fromFeature = fromFeatureCursor.NextFeature
                Loop

                pStepPro.Hide()
                pStepPro = Nothing

                ' After the loop, the header cells are filled with the subbasin layer name, the
                ' subbasin workspace path and the count of exported subbasins.
                ExcelWorksheet.Cells(CInt(TableNameCellArr(0)), CInt(TableNameCellArr(1))) = TopLayer.Name
                ExcelWorksheet.Cells(CInt(DatabasePathCellArr(0)), CInt(DatabasePathCellArr(1))) = pWSpace.PathName
                ExcelWorksheet.Cells(CInt(CountCellArr(0)), CInt(CountCellArr(1))) = Format(lngFlowLen, "0")


                oMXDPath = apProgMgr.pUtils.GetMxdFullName(m_app)

                ' Only the last part of the map document path after a backslash, the file name, is
                ' written.
                MXDPathArray = Split(oMXDPath, "\")
                ExcelWorksheet.Cells(CInt(MXDPathCellArr(0)), CInt(MXDPathCellArr(1))) = MXDPathArray(UBound(MXDPathArray))

                ' The macro name is qualified by the new workbook's file name. For example, a file
                ' named Tc1.xls gives "Tc1.xls!TR55Copy.TR55Copy".
                tempPara = xlsfilenameCurr & "!TR55Copy.TR55Copy"
                ExcelApplication.Run(tempPara)


                ' Success is recorded before the Excel references are released. Excel itself stays
                ' open and visible for the user.
                TR55ExportTtWk = 0
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ExcelWorksheet)
                ExcelWorksheet = Nothing
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ExcelWorkbook)
                ExcelWorkbook = Nothing
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ExcelApplication)
                ExcelApplication = Nothing
            End With

        Catch e As Exception
            ' An edit session that was not already open when the export began is abandoned and
            ' stopped without saving, so a failed export does not leave a half-done edit session.
            If Not wasEditing AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The failure code is set again before rethrowing, and Finally still runs.
            TR55ExportTtWk = 20003
            Throw e
        Finally
            ' Finally runs on both success and failure. It hides the progress bar and releases the
            ' cursors, dataset and workspace that were acquired.
            If Not pStepPro Is Nothing Then
                pStepPro.Hide()
            End If
            If Not fromFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fromFeatureCursor)
            End If
            If Not toFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(toFeatureCursor)
                toFeatureCursor = Nothing
            End If
            If Not pDset Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDset)
                pDset = Nothing
            End If
            If Not pWSpace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWSpace)
                pWSpace = Nothing
            End If
            ' The view is refreshed at the end whatever the outcome.
            m_activeview.Refresh()
        End Try
    End Function

    ''' <summary>
    ''' Ends every running process named "Excel" and returns how many were ended. A process that
    ''' cannot be ended is passed over without an error.
    ''' </summary>
    Private Function closeExcel() As Short
        closeExcel = 0 'number of process killed.
        Dim pProcessesWithSameName() As Process = System.Diagnostics.Process.GetProcessesByName("Excel")
        For Each App As Process In pProcessesWithSameName
            Try
                App.Kill()
                closeExcel = closeExcel + 1
            Catch ex As Exception
                ' Windows process could not be halted for some reason.
            End Try
        Next
    End Function
End Class
End Namespace
