' Adds an ArcMap command that fills coordinate and elevation fields on HMS node and link features.
' OnCreate sets the command's captions and help topic. OnClick captures the focus map and hands
' off to AddCoordinatesWp, which asks the ApFramework9 program manager to resolve a raw DEM raster
' layer, link and node feature layers, and their target fields. AddCoordinatesWk then works inside
' one editor session: for each node it reads the DEM value under the point, scales it and stores
' it with the point's X and Y, then for each link it stores the start and end coordinates.
' Exceptions travel back to AddCoordinatesWp for a message box, and the code 20000 is treated as a
' quiet stop.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem

Imports ApFramework9



Namespace HECGeoHMS9
    ''' <summary>
    ''' Exposed to COM under the three GUID constants below so ArcMap can create it as a command;
    ''' BaseCommand supplies the caption, category and tooltip plumbing filled in by OnCreate.
    ''' </summary>
    <ComClass(AddCoordinates.ClassId, AddCoordinates.InterfaceId, AddCoordinates.EventsId)> _
    Public Class AddCoordinates
        Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
        ''' <summary>
        ''' These GUIDs identify the COM class, interface and events; changing them makes the host
        ''' see a different command.
        ''' </summary>
        Public Const ClassId As String = "0409B9BB-1ACA-4377-B3F8-D6BB3DA868F0"
        Public Const InterfaceId As String = "4479B251-1F38-456E-B6C4-FB7D7838F0CC"
        Public Const EventsId As String = "6A819CC9-AFE2-4197-81A9-96E1C02D78F8"
#End Region

#Region "Class Data"
        ''' <summary>
        ''' Document, map and view fields are refreshed on each OnClick, so AddCoordinatesWk relies
        ''' on OnClick having run first for m_map and m_activeview.
        ''' </summary>
        Private m_app As IApplication
        Private m_doc As IMxDocument
        Private m_map As IMap
        Private m_activeview As IActiveView
        Private m_hmsConfig As HMSConfig
        Private m_mousecursor As IMouseCursor
        Private m_hmsFunctions As New HMSFunctions
        Private m_helpTopic As String
        Private m_utilsGen As New ApFramework9.ApUtilsGen
        Private m_helpfile As String
#End Region
        ''' <summary>
        ''' Runs once when ArcMap creates the command; hook is the application object, kept for
        ''' later document, status bar and progress bar access.
        ''' </summary>
        Public Overrides Sub OnCreate(ByVal hook As Object)
            m_app = hook
            m_hmsConfig = New HMSConfig(m_app, True, "hms")
            m_bitmap = Nothing
            m_category = m_hmsConfig.ToolsCategory
            m_caption = "Add Coordinates"
            m_message = "Add Coordinates"
            m_name = (m_category & "_" & m_caption)
            m_toolTip = m_caption
            m_helpfile = ApConfig.helpFileName
            'define help topic to be used in SetProgressor description
            If Not ApConfig.apProgMgr Is Nothing Then
                ' The help topic is read from the framework configuration only when the program
                ' manager exists; otherwise it stays empty.
                m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "AddCoordinates", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
            End If
            ' An empty or missing topic falls back to the caption, so the help anchor built in
            ' AddCoordinatesWp is never blank.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        End Sub
        ''' <summary>
        ''' Any exception from the work path ends here; a message equal to the text 20000 is
        ''' swallowed without a dialog.
        ''' </summary>
        Public Overrides Sub OnClick()
            Try
                m_doc = CType(m_app.Document, IMxDocument)
                m_map = m_doc.FocusMap
                m_activeview = CType(m_map, IActiveView)
                m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor
                m_mousecursor.SetCursor(2)

                AddCoordinatesWp()
            Catch ex As Exception
                If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                    MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
                End If
            Finally

            End Try
        End Sub
        ''' <summary>
        ''' Resolves the three input layers through the framework wrapper, validates the result and
        ''' runs AddCoordinatesWk; silent set to any nonzero value suppresses the completion and
        ''' error dialogs but not exception messages.
        ''' </summary>
        Private Sub AddCoordinatesWp(Optional ByVal silent As Int32 = 0)
            Try
                'check if the framework is loaded, should always do that for every extension
                If ApConfig.apProgMgr Is Nothing Then
                    'the framework is not loaded, so stop
                    MsgBox("ApFramework9 is not loaded, load " & "the framework and try again!")
                    Exit Sub
                End If

                'get parameters for ApLayers Collection
                Dim wrapperNames As String = "RawDEM,HMSLink,HMSNode"
                ' Each wrapper string is a comma list with one entry per layer, in the same order
                ' as wrapperNames, so adding a layer means adding an entry at the same position in
                ' every list.
                Dim wrapperMinOccurs As String = "1,1,1"
                Dim wrapperMaxOccurs As String = "0,0,0"
                Dim wrapperGeometryType As String = "1,0,0"
                Dim wrapperFcOnly As String = "7,3,1"
                Dim wrapperTableOnly As String = "1,1,1"
                Dim wrapperLayerName As String = ""
                Dim wrapperDataType As String = "RawDEM,HMSLink,HMSNode"
                Dim wrapperTableName As String = "RawDEM,HMSLink,HMSNode"
                Dim wrapperPrompt As String = "RawDEM,HMSLink,HMSNode"

                Dim wrapperList() As Object = New Object() {wrapperNames, wrapperMinOccurs, wrapperMaxOccurs, wrapperGeometryType, wrapperFcOnly, wrapperTableOnly, wrapperLayerName, wrapperDataType, wrapperTableName, wrapperPrompt}

                Dim title As String = "Add Coordinates"
                Dim progName As String = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
                ' The literal 1 is implicitly converted to the string "1" before being placed in
                ' progVB.
                Dim visProg As String = 1
                ' The help entry is the application path, help file name and a page anchor built
                ' from the topic with spaces turned into underscores, so "Add Coordinates" becomes
                ' "Add_Coordinates".
                Dim progVB() As Object = New Object() {title, ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), "", visProg, progName, ApConfig.configNodeName}

                'fills automatically the fields names to initialize and the ApFields properties
                Dim paramList As New Collection
                ' Each entry begins with a layer tag and a field tag; AddCoordinatesWk later finds
                ' the field index by that field tag, so the two must stay in step.
                paramList.Add("HMSLink,CANVASX, 0, 3, 14, 2, 1, CanvasX, CanvasX, CanvasX")
                paramList.Add("HMSLink,CANVASY, 0, 3, 14, 2, 1, CanvasY, CanvasY, CanvasY")
                paramList.Add("HMSLink,FROMCANVASX, 0, 3, 14, 2, 1, FromCanvasX, FromCanvasX, FromCanvasX")
                paramList.Add("HMSLink,FROMCANVASY, 0, 3, 14, 2, 1, FromCanvasY, FromCanvasY, FromCanvasY")
                paramList.Add("HMSNode,CANVASX, 0, 3, 14, 2, 1, CanvasX, CanvasX, CanvasX")
                paramList.Add("HMSNode,CANVASY, 0, 3, 14, 2, 1, CanvasY, CanvasY, CanvasY")
                paramList.Add("HMSNode,ELEVATION, 0, 3, 14, 2, 1, Elevation, Elevation, Elevation")

                'run a function to satisfy this request
                Dim pApLayers As ApLayers
                ' On return, element 0 of the collection holds the resolved ApLayers and element 1
                ' an ApError when resolution failed.
                Dim dApLayers As dCollection = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, wrapperList, progVB, paramList)

                'analyze the request and the return value
                If dApLayers Is Nothing Then
                    'if a problem occurred stop
                    Dim strMsg As String = "Problem with input themes.  Operation cancelled!"
                    Dim ex As New ApplicationException(strMsg)
                    Throw ex
                Else
                    ' When no layers come back, an ApError numbered 20000 ends quietly, any other
                    ' number is thrown with its text prefixed, and a missing ApError also ends
                    ' without a message.
                    pApLayers = dApLayers.GetValue(0)
                    If pApLayers Is Nothing Then
                        Dim pApError As ApError = dApLayers.GetValue(1)
                        If Not pApError Is Nothing Then
                            Dim strmsg As String = "Problem with input themes.  Operation cancelled!"
                            If pApError.Number <> 20000 Then
                                strmsg = pApError.toString() & " " & strmsg
                                Dim ex As New ApplicationException(strmsg)
                                Throw ex
                            Else
                                Exit Sub
                            End If
                        End If
                    Else
                        'use the Atoolbar with the apLayers to call a working function
                        If pApLayers.Count = 0 Then
                            Dim strmsg As String = "Problem with input layers,Operation cancelled!"
                            Dim ex As New ApplicationException(strmsg)
                            Throw ex
                        Else
                            'add here the codes for the command
                            Dim lError As Long = AddCoordinatesWk(pApLayers, title)
                            ' A result of 20000 shows nothing, 0 reports completion, and any other
                            ' value reports an error.
                            If lError <> 20000 Then
                                If lError = 0 Then
                                    If silent = 0 Then
                                        MsgBox("Add coordinates is completed!", MsgBoxStyle.Information, title)
                                    End If
                                Else
                                    If silent = 0 Then
                                        MsgBox("Error occurred while adding coordinates!", MsgBoxStyle.Information, title)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Exceptions from layer resolution and from AddCoordinatesWk are both reported
                ' here under this method's name.
                MsgBox(ex.Message, MsgBoxStyle.Information, "AddCoordinatesWp")
            Finally

            End Try
        End Sub
        ' the wk function to accomplish this command
        Public Function AddCoordinatesWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
            ' Writes node elevations and coordinates, then link end coordinates, using the layers
            ' tagged RawDEM, HMSNode and HMSLink; it must run after OnClick has set the map, view
            ' and cursor fields.
            Dim stepProg As IStepProgressor
            Dim lError As Long
            Dim pointF As IPoint
            Dim pointT As IPoint
            Dim fldToX As Long
            Dim fldToY As Long
            Dim fldFromX As Long
            Dim fldFromY As Long
            Dim fldElevation As Long
            Dim pSelFeatCur As ISelectionSet
            Dim pSelFeatCurLink As ISelectionSet
            Dim pFeatCur As IFeatureCursor
            Dim count As Long
            Dim strMsg As String
            Dim ex As ApplicationException
            Dim pLink As IFeatureLayer
            Dim pNode As IFeatureLayer
            Dim pFeatClassLink As IFeatureClass
            Dim pFeatClassNode As IFeatureClass
            Dim trackCancel As ITrackCancel
            Dim identify As IIdentify
            Dim identifyObjects As IArray
            Dim pRaster As IRasterLayer
            Dim identifyObj As IRasterIdentifyObj
            Dim pDataset As IDataset
            Dim updSelSetLink As Boolean
            Dim updSelSetNode As Boolean
            Dim pGeoDataset As IGeoDataset
            Dim selCount As Long
            Dim pWS As IWorkspace
            Dim editStarted As Boolean = False
            ' convFact and metUnit are filled by ReturnMetersPerUnit and combined into the
            ' elevation scale factor.
            Dim convFact As Double
            Dim metUnit As Double
            Dim pElevation As Double

            Try
                ' The tag names must match those passed in wrapperNames, or GetApLayerByTagName
                ' cannot find the layer.
                Dim pRawDEM As ApLayer = apLayers.GetApLayerByTagName("RawDEM")
                pRaster = pRawDEM.pLayer
                pGeoDataset = pRaster.Raster
                Dim pHMSLink As ApLayer = apLayers.GetApLayerByTagName("HMSLink")
                pLink = pHMSLink.pLayer
                pFeatClassLink = pLink.FeatureClass
                Dim pHMSNode As ApLayer = apLayers.GetApLayerByTagName("HMSNode")
                pNode = pHMSNode.pLayer
                pFeatClassNode = pNode.FeatureClass
                ' These indexes come from the HMSNode field tags registered in paramList and are
                ' reused for the link layer after they are reassigned.
                fldToX = pHMSNode.Fields.GetApFieldByTagName("CANVASX").index
                fldToY = pHMSNode.Fields.GetApFieldByTagName("CANVASY").index
                fldElevation = pHMSNode.Fields.GetApFieldByTagName("ELEVATION").index
                ' The cancel tracker is polled once per feature, which lets the user stop a long
                ' run.
                trackCancel = New ESRI.ArcGIS.Display.CancelTracker


                m_mousecursor.SetCursor(2)
                ' The raster layer is queried through IIdentify to read the DEM value under each
                ' point.
                identify = pRaster

                'GET PROGRESSBAR READY
                stepProg = m_app.StatusBar.ProgressBar
                stepProg.Show()

                'SET UP SELECTION CURSOR FOR Node LAYER
                lError = m_hmsFunctions.GetSelectionFeatureLayer(pNode, pFeatCur, selCount, pSelFeatCur, updSelSetNode)
                If lError <> 0 Then
                    strMsg = "Could not get the selection set for " & pHMSNode.Name & ",Operation cancelled!"
                    ex = New ApplicationException(strMsg)
                    Throw ex
                End If

                ' An empty string means success; any other text is the error to raise.
                strMsg = m_hmsFunctions.ReturnMetersPerUnit(pGeoDataset, m_map, convFact, metUnit, True)
                If strMsg <> "" Then
                    ex = New ApplicationException(strMsg)
                    Throw ex
                End If

                'isometric adjustment
                Dim adjConst As Double = metUnit / convFact

                ' The progress range is set only for more than one feature, and the matching Step
                ' calls are gated the same way.
                If selCount > 1 Then
                    stepProg.MaxRange = selCount
                    stepProg.MinRange = 0
                    stepProg.Message = "Adding coordinates for nodes.."
                    stepProg.StepValue = 1
                    stepProg.Position = 0
                End If

                m_mousecursor.SetCursor(2)

                m_app.StatusBar.Message(0) = "Adding coordinates for nodes.."


                ' Edits are opened on the node feature class's workspace; the link features are
                ' stored later inside this same session and operation.
                pDataset = pFeatClassNode
                pWS = pDataset.Workspace

                'register datasets as versioned if necessary
                m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

                ApConfig.Editor.StartEditing(pWS)
                ' The flag is set right after StartEditing so the error handler rolls back only a
                ' session this method opened.
                editStarted = True
                ApConfig.Editor.StartOperation()

                Dim pFeature As IFeature = pFeatCur.NextFeature

                count = 0
                While Not pFeature Is Nothing
                    count = count + 1
                    ' A cancel throws, which sends control to the handler that discards all edits
                    ' made so far in both loops.
                    If Not trackCancel.Continue Then
                        strMsg = "Operation cancelled by the user!"
                        ex = New ApplicationException(strMsg)
                        Throw ex
                    End If

                    ' ShapeCopy gives a separate point, so reading its X and Y does not touch the
                    ' feature's own geometry.
                    pointT = pFeature.ShapeCopy
                    ' Identify returns Nothing when the point has no raster result; only the first
                    ' element of the array is read. A node off the DEM or on NoData gets 0.
                    pElevation = 0
                    identifyObjects = identify.Identify(pointT)
                    If Not identifyObjects Is Nothing Then
                        identifyObj = identifyObjects.Element(0)
                        ' The map tip text is parsed with CDbl, so any text other than a number or
                        ' NoData throws and rolls the edits back. With adjConst at 3.2808, a tip
                        ' of 100 is stored as 328.08.
                        If identifyObj.MapTip <> "NoData" Then
                            pElevation = CDbl(identifyObj.MapTip)
                            'adjust if the unit of the raster is different from meters
                            pElevation = pElevation * adjConst
                        End If
                    End If

                    ' Elevation, X and Y are written together and committed by Store within the
                    ' open edit operation.
                    pFeature.Value(fldElevation) = pElevation
                    pFeature.Value(fldToX) = pointT.X
                    pFeature.Value(fldToY) = pointT.Y
                    pFeature.Store()
                    pFeature = pFeatCur.NextFeature

                    If selCount > 1 Then
                        stepProg.Step()
                        stepProg.Message = "Adding coordinates for Nodes.." & CStr(count) & ".. Hit Esc to Cancel"
                    End If
                End While
                ' The node cursor is released before the variable is reused for the link cursor.
                If (Not pFeatCur Is Nothing) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                    pFeatCur = Nothing
                End If
                stepProg.Hide()


                ' The same index variables now point at the HMSLink fields, so the node indexes
                ' are no longer valid after this point.
                fldToX = pHMSLink.Fields.GetApFieldByTagName("CANVASX").index
                fldToY = pHMSLink.Fields.GetApFieldByTagName("CANVASY").index
                fldFromX = pHMSLink.Fields.GetApFieldByTagName("FROMCANVASX").index
                fldFromY = pHMSLink.Fields.GetApFieldByTagName("FROMCANVASY").index

                'SET UP SELECTION CURSOR FOR Link Layer
                lError = m_hmsFunctions.GetSelectionFeatureLayer(pLink, pFeatCur, selCount, pSelFeatCurLink, updSelSetLink)
                If lError <> 0 Then
                    strMsg = "Could not get the selection set for " & pHMSLink.Name & ",Operation cancelled!"
                    ex = New ApplicationException(strMsg)
                    Throw ex
                End If

                stepProg.Show()

                If selCount > 1 Then
                    stepProg.MaxRange = selCount
                    stepProg.MinRange = 0
                    stepProg.Message = "Adding coordinates for links.."
                    stepProg.StepValue = 1
                    stepProg.Position = 0
                End If

                m_mousecursor.SetCursor(2)

                m_app.StatusBar.Message(0) = "Adding coordinates for links.."


                pFeature = pFeatCur.NextFeature
                count = 0
                While Not pFeature Is Nothing
                    count = count + 1
                    If Not trackCancel.Continue Then
                        strMsg = "Operation cancelled by the user!"
                        ex = New ApplicationException(strMsg)
                        Throw ex
                    End If

                    ' Link shapes are read as curves so the start and end vertices can be taken
                    ' through FromPoint and ToPoint.
                    Dim pCurve As ICurve = pFeature.ShapeCopy
                    pointF = pCurve.FromPoint
                    identifyObjects = identify.Identify(pointF)
                    If Not identifyObjects Is Nothing Then
                        identifyObj = identifyObjects.Element(0)
                        If identifyObj.MapTip <> "NoData" Then
                            pElevation = CDbl(identifyObj.MapTip)
                            'adjust if the unit of the raster is different from meters
                            pElevation = pElevation * adjConst
                        End If
                    End If

                    pointT = pCurve.ToPoint
                    ' The start point goes to the FROMCANVAS fields and the end point to the
                    ' CANVAS fields.
                    pFeature.Value(fldFromX) = pointF.X
                    pFeature.Value(fldFromY) = pointF.Y
                    pFeature.Value(fldToX) = pointT.X
                    pFeature.Value(fldToY) = pointT.Y
                    pFeature.Store()
                    pFeature = pFeatCur.NextFeature

                    If selCount > 1 Then
                        stepProg.Step()
                        stepProg.Message = "Adding coordinates for Nodes.." & CStr(count) & ".. Hit Esc to Cancel"
                    End If
                End While

                ' Saving happens only after both loops finish, so node and link edits are
                ' committed together.
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
                If (Not pFeatCur Is Nothing) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                    pFeatCur = Nothing
                End If

                ' The selection sets saved earlier are put back on the layers when the flag
                ' returned for them is false.
                If Not updSelSetLink Then
                    m_hmsFunctions.ReAssignSelectionSet(m_map, pLink, pSelFeatCurLink)
                End If
                If Not updSelSetNode Then
                    'add the selection sets back to the features
                    m_hmsFunctions.ReAssignSelectionSet(m_map, pNode, pSelFeatCur)
                End If
            Catch exc As Exception
                ' Edits are rolled back only when this command opened the session; an error thrown
                ' before StartEditing leaves nothing to undo.
                If editStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                    'if an error occurs then stop with save edits="false"
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(False)
                End If
                ' The 20003 value is set before the rethrow; the caller receives the exception
                ' rather than this value.
                AddCoordinatesWk = 20003
                Throw exc
            Finally
                ' The progress bar is hidden on every path, including cancel and error.
                If Not stepProg Is Nothing Then
                    stepProg.Hide()
                End If

                ' This releases the cursor only when an error left it held; on success it was
                ' already released and cleared.
                If (Not pFeatCur Is Nothing) Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCur)
                    pFeatCur = Nothing
                End If

                ' Refreshing the view shows the updated attribute values whether or not the edits
                ' were saved.
                m_activeview.Refresh()
            End Try
        End Function

    End Class
End Namespace
