' Helpers for tracing river networks, exporting model data and handling units, as part of the
' HMSFunctions class. The river lookups share one convention: a hashtable maps IDs to river
' IFeatures, and a river counts as connected when its shape touches the start point (upstream) or
' end point (downstream) of a given polyline, optionally widened by a buffer.
' TracingConnectedRiver repeats that test recursively and copies every river it reaches into a
' scratch feature class, limited by a counter the caller passes in. The export runs three
' geoprocessing tools in a fixed order, and each step reads the file the previous step wrote.
' Other helpers wrap zonal statistics, dissolve, unit conversion, a spreadsheet template path and
' a square ring of sample points.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.ArcGIS.esriSystem 'for UID
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Utility.CheckGeoms
Imports ESRI.ArcGIS.Utility.Errors
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary

Namespace HECGeoHMS9
Partial Public Class HMSFunctions

    Inherits ApFunctions



    ''' <summary>
    ''' Finds rivers in htRivers that touch the start point of pFeature's polyline and returns them
    ''' in a new table under their original keys. Keys in htRivers are unique, so Add never hits a
    ''' duplicate key.
    ''' </summary>
    Public Function getUpstreamRivers(ByVal pFeature As IFeature, ByVal htRivers As Hashtable, ByVal nBufferSize As Double) As Hashtable

        ' For a given riverFeature, find the river features connected to it on upstream side
        Dim deTmp As DictionaryEntry
        Dim ht As Hashtable
        ht = New Hashtable

        Try

            Dim pPolyline As IPolyline = pFeature.Shape

            Dim pointID As Integer = pFeature.OID

            Dim pPoint As IPoint = New PointClass

            ' QueryFromPoint writes into the point it is given, so the point must be created
            ' first. The start vertex is the end this code treats as upstream.
            pPolyline.QueryFromPoint(pPoint)

            Dim pGeometry As IGeometry
            ' A positive nBufferSize turns the point into a disc, so lines that nearly meet still
            ' match. With zero or a negative value, a river matches only if it touches the exact
            ' vertex.
            If nBufferSize > 0 Then
                Dim pTopoOp As ITopologicalOperator = pPoint
                pGeometry = pTopoOp.Buffer(nBufferSize)
            Else
                pGeometry = pPoint
            End If

            Dim pRelationalOp As IRelationalOperator
            pRelationalOp = pGeometry

            For Each deTmp In htRivers
                Dim pRiverFeat As IFeature = deTmp.Value
                ' The input feature always touches its own start point, so it is excluded by OID.
                If pRiverFeat.OID <> pointID Then

                    Dim pFeatGeom As IGeometry = pRiverFeat.Shape()
                    If Not pRelationalOp.Disjoint(pFeatGeom) Then
                        ht.Add(deTmp.Key, pRiverFeat)
                    End If
                End If
            Next deTmp
        Catch e As Exception
        End Try
        ' Errors are swallowed, so the caller gets whatever matched before the failure rather than
        ' Nothing.
        getUpstreamRivers = ht

    End Function

    ''' <summary>
    ''' Overload for a bare polyline. With no OID to compare, it skips any river whose shape is
    ''' spatially equal to pPolyline. A separate feature with an identical geometry is therefore
    ''' skipped as well.
    ''' </summary>
    Public Function getUpstreamRivers(ByVal pPolyline As IPolyline, ByVal htRivers As Hashtable, ByVal nBufferSize As Double) As Hashtable

        ' For a given riverFeature, find the river features connected to it on upstream side
        Dim deTmp As DictionaryEntry
        Dim ht As Hashtable
        ht = New Hashtable

        Try

            Dim pPoint As IPoint = New PointClass

            pPolyline.QueryFromPoint(pPoint)

            Dim pGeometry As IGeometry
            If nBufferSize > 0 Then
                Dim pTopoOp As ITopologicalOperator = pPoint
                pGeometry = pTopoOp.Buffer(nBufferSize)
            Else
                pGeometry = pPoint
            End If

            Dim pRelationalOp As IRelationalOperator
            pRelationalOp = pGeometry

            pRelationalOp = pGeometry

            For Each deTmp In htRivers
                Dim pRiverFeat As IFeature = deTmp.Value

                Dim pFeatGeom As IGeometry = pRiverFeat.Shape()
                ' Spatial equality through IRelationalOperator, not reference equality, stands in
                ' for the OID check used by the other overload.
                If Not CType(pPolyline, IRelationalOperator).Equals(pFeatGeom) Then
                    If Not pRelationalOp.Disjoint(pFeatGeom) Then
                        ht.Add(deTmp.Key, pRiverFeat)
                    End If
                End If

            Next deTmp
        Catch e As Exception
        End Try
        getUpstreamRivers = ht

    End Function

    ''' <summary>
    ''' Mirror of the feature overload of getUpstreamRivers, but it tests the polyline's end vertex,
    ''' so it returns the rivers attached at the downstream end.
    ''' </summary>
    Public Function GetDownstreamRivers(ByVal pFeature As IFeature, ByVal htRivers As Hashtable, ByVal nBufferSize As Double) As Hashtable

        ' For a given riverFeature, find the river features connected to it on down side
        Dim deTmp As DictionaryEntry

        Dim ht As Hashtable
        ht = New Hashtable
        Try

            Dim pPolyline As IPolyline = pFeature.Shape

            Dim pointID As Integer = pFeature.OID

            Dim pPoint As IPoint = New PointClass

            ' QueryToPoint gives the last vertex, which is the only difference from the upstream
            ' search.
            pPolyline.QueryToPoint(pPoint)

            Dim pGeometry As IGeometry
            If nBufferSize > 0 Then
                Dim pTopoOp As ITopologicalOperator = pPoint
                pGeometry = pTopoOp.Buffer(nBufferSize)
            Else
                pGeometry = pPoint
            End If

            Dim pRelationalOp As IRelationalOperator
            pRelationalOp = pGeometry
            For Each deTmp In htRivers
                Dim pRiverFeat As IFeature = deTmp.Value
                If pRiverFeat.OID <> pointID Then

                    Dim pFeatGeom As IGeometry = pRiverFeat.Shape()
                    If Not pRelationalOp.Disjoint(pFeatGeom) Then
                        ht.Add(deTmp.Key, pRiverFeat)
                    End If
                End If
            Next deTmp
        Catch e As Exception
        End Try
        GetDownstreamRivers = ht

    End Function

    ''' <summary>
    ''' Runs ZonalStatisticsAsTable over the zones in pZonalRaster with the values of pRaster,
    ''' counting NoData cells only as bIgnorNoData allows.
    ''' </summary>
    Public Function GetZonalTable(ByVal pZonalOp As IZonalOp, ByVal pZonalRaster As IGeoDataset, ByVal pRaster As IGeoDataset, ByVal bIgnorNoData As Boolean, Optional ByVal iErr As Integer = 0) As ITable

        Dim pTable As ITable
        ' Any failure in the zonal operation jumps to ErrorHandler, which returns Nothing, so
        ' callers must check the returned table for Nothing.
        On Error GoTo ErrorHandler

        pTable = pZonalOp.ZonalStatisticsAsTable(pZonalRaster, pRaster, bIgnorNoData)

        iErr = 1

        GetZonalTable = pTable

        Exit Function

ErrorHandler:
        iErr = -1
        GetZonalTable = Nothing
    End Function


    ''' <summary>
    ''' Fills linearUnitConversion and zUnitConversion with meters-per-unit factors and returns a
    ''' message. On success the return is Nothing when a Z unit exists and an empty string when the
    ''' linear unit is reused, so callers must treat both as success.
    ''' </summary>
    Public Function ReturnMetersPerUnit(ByVal geoData As IGeoDataset, ByVal map As IMap, ByRef linearUnitConversion As Double, ByRef zUnitConversion As Double, Optional ByVal warning As Boolean = True) As String

        Try
            Dim sPrjErr As String

            Dim pSpaRef As ISpatialReference = geoData.SpatialReference

            ' The map's spatial reference replaces the dataset's when the dataset has none or uses
            ' a geographic system. If the map's is geographic too, the Else branch returns the
            ' projected-system message.
            If pSpaRef Is Nothing Or (Not TypeOf pSpaRef Is IProjectedCoordinateSystem) Then
                pSpaRef = map.SpatialReference
                If pSpaRef Is Nothing Then
                    sPrjErr = "Please specify the spatial reference for the Map or Datasets and try again!"
                    Return sPrjErr
                End If
            End If

            If (TypeOf pSpaRef Is IProjectedCoordinateSystem) Then
                Dim proj As IProjectedCoordinateSystem = pSpaRef
                Dim linearUnit As ILinearUnit
                linearUnit = proj.CoordinateUnit

                If linearUnit Is Nothing Then
                    sPrjErr = "Spatial reference does not have linear unit,"
                    Return sPrjErr
                End If

                ' For a projection in international feet this is 0.3048, so multiplying a
                ' coordinate distance by it gives meters.
                linearUnitConversion = linearUnit.MetersPerUnit

                linearUnit = proj.ZCoordinateUnit
                If linearUnit Is Nothing Then
                    If warning Then
                        sPrjErr = "Spatial reference does not have a unit for Z coordinate,"
                        sPrjErr = sPrjErr & vbCr & vbLf & "using the linear unit instead!"
                        MsgBox(sPrjErr, MsgBoxStyle.OkOnly, "Unit Conversion")
                    End If
                    ' With no Z unit, elevations are assumed to share the horizontal unit. A feet
                    ' projection then gives 0.3048 for both factors.
                    zUnitConversion = linearUnitConversion
                    sPrjErr = ""
                Else
                    zUnitConversion = linearUnit.MetersPerUnit
                End If

            Else
                sPrjErr = "Please specify the spatial reference in projected coordinate system for the Map or Datasets and try again!"
            End If
            ReturnMetersPerUnit = sPrjErr

        Catch ex As Exception
            ' Exceptions are returned as text, so a failure looks like any other non-empty error
            ' message.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs three steps: ExportToXML_archydro dumps the GeoHMS data described by the control file
    ''' to outputDir plus dumpXML; TransformXML_archydro applies stylesheetToXMLFile to the dump to
    ''' produce outFileXML; the same tool then applies stylesheetToASCIIFile to outFileXML to
    ''' produce outFileASCII. The control file and both stylesheets are resolved under appPath,
    ''' while outFileXML and outFileASCII are used exactly as passed. The result is a status
    ''' message.
    ''' </summary>
    Public Function ExportFromGDBNew(ByVal dumpXML As String, ByVal outFileXML As String, ByVal outFileASCII As String, ByVal controlFile As String, ByVal stylesheetToXMLFile As String, ByVal stylesheetToASCIIFile As String, ByVal outputDir As String, ByVal functionName As String) As String

        Dim strMsgCap As String = "Export GIS Data"
        Const CAT_GEOHMS As String = "GeoHMS"
        Dim pGPTool As IGPTool
        Try
            ' Load configuration file settings first
            Dim cApp As HMSConfig = New HMSConfig(Nothing, True, "hms")

            'check if control file has FilePath
            Dim filePath As String
            ' A trailing backslash is added only when missing, so appPath "X" and "X\" both become
            ' "X\" before the file name is appended.
            filePath = IIf(Right(appPath, 1) = "\", appPath, appPath & "\")
            controlFile = filePath & controlFile
            ' Check to see if the control file exists
            If Not System.IO.File.Exists(controlFile) Then
                ExportFromGDBNew = "Control file " & controlFile & " not found!"
                Exit Function
            End If

            'validate output directory
            outputDir = IIf(Right(outputDir, 1) = "\", outputDir, outputDir & "\")
            If Not System.IO.Directory.Exists(outputDir) Then
                ExportFromGDBNew = "Output directory " & outputDir & " does not exist!"
                Exit Function
            End If

            ' The dump and the intermediate XML are deleted without asking; only the final ASCII
            ' file prompts before it is overwritten.
            If System.IO.File.Exists(outputDir & dumpXML) Then
                System.IO.File.Delete(outputDir & dumpXML)
            End If
            If System.IO.File.Exists(outFileXML) Then
                System.IO.File.Delete(outFileXML)
            End If
            'check if the file already exists, alert the user for it
            If System.IO.File.Exists(outFileASCII) Then
                Dim ret As MsgBoxResult
                ret = MsgBox("Overwrite existing file" & outFileASCII & "?", MsgBoxStyle.YesNo, strMsgCap)

                ' Choosing No keeps the existing file and returns before any tool runs.
                If ret = MsgBoxResult.No Then
                    ExportFromGDBNew = "Operation cancelled!"
                    Exit Function
                End If

                System.IO.File.Delete(outFileASCII)

            End If

            Dim pMap As IMap
            pMap = ApConfig.pMap

            Dim pMC As IMouseCursor
            pMC = New MouseCursorClass

            Const XmlExporter As String = "ExportToXML_archydro"

            Dim geoProcCatUID As UID = New UIDClass
            ' The Arc Hydro tools are located through the ArcToolbox extension, so the tool has to
            ' be loaded in the toolbox for the export to proceed.
            geoProcCatUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            Dim pArcToolboxExtension As IArcToolboxExtension = _
                CType(CType(apProgMgr.pApp, IApplication).FindExtensionByCLSID(geoProcCatUID), IArcToolboxExtension)
            Dim pToolbox As IArcToolbox = pArcToolboxExtension.ArcToolbox

            Try
                ' A failed lookup is swallowed and leaves pGPTool as Nothing, which the next check
                ' handles.
                pGPTool = pToolbox.GetToolbyNameString(XmlExporter)
            Catch ex As Exception
            End Try

            If pGPTool Is Nothing Then
                MsgBox("ExportToXML_archydro tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                ' Only a message box is shown here. No return value is set, so the function
                ' returns Nothing instead of a status string.
                Exit Function
            End If

            Dim pGeoProcessor As GeoProcessor
            pGeoProcessor = New GeoProcessorClass

            Dim pParamArray As IVariantArray
            Dim pGPResult As IGeoProcessorResult

            'dump the GDB to XML
            pParamArray = New VarArray
            ' Parameters are positional and must stay in this order: the category, then the
            ' control file, then the dump path.
            pParamArray.Add(CAT_GEOHMS)
            pParamArray.Add(controlFile)
            pParamArray.Add(outputDir & dumpXML)

            pMC.SetCursor(2)
            pGPResult = pGeoProcessor.Execute(XmlExporter, pParamArray, Nothing)

            'now we have a dump file, read the dump xml and style it

            stylesheetToXMLFile = filePath & stylesheetToXMLFile

            'check if stylesheetToXMLFile exists
            If Not System.IO.File.Exists(stylesheetToXMLFile) Then
                ' A missing XML stylesheet stops the export after the dump, and the message says
                ' the dump was still written.
                ExportFromGDBNew = "XML stylesheet file " & stylesheetToXMLFile & " not found!"
                ExportFromGDBNew = ExportFromGDBNew & vbCrLf & "However, a dump XML is created in  " & outputDir
                Exit Function
            End If

            Const ToolXmlExporter As String = "TransformXML_archydro"
            Dim StrDumpFilename As String = outputDir & dumpXML

            pParamArray = New VarArray
            pParamArray.Add(StrDumpFilename)
            pParamArray.Add(stylesheetToXMLFile)
            pParamArray.Add(outFileXML)

            pMC.SetCursor(2)
            ' This transform reads the dump written by the first tool, so it has to run after that
            ' tool finishes.
            pGPResult = pGeoProcessor.Execute(ToolXmlExporter, pParamArray, Nothing)

            'now we have a proper-styled-xml, 
            stylesheetToASCIIFile = filePath & stylesheetToASCIIFile

            'check if stylesheetToASCIIFile exists
            If Not System.IO.File.Exists(stylesheetToASCIIFile) Then
                ExportFromGDBNew = "XML stylesheet file " & stylesheetToASCIIFile & " not found!"
                Exit Function
            End If

            pParamArray = New VarArray
            pParamArray.Add(outFileXML)
            pParamArray.Add(stylesheetToASCIIFile)
            pParamArray.Add(outFileASCII)
            pMC.SetCursor(2)
            ' The same transform tool is reused, now with the styled XML as input, so outFileXML
            ' must exist before this step.
            pGPResult = pGeoProcessor.Execute(ToolXmlExporter, pParamArray, Nothing)

            ExportFromGDBNew = "GIS data exported successfully for " & functionName & " function!"


        Catch ex As Exception
            ' Any exception, including one thrown from a tool run, becomes the returned message.
            ExportFromGDBNew = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns the XLSFileName set for TR55ExportTt in the configuration. When that setting is
    ''' empty or names a missing file, it returns TcV3.xls in the application path instead.
    ''' </summary>
    Public Function GetXLSTemplateLocation() As String
        'this function returns the TR55 location
        Dim Location As String

        ' Load configuration file settings first
        Dim cApp As HMSConfig = New HMSConfig(Nothing, True, "hms")

        ' If the parameter lookup fails, Location stays Nothing. Trim of Nothing yields an empty
        ' string, so the default template is used.
        On Error Resume Next
        Location = apProgMgr.GetFunctionParam(configNodeName(""), "TR55ExportTt", "XLSFileName", "")

        If Trim(Location) <> "" Then
            If Not fileExist(Location) Then
                Location = getAppPath() & "TcV3.xls"
            End If
        Else
            Location = getAppPath() & "TcV3.xls"
        End If

        GetXLSTemplateLocation = Location
    End Function

    ''' <summary>
    ''' Dissolves pInputFC on dissolveField into a new feature class named sOutputName in the
    ''' workspace of pWS, keeping the input's shape field and geometry type. It returns Nothing when
    ''' the input is not a table or when any error is swallowed.
    ''' </summary>
    Public Function dissolveFeaturesFC(ByVal pInputFC As IFeatureClass, ByVal pWS As IWorkspace, ByVal dissolveField As String, ByVal SummaryFields As String, ByVal sOutputName As String, Optional ByVal bSelectedOnly As Boolean = False) As IFeatureClass
        Try
            'dissolve the fc and save to shapefile
            Dim pInputTable As ITable = pInputFC
            If pInputTable Is Nothing Then
                dissolveFeaturesFC = Nothing
                Exit Function
            End If
            Dim pShapeFCName As IFeatureClassName
            pShapeFCName = New FeatureClassName
            With pShapeFCName
                .FeatureType = esriFeatureType.esriFTSimple
                .ShapeFieldName = pInputFC.ShapeFieldName
                .ShapeType = pInputFC.ShapeType
            End With

            Dim pWSName As IWorkspaceName
            pWSName = New WorkspaceName

            ' Each workspace type is mapped to a factory ProgID. A workspace of any other type
            ' leaves the ProgID unset.
            If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace Then
                pWSName.WorkspaceFactoryProgID = "esriDataSourcesGDB.AccessWorkspaceFactory"
            End If
            If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace Then
                pWSName.WorkspaceFactoryProgID = "esriDataSourcesFile.ShapefileWorkspaceFactory"
            End If
            If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                pWSName.WorkspaceFactoryProgID = "esriDataSourcesGDB.SdeWorkspaceFactory"
            End If
            pWSName.PathName = pWS.PathName
            Dim pOutFCName As IDatasetName
            pOutFCName = pShapeFCName
            pOutFCName.Name = sOutputName
            pOutFCName.WorkspaceName = pWSName

            'make the dissolved layer
            Dim pBasicGeoprocessor As IBasicGeoprocessor
            pBasicGeoprocessor = New BasicGeoprocessorClass

            Dim pDissovled As ITable
            ' bSelectedOnly limits the dissolve to selected features. SummaryFields is passed
            ' through unchanged, so it must already be in the form Dissolve expects.
            pDissovled = pBasicGeoprocessor.Dissolve(pInputTable, bSelectedOnly, dissolveField, SummaryFields, pOutFCName)

            dissolveFeaturesFC = CType(pDissovled, IFeatureClass)
            If dissolveFeaturesFC Is Nothing Then Exit Function
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Depth-first trace from pLineThis. Each river in htRivers whose key is in lstRiverIds touches
    ''' the buffered start point (bUpStream) or end point, and does not have the current HYDROID, is
    ''' written to pFcRiverTmp with its own HYDROID and the inherited iDrainIDThis, then traced in
    ''' turn. iLoopCnt is passed ByRef through the whole recursion, so it counts every call, not the
    ''' depth. Only the current line is excluded, so in a looped network that shared counter is what
    ''' ends the recursion.
    ''' </summary>
    Private Shared Function TracingConnectedRiver(ByRef pFcRiverTmp As IFeatureClass, _
                                                              ByVal pLineThis As IPolyline, _
                                                              ByVal iHydroIDThis As Integer, _
                                                              ByVal iDrainIDThis As Integer, _
                                                              ByVal bUpStream As Boolean, _
                                                              ByVal htRivers As Hashtable, _
                                                              ByVal lstRiverIds As List(Of Integer), _
                                                              ByVal dBuffDist As Double, _
                                                              ByRef iLoopCnt As Integer) As Boolean
        '*******************************************************'
        'Function Name : TracingConnectedRiver
        'Purpose       : Trace all connected line
        'Outputs       : True or False 
        '*******************************************************'
        TracingConnectedRiver = True

        Try

            Dim iHydroIDFC As Integer
            Dim iDrainIDFC As Integer
            Dim pFeatureTmp As IFeature
            Dim pPolylineTmp As IPolyline
            Dim deTmp As DictionaryEntry

            Dim pPointQueryPoint As IPoint
            pPointQueryPoint = New PointClass

            ' Once iLoopCnt reaches K_MAXLoops, a call does nothing and returns True. A trace that
            ' is cut short therefore still reports success.
            If iLoopCnt < K_MAXLoops Then

                iLoopCnt = iLoopCnt + 1

                Dim pGeometry As IGeometry
                Dim pRelationalOp As IRelationalOperator
                Dim pPoint As IPoint

                ' An empty table or ID list ends this branch with True and writes nothing.
                If htRivers.Count > 0 And lstRiverIds.Count > 0 Then

                    If bUpStream Then
                        pLineThis.QueryFromPoint(pPointQueryPoint)
                    Else
                        pLineThis.QueryToPoint(pPointQueryPoint)
                    End If

                    pPoint = New PointClass
                    ' Only X and Y are copied into the new point, so any Z or M value from the
                    ' query point does not affect the buffer.
                    pPoint.X = pPointQueryPoint.X
                    pPoint.Y = pPointQueryPoint.Y
                    Dim pTopoOp As ITopologicalOperator = pPoint
                    ' Unlike getUpstreamRivers, the point is always buffered here, by dBuffDist.
                    pGeometry = pTopoOp.Buffer(dBuffDist)
                    pRelationalOp = pGeometry

                    For Each deTmp In htRivers
                        If lstRiverIds.Contains(CType(deTmp.Key, Integer)) Then
                            pFeatureTmp = CType(deTmp.Value, IFeature)

                            ' Both the river features and pFcRiverTmp need HYDROID fields, and
                            ' pFcRiverTmp also needs DRAINID, for the writes below.
                            iHydroIDFC = CType(pFeatureTmp.Value(pFeatureTmp.Fields.FindField("HYDROID")), Integer)
                            If iHydroIDFC <> iHydroIDThis Then
                                pPolylineTmp = pFeatureTmp.Shape

                                If Not pRelationalOp.Disjoint(pPolylineTmp) Then

                                    Dim pFeatTmpClass As IFeatureClass
                                    pFeatTmpClass = pFcRiverTmp
                                    Dim pFeature As IFeature
                                    pFeature = pFeatTmpClass.CreateFeature

                                    pFeature.Value(pFeature.Fields.FindField("HYDROID")) = iHydroIDFC
                                    pFeature.Value(pFeature.Fields.FindField("DRAINID")) = iDrainIDThis
                                    pFeature.Shape = pPolylineTmp
                                    ' Each match is stored before its own upstream or downstream
                                    ' part is traced, so rows already written remain if a deeper
                                    ' call fails. The recursive result is combined so that any
                                    ' False further down makes this call return False.
                                    pFeature.Store()

                                    'trace
                                    If Not TracingConnectedRiver(pFcRiverTmp, pPolylineTmp, iHydroIDFC, iDrainIDThis, bUpStream, htRivers, lstRiverIds, dBuffDist, iLoopCnt) Then TracingConnectedRiver = False
                                End If
                            End If

                        End If
                    Next deTmp

                End If
            End If

        Catch ex As Exception
            'Error Trap
            write2Log("TracingConnectedRiver: " & ex.Message, False, -1, True)
            ' The error is logged and False is returned, while features stored earlier stay in
            ' pFcRiverTmp.
            TracingConnectedRiver = False
        End Try

    End Function

    ''' <summary>
    ''' Returns 8*nSteps points on the outline of a square centered on pPointUser with half-width
    ''' dCellSize*nSteps, spaced dCellSize apart. The points run counter-clockwise from the
    ''' bottom-left corner, and each corner appears once. For example, with nSteps 1, dCellSize 10
    ''' and center (0,0), the points are (-10,-10), (0,-10), (10,-10), (10,0), (10,10), (0,10),
    ''' (-10,10) and (-10,0). With nSteps 0 only the center is returned.
    ''' </summary>
    Public Shared Function getSurPoints(ByVal pPointUser As IPoint, ByVal dCellSize As Double, ByVal nSteps As Integer) As ArrayList
        Dim iPtr As Integer

        'get start time
        Dim lngTick As Long = DateTime.Now.Ticks

        Dim dDist As Double
        Dim pPoint As IPoint
        Dim x As Double
        Dim y As Double

        Dim aPoints As ArrayList

        Try
            aPoints = New ArrayList
            dDist = dCellSize * nSteps

            y = pPointUser.Y - dDist
            x = pPointUser.X - dDist
            ' The bottom edge, 2n+1 points, includes both lower corners.
            For iPtr = 0 To 2 * nSteps
                pPoint = New PointClass
                pPoint.X = x + iPtr * dCellSize
                pPoint.Y = y
                aPoints.Add(pPoint)
            Next

            x = pPointUser.X + dDist
            ' The right edge starts one cell above the lower-right corner and ends at the
            ' upper-right corner, 2n points.
            For iPtr = 1 To 2 * nSteps
                pPoint = New PointClass
                pPoint.X = x
                pPoint.Y = y + iPtr * dCellSize
                aPoints.Add(pPoint)
            Next

            y = pPointUser.Y + dDist
            x = pPointUser.X - dDist
            ' The top edge runs right to left, from one cell left of the upper-right corner to the
            ' upper-left corner, 2n points.
            For iPtr = 2 * nSteps - 1 To 0 Step -1
                pPoint = New PointClass
                pPoint.X = x + dCellSize * iPtr
                pPoint.Y = y
                aPoints.Add(pPoint)
            Next

            y = pPointUser.Y + dDist
            x = pPointUser.X - dDist
            ' The left edge runs downward and stops one cell above the bottom-left corner, 2n-1
            ' points, so no corner is repeated.
            For iPtr = 1 To nSteps * 2 - 1
                pPoint = New PointClass
                pPoint.X = x
                pPoint.Y = y - dCellSize * iPtr
                aPoints.Add(pPoint)
            Next
        Catch ex As Exception
            write2Log(ex.ToString, False, -1, True)
        End Try

        ' After an exception the points added so far are returned.
        Return aPoints
    End Function

End Class 'HMSFunctions
End Namespace
