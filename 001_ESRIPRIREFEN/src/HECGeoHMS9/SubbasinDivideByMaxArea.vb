' Implements an ArcMap command that splits subbasin polygons so that none drains more than a
' user-chosen number of flow-accumulation cells. OnCreate stores the application and document and
' sets the button's captions. OnClick checks that the document is saved, resolves the help topic
' once, then calls the wrapper SubBasinDivideByMaxAreaWp. The wrapper declares and resolves the
' required layers and fields through the framework, then passes them to SubBasinDivideByMaxAreaWk.
' That worker opens an edit session, asks for the maximum area in a dialog, and runs
' HMSFunctions.SubbasinDivideByMaxCells.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Utility

Imports ApFramework9
Imports ApUniqueIDMgr
Imports ApUniqueIDMgrExt

Imports ESRI.PRIREFEN.ApHydro

Namespace HECGeoHMS9
    ''' <summary>
    ''' Exposes the command as a COM class whose class, interface and events identities come from
    ''' the three constants below.
    ''' </summary>
    <ComClass(SubbasinDivideByMaxArea.ClassId, SubbasinDivideByMaxArea.InterfaceId, SubbasinDivideByMaxArea.EventsId)> _
    Public Class SubbasinDivideByMaxArea
        Inherits BaseCommand

#Region "COM GUIDs"
        ''' <summary>
        ''' These identifiers are fixed COM registration keys; changing any of them makes the
        ''' command register as a different component.
        ''' </summary>
        Public Const ClassId As String = "14a7b6e8-18b7-426a-8528-d4392b5ed49b"
        Public Const InterfaceId As String = "fc5c5a91-d325-497a-a195-8d43722db8e9"
        Public Const EventsId As String = "14d76bba-6d0a-4ed8-aeb6-c2a6cff437a7"
#End Region

        ''' <summary>
        ''' Set in OnCreate from the hook and shared by OnClick and the worker for document access,
        ''' configuration and the split call.
        ''' </summary>
        Private m_app As IApplication
        Private m_editor As IEditor
        Private m_doc As IMxDocument
        Private m_map As IMap
        Private m_mousecursor As IMouseCursor
        ''' <summary>
        ''' Built once in OnCreate; supplies the tools category and is passed on to the division
        ''' routine.
        ''' </summary>
        Private m_hmsConfig As HMSConfig

        Private m_hmsFunctions As New HMSFunctions
        ''' <summary>
        ''' Cached help topic, empty until the first click resolves it from configuration.
        ''' </summary>
        Private m_helpTopic As String
        Private m_utilsGen As New ApUtilsGen

        '#Region "Component Category Registration"
        <ComRegisterFunction()> _
        Public Shared Sub Reg(ByVal regKey As String)
            ' Adds the command to the ArcMap command category so it shows up in the customize
            ' dialog after COM registration.
            MxCommands.Register(regKey)
        End Sub

        <ComUnregisterFunction()> _
        Public Shared Sub Unreg(ByVal regKey As String)
            ' Removes the ArcMap category entry that Reg added when the assembly is unregistered.
            MxCommands.Unregister(regKey)
        End Sub

        'Initialize all the variables used by other methods
        Public Overrides Sub OnCreate(ByVal hook As Object)
            Try
                ' The hook is the host application; its document is kept so OnClick can read the
                ' focus map on each run.
                m_app = hook
                m_doc = CType(m_app.Document, MxDocument)
                m_hmsConfig = New HMSConfig(m_app, True, "hms")
                m_category = m_hmsConfig.ToolsCategory
                m_caption = "Subbasin Divide by Maximum Area"
                m_message = "Subbasin Divide by Maximum Area"
                ' The internal name joins the tools category and the caption with an underscore.
                m_name = m_category & "_" & m_caption
                m_toolTip = m_caption
                m_helpFile = ApConfig.helpFileName
                m_mousecursor = New MouseCursor
            Catch ex As Exception
            End Try
        End Sub

        'Implement a button with a helpfile and context id and _
        'display a wait cursor when the tool is executing
        Public Overrides Sub OnClick()
            Try
                m_map = m_doc.FocusMap
                ' An unsaved document aborts the run by throwing the message "20000", which the
                ' handler below recognises and does not display.
                If (m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) = False) Then
                    Dim myErrNum As String = 20000
                    Throw New ApplicationException(myErrNum)
                End If

                ' The lookup runs only while the topic is empty, so after the first click the
                ' cached value is reused.
                If (m_helpTopic = "") Then
                    m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "Subbasin Divide by Maximum Area", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")

                    ' When configuration has no topic, the caption is used, so the help link below
                    ' is never built from an empty topic.
                    m_helpTopic = CType(IIf(m_helpTopic = "", m_caption, m_helpTopic), String)
                End If

                Me.m_mousecursor.SetCursor(2)
                SubBasinDivideByMaxAreaWp(0)
            Catch ex As Exception
                ' Only messages other than the "20000" sentinel reach the user, so a cancelled
                ' save check ends quietly.
                If ((StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0)) Then
                    MsgBox(ex.Message, vbInformation, m_caption)
                End If
            Finally
            End Try
        End Sub

        ''' <summary>
        ''' When silent is 0 a non-empty result is shown in a message box; any other value
        ''' suppresses it.
        ''' </summary>
        Private Sub SubBasinDivideByMaxAreaWp(ByVal silent As Integer)
            Dim errorDesc As String
            Dim errHandler As ApError

            Dim apLayersActive As ApLayers
            Dim pApLayer As ApLayer
            Dim pApFields As ApFields
            Dim pApField As ApField
            Try
                ' The layer resolution below depends on the framework's program manager, so
                ' nothing can run until it is loaded.
                If ApConfig.apProgMgr Is Nothing Then
                    MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                    Exit Sub
                End If

                apLayersActive = New ApLayers
                'Add User Interface for subbasin divisions (use hec-1 template
                pApLayer = apLayersActive.Create("Subbasin", True, 0, , , esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple)
                apLayersActive.Add(pApLayer, pApLayer.TagName)
                'addd fields to the active layer to make sure that the template is followed
                pApFields = pApLayer.Fields
                'required fields
                pApField = pApFields.Create("HYDROID", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeInteger)
                pApFields.Add(pApField, pApField.TagName)
                pApField = pApFields.Create("HIDORG", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeInteger, "HIDORG", "HIDORG", 8, , "HIDORG")
                pApFields.Add(pApField, pApField.TagName)
                pApField = pApFields.Create("HIDNEW", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeInteger, "HIDNEW", "HIDNEW", 8, , "HIDNEW")
                pApFields.Add(pApField, pApField.TagName)
                pApField = pApFields.Create("STATUS", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeInteger, "STATUS", "STATUS", 4, , "STATUS")
                pApFields.Add(pApField, pApField.TagName)
                'Add 16-Aug-2006 for enhanced tag
                pApField = pApFields.Create("DATETIME", ApFieldMustExist.apFieldMustExist, esriFieldType.esriFieldTypeString, "DATETIME", "DATETIME", 24, , "DATETIME")
                pApFields.Add(pApField, pApField.TagName)

                apLayersActive.Add(pApLayer, pApLayer.TagName)
                'Add flow direction
                pApLayer = apLayersActive.Create("FlowDirGrid", True, 1)
                apLayersActive.Add(pApLayer, pApLayer.TagName)
                'Add flow accumulation
                pApLayer = apLayersActive.Create("FlowAccGrid", True, 1)
                apLayersActive.Add(pApLayer, pApLayer.TagName)
                'Add stream link
                pApLayer = apLayersActive.Create("StreamLink", True, 1)
                apLayersActive.Add(pApLayer, pApLayer.TagName)
                'Add Project Point
                pApLayer = apLayersActive.Create("ProjectPoint", True, 0)
                apLayersActive.Add(pApLayer, pApLayer.TagName)
                'Add river
                pApLayer = apLayersActive.Create("River", True, 0, , , esriGeometryType.esriGeometryPolyline)
                apLayersActive.Add(pApLayer, pApLayer.TagName)

                Dim collAreasUsed As dCollection
                collAreasUsed = New dCollection
                ' Parameters for the framework are keyed by resource strings. The help path turns
                ' spaces in the topic into underscores, so the default topic "Subbasin Divide by
                ' Maximum Area" becomes "Subbasin_Divide_by_Maximum_Area".
                collAreasUsed.Add(Caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apkCaption))
                collAreasUsed.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpFile))
                collAreasUsed.Add("", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic))
                collAreasUsed.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apkProgDebug))
                collAreasUsed.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apkMapName))
                collAreasUsed.Add(ApConfig.configNodeName("HECGeoHMS.xml"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apkConfigNodeName))

                ' The same collection variable is reused for the reply, which holds the resolved
                ' layers under key "0" and an error object under key "1".
                collAreasUsed = ApConfig.apProgMgr.GetApLayersByCollection(apLayersActive, collAreasUsed)

                If (collAreasUsed Is Nothing) Then
                    Dim myErrDesc As String
                    myErrDesc = "Problem with input themes.  Operation cancelled!"
                    Dim myError As ApplicationException = New ApplicationException(myErrDesc)
                    Throw myError
                End If

                apLayersActive = CType(collAreasUsed.GetValue("0"), ApLayers)
                If (apLayersActive Is Nothing) Then
                    ' With no resolved layers, error number 20000 means a quiet cancel. Any other
                    ' error is reported with its text. If there is no error object, the method
                    ' falls through without doing anything.
                    errHandler = collAreasUsed.GetValue("1")
                    If Not (errHandler Is Nothing) Then
                        errorDesc = "Problem with input themes.  Operation cancelled!"
                        If (errHandler.Number <> 20000) Then
                            errorDesc = errHandler.toString & " " & errorDesc
                            Dim myError As ApplicationException = New ApplicationException(errorDesc)
                            Throw myError
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    ' An empty but non-null layer set is treated as an input failure rather than a
                    ' cancel.
                    If (apLayersActive.Count = 0) Then
                        errorDesc = "Problem with input layers,Operation cancelled!"
                        Dim myError As ApplicationException = New ApplicationException(errorDesc)
                        Throw myError
                    End If

                    Dim myResult As String

                    myResult = SubBasinDivideByMaxAreaWk(apLayersActive, Caption)
                    ' An empty result means the dialog was cancelled, so no box is shown in that
                    ' case either.
                    If ((myResult <> "") AndAlso silent = 0) Then MsgBox(myResult, vbInformation, Caption)
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Information, "SubBasinDivideByMaxAreaWp")
            End Try
        End Sub


        ''' <summary>
        ''' Returns a message for the caller to show: a success text, the error text from the split,
        ''' the exception text, or an empty string when the user cancels.
        ''' </summary>
        Function SubBasinDivideByMaxAreaWk(ByVal apLayers As ApLayers, ByVal title As String) As String
            Dim pApLayer As ApLayer
            Dim pApLayerFlowAcc As ApLayer
            Dim pApFeatureLayer As IFeatureLayer
            Dim pApFeatureClass As IFeatureClass
            Dim pDataset As IDataset
            Dim pWorkspace As IWorkspace

            Dim cellSize As Double
            Dim overriden As Double
            Dim pRasterStatistics As IRasterStatistics

            Dim pSpaceRef As ISpatialReference
            Dim errMsg As String

            Dim streamThresholdValue As Long

            Dim dblOne As Double

            Dim pGeoDataset As IGeoDataset
            Dim pRasterLayer As IRasterLayer
            Dim pThresholdForm As frmStreamThreshold

            Try
                'Setup input output datasets
                pApLayer = apLayers.GetApLayerByTagName("Subbasin")
                pApFeatureLayer = pApLayer.pLayer
                pApFeatureClass = pApFeatureLayer.FeatureClass
                pDataset = pApFeatureClass
                pWorkspace = pDataset.Workspace
                ' The edit session opens before any other step, so every exit path below closes
                ' it, discarding edits on cancel and on exceptions.
                ApConfig.startEditor(pWorkspace, Nothing)

                pApLayerFlowAcc = apLayers.GetApLayerByTagName("FlowAccGrid")
                pRasterLayer = pApLayerFlowAcc.pLayer
                pGeoDataset = pRasterLayer.Raster
                ' errMsg receives any raster-helper message here but is overwritten by the split
                ' call's result before it is read.
                cellSize = RasterHelper.GetMeanCellSize(CType(pGeoDataset, IRaster), errMsg)
                pRasterStatistics = RasterHelper.GetRasterStatistics(CType(pGeoDataset, IRaster), errMsg)
                If (Not (pRasterStatistics Is Nothing)) Then
                    ' The largest flow-accumulation value is the cell count of the biggest
                    ' drainage area and scales the dialog's default. It stays 0 when no statistics
                    ' are returned.
                    overriden = pRasterStatistics.Maximum
                End If
                pSpaceRef = pGeoDataset.SpatialReference

                ' Only one threshold form is tracked in the shared slot, so any open one is closed
                ' before a new one replaces it.
                If Not HMSThresholdForms.ThresholdForm Is Nothing Then
                    HMSThresholdForms.ThresholdForm.Close()
                End If
                Dim thresholdStr As String
                thresholdStr = pApLayer.GetTagValue("Threshold")
                ' A positive project threshold sets the default to 1.5 times that threshold as a
                ' fraction of the maximum. For example, a threshold of 1000 with a maximum of
                ' 50000 gives 0.03, and the dialog receives 1500 cells. Otherwise the default is
                ' 0.01, which is 500 cells for that maximum.
                If IsNumeric(thresholdStr) Then
                    If (CType(thresholdStr, Long) > 0) Then
                        dblOne = CType(thresholdStr, Long) * 1.5 / overriden
                    Else
                        dblOne = 0.01
                    End If
                Else
                    dblOne = 0.01
                End If
                'initialize an instance of the thresholdForm
                pThresholdForm = New frmStreamThreshold(pSpaceRef, overriden * dblOne, dblOne, cellSize)
                pThresholdForm.lblHeader.Text = "Specify Maximum Subbasin Area"
                pThresholdForm.Text = m_caption
                ' The tooltip quoting the project threshold is added only when the Subbasin layer
                ' carries a threshold tag.
                If (thresholdStr <> "") Then pThresholdForm.tltpHeader.SetToolTip(pThresholdForm.lblHeader, "Head Subbasins beyond the most upstream river point will not be split!" & Chr(13) & Chr(10) & "Use a value greater than the project threshold (" & thresholdStr & ").")
                HMSThresholdForms.ThresholdForm = pThresholdForm
                HMSThresholdForms.ThresholdForm.ShowDialog()
                ' A cleared shared form after the modal dialog returns is treated as a cancel:
                ' edits are discarded and an empty result is returned.
                If (HMSThresholdForms.ThresholdForm Is Nothing) Then
                    ApConfig.stopEditor(pWorkspace, False, "")
                    SubBasinDivideByMaxAreaWk = ""
                Else
                    ' A cell count that is not numeric throws here, and the handler below then
                    ' discards the edits and returns the exception text.
                    streamThresholdValue = CType(HMSThresholdForms.ThresholdForm.txtNumberofCells.Text, Long)
                    If IsNumeric(streamThresholdValue) Then
                        Me.m_mousecursor.SetCursor(2)
                        ' The split works on the whole resolved layer set; its return value is
                        ' empty on success and otherwise holds the error text.
                        errMsg = HMSFunctions.SubbasinDivideByMaxCells(apLayers, m_app, streamThresholdValue, m_hmsConfig, title)
                    End If

                    ' The session is closed with True here, in contrast with the False used on
                    ' cancel and on exceptions.
                    ApConfig.stopEditor(pWorkspace, True, "")
                    If errMsg = "" Then
                        SubBasinDivideByMaxAreaWk = "Splitting subbasins to limit maximum area successfully completed!"
                    Else
                        SubBasinDivideByMaxAreaWk = errMsg
                    End If
                End If
            Catch ex As Exception
                ' pWorkspace is still Nothing if the failure happened before the Subbasin
                ' workspace was read.
                ApConfig.stopEditor(pWorkspace, False, "")
                SubBasinDivideByMaxAreaWk = ex.ToString
            Finally
                ' Pending window messages are processed, then collection and finalizers are
                ' forced, so that runtime wrappers for the COM raster and feature objects used
                ' here are finalized before the command returns.
                System.Windows.Forms.Application.DoEvents()
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Function

    End Class

End Namespace
