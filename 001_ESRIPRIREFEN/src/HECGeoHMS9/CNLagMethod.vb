Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Editor
Namespace HECGeoHMS9
<ComClass(CNLagMethod.ClassId, CNLagMethod.InterfaceId, CNLagMethod.EventsId)> _
Public Class CNLagMethod
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "E80B4648-0730-40B2-ACB9-3237E16AC5DA"
    Public Const InterfaceId As String = "CE7478B2-017D-47F1-B4C6-8C1177503B11"
    Public Const EventsId As String = "B6B5B0C2-03D0-45AF-BCB2-AC2933B34C76"
#End Region

    ''' <summary>
    ''' Set once in OnCreate from the hook; OnClick and CNLagWk read the document, status bar and
    ''' progress bar through it.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    ''' <summary>
    ''' Built in OnCreate with the application and the "hms" key; it supplies the tool category and
    ''' the ProjectID appended to the layer prompt.
    ''' </summary>
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen

    ''' <summary>
    ''' Runs once when the command is created and fills the BaseCommand caption, category, tooltip
    ''' and help fields before any click.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook

        'initialize m_hmsConfig
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "CN Lag"
        m_message = "Curve Number Lag Method"
        ' The name joins category and caption, so a category of "X" gives "X_CN Lag".
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        ' The help topic is read only when the framework's program manager is loaded; otherwise it
        ' stays empty and falls back below.
        If Not ApConfig.apProgMgr Is Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "CNLagMethod", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
        End If
        ' An empty topic becomes the caption "CN Lag", which CNLagWp later turns into the anchor
        ' "CN_Lag" by replacing spaces.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)


    End Sub

    ''' <summary>
    ''' Captures the current document and focus map before the work starts, because CNLagWk uses
    ''' m_map, m_activeview and m_mousecursor and finds them Nothing unless OnClick has run first.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The focus map object is also used as the active view, and CNLagWk refreshes it when
            ' it finishes.
            m_activeview = m_map

            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor
            m_mousecursor.SetCursor(2)

            CNLagWp()

        Catch ex As Exception
            ' An exception whose text is exactly "20000" (compared without case) is treated as a
            ' quiet cancel and shows no message box.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Asks the user for the Subbasin and LongestFlowpath layers through the framework wrapper and
    ''' then runs CNLagWk on them; when silent is nonzero the completion and failure boxes are
    ''' suppressed.
    ''' </summary>
    Private Sub CNLagWp(Optional ByVal silent As Integer = 0)
        '*** select longestflowpath subbasin and DO basinlag computation

        Try
            ' Every later step calls ApConfig.apProgMgr, so the routine stops here with a message
            ' when it is missing.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim layerProp1 As String
            Dim propValue1 As String
            Dim defaultValue1 As String
            Dim returnValue1 As String
            Dim pickListStr1 As String
            Dim typesStr1 As String
            Dim tagStr1 As String
            Dim promptStr As String

            Dim parameters() As Object
            Dim apLayers As ApFramework9.ApLayers
            Dim dc As ApFramework9.dCollection
            ' Each of these strings is a comma-separated list with one entry per layer, in the
            ' same order as layerProp1: Subbasin first, LongestFlowpath second.
            layerProp1 = "Subbasin,LongestFlowpath"
            propValue1 = "1,1"
            defaultValue1 = "0,0"
            returnValue1 = "0,0"
            pickListStr1 = "4,3"
            typesStr1 = "1,1"
            tagStr1 = ""
            promptStr = "Subbasin,LongestFlowpath" & m_hmsConfig.ProjectID


            ' The wrapper receives the layer parameters as one positional array, so the order of
            ' these ten items must match what GetApLayersByWrapper expects.
            parameters = _
                New Object() {layerProp1, propValue1, defaultValue1, _
                              returnValue1, pickListStr1, typesStr1, _
                              tagStr1, promptStr, "Subbasin,LongestFlowpath", _
                              "Subbasin,LongestFlowpath"}

            Dim tagFields As New Collection
            Dim tl As String
            Dim pl As String
            Dim ag As String
            Dim eltName As String
            Dim paramLayers() As Object

            tl = "Basin Lag CN Method"
            pl = ""
            eltName = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            ag = 1
            ' The help link is the application path plus the help file plus an anchor built from
            ' the trimmed help topic.
            paramLayers = New Object() {tl, ApConfigBasic.getAppPath & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), pl, ag, eltName, ApConfig.configNodeName("")}

            ' the last field (attribute) name is the index field on the layer - it can not be empty
            With tagFields
                ' The first two items of each entry are the layer tag and the field tag; CNLagWk
                ' finds each field by that field tag, so renaming a tag here breaks the lookups
                ' there.
                .Add("Subbasin,BASINLAG, 0, 3, 14, 2, 1, BasinLag, BasinLag, BasinLag") 'subbasin
                .Add("Subbasin,LAGMETHOD, 0, 4, 12, 2, 1, LagMethod, LagMethod, LagMethod") 'subbasin
                .Add("Subbasin,BASINSLOPE, 1, 3, 14, 2, 1, BasinSlope, BasinSlope, BasinSlope") 'subbasin
                .Add("Subbasin,BASINCN, 1, 3, 14, 2, 1, BasinCN, BasinCN, BasinCN") 'subbasin
                .Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID") 'subbasin
                .Add("LongestFlowpath,LONGESTFL, 1, 3, 12, 2, 1, LongestFL, LongestFL, LongestFL") 'LongestFlowpath
                .Add("LongestFlowpath,DRAINID, 1, 3, 12, 2, 1, DrainID, DrainID, DrainID") 'LongestFlowpath
            End With
            ' A Nothing result means the wrapper itself failed; otherwise slot 0 holds the chosen
            ' layers and slot 1 an error when no layers came back.
            dc = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, parameters, paramLayers, tagFields)
            If dc Is Nothing Then
                promptStr = "Problem with input themes.  Operation cancelled!"

                Dim myError As New System.ApplicationException(promptStr)
                Throw myError
            Else
                apLayers = dc.GetValue(0)
                If apLayers Is Nothing Then
                    Dim xError As ApFramework9.ApError
                    xError = dc.GetValue(1)
                    If Not xError Is Nothing Then
                        promptStr = "Problem with input themes.  Operation cancelled!"

                        ' Error number 20000 ends the routine without a message; any other number
                        ' is prefixed to the prompt and thrown to the handler below.
                        If xError.Number <> 20000 Then
                            promptStr = xError.toString & " " & promptStr
                            Dim myError As New System.ApplicationException(promptStr)
                            Throw myError
                        End If

                        Exit Sub
                    End If
                ElseIf apLayers.Count = 0 Then
                    promptStr = "Problem with input layers,Operation cancelled!"
                    Dim myError As New System.ApplicationException(promptStr)
                    Throw myError
                Else
                    ' CNLagWk returns 0 when it completes and throws otherwise, so failures
                    ' usually reach the Catch block here rather than the else branch.
                    Dim retVal As Long
                    retVal = CNLagWk(apLayers, tl)
                    If retVal <> 20000 Then
                        If silent = 0 Then
                            If retVal = 0 Then
                                MsgBox("Basin lag computation is completed!", MsgBoxStyle.Information, tl)
                            Else
                                MsgBox("Error occurred while basin lag computation!", MsgBoxStyle.Information, tl)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "CNLagWp")
        End Try
    End Sub
    ''' <summary>
    ''' For each selected subbasin it looks up the matching longest flow path, computes the lag from
    ''' flow length, curve number and slope, and writes it with the method name "CNLag" inside one
    ''' edit operation. It returns 0 on success; on any error it rolls back the edits it started and
    ''' rethrows.
    ''' </summary>
    Public Function CNLagWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        '*** given the apLayers(Subbasin,LongestFlowpath) do the basin lag computation here

        Dim StepPro As ESRI.ArcGIS.esriSystem.IStepProgressor = Nothing
        Dim m_pFeatureCursor As IFeatureCursor = Nothing
        Dim editStarted As Boolean = False

        Try


            Dim m_pFeature As IFeature

            Dim apLayerSubbasin As ApFramework9.ApLayer
            Dim pFeatureLayerSubbasin As IFeatureLayer
            Dim pFeatureClassSubbasin As IFeatureClass
            Dim pPrjDatasetSubbasin As IGeoDataset
            Dim basinSlopeIndex As Long
            Dim cnIndex As Long
            Dim basinLagIndex As Long
            Dim lagMethodIndex As Long

            Dim apLayerLongestFlowpath As ApFramework9.ApLayer
            Dim pFeatureLayerLongestFlowpath As IFeatureLayer
            Dim pFeatureClassLongestFlowpath As IFeatureClass
            Dim longestFLIndex As Long
            Dim drainIDApField As ApFramework9.ApField
            Dim drainIDIndex As Long

            Dim promptStr As String

            Dim pSelSet As ISelectionSet = Nothing
            Dim errNumber As Long
            Dim noSelSet As Boolean
            Dim skippedFeatures As Long
            Dim errorStr As String

            Dim distUnit As Double
            Dim distConv As Double

            Dim numFeatures As Long
            Dim curNumFeatures As Long

            Dim feature As Boolean

            Dim pDs As IDataset
            Dim pWksp As IWorkspace

            Dim subbasinID As Object
            Dim baseSlope As Double
            Dim cn As Double
            Dim basinLag As Double
            Dim longestFL As Double
            Dim lagLFLength As Double
            Dim lagMethod As String

            Dim tempVal As Object



            apLayerSubbasin = apLayers.GetApLayerByTagName("Subbasin")
            pFeatureLayerSubbasin = apLayerSubbasin.pLayer
            pFeatureClassSubbasin = pFeatureLayerSubbasin.FeatureClass
            ' Field indexes are refreshed against the live feature class before any index is read,
            ' so the values taken below match the current schema.
            apLayerSubbasin.Fields.UpdateFieldsIndex(pFeatureClassSubbasin)

            apLayerLongestFlowpath = apLayers.GetApLayerByTagName("LongestFlowpath")
            pFeatureLayerLongestFlowpath = apLayerLongestFlowpath.pLayer
            pFeatureClassLongestFlowpath = pFeatureLayerLongestFlowpath.FeatureClass
            apLayerLongestFlowpath.Fields.UpdateFieldsIndex(pFeatureClassLongestFlowpath)

            pPrjDatasetSubbasin = pFeatureClassSubbasin
            basinSlopeIndex = apLayerSubbasin.Fields.GetApFieldByTagName("BASINSLOPE").index
            cnIndex = apLayerSubbasin.Fields.GetApFieldByTagName("BASINCN").index

            basinLagIndex = apLayerSubbasin.Fields.GetApFieldByTagName("BASINLAG").index
            lagMethodIndex = apLayerSubbasin.Fields.GetApFieldByTagName("LAGMETHOD").index
            longestFLIndex = apLayerLongestFlowpath.Fields.GetApFieldByTagName("LONGESTFL").index

            ' The subbasin HydroID is the key, and each flow path's DrainID must equal it.
            drainIDIndex = apLayerSubbasin.Fields.GetApFieldByTagName("HYDROID").index
            drainIDApField = apLayerLongestFlowpath.Fields.GetApFieldByTagName("DRAINID")

            ' Fills the cursor, the feature count and the saved selection; noSelSet reports
            ' whether the layer had no selection to restore afterward.
            errNumber = m_hmsFunctions.GetSelectionFeatureLayer(pFeatureLayerSubbasin, m_pFeatureCursor, numFeatures, pSelSet, noSelSet)
            If errNumber <> 0 Then
                promptStr = "Could not get the selection set for " & apLayerSubbasin.Name & ",Operation cancelled!"

                Dim myError As New System.ApplicationException(promptStr)
                Throw myError
            End If

            ' distConv comes back as meters per map unit of the subbasin dataset; a non-empty
            ' string is an error message.
            errorStr = m_hmsFunctions.ReturnMetersPerUnit(pPrjDatasetSubbasin, m_map, distConv, distUnit, False)
            If errorStr <> "" Then

                Dim myError As New System.ApplicationException(errorStr)
                Throw myError

            End If

            ' Turns meters per unit into feet per unit, so with metre data distConv is 3.2808 and
            ' a 3048 m flow path becomes 10000 ft.
            distConv = distConv * 3.280839895      'feet conversion

            StepPro = m_app.StatusBar.ProgressBar
            StepPro.Show()

            ' The progress bar is set up and stepped only when there is more than one feature;
            ' with a single feature it is just shown and hidden.
            If numFeatures > 1 Then
                With StepPro
                    .MaxRange = numFeatures
                    .MinRange = 0
                    .Message = "Computing basin lag."
                    .StepValue = 1
                    .Position = 0
                End With
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing basin lag.."

            pDs = pFeatureClassSubbasin
            pWksp = pDs.Workspace
            ' The dataset is offered for versioned registration before editing starts on its
            ' workspace.
            Call m_utilsGen.Try2RegisterAsVersioned(pDs, True)

            ' editStarted is raised right after StartEditing so the Catch block rolls back only a
            ' session opened here.
            ApConfig.Editor.StartEditing(pWksp)
            editStarted = True
            ApConfig.Editor.StartOperation()

            Dim TrackCancel As ITrackCancel

            TrackCancel = New CancelTracker

            curNumFeatures = 0
            m_mousecursor.SetCursor(2)
            m_pFeature = m_pFeatureCursor.NextFeature
            ' The loop walks the selected subbasins in cursor order; an exception anywhere ends
            ' the whole run, so no partial result is kept.
            While Not m_pFeature Is Nothing
                curNumFeatures = curNumFeatures + 1
                If Not TrackCancel.Continue Then
                    promptStr = "Operation cancelled by the user!"
                    Dim myError As New System.ApplicationException(promptStr)
                    Throw myError
                End If

                ' A null HydroID stops the run rather than skipping the feature, since without it
                ' no flow path can be matched.
                subbasinID = m_pFeature.Value(drainIDIndex)

                If IsDBNull(subbasinID) Then
                    promptStr = "Null value found for DrainID!"
                    Dim myError As New System.ApplicationException(promptStr)
                    Throw myError
                End If

                Dim pFilter As IQueryFilter
                pFilter = New QueryFilterClass
                ' Val gives the leading number of the ID, so a HydroID of 105 yields the clause
                ' DrainID = 105 using the layer's actual field name; only the first match is used.
                pFilter.WhereClause = drainIDApField.Name & " = " & Val(subbasinID) & ""
                Dim pCursor As IFeatureCursor
                pCursor = pFeatureClassLongestFlowpath.Search(pFilter, False)
                Dim pFeature As IFeature
                pFeature = pCursor.NextFeature
                ' A subbasin without a flow path stops the run; the cursor is released on both
                ' this path and the normal path to avoid a leaked COM cursor.
                If pFeature Is Nothing Then
                    promptStr = "Compute flow path for the drainage area and try again!"
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                    Dim myError As New System.ApplicationException(promptStr)
                    Throw myError
                End If
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing

                ' A null or zero slope, curve number or flow length marks the feature as skipped;
                ' a zero would also make the formula divide by zero, either directly or through
                ' 1000/cn.
                tempVal = m_pFeature.Value(basinSlopeIndex)
                If IsDBNull(tempVal) Then
                    feature = True
                Else
                    If tempVal = 0 Then feature = True
                End If

                tempVal = m_pFeature.Value(cnIndex)
                If IsDBNull(tempVal) Then
                    feature = True
                Else
                    If tempVal = 0 Then feature = True
                End If

                tempVal = pFeature.Value(longestFLIndex)
                If IsDBNull(tempVal) Then
                    feature = True
                Else
                    If tempVal = 0 Then feature = True
                End If

                If Not feature Then
                    baseSlope = m_pFeature.Value(basinSlopeIndex)
                    cn = m_pFeature.Value(cnIndex)
                    longestFL = pFeature.Value(longestFLIndex)

                    ' Flow length is converted to feet before use in the lag equation.
                    lagLFLength = longestFL * distConv

                    ' This is the SCS curve-number lag equation with retention S = 1000/CN - 10.
                    ' For L = 10000 ft, CN = 80 and slope 4: S + 1 = 3.5, L^0.8 = 1584.9, 3.5^0.7
                    ' = 2.404, numerator 3809, denominator 1900·2 = 3800, giving a lag of about
                    ' 1.00.
                    basinLag = (lagLFLength ^ 0.8 * ((1000 / cn - 10) + 1) ^ 0.7) / (1900 * baseSlope ^ 0.5)

                    m_pFeature.Value(basinLagIndex) = basinLag
                    lagMethod = "CNLag"
                    m_pFeature.Value(lagMethodIndex) = lagMethod
                    m_pFeature.Store()
                Else
                    skippedFeatures = skippedFeatures + 1
                End If


                ' The flag must be cleared for each feature, or one skipped subbasin would cause
                ' every later one to be skipped too.
                feature = False
                m_pFeature = m_pFeatureCursor.NextFeature

                If numFeatures > 1 Then
                    StepPro.Step()
                    StepPro.Message = "Computing basin lag" & curNumFeatures & ".. Hit Esc to Cancel"

                End If
            End While

            ' Skipped features are reported once after the loop, and editing still closes with the
            ' computed values saved.
            If skippedFeatures > 0 Then
                promptStr = "Some feature(s) might have been skipped due to Null value for the required field(s)!"
                MsgBox(promptStr, MsgBoxStyle.OkOnly, title)

            End If

            ' The edit operation is closed and the session saved before the return value is set
            ' and the selection is restored.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            CNLagWk = 0

            ' The selection saved at the start is given back to the subbasin layer only when one
            ' existed.
            If Not noSelSet Then Call m_hmsFunctions.ReAssignSelectionSet(m_map, pFeatureLayerSubbasin, pSelSet)
            ' The cursor is released here and set to Nothing so the Finally block does not release
            ' it a second time.
            If Not m_pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pFeatureCursor)
                m_pFeatureCursor = Nothing
            End If
        Catch ex As Exception
            ' Edits are only rolled back if this command opened the editing session.
            If editStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)

            End If
            ' The exception is rethrown, so CNLagWp's handler shows its message to the user.
            CNLagWk = 20003
            Throw ex
        Finally
            ' The progress bar is hidden and the view redrawn on both success and failure, so the
            ' map shows the updated values.
            If Not (StepPro Is Nothing) Then StepPro.Hide()
            If Not m_pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pFeatureCursor)
                m_pFeatureCursor = Nothing
            End If
            m_activeview.Refresh()
        End Try
    End Function
End Class
End Namespace
