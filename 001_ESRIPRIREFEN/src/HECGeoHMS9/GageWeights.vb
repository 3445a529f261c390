' Adds an ArcMap command that writes a meteorologic model (.met) file, and optionally a matching
' .gage file, in which each subbasin polygon gets volume weights from how much of its area each
' gage polygon covers. OnCreate sets the captions and the help topic. OnClick stores the document,
' focus map and active view in fields, shows a wait cursor, checks that the framework extension is
' loaded and calls GageWeightsWp. GageWeightsWp gets the Subbasin and GagePoly layers from the
' framework wrapper and passes them to GageWeightsWk. GageWeightsWk finds or builds the
' intersection of the two layers, fills its key and percentage fields, then writes the files. The
' value 20000 passes through all three methods as a signal to show no further message.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports System.Exception
Imports System.ApplicationException
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ApUniqueIDMgr
Imports Microsoft.VisualBasic
Imports ESRI.ArcGIS.Editor
Imports ApUniqueIDMgrExt.IdConstants
Imports ESRI.PRIREFEN.ApHydro


Namespace HECGeoHMS9
''' <summary>
''' Registers the command with COM under the three GUID constants below. The class inherits
''' BaseCommand, whose m_caption, m_category and related fields are filled in OnCreate.
''' </summary>
<ComClass(GageWeights.ClassId, GageWeights.InterfaceId, GageWeights.EventsId)> _
Public Class GageWeights
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "a2288227-81c2-4da8-aeb2-89d280f1465c"
    Public Const InterfaceId As String = "3fa1a1dc-4e00-4a68-8104-77b44b0a64b5"
    Public Const EventsId As String = "651b2098-3a2a-4a83-aa8d-2ab301f4cdea"
#End Region

    ''' <summary>
    ''' m_app comes from the hook in OnCreate. m_doc, m_map and m_activeview are reset on every
    ''' OnClick. GageWeightsWk reads m_map and m_activeview, so OnClick must run before it.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    ''' <summary>
    ''' Created in OnClick. GageWeightsWk uses it again to reset the wait cursor, so it must exist
    ''' before GageWeightsWk is called.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen
    ''' <summary>
    ''' One geoprocessor is kept for the life of the command. GageWeightsWk saves its
    ''' AddOutputsToMap setting before running the intersect tool and restores it afterwards,
    ''' including when the user cancels.
    ''' </summary>
    Private m_geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Replaced by a new GPUtilities at the start of each GageWeightsWk call. It opens the
    ''' intersect output and opens and closes its edit sessions.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Binary Menus"
    ''' <summary>
    ''' Runs once when ArcMap creates the command. It only sets display properties and the help
    ''' topic and does not touch the map.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
        ' The HMSConfig built here supplies ToolsCategory below. It also supplies the ProjectID
        ' that GageWeightsWk uses to name the basin header table when reading units.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        '-----------------------------------------------------------
        'Initial Properties
        '-----------------------------------------------------------
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Gage Weights"
        m_message = "Gage Weights"
        ' For example, a category "X" gives the name "X_Gage Weights".
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        ' The configured help topic is looked up only when the program manager is loaded.
        ' Otherwise m_helpTopic stays empty and the next line falls back to the caption.
        If Not ApConfig.apProgMgr Is Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, _
                                              "GageWeights", _
                                              ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), _
                                              "")
        End If
        ' An empty topic becomes "Gage Weights". GageWeightsWp later turns it into the anchor
        ' "Gage_Weights" of the help URL.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub
#End Region

    ''' <summary>
    ''' Entry point for the button. It refreshes the map references the worker methods depend on and
    ''' runs the non-silent computation.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            '--------------------------------------------------------------------------
            ' Get map and mxd documents
            '--------------------------------------------------------------------------
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)
            '--------------------------------------------------------------------------
            'Cursor
            '--------------------------------------------------------------------------
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2) '  1 = Arrow; 2 = Wait
            '--------------------------------------------------------------------------
            'Make sure ApHydroApp is loaded
            '--------------------------------------------------------------------------
            Dim myUID As New ESRI.ArcGIS.esriSystem.UID
            Dim myApp As ApFramework9.ApProgWorkMgr
            myUID = New ESRI.ArcGIS.esriSystem.UID
            myUID.Value = "ApFramework9.ApProgWorkMgr"
            myApp = CType(m_app.FindExtensionByCLSID(myUID), ApFramework9.ApProgWorkMgr)
            If myApp Is Nothing Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If
            '--------------------------------------------------------------------------
            'Compute the gage weights
            '--------------------------------------------------------------------------
            GageWeightsWp(0)

        Catch ex As System.Exception
            ' An exception whose message is exactly "20000" (compared without case) is treated as
            ' already reported, so no message box is shown. Any other message is shown to the
            ' user.
            If StrComp(ex.Message, CStr(20000), vbTextCompare) <> 0 Then
                MsgBox(ex.Message, vbInformation, m_caption)
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Gathers and checks the input layers through the framework wrapper, then runs GageWeightsWk.
    ''' silent = 0 allows the completion message boxes here; other values suppress them.
    ''' </summary>
    Private Sub GageWeightsWp(ByVal silent As Integer)
        Dim BasinLayer As ApFramework9.ApLayers
        Dim dBasinLayers As ApFramework9.dCollection
        Dim errString As String
        Dim ex As System.ApplicationException
        Dim cGageWeights As Collection
        Try
            ' Without the shared program manager, none of the wrapper calls below can work, so the
            ' method stops here.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            '--------------------------------------------------------------------------
            'Define the dCollection for given layers
            '--------------------------------------------------------------------------
            Dim tagArrayStr As String = "Subbasin,GagePoly"
            ' Each of these strings holds two comma-separated entries, one for each tag in
            ' tagArrayStr and in the same order. The first entry applies to Subbasin and the
            ' second to GagePoly.
            Dim mustArrayBool As String = "1,1"
            Dim minSelectableArrayInt As String = "0,0"
            Dim maxSelectableArrayInt As String = "0,0"
            Dim ntargetDatasetsArray As String = "4,4"
            Dim nsourceDatasetsArray As String = "1,1"
            Dim userMsgString As String = ""
            Dim userMsgTitle As String = ""
            Dim userMsgTarget As String = ""
            Dim userMsgSource As String = ""
            ' The wrapper reads these ten values by position, so the order of the array slots must
            ' not change.
            Dim argArray(9) As Object
            argArray(0) = tagArrayStr
            argArray(1) = mustArrayBool
            argArray(2) = minSelectableArrayInt
            argArray(3) = maxSelectableArrayInt
            argArray(4) = ntargetDatasetsArray
            argArray(5) = nsourceDatasetsArray
            argArray(6) = userMsgString
            argArray(7) = userMsgTitle
            argArray(8) = userMsgTarget
            argArray(9) = userMsgSource
            'Define the ctlItems
            Dim frmCaption As String = "Weighted Gage"
            ' The element name of the current focus map is passed on as ctlItems(4).
            Dim apFramework9Subname As String = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            Dim ctlItems(5) As Object
            ctlItems(0) = frmCaption
            ' Builds the help link from the application path, the help file name and the topic
            ' with spaces replaced by underscores. For example, topic "Gage Weights" becomes the
            ' anchor "#Gage_Weights".
            ctlItems(1) = ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_") 'sHelpFile
            ctlItems(2) = ""
            ctlItems(3) = CStr(1) 'Multiple datasets
            ctlItems(4) = apFramework9Subname
            ctlItems(5) = ApConfig.configNodeName
            'Add all tables to list for the Subbasin
            cGageWeights = New Collection
            With cGageWeights
                ' Each entry starts with a layer tag and a field tag. GageWeightsWk later looks up
                ' the fields by the NAME and HYDROID tags, so these tags must stay in step with
                ' it.
                .Add("Subbasin,NAME, 1, 4, 20, 0, 1, Name, Name, Name")
                .Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
                .Add("GagePoly,NAME, 1, 4, 20, 0, 1, Name, Name, Name")
                .Add("GagePoly,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
            End With
            'Fill the dBasinLayers varriable
            dBasinLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, argArray, ctlItems, cGageWeights)
            'check if dBasinLayers is nothing, this is the case with Classic (AO) methods
            'if it is then gets errString from dBasinLayers & raise error
            If dBasinLayers Is Nothing Then
                errString = "Problem with input themes.  Operation cancelled!"
                ex = New System.ApplicationException(errString)
                Throw ex
            End If
            '--------------------------------------------------------------------------
            'Get the BasinLayers
            '--------------------------------------------------------------------------
            BasinLayer = dBasinLayers.GetValue(0)
            ' On success, slot 0 holds the chosen layers. When slot 0 is empty, slot 1 may hold an
            ' ApError describing why.
            If BasinLayer Is Nothing Then
                Dim apError As ApFramework9.ApError
                apError = dBasinLayers.GetValue(1)
                '-------------------------------------------------------------------
                'Error Check:  Check for undefined appError condition
                '-------------------------------------------------------------------
                If Not apError Is Nothing Then
                    errString = "Problem with input themes.  Operation cancelled!"
                    ' Error number 20000 ends the method with no message. Any other number is
                    ' thrown with the error text prepended. When slot 1 is also empty, the method
                    ' ends quietly.
                    If apError.Number <> 20000 Then
                        errString = apError.toString() & " " & errString
                        ex = New System.ApplicationException(errString)
                        Throw ex
                    End If
                    Exit Sub
                End If
            Else
                '-------------------------------------------------------------------
                'Error Check:  Must have at least one layer in selected dataframe
                '-------------------------------------------------------------------
                If BasinLayer.Count = 0 Then
                    errString = "Problem with input themes.  Operation cancelled!"
                    ex = New System.ApplicationException(errString)
                    Throw ex
                End If
                '--------------------------------------------------------------------------
                'Compute the gage weights and write the met file
                '--------------------------------------------------------------------------
                Dim lReturn As Long
                ' GageWeightsWk throws on failure, and the catch below shows the error text. Each
                ' of its Return statements gives 20000 after it has shown its own result or
                ' warning message.
                lReturn = GageWeightsWk(BasinLayer, frmCaption)
                ' A completion or error dialog appears only for a return value other than 20000,
                ' and only when silent is 0. OnClick passes 0.
                If lReturn <> 20000 AndAlso silent = 0 Then
                    If lReturn = 0 Then
                        MsgBox("Weighted Gage definition is completed!", vbInformation, frmCaption)
                    Else
                        MsgBox("Error occurred during Weighted Gage definition!", vbInformation, frmCaption)
                    End If
                End If
            End If
        Catch exc As System.Exception
            ' Every exception from the checks above or from GageWeightsWk ends up here as an
            ' information box titled with the method name.
            MsgBox(exc.Message, MsgBoxStyle.Information, "GageWeightsWp")
        End Try
    End Sub

    ''' \brief Write the met model file (and optionally the gage file) with the gage weights of each subbasin.
    ''' 
    ''' \param apLayers (in) - ApLayers object containing the Subbasin and GagePoly themes
    ''' \param title (in) - Caption for the messages
    ''' 
    ''' \return Long - return code
    Public Function GageWeightsWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        Dim gageLayer As ApFramework9.ApLayer
        Dim gageFLayer As IFeatureLayer
        Dim gageFC As IFeatureClass
        Dim gageKeyName As ApFramework9.ApField
        Dim gageKeyId As ApFramework9.ApField
        Dim subbasinLayer As ApFramework9.ApLayer
        Dim subFLayer As IFeatureLayer
        Dim subFC As IFeatureClass
        Dim targetKeyName As ApFramework9.ApField
        Dim targetKeyId As ApFramework9.ApField
        Dim sourceDataset As IDataset
        Dim sourceWksp As IWorkspace
        Dim geoDataset As IGeoDataset
        Dim metPath As String
        Dim basinName As String
        Dim metFileName As String
        Dim gageFileName As String
        Dim dlgMetFile As frmMetFileSelection
        Dim outFile As IO.FileInfo
        Dim fileStream As FileStream
        Dim fileWriter As StreamWriter
        Dim gageFileStream As FileStream
        Dim gageFileWriter As StreamWriter
        Dim writeGageFile As Boolean = False
        Dim metVersion As String
        Dim gpUtilities As IGPUtilities2
        Dim intersectFcName As String
        Dim intersectFC As IFeatureClass
        Dim gProc As GeoProcessor
        Dim addOutputs As Boolean
        Dim gpParams As IVariantArray
        Dim errString As String
        Dim intFeatureLayer As IFeatureLayer
        Dim pctFromIdx As Long
        Dim pctToIdx As Long
        Dim keyFromIdx As Long
        Dim keyToIdx As Long
        Dim gageAreaIdx As Long
        Dim subAreaIdx As Long
        Dim intAreaIdx As Long
        Dim gageDataset As IDataset
        Dim subDataset As IDataset
        Dim intDataset As IDataset
        Dim dispTable As IDisplayTable
        Dim joinTable As ITable
        Dim joinCursor As ICursor
        Dim joinRow As IRow
        Dim trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
        Dim intersectFeat As IFeature
        Dim gageArea As Double
        Dim intArea As Double
        Dim subArea As Double
        Dim editCount As Long
        Dim targetCursor As IFeatureCursor
        Dim targetFeat As IFeature
        Dim numFeat As Long
        Dim pieceCount As Long
        Dim statBar As ESRI.ArcGIS.esriSystem.IStatusBar
        Dim stepPro As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim projUnits As String
        Dim subCount As Long
        Dim tCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
        Dim precipMethod As String
        Dim gageCursor As IFeatureCursor
        Dim gageFeat As IFeature
        Dim gageName As Object
        Dim nullGageName As Boolean
        Dim nullSubName As Boolean
        Dim subRelClass As IRelationshipClass
        Dim gageRelClass As IRelationshipClass
        Dim subName As Object
        Dim hydCnt As Integer
        Dim totalPercent As Double
        Dim intersectSet As ESRI.ArcGIS.esriSystem.ISet
        Dim gageSet As ESRI.ArcGIS.esriSystem.ISet
        Dim pctToValue As Object
        Dim percToDbl As Double
        Dim percentage As Double
        Dim userMessage As String
        Dim ex As System.ApplicationException

        ' A fresh GPUtilities is created for each run, so edit sessions from an earlier run are
        ' not reused.
        m_gpUtilities = New GPUtilities
        Try
            '--------------------------------------------------------------------------
            'Get the gage polygon layer and its fields
            '--------------------------------------------------------------------------
            gageLayer = apLayers.GetApLayerByTagName("GagePoly")
            ' The ApLayer wraps a map layer, and the code casts that layer to a feature layer to
            ' reach its feature class.
            gageFLayer = CType(gageLayer.pLayer, IFeatureLayer)
            gageFC = gageFLayer.FeatureClass
            ' Field indexes are refreshed against the current feature class before their .index
            ' values are used to read gage names in both loops below.
            gageLayer.Fields.UpdateFieldsIndex(gageFC)
            gageKeyName = gageLayer.Fields.GetApFieldByTagName("NAME")
            gageKeyId = gageLayer.Fields.GetApFieldByTagName("HYDROID")
            '--------------------------------------------------------------------------
            'Get the subbasin layer and its fields
            '--------------------------------------------------------------------------
            subbasinLayer = apLayers.GetApLayerByTagName("Subbasin")
            subFLayer = CType(subbasinLayer.pLayer, IFeatureLayer)
            subFC = subFLayer.FeatureClass
            subbasinLayer.Fields.UpdateFieldsIndex(subFC)
            targetKeyName = subbasinLayer.Fields.GetApFieldByTagName("NAME")
            targetKeyId = subbasinLayer.Fields.GetApFieldByTagName("HYDROID")
            ' The subbasin workspace decides where the intersect output is stored and where the
            ' project units are read. The subbasin extent limits which gages are listed in the met
            ' file.
            sourceDataset = CType(subFC, IDataset)
            sourceWksp = sourceDataset.Workspace
            geoDataset = CType(subFC, IGeoDataset)
            '--------------------------------------------------------------------------
            'Select the met file
            '--------------------------------------------------------------------------
            metPath = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName, m_map.Name)
            ' Makes sure the folder ends in a backslash. For example, "D:\proj" becomes
            ' "D:\proj\", so the file name can be appended directly.
            metPath = IIf(Right(metPath, 1) = "\", metPath, metPath & "\")
            ' The met file is named after the map, and the same name is written as the Basin Model
            ' List entry.
            basinName = ApConfig.apProgMgr.pMap.Name
            metFileName = metPath & basinName & ".met"
            ' The dialog is held in a shared reference, so any earlier instance is closed before a
            ' new one replaces it.
            If Not HMSMetFileSelectionForms.MetFilePathForm Is Nothing Then
                HMSMetFileSelectionForms.MetFilePathForm.Close()
            End If
            dlgMetFile = New frmMetFileSelection(metPath)
            HMSMetFileSelectionForms.MetFilePathForm = dlgMetFile
            HMSMetFileSelectionForms.MetFilePathForm.txtMetFile.Text = metFileName
            HMSMetFileSelectionForms.MetFilePathForm.ShowDialog()
            ' When the shared reference has been cleared after the dialog closes, the method
            ' returns 20000 without opening any file.
            If HMSMetFileSelectionForms.MetFilePathForm Is Nothing Then
                Return 20000
            End If
            metFileName = HMSMetFileSelectionForms.MetFilePathForm.txtMetFile.Text
            ' Drops the last four characters of the chosen path and adds ".gage". For example,
            ' "Basin1.met" becomes "Basin1.gage".
            gageFileName = metFileName.Substring(0, metFileName.Length - 4) & ".gage"
            outFile = New IO.FileInfo(metFileName)
            ' When the met file exists and the user declines, the method returns 20000 before any
            ' stream is opened. On Yes, the old file is deleted first so OpenOrCreate starts with
            ' an empty file.
            If outFile.Exists Then
                If MsgBox(metFileName & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Met File Overwrite") = MsgBoxResult.No Then
                    Return 20000
                End If
                outFile.Delete()
            End If
            fileStream = New FileStream(metFileName, FileMode.OpenOrCreate, FileAccess.Write)
            fileWriter = New StreamWriter(fileStream)
            outFile = New IO.FileInfo(gageFileName)
            ' Declining to overwrite an existing gage file only leaves writeGageFile False. The
            ' met file is still written, and the gage blocks below are skipped.
            If outFile.Exists Then
                If MsgBox(gageFileName & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Gage File Overwrite") = MsgBoxResult.Yes Then
                    writeGageFile = True
                    outFile.Delete()
                End If
            Else
                writeGageFile = True
            End If
            metVersion = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "HMSModel", "HMSVersion", "")
            ' A missing setting falls back to version "3.4.0".
            metVersion = IIf(metVersion = "", "3.4.0", metVersion)
            If writeGageFile Then
                gageFileStream = New FileStream(gageFileName, FileMode.OpenOrCreate, FileAccess.Write)
                gageFileWriter = New StreamWriter(gageFileStream)
                ' The gage manager takes its name from the met file name without its extension, so
                ' both files share a base name.
                gageFileWriter.WriteLine("Gage Manager: " & IO.Path.GetFileNameWithoutExtension(fileStream.Name))
                gageFileWriter.WriteLine("     Version: " & metVersion)
                gageFileWriter.WriteLine("End:")
                gageFileWriter.WriteLine("")
            End If
            '--------------------------------------------------------------------------
            'Open the intersection of gage polygons and subbasins, create it if missing
            '--------------------------------------------------------------------------
            gpUtilities = New GPUtilities
            ' The intersect output goes in the subbasin workspace under the subbasin layer's
            ' target dataset. It is named from the gage alias and the subbasin layer name, for
            ' example "GagePoly_Subbasin".
            intersectFcName = sourceWksp.PathName & "\" & subbasinLayer.TargetDatasets & "\" & gageFC.AliasName & "_" & subbasinLayer.Name
            ' Failure to open is swallowed on purpose. It leaves intersectFC as Nothing, which
            ' makes the block below build the intersection.
            Try
                intersectFC = gpUtilities.OpenFeatureClassFromString(intersectFcName)
            Catch openEx As System.Exception
            End Try
            ' An existing intersection is reused as it is, so its KEYFROM, KEYTO and PCTTO values
            ' must come from an earlier run of this block. They are not recomputed.
            If intersectFC Is Nothing Then
                gProc = New GeoProcessor
                m_app.StatusBar.Message(0) = "Intersecting " & gageFC.AliasName & " with " & subbasinLayer.Name & "..."
                m_mousecursor.SetCursor(2)
                addOutputs = m_geoProcessor.AddOutputsToMap
                ' The intersect tool runs with AddOutputsToMap set to True. The saved value is put
                ' back on both the cancel path and the normal path.
                m_geoProcessor.AddOutputsToMap = True
                gpParams = New VarArray
                ' The two inputs are passed as one string separated by " ; ". ONLY_FID keeps only
                ' the FID_ columns that link each piece back to its gage and subbasin.
                gpParams.Add(gageFC.AliasName & " ; " & subFC.AliasName)
                gpParams.Add(intersectFcName)
                gpParams.Add("ONLY_FID")
                m_geoProcessor.Execute("Intersect_analysis", gpParams, Nothing)
                intersectFC = CType(m_gpUtilities.OpenDatasetFromLocation(intersectFcName), IFeatureClass)
                ' When the output carries a second HydroID column named HydroID_1, it is dropped.
                If intersectFC.FindField("HydroID_1") <> -1 Then
                    gpParams = New VarArray
                    gpParams.Add(intersectFcName)
                    gpParams.Add("HydroID_1")
                    m_geoProcessor.Execute("DeleteField_management", gpParams, Nothing)
                End If
                ' These four columns will hold, for each intersect piece, the gage OID, the
                ' subbasin OID, the piece's share of the gage area and its share of the subbasin
                ' area.
                GDBHelper.AddFieldToObjectClass(intersectFcName, "KEYFROM", "LONG", errString)
                GDBHelper.AddFieldToObjectClass(intersectFcName, "KEYTO", "LONG", errString)
                GDBHelper.AddFieldToObjectClass(intersectFcName, "PCTFROM", "DOUBLE", errString)
                GDBHelper.AddFieldToObjectClass(intersectFcName, "PCTTO", "DOUBLE", errString)
                intFeatureLayer = New FeatureLayer
                intFeatureLayer.FeatureClass = intersectFC
                ' Joins the gage and subbasin tables on FID_<alias> against each OID, so every
                ' joined row shows the piece together with its gage and subbasin areas and OIDs.
                GDBHelper.JoinTableToLayer(CType(intFeatureLayer, IGeoFeatureLayer), CType(gageFC, ITable), "FID_" & gageFC.AliasName, gageFC.OIDFieldName, errString)
                GDBHelper.JoinTableToLayer(CType(intFeatureLayer, IGeoFeatureLayer), CType(subFC, ITable), "FID_" & subFC.AliasName, subFC.OIDFieldName, errString)
                ' The key and percentage values are written inside an edit session. It is closed
                ' and reopened every 1000 rows, and finally closed after the loop.
                m_gpUtilities.SetupEditSession(intersectFC)
                pctFromIdx = intersectFC.FindField("PCTFROM")
                pctToIdx = intersectFC.FindField("PCTTO")
                keyFromIdx = intersectFC.FindField("KEYFROM")
                keyToIdx = intersectFC.FindField("KEYTO")
                gageAreaIdx = gageFC.FindField(gageFC.AreaField.Name)
                subAreaIdx = subFC.FindField(subFC.AreaField.Name)
                intAreaIdx = intersectFC.FindField(intersectFC.AreaField.Name)
                m_app.StatusBar.Message(0) = "Computing area percentage..."
                gageDataset = CType(gageFC, IDataset)
                subDataset = CType(subFC, IDataset)
                intDataset = CType(intersectFC, IDataset)
                dispTable = CType(intFeatureLayer, IDisplayTable)
                joinTable = dispTable.DisplayTable
                ' A non-recycling cursor is used because the values of each row are read while the
                ' matching feature is edited.
                joinCursor = joinTable.Search(Nothing, False)
                joinRow = joinCursor.NextRow()
                trackCancel = New ESRI.ArcGIS.Carto.TrackCancel
                Do While Not joinRow Is Nothing
                    If Not trackCancel.Continue() Then
                        errString = "Operation cancelled by the user!"
                        m_gpUtilities.CleanupEditSession(False)
                        m_geoProcessor.AddOutputsToMap = addOutputs
                        ex = New System.ApplicationException(errString)
                        Throw ex
                    End If
                    ' The joined table keeps the intersect feature class's OIDs, so the row's OID
                    ' fetches the same piece for editing.
                    intersectFeat = intersectFC.GetFeature(joinRow.OID)
                    ' Column names in the joined table are qualified as "<dataset>.<field>", which
                    ' is why each lookup prefixes the browse name.
                    gageArea = CDbl(joinRow.Value(joinTable.FindField(gageDataset.BrowseName & "." & gageFC.AreaField.Name)))
                    intArea = CDbl(joinRow.Value(joinTable.FindField(intDataset.BrowseName & "." & intersectFC.AreaField.Name)))
                    intersectFeat.Value(CInt(keyFromIdx)) = joinRow.Value(joinTable.FindField(gageDataset.BrowseName & "." & gageFC.OIDFieldName))
                    ' PCTFROM is the share of the gage polygon covered by this piece. For example,
                    ' a piece of area 2.5 in a gage polygon of area 10 gives 25.
                    intersectFeat.Value(CInt(pctFromIdx)) = intArea / gageArea * 100
                    intersectFeat.Store()
                    subArea = CDbl(joinRow.Value(joinTable.FindField(subDataset.BrowseName & "." & subFC.AreaField.Name)))
                    intersectFeat.Value(CInt(keyToIdx)) = joinRow.Value(joinTable.FindField(subDataset.BrowseName & "." & subFC.OIDFieldName))
                    ' PCTTO is the share of the subbasin covered by this piece. For example, area
                    ' 2.5 in a subbasin of area 5 gives 50. The weights written to the met file
                    ' come from this value.
                    intersectFeat.Value(CInt(pctToIdx)) = intArea / subArea * 100
                    intersectFeat.Store()
                    editCount = editCount + 1
                    ' After every 1000 edited pieces, the session is closed, garbage collection is
                    ' forced so finalizers release the COM wrappers built up in the loop, and the
                    ' session is reopened on the same feature class.
                    If editCount = 1000 Then
                        m_gpUtilities.CleanupEditSession(False)
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        m_gpUtilities.SetupEditSession(intersectFC)
                        editCount = 0
                    End If
                    joinRow = joinCursor.NextRow()
                Loop
                m_gpUtilities.CleanupEditSession(False)
                m_geoProcessor.AddOutputsToMap = addOutputs
            End If
            ' Read again here because the block above runs only when the intersection was just
            ' built. When an existing output is reused, this is the only place the index is set.
            pctToIdx = intersectFC.FindField("PCTTO")
            '--------------------------------------------------------------------------
            'Progress bar
            '--------------------------------------------------------------------------
            targetCursor = subFC.Search(Nothing, False)
            ' numFeat sizes the progress bar and is also passed to the gage spatial query below.
            numFeat = subFC.FeatureCount(Nothing)
            targetFeat = targetCursor.NextFeature()
            statBar = m_app.StatusBar
            stepPro = statBar.ProgressBar
            stepPro.Show()
            ' The progress bar gets a range only when there is more than one subbasin. The Step
            ' calls in the subbasin loop use the same test.
            If numFeat > 1 Then
                stepPro.MaxRange = CInt(numFeat)
                stepPro.MinRange = 0
                stepPro.Message = "Defining meteorologic model - Gage Weights."
                stepPro.StepValue = 1
                stepPro.Position = 0
            End If
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Defining meteorologic model - Gage Weights."
            ' Units are read from the basin header table for this project ID. They go into the met
            ' header and decide IN or MM in the gage file.
            projUnits = m_hmsFunctions.ReturnHMSUnit(sourceWksp, "BasinHeader" & m_hmsConfig.ProjectID, "PROJUNIT")
            subCount = 0
            ' This cancel tracker is checked once per subbasin in the weights loop. It is separate
            ' from the one used while filling the intersect fields.
            tCancel = New ESRI.ArcGIS.Display.CancelTracker
            ' A missing setting falls back to method "Weighted Gages".
            precipMethod = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "Weighted Gage", "PrecipitationMethod", "")
            precipMethod = IIf(precipMethod = "", "Weighted Gages", precipMethod)
            '--------------------------------------------------------------------------
            'Met file header
            '--------------------------------------------------------------------------
            fileWriter.WriteLine("Meteorology: " & IO.Path.GetFileNameWithoutExtension(fileStream.Name))
            fileWriter.WriteLine("   Description: Met model created with HEC-GeoHMS v5.0")
            fileWriter.WriteLine("   Last Modified Date: " & DateTime.Now.Date)
            fileWriter.WriteLine("   Last Modified Time: " & DateTime.Now.ToString("HH:mm:ss"))
            fileWriter.WriteLine("   Version: " & metVersion)
            fileWriter.WriteLine("   Unit System: " & projUnits)
            fileWriter.WriteLine("   Precipitation Method: " & precipMethod)
            fileWriter.WriteLine("Basin Model List: " & basinName)
            fileWriter.WriteLine("End:")
            fileWriter.WriteLine("")
            '--------------------------------------------------------------------------
            'Gages within the subbasin extent
            '--------------------------------------------------------------------------
            gageCursor = HMSFunctions.SpatialQuery(gageFC, geoDataset.Extent, esriSpatialRelEnum.esriSpatialRelIntersects, numFeat)
            gageFeat = gageCursor.NextFeature()
            Do While Not gageFeat Is Nothing
                gageName = gageFeat.Value(gageKeyName.index)
                ' A gage with no name stops the run with return 20000. The Finally block still
                ' flushes and closes both writers, so lines already written stay in the files.
                If IsDBNull(gageName) Then
                    nullGageName = True
                    MsgBox("Gage polygon with Null name found. Assign names and try again!", MsgBoxStyle.OkOnly, title)
                    Return 20000
                End If
                fileWriter.WriteLine("Gage: " & gageName)
                fileWriter.WriteLine("   Type: Recording")
                fileWriter.WriteLine("End:")
                fileWriter.WriteLine("")
                If writeGageFile Then
                    gageFileWriter.WriteLine("Gage: " & gageName)
                    gageFileWriter.WriteLine("     Unit System: " & projUnits)
                    ' Only "English" (compared without case) gives inches. Any other unit text
                    ' gives millimetres.
                    If StrComp(projUnits, "English", vbTextCompare) = 0 Then
                        gageFileWriter.WriteLine("     Units: IN")
                    Else
                        gageFileWriter.WriteLine("     Units: MM")
                    End If
                    gageFileWriter.WriteLine("     Gage Type: Precipitation")
                    gageFileWriter.WriteLine("     Start Time: 1 January 2000, 00:00")
                    gageFileWriter.WriteLine("     End Time: 2 January 2000, 00:00")
                    gageFileWriter.WriteLine("End:")
                    gageFileWriter.WriteLine("")
                End If
                gageFeat = gageCursor.NextFeature()
            Loop
            ' The cursor is released and cleared here, so the Finally block does not release it a
            ' second time.
            Marshal.ReleaseComObject(gageCursor)
            gageCursor = Nothing
            ' A single parameters block names the precipitation method and fixes the weighting
            ' options that apply to all subbasins.
            fileWriter.WriteLine("Precip Method Parameters: " & precipMethod)
            fileWriter.WriteLine("   Use HEC1 Weighting Scheme: Yes")
            fileWriter.WriteLine("   Set Missing Data to Zero: Yes")
            fileWriter.WriteLine("   Use Indexing: No")
            fileWriter.WriteLine("   Allow Depth Override: No")
            fileWriter.WriteLine("End:")
            fileWriter.WriteLine("")
            '--------------------------------------------------------------------------
            'Gage weights for each subbasin
            '--------------------------------------------------------------------------
            If Not targetCursor Is Nothing Then
                Marshal.ReleaseComObject(targetCursor)
            End If
            targetCursor = subFC.Search(Nothing, False)
            targetFeat = targetCursor.NextFeature()
            ' Two in-memory one-to-one relationships are built. KEYTO links pieces to subbasin
            ' OIDs, and KEYFROM links pieces to gage OIDs, so each subbasin can reach its pieces
            ' and each piece its gage.
            subRelClass = GDBHelper.JoinObjectClassesInMemory(intersectFC, subFC, esriRelCardinality.esriRelCardinalityOneToOne, "KEYTO", subFC.OIDFieldName, errString)
            gageRelClass = GDBHelper.JoinObjectClassesInMemory(intersectFC, gageFC, esriRelCardinality.esriRelCardinalityOneToOne, "KEYFROM", gageFC.OIDFieldName, errString)
            Do While Not targetFeat Is Nothing
                subCount = subCount + 1
                ' Checked once per subbasin. Cancelling throws, and the error text is shown by
                ' GageWeightsWp.
                If Not tCancel.Continue() Then
                    userMessage = "Operation cancelled by the user!"
                    ex = New System.ApplicationException(userMessage)
                    Throw ex
                End If
                subName = targetFeat.Value(targetKeyName.index)
                If IsDBNull(subName) Then
                    nullSubName = True
                    MsgBox("Subbasin with Null name found. Assign names and try again!", MsgBoxStyle.OkOnly, title)
                    Return 20000
                End If
                fileWriter.WriteLine("Subbasin: " & subName)
                hydCnt = 0
                totalPercent = 0
                ' Gets all intersect pieces of this subbasin. Their count lets the loop spot the
                ' last piece, which takes the rounding remainder.
                intersectSet = subRelClass.GetObjectsRelatedToObject(targetFeat)
                intersectSet.Reset()
                intersectFeat = CType(intersectSet.Next(), IFeature)
                pieceCount = intersectSet.Count
                Do While Not intersectFeat Is Nothing
                    ' Takes the first gage related to the piece, relying on the one-to-one KEYFROM
                    ' link.
                    gageSet = gageRelClass.GetObjectsRelatedToObject(intersectFeat)
                    gageSet.Reset()
                    gageFeat = CType(gageSet.Next(), IFeature)
                    gageName = gageFeat.Value(gageKeyName.index)
                    If IsDBNull(gageName) Then
                        nullGageName = True
                        MsgBox("Gage polygon with Null name found. Assign names and try again!", MsgBoxStyle.OkOnly, title)
                        Return 20000
                    End If
                    hydCnt = hydCnt + 1
                    pctToValue = intersectFeat.Value(CInt(pctToIdx))
                    If IsDBNull(pctToValue) Then
                        MsgBox("Intersect polygon with Null value found for PctTo field. Please run the intersection and try again!", MsgBoxStyle.OkOnly, title)
                        Return 20000
                    End If
                    ' Converts the PCTTO percentage to a fraction rounded to four decimals. For
                    ' example, 62.5 becomes 0.625 and is written as 0.625.
                    percToDbl = pctToValue / 100
                    percentage = CDbl(Format(percToDbl, "0.0000"))
                    ' Every piece but the last adds its rounded weight to the running total. The
                    ' last piece gets 1 minus that total, so the weights add up to exactly 1. For
                    ' example, PCTTO values 33.333, 33.333 and 33.334 give 0.3333, 0.3333 and 1 −
                    ' 0.6666 = 0.3334.
                    If hydCnt <> pieceCount Then
                        totalPercent += percentage
                        totalPercent = CDbl(Format(totalPercent, "0.0000"))
                    Else
                        percentage = CDbl(Format(1 - totalPercent, "0.0000"))
                    End If
                    fileWriter.WriteLine("   Gage: " & gageName)
                    fileWriter.WriteLine("   Volume Weight: " & percentage)
                    ' The temporal distribution weight is written with no value.
                    fileWriter.WriteLine("   Temporal Distribution Weight: ")
                    intersectFeat = CType(intersectSet.Next(), IFeature)
                Loop
                ' Each subbasin block ends with "End:", with no blank line after it, unlike the
                ' header and gage blocks.
                fileWriter.WriteLine("End:")
                targetFeat = targetCursor.NextFeature()
                ' The progress bar advances and its message shows how many subbasins have been
                ' done, only when it was given a range above.
                If numFeat > 1 Then
                    stepPro.Step()
                    stepPro.Message = "Defining meteorologic model " & subCount & ".. Hit Esc to Cancel"
                End If
            Loop
            ' The cursor and relationship classes are released and cleared here, so the Finally
            ' block skips them.
            Marshal.ReleaseComObject(targetCursor)
            targetCursor = Nothing
            If Not subRelClass Is Nothing Then
                Marshal.ReleaseComObject(subRelClass)
                subRelClass = Nothing
            End If
            If Not gageRelClass Is Nothing Then
                Marshal.ReleaseComObject(gageRelClass)
                gageRelClass = Nothing
            End If
            If Not geoDataset Is Nothing Then
                Marshal.ReleaseComObject(geoDataset)
                geoDataset = Nothing
            End If
            If nullSubName Then
                MsgBox("Subbasins with Null name are skipped and no entry is made in the met file!", MsgBoxStyle.OkOnly, title)
                Return 20000
            End If
            If writeGageFile Then
                userMessage = "Following met and gage files are successfully created!"
                userMessage = userMessage & vbCrLf & "Met file " & metFileName & "."
                userMessage = userMessage & vbCrLf & "Gage file " & gageFileName & "."
                MsgBox(userMessage, MsgBoxStyle.OkOnly, title)
            Else
                MsgBox("Met file " & metFileName & " is successfully created!", MsgBoxStyle.OkOnly, title)
            End If
            ' Success also returns 20000, after the confirmation box above, so the caller adds no
            ' message of its own.
            Return 20000
        Catch exc As System.Exception
            ' The function value is set to 20003 before the exception is rethrown, but the caller
            ' receives the exception rather than a value, and GageWeightsWp shows its message.
            GageWeightsWk = 20003
            Throw exc
        Finally
            '--------------------------------------------------------------------------
            'Cleanup
            '--------------------------------------------------------------------------
            If Not stepPro Is Nothing Then
                stepPro.Hide()
            End If
            If Not gageCursor Is Nothing Then
                Marshal.ReleaseComObject(gageCursor)
                gageCursor = Nothing
            End If
            If Not joinCursor Is Nothing Then
                Marshal.ReleaseComObject(joinCursor)
                joinCursor = Nothing
            End If
            If Not targetCursor Is Nothing Then
                Marshal.ReleaseComObject(targetCursor)
                targetCursor = Nothing
            End If
            If Not fileWriter Is Nothing Then
                ' Each writer is flushed and closed before its stream is closed, so buffered lines
                ' reach the file.
                fileWriter.Flush()
                fileWriter.Close()
                fileWriter = Nothing
            End If
            If Not fileStream Is Nothing Then
                fileStream.Close()
                fileStream = Nothing
            End If
            If Not gageFileWriter Is Nothing Then
                gageFileWriter.Flush()
                gageFileWriter.Close()
                gageFileWriter = Nothing
            End If
            If Not gageFileStream Is Nothing Then
                gageFileStream.Close()
                gageFileStream = Nothing
            End If
            ' Refreshes the map so an intersect output added by the geoprocessor is drawn. This
            ' needs m_activeview to have been set by OnClick.
            m_activeview.Refresh()
        End Try
    End Function

End Class
End Namespace
