' Converts map-unit attribute values on HMS feature classes into the project units the user picks,
' then writes the chosen unit code into the BasinHeader table. OnClick requires a saved document
' and calls MaptoHMMSWp. MaptoHMMSWp builds a layer request from the "MapToHMSUnits" XML
' configuration node plus a RawDEM raster, resolves it through the framework, and passes the
' result to MaptoHMMSWk. MaptoHMMSWk derives meters per map unit from the DEM, asks for a unit
' from the PROJUNIT coded domain, rescales each configured field with CalculateField, and stores
' the unit code. The value 20000 marks a user cancel and produces no message box.
Option Compare Text
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9
Imports ApUniqueIDMgrExt
Imports System.Windows.Forms
Imports MSXML2

Namespace HECGeoHMS9
''' <summary>
''' The three GUID constants below give the command its COM identity, so changing any of them
''' changes how it is registered.
''' </summary>
<ComClass(MapToHMSUnits.ClassId, MapToHMSUnits.InterfaceId, MapToHMSUnits.EventsId)> _
Public Class MapToHMSUnits
    Inherits BaseCommand

#Region "Class Constants"
    Public Const ClassId As String = "DBDB5805-AE26-456B-9742-46030CEE819E"
    Public Const InterfaceId As String = "1C1F12E7-3B4C-4AFE-A171-3B1F2FC0DE63"
    Public Const EventsId As String = "F3555512-8673-4D7B-8D82-F4C0E694C2AE"

#End Region

#Region "Class private members"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created in OnCreate; MaptoHMMSWp later sets its ProjectID from the configured active
    ''' project.
    ''' </summary>
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' Read from configuration in OnCreate, falling back to the caption; MaptoHMMSWp turns it into
    ''' a help anchor by replacing spaces with underscores.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen

#End Region

    ''' <summary>
    ''' The hook is held as the application; the remaining assignments fill the BaseCommand display
    ''' properties.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app)

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Map to HMS Units"
        m_message = "Map to HMS Units"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName

        If Not ApConfig.apProgMgr Is Nothing Then
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "MapToHMSUnits", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
        End If
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    ''' <summary>
    ''' Refreshes the document, map and active view on every click; MaptoHMMSWk depends on m_map and
    ''' m_activeview being set here.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim boolResult As Boolean
        Dim msg As String
        Dim ae As System.ApplicationException

        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            ' A False result is treated the same as a user cancel.
            boolResult = m_utilsGen.IsDocumentSaved(m_app, , m_caption, False)
            If Not boolResult Then
                ' The text "20000" acts as a cancel sentinel; the Catch below compares the message
                ' against it.
                msg = CStr(20000) 'User canceled operation!
                ae = New System.ApplicationException(msg)
                Throw ae
            End If

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            MaptoHMMSWp()

        Catch ex As Exception
            ' StrComp returns 0 (False) for equal strings, so the box is skipped only for the
            ' cancel sentinel; every other message is shown.
            If StrComp(ex.Message, CStr(20000)) Then 'User canceled operation!
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' A nonzero silent suppresses the completion and failure boxes, but exceptions are still
    ''' reported by the Catch at the end.
    ''' </summary>
    Private Sub MaptoHMMSWp(Optional ByVal silent As Integer = 0)
        Dim apProjID As String

        Dim msg As String
        Dim ae As System.ApplicationException

        Dim iobj As New UID

        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Return
            End If

            iobj = New UID
            iobj.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            Dim uidMgr As UniqueIDMgr = ApConfig.Editor.FindExtension(iobj)
            If uidMgr Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Return
            End If


            apProjID = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GenerateProject", "ActiveProjectID", "")
            ' An empty ID becomes 999. Only numeric values reach the config; for example, "" gives
            ' 999, and IsNumeric passes.
            apProjID = IIf(apProjID = "", 999, apProjID)
            If IsNumeric(apProjID) Then
                m_hmsConfig.ProjectID = apProjID
            End If
            'Map to HMS unit conversion
            ' get XMLNodes from XML project file

            'map to hms units one convert function for each layer
            Dim tempApLayers As ApLayers
            Dim inApLayers As ApLayers
            Dim Layer As ApLayer

            Dim rtnApLayers As ApLayers
            Dim collKeys As dCollection
            Dim rtnCollection As dCollection
            Dim apErr As ApError
            Dim XMLNode As MSXML2.IXMLDOMNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName, "MapToHMSUnits", "ApLayers")

            'add temp layer
            tempApLayers = New ApLayers
            ' The RawDEM raster is requested with the configured layers because MaptoHMMSWk looks
            ' it up by this tag to derive meters per map unit.
            Layer = tempApLayers.Create("RawDEM", True, ApLayerType.apRasterLayer)
            tempApLayers.Add(Layer, Layer.TagName)

            If Not XMLNode Is Nothing Then

                'get the input collection
                inApLayers = ApConfig.apProgMgr.GetApLayers(XMLNode)

                'set collection of source theme and output name for each BC theme
                collKeys = New dCollection
                ' These entries, keyed by resource strings, give GetApLayersByCollection its
                ' caption, help path, debug flag, map name and config node.
                collKeys.Add(m_caption, ApConfig.apProgMgr.GetResString(ApKeyConstants.apkCaption))
                collKeys.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpFile))
                collKeys.Add("", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic))
                collKeys.Add(1, ApConfig.apProgMgr.GetResString(ApKeyConstants.apkProgDebug))
                collKeys.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApKeyConstants.apkMapName))
                collKeys.Add(ApConfig.configNodeName, ApConfig.apProgMgr.GetResString(ApKeyConstants.apkConfigNodeName))

                ' rtnCollection has ApLayers for MAP_ID , cell size and SRString
                For Each Layer In inApLayers

                    ' MaptoHMMSWk skips any layer whose pLayer comes back as Nothing, so an
                    ' unresolved layer does not stop the conversion.
                    Layer.ForInput = True
                    Layer.AllowNull = True

                    Dim VarFields As ApFields
                    Dim VarField As ApField
                    Dim VarDestinationField As ApField

                    VarFields = New ApFields

                    ' Each field is replaced by a required, must-exist Double field with the same
                    ' tag. MaptoHMMSWk rereads the XML to get each field's SOURCEFIELD and
                    ' DIMENSION.
                    For Each VarField In Layer.Fields
                        VarDestinationField = VarFields.Create(VarField.TagName, ApFieldMustExist.apFieldMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
                        'set the output field
                        VarDestinationField.Required = True

                        VarFields.Add(VarDestinationField, VarDestinationField.TagName)

                    Next
                    Layer.Fields = VarFields
                    tempApLayers.Add(Layer, Layer.TagName)
                Next
                ' The returned collection holds the resolved layers under key "0" and an ApError
                ' under key "1".
                rtnCollection = ApConfig.apProgMgr.GetApLayersByCollection(tempApLayers, collKeys)

                rtnApLayers = rtnCollection.GetValue(CStr(0))
                If rtnApLayers Is Nothing Then
                    apErr = rtnCollection.GetValue(CStr(1))
                    If Not (apErr Is Nothing) Then
                        msg = "Problem with input themes.  Operation cancelled!"
                        ' Error number 20000 means the user cancelled, so the sub exits quietly.
                        ' Other errors are thrown with their text prefixed to the message.
                        If apErr.Number <> 20000 Then
                            msg = apErr.toString & " " & msg
                            ae = New System.ApplicationException(msg)
                            Throw ae
                        End If
                        Exit Sub
                    End If
                Else
                    If rtnApLayers.Count = 0 Then
                        msg = "Problem with input layers,Operation cancelled!"
                        ae = New System.ApplicationException(msg)
                        Throw ae
                    End If
                    Dim lngReturn As Long

                    ' Exceptions inside MaptoHMMSWk propagate to the Catch below instead of
                    ' returning a code. Here 20000 means cancelled, 0 means done, and any other
                    ' value means failure.
                    lngReturn = MaptoHMMSWk(rtnApLayers, m_caption)
                    If lngReturn = 20000 Then
                    ElseIf lngReturn = 0 Then
                        If silent = 0 Then MsgBox("MapToHMS unit conversion is completed!", MsgBoxStyle.Information, m_caption)
                    Else
                        If silent = 0 Then MsgBox("Error occurred while MapToHMS unit conversion!", MsgBoxStyle.Information, m_caption)
                    End If
                End If
            Else
                msg = "Map to HMS fields are not defined in the XML."
                ae = New System.ApplicationException(msg)
                Throw ae
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "MaptoHMMSWp")
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 on success and 20000 when the unit dialog is cancelled or closed. Expects apLayers
    ''' to contain the "RawDEM" layer.
    ''' </summary>
    Public Function MaptoHMMSWk(ByVal apLayers As ApLayers, ByVal title As String) As Long

        Dim inTable As ITable
        Dim msg As String
        Dim ae As System.ApplicationException

        Try
            Dim Layer As ApLayer
            Dim layerGrid As IRasterLayer
            Dim units As String
            Dim ws As IWorkspace
            Dim pGeoDataset As IGeoDataset

            Dim datasetName As IDataset
            Dim scaleF As Double
            Dim cellSizeWS As Double
            Dim metersPerUnit As Double


            Layer = apLayers.GetApLayerByTagName("RawDEM")
            layerGrid = Layer.pLayer
            pGeoDataset = layerGrid.Raster
            ' Fills metersPerUnit and cellSizeWS by reference; a non-empty return string is an
            ' error message.
            units = m_hmsFunctions.ReturnMetersPerUnit(pGeoDataset, m_map, metersPerUnit, cellSizeWS)
            If Not units = "" Then
                ae = New System.ApplicationException(units)
                Throw ae
            End If

            'WorkSpace of BasinHeader Table
            ws = m_utilsGen.OpenVectorWorkSpace(ApConfig.apProgMgr.GetVectorLocation(ApConfig.configNodeName, m_map.Name), m_app.hWnd)

            ' The dialog is held in a shared slot, so any earlier instance is closed before a new
            ' one replaces it.
            If Not (HMSUnitSelectionForms.UnitSelectionForm Is Nothing) Then
                HMSUnitSelectionForms.UnitSelectionForm.Close()
            End If

            inTable = m_hmsFunctions.OpenTableWithStartName(ws, "BasinHeader")
            If inTable Is Nothing Then
                units = "BasinHeader table could not be found!"
                ae = New System.ApplicationException(units)
                Throw ae
            Else
                Dim field As IField

                Dim codedValueDomain As ICodedValueDomain
                field = inTable.Fields.Field(inTable.FindField("PROJUNIT"))
                codedValueDomain = field.Domain

                HMSUnitSelectionForms.UnitSelectionForm = New frmHMSUnitSelection(codedValueDomain)
                HMSUnitSelectionForms.UnitSelectionForm.ShowDialog()


                ' A missing form or a bok of 0 counts as a cancel, and nothing has been changed
                ' yet.
                If (HMSUnitSelectionForms.UnitSelectionForm Is Nothing) Then
                    Return 20000
                ElseIf HMSUnitSelectionForms.UnitSelectionForm.bok = 0 Then 'cancel the unit form

                    Return 20000
                Else 'Update BasinHeader with project unit
                    ' Saves the chosen unit name into the config as HMSUnits.
                    ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "MapToHMSUnits", "HMSUnits", HMSUnitSelectionForms.UnitSelectionForm.cboUnits.Text)
                    Dim unitValue As Double
                    Dim squareUnitValue As Double
                    ' Index 0 gives feet per map unit and square miles per square map unit; any
                    ' other index gives meters and square kilometers. For a meter-based map (1 m
                    ' per unit), index 0 yields 3.280839895 and about 3.861e-7; otherwise it
                    ' yields 1 and 1e-6.
                    If HMSUnitSelectionForms.UnitSelectionForm.cboUnits.SelectedIndex = 0 Then
                        unitValue = metersPerUnit * 3.280839895
                        squareUnitValue = (metersPerUnit / 1609.344) ^ 2

                    Else
                        unitValue = metersPerUnit
                        squareUnitValue = (metersPerUnit / 1000) ^ 2
                    End If

                    Dim fieldName As String
                    Dim fieldDim As String

                    Dim layerField As ApField
                    Dim XMLNode As MSXML2.IXMLDOMNode = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName, "MapToHMSUnits", "ApLayers")
                    Dim tempApLayers As ApLayers
                    Dim tempApLayer As ApLayer
                    Dim fFieldParams As dCollection
                    Dim outgeoProcessor As IGeoProcessor
                    Dim fcbOutputAddToMap As Boolean
                    Dim variantArray As IVariantArray
                    Dim expression As String


                    ' Saves and disables AddOutputsToMap so the field calculations add no layers;
                    ' it is restored after the loop.
                    outgeoProcessor = New GeoProcessor
                    fcbOutputAddToMap = outgeoProcessor.AddOutputsToMap
                    outgeoProcessor.AddOutputsToMap = False

                    If Not XMLNode Is Nothing Then
                        ' Rereads the XML layer definitions to get each field's additional
                        ' parameters, then matches them by tag to the resolved layers.
                        tempApLayers = ApConfig.apProgMgr.GetApLayers(XMLNode) ' Sets tempLayers with properties defined in XML file
                        Dim layerTemp As IFeatureLayer
                        Dim layerFCTemp As IFeatureClass
                        For Each tempApLayer In tempApLayers
                            Layer = apLayers.GetApLayerByTagName(tempApLayer.TagName) ' Gets a layer by TagName

                            If Not Layer.pLayer Is Nothing Then
                                layerTemp = Layer.pLayer
                                layerFCTemp = layerTemp.FeatureClass
                                datasetName = layerFCTemp
                                ws = datasetName.Workspace

                                For Each layerField In tempApLayer.Fields
                                    fFieldParams = layerField.GetAdditionalParams()
                                    fieldName = fFieldParams.GetValueString("SOURCEFIELD")
                                    fieldDim = fFieldParams.GetValueString("DIMENSION")
                                    ' A conversion runs only when both the source field and the
                                    ' target field are found in the feature class.
                                    If layerFCTemp.FindField(fieldName) > 0 AndAlso layerFCTemp.FindField(layerField.Name) > 0 Then
                                        If CInt(fieldDim) = 1 Then
                                            ' Builds an expression such as "[SRCFIELD] *
                                            ' 3.280839895". The invariant culture keeps a '.'
                                            ' decimal separator in any locale. The arguments are
                                            ' table, target field and expression, in that order.
                                            expression = "[" & fieldName & "]" & " * " & unitValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                                            variantArray = New VarArray
                                            variantArray.Add(layerFCTemp)
                                            variantArray.Add(layerField.Name)
                                            variantArray.Add(expression)
                                            outgeoProcessor.Execute("CalculateField_management", variantArray, Nothing)
                                        End If
                                        ' DIMENSION 2 marks area fields and uses the squared
                                        ' factor; any other DIMENSION value leaves the field
                                        ' unchanged.
                                        If CInt(fieldDim) = 2 Then
                                            expression = "[" & fieldName & "]" & " * " & squareUnitValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
                                            variantArray = New VarArray
                                            variantArray.Add(layerFCTemp)
                                            variantArray.Add(layerField.Name)
                                            variantArray.Add(expression)
                                            outgeoProcessor.Execute("CalculateField_management", variantArray, Nothing)
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    Else
                        msg = "Map to HMS fields are not defined in the XML."
                        ae = New System.ApplicationException(msg)
                        Throw ae
                    End If

                    outgeoProcessor.AddOutputsToMap = fcbOutputAddToMap

                    Dim unitValueString As String
                    Dim inRow As IRow
                    Dim inCursor As ICursor


                    ' Converts the chosen domain name back into its coded value for storage.
                    unitValueString = HMSFunctions.ReturnCodedValueDomainCode2(codedValueDomain, HMSUnitSelectionForms.UnitSelectionForm.cboUnits.Text)


                    'modify the column BasinHeader Project Unit
                    inCursor = inTable.Search(Nothing, False)
                    ' Only the first BasinHeader row is updated; an empty table is left alone.
                    inRow = inCursor.NextRow
                    If Not inRow Is Nothing Then
                        'start editing
                        ApConfig.Editor.StartEditing(CType(inTable, IDataset).Workspace)
                        ApConfig.Editor.StartOperation()
                        Dim fldIdx As Int32

                        'update the field
                        fldIdx = inTable.FindField("PROJUNIT")
                        If fldIdx >= 0 Then
                            inRow.Value(fldIdx) = unitValueString
                        End If
                        inRow.Store()
                        ApConfig.Editor.StopOperation("")
                        ApConfig.Editor.StopEditing(True)
                    End If
                    ' Releases the COM cursor immediately rather than waiting for garbage
                    ' collection.
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(inCursor)
                End If

            End If

            Return 0
        Catch ex As Exception
            ' The return value is set but then rethrown, so callers see the exception itself.
            MaptoHMMSWk = 20003
            Throw ex
        Finally
            ' Runs on every exit, including cancel, so the map redraws with any updated values.
            m_activeview.Refresh()
        End Try

    End Function

End Class
End Namespace
