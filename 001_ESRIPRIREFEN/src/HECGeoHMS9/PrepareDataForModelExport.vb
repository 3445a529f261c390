' An ArcMap command that copies attributes from hydrologic feature layers into model export
' tables. OnCreate sets captions and the help topic from the HMS configuration. OnClick captures
' the focus map and active view into fields that the later methods read, then calls PrepareDataWp,
' which resolves the input layers named in the configuration's ApLayers node and passes them to
' PrepareDataWk. PrepareDataWk calls PopulateModelTable once for each child of the ModelTables
' node. PopulateModelTable makes sure each model table exists in the input workspace, adds it to
' the map as a standalone table, then fills rows matched by HydroID inside one edit session.
Imports System.Math
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ApFramework9

Namespace HECGeoHMS9
<ComClass(PrepareDataForModelExport.ClassId, PrepareDataForModelExport.InterfaceId, PrepareDataForModelExport.EventsId)> _
Public Class PrepareDataForModelExport
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' COM registration identifiers passed to the ComClass attribute for the class, its interface
    ''' and its events interface.
    ''' </summary>
    Public Const ClassId As String = "E834C0C0-F3C2-4058-9B99-4A2C273485F0"
    Public Const InterfaceId As String = "447638D2-12EF-4E68-B195-DABC6083EDA0"
    Public Const EventsId As String = "CDAD4498-DD55-43D1-830E-FA72498CBAD6"

    ''' <summary>
    ''' The next four fields are set in OnClick, so PopulateModelTable depends on OnClick having run
    ''' first.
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
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Prepare Data for Model Export"
        m_message = "Prepare Data for Model Export"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        If Not apProgMgr Is Nothing Then
            m_helpTopic = apProgMgr.GetFunctionParam(configNodeName, "PrepareDataForModelExport", apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
        End If
        ' When no topic was configured, or apProgMgr was missing and the topic stayed Nothing, the
        ' comparison with "" is true and the caption becomes the help topic.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)


    End Sub

    Public Overrides Sub OnClick()

        Try

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' A silent value of 0 lets PrepareDataWp show its completion or error message.
            PrepareDataWp(0)
        Catch ex As Exception
            ' An exception whose message is exactly "20000" is suppressed; any other message is
            ' shown to the user.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If

        Finally

        End Try

    End Sub
    ''' <summary>
    ''' Resolves the configured input layers and runs PrepareDataWk; a nonzero silent argument
    ''' suppresses the final success or failure message.
    ''' </summary>
    Private Sub PrepareDataWp(ByVal silent As Integer)
        Dim modelMethodsNode As MSXML2.IXMLDOMNode
        Dim apError As ApError
        Dim apField As ApField
        Dim inApLayers, apLayers As ApLayers, apLayer As ApLayer, errMsg As String
        Dim dcLayers, dcErrors As dCollection
        Try
            If apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim pUID As New UID
            Dim UniqueIDMgrExt As ApUniqueIDMgrExt.UniqueIDMgr
            pUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            ' The unique ID manager extension must be loaded, otherwise the command stops before
            ' touching any data.
            UniqueIDMgrExt = Editor.FindExtension(pUID)
            If UniqueIDMgrExt Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If
            ' Without this ApLayers definition in the configuration the method throws with a
            ' message saying so.
            modelMethodsNode = apProgMgr.GetFunctionParamNode(configNodeName, "PrepareDataForModelExport", "ApLayers[@TagName='ApLayers']", "")
            inApLayers = New ApLayers
            If Not modelMethodsNode Is Nothing Then
                apLayers = apProgMgr.GetApLayers(modelMethodsNode, "TagName")
                dcLayers = New dCollection
                dcLayers.Add(m_caption, apProgMgr.GetResString(ApKeyConstants.apkCaption))
                ' The help address is the help file path plus a page anchor built from the topic
                ' with spaces turned into underscores, so "Prepare Data for Model Export" becomes
                ' "Prepare_Data_for_Model_Export".
                dcLayers.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), apProgMgr.GetResString(ApKeyConstants.apkHelpFile))
                dcLayers.Add("", apProgMgr.GetResString(ApKeyConstants.apkHelpTopic))
                dcLayers.Add(1, apProgMgr.GetResString(ApKeyConstants.apkProgDebug))
                dcLayers.Add(m_map.Name, apProgMgr.GetResString(ApKeyConstants.apkMapName))
                dcLayers.Add(configNodeName, apProgMgr.GetResString(ApKeyConstants.apkConfigNodeName))
                ' Every configured layer is marked as input and all its fields as required before
                ' the framework resolves them against the map.
                For Each apLayer In apLayers
                    apLayer.ForInput = True
                    For Each apField In apLayer.Fields
                        apField.Required = True
                    Next
                    inApLayers.Add(apLayer, apLayer.TagName)
                Next
                dcErrors = apProgMgr.GetApLayersByCollection(inApLayers, dcLayers)
                ' Element 0 of the result holds the resolved layers and element 1 an error; an
                ' error numbered 20000 ends quietly, any other is rethrown with its text.
                apLayers = dcErrors.GetValue(0)
                If apLayers Is Nothing Then
                    apError = dcErrors.GetValue(1)
                    If Not apError Is Nothing Then
                        errMsg = "Problem with input themes.  Operation cancelled!"
                        If apError.Number <> 20000 Then
                            errMsg = apError.toString & " " & errMsg
                            Throw New ApplicationException(errMsg)
                        End If
                        Exit Sub
                    End If
                Else
                    If apLayers.Count = 0 Then
                        errMsg = "Problem with input layers,Operation cancelled!"
                        Throw New ApplicationException(errMsg)
                    End If
                    Dim returnVal As Long
                    returnVal = PrepareDataWk(apLayers, m_caption)
                    ' A result of 20000 or a nonzero silent flag suppresses the message; 0 reports
                    ' success and any other code reports an error.
                    If returnVal <> 20000 And silent = 0 Then
                        If returnVal = 0 Then
                            MsgBox("Data preparation for model export is completed!", MsgBoxStyle.Information, m_caption)
                        Else
                            MsgBox("Error occurred while preparing data for model export!", MsgBoxStyle.Information, m_caption)
                        End If
                    End If
                End If
            Else
                errMsg = "Model export data preparation definition is not defined in the XML."
                Throw New ApplicationException(errMsg)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "PrepareDataWp")
        Finally
            If Not modelMethodsNode Is Nothing Then
                modelMethodsNode = Nothing
            End If
        End Try
    End Sub
    ''' <summary>
    ''' A failure in one table shows a message but does not stop the remaining tables, and the
    ''' return value is the last nonzero code seen, or 0 if all succeeded. The view is refreshed in
    ''' the outer Finally even when an exception is rethrown.
    ''' </summary>
    Public Function PrepareDataWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        Try
            Dim x As Long
            Dim modelMethodsNode, nodes As MSXML2.IXMLDOMNode
            Dim returnVal As Long
            Try
                PrepareDataWk = 0
                modelMethodsNode = apProgMgr.GetFunctionParamNode(configNodeName, "PrepareDataForModelExport", "ModelTables[@TagName='ModelTables']", "")
                For x = 0 To modelMethodsNode.childNodes.length - 1
                    nodes = modelMethodsNode.childNodes.Item(x)
                    returnVal = PopulateModelTable(apLayers, nodes)
                    If returnVal <> 0 Then
                        MsgBox("Error occurred while preparing model data for model export!", MsgBoxStyle.Information, m_caption)
                        PrepareDataWk = returnVal
                    End If
                Next x
            Catch ex As Exception
                Throw ex
            End Try
        Finally
            m_activeview.Refresh()
        End Try
    End Function
    ''' <summary>
    ''' Fills one model table definition and returns 0 on success or 20003 after showing the error;
    ''' the edit session is saved only on success and discarded on any exception.
    ''' </summary>
    Public Function PopulateModelTable(ByVal apLayers As ApLayers, ByVal modelMethodsNode As MSXML2.IXMLDOMNode) As Long
        Dim mFeatCur As IFeatureCursor
        Dim sProgressor As IStepProgressor
        Dim bEditStarted As Boolean = False
        Try
            Dim pDSet As IDataset
            Dim pInWs As IWorkspace
            Dim inApLayers As ApLayers
            Dim pFClass As IFeatureClass
            Dim srcFeatClass As IFeatureClass
            Dim srcFeatLayer As IFeatureLayer
            Dim lookupField As IField

            Dim pCursor As IFeatureCursor
            Dim dcParams As dCollection
            Dim apFields As ApFields
            Dim apField As ApField
            Dim apLayer As ApLayer
            Dim errMsg As String

            Dim srcPrefix As String
            Dim tarPrefix As String
            Dim keyPrefix As String
            Dim gpTable As ITable
            Dim linkField As String
            Dim queryField As String
            Dim linkLayer As ApLayer
            Dim srcApLayer As ApLayer
            Dim linkMethod As String
            Dim queryValue As Object

            Dim qFilter As IQueryFilter
            Dim pFWS As IFeatureWorkspace
            Dim pInFWS As IFeatureWorkspace
            Dim pHmsFWS As IFeatureWorkspace
            Dim x As Integer
            Dim pFeatCursor As IFeatureCursor
            Dim pFeature, pTempFeature As IFeature
            Dim sourceIdField As ApField
            Dim primaryKeyIndex As Long
            Dim destCursor As IRowChanges
            Dim inputVal As String
            Dim hydroIDIndex As Long
            Dim validValue As Object
            Dim modelTableHashTable As Hashtable
            Dim pRow As IRow

            Dim pTable As ITable
            Dim pSourceTable As ITable
            Dim domainCodeDescription As ICodedValueDomain
            Dim apTarLayer As ApLayer
            Dim mapStandAloneTablesColl As IStandaloneTableCollection
            Dim pStandAloneTable As IStandaloneTable
            Dim attName As String
            Dim objPathToOutput As MSXML2.IXMLDOMElement
            Dim objEle As MSXML2.IXMLDOMElement
            Dim pStatusBar As IStatusBar
            Dim pInWorkspace As IWorkspace
            Dim pCancel As ITrackCancel
            Try

                modelTableHashTable = New Hashtable
                ' The HMS install workspace holds the template tables that are copied when the
                ' input workspace lacks one.
                pInWorkspace = m_hmsFunctions.GetHMSInstallWorkspace(m_app)
                pHmsFWS = pInWorkspace
                ' The first resolved layer (collections here are 1-based) decides the input
                ' workspace where model tables live and where edits are made.
                apTarLayer = apLayers.item(1)
                srcFeatLayer = apTarLayer.pLayer
                srcFeatClass = srcFeatLayer.FeatureClass
                pDSet = srcFeatClass
                pInWs = pDSet.Workspace
                pInFWS = pInWs
                mapStandAloneTablesColl = m_doc.FocusMap
                If Not modelMethodsNode Is Nothing Then
                    inApLayers = apProgMgr.GetApLayers(modelMethodsNode, "TagName")
                    For Each apLayer In inApLayers
                        ' Open the table in the input workspace; if it is absent, copy the
                        ' template from the install workspace and reopen it from the input
                        ' workspace.
                        pTable = m_hmsFunctions.OpenTable(pInFWS, apLayer.Name)
                        If pTable Is Nothing Then
                            pTable = m_hmsFunctions.OpenTable(pHmsFWS, apLayer.Name)
                            If Not pTable Is Nothing Then
                                'copy the base table
                                m_hmsFunctions.CopyTableToWorkspace(pInFWS, pTable, apLayer.Name, Nothing)
                            End If
                            pTable = m_hmsFunctions.OpenTable(pInFWS, apLayer.Name)
                        End If
                        ' Hashtable.Add throws on a duplicate key, so two model tables with the
                        ' same name end the run with 20003.
                        modelTableHashTable.Add(apLayer.Name, pTable)
                        ' Any standalone table of the same name is removed first, so the map holds
                        ' exactly one entry pointing at the current table.
                        pStandAloneTable = m_hmsFunctions.ReturnStandAloneTable(mapStandAloneTablesColl, apLayer.Name)
                        If Not pStandAloneTable Is Nothing Then
                            mapStandAloneTablesColl.RemoveStandaloneTable(pStandAloneTable)
                        End If
                        pStandAloneTable = New StandaloneTable
                        pStandAloneTable.Table = pTable
                        pStandAloneTable.Name = apLayer.Name
                        mapStandAloneTablesColl.AddStandaloneTable(pStandAloneTable)

                    Next
                End If

                pStatusBar = m_app.StatusBar
                sProgressor = pStatusBar.ProgressBar
                pCancel = New ESRI.ArcGIS.Display.CancelTracker
                sProgressor.Show()

                ' The progress range and the per-table stepping further down are used only when
                ' there is more than one model table.
                If modelTableHashTable.Count > 1 Then
                    sProgressor.MaxRange = modelTableHashTable.Count
                    sProgressor.MinRange = 0
                    sProgressor.Message = m_caption
                    sProgressor.StepValue = 1
                    sProgressor.Position = 0
                End If

                m_mousecursor.SetCursor(2)
                m_app.StatusBar.Message(0) = m_caption

                Dim cnt As Long
                cnt = 0
                Dim tempVal As String, linkLayerTable As String
                ' bEditStarted tells the exception handler whether there is an edit session to
                ' discard.
                ApConfig.startEditor(pInWs, pFClass)
                bEditStarted = True
                For Each apLayer In inApLayers

                    cnt = cnt + 1
                    ' Cancellation is checked once per model table; throwing here makes the
                    ' handler discard all edits made so far.
                    If pCancel.Continue = False Then
                        errMsg = "Operation cancelled by the user!"
                        Throw New ApplicationException(errMsg)
                    End If

                    dcParams = apLayer.GetAdditionalParams("", ";", "=", False)

                    If Not dcParams Is Nothing Then
                        ' PARAMLAYER names the tag of the linked feature layer, and PARAMFIELD the
                        ' tag of its field whose coded value domain selects features for this
                        ' table.
                        linkLayerTable = dcParams.GetValueString("PARAMLAYER")
                        tempVal = dcParams.GetValueString("PARAMFIELD")
                    End If
                    linkLayer = apLayers.GetApLayerByTagName(linkLayerTable)
                    Dim tarLayer As IFeatureLayer
                    tarLayer = linkLayer.pLayer
                    pFClass = tarLayer.FeatureClass
                    pTable = modelTableHashTable(apLayer.Name)
                    ' Field indexes are refreshed against the actual table and feature class so
                    ' the later index lookups point at the right columns.
                    apLayer.Fields.UpdateFieldsIndex2(pTable)
                    linkLayer.Fields.UpdateFieldsIndex(pFClass)
                    lookupField = pFClass.Fields.Field(linkLayer.Fields.GetApFieldByTagName(tempVal).index)

                    domainCodeDescription = lookupField.Domain
                    Dim prevCodeName As String
                    ' The domain code matching this model table's tag chooses which link-layer
                    ' features feed the table.
                    prevCodeName = HMSFunctions.ReturnCodedValueDomainCode2(domainCodeDescription, apLayer.TagName)
                    qFilter = New QueryFilter
                    ' Single quotes in the code are doubled for the SQL literal, so a code of A'B
                    ' gives the clause FIELD = 'A''B'.
                    qFilter.WhereClause = lookupField.Name & " = '" & Replace(prevCodeName, "'", "''") & "'"
                    mFeatCur = pFClass.Search(qFilter, False)

                    pFeature = mFeatCur.NextFeature
                    hydroIDIndex = linkLayer.Fields.GetApFieldByTagName("HYDROID").index
                    Do Until pFeature Is Nothing
                        validValue = pFeature.Value(hydroIDIndex)

                        ' A null HydroID aborts the whole run, because rows are matched on that
                        ' value.
                        If IsDBNull(validValue) Then
                            errMsg = "Null HydroID found for " & linkLayer.Alias & " layer!"
                            Throw New ApplicationException(errMsg)
                        End If
                        'make sure the hydroid is put in as a double cast from long
                        pRow = m_hmsFunctions.ReturnRowFromModelTables(modelTableHashTable, Val(validValue), apLayer.Name)
                        ' Features without a matching row in the model table are skipped and
                        ' nothing is stored for them.
                        If Not pRow Is Nothing Then

                            x = pTable.FindField("FEATUREID")
                            ' FindField returns -1 when the column is absent; the x > 0 test also
                            ' skips a column at index 0.
                            If x > 0 Then pRow.Value(x) = Val(validValue)

                            apFields = apLayer.Fields
                            ' Each field carrying parameters names a source layer and field; the
                            ' link feature's PRIMARYKEY value is matched against the source
                            ' layer's FOREIGNKEY field, and the first match's SOURCEFIELD value is
                            ' written into the row column named after the ApField.
                            For x = 1 To apFields.Count
                                apField = apFields.item(x)
                                dcParams = apField.GetAdditionalParams("", ";", "=", False)
                                If Not dcParams Is Nothing Then
                                    srcPrefix = dcParams.GetValueString("SOURCELAYER")
                                    queryField = dcParams.GetValueString("SOURCEFIELD")
                                    linkField = dcParams.GetValueString("PRIMARYKEY")
                                    keyPrefix = dcParams.GetValueString("FOREIGNKEY")

                                    srcApLayer = apLayers.GetApLayerByTagName(srcPrefix)
                                    srcFeatLayer = srcApLayer.pLayer
                                    srcFeatClass = srcFeatLayer.FeatureClass
                                    srcApLayer.Fields.UpdateFieldsIndex(srcFeatClass)
                                    lookupField = srcFeatClass.Fields.Field(srcApLayer.Fields.GetApFieldByTagName(keyPrefix).index)

                                    queryValue = pFeature.Value(linkLayer.Fields.GetApFieldByTagName(linkField).index)

                                    qFilter = New QueryFilter
                                    ' The value is placed without quotes, so the key is treated as
                                    ' numeric, for example DRAINID = 12.
                                    qFilter.WhereClause = lookupField.Name & " = " & queryValue
                                    pFeatCursor = srcFeatClass.Search(qFilter, False)
                                    pTempFeature = pFeatCursor.NextFeature
                                    ' Only the first matching feature is used, so the cursor is
                                    ' released straight away.
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                                    pFeatCursor = Nothing

                                    sourceIdField = srcApLayer.Fields.GetApFieldByTagName(queryField)
                                    If Not sourceIdField Is Nothing Then
                                        primaryKeyIndex = sourceIdField.index

                                        If primaryKeyIndex > 0 Then
                                            Dim fieldIndexOfTableRow As Long
                                            fieldIndexOfTableRow = pRow.Table.FindField(apField.Name)
                                            ' If no source feature matched, or the row lacks the
                                            ' column, the row keeps its existing value for that
                                            ' field.
                                            If fieldIndexOfTableRow > 0 AndAlso Not pTempFeature Is Nothing Then
                                                pRow.Value(fieldIndexOfTableRow) = pTempFeature.Value(primaryKeyIndex)
                                            End If
                                        End If
                                    End If

                                End If

                            Next x
                            ' The row is stored once, after every configured field has been
                            ' copied.
                            pRow.Store()

                        End If
                        pFeature = mFeatCur.NextFeature

                    Loop
                    ' Each per-table feature cursor is released before the next table opens a new
                    ' one.
                    If Not mFeatCur Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(mFeatCur)
                        mFeatCur = Nothing

                    End If
                    If modelTableHashTable.Count > 1 Then
                        sProgressor.Step()
                        sProgressor.Message = "Preparing data for model export" & cnt & ".. Hit Esc to Cancel"

                    End If
                Next
                ' Edits from all model tables are saved together, only after every table has been
                ' processed.
                ApConfig.stopEditor(pInWs, True, "")
                Return 0
            Catch ex As Exception
                ' Edits are discarded only if the session was actually started.
                If bEditStarted Then ApConfig.stopEditor(pInWs, False, "")
                MsgBox(ex.Message, , "PopulateModelTable")
                Return 20003
            End Try
        Finally
            ' The progress bar is hidden on every exit path, and a feature cursor left open by an
            ' exception is released here.
            If Not sProgressor Is Nothing Then sProgressor.Hide()
            If Not mFeatCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(mFeatCur)
                mFeatCur = Nothing
            End If
        End Try
    End Function

End Class
End Namespace
