' Writes an HEC-HMS meteorologic model (.met) that uses the specified-average precipitation
' method, plus an optional gage (.gage) file, from the name, precipitation gage and total storm
' precipitation fields of the Subbasin layer. OnCreate sets the command's caption, category and
' help topic. OnClick captures the focused document and map and checks that the framework
' extension is loaded, then calls SubbasinTimeSeriesWp. That method builds the layer-selection
' arguments, resolves the layers and passes them to SubbasinTimeSeriesWk. The worker asks for the
' .met path and writes the file headers, then walks every subbasin feature inside an edit session,
' storing default names for missing gages and writing one gage block per distinct gage. The value
' 20000 passes between these methods to mean the user cancelled or a message was already shown, so
' callers stay quiet when they see it.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.IO
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.PRIREFEN.HECGeoHMS9
Imports ESRI.ArcGIS.Catalog
Imports TeeChart.Lite
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.DataSourcesGDB
Imports stdole
Imports ApFramework9

Namespace HECGeoHMS9
''' <summary>
''' The ComClass attribute registers the command for COM under the three ID constants declared
''' inside the class.
''' </summary>
<ComClass(SpecifiedHyetograph.ClassId, SpecifiedHyetograph.InterfaceId, SpecifiedHyetograph.EventsId)> _
Public Class SpecifiedHyetograph
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "Class ApProjectSetup implementation"
    ''' <summary>
    ''' ClassId must stay equal to the ComClass class ID above, since COM registration of the command
    ''' uses these IDs.
    ''' </summary>
    Public Const ClassId As String = "7124a7c6-ce94-4df8-813b-626b6f364f3b"
    Public Const InterfaceId As String = "c103f08f-c67c-4367-adfa-ee50d149a98c"
    Public Const EventsId As String = "1522b32b-5235-4267-9053-940d115fd8b3"
    ''' <summary>
    ''' m_app is set in OnCreate, while m_doc, m_map, m_activeview and m_mousecursor are set only in
    ''' OnClick. SubbasinTimeSeriesWk reads m_map, m_activeview and m_mousecursor, so it must not
    ''' run before OnClick.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    ''' <summary>
    ''' m_hmsConfig carries ProjectID from SubbasinTimeSeriesWp to SubbasinTimeSeriesWk, where it
    ''' names the BasinHeader table that holds the unit system.
    ''' </summary>
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen
    '''<summary>
    '''  Required method for Commands - Implement Platform Specific Code 
    '''</summary>
    '''<param name="hook">Usually contains a reference to the application object</param>
    '''<remarks>Called when the command is created</remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' The hook is the hosting application; the untyped assignment compiles because Option
        ' Strict is Off.
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True)
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Specified Hyetograph"
        m_message = "Specified Hyetograph"
        ' The command name joins the tools category and the caption with an underscore, for
        ' example "Category_Specified Hyetograph".
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        ' The help topic is read from the framework configuration only when the program manager
        ' exists; otherwise it stays empty.
        If Not ApConfig.apProgMgr Is Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MeteorologicModel", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
        End If
        ' An empty topic falls back to the caption.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        m_helpTopic = "Meteorologic Model"
    End Sub
    '''<summary>
    '''  Required method for Commands - Implement Platform Specific Code
    '''</summary>
    '''<remarks>Called when the command is clicked</remarks>
    Public Overrides Sub OnClick()
        Try
            ' Document and map are re-read on every click, so the command works on whichever map
            ' has focus at that moment.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The map object is assigned to the IActiveView field through COM interface casting,
            ' and that field is refreshed at the end of the worker.
            m_activeview = m_map
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            Dim apProjMgr As ApFramework9.ApProgWorkMgr
            ' The extension is looked up by ProgID. FindExtensionByCLSID gives Nothing when the
            ' extension is not loaded, and the command stops there.
            Dim uidApProgWorkMgr As New UID
            uidApProgWorkMgr = New UID
            uidApProgWorkMgr.Value = "ApFramework9.ApProgWorkMgr"
            apProjMgr = m_app.FindExtensionByCLSID(uidApProgWorkMgr)
            If apProjMgr Is Nothing Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If
            ' Passing 0 makes the wrapper show its framework check and its completion messages.
            SubbasinTimeSeriesWp(0)
        Catch ex As Exception
            ' StrComp returns nonzero when the texts differ, so every error message is shown
            ' except one whose text equals "20000".
            If StrComp(ex.Message, 20000, vbTextCompare) Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' silent is 0 from OnClick. Zero enables the final message boxes; the framework check runs
    ''' whenever Not silent is nonzero.
    ''' </summary>
    Private Sub SubbasinTimeSeriesWp(ByVal silent As Integer)
        Try
            Dim apLayers As ApLayers
            Dim colReturns As dCollection
            Dim errItem As ApError
            Dim clsApplicationException As System.ApplicationException
            Dim sMessage As String
            If Not silent Then
                If ApConfig.apProgMgr Is Nothing Then
                    MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                    Exit Sub
                End If
            End If
            ' A blank active project ID becomes "999". A non-numeric value leaves ProjectID as it
            ' was; "12" becomes 12.
            Dim active As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GenerateProject", "ActiveProjectID", "")
            active = IIf(active = "", "999", active)
            If IsNumeric(active) Then
                m_hmsConfig.ProjectID = CLng(active)
            End If
            ' formArr and indexes are positional arguments read by GetApLayersByWrapper, so their
            ' element order must stay as it is.
            Dim formArr(9) As Object
            Dim tableName As String = "Subbasin"
            Dim sMapName As String
            Dim sTitle As String = "Meteorologic Model Definition"
            Dim tag As String
            Dim indexes(5) As Object
            Dim filter As New Collection
            ' The field tags in these filter entries (NAME, PRECIPGAGE, TOTSTORMPRECIP) must match
            ' the tags SubbasinTimeSeriesWk looks up with GetApFieldByTagName.
            filter.Add("Subbasin,NAME, 1, 4, 20, 0, 1, Name, Name, Name")
            filter.Add("Subbasin,PRECIPGAGE, 0, 4, 20, 0, 1, PrecipGage, PrecipGage, PrecipGage")
            filter.Add("Subbasin,TOTSTORMPRECIP, 0, 3, 12, 2, 1, TotStormPreci, TotStormPreci, TotStormPreci")
            formArr(0) = tableName
            formArr(1) = "1"
            formArr(2) = "0"
            formArr(3) = "0"
            formArr(4) = "4"
            formArr(5) = "1"
            formArr(6) = ""
            formArr(7) = "Subbasin"
            formArr(8) = "Subbasin"
            formArr(9) = "Subbasin"
            sMapName = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            tag = CStr(1)
            indexes(0) = sTitle
            ' Spaces in the topic become underscores, so "Meteorologic Model" yields the help path
            ' ending "HEC-GeoHMS4.2.htm#Meteorologic_Model".
            indexes(1) = ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_")
            indexes(2) = ""
            indexes(3) = tag
            indexes(4) = sMapName
            indexes(5) = ApConfig.configNodeName
            ' The returned collection holds the resolved ApLayers at index 0. When that entry is
            ' Nothing, an ApError may be at index 1.
            colReturns = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, formArr, indexes, filter)
            If colReturns Is Nothing Then
                sMessage = "Problem with input themes.  Operation cancelled!"
                clsApplicationException = New System.ApplicationException(sMessage)
                Throw clsApplicationException
            End If
            apLayers = colReturns.getValue(0)
            'error happened
            If apLayers Is Nothing Then
                errItem = colReturns.getValue(1)
                If Not errItem Is Nothing Then
                    sMessage = "Problem with input themes.  Operation cancelled!"
                    ' Error number 20000 marks a user cancel, so the method exits without a
                    ' message.
                    If errItem.Number <> 20000 Then
                        sMessage = errItem.toString & " " & sMessage
                        clsApplicationException = New System.ApplicationException(sMessage)
                        Throw clsApplicationException
                    Else : Exit Sub
                    End If
                End If
            Else
                If apLayers.Count = 0 Then
                    sMessage = "Problem with input themes.  Operation cancelled!"
                    clsApplicationException = New System.ApplicationException(sMessage)
                    Throw clsApplicationException
                End If
                ' A return of 20000 means the worker already reported or was cancelled, so nothing
                ' more is shown. Zero shows the completion message, and any other value shows the
                ' error message.
                Dim lRetVal As Long = SubbasinTimeSeriesWk(apLayers, sTitle)
                If lRetVal <> 20000 Then
                    If silent = 0 Then
                        If lRetVal = 0 Then
                            MsgBox("Specified hyeotograph time series model definition is completed!", vbInformation, sTitle)
                        Else
                            MsgBox("Error occurred during specified hyeotograph model definition!", vbInformation, sTitle)
                        End If
                    End If
                End If
            End If
            Exit Sub
        Catch ex As Exception
            ' Exceptions rethrown by the worker, including a user cancel in the feature loop, end
            ' up here and are shown with the method name as the title.
            MsgBox(ex.Message, MsgBoxStyle.Information, "SubbasinTimeSeriesWp")
        End Try
    End Sub
    ''' <summary>
    ''' Requires apLayers to contain a layer tagged "Subbasin" whose fields are tagged as in the
    ''' wrapper's filter.
    ''' </summary>
    Public Function SubbasinTimeSeriesWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        Dim StepProg As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim fsGage As FileStream
        Dim srGage As StreamWriter
        Dim fsMet As FileStream
        Dim srMet As StreamWriter
        Dim buildGageFile As Boolean
        Dim missingFields As Boolean
        ' bEditStarted tells the Catch block whether an edit session exists to abandon.
        Dim bEditStarted As Boolean = False
        Try
            Dim dataset As IDataset
            Dim apSubbasinLayer As ApLayer
            Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pFeatureClass As IFeatureClass
            Dim clsApplicationException As System.ApplicationException
            Dim pFeature As IFeature
            Dim cntr As Long
            Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
            Dim filePath, unitSystem As String
            Dim lcntr As Long
            Dim dir As System.IO.FileInfo
            Dim metModelPath, gageFileName, modelVersion, sMessage As String
            Dim nMetModel As frmMetFileSelection
            ' hashGage holds the gage names already written, so each distinct gage gets one block
            ' in the .gage file.
            Dim hashGage As Hashtable
            Dim gage, subName, totPrecip As Object
            Dim subbasinNameField As ApField
            Dim gageField As ApField
            Dim totPrecipField As ApField
            Dim sMapName As String
            Dim TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
            Dim StatusBar As ESRI.ArcGIS.esriSystem.IStatusBar
            Dim pWorkspace As IWorkspace

            'common initializations
            hashGage = New Hashtable

            'determines the .met path
            metModelPath = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName, m_map.Name)
            ' A trailing backslash is ensured: "C:\data" becomes "C:\data\".
            metModelPath = IIf(Right(metModelPath, 1) = "\", metModelPath, metModelPath & "\")
            sMapName = ApConfig.apProgMgr.pMap.Name
            ' The default .met name comes from the map name, for example map "Basin1" gives
            ' "C:\data\Basin1.met".
            gageFileName = metModelPath & sMapName & ".met"
            'gets the current HMS version, if not existent set up to default version
            modelVersion = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "HMSModel", "HMSVersion", "")
            ' When no HMS version is configured, "3.4.0" is written to both files.
            modelVersion = IIf(modelVersion = "", "3.4.0", modelVersion)
            sMapName = ApConfig.apProgMgr.pMap.Name
            'gets the file name of the .met file->opens the file to W->checks if .gage file exists->if not reminds the user->
            'to create one.
            'All the .gage file needs is the existance and the following entry
            '   Gage Manager: gagefile_name (NOTE: no extension .gage, just gagefile_name)
            '      Version: HMS version
            If Not HMSMetFileSelectionForms.MetFilePathForm Is Nothing Then HMSMetFileSelectionForms.MetFilePathForm.Close()
            ' The new dialog is stored in the shared MetFilePathForm slot. The dialog reports a
            ' cancel back to this method through that slot, which is checked right after
            ' ShowDialog.
            nMetModel = New frmMetFileSelection(metModelPath)
            HMSMetFileSelectionForms.MetFilePathForm = nMetModel

            HMSMetFileSelectionForms.MetFilePathForm.txtMetFile.Text = gageFileName
            HMSMetFileSelectionForms.MetFilePathForm.ShowDialog()
            If HMSMetFileSelectionForms.MetFilePathForm Is Nothing Then
                'if cancel is hit, the form will be set to nothing
                SubbasinTimeSeriesWk = 20000
                Exit Function
            Else
                gageFileName = HMSMetFileSelectionForms.MetFilePathForm.txtMetFile.Text
            End If
            'overwrites the file if necessary
            filePath = gageFileName.Substring(0, gageFileName.Length - 4) & ".gage"
            dir = New System.IO.FileInfo(gageFileName)
            'check whether the QMetFile exists, overwrite the file
            If dir.Exists Then
                ' Declining to overwrite the .met file returns 20000 before any file is opened.
                If Not MsgBox(gageFileName & " already exists. Do you want to overwrite?", vbYesNo, "Overwrite") = vbYes Then
                    SubbasinTimeSeriesWk = 20000
                    Exit Function
                Else
                    dir.Delete()
                End If
            End If
            'creates the .met file
            fsMet = New FileStream(gageFileName, FileMode.OpenOrCreate, FileAccess.Write)
            srMet = New StreamWriter(fsMet)
            dir = New FileInfo(filePath)
            If dir.Exists Then
                If MsgBox(filePath & " already exists. Do you want to overwrite?", vbYesNo, "Gage File Overwrite") = vbYes Then
                    buildGageFile = True
                    dir.Delete()
                End If
            Else
                buildGageFile = True
            End If
            If buildGageFile Then
                fsGage = New FileStream(filePath, FileMode.OpenOrCreate, FileAccess.Write)
                srGage = New StreamWriter(fsGage)
                ' The gage manager is named after the .met file's base name, so the two files
                ' share one name.
                srGage.WriteLine("Gage Manager: " & System.IO.Path.GetFileNameWithoutExtension(fsMet.Name))
                srGage.WriteLine("     Version: " & modelVersion)
                srGage.WriteLine("End:")
                srGage.WriteLine("")
            End If
            apSubbasinLayer = apLayers.GetApLayerByTagName("Subbasin")
            pFeatureLayer = apSubbasinLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            apSubbasinLayer.Fields.UpdateFieldsIndex(pFeatureClass)
            subbasinNameField = apSubbasinLayer.Fields.GetApFieldByTagName("NAME")
            gageField = apSubbasinLayer.Fields.GetApFieldByTagName("PRECIPGAGE")
            totPrecipField = apSubbasinLayer.Fields.GetApFieldByTagName("TOTSTORMPRECIP")
            ' A null filter visits every feature in the class.
            pFeatureCursor = pFeatureClass.Search(Nothing, False)
            cntr = pFeatureClass.FeatureCount(Nothing)
            StatusBar = m_app.StatusBar
            StepProg = StatusBar.ProgressBar
            StepProg.Show()
            ' The progress bar is set up only for more than one feature; the same condition guards
            ' the Step call in the loop.
            If cntr > 1 Then
                StepProg.MaxRange = cntr
                StepProg.MinRange = 0
                StepProg.Message = "Defining meteorologic model."
                StepProg.StepValue = 1
                StepProg.Position = 0
            End If
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Defining meteorologic model."
            pFeature = pFeatureCursor.NextFeature
            dataset = pFeatureClass
            pWorkspace = dataset.Workspace
            ' The unit system comes from the table "BasinHeader" plus the project ID, for example
            ' "BasinHeader999".
            unitSystem = m_hmsFunctions.ReturnHMSUnit(pWorkspace, "BasinHeader" & m_hmsConfig.ProjectID, "PROJUNIT")
            lcntr = 0
            TrackCancel = New CancelTracker
            srMet.WriteLine("Meteorology: " & System.IO.Path.GetFileNameWithoutExtension(fsMet.Name))
            srMet.WriteLine("   Description: Met model created with HEC-GeoHMS v5.0")
            ' The date is concatenated through VB string conversion, so its format follows the
            ' current culture.
            srMet.WriteLine("   Last Modified Date: " & Date.Now.Date)
            ' "HH" is a 24-hour clock, so 14:05:00 is written as "14:05:00".
            srMet.WriteLine("   Last Modified Time: " & Date.Now.ToString("HH:mm:ss"))
            srMet.WriteLine("   Version: " & modelVersion)
            srMet.WriteLine("   Unit System: " & unitSystem)
            srMet.WriteLine("   Precipitation Method: Specified Average")
            srMet.WriteLine("   Use Basin Model: " & sMapName)
            srMet.WriteLine("End:")
            srMet.WriteLine("")
            srMet.WriteLine("Precip Method Parameters: Specified Average")
            srMet.WriteLine("   Allow Depth Override: Yes")
            srMet.WriteLine("   Set Missing Data to Zero: No")
            srMet.WriteLine("End:")
            srMet.WriteLine("")
            ' An edit session is needed because default gage names are written back to the
            ' features.
            ApConfig.Editor.StartEditing(pWorkspace)
            bEditStarted = True
            ApConfig.Editor.StartOperation()
            Do Until pFeature Is Nothing
                lcntr = lcntr + 1
                ' Cancellation is checked once per feature. The exception goes to the Catch block,
                ' which abandons the edits.
                If Not TrackCancel.Continue Then
                    'error->operation canceled by the user
                    sMessage = "Operation cancelled by the user!"
                    clsApplicationException = New System.ApplicationException(sMessage)
                    Throw clsApplicationException
                End If
                subName = pFeature.Value(subbasinNameField.Index)
                gage = pFeature.Value(gageField.Index)
                totPrecip = pFeature.Value(totPrecipField.Index)
                If IsDBNull(gage) Then
                    ' The default name uses the 1-based feature position, so a third feature with
                    ' no gage becomes "Precip Gage 3".
                    gage = "Precip Gage " & lcntr
                    pFeature.Value(gageField.Index) = gage
                    pFeature.Store()
                End If
                ' A subbasin with a null name gets no .met entry and sets the flag for the closing
                ' warning. A default gage stored just above for that feature is still kept.
                If IsDBNull(subName) Then
                    missingFields = True
                Else
                    srMet.WriteLine("Subbasin: " & subName)
                    srMet.WriteLine("   Gage: " & gage)
                    ' The total storm precipitation line is left out when the field is null.
                    If Not IsDBNull(totPrecip) Then
                        srMet.WriteLine("   Total Storm Precipitation: " & totPrecip)
                    End If
                    srMet.WriteLine("End:")
                    srMet.WriteLine("")
                    If buildGageFile Then
                        ' Two subbasins sharing gage "G1" produce a single "Gage: G1" block.
                        If Not hashGage.ContainsKey(gage) Then
                            srGage.WriteLine("Gage: " & gage)
                            srGage.WriteLine("     Unit System: " & unitSystem)
                            ' The comparison ignores case, so "english" gives IN and any other
                            ' unit system gives MM.
                            If StrComp(unitSystem, "English", vbTextCompare) = 0 Then
                                srGage.WriteLine("     Units: IN")
                            Else
                                srGage.WriteLine("     Units: MM")
                            End If
                            srGage.WriteLine("     Gage Type: Precipitation")
                            ' Each new gage gets the same fixed one-day time window.
                            srGage.WriteLine("     Start Time: 1 January 2000, 00:00")
                            srGage.WriteLine("     End Time: 2 January 2000, 00:00")
                            srGage.WriteLine("End:")
                            srGage.WriteLine("")
                            hashGage.Add(gage, gage)
                        End If
                    End If
                End If
                ' The cursor is advanced before the progress step, so the loop ends when
                ' NextFeature returns Nothing.
                pFeature = pFeatureCursor.NextFeature
                If cntr > 1 Then
                    StepProg.Step()
                    StepProg.Message = "Defining meteorologic model " & lcntr & ".. Hit Esc to Cancel"
                End If
            Loop
            ' Edits are saved before any summary message is shown.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            ' The cursor's COM object is released explicitly rather than left for garbage
            ' collection.
            Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
            ' When any name was missing, this warning replaces the success summary. Both files are
            ' still closed and kept by the Finally block.
            If missingFields Then
                MsgBox("Subbasins with Null Name and Precipitation Gage are skipped and no entry is made in the met file!", MsgBoxStyle.OkOnly, title)
                SubbasinTimeSeriesWk = 20000
                Exit Function
            End If
            If buildGageFile Then
                sMessage = "Following met and gage files are successfully created!"
                sMessage = sMessage & vbCrLf & "Met file " & gageFileName & "."
                sMessage = sMessage & vbCrLf & "Gage file " & filePath & "."
                MsgBox(sMessage, MsgBoxStyle.OkOnly, title)
            Else
                MsgBox("Met file " & gageFileName & " is successfully created!", MsgBoxStyle.OkOnly, title)
            End If
            ' Returning 20000 stops SubbasinTimeSeriesWp from adding its own message after the
            ' summary above.
            SubbasinTimeSeriesWk = 20000
            Exit Function
        Catch ex As Exception
            ' On any error the edit session started here is discarded, so default gage names are
            ' not saved. Files already written stay on disk, closed by the Finally block.
            If bEditStarted AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            SubbasinTimeSeriesWk = 20003
            ' The rethrown exception reaches the Catch in SubbasinTimeSeriesWp, which shows its
            ' message.
            Throw ex
        Finally
            ' The Finally block runs on every exit, including the early returns made before any
            ' stream or progressor existed, which is why each object is checked for Nothing.
            If Not StepProg Is Nothing Then StepProg.Hide()
            If Not srMet Is Nothing Then
                ' The writer is flushed before closing so buffered lines reach the file.
                srMet.Flush()
                srMet.Close()
                srMet = Nothing
            End If
            ' The file stream is closed on its own as well, which also covers a failure between
            ' creating the stream and creating its writer.
            If Not fsMet Is Nothing Then
                fsMet.Close()
                fsMet = Nothing
            End If
            If Not srGage Is Nothing Then
                srGage.Flush()
                srGage.Close()
                srGage = Nothing
            End If
            If Not fsGage Is Nothing Then
                fsGage.Close()
                fsGage = Nothing
            End If
            ' The map is redrawn so that gage names stored during editing show up.
            m_activeview.Refresh()
        End Try

    End Function

#End Region
End Class
End Namespace
