' Adds an ArcMap command that builds a grid of cells over the subbasins and records, for each
' piece where a cell meets a subbasin, its area and its flow length. OnClick checks that the
' document is saved and takes a spatial reference from a template feature class, falling back to
' the map's. It then shows the modal method form; the form's shared instance later supplies the
' spatial reference and the grid type. ModclarkWp gathers the subbasin, flow direction, flow
' length and intersect layers through the framework's layer wrapper and hands them to ModclarkWk.
' ModclarkWk projects the subbasins, asks ModclarkProcessWp for the second set of layers,
' intersects them with a generated fishnet, and fills MOD_AREA and FLOWLENGTH. In OnClick an
' exception whose message is 20000 marks a cancellation and is not shown.
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Drawing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports Microsoft.VisualBasic
Imports ESRI.ArcGIS.DataSourcesFile


Namespace HECGeoHMS9
''' <summary>
''' Summary description for GridCellProcessing2.cls
''' </summary>
<ComClass(GridCellProcessing2.ClassId, GridCellProcessing2.InterfaceId, GridCellProcessing2.EventsId), ProgId("ESRI.PRIREFEN.HECGeoHMS9.GridCellProcessing2")> Public Class GridCellProcessing2
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' COM identities for the class, its interface and its events, consumed by the ComClass
    ''' attribute; changing one makes this a different COM class to ArcMap.
    ''' </summary>
    Public Const ClassId As String = "d505b893-dcc9-419a-ae5a-b4fa182761ba"
    Public Const InterfaceId As String = "f09c93b7-02fb-4c49-8be6-c4d8ac29d0ad"
    Public Const EventsId As String = "6a4875f9-98f9-44ee-865b-7f343f48212f"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    ''' <summary>
    ''' View of the map that was focused when OnClick ran; ModclarkWk refreshes it at the end even
    ''' after it has switched m_map to another map.
    ''' </summary>
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    ''' <summary>
    ''' Help topic read from the framework configuration in OnCreate, defaulting to the caption;
    ''' ModclarkWp turns it into a help anchor and ModclarkProcessWp passes it as it is.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
    ''' <summary>
    ''' Tag name of the grid layer, set in ModclarkProcessWp from the form's HRAP option and read
    ''' back in ModclarkWk, so ModclarkProcessWp must run before that lookup.
    ''' </summary>
    Private m_rainGridName As String

    ''' <summary>
    ''' Runs once when ArcMap creates the command: stores the application hook, builds the HMS
    ''' configuration and fills the BaseCommand display properties.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        Me.m_bitmap = Nothing

        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Grid Cell Processing"
        m_message = "Grid Cell Processing"

        ' The internal name joins category and caption, so a category X gives "X_Grid Cell
        ' Processing".
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        ' The help topic lookup needs the framework's program manager; without it m_helpTopic
        ' stays empty and the next line falls back to the caption.
        If Not ApConfig.apProgMgr Is Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "GridCellProcessing", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
        End If
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    ''' <summary>
    ''' Entry point for the button. Every failure surfaces here as an information box, except the
    ''' 20000 marker, and the Finally block releases the COM objects created for the template
    ''' lookup.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pWSFactory As IWorkspaceFactory
        Dim pWS As IWorkspace
        Dim pPropSet As IPropertySet
        Dim bOpen As Boolean
        Dim pSR As ISpatialReference
        Dim pFC As IFeatureClass
        Dim pGeoDS As IGeoDataset
        Dim pFWS As IFeatureWorkspace
        Dim ModclarkForm As frmModClarkMethod
        Try

            'get the active view from the ArcMap
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            'Check if the current ArcMap document is saved
            bOpen = m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False)
            ' An unsaved document stops the command through the 20000 marker, so the catch block
            ' adds no message of its own.
            If Not bOpen Then
                Dim sMessage As String = 20000
                Dim pExcept As New System.ApplicationException(sMessage)
                Throw pExcept
            End If

            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)

            'get the Spatial Reference
            pPropSet = New PropertySet
            ' The template schema database is expected in the application folder; its HRAP_Alb
            ' feature class is opened only to read a spatial reference for the form.
            pPropSet.SetProperty("DATABASE", ApConfigBasic.getAppPath & "GeoHMSSchema.mdb")
            pWSFactory = New AccessWorkspaceFactory

            pWS = pWSFactory.Open(pPropSet, m_app.hWnd)
            If pWS IsNot Nothing Then
                'This is the template fc
                pFWS = pWS
                pFC = pFWS.OpenFeatureClass("HRAP_Alb")

                If Not pFC Is Nothing Then
                    pGeoDS = pFC
                    pSR = pGeoDS.SpatialReference
                End If
            End If

            ' If the template database yields no HRAP_Alb class, the map's spatial reference is
            ' used instead.
            If pSR Is Nothing Then
                pSR = m_map.SpatialReference
            End If


            ' Only one form instance is kept in the shared holder. An open one is closed before
            ' the new one replaces it, because ModclarkWk and ModclarkProcessWp read the shared
            ' instance, not this local.
            If Not HMSModClarkMethodForms.ModClarkMethodForm Is Nothing Then
                HMSModClarkMethodForms.ModClarkMethodForm.Close()
            End If

            ModclarkForm = New frmModClarkMethod(pSR)
            HMSModClarkMethodForms.ModClarkMethodForm = ModclarkForm

            HMSModClarkMethodForms.ModClarkMethodForm.ShowDialog()
            ' The form is modal, so it has closed by this point; a cleared shared reference is
            ' treated as cancellation and ends the command silently.
            If HMSModClarkMethodForms.ModClarkMethodForm Is Nothing Then

                Dim sMessage As String = 20000
                Dim pExcept As New System.ApplicationException(sMessage)
                Throw pExcept

            End If

            ' A silent value of 0 lets ModclarkWp show the result message.
            ModclarkWp(silent:=0)
        Catch ex As Exception
            ' A message equal to 20000, compared as text without regard to case, is a cancellation
            ' and stays silent; any other message is shown.
            If StrComp(ex.Message, 20000, vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, Me.m_caption)
            End If
        Finally
            If Not pPropSet Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pPropSet)
                pPropSet = Nothing
            End If
            If Not pWSFactory Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWSFactory)
                pWSFactory = Nothing
            End If
            If Not pWS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWS)
                pWS = Nothing
            End If
            If Not pSR Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSR)
                pSR = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Collects the input layers for the computation through the framework's layer wrapper and runs
    ''' ModclarkWk. A silent value of 0 shows its result text and any other value suppresses it.
    ''' Errors are shown in a box titled ModclarkWp instead of being rethrown.
    ''' </summary>
    Private Sub ModclarkWp(ByVal silent As Integer)
        Dim apLayers As ApFramework9.ApLayers
        Dim apTempLayers As ApFramework9.dCollection
        Dim vANDLayers As Collection
        Dim outName As String, vANDRequiredFlags As String, apFields As String, vOptions As String, vORKeywords As String, pFieldsClass As String, CandidateLayers As String
        Dim m_aoInputs() As Object
        Dim pSilent As String, outLayers As String, pApMapBoundry As String, pelement As String
        Dim vAndRequestDef() As Object
        Dim vReturn As String, common As String
        Dim pUID As UID
        Dim cmHMSUIDMgr As ApUniqueIDMgrExt.UniqueIDMgr
        Dim noLoop As String
        Try
            'sanity check
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            pUID = New UID
            pUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            cmHMSUIDMgr = CType(ApConfig.Editor.FindExtension(pUID), ApUniqueIDMgrExt.UniqueIDMgr)
            If cmHMSUIDMgr Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If

            'make sure projectID variable is set
            vReturn = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "GenerateProject", "ActiveProjectID", "")
            ' An empty active project ID falls back to 999; a stored value that is not numeric is
            ' ignored, and ProjectID keeps its previous value.
            vReturn = IIf(vReturn = "", 999, vReturn)
            If IsNumeric(vReturn) Then
                m_hmsConfig.ProjectID = vReturn
            End If
            ' The strings below are parallel comma lists with one entry per layer, in outLayers
            ' order: Subbasin, FlowDirGrid, FlowLength, GridCellIntersect. Adding a layer means
            ' adding an entry at the same position in each list.
            outLayers = "Subbasin,FlowDirGrid,FlowLength,GridCellIntersect" 'server name of the output layer(s)
            pFieldsClass = "1,1,1,0"
            apFields = "0,0,0,1"
            pApMapBoundry = "0,1,1,0"
            pSilent = "4,7,7,4"
            vORKeywords = ""
            vANDRequiredFlags = "False,False,True,False" 'whether the layer is mandatory
            ' Only the last name gets the project ID appended: with ID 999 this reads
            ' "Subbasin,FlowDirGrid,FlowLength,GridCellIntersect999".
            CandidateLayers = "Subbasin,FlowDirGrid,FlowLength,GridCellIntersect" & m_hmsConfig.ProjectID
            vOptions = "Subbasin,FlowDirGrid,FlowLength,GridCellIntersect" 'server name of the input layer(s)
            outName = "Subbasin,FlowDirGrid,FlowLength,GridCellIntersect" & m_hmsConfig.ProjectID 'name of the output layer(s)

            'final preparation for the inputs
            m_aoInputs = New Object() {outLayers, pFieldsClass, apFields, pApMapBoundry, pSilent, vORKeywords, vANDRequiredFlags, CandidateLayers, vOptions, outName}

            ' The wrapper receives the settings as positional arrays, so the order of the entries
            ' in m_aoInputs and vAndRequestDef matters.
            common = "Grid Cell Computation"
            pelement = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            noLoop = 1
            ' The help reference is the help file path plus an anchor built from the topic with
            ' spaces replaced by underscores, so "Grid Cell Processing" becomes
            ' "#Grid_Cell_Processing".
            vAndRequestDef = New Object() {common, ApConfigBasic.getAppPath & ApConfig.helpFileName & "::/" & "HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), "", noLoop, pelement, ApConfig.configNodeName("")}

            ' server name, type(integer), length, precision, scale, 0=input and 1=output, showfield, aliasname, editable, notnull
            vANDLayers = New Collection
            ' Only the NAME field of the subbasins is requested; ModclarkWk checks it for null
            ' values before building anything.
            With vANDLayers
                .Add("Subbasin,NAME, 1, 4, 20, 0, 1, Name, Name, Name")
            End With

            'get the needed themes
            apTempLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, m_aoInputs, vAndRequestDef, vANDLayers)

            'sanity check the returned themes
            If apTempLayers Is Nothing Then
                Dim sMessage As String = "Problem with input themes.  Operation cancelled!"
                Dim pExcept As New System.ApplicationException(sMessage)
                Throw pExcept
            Else

                ' Slot 0 of the wrapper's result holds the chosen layers; when it is empty, slot 1
                ' is checked for an error.
                apLayers = apTempLayers.GetValue(0)

                If apLayers Is Nothing Then
                    Dim apError As ApFramework9.ApError
                    apError = apTempLayers.GetValue(1)
                    If Not (apError Is Nothing) Then
                        Dim sMessage As String = "Problem with input themes.  Operation cancelled!"
                        ' Error number 20000 ends the command quietly; other errors are prefixed
                        ' to the message and thrown to the catch below.
                        If apError.Number <> 20000 Then
                            sMessage = apError.toString & " " & sMessage
                            Dim pExcept As New System.ApplicationException(sMessage)
                            Throw pExcept
                        Else
                            Exit Sub
                        End If
                    End If
                ElseIf apLayers.Count = 0 Then
                    Dim sMessage As String = "Problem with input layers,Operation cancelled!"
                    Dim pExcept As New System.ApplicationException(sMessage)
                    Throw pExcept
                Else
                    ' A nonempty return is shown when silent is 0; an empty return, as when
                    ' ModclarkProcessWp yields no layers, shows nothing.
                    vReturn = ModclarkWk(apLayers:=apLayers, title:=common)
                    If vReturn <> "" Then
                        If silent = 0 Then
                            MsgBox(vReturn, MsgBoxStyle.Information, m_caption)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "ModclarkWp")
        End Try
    End Sub


    ''' <summary>
    ''' Performs the computation for the chosen layers and returns a message for the caller. It
    ''' relies on OnClick having set m_doc, m_map, m_activeview and the shared method form, and on
    ''' ModclarkProcessWp to choose the grid layer. Failures clean up the edit session and are
    ''' rethrown.
    ''' </summary>
    Public Function ModclarkWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String
        Dim pCursor As ICursor
        Dim pGPUtil As IGPUtilities2
        Dim pRecords As IFeatureCursor
        Dim pFCursor As IFeatureCursor
        Dim joinCol As String
        Dim multiplier As Double
        Dim hectacres As Double
        Dim pDataset As IDataset
        Dim pFlowLayer As ApFramework9.ApLayer
        Dim pRasterDS As IGeoDataset
        Dim pRasterLayer As IRasterLayer
        Dim pFlowLengthLayer As ApFramework9.ApLayer
        Dim pFlowDS As IGeoDataset
        Dim pRasterL As IRasterLayer
        Dim slayer As ApFramework9.ApLayer
        Dim pIntersect As IFeatureClass
        Dim pIntersectLayer As IFeatureLayer
        Dim pGridCellFC As IFeatureClass
        Dim pGridCellLayer As IFeatureLayer
        Dim sMsg As String
        Dim rain As ApFramework9.ApLayer
        Dim pCreateFeatureClass As IFeatureClass
        Dim pHRAPFeatureLayer As IFeatureLayer
        Dim pSubbasinLayer As ApFramework9.ApLayer
        Dim pFeatureClass As IFeatureClass
        Dim pGeoDS As IGeoDataset
        Dim pFeatureLayer As IFeatureLayer
        Dim projSubbasinLayer As ApFramework9.ApLayer
        Dim pFCSubbasinProj As IFeatureClass
        Dim currentWs As IWorkspace
        Dim listlayer As ApFramework9.ApLayers
        Dim pClone As IClone
        Dim pCP2 As IControlPrecision2
        Dim pDisTable As IDisplayTable
        Dim falseOriginX As Double, falseOriginY As Double
        Dim pFCDesc2 As IFeatureClassDescriptor
        Dim pFCDesc As IFeatureClassDescriptor
        Dim pIFeatureWorkspace As IFeatureWorkspace
        Dim pField As IField
        Dim lastFieldIndex As Integer
        Dim fieldNamet As String
        Dim pFields As IFields
        Dim pFieldEdit As IFields
        Dim pMeanValue As Object
        Dim flowLengthIndex As Integer
        Dim pLowPointGeoDS As IGeoDataset
        Dim minFlow As IGeoDataset
        Dim fjoin As IGeoFeatureLayer
        Dim araTest As GeoProcessor
        Dim pZoneGeoDS2 As IGeoDataset
        Dim pZoneGeoDS As IGeoDataset
        Dim pHydrologyOp As IHydrologyOp
        Dim i As Integer
        Dim pSpatialRef As ISpatialReference
        Dim apFCFields As ApFramework9.ApFields
        Dim pIntersectFeature As IFeature
        Dim elementName As String
        Dim pMathOps As IMathOp
        Dim sVectorLocation As String
        Dim areaIndex As Integer
        Dim subbasDS As IDataset
        Dim pGridFeature As IFeature
        Dim pMap As IMap
        Dim sGridCellName As String
        Dim nlongIndex As Integer
        Dim oValue As Object
        Dim pNewSpatialRef As ISpatialReference
        Dim va As IVariantArray
        Dim req As String
        Dim pEnv As IRasterAnalysisEnvironment
        Dim pVolumeCRecord As IRow
        Dim modArea As Double
        Dim areaFieldIndex As Integer
        Dim tempdatset As IDataset
        Dim outTable As ITable
        Dim pFeature As IFeature
        Dim pExtent As IEnvelope
        Dim pProjFeatureLayer As IFeatureLayer
        Dim pProjGeoDS As IGeoDataset
        Dim pJoinTable As ITable
        Dim units As Double
        Dim meter As Double
        Dim pZonalOp As IZonalOp
        Dim pInPoint As IPoint

        Try

            ' The tags match the layer names requested in ModclarkWp; the flow direction raster
            ' also sets the raster analysis environment later.
            pFlowLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            pRasterLayer = pFlowLayer.pLayer
            pRasterDS = pRasterLayer.Raster

            pSubbasinLayer = apLayers.GetApLayerByTagName("Subbasin")
            pFeatureLayer = pSubbasinLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pGeoDS = pFeatureClass

            ' Scans the subbasins for a null NAME. The first one found asks the user once: Yes
            ' skips checking the rest, and No returns 20000 without building anything.
            pFCursor = pFeatureClass.Search(Nothing, False)
            pFeature = pFCursor.NextFeature
            nlongIndex = pFeatureClass.FindField("NAME") 'need indexes for look ups
            Do Until pFeature Is Nothing
                oValue = pFeature.Value(nlongIndex)
                If IsDBNull(oValue) Then
                    sMsg = "Null value found for NAME field. You will not be able to export the grid cell parameters."
                    sMsg = sMsg & vbLf & "Do you want to proceed?"
                    Dim pMsgResult As Object
                    pMsgResult = MsgBox(sMsg, MsgBoxStyle.YesNo, title)
                    If (pMsgResult = MsgBoxResult.Yes) Then
                        Exit Do
                    Else
                        ModclarkWk = 20000
                        Exit Function
                    End If
                End If
                pFeature = pFCursor.NextFeature
            Loop

            ' The cursor is released and cleared here, so the Finally block does not release it a
            ' second time.
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            slayer = apLayers.GetApLayerByTagName("GridCellIntersect")
            pIntersectLayer = slayer.pLayer

            ' A nonempty string from ReturnMetersPerUnit is an error message and stops the run;
            ' multiplier is used later to scale the mean flow lengths.
            sMsg = m_hmsFunctions.ReturnMetersPerUnit(pRasterDS, m_map, multiplier, hectacres, False)
            If Not sMsg = "" Then
                Dim pExcept As New System.ApplicationException(sMsg)
                Throw pExcept
            End If
            'get the workspace for the new features classes (a feature dataset GridCell_outputName)
            pDataset = pFeatureClass
            currentWs = pDataset.Workspace

            pSpatialRef = pGeoDS.SpatialReference
            pNewSpatialRef = HMSModClarkMethodForms.ModClarkMethodForm.m_sr

            ' The target spatial reference is the one held by the method form, not the subbasins'
            ' own. High precision is switched on for it before the feature dataset is created with
            ' it.
            pCP2 = pNewSpatialRef
            pCP2.IsHighPrecision = True

            elementName = ApConfig.apProgMgr.GetElementName(m_doc.FocusMap)

            pIFeatureWorkspace = currentWs
            ' Outputs go into a feature dataset named GridCell_ plus the focus map's element name;
            ' it is created in the subbasins' workspace only if it does not exist yet.
            subbasDS = m_hmsFunctions.OpenFeatureDataset(pIFeatureWorkspace, "GridCell_" & elementName)
            If subbasDS Is Nothing Then
                subbasDS = pIFeatureWorkspace.CreateFeatureDataset("GridCell_" & elementName, pNewSpatialRef)

            End If

            'copy the subbasins into the grid cell dataset
            pFCSubbasinProj = m_hmsFunctions.OpenFeatureClass(pIFeatureWorkspace, pSubbasinLayer.Name & "Proj")
            ' An earlier <subbasin>Proj class is deleted when possible, so the copy below can
            ' recreate it under the same name; a layer named Subbasin gives SubbasinProj.
            If Not pFCSubbasinProj Is Nothing Then
                pDataset = pFCSubbasinProj
                If pDataset.CanDelete Then pDataset.Delete()
            End If

            m_hmsFunctions.CopyFeatureClassWithData2(m_app, pFeatureClass, "GridCell_" & elementName, pSubbasinLayer.Name & "Proj", pIFeatureWorkspace, 0, Nothing, True)

            ' Reopened after the copy, so the layer built below points at the new class.
            pFCSubbasinProj = m_hmsFunctions.OpenFeatureClass(pIFeatureWorkspace, pSubbasinLayer.Name & "Proj")

            'make sure the new feature dataset is added to the data view
            sGridCellName = "GridCell_" & elementName
            ' The GridCell_ map is created when it is missing; otherwise it is made the active
            ' view and the contents are refreshed.
            If Not m_utilsGen.ElementNameExist(m_doc, sGridCellName) Then
                m_utilsGen.CreateMap(m_doc, sGridCellName, True, sGridCellName)
            Else
                pMap = m_utilsGen.GetMapByElementName(m_doc, sGridCellName, False)
                If Not pMap Is Nothing Then
                    m_doc.ActiveView = pMap
                    m_doc.UpdateContents()
                End If
            End If
            'set the vector file location so it shows up in the DB for this map
            sVectorLocation = ApConfig.apProgMgr.GetVectorLocation(ApConfig.configNodeName(""), m_map.Name)
            ' Copies the current map's vector location to the GridCell_ map name.
            ApConfig.apProgMgr.SetVectorLocation(ApConfig.configNodeName(""), sVectorLocation, sGridCellName)
            'add it to the data view
            pProjFeatureLayer = New FeatureLayer
            pProjFeatureLayer.FeatureClass = pFCSubbasinProj
            pProjFeatureLayer.Name = pFCSubbasinProj.AliasName
            pProjGeoDS = pFCSubbasinProj
            m_hmsFunctions.ExpandLayer(pProjFeatureLayer, False)

            'add it to the toc
            m_utilsGen.AddLayer(m_app, pProjFeatureLayer)

            'get the projected subbasin and grid cell layers
            listlayer = ModclarkProcessWp()
            ' A Nothing result means the second layer request was cancelled or failed, with any
            ' message already shown. The function then returns an empty result, which ModclarkWp
            ' does not display.
            If listlayer Is Nothing Then
                Exit Function
            End If

            rain = listlayer.GetApLayerByTagName(m_rainGridName)
            m_mousecursor.SetCursor(2)
            pExtent = pProjGeoDS.Extent
            ' The SHG option stores the projected origin as the FishnetOriginX and FishnetOriginY
            ' function parameters, then builds the fishnet from that origin. The other branch
            ' builds the HRAP grid from the extent and the map.
            If HMSModClarkMethodForms.ModClarkMethodForm.optSHG.Checked Then
                pInPoint = m_hmsFunctions.GetProjectedOriginPoint(pProjGeoDS.SpatialReference)
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "GridCellProcess", "FishnetOriginX", pInPoint.X, "")
                ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName(""), "GridCellProcess", "FishnetOriginY", pInPoint.Y, "")
                pCreateFeatureClass = m_hmsFunctions.ModClarkMakeSHGGrid(pInPoint, pExtent, rain, m_app)
            Else
                pCreateFeatureClass = m_hmsFunctions.ModClarkMakeHRAPGrid(pExtent, rain, m_app, m_map)
            End If
            ' The generated grid replaces the feature class behind the grid layer returned by
            ' ModclarkProcessWp, so that layer becomes the second intersect input.
            pHRAPFeatureLayer = rain.pLayer
            pHRAPFeatureLayer.FeatureClass = pCreateFeatureClass

            'this SubbasinProj layer will be intersected with the grid cells
            projSubbasinLayer = listlayer.GetApLayerByTagName("SubbasinProj")
            pProjFeatureLayer = projSubbasinLayer.pLayer

            ' The temporary intersect result is written into the fishnet's workspace, which need
            ' not be the subbasins' workspace held in pIFeatureWorkspace.
            pDataset = pCreateFeatureClass
            currentWs = pDataset.Workspace

            'now we want to actually intersect with the proper spatial reference
            pNewSpatialRef.GetFalseOriginAndUnits(falseOriginX, falseOriginY, meter)
            ' The intersect tolerance is the XY resolution of the new spatial reference, the
            ' reciprocal of its XY units value. For example, 10,000 XY units give 0.0001.
            units = 1.0 / meter

            ' The temporary class is named after the GridCellIntersect layer with ProjTmp added.
            ' It is copied into the GridCell_ dataset as <name>Proj and then deleted when
            ' possible.
            pIntersect = m_hmsFunctions.IntersectFeatureClasses(pProjFeatureLayer, pHRAPFeatureLayer, currentWs, slayer.Name & "ProjTmp", units)

            m_hmsFunctions.CopyFeatureClassWithData2(m_app, pIntersect, "GridCell_" & elementName, slayer.Name & "Proj", pIFeatureWorkspace, 0, Nothing, True)

            pDataset = pIntersect
            If pDataset.CanDelete Then pDataset.Delete()

            'update and clean the resulting output
            pIntersect = m_hmsFunctions.OpenFeatureClass(pIFeatureWorkspace, slayer.Name & "Proj")

            pRecords = pIntersect.Search(Nothing, False)
            pIntersectFeature = pRecords.NextFeature

            ' MOD_AREA receives each piece's shape area divided by 1,000,000, so 2,500,000 becomes
            ' 2.5. Each feature is stored one at a time through a non-recycling cursor.
            areaIndex = pIntersect.FindField("MOD_AREA")
            areaFieldIndex = pIntersect.FindField(pIntersect.AreaField.Name)
            Do Until pIntersectFeature Is Nothing

                modArea = pIntersectFeature.Value(areaFieldIndex)
                pIntersectFeature.Value(areaIndex) = (modArea / 1000000)
                pIntersectFeature.Store()
                pIntersectFeature = pRecords.NextFeature

            Loop

            If Not pRecords Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRecords)
                pRecords = Nothing
            End If

            'add it to the TOC
            pIntersectLayer = New FeatureLayer
            pIntersectLayer.FeatureClass = pIntersect
            pIntersectLayer.Name = pIntersect.AliasName
            m_utilsGen.AddLayer(m_app, pIntersectLayer)

            ' Switches the document back to the map of the original element before the final copy;
            ' m_activeview still refers to the view captured in OnClick.
            m_map = m_utilsGen.GetMapByElementName(m_doc, elementName, False)
            If Not m_map Is Nothing Then
                m_doc.ActiveView = m_map
                m_doc.UpdateContents()
            End If

            ' A second copy, named after the GridCellIntersect layer itself, becomes the class
            ' that receives FLOWLENGTH and loses its extra fields.
            m_hmsFunctions.CopyFeatureClassWithData2(m_app, pIntersect, elementName, slayer.Name, pIFeatureWorkspace, 0, Nothing, True)

            pGridCellFC = m_hmsFunctions.OpenFeatureClass(pIFeatureWorkspace, slayer.Name)

            pGridCellLayer = New FeatureLayer
            pGridCellLayer.FeatureClass = pGridCellFC
            pGridCellLayer.Name = pGridCellFC.AliasName
            m_utilsGen.AddLayer(m_app, pGridCellLayer)

            'Next portion calculates the flow length of the grid cells
            pEnv = HMSFunctions.SetNewDefaultEnvironment(pRasterDS)

            pHydrologyOp = New RasterHydrologyOp

            pFlowLengthLayer = apLayers.GetApLayerByTagName("FlowLength")
            pRasterL = pFlowLengthLayer.pLayer

            ' When no FlowLength raster was chosen, a downstream flow length is computed from the
            ' flow direction raster inside the environment set from that raster.
            If pRasterL Is Nothing Then
                pFlowDS = pHydrologyOp.FlowLength(pRasterDS, True)
            Else
                pFlowDS = pRasterL.Raster
            End If

            If (ApConfig.apProgMgr.iProgDebug > 0) Then
                m_utilsGen.AddRasterLayer(m_app, pFlowDS, "FlowLength", True, True)
            End If

            pZonalOp = New RasterZonalOp
            pFCDesc2 = New FeatureClassDescriptor
            pFCDesc2.Create(pFeatureClass, Nothing, pFeatureClass.OIDFieldName)

            pZoneGeoDS2 = pFCDesc2

            pMathOps = New RasterMathOps
            ' The zones are the original subbasins keyed by OID. Subtracting each zone's minimum
            ' gives every cell its flow length relative to its subbasin's lowest value: 12,000 in
            ' a subbasin whose minimum is 9,000 becomes 3,000.
            pLowPointGeoDS = pZonalOp.ZonalStatistics(pZoneGeoDS2, pFlowDS, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinimum, True)

            If (ApConfig.apProgMgr.iProgDebug > 0) Then
                m_utilsGen.AddRasterLayer(m_app, pLowPointGeoDS, "MinFlowLength", True, True)
            End If

            minFlow = pMathOps.Minus(pFlowDS, pLowPointGeoDS)

            If (ApConfig.apProgMgr.iProgDebug > 0) Then
                m_utilsGen.AddRasterLayer(m_app, minFlow, "SubbasinFlowLength", True, True)
            End If

            pFCDesc = New FeatureClassDescriptor
            ' The relative flow lengths are summarised per grid cell feature, with zones keyed by
            ' OID, and the resulting table is joined to the grid cell layer on OID = VALUE.
            pFCDesc.Create(pGridCellFC, Nothing, pGridCellFC.OIDFieldName)
            pZoneGeoDS = pFCDesc

            m_mousecursor.SetCursor(2)
            outTable = m_hmsFunctions.GetZonalTable(pZonalOp, pZoneGeoDS, minFlow, True, 0)
            m_mousecursor.SetCursor(2)

            flowLengthIndex = pGridCellFC.FindField("FLOWLENGTH")
            tempdatset = outTable
            fjoin = pGridCellLayer
            ' joinCol is passed both here and to RemoveAllJoinsLayer below, which removes the join
            ' once the values have been copied.
            ESRI.PRIREFEN.ApHydro.GDBHelper.JoinTableToLayer(fjoin, outTable, pGridCellFC.OIDFieldName, "VALUE", joinCol)

            pDisTable = pGridCellLayer
            pJoinTable = pDisTable.DisplayTable
            pCursor = pJoinTable.Search(Nothing, False)
            pVolumeCRecord = pCursor.NextRow

            pGPUtil = New GPUtilities
            ' Writes go through an edit session set up on the grid cell class and closed with
            ' CleanupEditSession(False) after the loop; the catch block calls it with True
            ' instead.
            pGPUtil.SetupEditSession(pGridCellFC)

            Do Until pVolumeCRecord Is Nothing
                ' Rows of the joined display table carry the grid cell OIDs, so each row maps back
                ' to its own feature.
                pGridFeature = pGridCellFC.GetFeature(pVolumeCRecord.OID)

                ' Cells whose joined MEAN is null are skipped here and later set to 0. Other cells
                ' get MEAN times multiplier divided by 1000, so 2,500 with a multiplier of 1 gives
                ' 2.5.
                pMeanValue = pVolumeCRecord.Value(pJoinTable.FindField(tempdatset.BrowseName & ":MEAN"))
                If Not IsDBNull(pMeanValue) Then
                    pMeanValue = pMeanValue * multiplier / 1000

                    pGridFeature.Value(flowLengthIndex) = pMeanValue
                    pGridFeature.Store()
                End If

                pVolumeCRecord = pCursor.NextRow

            Loop

            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            ' The zonal table is deleted before the edit session ends and before the join is
            ' removed.
            If tempdatset.CanDelete Then tempdatset.Delete()
            pGPUtil.CleanupEditSession(False)
            ESRI.PRIREFEN.ApHydro.GDBHelper.RemoveAllJoinsLayer(pGridCellLayer, joinCol)

            'cycles through the fields and deletes all fields not needed.
            pFields = pGridCellFC.Fields
            ' Fields are read from a clone, so deleting fields from the class does not shift the
            ' indexes being looped over. Any field not listed among the layer's framework fields
            ' is deleted.
            pClone = pFields
            pFieldEdit = pClone.Clone

            apFCFields = slayer.Fields

            lastFieldIndex = pFieldEdit.FieldCount - 1
            For i = 0 To lastFieldIndex
                fieldNamet = pFieldEdit.Field(i).Name
                If apFCFields.GetApFieldByName(fieldNamet) Is Nothing Then
                    pField = pGridCellFC.Fields.Field(pGridCellFC.FindField(fieldNamet))
                    m_hmsFunctions.DeleteField(pGridCellFC, pField)
                End If
            Next i

            araTest = New GeoProcessor
            va = New VarArray
            ' Selects the cells whose flow length stayed null so the field calculation below sets
            ' only those to 0 (with none selected it would take every cell, so it runs only then).
            req = "FLOWLENGTH Is Null"
            va = New VarArray
            va.Add(pGridCellLayer)
            va.Add("")
            va.Add(req)
            araTest.Execute("SelectLayerByAttribute_management", va, Nothing)

            va = New VarArray
            va.Add(pGridCellLayer)
            va.Add("FLOWLENGTH")
            va.Add("0")
            If CType(pGridCellLayer, IFeatureSelection).SelectionSet.Count > 0 Then araTest.Execute("CalculateField_management", va, Nothing)
            ' Reached only when every step above succeeded; ModclarkWp shows this text when silent
            ' is 0.
            ModclarkWk = "Grid cell computation is successfully completed!"

        Catch ex As Exception
            ' On failure the edit session is cleaned up and the exception is rethrown, so
            ' ModclarkWp's catch shows its message.
            If Not pGPUtil Is Nothing Then
                pGPUtil.CleanupEditSession(True)
            End If
            ModclarkWk = 20003
            Throw ex
        Finally
            ' Releases whichever cursors are still held; those already released in the body were
            ' set to Nothing and are skipped.
            If Not pRecords Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRecords)
                pRecords = Nothing
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            'leave the map refreshed
            m_activeview.Refresh()
        End Try

    End Function

    ''' <summary>
    ''' Asks the layer wrapper for the projected subbasin layer and the grid layer, choosing the
    ''' grid name from the form's HRAP option, and returns the chosen layers. Errors are shown in a
    ''' box and yield Nothing, as does an error numbered 20000; ModclarkWk treats Nothing as a stop.
    ''' </summary>
    Private Function ModclarkProcessWp() As ApFramework9.ApLayers
        'note not checking for the downstream dID.
        Dim apLayers As ApFramework9.ApLayers
        Dim apTempLayers As ApFramework9.dCollection
        Dim vANDLayers As Collection
        Dim m_aoInputs() As Object
        Dim vANDRequiredFlags As String, CandidateLayers As String, apFields As String, pFieldsClass As String, iPrecision As String
        Dim vAndRequestDef() As Object
        Dim outLayers As String, outName As String, vOptions As String, common As String, pSilent As String
        Dim pelement As String
        Dim pApMapBoundry As String
        Dim noLoop As String
        Try

            ' Unless HRAP is checked the name is SHG_Layer; it is kept in m_rainGridName for
            ' ModclarkWk's lookup.
            If HMSModClarkMethodForms.ModClarkMethodForm.optHRAP.Checked Then

                m_rainGridName = "HRAP_Alb"

            Else

                m_rainGridName = "SHG_Layer"

            End If
            ' The parallel comma lists here have two entries each: SubbasinProj first, then the
            ' grid layer.
            outLayers = "SubbasinProj," & m_rainGridName 'server name of the output layer(s)
            pFieldsClass = "1,0"
            apFields = "0,6"
            pApMapBoundry = "0,0"
            pSilent = "4,4"
            iPrecision = "1,1"
            vANDRequiredFlags = "False,False"

            'make the list of method defined layers
            CandidateLayers = "SubbasinProj" & m_hmsConfig.ProjectID & "," & m_rainGridName & m_hmsConfig.ProjectID

            vOptions = "Projected Subbasin Layer, Grid Cell Layer" 'server name of the input layer(s)

            ' Unlike in ModclarkWp, both names get the project ID; with 999 and HRAP this reads
            ' "SubbasinProj999,HRAP_Alb999".
            outName = "SubbasinProj" & m_hmsConfig.ProjectID & "," & m_rainGridName & m_hmsConfig.ProjectID 'name of the output layer(s)

            'final preparation for the inputs
            m_aoInputs = New Object() {outLayers, pFieldsClass, apFields, pApMapBoundry, pSilent, iPrecision, vANDRequiredFlags, CandidateLayers, vOptions, outName}

            ' The help entry here is the plain help file path, with the topic passed as a separate
            ' element, unlike ModclarkWp's combined anchor.
            common = "Grid Cell View"
            pelement = ApConfig.apProgMgr.GetElementName(m_doc.FocusMap)
            noLoop = 0
            vAndRequestDef = New Object() {common, ApConfigBasic.getAppPath & ApConfig.helpFileName, m_helpTopic, noLoop, pelement, ApConfig.configNodeName("")}

            'add the and layers with defaults
            vANDLayers = New Collection
            With vANDLayers
                ' Requests MOD_AREA and FLOWLENGTH on the projected subbasins, and CELL_ID,
                ' CELL_Area, CELL_X and CELL_Y on the grid layer, in the format listed in
                ' ModclarkWp.
                .Add("SubbasinProj,MOD_AREA, 0, 3, 12, 2, 1, MOD_AREA, MOD_AREA, MOD_AREA")
                .Add("SubbasinProj,FLOWLENGTH, 0, 3, 12, 2, 1, FLOWLENGTH, FLOWLENGTH, FLOWLENGTH")
                .Add(m_rainGridName & ",CELL_ID, 0, 1, 8, 0, 1, CELL_ID, CELL_ID, CELL_ID")
                .Add(m_rainGridName & ",CELL_Area, 0, 3, 12, 2, 1," & "CELL_Area, CELL_Area, CELL_Area")
                .Add(m_rainGridName & ",CELL_X, 0, 3, 12, 2, 1," & "CELL_X, CELL_X, CELL_X")
                .Add(m_rainGridName & ",CELL_Y, 0, 3, 12, 2, 1," & "CELL_Y, CELL_Y, CELL_Y")
            End With

            'get the needed themes
            apTempLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, m_aoInputs, vAndRequestDef, vANDLayers)

            'sanity check the returned themes
            If apTempLayers Is Nothing Then
                Dim sMessage As String = "Problem with input themes.  Operation cancelled!"
                Dim pExcept As New System.ApplicationException(sMessage)
                Throw pExcept
            Else

                apLayers = apTempLayers.GetValue(0)
                If apLayers Is Nothing Then
                    Dim apError As ApFramework9.ApError
                    apError = apTempLayers.GetValue(1)
                    If Not (apError Is Nothing) Then
                        Dim sMessage As String = "Problem with input themes.  Operation cancelled!"
                        ' Error 20000 is not thrown: apLayers stays Nothing and is returned, which
                        ' makes ModclarkWk stop without a message.
                        If apError.Number <> 20000 Then
                            sMessage = apError.toString & " " & sMessage
                            Dim pExcept As New System.ApplicationException(sMessage)
                            Throw pExcept
                        End If
                    End If
                ElseIf apLayers.Count = 0 Then
                    Dim sMessage As String = "Problem with input layers,Operation cancelled!"
                    Dim pExcept As New System.ApplicationException(sMessage)
                    Throw pExcept
                End If
            End If

            ModclarkProcessWp = apLayers

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "ModclarkProcessWp")
        End Try

    End Function

End Class
End Namespace
