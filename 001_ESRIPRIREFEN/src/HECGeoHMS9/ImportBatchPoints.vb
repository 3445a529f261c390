' Copies the point features currently selected in ArcMap's focus map into the feature class behind
' the layer tagged BatchPoint, as an ArcMap command. OnCreate sets the caption, category and help
' topic; OnClick caches the document, focus map, active view and cursor in fields and calls
' ImportBatchPointsWp. That wrapper builds the positional descriptor arrays and field list the
' framework uses to resolve the BatchPoint layer, then passes the resolved layers to
' ImportBatchPointsWk. The worker creates one feature per selected point inside a single edit
' operation and returns the counts by reference. OnClick must run before the worker, which reads
' m_app, m_map, m_activeview and m_mousecursor.
Imports System.IO
Imports System.Object
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CARTO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ApFramework9

Namespace HECGeoHMS9
''' <summary>
''' Main class that implements the ArcMap command interface required by the system
''' </summary>
<ComClass(ImportBatchPoints.ClassId, ImportBatchPoints.InterfaceId, ImportBatchPoints.EventsId)> _
Public Class ImportBatchPoints
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "Class Interface GUIDs"
#Region "guids"
    ''' <summary>
    ''' These GUIDs identify the class to COM through the ComClass attribute, so changing any of
    ''' them registers it as a different COM class.
    ''' </summary>
    Public Const ClassId As String = "48B77689-6B0E-4BFC-A9D7-B5748051BC64"
    Public Const InterfaceId As String = "66E858AF-C34D-4D0E-9D7A-AD4AAD3D2F3B"
    Public Const EventsId As String = "EEB79073-597F-4E3C-BF3C-02AFE757714E"
#End Region
#End Region

#Region "Class Members"
    ''' <summary>
    ''' m_app is set in OnCreate; m_doc, m_map and m_activeview are refreshed on every OnClick so
    ''' the import always uses the map that has focus at click time.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Dim m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' Filled in OnCreate and falls back to the caption; ImportBatchPointsWp turns it into the help
    ''' link anchor.
    ''' </summary>
    Dim m_helpTopic As String
    Dim m_utilsGen As New ApFramework9.ApUtilsGen

#End Region

#Region "Class Constructor"
    Public Sub New()
        MyBase.New()

    End Sub
#End Region

#Region "Overridden Class Methods"
    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            'Initialize Application
            m_app = CType(hook, IApplication)
            'disable if there is no application
            If hook Is Nothing Then Exit Sub

            ' HMSConfig supplies the tool category, so m_category and the m_name built from it
            ' depend on it being created first.
            m_hmsConfig = New HMSConfig(m_app, True)

            'Set the properties of the wrapper command
            m_bitmap = Nothing
            m_category = m_hmsConfig.ToolsCategory
            m_caption = "Import Batch Points"
            m_message = "Import Batch Points"
            m_name = m_category & "_" & m_caption 'unique id, non-localizable (e.g. "MyCategory_MyCommand")
            m_toolTip = m_caption
            m_helpFile = ApConfig.helpFileName

            ' Without a loaded program manager the lookup is skipped and the empty topic falls
            ' back to the caption below.
            If Not ApConfig.apProgMgr Is Nothing Then
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(), _
                                                               Me.GetType().Name, _
                                                               ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), _
                                                               "")
            End If
            ' An empty lookup result gives "Import Batch Points", which later becomes the anchor
            ' "Import_Batch_Points".
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "HMS")
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()

        Try
            m_doc = CType(m_app.Document, IMxDocument)

            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            ImportBatchPointsWp(0)
        Catch ex As Exception
            ' A user-cancel exception is compared case-insensitively with the framework constant
            ' and suppressed, so cancelling shows no dialog.
            If StrComp(ex.Message, ApConstants.ApConst_UserCancel, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' A nonzero silent value suppresses only the closing summary boxes; OnClick always passes 0.
    ''' </summary>
    Private Sub ImportBatchPointsWp(ByVal silent As Integer)
        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!", MsgBoxStyle.OkOnly)
                Exit Sub
            End If

            Dim apLayers As ApLayers
            Dim layersCollection As dCollection
            Dim props() As Object, layerAliases() As Object
            Dim exportWidth As String, exportHeight As String
            Dim imageTypeFile As String, rasterTimesNo, printTemplate As String
            Dim dpi As String
            Dim title As String
            Dim tagName As String
            Dim fieldName As String
            Dim toTagName As String
            Dim wsName As String
            Dim userMessage As String
            Dim totalFeatures As Long, processedFeatures As Long
            Dim retValue As Long

            'we will need to provide these params for the printmap function
            'not used don't care about them
            dpi = "0"
            rasterTimesNo = "2"
            imageTypeFile = "0"

            exportWidth = "1"
            printTemplate = ""
            'do not care about this
            exportHeight = "1"

            tagName = "BatchPoint"
            title = tagName
            fieldName = tagName
            toTagName = tagName

            ' The framework reads these ten entries by position, so each value must stay at its
            ' index; only the tag, field and to-tag names carry meaning here.
            ReDim props(9)
            props(0) = tagName
            props(1) = imageTypeFile
            props(2) = rasterTimesNo
            props(3) = dpi
            props(4) = exportWidth
            props(5) = exportHeight
            props(6) = printTemplate
            props(7) = fieldName
            props(8) = toTagName
            props(9) = title

            ' title changes only after props(9) has captured "BatchPoint", so the descriptor keeps
            ' the tag while dialogs and layerAliases(0) show the readable title.
            title = "Import Batch Points"

            wsName = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)


            ReDim layerAliases(5)
            layerAliases(0) = title
            ' The help link joins the application path, the help file and an anchor made from the
            ' topic with spaces replaced by underscores.
            layerAliases(1) = ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_")
            layerAliases(2) = ""
            layerAliases(3) = CStr(1)
            layerAliases(4) = wsName
            layerAliases(5) = ApConfig.configNodeName()

            'define what fields and how many we need
            Dim fieldList As New Collection
            ' The second item of each entry (NAME, DESCRIPT, BATCHDONE, SNAPON) is the field tag
            ' ImportBatchPointsWk looks up, so these names must match those lookups.
            With fieldList
                'name, type, output index, length, scale
                .Add("BatchPoint,NAME, 0, 4, 20, 0, 1, Name, Name, Name")
                .Add("BatchPoint,DESCRIPT, 0, 4, 32, 0, 1, Descript, Descript, Descript")
                .Add("BatchPoint,BATCHDONE, 0, 0, 1, 0, 1, BatchDone, BatchDone, BatchDone")
                .Add("BatchPoint,SNAPON, 0, 0, 1, 0, 1, SnapOn, SnapOn, SnapOn")

            End With

            'get the layers of the same type and set the output toTags
            layersCollection = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, props, layerAliases, fieldList)

            If layersCollection Is Nothing Then
                userMessage = "Problem with input themes.  Operation cancelled!"
                Dim eArr1 As New ApplicationException(userMessage)
                Throw eArr1
            End If

            'we check only the number of layers and if there is at least
            'one layer, we are ok, we don't go any further than checking the no layers
            apLayers = CType(layersCollection.GetValue(CStr(0)), ApLayers)
            If apLayers Is Nothing Then
                'probably the first parameter is an error type
                Dim apErr As ApError = CType(layersCollection.GetValue(CStr(1)), ApFramework9.ApError)
                If Not apErr Is Nothing Then
                    userMessage = "Problem with input themes.  Operation cancelled!"
                    ' Error number 20000 ends the command without any message; any other error is
                    ' rethrown with its text in front of the generic message. No error object at
                    ' all also ends quietly.
                    If apErr.Number = 20000 Then
                        Exit Sub
                    Else
                        userMessage = apErr.toString() & " " & userMessage
                        Dim eArr1 As New ApplicationException(userMessage)
                        Throw eArr1
                    End If
                End If

            Else
                If apLayers.Count = 0 Then
                    userMessage = "Problem with input layers,Operation cancelled!"
                    Dim eArr1 As New ApplicationException(userMessage)
                    Throw eArr1
                End If

                ' The worker fills both counts by reference. Its return value is only read when it
                ' returns normally, so a failure reaches the catch below instead.
                retValue = ImportBatchPointsWk(apLayers, title, totalFeatures, processedFeatures)

                ' A return of 0 means the loop completed and leads to the count summary.
                If retValue <> ApConstants.ApConst_UserCancel And silent = 0 Then
                    If retValue = 0 Then
                        MsgBox(CStr(processedFeatures) & " feature(s) imported from the " & CStr(totalFeatures) & " feature(s) " & _
                            "selected", MsgBoxStyle.Information, title)
                    Else
                        MsgBox("Error occurred while importing batch point(s)!", MsgBoxStyle.Information, title)

                    End If
                End If
            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        End Try

    End Sub
    ''' <summary>
    ''' Needs the BatchPoint layer in apLayers and the fields set by OnClick. It throws on an empty
    ''' selection, on cancel and on any edit failure, after discarding its own edits.
    ''' </summary>
    Public Function ImportBatchPointsWk(ByVal apLayers As ApLayers, _
                                        ByVal title As String, _
                                        ByRef totalFeatures As Long, _
                                        ByRef processedFeatures As Long) As Long
        Dim pStepProgressor As IStepProgressor
        ' Records that this call opened the edit session, so the catch block never discards a
        ' session it did not start.
        Dim editStarted As Boolean = False
        Try
            Dim pStatusBar As IStatusBar
            Dim pApLayer As ApLayer
            Dim fClass As IFeatureClass
            Dim pEnumFeature As IEnumFeature
            Dim apFeatureLayer As IFeatureLayer
            Dim toApFeature As IFeature
            Dim toDataset As IDataset
            Dim userMessage As String
            Dim numOfSelectedFeatures As Long, counter As Long, selectCounter As Long
            Dim additionalMessage As String
            Dim ws As IWorkspace
            Dim userAnswer As Object
            Dim snapOnIndex, batchDoneIndex, nameIndex, descriptIndex As Long
            Dim snapOnFlag As Integer
            Dim fromFeature As IFeature
            Dim trackCancel As ITrackCancel

            'get the from layer
            pApLayer = apLayers.GetApLayerByTagName("BatchPoint")
            apFeatureLayer = pApLayer.pLayer

            ' Get the featureclass associated with the active layer.
            fClass = apFeatureLayer.FeatureClass

            ' Field indices are resolved once from the target layer and reused for every feature
            ' created in the loop.
            nameIndex = pApLayer.Fields.GetApFieldByTagName("NAME").index
            descriptIndex = pApLayer.Fields.GetApFieldByTagName("DESCRIPT").index
            snapOnIndex = pApLayer.Fields.GetApFieldByTagName("SNAPON").index
            batchDoneIndex = pApLayer.Fields.GetApFieldByTagName("BATCHDONE").index


            ' The tracker is polled once per feature so Esc can stop the loop between features.
            trackCancel = New CancelTracker


            'cursor
            m_mousecursor.SetCursor(2)


            'progressor
            pStatusBar = m_app.StatusBar
            pStepProgressor = pStatusBar.ProgressBar
            pStepProgressor.Show()

            'set the progress messages
            numOfSelectedFeatures = m_map.SelectionCount
            ' With nothing selected, the exception is thrown before editing starts, so the catch
            ' has no session to discard.
            If numOfSelectedFeatures = 0 Then
                userMessage = "Select at least one point feature and try again!"
                Dim eArr1 As New ApplicationException(userMessage)
                Throw eArr1
            ElseIf numOfSelectedFeatures > 1 Then
                With pStepProgressor
                    .MaxRange = numOfSelectedFeatures
                    .MinRange = 0
                    .Message = "Importing batch points.."
                    .StepValue = 1
                    .Position = 0
                End With
                additionalMessage = "Hit Esc to Cancel"
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Importing batch points.."

            userMessage = "Snap the import points to stream (set SnapOn field)?"
            userMessage = userMessage & vbLf & "(Yes - SnapOn = 1, No - SnapOn = 0)"
            ' One answer sets SnapOn for every feature in this import.
            userAnswer = MsgBox(userMessage, MsgBoxStyle.YesNo, title)
            If userAnswer = MsgBoxResult.Yes Then
                snapOnFlag = 1
            Else
                snapOnFlag = 0
            End If

            'iterate through the features and copy to toClass
            pEnumFeature = CType(m_map.FeatureSelection, IEnumFeature)
            ' Reset rewinds the map-wide selection enumerator so the loop starts from its first
            ' feature.
            pEnumFeature.Reset()


            'this workspace is used also to start editing in the immediate window
            toDataset = CType(fClass, IDataset)
            ws = toDataset.Workspace
            ' Registration is attempted before StartEditing, while no session is open on the
            ' workspace.
            m_utilsGen.Try2RegisterAsVersioned(toDataset)
            ApConfig.Editor.StartEditing(ws)
            editStarted = True
            ' All created features belong to this one operation, so StopEditing(False) in the
            ' catch removes every one of them.
            ApConfig.Editor.StartOperation()

            counter = 0
            selectCounter = 0
            fromFeature = pEnumFeature.Next


            Do Until fromFeature Is Nothing
                ' counter counts every enumerated feature, points or not, and drives the progress
                ' text; selectCounter counts only imported points.
                counter = counter + 1

                If Not trackCancel.Continue Then
                    userMessage = "Operation cancelled by the user!"
                    Dim eArr1 As New ApplicationException(userMessage)
                    Throw eArr1
                End If

                'copy from to to
                If fromFeature.Shape.GeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint Then
                    selectCounter = selectCounter + 1
                    toApFeature = fClass.CreateFeature
                    ' ShapeCopy gives the new feature its own geometry, separate from the source
                    ' feature's shape.
                    toApFeature.Shape = fromFeature.ShapeCopy

                    ' The source value is copied when FindField reports a positive index;
                    ' otherwise a name is made from the point count, e.g. the third imported point
                    ' becomes "BatchPoint3".
                    If fromFeature.Class.FindField("NAME") > 0 Then
                        toApFeature.Value(nameIndex) = fromFeature.Value(fromFeature.Class.FindField("NAME"))
                    Else
                        toApFeature.Value(nameIndex) = "BatchPoint" & CStr(selectCounter)
                    End If
                    If fromFeature.Class.FindField("DESCRIPT") > 0 Then
                        toApFeature.Value(descriptIndex) = fromFeature.Value(fromFeature.Class.FindField("DESCRIPT"))
                    Else
                        toApFeature.Value(descriptIndex) = "BatchPoint" & CStr(selectCounter)
                    End If

                    ' New points always start with BatchDone = 0; SnapOn takes the single answer
                    ' from the prompt.
                    toApFeature.Value(batchDoneIndex) = 0
                    toApFeature.Value(snapOnIndex) = snapOnFlag
                    toApFeature.Store()

                End If

                ' The enumerator advances before the progress step, so a failed Store leaves the
                ' step unrecorded.
                fromFeature = pEnumFeature.Next

                If numOfSelectedFeatures > 1 Then
                    pStepProgressor.Step()
                    pStepProgressor.Message = "Importing batch points.." & _
                        CStr(counter) & _
                        ".. " & _
                        additionalMessage
                End If
            Loop

            ' Example: 5 features selected of which 3 are points gives "3 feature(s) imported from
            ' the 5 feature(s) selected".
            processedFeatures = selectCounter
            totalFeatures = numOfSelectedFeatures

            ' Closing the operation and stopping with True saves all created features together.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            pStepProgressor.Hide()

        Catch ex As Exception
            ' Discards every feature stored so far, so a cancel or failure part-way leaves no
            ' partial import. This runs only if this command actually started the session.
            If editStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The assignment is never seen by the caller, because the rethrow below sends control
            ' to the catch in ImportBatchPointsWp, which shows ex.Message.
            ImportBatchPointsWk = ApConstants.ApConst_UserCancel
            Throw ex
        Finally
            ' Runs on success and on failure, hiding the progress bar and redrawing the active
            ' view so imported or discarded points show at once.
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If
            m_activeview.Refresh()
        End Try

    End Function
#End Region


End Class

End Namespace
