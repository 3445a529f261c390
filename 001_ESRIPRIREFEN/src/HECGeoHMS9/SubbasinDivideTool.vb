' ArcMap tool that splits a subbasin at a clicked point, or removes a project point on
' Shift+click. OnCreate sets the caption, cursor and configuration. OnClick binds the tool to the
' focus map, requires a saved document and sets up the progress manager. OnMouseUp resolves the
' layers, draws a temporary red "UserPnt" marker and requires the point to fall inside exactly one
' subbasin with a numeric HydroID. It then either removes nearby project points or opens an edit
' session on the river workspace, which stays open while HMSFunctions.doRiverSplit runs. OnClick
' must run before OnMouseUp, because OnMouseUp relies on m_map, m_activeview and m_progMgr set
' there.
Option Strict Off
Option Explicit On
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.Windows.forms
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9
Imports ApUniqueIDMgr
Imports System.Math


Namespace HECGeoHMS9
<ComClass(SubbasinDivideTool.ClassId, SubbasinDivideTool.InterfaceId, SubbasinDivideTool.EventsId)> _
Partial Public Class SubbasinDivideTool
	Inherits BaseTool

#Region "COM GUIDs"
	''' <summary>
	''' These COM identities feed the ComClass attribute and registration, so changing any of them
	''' breaks existing registrations of the tool.
	''' </summary>
	Public Const ClassId As String = "B44C724D-7830-49B0-8059-A6767D4C748F"
	Public Const InterfaceId As String = "BE5A630D-DABE-48C2-AA3B-2096A01DF5DA"
	Public Const EventsId As String = "40B890D4-90F0-4047-A05F-AD212216BF48"
#End Region

#Region "COM Registration Function(s)"
	''' <summary>
	''' Runs during COM registration and files the tool under the ArcMap commands category so it can
	''' be added from the customize dialog.
	''' </summary>
	<ComRegisterFunction()> _
	Public Shared Sub Reg(ByVal regKey As String)
		MxCommands.Register(regKey)
	End Sub

	''' <summary>
	''' Mirrors Reg and removes the category entry when the assembly is unregistered.
	''' </summary>
	<ComUnregisterFunction()> _
	Public Shared Sub Unreg(ByVal regKey As String)
		MxCommands.Unregister(regKey)
	End Sub
#End Region

	Friend WithEvents fileDlg As System.Windows.Forms.FolderBrowserDialog
	Private m_app As IApplication
	Private m_editor As IEditor
	Private m_doc As IMxDocument
	Private m_map As IMap
	Private m_activeview As IActiveView
	Private m_mousecursor As IMouseCursor
	''' <summary>
	''' Created in OnCreate; it supplies the tools category and is handed to the river split through
	''' the hashtable.
	''' </summary>
	Private m_hmsConfig As HMSConfig
	Private m_hmsFunctions As New HMSFunctions
	''' <summary>
	''' Graphics container of the focus map's view, refreshed on every OnClick.
	''' </summary>
	Private m_graphCon As IGraphicsContainer
	'---- the point to be inserted
	Private m_point As IPoint
	''' <summary>
	''' OnClick fills this from configuration, falling back to the caption, and then sets it to
	''' "Basin Subdivision"; FindLayers builds the help link from it.
	''' </summary>
	Private m_helpTopic As String
	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Private m_utilsGen As New ApUtilsGen
	''' <summary>
	''' Taken lazily from ApConfig.apProgMgr in OnClick; it provides resource strings, utilities and
	''' the debug level that controls cleanup.
	''' </summary>
	Private m_progMgr As ApProgWorkMgr
	''' <summary>
	''' Name of the focus map captured on each OnClick.
	''' </summary>
	Private m_MapName As String
	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	Private mxDoc_ActiveViewChangedEvt As IDocumentEvents_ActiveViewChangedEventHandler
	Private mxDoc_MapsChangeEvt As IDocumentEvents_MapsChangedEventHandler
	Private Sub MxDoc_ActiveViewChanged()
	End Sub
	Private Sub MxDoc_MapsChanged()
	End Sub
	''' <summary>
	''' Holds the HydroID value as text while OnMouseUp parses it.
	''' </summary>
	Private s As String

	Public Sub New()
	End Sub

	''' <summary>
	''' Runs once when ArcMap creates the tool; any exception is swallowed, so a failure here can
	''' leave the tool without its bitmap or category.
	''' </summary>
	Public Overrides Sub OnCreate(ByVal hook As Object)
		Try
			m_app = hook
			m_doc = CType(m_app.Document, MxDocument)
			Call RerouteEvents()

			' The HMS configuration's ToolsCategory becomes the toolbar category, and m_name joins
			' it to the caption with an underscore.
			m_hmsConfig = New HMSConfig(m_app, True, "hms")
			m_category = m_hmsConfig.ToolsCategory
			m_caption = "Subbasin Divide"
			m_message = "Click=Subdivide a Basin,Shift+Click=Remove Point."
			m_name = m_category & "_" & m_caption   'unique id, non-localizable (e.g. "MyCategory_ArcMapTool")
			m_toolTip = m_caption
			m_helpFile = ApConfig.helpFileName
			' The resource name must match the embedded bitmap's manifest name, including its
			' namespace prefix, or loading throws and OnCreate stops silently.
			m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.HECGeoHMS9.SubbasinDivide.bmp"))
			m_cursor = Cursors.Cross
			m_mousecursor = New MouseCursor
		Catch ex As Exception
		End Try
	End Sub

	Public Overrides Sub OnClick()
		Try
			Dim found As Boolean
			Dim msg As String

			m_map = m_doc.FocusMap
			m_MapName = m_map.Name
			m_activeview = m_map
			' An unsaved document aborts setup by throwing the 20000 message, which the Catch
			' below deliberately does not display.
			found = m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False)
			If found = False Then
				msg = CStr(20000)
				Throw New System.ApplicationException(msg)
			End If
			m_graphCon = m_activeview.GraphicsContainer

			' The manager is fetched only once and then reused by every later click.
			If m_progMgr Is Nothing Then m_progMgr = ApConfig.apProgMgr
			If m_helpTopic = "" Then
				m_helpTopic = m_progMgr.GetFunctionParam(ApConfig.configNodeName, "Subbasin Divide", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
				m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
			End If
			' Whatever the lookup above returned, the help topic used afterwards is this fixed
			' string.
			m_helpTopic = "Basin Subdivision"

			m_cursor = System.Windows.Forms.Cursors.WaitCursor
		Catch ex As Exception
			' Only messages other than the 20000 marker reach the user; the Finally restores the
			' cross cursor in every case.
			If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
				MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
			End If
		Finally
			m_cursor = Cursors.Cross
		End Try
	End Sub

	''' <summary>
	''' Handles each click on the map. Button 1 is the left button, and Shift is the ArcObjects
	''' modifier mask, where 1 means Shift alone.
	''' </summary>
	Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
		Dim msg As String
		Dim bOK As Boolean
		Dim fClass As IFeatureClass
		Dim sbFClass As IFeatureClass
		Dim pApLayers As ApLayers
		Dim apSubbasins As ApLayer
		Dim apStreams As ApLayer
		Dim apPoints As ApLayer
		Dim pApField As ApField
		Dim pDrainField As ApField
		Dim bmp As IDisplayTransformation
		Dim srchDist As Double
		Dim dCurWidth As Double
		Dim userColor As IColor
		Dim env As IEnvelope
		Dim pFeature As IFeature
		Dim pFeatureCursor As IFeatureCursor
		Dim pSpatialFilter As ISpatialFilter
		Dim dataset As IDataset
		Dim workspace As IWorkspace
		Dim bFinishedOK As Boolean
		Dim nStatus As Integer
		Dim hydroID As Long
		Dim nRemoved As Integer
		Dim ht As Hashtable

		Try
			'Create one tempPnt graphic element (multiple clicks) for both tasks
			'Current point graphic will be used for deletion and for split functions.
			Call m_utilsGen.RemoveElementsByName(m_map, "UserPnt")
			bOK = False
			' Other mouse buttons leave bOK false, so only the marker cleanup and the Finally
			' block run.
			If Button = 1 Then
				' If the layers are already valid they are reused. Otherwise FindLayers decides
				' the outcome: status 1 aborts silently, 0 continues and any other value reports a
				' layer setup error.
				If m_hmsFunctions.AllLayersOk(pApLayers) Then
					'A valid input need have been activated and user click in it.
					bOK = True
				Else
					'If layers have been found in FindLayers.
					nStatus = FindLayers(pApLayers)
					Select Case nStatus
						Case 1
							msg = CStr(20000)
							Throw New System.ApplicationException(msg)
						Case 0
						Case Else
							Throw New System.ApplicationException("Layers are not properly set.")
					End Select
					bOK = True
				End If
			End If
			If bOK = True Then
				' Converts the pixel position to map coordinates using the focus screen's display
				' transformation.
				bmp = CType(CType(m_app, IMxApplication).Display.FocusScreen, IScreenDisplay).DisplayTransformation
				m_point = bmp.ToMapPoint(X, Y)
				userColor = m_utilsGen.GetRGBColor(255, 0, 0)
				' Draws a red marker named "UserPnt" with size 6. It is removed at the start of
				' the next click and again in the Finally block.
				m_utilsGen.AddGraphicPoint(m_point, m_map, 6, userColor, 0, "UserPnt", True, 0, False)
				m_activeview.Refresh()

				apSubbasins = pApLayers.GetApLayerByTagName("Subbasin")
				apStreams = pApLayers.GetApLayerByTagName("River")
				apPoints = pApLayers.GetApLayerByTagName("ProjectPoint")

				'Make sure that a subbasin is selected (for Split only)
				srchDist = m_doc.SearchTolerance
				env = m_activeview.Extent
				' The search distance is never smaller than 1/450 of the visible extent. For
				' example, a 9000-unit wide view gives 20, so a configured tolerance of 5 becomes
				' 20.
				dCurWidth = env.Width / 450 '450 is the display width.
				If srchDist < dCurWidth Then srchDist = dCurWidth

				pSpatialFilter = New SpatialFilter
				sbFClass = CType(apSubbasins.pLayer, IFeatureLayer).FeatureClass
				fClass = CType(apStreams.pLayer, IFeatureLayer).FeatureClass

				' Within looks for subbasin polygons that contain the point. Zero matches or more
				' than one match both stop the click with a message.
				pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelWithin
				pSpatialFilter.GeometryField = sbFClass.ShapeFieldName
				pSpatialFilter.Geometry = m_point
				pFeatureCursor = sbFClass.Search(pSpatialFilter, False)

				pFeature = pFeatureCursor.NextFeature
				If pFeature Is Nothing Then
					MsgBox("No subbasin found for the split point. Please click within a subbasin!")
					' Exit Sub inside the Try still runs the Finally block, so the marker is
					' removed and COM objects are released.
					Exit Sub
				ElseIf sbFClass.FeatureCount(pSpatialFilter) > 1 Then
					MsgBox("Multiple subbasins found for the split point." & vbCrLf & "Zoom in further and click within a subbasin!")
					Exit Sub
				End If
				If Not pFeatureCursor Is Nothing Then
					System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
					pFeatureCursor = Nothing
				End If

				'Get the selected basin Id
				pApField = apSubbasins.Fields.GetApFieldByTagName("HYDROID")
				pDrainField = apStreams.Fields.GetApFieldByTagName("DRAINID")

				' Concatenating with "" turns a null field value into an empty string, which
				' TryParse rejects. A value of 1234 becomes "1234" and then 1234.
				s = "" & pFeature.Value(sbFClass.FindField(pApField.Name))
				If Not Int64.TryParse(s, hydroID) Then
					MsgBox("Null HydroID found for the subbasin!")
					Exit Sub
				End If

				' Only a plain Shift+click removes points. A combination such as Ctrl+Shift gives
				' 3 and falls through to the split.
				If Shift = 1 Then
					Dim pUPFClass As IFeatureClass
					Dim UPFeatureLayer As IFeatureLayer

					UPFeatureLayer = CType(apPoints.pLayer, IFeatureLayer)
					pUPFClass = UPFeatureLayer.FeatureClass
					msg = "Confirm to remove the selected point."
					' Removes ProjectPoint features that intersect the area within srchDist of the
					' click, after the user confirms, and uses the NAME field to identify them.
					nRemoved = m_hmsFunctions.RemoveFeaturesOnShape(m_point, pUPFClass, ApConfig.Editor, srchDist, True, msg, "Remove project point.", esriSpatialRelEnum.esriSpatialRelIntersects, "", "NAME")
					'Now remove the delineation point.
					Call m_progMgr.pUtils.RemoveElementsByName(m_map, "UserPnt")
					m_activeview.Refresh()
					Exit Sub
				End If

				bOK = False
				' The split edits data, so a missing editor or a failed edit-state check stops the
				' click before any edit session starts.
				If ApConfig.Editor Is Nothing Then
					MsgBox("Editor is not properly set.")
					Exit Sub
				End If
				bOK = m_progMgr.pUtils.ChkEditState(m_app)
				If bOK = False Then
					Exit Sub
				End If

				' The river feature class's workspace is the one put into editing. The Finally
				' block stops the editor only when this workspace has been assigned, so the Shift
				' path never reaches it.
				dataset = fClass
				workspace = dataset.Workspace
				ApConfig.startEditor(workspace, Nothing)

				bFinishedOK = False
				'               -----------------------------------
				'Ap_RiverSplit Task
				'               -----------------------------------
				ht = New Hashtable
				' These keys form the contract with doRiverSplit. The C_MSG entry also carries
				' back any message the split produces.
				ht.Add(HMSConfig.C_APPROGMGR, m_progMgr)
				ht.Add(HMSConfig.C_APPLICATION, m_app)
				ht.Add(HMSConfig.C_MAP, m_map)
				ht.Add(HMSConfig.C_HMSCONFIG, m_hmsConfig)
				ht.Add(HMSConfig.C_MSG, msg)
				ht.Add(HMSConfig.C_NAME, CStr(""))
				ht.Add(m_progMgr.GetResString(ApKeyConstants.apkApLayers), pApLayers)
				ht.Add("ISBATCH", False)
				ht.Add("USERPNT", m_point)
				'SnapFeaturesToUserPoint will use a greater value than user-defined search distance.
				'Include "1.05" factor in reserve.
				ht.Add("SEARCHDIST", srchDist * 1.05)
				'==============================================
				m_mousecursor.SetCursor(2)
				' The result decides whether the Finally block saves or aborts the edits. For
				' example, a search distance of 20 reaches the split as 21.
				bFinishedOK = HMSFunctions.doRiverSplit(ht)
				'==========================================
				msg = ht.Item(HMSConfig.C_MSG)
				' A non-empty message returned by the split is shown to the user.
				If msg <> "" Then ApConfigBasic.ShowMsg(msg, MsgBoxStyle.Information, m_caption, False, -1)
			End If
		Catch ex As Exception
			If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
				ApConfigBasic.ShowMsg(ex.Message, MsgBoxStyle.Information, m_caption, False, -1)
			End If
		Finally
			' Saves the edits only when the split succeeded and otherwise aborts them; if the
			' editor cannot be stopped, the user is told to save from ArcMap.
			If Not workspace Is Nothing AndAlso Not ApConfig.Editor Is Nothing Then
				If Not ApConfig.tryToStopEditor(workspace, bFinishedOK, IIf(bFinishedOK, "Editing Saved.", "Editing Aborted."), 2, 500) Then
					msg = "Editor could not be stopped. Please save the edits from ArcMap before proceeding!"
					ApConfigBasic.ShowMsg(msg, MsgBoxStyle.Information, m_caption, False, -1)
				End If
			End If
			If Not workspace Is Nothing Then
				workspace = Nothing
			End If
			If Not fClass Is Nothing Then
				If Not dataset Is Nothing Then
					dataset = Nothing
				End If
				' Releases the river feature class COM object explicitly rather than waiting for
				' garbage collection.
				System.Runtime.InteropServices.Marshal.ReleaseComObject(fClass)
				fClass = Nothing
			End If
			If Not pFeatureCursor Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
				pFeatureCursor = Nothing
			End If
			ht = Nothing
			'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			If Not m_progMgr Is Nothing AndAlso m_progMgr.iProgDebug = 0 Then
				Call m_utilsGen.try2RemoveTempFeatureClasses(Nothing, "", "")
			End If
			''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
			Call m_utilsGen.RemoveElementsByName(m_map, "UserPnt")
			' Redraws the view so the removed marker disappears even when the click ended early.
			m_activeview.Refresh()
		End Try
	End Sub

	''' <summary>
	''' Builds the required layer set and resolves it against the map. It returns 0 on success, 1
	''' when resolution reports error 20000 and 2 for any other failure, leaving the resolved layers
	''' in m_apLayers.
	''' </summary>
	Private Function FindLayers(ByRef m_apLayers As ApLayers) As Integer
		Dim pApLayer As ApLayer
		Dim pApFields As ApFields
		Dim pApField As ApField
		Dim bFields As dCollection
		' The debug level passed on is 0 when the manager's debug is off and 1 otherwise.
		Dim levels As Integer = IIf(m_progMgr.iProgDebug = 0, 0, 1)
		Dim status As Integer = 0
		Dim aftRes As ApError
		Dim result As dCollection

		Try
			'An alias link is created using alias name = "".
			' Thus, GetApLayerByTagName will return only layers that have been added to the collection.
			m_apLayers = New ApLayers

			' Each Create describes a layer that must exist, identified by its tag name; the grids
			' are raster layers and the rest are feature layers with their geometry types.
			pApLayer = m_apLayers.Create("FlowDirGrid", True, ApLayerType.apRasterLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)
			m_apLayers.Add(pApLayer, pApLayer.TagName)
			pApLayer = m_apLayers.Create("FlowAccGrid", True, ApLayerType.apRasterLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)
			m_apLayers.Add(pApLayer, pApLayer.TagName)
			pApLayer = m_apLayers.Create("StreamLink", True, ApLayerType.apRasterLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)
			m_apLayers.Add(pApLayer, pApLayer.TagName)
			pApLayer = m_apLayers.Create("ProjectPoint", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)
			m_apLayers.Add(pApLayer, pApLayer.TagName)
			pApLayer = m_apLayers.Create("River", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)
			m_apLayers.Add(pApLayer, pApLayer.TagName)
			pApLayer = m_apLayers.Create("Subbasin", True, ApLayerType.apFeatureLayer, ApLayerCreation.apLayerMustExist, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apHasFalse, ApHas.apHasFalse, "", True)
			m_apLayers.Add(pApLayer, pApLayer.TagName)

			pApFields = New ApFields
			pApField = pApFields.Create("HIDORG", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeInteger, "HIDORG", "HIDORG", 8, 0, "HIDORG", 1)
			pApFields.Add(pApField, pApField.TagName)
			pApField = pApFields.Create("HIDNEW", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeInteger, "HIDNEW", "HIDNEW", 8, 0, "HIDNEW", 1)
			pApFields.Add(pApField, pApField.TagName)
			pApField = pApFields.Create("STATUS", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeInteger, "STATUS", "STATUS", 4, 0, "STATUS", 1)
			pApFields.Add(pApField, pApField.TagName)
			pApField = pApFields.Create("DATETIME", ApFieldMustExist.apFieldCreateIfMissing, esriFieldType.esriFieldTypeString, "DATETIME", "DATETIME", 24, 0, "DATETIME", 1)
			pApFields.Add(pApField, pApField.TagName)

			' Context for resolving the layers, keyed by resource strings: caption, help link,
			' debug level, map name and configuration node; the map name ties the result to this
			' map.
			result = New dCollection
			Call result.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apkCaption))
			' With the topic "Basin Subdivision", the link ends in
			' "HEC-GeoHMS4.2.htm#Basin_Subdivision", because spaces become underscores.
			Call result.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), m_progMgr.GetResString(ApKeyConstants.apkHelpFile))
			Call result.Add("", m_progMgr.GetResString(ApKeyConstants.apkHelpTopic))
			Call result.Add(levels, m_progMgr.GetResString(ApKeyConstants.apkProgDebug))
			'----------This will make the collection specific to the map
			Call result.Add(m_map.Name, m_progMgr.GetResString(ApKeyConstants.apkMapName))
			Call result.Add(ApConfig.configNodeName, m_progMgr.GetResString(ApKeyConstants.apkConfigNodeName))
			' Element 0 holds the resolved layers or Nothing; when it is Nothing, element 1 holds
			' the error.
			bFields = m_progMgr.GetApLayersByCollection(m_apLayers, result)
			m_apLayers = bFields.GetValue(0)
			If m_apLayers Is Nothing Then
				aftRes = bFields.GetValue(1)
				If Not aftRes Is Nothing Then
					If aftRes.Number = 20000 Then
						status = 1
					Else
						Throw New System.ApplicationException(aftRes.Description)
					End If
				Else
					Throw New System.ApplicationException("")
				End If
			End If
		Catch ex As Exception
			' Any exception, including a described error, collapses to status 2, so OnMouseUp
			' shows only its generic layer message.
			status = 2
		End Try
		Return status
	End Function

	''' <summary>
	''' Always allows ArcMap to switch away from this tool.
	''' </summary>
	Public Overrides Function Deactivate() As Boolean
		Return True
	End Function

	Public Overrides ReadOnly Property Category() As String
		Get

		End Get
	End Property

End Class 'End Of Class

End Namespace 'End Of Namespace
