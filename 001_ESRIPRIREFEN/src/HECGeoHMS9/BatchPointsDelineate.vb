' Adds an ArcMap command that delineates subbasins at the selected batch points in one run. A
' click resolves the required grids and layers through the ApFramework9 program manager and passes
' them to BatchPointDelineationWk. That method walks the chosen batch point features, calls
' HMSFunctions.doRiverSplit once for each point whose BATCHDONE is 0, and writes the outcome back
' into BATCHDONE. OnClick must run before the worker, because it sets the document, map, active
' view and mouse cursor fields that the worker reads. Edits are saved after every point, so a
' failure or cancel part way through keeps the points already finished.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog

Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster

Imports System.IO
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.HECGeoHMS9



Namespace HECGeoHMS9

''' <summary>
''' Command registered for COM under the three GUID constants below; ArcMap passes its application
''' object to OnCreate, and each click runs the whole batch through OnClick.
''' </summary>
<ComClass(BatchPointsDelineate.ClassId, BatchPointsDelineate.InterfaceId, BatchPointsDelineate.EventsId)> _
Public Class BatchPointsDelineate
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "Class Constants & Variables"
    Public Const ClassId As String = "77F98018-E230-4A26-ABEF-C75E55FE5812"
    Public Const InterfaceId As String = "C83D1933-9F1A-4FD6-85A7-2F957951F9D0"
    Public Const EventsId As String = "A319F516-27CC-4943-BC53-50C76A05DEA6"
    ''' <summary>
    ''' Set once in OnCreate from the hook; every later call reaches the document and status bar
    ''' through it.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' m_doc, m_map and m_activeview are refreshed on each click, so the worker always uses the map
    ''' that has focus at that moment.
    ''' </summary>
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_hmsConfig As HMSConfig
    ''' <summary>
    ''' Created in OnClick; BatchPointDelineationWk calls SetCursor on it, so the worker cannot run
    ''' before a click has set it.
    ''' </summary>
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        ' The configuration object supplies the toolbar category here and is later handed to
        ' doRiverSplit in each point's argument table.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        ' Set the properties of the Command 
        MyBase.m_bitmap = Nothing
        MyBase.m_category = m_hmsConfig.ToolsCategory
        MyBase.m_caption = "Delineate Batch Points"
        MyBase.m_message = "Delineate Batch Points"
        ' The command name joins category and caption with an underscore, e.g. a category of "HMS"
        ' gives "HMS_Delineate Batch Points".
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption

        MyBase.m_helpFile = ApConfig.helpFileName
        If Not ApConfig.apProgMgr Is Nothing Then
            ' The help topic is looked up only when the framework's program manager is loaded.
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DelineateBatchPoints", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
        End If

        m_helpTopic = IIf(m_helpTopic = "", MyBase.m_caption, m_helpTopic)
        m_helpTopic = "Batch Subbasin Delineation"
    End Sub
    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor

            ' Cursor id 2 is also set again inside the worker before long steps.
            m_mousecursor.SetCursor(2)
            ' The argument 0 means not silent, so the worker's summary or error box is shown.
            Call BatchPointDelineationWp(0)
        Catch ex As Exception
            ' A message that equals the text 20000, compared without case, is treated as a cancel
            ' and shown to no one; any other message is displayed.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, vbInformation, m_caption)
            End If
        Finally
        End Try

    End Sub
    Private Sub BatchPointDelineationWp(ByVal silent As Integer)
        'Goal : Delineate user selected pour points
        'One field
        '  SNAPON:Indicator:1=snap on grid water poly boundary
        '  BATCHDONE:Indicator:1=batch point has been processed successfully
        'Process batch points delineation
        'return text satusReturn
        '--1 : Success
        '--2 : Parameter issue
        '--3 : Internal proprocessing issue.
        '--4 : Operation cancelled by the user
        '--5 : Internal processing issue
        Dim msgReturn As String
        Dim returnProcessedCount As Long
        Dim returnTotalCount As Long
        Dim returnValue As Long
        Try
            ' Every lookup below goes through apProgMgr, so the routine stops here with a prompt
            ' when it is absent.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim message As String
            Dim iDebug As Integer
            ' Normalizes the framework debug level to a 0/1 flag for the parameter collection.
            iDebug = IIf(ApConfig.apProgMgr.iProgDebug = 0, 0, 1)
            Dim iCount As Integer = 0
            'check input layers

            Dim apLayers As ApFramework9.ApLayers
            Dim apFields As ApFramework9.ApFields
            Dim apField As ApFramework9.ApField
            Dim apLayer As ApFramework9.ApLayer
            'For output layers
            Dim layers As ApFramework9.dCollection
            Dim apError As ApFramework9.ApError
            '
            apLayers = New ApFramework9.ApLayers
            ' Declares the seven layers the run needs: three rasters, ProjectPoint, River limited
            ' to polylines, Subbasin limited to polygons, and BatchPoint.
            apLayer = apLayers.Create("FlowDirGrid", True, ApFramework9.ApLayerType.apRasterLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("FlowAccGrid", True, ApFramework9.ApLayerType.apRasterLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("StreamLink", True, ApFramework9.ApLayerType.apRasterLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("ProjectPoint", True, ApFramework9.ApLayerType.apFeatureLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("River", True, ApFramework9.ApLayerType.apFeatureLayer, , , esriGeometryType.esriGeometryPolyline)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("Subbasin", True, ApFramework9.ApLayerType.apFeatureLayer, , , esriGeometryType.esriGeometryPolygon)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("BatchPoint", True, ApFramework9.ApLayerType.apFeatureLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            'Check layer Attributes
            apFields = apLayer.Fields
            apField = apFields.Create("NAME", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DESCRIPT", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("SNAPON", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeSmallInteger)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("BATCHDONE", ApFramework9.ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeSmallInteger)
            apFields.Add(apField, apField.TagName)

            'check output layer names
            layers = New ApFramework9.dCollection
            layers.Add(m_caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkCaption))
            ' Builds the compiled help link, e.g. the topic "Batch Subbasin Delineation" becomes
            ' "...::/HEC-GeoHMS4.2.htm#Batch_Subbasin_Delineation".
            layers.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm" &
                "#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpFile))
            layers.Add("", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic))
            layers.Add(iDebug, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkProgDebug))
            ' Each parameter is keyed by a resource string from the framework, so the keys match
            ' what GetApLayersByCollection reads.
            layers.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkMapName))
            layers.Add(ApConfig.configNodeName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkConfigNodeName))
            'Get all the input layers 
            layers = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, layers)
            'Layers collection furnished include both parameter values and layers
            'Check errror
            If layers Is Nothing Then
                message = "Problem with input themes.  Operation cancelled!"
                Dim exc = New ApplicationException(message)
                Throw exc
            End If
            ' The returned collection carries the resolved ApLayers at index 0 and an ApError at
            ' index 1 when resolution failed.
            apLayers = layers.GetValue(0)
            If apLayers Is Nothing Then
                apError = layers.GetValue(1)
                If Not apError Is Nothing Then
                    message = "Problem with input themes.  Operation cancelled!"
                    ' Error number 20000 is the cancel case and ends the routine quietly; any
                    ' other error is raised with its text in front of the message.
                    If Not apError.Number = 20000 Then
                        message = apError.toString & " " & message
                        Dim exc = New ApplicationException(message)
                        Throw exc
                    Else 'Operation cancelled
                        Exit Sub
                    End If
                End If
            Else
                ' An empty but non-null layer set is also treated as a failure.
                If apLayers.Count = 0 Then
                    message = "Problem with input layers,Operation cancelled!"
                    Dim exc = New ApplicationException(message)
                    Throw exc
                End If
                ' On a completed run the worker leaves its return value at the default 0, so the
                ' summary in msgReturn is shown; failures inside the worker come back as
                ' exceptions caught below.
                returnValue = BatchPointDelineationWk(apLayers, m_caption, returnTotalCount, returnProcessedCount, msgReturn)
                If returnValue <> 20000 Then
                    ' silent = 0 shows a result box; a non-zero value would run the batch without
                    ' one.
                    If silent = 0 Then
                        If returnValue = 0 Then
                            MsgBox(msgReturn, vbOKOnly + vbInformation, m_caption)
                        Else
                            MsgBox("Error occurred while delineating batch point(s)!", vbOKOnly + vbInformation, m_caption)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbInformation, "BatchPointDelineationWp")

        End Try
    End Sub
    ''' <summary>
    ''' Runs the batch on already-resolved layers. It returns through ByRef the number of points in
    ''' the cursor, how many succeeded, and a text of a summary line followed by one line for each
    ''' failed point.
    ''' </summary>
    Public Function BatchPointDelineationWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String, _
                                                    ByRef totalFeatures As Long, ByRef processedFeatures As Long, _
                                                    ByRef msgReturn As String) As Long
        'Goal : Delineate user selected pour points
        'One field
        '  SNAPON:Indicator:1=snap on grid water poly boundary
        '  BATCHDONE:Indicator:1=batch point has been processed successfully
        'Process batch points delineation
        'return text satusReturn
        '--1 : Success
        '--2 : Parameter issue
        '--3 : Internal proprocessing issue.
        '--4 : Operation cancelled by the user
        '--5 : Internal processing issue
        Dim userPointClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim subbasinClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim apLayer As ApFramework9.ApLayer
        Dim fLayer As ESRI.ArcGIS.Carto.IFeatureLayer

        Dim sErrMsg As String

        Dim iMsg As Long
        Dim apStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim userCursor As IFeatureCursor
        Dim isSelected As Boolean = False
        Dim totalFeaturesL As Long
        Dim userSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Dim bEditStarted As Boolean = False
        Try
            Dim iFieldName As Long
            Dim iFieldDescript As Long
            Dim iFieldSnapon As Long
            Dim iFieldBatchDone As Long
            Dim apFields As ApFramework9.ApFields
            Dim pointName As Object
            Dim descript As Object
            Dim snapon As Object
            Dim userFeature As ESRI.ArcGIS.Geodatabase.IFeature
            Dim arguments As Hashtable
            Dim ipTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
            Dim batchPointDone As Object
            Dim searchTolerance As String
            Dim searchDistD As Double
            Dim apStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar
            Dim dataset As IDataset
            Dim workspaceEdit As ESRI.ArcGIS.Geodatabase.IWorkspace
            ' Batch points come from the BatchPoint layer, while the edit workspace is taken from
            ' the Subbasin class further down.
            apLayer = apLayers.GetApLayerByTagName("BatchPoint")
            fLayer = apLayer.pLayer
            userPointClass = fLayer.FeatureClass
            Dim apSubbasinLayer As ApFramework9.ApLayer = apLayers.GetApLayerByTagName("Subbasin")
            Dim subbasinFeatureLayer As IFeatureLayer = apSubbasinLayer.pLayer
            subbasinClass = subbasinFeatureLayer.FeatureClass
            'Get needed fields from user point edited layer
            apFields = apLayer.Fields
            ' Field positions come from the validated ApFields, so reads and writes below use
            ' indexes instead of names.
            iFieldName = apFields.GetApFieldByTagName("NAME").index
            apFields = apLayer.Fields
            iFieldDescript = apFields.GetApFieldByTagName("DESCRIPT").index
            apFields = apLayer.Fields
            iFieldSnapon = apFields.GetApFieldByTagName("SNAPON").index
            apFields = apLayer.Fields
            iFieldBatchDone = apFields.GetApFieldByTagName("BATCHDONE").index

            ' Polled once per point; when it reports that work should stop, the loop throws and
            ' the catch block ends the open edit session.
            ipTrackCancel = New ESRI.ArcGIS.Display.CancelTracker
            'Assume using arcgis base
            m_mousecursor.SetCursor(2)
            apStatusBar = m_app.StatusBar
            apStepProgressor = apStatusBar.ProgressBar
            apStepProgressor.Show()

            'Get or validate selection set
            iMsg = m_hmsFunctions.GetSelectionFeatureLayer(fLayer, userCursor, totalFeaturesL, userSelectionSet, isSelected)
            ' GetSelectionFeatureLayer fills the cursor, the feature count, the selection set and
            ' the isSelected flag; any non-zero result stops the run.
            If iMsg = 0 Then
            Else
                sErrMsg = "Could not get the selection set for " & apLayer.Name & ",Operation cancelled!"
                Dim exc = New ApplicationException(sErrMsg)
                Throw exc
            End If
            ' The progressor range is set only when there is more than one point; with a single
            ' point the bar is shown but never stepped.
            If totalFeaturesL > 1 Then
                apStepProgressor.MaxRange = CInt(totalFeaturesL)
                apStepProgressor.MinRange = 0
                apStepProgressor.Message = "Delineating at batch points.."
                apStepProgressor.StepValue = 1
                apStepProgressor.Position = 0
            End If

            'Assume using arcgis base
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Delineating at batch points.."
            'Get edit featureworkspace
            dataset = CType(subbasinClass, IDataset)
            workspaceEdit = dataset.Workspace
            Call ApConfig.startEditor(workspaceEdit, Nothing)
            bEditStarted = True

            Dim pointIndex As Long = 0
            Dim processedFeatureCount As Long = 0
            'Get the snap tolerance
            searchTolerance = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DelineateBatchPoints", "SnapToleranceInDataUnits", "")
            ' The configured snap tolerance falls back to twice the document search tolerance when
            ' empty or non-numeric, e.g. a tolerance of 3 and a value "abc" both give 6.
            searchTolerance = IIf(searchTolerance = "", 2 * m_doc.SearchTolerance, searchTolerance)
            searchTolerance = IIf(IsNumeric(searchTolerance), searchTolerance, 2 * m_doc.SearchTolerance)
            searchDistD = CDbl(searchTolerance)
            'Get first feature in the user point class
            userFeature = userCursor.NextFeature
            Do While userFeature IsNot Nothing
                pointIndex = pointIndex + 1

                If Not ipTrackCancel.Continue Then
                    sErrMsg = "Operation cancelled by the user!"
                    Dim exc = New ApplicationException(sErrMsg)
                    Throw exc
                End If
                ' Only points whose BATCHDONE is exactly 0 are delineated; null, 1 (done) and -1
                ' (failed) are skipped, so a rerun picks up only points reset to 0.
                batchPointDone = userFeature.Value(iFieldBatchDone)
                If Not IsDBNull(batchPointDone) Then
                    If batchPointDone = 0 Then
                        pointName = userFeature.Value(iFieldName)
                        descript = userFeature.Value(iFieldDescript)
                        snapon = userFeature.Value(iFieldSnapon)
                        ' A fresh table per point carries the framework, application, map,
                        ' configuration, name, description, layers, batch flag and point shape
                        ' that doRiverSplit reads.
                        arguments = New Hashtable
                        arguments.Add(HMSConfig.C_APPROGMGR, ApConfig.apProgMgr)
                        arguments.Add(HMSConfig.C_APPLICATION, m_app)
                        arguments.Add(HMSConfig.C_MAP, m_map)
                        arguments.Add(HMSConfig.C_HMSCONFIG, m_hmsConfig)
                        ' The message slot is seeded here and read back after a failed call to
                        ' report that point.
                        arguments.Add(HMSConfig.C_MSG, sErrMsg)
                        If IsDBNull(pointName) Then
                            arguments.Add(HMSConfig.C_NAME, "")
                        Else
                            arguments.Add(HMSConfig.C_NAME, pointName)
                        End If
                        If IsDBNull(descript) Then
                            arguments.Add(HMSConfig.C_DESC, "")
                        Else
                            arguments.Add(HMSConfig.C_DESC, descript)
                        End If
                        arguments.Add(ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkApLayers), apLayers)
                        arguments.Add("ISBATCH", True)
                        ' ShapeCopy passes a separate geometry, so changes made during the split
                        ' do not touch the stored point.
                        arguments.Add("USERPNT", userFeature.ShapeCopy)
                        ' SNAPON = 1 uses the configured snap distance; null or any other value
                        ' uses twice the document search tolerance.
                        If IsDBNull(snapon) Then
                            'use defaults
                            arguments.Add("SEARCHDIST", 2 * m_doc.SearchTolerance)
                        Else
                            If snapon = 1 Then
                                arguments.Add("SEARCHDIST", searchDistD)
                            Else
                                arguments.Add("SEARCHDIST", 2 * m_doc.SearchTolerance)
                            End If
                        End If
                        ' A failure appends that point's message and marks it -1; success counts
                        ' it and marks it 1. Store writes the flag either way.
                        If Not ESRI.PRIREFEN.HECGeoHMS9.HMSFunctions.doRiverSplit(arguments) Then
                            msgReturn = msgReturn & vbCrLf & arguments.Item(HMSConfig.C_MSG)
                            userFeature.Value(iFieldBatchDone) = -1
                            Call userFeature.Store()
                        Else
                            processedFeatureCount = processedFeatureCount + 1
                            userFeature.Value(iFieldBatchDone) = 1
                            Call userFeature.Store()
                        End If
                        arguments = Nothing
                    End If
                End If

                'Saving edit per feature means saving them as go along rather tan at approriate
                'steps which can increases speed if there are very many (1000's) selected point to be delineated
                'Will have to delineate online ot ensure subsequent delineation holds its own even
                'the earlier or later delineations were unseuccessful
                Call ApConfig.stopEditor(workspaceEdit, True, sErrMsg)
                ' Saving and reopening the session after every point commits each point on its
                ' own, so one later failure does not undo earlier ones.
                Call ApConfig.startEditor(workspaceEdit, Nothing)

                'Return next feature
                userFeature = userCursor.NextFeature()
                ' Progress is stepped only in the multi-point case configured above; pointIndex
                ' counts every visited feature, skipped ones included.
                If totalFeaturesL > 1 Then
                    apStepProgressor.Step()
                    apStepProgressor.Message = "Delineating at batch points.." & CStr(pointIndex) & ".. Hit Esc to Cancel"
                End If
            Loop
            ' Closes the session that the last loop pass reopened, saving it.
            Call ApConfig.stopEditor(workspaceEdit, True, sErrMsg)
            processedFeatures = processedFeatureCount
            ' totalFeatures is the cursor count, so points skipped for their BATCHDONE value are
            ' still included, e.g. "3 batch point(s) processed from 5 point(s)".
            totalFeatures = totalFeaturesL

            msgReturn = processedFeatures & " batch point(s) processed from " & totalFeatures & " point(s)" & vbCrLf & msgReturn

            '++Restore user'selected point if not selection selection
            If Not isSelected Then
                ' When isSelected is False, the selection set returned by GetSelectionFeatureLayer
                ' is reapplied to the layer after the run.
                m_hmsFunctions.ReAssignSelectionSet(m_map, fLayer, userSelectionSet)
            End If
            'Finished delineating basin from user points
            apStepProgressor.Hide()
        Catch ex As Exception
            ' The session opened here is abandoned without saving; points committed by the
            ' per-point save are kept.
            If bEditStarted AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ' The open operation is ended before editing stops, so StopEditing(False) discards
                ' only the unsaved part.
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The code 20003 is set and the exception is rethrown, so the caller's catch reports
            ' the failure.
            BatchPointDelineationWk = 20003
            Throw ex
        Finally
            ' The progressor is hidden and the view refreshed on success or failure, so delineated
            ' subbasins appear even after a cancel.
            If apStepProgressor IsNot Nothing Then
                apStepProgressor.Hide()
            End If
            m_activeview.Refresh()
        End Try
    End Function
End Class
End Namespace
