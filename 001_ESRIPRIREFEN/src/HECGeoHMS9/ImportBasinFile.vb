' Imports subbasin and reach parameters from a text basin file into the geodatabase behind the
' map's layers tagged "Subbasin" and "River". OnClick captures the focused map and calls
' ImportHMSFileWp. ImportHMSFileWp checks that the framework and the unique ID extension are
' loaded, resolves the configured layers, and passes them to ImportHMSFileWk. ImportHMSFileWk asks
' for a file, opens the method parameter tables, and starts one edit operation. It then reads the
' file line by line, treating each "Subbasin:" or "Reach:" header up to the next "End" line as one
' group, where method lines set flags that decide which later "name: value" lines are written
' through GetFeatureIDFromName and ImportValueToTable. The whole import is saved as one edit, or
' rolled back if anything throws along the way.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Editor
Imports System.IO.File
Imports System.IO.StreamReader
Imports System
Imports System.IO
Imports ApFramework9
Imports ApUniqueIDMgrExt

Namespace HECGeoHMS9
''' <summary>
''' The ComClass attribute exposes the command to COM under the three identifiers below, which is
''' how the ArcMap framework creates it; changing any of them makes it a different COM class.
''' </summary>
<ComClass(ImportBasinFile.ClassId, ImportBasinFile.InterfaceId, ImportBasinFile.EventsId)> _
Public Class ImportBasinFile
	Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

	Public Const ClassId As String = "5AD9919B-ED84-42D5-A02F-3D5D40ABC038"
	Public Const InterfaceId As String = "9162AB3A-31BA-46FE-9ECF-3962E1737642"
	Public Const EventsId As String = "D72F2A60-9CD5-41DB-90D1-B93B054AB387"

	''' <summary>
	''' Set from the hook in OnCreate; OnClick reads the current document through it on every click,
	''' so the document, map and view fields below always describe the map in focus at the most
	''' recent click.
	''' </summary>
	Private m_app As ESRI.ArcGIS.Framework.IApplication
	Private m_doc As IMxDocument
	Private m_map As IMap
	Private m_activeview As IActiveView
	''' <summary>
	''' Built once in OnCreate; only its ToolsCategory is read in this class.
	''' </summary>
	Private m_hmsConfig As HMSConfig
	Private m_mousecursor As IMouseCursor
	Private m_hmsFunctions As New HMSFunctions
	''' <summary>
	''' Used to build the help anchor passed to the layer selection in ImportHMSFileWp.
	''' </summary>
	Private m_helpTopic As String
	''' <summary>
	''' Opens the parameter tables by name and registers the subbasin dataset in ImportHMSFileWk.
	''' </summary>
	Private m_utilsGen As New ApFramework9.ApUtilsGen

	''' <summary>
	''' Runs once when the framework creates the command and sets what the toolbar and customize
	''' dialog show; the name joins category and caption, so a category "C" gives the name
	''' "C_Import".
	''' </summary>
	Public Overrides Sub OnCreate(ByVal hook As Object)
		m_app = hook
		m_hmsConfig = New HMSConfig(m_app, True, "hms")
		m_bitmap = Nothing
		m_category = m_hmsConfig.ToolsCategory
		m_caption = "Import"
		m_message = "Import HMS File"
		m_name = m_category & "_" & m_caption
		m_toolTip = m_caption
		m_helpFile = ApConfig.helpFileName
		' The help topic is looked up in the configuration only when the framework manager exists;
		' an empty result falls back to the caption on the next line.
		If Not apProgMgr Is Nothing Then
			m_helpTopic = apProgMgr.GetFunctionParam(configNodeName(""), "ImportBasinFile", apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
		End If
		m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
		m_helpTopic = "HMS Project Setup"

	End Sub

	''' <summary>
	''' Entry point for a user click; the map and view are fetched here rather than in OnCreate
	''' because the document can change between clicks.
	''' </summary>
	Public Overrides Sub OnClick()
		Try
			m_doc = m_app.Document
			m_map = m_doc.FocusMap
			' The map object also implements IActiveView; that view is refreshed in the Finally of
			' ImportHMSFileWk after the import.
			m_activeview = m_map
			m_mousecursor = New MouseCursor
			m_mousecursor.SetCursor(2)
			' Passing 0 means not silent, so the text returned by the import is shown to the user.
			ImportHMSFileWp(0)

		Catch ex As Exception
			' An exception whose message is exactly "20000", compared without regard to case, is
			' swallowed; any other message is shown in an information box titled with the caption.
			If StrComp(ex.Message, CStr(20000), vbTextCompare) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
		Finally

		End Try
	End Sub

	''' <summary>
	''' Checks that everything the import depends on is present, resolves the input layers through
	''' the framework, runs ImportHMSFileWk, and shows its result unless silent is nonzero; every
	''' failure ends in the message box of the Catch.
	''' </summary>
	Private Sub ImportHMSFileWp(ByVal silent As Integer)
		Dim node As MSXML2.IXMLDOMNode = Nothing
		Try
			' Both prerequisite checks run before any configuration is read, so a missing
			' framework or extension stops the command without touching data.
			If apProgMgr Is Nothing Then
				MsgBox("ApFramework is not loaded, load the framework and try again!")
				Exit Sub
			End If


			Dim errMsg As String
			Dim retMsg As String
			Dim inputError As ApError
			' The extension is found through the editor by its ProgID string; if the editor
			' returns Nothing the command stops with a message.
			Dim UIDUniqueIDMgrExt As New UID
			UIDUniqueIDMgrExt.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
			Dim extUniqueIDMgr As UniqueIDMgr
			extUniqueIDMgr = ApConfig.Editor.FindExtension(UIDUniqueIDMgrExt)
			If extUniqueIDMgr Is Nothing Then
				MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
				Exit Sub
			End If


			' Layer definitions are read from the "PrepareDataForModelExport" entry of the
			' configuration, so the import resolves the same layer tags the export uses; a Nothing
			' node leads to the exception at the Else branch below.
			node = apProgMgr.GetFunctionParamNode(configNodeName(""), "PrepareDataForModelExport", "ApLayers[@TagName='ApLayers']", "")
			Dim exportLayers As ApLayers
			Dim inputLayers As ApLayers

			inputLayers = New ApLayers
			If Not node Is Nothing Then
				exportLayers = apProgMgr.GetApLayers(node, "TagName")

				Dim dc As dCollection

				dc = New dCollection
				' Settings for the layer selection are keyed by resource strings; the help file
				' entry appends the topic with spaces replaced by underscores, so "HMS Project
				' Setup" becomes "HMS_Project_Setup".
				dc.Add(m_caption, apProgMgr.GetResString(ApKeyConstants.apkCaption))
				dc.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS4.2.htm#" & Microsoft.VisualBasic.Strings.Replace(Trim(m_helpTopic), " ", "_"), _
						 apProgMgr.GetResString(ApKeyConstants.apkHelpFile))
				dc.Add("", apProgMgr.GetResString(ApKeyConstants.apkHelpTopic))
				dc.Add(1, apProgMgr.GetResString(ApKeyConstants.apkProgDebug))
				dc.Add(m_map.Name, apProgMgr.GetResString(ApKeyConstants.apkMapName))
				dc.Add(configNodeName(""), apProgMgr.GetResString(ApKeyConstants.apkConfigNodeName))

				Dim layers As ApLayers
				Dim layer As ApLayer
				Dim layerField As ApField

				'Need to add input layers.
				For Each layer In exportLayers
					layer.ForInput = True
					For Each layerField In layer.Fields
						layerField.Required = True
					Next
					inputLayers.Add(layer, layer.TagName)
				Next

				Dim retDc As dCollection
				' The returned collection holds the resolved layers under key "0" and an ApError
				' under key "1"; Nothing under "0" means resolution did not complete.
				retDc = apProgMgr.GetApLayersByCollection(inputLayers, dc)
				layers = retDc.GetValue(CStr(0))
				If layers Is Nothing Then

					inputError = retDc.GetValue(CStr(1))
					If Not inputError Is Nothing Then
						errMsg = "Problem with input themes.  Operation cancelled!"
						' Error number 20000 ends the command quietly; any other number becomes an
						' exception whose text, followed by the cancel notice, is shown by the
						' Catch below.
						If inputError.Number <> 20000 Then
							errMsg = inputError.toString & " " & errMsg
							Throw New System.ApplicationException(errMsg)
						Else
							Exit Sub
						End If
					End If
				Else
					' A resolved but empty layer collection is treated as an error as well.
					If layers.Count = 0 Then
						errMsg = "Problem with input layers,Operation cancelled!"
						Throw New System.ApplicationException(errMsg)
					End If
					' ImportHMSFileWk catches its own exceptions and reports both success and
					' failure as returned text, so retMsg carries either outcome to the message
					' box.
					retMsg = ImportHMSFileWk(layers, m_caption)
					If silent = 0 Then
						If retMsg <> "" Then
							MsgBox(retMsg, MsgBoxStyle.Information, m_caption)
						End If
					End If
				End If
			Else
				errMsg = "Model export data preparation definition is not defined in the XML."
				Throw New System.ApplicationException(errMsg)
			End If
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Information, "ImportHMSFileWp")
		Finally
			' Drops the reference to the configuration node whether or not the import succeeded.
			If Not node Is Nothing Then
				node = Nothing
			End If
		End Try
	End Sub

	''' <summary>
	''' Runs the import for the resolved layers and returns a message instead of throwing: "" when
	''' the file form is gone after the dialog, a "does not exist" notice for a bad path, a success
	''' notice, or the text of any exception; title is not used in the body.
	''' </summary>
	Public Function ImportHMSFileWk(ByVal apLayers As ApLayers, ByVal title As String) As String
		Dim selectedFile As String
		Dim reader As StreamReader = Nothing
		Dim editStarted As Boolean = False
		Try
			Dim selectForm As frmSelectFileLocation
			' Any form already held in SelectFileLocation is closed before the new one replaces
			' it, so at most one file selection form is left open by this command.
			If Not SelectFileLocation Is Nothing Then SelectFileLocation.Close()
			selectForm = New frmSelectFileLocation
			selectForm.lblLocation.Text = "Please select the basin file for import"
			selectForm.fileDlg.Filter = "Basin files (*.basin)|*.basin"
			selectForm.fileDlg.Title = "Please select the basin file for import"
			SelectFileLocation = selectForm

			' ShowDialog blocks until the form closes; the chosen path is then read from its text
			' box, so the import goes on only while SelectFileLocation still refers to a form.
			SelectFileLocation.ShowDialog()
			If SelectFileLocation Is Nothing Then
				Return ""
			End If
			selectedFile = SelectFileLocation.txtLocation.Text
			' The path is checked before any table is opened or any edit begins, so a wrong path
			' changes nothing.
			If Not System.IO.File.Exists(selectedFile) Then
				Return selectedFile + " does not exist."
			End If


			Dim subbasinLayer As ApLayer
			Dim featureLayer As IFeatureLayer
			Dim featureClass As IFeatureClass
			Dim subbasinIDField As ApField
			Dim subbasinNameField As ApField
			Dim basinLayer As ApLayer
			Dim basinFeatureLayer As IFeatureLayer
			Dim basinFeatureClass As IFeatureClass
			Dim basinIDField As ApField
			Dim basinNameField As ApField

			' Reaches are matched against features of the layer tagged "River" and subbasins
			' against the layer tagged "Subbasin"; each layer's field indexes are refreshed
			' against its feature class before the HYDROID and NAME fields are looked up, and
			' those two field names drive every name-to-ID lookup and feature update below.
			subbasinLayer = apLayers.GetApLayerByTagName("River")
			featureLayer = subbasinLayer.pLayer
			featureClass = featureLayer.FeatureClass
			subbasinLayer.Fields.UpdateFieldsIndex(featureClass)
			subbasinIDField = subbasinLayer.Fields.GetApFieldByTagName("HYDROID")
			subbasinNameField = subbasinLayer.Fields.GetApFieldByTagName("NAME")

			basinLayer = apLayers.GetApLayerByTagName("Subbasin")
			basinFeatureLayer = basinLayer.pLayer
			basinFeatureClass = basinFeatureLayer.FeatureClass
			basinLayer.Fields.UpdateFieldsIndex(basinFeatureClass)
			basinIDField = basinLayer.Fields.GetApFieldByTagName("HYDROID")
			basinNameField = basinLayer.Fields.GetApFieldByTagName("NAME")
			' The workspace comes from the subbasin feature class; every parameter table is opened
			' from it by name and the edit session below is started on it.
			Dim dataset As IDataset = basinFeatureClass

			Dim workspace As ESRI.ArcGIS.Geodatabase.IWorkspace = dataset.Workspace

			Dim dCLossSCS As ITable, _
				 dCLossGreenAmpt As ITable, _
				 dCLossInitCon As ITable, _
				 dCLossSMA As ITable, _
				 dCLossGriddedSMA As ITable, _
				 dCLossGriddedSCS As ITable, _
				 dCLossExp As ITable, _
				 dCTransClark As ITable, _
				 dCTransModClark As ITable, _
				 dCTransSCS As ITable, _
				 dCTransSnyder As ITable, _
				 dCTransSGraph As ITable, _
				 dCTransUHGraph As ITable, _
				 dCTransKW As ITable, _
				 dCBaseflowLinResvr As ITable, _
				 dCBaseflowMonthly As ITable, _
				 dCBaseflowRecession As ITable, _
				 dCBaseflowSMA As ITable, _
				 dCRouteLag As ITable, _
				 dCRouteMC As ITable, _
				 dCRouteKW As ITable, _
				 dCRouteMuskingum As ITable, _
				 dCRouteSS As ITable, _
				 dCRouteModPuls As ITable, _
				 dCLossDefCon As ITable, _
				 dCLossGriddedDef As ITable

			' Each loss, transform, baseflow and routing method has its own table, opened once by
			' its fixed name; rows in these tables are keyed by the FeatureID column holding the
			' subbasin or reach HYDROID.
			dCLossDefCon = m_utilsGen.OpenTable(workspace, "LossRate_DeficitConstant", Nothing)
			dCLossSCS = m_utilsGen.OpenTable(workspace, "LossRate_SCS", Nothing)
			dCLossGreenAmpt = m_utilsGen.OpenTable(workspace, "LossRate_GreenAndAmpt", Nothing)
			dCLossInitCon = m_utilsGen.OpenTable(workspace, "LossRate_InitialConstant", Nothing)
			dCLossSMA = m_utilsGen.OpenTable(workspace, "LossRate_SMA", Nothing)
			dCLossGriddedSMA = m_utilsGen.OpenTable(workspace, "LossRate_GriddedSMA", Nothing)
			dCLossGriddedSCS = m_utilsGen.OpenTable(workspace, "LossRate_GriddedSCS", Nothing)
			dCLossExp = m_utilsGen.OpenTable(workspace, "LossRate_Exponential", Nothing)
			dCTransClark = m_utilsGen.OpenTable(workspace, "Transform_Clark", Nothing)
			dCTransModClark = m_utilsGen.OpenTable(workspace, "Transform_ModClark", Nothing)
			dCTransSCS = m_utilsGen.OpenTable(workspace, "Transform_SCS", Nothing)
			dCTransSnyder = m_utilsGen.OpenTable(workspace, "Transform_Snyder", Nothing)
			dCTransSGraph = m_utilsGen.OpenTable(workspace, "Transform_UserSpecSGraph", Nothing)
			dCTransUHGraph = m_utilsGen.OpenTable(workspace, "Transform_UserSpecUHGraph", Nothing)
			dCTransKW = m_utilsGen.OpenTable(workspace, "Transform_KinematicWave", Nothing)
			dCBaseflowRecession = m_utilsGen.OpenTable(workspace, "Baseflow_Recession", Nothing)
			dCBaseflowMonthly = m_utilsGen.OpenTable(workspace, "Baseflow_MonthlyConstant", Nothing)
			dCBaseflowLinResvr = m_utilsGen.OpenTable(workspace, "Baseflow_LinearReservoir", Nothing)
			dCBaseflowSMA = m_utilsGen.OpenTable(workspace, "Baseflow_BoundedRecession", Nothing)
			dCRouteLag = m_utilsGen.OpenTable(workspace, "Route_Lag", Nothing)
			dCRouteMC = m_utilsGen.OpenTable(workspace, "Route_MuskingumCunge", Nothing)
			dCRouteKW = m_utilsGen.OpenTable(workspace, "Route_KinematicWave", Nothing)
			dCRouteMuskingum = m_utilsGen.OpenTable(workspace, "Route_Muskingum", Nothing)
			dCRouteSS = m_utilsGen.OpenTable(workspace, "Route_StraddleStagger", Nothing)
			dCRouteModPuls = m_utilsGen.OpenTable(workspace, "Route_ModifiedPuls", Nothing)
			' The dataset is registered before editing starts; editStarted turns True only after
			' StartOperation, so the Catch rolls back only an edit that was actually opened.
			m_utilsGen.Try2RegisterAsVersioned(dataset, True)
			ApConfig.Editor.StartEditing(workspace)
			ApConfig.Editor.StartOperation()
			editStarted = True
			Dim featureName As String
			' File.OpenText reads the basin file as UTF-8 text; the reader is closed in the
			' Finally whatever the outcome.
			reader = OpenText(selectedFile)
			Dim readOutString As String
			Dim paramString As String
			Dim splitStrings() As String
			Dim reachName As String
			Dim subbasinName As String
			' Filled by GetFeatureIDFromName; zero after the lookup means no feature has the
			' subbasin name.
			Dim subbasinID As Long
			Dim reachID As Long
			' Set when an "End" line or the end of the file closes the current group.
			Dim endOfGroup As Boolean
			' One flag per method; only the flag matching the group's method line is True, and it
			' decides which later parameter lines are written and to which table.
			Dim isLossSCS As Boolean
			Dim isLossGreenAmpt As Boolean
			Dim isLossInitCon As Boolean
			Dim isLossSMA As Boolean
			Dim isLossGriddedSMA As Boolean
			Dim isLossGriddedSCS As Boolean
			Dim isLossGriddedDef As Boolean
			Dim isLossExp As Boolean
			Dim isLossDefCon As Boolean
			Dim isTransClark As Boolean
			Dim isTransModClark As Boolean
			Dim isTransSCS As Boolean
			Dim isTransSnyder As Boolean
			Dim isTransSGraph As Boolean
			Dim isTransUHGraph As Boolean
			Dim isTransKW As Boolean
			Dim isBaseflowLinResvr As Boolean
			Dim isBaseflowMonthly As Boolean
			Dim isBaseflowRecession As Boolean
			Dim isBaseflowSMA As Boolean
			Dim isRouteLag As Boolean
			Dim isRouteMC As Boolean
			Dim isRouteKW As Boolean
			Dim isRouteMuskingum As Boolean
			Dim isRouteSS As Boolean
			Dim isRouteModPuls As Boolean
			Dim isPlane1 As Boolean
			Dim isPlane2 As Boolean
			Dim isChan As Boolean
			Dim isChan1 As Boolean
			Dim isChan2 As Boolean
			Dim isCMMC As Boolean
			' Counters for keys that repeat inside one group, each turning its nth occurrence into
			' a numbered column name.
			Dim monthIndex As Integer
			Dim flowIndex As Integer
			Dim gwFlowIndex As Integer
			Dim gwStorageIndex As Integer
			Dim gwInitFlowIndex As Integer
			Dim rrIndex As Integer
			Dim useIndexs As Integer
			' Outer loop over lines outside any group; a header hands control to an inner loop
			' that consumes lines up to and including the "End" line, and the outer loop then
			' reads the line after it.
			readOutString = reader.ReadLine
			While Not readOutString Is Nothing
				featureName = readOutString.Trim()
				' A header such as "Subbasin: W100" is split at the colon and trimmed to give
				' "W100"; a header without a colon throws at splitStrings(1), which lands in the
				' Catch and rolls back the whole import.
				If featureName.StartsWith("Subbasin") Then
					subbasinName = featureName
					splitStrings = subbasinName.Split(CChar(":"))
					subbasinName = splitStrings(1).Trim()
					' Reset to 0 first because GetFeatureIDFromName leaves it unchanged when no
					' feature has that name.
					subbasinID = 0
					GetFeatureIDFromName(basinFeatureClass, basinNameField.name, subbasinName, basinIDField.name, subbasinID)
					' All method flags and counters are cleared at each subbasin header, so a
					' method chosen in one subbasin does not carry into the next.
					isLossSCS = False : isLossGreenAmpt = False : isLossInitCon = False : isLossSMA = False : isLossExp = False
					isLossGriddedSMA = False : isLossGriddedSCS = False : isLossGriddedDef = False : isLossDefCon = False
					isTransClark = False : isTransModClark = False : isTransSCS = False : isTransSnyder = False
					isTransSGraph = False : isTransUHGraph = False : isTransKW = False : isCMMC = False
					isBaseflowLinResvr = False : isBaseflowMonthly = False : isBaseflowRecession = False : isBaseflowSMA = False
					monthIndex = 0 : flowIndex = 0 : gwFlowIndex = 0 : gwStorageIndex = 0 : gwInitFlowIndex = 0 : rrIndex = 0 : useIndexs = 0

					' With an ID of 0 the group is skipped, and its lines are then read one by one
					' by the outer loop without being written.
					If subbasinID <> 0 Then
						endOfGroup = False
						' The first pass handles the header line itself; each later pass handles
						' the line read at the bottom of the loop.
						While Not endOfGroup
							' For a "name: value" line paramString is the trimmed text between the
							' first and second colon, so "Curve Number: 75" gives "75"; a line
							' without a colon keeps paramString from the line before.
							splitStrings = featureName.Split(CChar(":"))
							If splitStrings.GetUpperBound(0) > 0 Then
								paramString = splitStrings(1).Trim()
							End If

							' Feature class writes pass False for createNew, so only an existing
							' feature with that NAME is updated and no feature is ever created.
							If featureName.StartsWith("Area") Then
								ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "Area_HMS", paramString, False)
							End If

							' The method text is stored in LossMet, and the suffix tests set at
							' most one flag, e.g. "Gridded SCS" fails the exclusion on the SCS
							' test and sets only isLossGriddedSCS; a method line must come before
							' its parameter lines, since flags act only on lines read after them.
							If featureName.StartsWith("LossRate") Then
								ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "LossMet", paramString, False)
								If paramString.EndsWith("Deficit Constant") AndAlso Not paramString.EndsWith("Gridded Deficit Constant") Then isLossDefCon = True
								If paramString.EndsWith("SCS") AndAlso Not paramString.EndsWith("Gridded SCS") Then isLossSCS = True
								If paramString.EndsWith("Green and Ampt") Then isLossGreenAmpt = True
								If paramString.EndsWith("Initial+Constant") Then isLossInitCon = True
								If paramString.EndsWith("Soil Moisture Account") AndAlso Not paramString.EndsWith("Gridded Soil Moisture Account") Then isLossSMA = True
								If paramString.EndsWith("Gridded Soil Moisture Account") Then isLossGriddedSMA = True
								If paramString.EndsWith("Gridded SCS") Then isLossGriddedSCS = True
								If paramString.EndsWith("Exponential") Then isLossExp = True
								If paramString.EndsWith("Gridded Deficit Constant") Then isLossGriddedDef = True
							End If


							' "Modified Clark" also ends in "Clark", so the exclusion makes it set
							' only isTransModClark.
							If featureName.StartsWith("Transform") Then
								ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "TransMet", paramString, False)
								If paramString.EndsWith("Clark") AndAlso Not paramString.EndsWith("Modified Clark") Then isTransClark = True
								If paramString.EndsWith("Modified Clark") Then isTransModClark = True
								If paramString.EndsWith("SCS") Then isTransSCS = True
								If paramString.EndsWith("Snyder") Then isTransSnyder = True
								If paramString.EndsWith("User-Specified S-Graph") Then isTransSGraph = True
								If paramString.EndsWith("User-Specified UH") Then isTransUHGraph = True
								If paramString.EndsWith("Kinematic Wave") Then isTransKW = True
							End If


							' "Bounded Recession" is excluded from the plain Recession test and
							' sets isBaseflowSMA, while "SMA Groundwater" sets isBaseflowLinResvr.
							If featureName.StartsWith("Baseflow") Then
								ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "BaseMet", paramString, False)
								If paramString.EndsWith("Recession") AndAlso Not paramString.EndsWith("Bounded Recession") Then isBaseflowRecession = True
								If paramString.EndsWith("Monthly Constant") Then isBaseflowMonthly = True
								If paramString.EndsWith("SMA Groundwater") Then isBaseflowLinResvr = True
								If paramString.EndsWith("Bounded Recession") Then isBaseflowSMA = True
							End If

							' Values present on the feature class are written twice: to the
							' subbasin feature by NAME and to the method table by FeatureID,
							' creating the table row on first use.
							If isLossSCS Then
								If featureName.StartsWith("Percent Impervious Area") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "PctImp", paramString, False)
									ImportValueToTable(dCLossSCS, "FeatureID", subbasinID, "PctImp", paramString)
								End If
								If featureName.StartsWith("Initial Abstraction") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "InitAbst", paramString, False)
									ImportValueToTable(dCLossSCS, "FeatureID", subbasinID, "InitAbst", paramString)
								End If
								If featureName.StartsWith("Curve Number") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "BasinCN", paramString, False)
									ImportValueToTable(dCLossSCS, "FeatureID", subbasinID, "BasinCN", paramString)
								End If
							End If


							' The feature class column is InitLoss while the Green and Ampt table
							' column is ILoss; Moisture Deficit, suction and conductivity go only
							' to the table.
							If isLossGreenAmpt Then
								If featureName.StartsWith("Percent Impervious Area") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "PctImp", paramString, False)
									ImportValueToTable(dCLossGreenAmpt, "FeatureID", subbasinID, "PctImp", paramString)
								End If
								If featureName.StartsWith("Initial Loss") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "InitLoss", paramString, False)
									ImportValueToTable(dCLossGreenAmpt, "FeatureID", subbasinID, "ILoss", paramString)
								End If
								If featureName.StartsWith("Moisture Deficit") Then
									ImportValueToTable(dCLossGreenAmpt, "FeatureID", subbasinID, "WetDeficit", paramString)
								End If
								If featureName.StartsWith("Wetting Front Suction") Then
									ImportValueToTable(dCLossGreenAmpt, "FeatureID", subbasinID, "WFSuction", paramString)
								End If
								If featureName.StartsWith("Hydraulic Conductivity") Then
									ImportValueToTable(dCLossGreenAmpt, "FeatureID", subbasinID, "HyConduct", paramString)
								End If
							End If

							If isLossInitCon Then
								If featureName.StartsWith("Percent Impervious Area") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "PctImp", paramString, False)
									ImportValueToTable(dCLossInitCon, "FeatureID", subbasinID, "PctImp", paramString, False)
								End If
								If featureName.StartsWith("Initial Loss") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "InitLoss", paramString, False)
									ImportValueToTable(dCLossInitCon, "FeatureID", subbasinID, "ILoss", paramString)
								End If
								If featureName.StartsWith("Constant Loss Rate") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "ConstLoss", paramString, False)
									ImportValueToTable(dCLossInitCon, "FeatureID", subbasinID, "ConstLoss", paramString)
								End If
							End If

							' Initial Deficit goes only to the table, while Maximum Deficit and
							' Constant Loss Rate are also copied to the subbasin feature.
							If isLossDefCon Then
								If featureName.StartsWith("Percent Impervious Area") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "PctImp", paramString, False)
									ImportValueToTable(dCLossDefCon, "FeatureID", subbasinID, "PctImp", paramString)
								End If
								If featureName.StartsWith("Initial Deficit") Then
									ImportValueToTable(dCLossDefCon, "FeatureID", subbasinID, "IDeficit", paramString)
								End If
								If featureName.StartsWith("Maximum Deficit") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "MaxDeficit", paramString, False)
									ImportValueToTable(dCLossDefCon, "FeatureID", subbasinID, "MaxDeficit", paramString)
								End If
								If featureName.StartsWith("Constant Loss Rate") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "ConstLoss", paramString, False)
									ImportValueToTable(dCLossDefCon, "FeatureID", subbasinID, "ConstLoss", paramString)
								End If
								If featureName.StartsWith("Recovery Rate") Then
									' rrIndex counts Recovery Rate lines in this subbasin, so the
									' first goes to RRate1 and the second to RRate2.
									rrIndex = rrIndex + 1
									ImportValueToTable(dCLossDefCon, "FeatureID", subbasinID, "RRate" & CStr(rrIndex), paramString)
								End If
							End If

							' Only Percent Impervious Area is mirrored to the feature class; every
							' storage, infiltration and percolation value is written to
							' LossRate_SMA alone.
							If isLossSMA Then
								If featureName.StartsWith("Percent Impervious Area") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "PctImp", paramString, False)
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "PctImp", paramString)
								End If
								If featureName.StartsWith("Initial Canopy Storage Percent") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "ICanopy", paramString)
								End If
								If featureName.StartsWith("Initial Surface Storage Percent") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "ISurface", paramString)
								End If
								If featureName.StartsWith("Initial Soil Storage Percent") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "ISoil", paramString)
								End If
								If featureName.StartsWith("Initial Gw1 Storage Percent") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "IGw1", paramString)
								End If
								If featureName.StartsWith("Initial Gw2 Storage Percent") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "IGw2", paramString)
								End If
								If featureName.StartsWith("Canopy Maximum Storage") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "MaxCanopS", paramString)
								End If
								If featureName.StartsWith("Surface Maximum Storage") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "MaxSurfS", paramString)
								End If
								If featureName.StartsWith("Surface Maximum Infiltration") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "MaxSurfI", paramString)
								End If
								If featureName.StartsWith("Soil Maximum Infiltration") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "MaxSoilI", paramString)
								End If
								If featureName.StartsWith("Soil Maximum Storage") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "MaxSoilS", paramString)
								End If
								If featureName.StartsWith("Soil Tension Storage") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "SoilTensS", paramString)
								End If
								If featureName.StartsWith("Soil Maximum Percolation") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "MaxSoilPer", paramString)
								End If
								If featureName.StartsWith("Groundwater 1 Maximum Storage") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "GW1MaxS", paramString)
								End If
								If featureName.StartsWith("Groundwater 2 Maximum Storage") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "GW2MaxS", paramString)
								End If
								If featureName.StartsWith("Groundwater 1 Maximum Percolation") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "GW1MaxPer", paramString)
								End If
								If featureName.StartsWith("Groundwater 2 Maximum Percolation") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "GW2MaxPer", paramString)
								End If
								If featureName.StartsWith("Groundwater 1 Storage Coefficient") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "GW1Stor", paramString)
								End If
								If featureName.StartsWith("Groundwater 2 Storage Coefficient") Then
									ImportValueToTable(dCLossSMA, "FeatureID", subbasinID, "GW2Stor", paramString)
								End If
							End If


							If isLossGriddedSMA Then
								If featureName.StartsWith("Percent Impervious Area") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "PctImp", paramString, False)
									ImportValueToTable(dCLossGriddedSMA, "FeatureID", subbasinID, "PctImp", paramString)
								End If
								If featureName.StartsWith("Initial Canopy Storage Percent") Then
									ImportValueToTable(dCLossGriddedSMA, "FeatureID", subbasinID, "ICanopy", paramString)
								End If
								If featureName.StartsWith("Initial Surface Storage Percent") Then
									ImportValueToTable(dCLossGriddedSMA, "FeatureID", subbasinID, "ISurface", paramString)
								End If
								If featureName.StartsWith("Initial Soil Storage Percent") Then
									ImportValueToTable(dCLossGriddedSMA, "FeatureID", subbasinID, "ISoil", paramString)
								End If
								If featureName.StartsWith("Initial Gw1 Storage Percent") Then
									ImportValueToTable(dCLossGriddedSMA, "FeatureID", subbasinID, "IGw1", paramString)
								End If

								' Each "Use ET in Tension Zone" line gets the next numbered
								' column: UseET1, then UseET2.
								If featureName.StartsWith("Use ET in Tension Zone") Then
									useIndexs = useIndexs + 1
									ImportValueToTable(dCLossGriddedSMA, "FeatureID", subbasinID, "UseET" & CStr(useIndexs), paramString)
								End If
							End If

							If isLossGriddedSCS Then
								If featureName.StartsWith("Potential Retention Scale Factor") Then
									ImportValueToTable(dCLossGriddedSCS, "FeatureID", subbasinID, "PRetention", paramString)
								End If
								If featureName.StartsWith("Initial Abstraction") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "InitAbst", paramString, False)
									ImportValueToTable(dCLossGriddedSCS, "FeatureID", subbasinID, "InitAbst", paramString)
								End If

							End If

							' Percent impervious and initial loss are mirrored to the feature
							' class; the exponent and coefficient values are written only to
							' LossRate_Exponential.
							If isLossExp Then
								If featureName.StartsWith("Percent Impervious Area") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "PctImp", paramString, False)
									ImportValueToTable(dCLossExp, "FeatureID", subbasinID, "PctImp", paramString)
								End If
								If featureName.StartsWith("Initial Loss") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "InitLoss", paramString, False)
									ImportValueToTable(dCLossExp, "FeatureID", subbasinID, "ILoss", paramString)
								End If
								If featureName.StartsWith("Precip Exponent") Then
									ImportValueToTable(dCLossExp, "FeatureID", subbasinID, "PrecipExp", paramString)
								End If
								If featureName.StartsWith("Start Loss Coefficient") Then
									ImportValueToTable(dCLossExp, "FeatureID", subbasinID, "StartLoss", paramString)
								End If
								If featureName.StartsWith("Loss Coefficient Ratio") Then
									ImportValueToTable(dCLossExp, "FeatureID", subbasinID, "LossRatio", paramString)
								End If
							End If


							If isLossGriddedDef Then
								If featureName.StartsWith("Initial Scale") Then
									ImportValueToTable(dCLossGriddedDef, "FeatureID", subbasinID, "InitScale", paramString)
								End If
								If featureName.StartsWith("Maximum Scale") Then
									ImportValueToTable(dCLossGriddedDef, "FeatureID", subbasinID, "Maximum Scale", paramString)
								End If
								If featureName.StartsWith("Constant Scale") Then
									ImportValueToTable(dCLossGriddedDef, "FeatureID", subbasinID, "Constant Scale", paramString)
								End If
								If featureName.StartsWith("Impervious Scale") Then
									ImportValueToTable(dCLossGriddedDef, "FeatureID", subbasinID, "Impervious Scale", paramString)
								End If
							End If


							' Time of Concentration is also copied to the Tc field of the subbasin
							' feature; the storage coefficient is written only to the method
							' table.
							If isTransClark Then
								If featureName.StartsWith("Time of Concentration") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "Tc", paramString, False)
									ImportValueToTable(dCTransClark, "FeatureID", subbasinID, "Tc", paramString)
								End If
								If featureName.StartsWith("Storage Coefficient") Then
									ImportValueToTable(dCTransClark, "FeatureID", subbasinID, "StoreCoeff", paramString)
								End If
							End If

							If isTransModClark Then
								If featureName.StartsWith("Time of Concentration") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "Tc", paramString, False)
									ImportValueToTable(dCTransModClark, "FeatureID", subbasinID, "Tc", paramString)
								End If
								If featureName.StartsWith("Storage Coefficient") Then
									ImportValueToTable(dCTransModClark, "FeatureID", subbasinID, "StoreCoeff", paramString)
								End If
							End If

							If isTransSCS Then
								' With Option Strict Off, paramString / 60 converts the text to a
								' number, divides, and turns the result back into text, so "90" is
								' stored as "1.5"; a non-numeric value throws and rolls back the
								' import.
								If featureName.StartsWith("Lag") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "BasinLag", paramString / 60, False)
									ImportValueToTable(dCTransSCS, "FeatureID", subbasinID, "BasinLag", paramString / 60)
								End If
							End If

							If isTransSnyder Then
								If featureName.StartsWith("SnyderTp") Then
									ImportValueToTable(dCTransSnyder, "FeatureID", subbasinID, "SnyderTp", paramString)
								End If
								If featureName.StartsWith("SnyderCp") Then
									ImportValueToTable(dCTransSnyder, "FeatureID", subbasinID, "SnyderCp", paramString)
								End If
							End If

							' The S-Graph lag uses the same division by 60 as the SCS lag, while
							' the graph name is stored unchanged.
							If isTransSGraph Then
								If featureName.StartsWith("S-Graph") Then
									ImportValueToTable(dCTransSGraph, "FeatureID", subbasinID, "SGraph", paramString)
								End If
								If featureName.StartsWith("Lag") Then
									ImportValueToTable(basinFeatureClass, basinNameField.name, subbasinName, "BasinLag", paramString / 60, False)
									ImportValueToTable(dCTransSGraph, "FeatureID", subbasinID, "BasinLag", paramString / 60)
								End If
							End If


							If isTransUHGraph Then
								If featureName.StartsWith("Unit Hydrograph name") Then
									ImportValueToTable(dCTransUHGraph, "FeatureID", subbasinID, "UHGraph", paramString)
								End If
							End If


							' Plane and Channel lines pick the column prefix for the geometry
							' lines after them, so after "Plane: 2" a line "Length: 300" goes to
							' P2Length; these selection flags change only on another Plane or
							' Channel line, not at a new subbasin header.
							If isTransKW Then
								If featureName.StartsWith("Plane") Then
									If paramString.EndsWith("1") Then
										isPlane1 = True
										isPlane2 = False
									End If
									If paramString.EndsWith("2") Then
										isPlane1 = False
										isPlane2 = True
									End If
								End If

								' "Channel: 1" and "Channel: 2" select C1 and C2, and "Channel:
								' Main" selects the CM columns.
								If featureName.StartsWith("Channel") Then
									If paramString.EndsWith("1") Then
										isChan1 = True
										isChan2 = False
										isChan = False
									End If
									If paramString.EndsWith("2") Then
										isChan1 = False
										isChan2 = True
										isChan = False
									End If
									If paramString.EndsWith("Main") Then
										isChan1 = False
										isChan2 = False
										isChan = True
									End If
								End If


								If isPlane1 Then
									If featureName.StartsWith("Length") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "P1Length", paramString)
									End If
									If featureName.StartsWith("Slope") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "P1Slope", paramString)
									End If
									If featureName.StartsWith("Mannings N") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "P1Rough", paramString)
									End If
									If featureName.StartsWith("Percent of Area") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "P1PerArea", paramString)
									End If
									If featureName.StartsWith("Number of Incriments") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "P1MinSteps", paramString)
									End If
								End If

								If isPlane2 Then
									If featureName.StartsWith("Length") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "P2Length", paramString)
									End If
									If featureName.StartsWith("Slope") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "P2Slope", paramString)
									End If
									If featureName.StartsWith("Mannings N") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "P2Rough", paramString)
									End If
									If featureName.StartsWith("Percent of Area") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "P2PerArea", paramString)
									End If
									If featureName.StartsWith("Number of Incriments") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "P2MinSteps", paramString)
									End If
								End If

								If isChan1 Then
									If featureName.StartsWith("Length") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C1Length", paramString)
									End If
									If featureName.StartsWith("Slope") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C1Slope", paramString)
									End If
									If featureName.StartsWith("Mannings N") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C1MN", paramString)
									End If
									If featureName.StartsWith("Shape") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C1Shape", paramString)
									End If
									If featureName.StartsWith("Width") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C1WidDia", paramString)
									End If
									If featureName.StartsWith("Side Slope") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C1SideS", paramString)
									End If
									If featureName.StartsWith("Constributing Area") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C1ConArea", paramString)
									End If
									If featureName.StartsWith("Number of Incriments") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C1MinSteps", paramString)
									End If
								End If
								If isChan2 Then
									If featureName.StartsWith("Length") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C2Length", paramString)
									End If
									If featureName.StartsWith("Slope") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C2Slope", paramString)
									End If
									If featureName.StartsWith("Mannings N") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C2MN", paramString)
									End If
									If featureName.StartsWith("Shape") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C2Shape", paramString)
									End If
									If featureName.StartsWith("Width") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C2WidDia", paramString)
									End If
									If featureName.StartsWith("Side Slope") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C2SideS", paramString)
									End If
									If featureName.StartsWith("Constributing Area") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C2ConArea", paramString)
									End If
									If featureName.StartsWith("Number of Incriments") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "C2MinSteps", paramString)
									End If
								End If
								If isChan Then
									If featureName.StartsWith("Length") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "CMLength", paramString)
									End If
									If featureName.StartsWith("Slope") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "CMSlope", paramString)
									End If
									If featureName.StartsWith("Mannings N") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "CMMN", paramString)
									End If
									If featureName.StartsWith("Shape") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "CMShape", paramString)
									End If
									If featureName.StartsWith("Width") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "CMWidDia", paramString)
									End If
									If featureName.StartsWith("Side Slope") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "CMSideS", paramString)
									End If
									If featureName.StartsWith("Constributing Area") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "CMConArea", paramString)
									End If
									If featureName.StartsWith("Number of Incriments") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "CMMinSteps", paramString)
									End If
									If featureName.StartsWith("Route Upstream") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "CMRouteUS", paramString)
									End If
									' Only the value "Yes" writes "MC" and sets isCMMC, which
									' keeps the step after the loop from writing "KW"; any other
									' value writes nothing here.
									If featureName.StartsWith("Route with Muskingun Cunge") Then
										If paramString = "Yes" Then
											isCMMC = True
											ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "CMMethod", "MC")
										End If
									End If
									If featureName.StartsWith("Left Overbank Mannings n") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "LeftOBN", paramString)
									End If
									If featureName.StartsWith("Right Overbank Mannings n") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "RightOBN", paramString)
									End If
									If featureName.StartsWith("Main Channel Mannings n") Then
										ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "ChannelN", paramString)
									End If
								End If
							End If

							' Flow / Area Ratio and Initial Flow share the InitialFlo column, and
							' IFloType records which one supplied it, so the last of them in the
							' block wins; Threshold and ThresType follow the same pattern.
							If isBaseflowRecession Then
								If featureName.StartsWith("Recession Factor") Then
									ImportValueToTable(dCBaseflowRecession, "FeatureID", subbasinID, "Recession", paramString)
								End If
								If featureName.StartsWith("Flow / Area Ratio") Then
									ImportValueToTable(dCBaseflowRecession, "FeatureID", subbasinID, "InitialFlo", paramString)
									ImportValueToTable(dCBaseflowRecession, "FeatureID", subbasinID, "IFloType", "Discharge Per Area")
								End If
								If featureName.StartsWith("Initial Flow") Then
									ImportValueToTable(dCBaseflowRecession, "FeatureID", subbasinID, "InitialFlo", paramString)
									ImportValueToTable(dCBaseflowRecession, "FeatureID", subbasinID, "IFloType", "Discharge")
								End If
								If featureName.StartsWith("Flow to Peak Ratio") Then
									ImportValueToTable(dCBaseflowRecession, "FeatureID", subbasinID, "Threshold", paramString)
									ImportValueToTable(dCBaseflowRecession, "FeatureID", subbasinID, "ThresType", "Ratio To Peak")
								End If
								If featureName.StartsWith("Threshold Flow") Then
									ImportValueToTable(dCBaseflowRecession, "FeatureID", subbasinID, "Threshold", paramString)
									ImportValueToTable(dCBaseflowRecession, "FeatureID", subbasinID, "ThresType", "Threshold Discharge")
								End If
							End If

							If isBaseflowMonthly Then
								' Each Monthly Rate line takes the next numbered column, so the
								' third one is stored in Flow3.
								If featureName.StartsWith("Monthly Rate") Then
									monthIndex = monthIndex + 1
									ImportValueToTable(dCBaseflowMonthly, "FeatureID", subbasinID, "Flow" & CStr(monthIndex), paramString)
								End If
							End If

							If isBaseflowLinResvr Then
								' The three counters advance independently: the first "Number
								' Groundwater Reservoirs" line goes to GW1Flow, the first
								' "Groundwater Storage Coefficient" line to GW1Storage, and the
								' first "Initial Flow" line to InitFLow1.
								If featureName.StartsWith("Number Groundwater Reservoirs") Then
									gwStorageIndex = gwStorageIndex + 1
									ImportValueToTable(dCBaseflowLinResvr, "FeatureID", subbasinID, "GW" & CStr(gwStorageIndex) & "Flow", paramString)
								End If
								If featureName.StartsWith("Groundwater Storage Coefficient") Then
									gwFlowIndex = gwFlowIndex + 1
									ImportValueToTable(dCBaseflowLinResvr, "FeatureID", subbasinID, "GW" & CStr(gwFlowIndex) & "Storage", paramString)
								End If
								If featureName.StartsWith("Initial Flow") Then
									gwInitFlowIndex = gwInitFlowIndex + 1
									ImportValueToTable(dCBaseflowLinResvr, "FeatureID", subbasinID, "InitFLow" & CStr(gwInitFlowIndex), paramString)
								End If
							End If

							If isBaseflowSMA Then
								If featureName.StartsWith("Recession Factor") Then
									ImportValueToTable(dCBaseflowSMA, "FeatureID", subbasinID, "Recession", paramString)
								End If
								If featureName.StartsWith("Flow / Area Ratio") Then
									ImportValueToTable(dCBaseflowSMA, "FeatureID", subbasinID, "InitialFlo", paramString)
								End If
								' Monthly Limit lines fill FlowLimit1, FlowLimit2 and so on in
								' file order.
								If featureName.StartsWith("Monthly Limit") Then
									flowIndex = flowIndex + 1
									ImportValueToTable(dCBaseflowSMA, "FeatureID", subbasinID, "FlowLimit" & CStr(flowIndex), paramString)
								End If
							End If

							' The next line is read at the bottom of the loop, so the header line
							' went through the tests above exactly once; reaching the end of the
							' file also closes the group.
							readOutString = reader.ReadLine()
							If readOutString Is Nothing Then
								endOfGroup = True
							Else
								' Only spaces are trimmed here, unlike the Trim() at the top of
								' the outer loop, so a tab-indented line keeps its tabs and
								' matches none of the StartsWith tests.
								featureName = readOutString.Trim(CChar(" "))
								If featureName.StartsWith("End") Then
									endOfGroup = True
								End If
							End If
						End While
						' This runs once per kinematic wave subbasin block. It writes
						' "KW" unless a Muskingum-Cunge "Yes" line was seen, and because it
						' creates rows, Transform_KinematicWave gets a row for that subbasin ID.
						If isTransKW AndAlso Not isCMMC Then
							ImportValueToTable(dCTransKW, "FeatureID", subbasinID, "CMMethod", "KW")
						End If
					End If
				End If


				' A reach group is handled like a subbasin group, but its ID comes from the River
				' layer's features through their NAME and HYDROID fields; after a subbasin group
				' featureName holds the "End" line, so a Reach header is recognized only when the
				' outer loop reads it.
				If featureName.StartsWith("Reach") Then
					endOfGroup = False
					splitStrings = featureName.Split(CChar(":"))
					reachName = splitStrings(1).Trim()
					reachID = 0
					GetFeatureIDFromName(featureClass, subbasinNameField.name, reachName, subbasinIDField.name, reachID)
					' Route flags are cleared at each reach header, while paramString keeps
					' whatever value the previous group left.
					isRouteLag = False : isRouteMC = False : isRouteKW = False
					isRouteMuskingum = False : isRouteSS = False : isRouteModPuls = False

					If reachID <> 0 Then
						endOfGroup = False
						While Not endOfGroup
							splitStrings = featureName.Split(CChar(":"))
							If splitStrings.GetUpperBound(0) > 0 Then
								paramString = splitStrings(1).Trim()
							End If

							' "Muskingum Cunge" does not end in "Muskingum", so each of these
							' suffix tests selects a different route method table.
							If featureName.StartsWith("Route") Then
								ImportValueToTable(featureClass, subbasinNameField.name, reachName, "RouteMet", paramString, False)
								If paramString.EndsWith("Muskingum Cunge") Then isRouteMC = True
								If paramString.EndsWith("Kinematic Wave") Then isRouteKW = True
								If paramString.EndsWith("Muskingum") Then isRouteMuskingum = True
								If paramString.EndsWith("Lag") Then isRouteLag = True
								If paramString.EndsWith("Straddle Stagger") Then isRouteSS = True
								If paramString.EndsWith("Modified Puls") Then isRouteModPuls = True
							End If

							' Muskingum-Cunge and kinematic wave routing use the same column names
							' but write them to their own tables.
							If isRouteMC Then
								If featureName.StartsWith("Channel") Then
									ImportValueToTable(dCRouteMC, "FeatureID", reachID, "ChnShape", paramString)
								End If
								If featureName.StartsWith("Length") Then
									ImportValueToTable(dCRouteMC, "FeatureID", reachID, "ReachLen", paramString)
								End If
								If featureName.StartsWith("Energy Slope") Then
									ImportValueToTable(dCRouteMC, "FeatureID", reachID, "EnergySlp", paramString)
								End If
								If featureName.StartsWith("Side Slope") Then
									ImportValueToTable(dCRouteMC, "FeatureID", reachID, "ChnSdSlp", paramString)
								End If
								If featureName.StartsWith("Mannings n") Then
									ImportValueToTable(dCRouteMC, "FeatureID", reachID, "ChnManN", paramString)
								End If
								If featureName.StartsWith("Width") Then
									ImportValueToTable(dCRouteMC, "FeatureID", reachID, "ChnWidth", paramString)
								End If
								If featureName.StartsWith("Diameter") Then
									ImportValueToTable(dCRouteMC, "FeatureID", reachID, "ChnDia", paramString)
								End If
								If featureName.StartsWith("Left Overbank Mannings N") Then
									ImportValueToTable(dCRouteMC, "FeatureID", reachID, "LOManN", paramString)
								End If
								If featureName.StartsWith("Right Overbank Mannings N") Then
									ImportValueToTable(dCRouteMC, "FeatureID", reachID, "ROManN", paramString)
								End If
								If featureName.StartsWith("Cross Section Name") Then
									ImportValueToTable(dCRouteMC, "FeatureID", reachID, "CSName", paramString)
								End If
							End If

							If isRouteKW Then
								If featureName.StartsWith("Channel") Then
									ImportValueToTable(dCRouteKW, "FeatureID", reachID, "ChnShape", paramString)
								End If
								If featureName.StartsWith("Length") Then
									ImportValueToTable(dCRouteKW, "FeatureID", reachID, "ReachLen", paramString)
								End If
								If featureName.StartsWith("Energy Slope") Then
									ImportValueToTable(dCRouteKW, "FeatureID", reachID, "EnergySlp", paramString)
								End If
								If featureName.StartsWith("Side Slope") Then
									ImportValueToTable(dCRouteKW, "FeatureID", reachID, "ChnSdSlp", paramString)
								End If
								If featureName.StartsWith("Mannings n") Then
									ImportValueToTable(dCRouteKW, "FeatureID", reachID, "ChnManN", paramString)
								End If
								If featureName.StartsWith("Width") Then
									ImportValueToTable(dCRouteKW, "FeatureID", reachID, "ChnWidth", paramString)
								End If
								If featureName.StartsWith("Number of Incriments") Then
									ImportValueToTable(dCRouteKW, "FeatureID", reachID, "Incriments", paramString)
								End If
							End If


							If isRouteMuskingum Then
								If featureName.StartsWith("Muskingum K") Then
									ImportValueToTable(dCRouteMuskingum, "FeatureID", reachID, "MuskingumK", paramString)
								End If
								If featureName.StartsWith("Muskingum X") Then
									ImportValueToTable(dCRouteMuskingum, "FeatureID", reachID, "MuskingumX", paramString)
								End If
								If featureName.StartsWith("Muskingum Steps") Then
									ImportValueToTable(dCRouteMuskingum, "FeatureID", reachID, "MuskingumS", paramString)
								End If
							End If

							' The reach lag is stored as read, with no division by 60, unlike the
							' transform lag values above.
							If isRouteLag Then
								If featureName.StartsWith("Lag") Then
									ImportValueToTable(dCRouteLag, "FeatureID", reachID, "BasinLag", paramString)
								End If
							End If

							If isRouteSS Then
								If featureName.StartsWith("Lag") Then
									ImportValueToTable(dCRouteSS, "FeatureID", reachID, "Lag", paramString)
								End If
								If featureName.StartsWith("Straddle Duration") Then
									ImportValueToTable(dCRouteSS, "FeatureID", reachID, "StraddleStg", paramString)
								End If
							End If

							If isRouteModPuls Then
								If featureName.StartsWith("Number of Reaches") Then
									ImportValueToTable(dCRouteModPuls, "FeatureID", reachID, "Subreaches", paramString)
								End If
								If featureName.StartsWith("Initial Outflow Equals Inflow") Then
									ImportValueToTable(dCRouteModPuls, "FeatureID", reachID, "OutIsIn", paramString)
								End If
								If featureName.StartsWith("Storage Outflow Table Name") Then
									ImportValueToTable(dCRouteModPuls, "FeatureID", reachID, "TableName", paramString)
								End If
								If featureName.StartsWith("Routing Table In DSS") Then
									ImportValueToTable(dCRouteModPuls, "FeatureID", reachID, "TableInDSS", paramString)
								End If
								If featureName.StartsWith("Initial Flow") Then
									ImportValueToTable(dCRouteModPuls, "FeatureID", reachID, "InitialIn", paramString)
								End If
							End If

							readOutString = reader.ReadLine()
							If readOutString Is Nothing Then
								endOfGroup = True
							Else
								featureName = readOutString.Trim(CChar(" "))
								If featureName.StartsWith("End") Then
									endOfGroup = True
								End If
							End If
						End While
					End If
				End If

				readOutString = reader.ReadLine()
			End While
			' Reaching this point means every line was read without an exception; the operation is
			' closed as "Import Basin" and StopEditing(True) saves the edits.
			ApConfig.Editor.StopOperation("Import Basin")
			ApConfig.Editor.StopEditing(True)
			Return "HMS file is successfully imported!"
		Catch ex As Exception
			' Rollback happens only when an edit was started; the full exception text is returned
			' and shown by ImportHMSFileWp as the result.
			If editStarted Then
				ApConfig.Editor.AbortOperation()
				ApConfig.Editor.StopEditing(False)
			End If
			Return ex.ToString()
		Finally
			' The view is refreshed and the reader closed on success and failure alike.
			m_activeview.Refresh()
			If Not reader Is Nothing Then
				reader.Close()
			End If
		End Try

	End Function
	''' <summary>
	''' Finds the first row whose nameField equals name and copies its featureIDField into
	''' featureID; featureID is left unchanged when no row matches, the field is missing or an error
	''' occurs, which is why callers preset 0. Returns "" or the exception text, and the callers
	''' here pass feature classes, which also implement ITable.
	''' </summary>
	Public Function GetFeatureIDFromName(ByVal table As ITable, ByVal nameField As String, ByVal name As String, ByVal featureIDField As String, ByRef featureID As Long) As String
		Dim cursor As ICursor = Nothing
		Dim row As IRow
		Dim featureIDIndex As Long
		Try
			Dim queryFilter As IQueryFilter = New QueryFilter
			' Apostrophes are doubled for the SQL literal, so O'Neil becomes NAME = 'O''Neil'.
			queryFilter.WhereClause = nameField & " = '" & Microsoft.VisualBasic.Strings.Replace(name, "'", "''") & "'"
			' A non-recycling cursor returns a row that stays usable after the cursor is released
			' on the next lines.
			cursor = table.Search(queryFilter, False)
			row = cursor.NextRow()
			' The cursor is released right after the first row and set to Nothing, so the Finally
			' releases it and forces collection only when an exception came before this point.
			Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
			cursor = Nothing
			If Not row Is Nothing Then
				featureIDIndex = table.FindField(featureIDField)
				If featureIDIndex <> -1 Then
					' The stored ID is converted implicitly to Long under Option Strict Off.
					featureID = row.Value(featureIDIndex)
				End If
			End If
			Return ""
		Catch ex As Exception
			Return ex.ToString()
		Finally
			If Not cursor Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
				cursor = Nothing
				System.GC.Collect()
				System.GC.WaitForPendingFinalizers()
			End If
		End Try
	End Function
	''' <summary>
	''' Writes fieldValue into fieldName on the first row whose idField equals id, creating that row
	''' when none exists and createNew is True; it returns "" or the exception text, so a failed
	''' write does not stop the import loop.
	''' </summary>
	Public Function ImportValueToTable(ByVal modelTable As ITable, ByVal idField As String, ByVal id As Object, _
			 ByVal fieldName As String, ByVal fieldValue As String, Optional ByVal createNew As Boolean = True) As String
		Dim cursor As ICursor = Nothing
		Dim row As IRow
		Dim fieldIndex As Long
		Try
			Dim queryFilter As IQueryFilter = New QueryFilter
			' A string id is quoted with apostrophes doubled, while any other id is placed in the
			' clause as is, so a subbasin ID of 42 gives "FeatureID = 42".
			If TypeOf id Is String Then
				queryFilter.WhereClause = idField & " = '" & Microsoft.VisualBasic.Strings.Replace(CStr(id), "'", "''") & "'"
			Else
				queryFilter.WhereClause = idField & " = " & id
			End If

			cursor = modelTable.Search(queryFilter, False)

			row = cursor.NextRow()
			Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
			cursor = Nothing
			' With createNew False, used for every feature class update, a missing row is not
			' created and nothing is written.
			If row Is Nothing Then
				If createNew = True Then
					' The new row gets its key and is stored before the value is set, so later
					' calls for the same id find it through the search above.
					row = modelTable.CreateRow()
					fieldIndex = modelTable.FindField(idField)
					If fieldIndex <> -1 Then
						row.Value(fieldIndex) = id
						row.Store()
					End If
				End If
			End If
			' A fieldName absent from the table is skipped without error and the call still
			' returns "".
			If Not row Is Nothing Then
				fieldIndex = modelTable.FindField(fieldName)
				If fieldIndex <> -1 Then
					row.Value(fieldIndex) = fieldValue
					row.Store()
				End If
			End If
			Return ""
		Catch ex As Exception
			Return ex.ToString()
		Finally
			' Runs only when an exception came between the search and the early release above.
			If Not cursor Is Nothing Then
				System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor)
				cursor = Nothing
				System.GC.Collect()
				System.GC.WaitForPendingFinalizers()
			End If
		End Try
	End Function
End Class
End Namespace
