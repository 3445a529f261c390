' Adds an ArcMap command that converts the feature layers listed by the user into rasters through
' the geoprocessing FeatureToRaster tool. OnCreate keeps the application hook and help settings,
' and OnClick checks that the document is saved, loads the HMS configuration and hands off to
' FeatureToRasterWp. That routine merges parameter fields from the configuration, shows a shared
' selection form, and reads its grid. It then sets the extent and cell size from an optional
' reference dataset and runs one conversion per grid row. Messages from every failed run are
' gathered into one report.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display

Imports ApFramework9

Namespace HECGeoHMS9
''' <summary>
''' The three GUIDs are the class, interface and event IDs; the first must match the ComClass class ID
''' below so COM registration and the category entry use the same CLSID.
''' </summary>
<ComClass("a14c5aa4-c01d-46ad-b3a0-2668c32f0aa5", "fe1ec3c4-6cda-4cce-b514-03a6e9861584", "968a4add-9da5-4953-9cbf-9a91966b1f8c")> _
<ProgId("ESRI.PRIREFEN.HECGeoHMS9.FeaturesToRaster")> _
Public Class FeaturesToRaster
    Implements ESRI.ArcGIS.SystemUI.ICommand

    ''' <summary>
    ''' Recreated on every click so each run reads the current "hms" configuration.
    ''' </summary>
    Dim m_hmsConfig As HMSConfig
    Dim m_hmsFunctions As HMSFunctions = New HMSFunctions

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Reset to the wait cursor before and after each tool run, because geoprocessing calls can
    ''' change the cursor.
    ''' </summary>
    Private m_mousecursor As MouseCursor
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen

    Private m_helpFile, m_helpTopic As String

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces print literal braces around the GUID, giving a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{a14c5aa4-...}, which is what MxCommands uses to file the class
        ' in the ArcMap commands category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "ICommand Members"

    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Return "Features to Rasters"
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
            Return "GeoHMS9"
        End Get
    End Property

    Public ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property HelpFile As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get
            Return m_helpFile
        End Get
    End Property

    Public ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Return "Features to Rasters"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Return "Features to Rasters"
        End Get
    End Property

    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        Try
            Try

                ' Stops quietly if the user does not save; the prompt text and the tooltip go to
                ' the shared utility that asks.
                If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Tooltip, False) Then Exit Sub

                m_hmsConfig = New HMSConfig(Nothing, True, "hms")

                m_doc = m_app.Document
                m_map = m_doc.FocusMap
                m_activeview = m_map

                m_mousecursor = New MouseCursorClass
                m_mousecursor.SetCursor(MouseCursorConstants.apcWait)

                ' The argument fills the silent parameter, which the conversion routine does not
                ' read.
                FeatureToRasterWp(0)


            Catch ex As Exception
                ' An exception carrying the user-ended-action marker means the user cancelled, so
                ' it is swallowed rather than reported; comparison ignores case.
                If StrComp(ex.Message, ApMessageConstants.apcUserEndedAction, CompareMethod.Text) <> 0 Then
                    MsgBox(ex.Message, MsgBoxStyle.Information, Caption)
                End If
            Finally

            End Try
        Catch ex As Exception
            ' Only failures outside the inner Try reach this handler, since the inner handler
            ' catches every exception raised inside it.
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        Try
            ' The hook is taken as the ArcMap IApplication; OnClick relies on this field being set
            ' before it runs.
            m_app = hook
            m_helpFile = ApConfig.helpFileName
            If Not ApConfig.apProgMgr Is Nothing Then
                ' Looked up only when the program manager exists; otherwise the topic stays empty
                ' and the next line falls back to the caption.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "GenerateCNLayer", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
            End If

            m_helpTopic = CStr(IIf(m_helpTopic = "", Caption, m_helpTopic))

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Return "Convert Features to Rasters"
        End Get
    End Property

#End Region

    Private Sub FeatureToRasterWp(ByVal silent As Integer)
        Try
            Dim strMessage As String
            Dim apFlds10 As ApFields

            Dim lMethodIndx As Integer
            Dim Indx As Integer
            Dim IndxMsg As Integer
            Dim apNodeMethods, apNodeMethod, apNodeFlds10 As MSXML2.IXMLDOMNode
            Dim apFlds199, apFlds, paramFlds10, pFlds As ApFields
            Dim strAddFld, strID, strTypeID As String
            Dim paramFld10, paramFld, pFld As ApField

            ' Common parameter fields shared by all subbasin loss methods.
            apNodeFlds10 = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "SubbasinParams", "CommonParams/ApFields[@TagName='ApFields']", "")

            If Not apNodeFlds10 Is Nothing Then apFlds199 = ApConfig.apProgMgr.GetApFields(apNodeFlds10)

            apNodeMethods = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName(""), "SubbasinParams", "LossMethods", "")

            If Not apNodeMethods Is Nothing Then
                ' Every child marked Current="True" is read, so if several are marked, the last
                ' one's fields win.
                For lMethodIndx = 0 To apNodeMethods.childNodes.length - 1
                    apNodeMethod = apNodeMethods.childNodes.Item(lMethodIndx)
                    If apNodeMethod.attributes.getNamedItem("Current").Text = "True" Then
                        apNodeFlds10 = apNodeMethod.selectSingleNode("ApFields[@TagName='ApFields']")
                        If Not apNodeFlds10 Is Nothing Then apFlds10 = ApConfig.apProgMgr.GetApFields(apNodeFlds10)
                    End If
                Next lMethodIndx
            End If

            ' Both lists missing means the configuration has neither common nor method fields, and
            ' there is nothing to offer the form.
            If apFlds10 Is Nothing And apFlds199 Is Nothing Then
                MsgBox("SubbasinParams node under ApFunctions not defined correctly!")
                Exit Sub
            End If

            If Not apFlds10 Is Nothing Then
                ' With no common list, the method list itself becomes the result; the loop below
                ' then finds every tag already present and adds nothing.
                If apFlds199 Is Nothing Then apFlds199 = apFlds10

                ' Merge rule: a method field is added only when its tag is not already in the
                ' common list, so on a duplicate tag the common field is kept.
                For Each paramFld10 In apFlds10
                    paramFld = apFlds199.GetApFieldByTagName(paramFld10.TagName)
                    If paramFld Is Nothing Then
                        apFlds199.Add(paramFld10, paramFld10.TagName)
                    End If
                Next

            End If

            ' The form is held in a shared slot and reused. A reused form keeps whatever value the
            ' shared m_paramFields field last held, because the field list is assigned only when a
            ' new form is built.
            If Not HMSFeaturesToRasterForms.FeaturesSelection Is Nothing Then
                HMSFeaturesToRasterForms.FeaturesSelection.ShowDialog()
            Else
                Dim m_FeaturesSelectioForm As New frmFeaturesToRaster
                frmFeaturesToRaster.m_paramFields = apFlds199
                HMSFeaturesToRasterForms.FeaturesSelection = m_FeaturesSelectioForm
                HMSFeaturesToRasterForms.FeaturesSelection.ShowDialog()
            End If

            ' If the shared form reference has been cleared by the time the dialog closes, no
            ' conversion is attempted.
            If HMSFeaturesToRasterForms.FeaturesSelection Is Nothing Then Exit Sub

            Dim lyrColl As ApLayers = New ApLayersClass
            Dim gpUtils As ESRI.ArcGIS.Geoprocessing.IGPUtilities
            Dim cellSize As String
            Dim newLayer As ApLayer
            Dim gp As ESRI.ArcGIS.Geoprocessing.Geoprocessor
            Dim gpResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
            Dim strIsExecuted As Boolean
            Dim fullPath As String


            'Create raster layers
            For Indx = 0 To CInt(HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows.Count) - 2
                strID = HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows(Indx).Cells(0).Value
                strTypeID = HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows(Indx).Cells(3).Value
                newLayer = lyrColl.Create(strID, , , , , , , , strTypeID)
                lyrColl.Add(newLayer, newLayer.TagName)
            Next

            gpUtils = New ESRI.ArcGIS.Geoprocessing.GPUtilities

            gp = New ESRI.ArcGIS.Geoprocessing.Geoprocessor()

            Dim rasterDS As ESRI.ArcGIS.Geodatabase.IDataset
            Dim geoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset

            Dim sNewRefRaster As String = HMSFeaturesToRasterForms.FeaturesSelection.txtRefRaster.Text
            cellSize = HMSFeaturesToRasterForms.FeaturesSelection.txtCellsize.Text

            ' A non-numeric entry is blanked so that a reference raster can supply the size, or
            ' the tool receives an empty argument.
            If Not IsNumeric(cellSize) Then cellSize = ""

            If sNewRefRaster <> "" Then
                Try
                    ' An unreadable location is ignored: rasterDS stays Nothing and no extent is
                    ' set.
                    rasterDS = gpUtils.OpenDatasetFromLocation(sNewRefRaster)
                Catch ex As Exception
                End Try
                If Not rasterDS Is Nothing Then

                    geoDS = rasterDS

                    Dim newExtent As IEnvelope = geoDS.Extent
                    ' Builds the four-number extent "XMin YMin XMax YMax"; an envelope from 0,0 to
                    ' 100,200 gives "0 0 100 200".
                    Dim strExtent As String = CStr(newExtent.XMin) & " " & CStr(newExtent.YMin) & " " & CStr(newExtent.XMax) & " " & CStr(newExtent.YMax)
                    If TypeOf rasterDS Is IRasterDataset Then
                        Dim sExtent2 As String = strExtent & " " & sNewRefRaster
                        Dim rasterDes As IRasterDataset = rasterDS
                        ' A default raster is needed here because the mean cell size is measured
                        ' on a raster rather than on the dataset.
                        geoDS = rasterDes.CreateDefaultRaster
                        If cellSize = "" Then
                            cellSize = CStr(RasterHelper.GetMeanCellSize(geoDS, strMessage))
                        End If
                        Try
                            ' Tries the extent with the reference raster path appended first. If
                            ' the environment rejects that form, the plain four numbers are used,
                            ' and a failure of both is ignored.
                            gp.SetEnvironmentValue("extent", sExtent2)
                        Catch ex As Exception
                            Try
                                gp.SetEnvironmentValue("extent", strExtent)
                            Catch exi As Exception
                            End Try
                        End Try
                    Else
                        Try
                            gp.SetEnvironmentValue("extent", strExtent)
                        Catch exi As Exception
                        End Try
                    End If


                End If
            End If

            ' Output folder configured for rasters of the current map; every output path below is
            ' this folder plus a layer name.
            fullPath = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName(""), ApConfig.apProgMgr.GetElementName(m_map))
            ' Keeps the previous AddOutputsToMap setting so it can be restored after the loop,
            ' while outputs are added to the map meanwhile.
            strIsExecuted = gp.AddOutputsToMap
            gp.AddOutputsToMap = True

            Dim guid As New UID
            guid.Value = "esriGeoprocessingUI.GPCommandLineCmd"

            ' Looks up the geoprocessing command-line command by its UID. It is executed once
            ' before the conversions and again only when every run succeeded.
            Dim command As ICommandItem = m_app.Document.CommandBars.Find(guid, False, False)

            command.Execute()


            For Indx = 0 To CInt(HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows.Count) - 2
                strID = HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows(Indx).Cells(0).Value
                ' Despite the variable name, cell 1 is passed as the tool's first argument, its
                ' input features, with cell 2 as the value field.
                Dim outRaster As String = HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows(Indx).Cells(1).Value
                Dim Field As String = HMSFeaturesToRasterForms.FeaturesSelection.dgrdFeatures.Rows(Indx).Cells(2).Value
                newLayer = lyrColl.GetApLayerByTagName(strID)

                Dim args As IVariantArray = New VarArrayClass

                args.Add(outRaster)
                args.Add(Field)
                ' Output raster path: for a folder C:\out and a layer named Dem, this gives
                ' C:\out\Dem.
                args.Add(fullPath & "\" & newLayer.Name)
                args.Add(cellSize)
                m_mousecursor.SetCursor(MouseCursorConstants.apcWait)
                m_app.StatusBar.Message(0) = "Creating " & fullPath & "\" & newLayer.Name
                Try
                    ' A thrown error is recorded and the loop moves on, so one failed row does not
                    ' stop the remaining conversions.
                    gpResult = gp.Execute("FeatureToRaster_conversion", args, Nothing)
                Catch ex As Exception
                    gpResult = Nothing
                    strMessage = strMessage & vbCrLf & ex.Message
                End Try
                m_mousecursor.SetCursor(MouseCursorConstants.apcWait)

                ' MaxSeverity above 1 means the tool reported an error, and then every one of its
                ' messages is appended; warnings alone add nothing.
                If Not gpResult Is Nothing AndAlso gpResult.MaxSeverity > 1 Then
                    For IndxMsg = 0 To gpResult.MessageCount - 1
                        strMessage = strMessage & vbCrLf & gpResult.GetMessage(IndxMsg)
                    Next
                End If
            Next

            gp.AddOutputsToMap = strIsExecuted

            ' Success is judged only by the collected message text being empty.
            If strMessage = "" Then
                MsgBox("Feature to raster conversion successfully completed!")
                command.Execute()
            Else
                MsgBox(strMessage)
            End If

        Catch ex As Exception
            ' Any failure of the whole routine, such as a missing form control or configuration
            ' node, ends here with a single message box.
            MsgBox(ex.Message, MsgBoxStyle.Information, "FeatureToRaster")
        End Try
    End Sub

End Class
End Namespace
