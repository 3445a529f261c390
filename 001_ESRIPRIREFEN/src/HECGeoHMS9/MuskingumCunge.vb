' ArcMap command that fills the routing attributes of River features: channel width, side slope,
' Manning's n, and the Muskingum-Cunge and kinematic wave channel shape codes. OnCreate sets the
' captions and help topic, and OnClick sets the wait cursor and calls MuskingumParamWp.
' MuskingumParamWp has the framework wrapper confirm the River layer and its fields, then calls
' MuskingumParamWk. That method shows frmMuskingumParam and stores the entered values in each
' feature from the selection helper, all inside one edit operation that is saved only if every
' feature succeeds.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApHydro.HMS51
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ADF.COMSupport
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports System.Runtime.InteropServices.Marshal
Imports System.ComponentModel

Imports ApFramework9
Imports ApUniqueIDMgr
Namespace HECGeoHMS9
''' <summary>
''' Command that works in ArcMap/Map/PageLayout
''' </summary>
<ComClass(MuskingumCunge.ClassId, MuskingumCunge.InterfaceId, MuskingumCunge.EventsId)> _
Public Class MuskingumCunge
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "D2C81AA5-23BD-4C72-BB0C-2BBFB1C94E3E"
    Public Const InterfaceId As String = "5EB404CE-3203-4049-B446-E01971508E7E"
    Public Const EventsId As String = "B81B4C8C-CD83-4980-BDA6-A8304C6338D7"
#End Region

#Region "Class Members"
    'Declare frequently used objects
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    ''' <summary>
    ''' Supplies the layer-picking wrapper and the selection helpers used by both worker methods.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    ''' <summary>
    ''' Used in MuskingumParamWk on the River dataset just before the edit session starts.
    ''' </summary>
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
#End Region

#Region "Class Methods"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook

        ' Creating HMSConfig runs the configuration load before the help settings below are read.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Muskingum-Cunge and Kinematic Wave Parameters"
        m_message = "Muskingum-Cunge and Kinematic Wave Parameters"
        ' With the HMSConfig category this gives GARNEMEX-GeoHMS_Muskingum-Cunge and Kinematic
        ' Wave Parameters.
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        If Not ApConfig.apProgMgr Is Nothing Then
            ' The topic is looked up in the loaded configuration only when the framework manager
            ' exists, and an empty result falls back to the caption on the next line.
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MuskingumCunge", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
        End If
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        m_helpTopic = "Muskingum Cunge and Kinematic Wave Parameters"


    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_mousecursor = New MouseCursorClass

            'Set mouse cursor to hour glass
            m_mousecursor.SetCursor(2)
            MuskingumParamWp()

        Catch ex As Exception
            ' A message of exactly 20000 is not shown, matching the handling in
            ' HMSConfig.toggleHMSLegend.
            If StrComp(ex.Message, 20000, vbTextCompare) <> 0 Then
                MsgBox(ex.Message, vbInformation, m_caption)
            End If
        Finally

        End Try


    End Sub

    ''' <summary>
    ''' Collects and checks the River layer through the framework wrapper, then runs
    ''' MuskingumParamWk and reports its outcome. Any value of silent other than 0 suppresses the
    ''' completion and error boxes. Every failure ends here as a message box rather than being
    ''' passed on.
    ''' </summary>
    Private Sub MuskingumParamWp(Optional ByVal silent As Integer = 0)
        Dim unkColl As ApFramework9.dCollection
        Dim pApLayers As ApFramework9.ApLayers
        Dim errorNum As Long
        Dim title As String
        Dim params() As Object
        Dim TagParamsVariantArray() As Object

        Try
            ' Without the framework manager the wrapper request below cannot be built, so the
            ' command stops early.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim reqTagName1, addTagName11, addTagName12, addTagName13 As String
            Dim reqTagName2, addTagName21, addTagName22, addTagName23 As String
            Dim addTagName31, addTagName32 As String

            reqTagName1 = "River"
            addTagName11 = "1"
            addTagName12 = "0"
            addTagName13 = "0"

            reqTagName2 = "3"
            addTagName21 = "1"
            addTagName22 = ""
            addTagName23 = "River"

            addTagName31 = "River"
            addTagName32 = "River"

            'Define required tags and additional tags
            params = New Object() {reqTagName1, addTagName11, addTagName12, addTagName13, reqTagName2, addTagName21, addTagName22, addTagName23, addTagName31, addTagName32}

            title = "Muskingum-Cunge and Kinematic Wave Parameters"
            'Define a variant array and populate the required array values for function- GetParams Function Wrapper
            TagParamsVariantArray = New Object() {title, ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), _
            "", CStr(1), ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap), ApConfig.configNodeName}

            'Define the Collection and populate the collection with tags, features and features that need to be auto populated.
            Dim TagParams As New Collection
            ' One entry for each River field the command uses. The field tags here must match
            ' those looked up with GetApFieldByTagName in MuskingumParamWk, so the two lists
            ' change together.
            With TagParams
                .Add("River,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
                .Add("River,CHNWIDTH, 0, 3, 14, 2, 1, ChnWidth, ChnWidth, ChnWidth")
                .Add("River,CHNSDSLP, 0, 3, 14, 2, 1, ChnSdSlp, ChnSdSlp, ChnSdSlp")
                .Add("River,CHNMANN, 0, 3, 14, 2, 1, ChnManN, ChnManN, ChnManN")
                .Add("River,CHNSHAPEMUSK, 0, 4, 12, 2, 1, ChnShapeMusk, ChnShapeMusk, ChnShapeMusk")
                .Add("River,CHNSHAPEKINE, 0, 4, 12, 2, 1, ChnShapeKine, ChnShapeKine, ChnShapeKine")
            End With

            'Call the GetApLayersByWrapper Function which validates the widgets on the form loaded in the wrapper and returns a Unk collection.
            unkColl = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, params, TagParamsVariantArray, TagParams)

            Dim errorMsg As String
            If unkColl Is Nothing Then
                errorMsg = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(errorMsg)
            End If

            ' Element 0 holds the chosen layers, and element 1 holds an ApError when no layers
            ' came back. Error number 20000 ends the command without a message.
            pApLayers = unkColl.GetValue(0)
            If pApLayers Is Nothing Then
                'Get the returned error
                Dim pApError As ApError = unkColl.GetValue(1)
                If Not pApError Is Nothing Then
                    errorMsg = "Problem with input themes.  Operation cancelled!"
                    If pApError.Number <> 20000 Then
                        errorMsg = pApError.toString + " " + errorMsg
                        Throw New System.ApplicationException(errorMsg)
                    Else
                        Exit Sub
                    End If
                End If

            Else
                If pApLayers.Count = 0 Then
                    errorMsg = "Problem with input layers,Operation cancelled!"
                    Throw New System.ApplicationException(errorMsg)
                End If
                ' A result of 20000 produces no message at all; 0 reports completion and any other
                ' value reports an error.
                errorNum = MuskingumParamWk(pApLayers, title)
                If errorNum <> 20000 Then
                    If errorNum = 0 Then
                        If silent = 0 Then
                            MsgBox("Muskingum-Cunge and Kinematic Wave parameter assignment is completed!", MsgBoxStyle.Information, title)
                        End If
                    Else
                        If silent = 0 Then
                            MsgBox("Error occurred while Muskingum-Cunge and Kinematic Wave parameter assignment!", MsgBoxStyle.Information, title)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "MuskingumParamWp")
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the River field indexes and passes the two shape fields' coded value domains to
    ''' the dialog. It then writes the dialog values into each feature from the selection cursor and
    ''' saves the whole run as one edit. A blank or non-numeric width, slope or n box, or an empty
    ''' shape choice, leaves that field unchanged; width 12.5 with slope blank sets CHNWIDTH to 12.5
    ''' and keeps each CHNSDSLP. Returns 0 after saving and 20000 if the dialog closes without OK,
    ''' while any error undoes the session's edits and is rethrown.
    ''' </summary>
    Public Function MuskingumParamWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        'Declare cursors
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pStepProgessor As IStepProgressor
        Dim width As Double
        Dim slope As Double
        Dim n As Double
        Dim ShapeFieldIndexMusk, ShapeFieldIndexKine, widthFieldIndex, slopeFieldIndex, nFieldIndex As Long
        Dim pApLayer As ApFramework9.ApLayer
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFtrClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim codedValueDomainMusk, codedValueDomainKine As ICodedValueDomain
        Dim statusBar As IStatusBar
        Dim pFeature As IFeature
        Dim pField As IField
        Dim errorMsg As String
        Dim pDataSet As IDataset
        Dim IDValue As Object
        Dim countid, i As Long
        Dim pWorkspace As IWorkspace
        Dim selectionCount As System.Int64
        Dim pSelectionSet As ISelectionSet
        Dim bSelection As Boolean
        Dim editStarted As Boolean = False

        Try
            'Get the user input
            With apLayers
                pApLayer = .GetApLayerByTagName("River")
            End With
            pFeatureLayer = pApLayer.pLayer
            pFtrClass = pFeatureLayer.FeatureClass
            ' Indexes are recomputed against this feature class before any lookup, so the indexes
            ' read next match its fields.
            pApLayer.Fields.UpdateFieldsIndex(pFtrClass)
            widthFieldIndex = pApLayer.Fields.GetApFieldByTagName("CHNWIDTH").index
            slopeFieldIndex = pApLayer.Fields.GetApFieldByTagName("CHNSDSLP").index
            nFieldIndex = pApLayer.Fields.GetApFieldByTagName("CHNMANN").index
            ShapeFieldIndexMusk = pApLayer.Fields.GetApFieldByTagName("CHNSHAPEMUSK").index
            ShapeFieldIndexKine = pApLayer.Fields.GetApFieldByTagName("CHNSHAPEKINE").index


            ' Each shape field's domain is read from the feature class so the dialog can list its
            ' coded values.
            pField = pFtrClass.Fields.Field(ShapeFieldIndexMusk)
            codedValueDomainMusk = pField.Domain
            pField = pFtrClass.Fields.Field(ShapeFieldIndexKine)
            codedValueDomainKine = pField.Domain

            ' A dialog left from an earlier run is closed before a new one is built from both
            ' domains.
            If Not MuskingumForm Is Nothing Then
                MuskingumForm.Close()
            End If

            MuskingumForm = New frmMuskingumParam(codedValueDomainKine, codedValueDomainMusk)
            MuskingumForm.ShowDialog()

            If MuskingumForm Is Nothing Then
                MuskingumParamWk = 20000
                Exit Function
            Else
                If MuskingumForm.m_bok = False Then
                    MuskingumParamWk = 20000
                    Exit Function
                End If
                ' A box is converted only when its text is numeric; otherwise the variable stays 0
                ' and the loop below also skips that field.
                If IsNumeric(MuskingumForm.txtwidth.Text) Then
                    width = MuskingumForm.txtwidth.Text
                End If
                If IsNumeric(MuskingumForm.txtSlope.Text) Then
                    slope = MuskingumForm.txtSlope.Text
                End If
                If IsNumeric(MuskingumForm.txtN.Text) Then
                    n = MuskingumForm.txtN.Text
                End If
            End If

            Dim retval As System.Int64

            'Get the selection set from layer
            retval = m_hmsFunctions.GetSelectionFeatureLayer(pFeatureLayer, pFeatureCursor, selectionCount, pSelectionSet, bSelection)

            ' A non-zero return stops the command before any edit session is opened.
            If retval <> 0 Then
                errorMsg = "Could not get the selection set for " + pApLayer.Name + ",Operation cancelled!"
                Throw New System.ApplicationException(errorMsg)
            End If

            'Initialize progress dialog/ status bar
            statusBar = m_app.StatusBar
            pStepProgessor = statusBar.ProgressBar
            pStepProgessor.Show()
            ' The progress bar is ranged and stepped only when more than one feature will be
            ' processed.
            If selectionCount > 1 Then
                pStepProgessor.MaxRange = selectionCount
                pStepProgessor.MinRange = 0
                pStepProgessor.Message = "Assigning Muskingum Parameters."
                pStepProgessor.StepValue = 1
                pStepProgessor.Position = 0
            End If
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Assigning Muskingum Parameters.."

            pDataSet = pFtrClass
            pWorkspace = pDataSet.Workspace

            'Non versioned editing
            m_utilsGen.Try2RegisterAsVersioned(pDataSet, True)

            'Start Editing
            ApConfig.Editor.StartEditing(pWorkspace)
            editStarted = True
            ' Every Store in the loop falls inside this single operation, so the run is saved or
            ' discarded as a whole.
            ApConfig.Editor.StartOperation()

            'Define the CancelTracker
            Dim pCancelTracker As ESRI.ArcGIS.esriSystem.ITrackCancel = New ESRI.ArcGIS.Display.CancelTrackerClass

            countid = 0
            i = pApLayer.Fields.GetApFieldByTagName("HYDROID").index

            Dim shapeCodeMuskX As String, shapeCodeKineX As String
            m_mousecursor.SetCursor(2)
            pFeature = pFeatureCursor.NextFeature

            'first get the domain codes
            shapeCodeMuskX = HMSFunctions.ReturnCodedValueDomainCode2(MuskingumForm.MuskingumShapeDomain, MuskingumForm.cboMuskingumShape.Text)
            shapeCodeKineX = HMSFunctions.ReturnCodedValueDomainCode2(MuskingumForm.KinematicShapeDomain, MuskingumForm.cboKinematicShape.Text)

            While Not pFeature Is Nothing
                'Check if operation is canceled by the user
                countid = countid + 1
                ' Checked once per feature; a cancel throws, and the handler discards every store
                ' already made in this session.
                If Not pCancelTracker.Continue Then
                    errorMsg = "Operation cancelled by the user!"
                    Throw New System.ApplicationException(errorMsg)
                End If

                'Check whether HydroID is null or not
                IDValue = pFeature.Value(i)
                ' One feature with a null HydroID aborts the run, and the edits to the features
                ' before it are discarded with it.
                If IsDBNull(IDValue) Then
                    errorMsg = "Null HydroID found for " + pApLayer.Alias + " layer!"
                    Throw New System.ApplicationException(errorMsg)
                End If

                'Insert the values in ChnWidth, ChnSdSlp, ChnMann
                If IsNumeric(MuskingumForm.txtwidth.Text) Then
                    pFeature.Value(widthFieldIndex) = width
                End If
                If IsNumeric(MuskingumForm.txtSlope.Text) Then
                    pFeature.Value(slopeFieldIndex) = slope
                End If
                If IsNumeric(MuskingumForm.txtN.Text) Then
                    pFeature.Value(nFieldIndex) = n
                End If

                If shapeCodeMuskX <> "" Then
                    pFeature.Value(ShapeFieldIndexMusk) = shapeCodeMuskX
                End If

                If shapeCodeKineX <> "" Then
                    pFeature.Value(ShapeFieldIndexKine) = shapeCodeKineX
                End If


                ' The next feature is fetched only after this Store succeeds.
                pFeature.Store()
                pFeature = pFeatureCursor.NextFeature()

                If selectionCount > 1 Then
                    pStepProgessor.Step()
                    pStepProgessor.Message = "Assigning Muskingum Parameters" + CStr(countid) + ".. Hit Esc to Cancel"
                End If
            End While

            ' The dialog is closed and cleared before StopEditing(True) saves the edits.
            MuskingumForm.Close()
            MuskingumForm = Nothing
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            MuskingumParamWk = 0
            'Reselect the originally selected features
            If bSelection = False Then
                Call m_hmsFunctions.ReAssignSelectionSet(m_map, pFeatureLayer, pSelectionSet)
            End If

        Catch ex As Exception
            ' Edits are undone only when this command opened the session, so errors raised before
            ' StartEditing skip this. 20003 is set, but the rethrow means callers receive the
            ' exception instead.
            If editStarted AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            MuskingumParamWk = 20003
            Throw ex
        Finally
            ' Runs on success and on failure: hides the progress bar, redraws the view and
            ' releases the cursors.
            If Not pStepProgessor Is Nothing Then
                pStepProgessor.Hide()
            End If
            m_activeview.Refresh()
            If Not pFeatureCursor Is Nothing Then
                ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

        End Try

    End Function
#End Region
End Class
End Namespace
