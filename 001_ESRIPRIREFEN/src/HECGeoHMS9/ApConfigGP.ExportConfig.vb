' Rewrites an export control XML file so each ELEMENT that names its data by TagName, map layer or
' map table instead carries the dataset's alias and a "WorkspaceN" reference to its source
' workspace. UpdateExportControlConfig walks the elements, resolves each source workspace path,
' and hands every distinct path a WorkspaceN name through ReturnHashKeyForValue. It then removes
' the elements it could not resolve, adds one WORKSPACE node per path through CreateWorkspaceNode,
' and writes the output file. Problems that only skip a layer are gathered and appended to
' exMessage on every exit. The last two helpers, for decimal separators and finding a layer in the
' map, stand apart from this flow.
Imports System
Imports System.Collections.Generic
Imports System.Collections
Imports System.Xml
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports MSXML2
Imports ESRI.PRIREFEN.HECGeoHMS9.CatalogUtils
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.HECGeoHMS9.hGP
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports TeeChart
Imports ESRI.PRIREFEN.ApHydro
Namespace HECGeoHMS9
	Partial Public Class ApConfigGP
		Inherits ApConfig

#Region " Shared Configuration Functions "

		Public Shared Function UpdateExportControlConfig(ByVal inControlFile As String, ByVal outControlFile As String, _
		 ByVal configNodeName As String, ByRef exMessage As String) As Boolean

            Dim pFeatureClass As IFeatureClass
            Dim pNode As IXMLDOMNode
            Dim pOutWorkspace As IWorkspace
            Dim pTable As ITable
            Dim pWorkspace As IWorkspace
            Dim pMsg As String
            Dim sAppendMessage As String
            Dim sLayerMsg As String
            Dim pApLayer As ApFramework9.ApLayer
            Dim sTagNodepath As String
            Dim pXmlDoc As XmlDocument
            Dim xWriter As XmlTextWriter

			Try
                sAppendMessage = ""
                pMsg = ""

                Dim fileInFileInfo As New FileInfo(inControlFile)
                ' The schema file is the input file with its last three characters swapped for
                ' "xsd", so "C:\cfg\Export.xml" gives "C:\cfg\Export.xsd"; this assumes a
                ' three-letter extension.
                Dim sSchemaFile As String = fileInFileInfo.DirectoryName & "\" & fileInFileInfo.Name.Remove(fileInFileInfo.Name.Length - 3) & "xsd"

                Dim fileOutFileInfo As New FileInfo(outControlFile)

                If File.Exists(sSchemaFile) Then
                    ' The copy keeps the input file's name but goes in the output folder, and only
                    ' when no file of that name is there yet, so an existing schema is never
                    ' overwritten.
                    Dim sOutSchemaFile As String = fileOutFileInfo.DirectoryName & "\" & fileInFileInfo.Name.Remove(fileInFileInfo.Name.Length - 3) & "xsd"
                    If Not File.Exists(sOutSchemaFile) Then
                        File.Copy(sSchemaFile, sOutSchemaFile)
                    End If
                End If

                pXmlDoc = New XmlDocument
                ' With no resolver, external DTDs or entities referenced by the control file are
                ' not fetched while loading.
                pXmlDoc.XmlResolver = Nothing
                pXmlDoc.Load(inControlFile)

                Dim pField As ApFramework9.ApField
                Dim sFieldName As String
                Dim pProgWorkMgr As ApFramework9.ApProgWorkMgr
                Dim sScenarioName As String
                Dim pGPUtil As IGPUtilities2
                Dim pDataset As IDataset
                Dim pFeatureLayer As IFeatureLayer
                Dim pAttributeNode As XmlNode

                pProgWorkMgr = ApProgMgrInMap
                ' The element name of the focus map is used as the scenario when GetApLayer looks
                ' up TagName layers in the configuration.
                sScenarioName = pProgWorkMgr.GetElementName(pProgWorkMgr.pMxDoc.FocusMap)
                pGPUtil = New ESRI.ArcGIS.Geoprocessing.GPUtilities

                '***************************************************************************************************
                '*****************************get alias and source location of layer******************************
                '***************************************************************************************************
                Dim pNodes As XmlNodeList
                Dim pFieldNodes As XmlNodeList
                Dim pVisibleNode As XmlNode
                Dim sLayerName As String
                Dim pLayerNode As XmlNode
                Dim sAttributeName As String
                Dim sAttributeValue As String
                Dim pExportWSNode As XmlNode
                Dim pExportWSAttributeNode As XmlNode
                ' Counter for WorkspaceN names, starting at 1 and raised by one per new path, so
                ' the keys are always Workspace1 to WorkspaceN with no gaps; the reverse loop near
                ' the end depends on that.
                Dim iTemp As Integer = 1
                ' Maps each WorkspaceN name to its upper-cased workspace path, so paths differing
                ' only in case share one name.
                Dim pHTableWSNode As New Hashtable
                ' Maps the Name attribute of each element whose workspace stayed unresolved to an
                ' XPath used later to delete it.
                Dim pHTableTagNodePath As New Hashtable
                Dim pTagNodePath As XmlNode

                '' get alias and source location of layer
                pNodes = pXmlDoc.SelectNodes("//ELEMENT")
                ' Only elements that have both an Identity and a DatasetName attribute are
                ' processed; all others pass through to the output unchanged.
                For k As Long = 0 To pNodes.Count - 1
                    pVisibleNode = pNodes.Item(k)
                    If pVisibleNode.Attributes.Count > 0 Then
                        pExportWSNode = pVisibleNode.Attributes.GetNamedItem("Identity")
                        If Not pExportWSNode Is Nothing Then
                            pAttributeNode = pVisibleNode.Attributes.GetNamedItem("DatasetName")
                            If Not pAttributeNode Is Nothing Then


                                sAttributeName = pExportWSNode.Value
                                sAppendMessage = ""
                                ' Both are reset for each element so the previous element's path
                                ' or layer can't leak into this element's DataLocation or field
                                ' mapping.
                                pApLayer = Nothing

                                If StrComp(sAttributeName, "TagName", vbTextCompare) = 0 Then
                                    sAttributeValue = pAttributeNode.Value
                                    pApLayer = GetApLayer(pProgWorkMgr, configNodeName, sScenarioName, sAttributeValue, "", False)
                                    If Not pApLayer Is Nothing Then
                                        ' DatasetName is replaced by the alias before the
                                        ' workspace is checked, so it is rewritten even when the
                                        ' element is later dropped.
                                        pAttributeNode.Value = pApLayer.Alias
                                        sAppendMessage = pApLayer.TargetLocation
                                        If sAppendMessage = "" Then
                                            sLayerMsg = "Target location not specified for " & pApLayer.Name & " under ApLayer. The layer will not be exported."
                                            If pMsg = "" Then
                                                pMsg = sLayerMsg
                                            Else
                                                pMsg &= vbCrLf & sLayerMsg
                                            End If
                                        Else
                                            Try
                                                ' An exception while opening is handled the same as
                                                ' getting Nothing back.
                                                pOutWorkspace = pGPUtil.OpenFromString(sAppendMessage)
                                            Catch exworkspace As Exception
                                                pOutWorkspace = Nothing
                                            End Try

                                            If pOutWorkspace Is Nothing Then
                                                sLayerMsg = "Workspace " & sAppendMessage & " specified for " & pApLayer.Name & " does not exist. The layer will not be exported."
                                                ' Clearing the path sends this element down the
                                                ' removal branch below.
                                                sAppendMessage = ""
                                                If pMsg = "" Then
                                                    pMsg = sLayerMsg
                                                Else
                                                    pMsg &= vbCrLf & sLayerMsg
                                                End If
                                            Else


                                                Try
                                                    ' The dataset is opened at "<path>\<alias>" only as
                                                    ' a check. A Nothing result just logs a message and
                                                    ' keeps the path, so the element still gets a
                                                    ' DataLocation; an exception instead aborts the
                                                    ' whole method with False.
                                                    pDataset = pGPUtil.OpenDatasetFromLocation(sAppendMessage & "\" & pApLayer.Alias)
                                                    If (pDataset Is Nothing) Then
                                                        sLayerMsg = "Unable to open " & pApLayer.Alias & " from " & sAppendMessage & ". The layer will not be exported."
                                                        If pMsg = "" Then
                                                            pMsg = sLayerMsg
                                                        Else
                                                            pMsg &= vbCrLf & sLayerMsg
                                                        End If
                                                    End If
                                                Catch exDataset As Exception
                                                    exMessage = "Unable to open " & pApLayer.Alias & " from " & pApLayer.TargetLocation & "!"
                                                    Return False
                                                End Try
                                            End If
                                        End If

                                    Else
                                        ' No ApLayer matched the tag, so the path stays empty and
                                        ' the element will be removed.
                                        If pMsg = "" Then
                                            pMsg = "Workspace for Layer with TagName = " & sAttributeValue & " could not be identified. The layer will not be exported."
                                        Else
                                            pMsg &= vbCrLf & "Workspace for Layer with TagName = " & sAttributeValue & " could not be identified. The layer will not be exported."
                                        End If
                                    End If

                                ElseIf StrComp(sAttributeName, "LayerName", vbTextCompare) = 0 Then

                                    sLayerName = pAttributeNode.Value
                                    ' For map layers the workspace's PathName becomes the source
                                    ' path and the feature class alias replaces DatasetName;
                                    ' pApLayer stays Nothing, so no field mapping follows.
                                    pFeatureLayer = pGPUtil.FindMapLayer(sLayerName)
                                    If Not pFeatureLayer Is Nothing Then
                                        pFeatureClass = pFeatureLayer.FeatureClass
                                        pDataset = CType(pFeatureClass, IDataset)
                                        pWorkspace = pDataset.Workspace
                                        sAppendMessage = pWorkspace.PathName
                                        pAttributeNode.Value = pFeatureClass.AliasName
                                    Else
                                        If pMsg = "" Then
                                            pMsg = "Layer " & sLayerName & " was not found in the map and will not be exported."
                                        Else
                                            pMsg &= vbCrLf & "Layer " & sLayerName & " was not found in the map and will not be exported."
                                        End If
                                    End If
                                ElseIf StrComp(sAttributeName, "TableName", vbTextCompare) = 0 Then
                                    sLayerName = pAttributeNode.Value
                                    ' Tables are handled like layers, but DatasetName gets the
                                    ' dataset's BrowseName instead of an alias.
                                    pTable = pGPUtil.FindMapTable(sLayerName)
                                    If Not pTable Is Nothing Then
                                        pDataset = CType(pTable, IDataset)
                                        pWorkspace = pDataset.Workspace
                                        sAppendMessage = pWorkspace.PathName
                                        pAttributeNode.Value = pDataset.BrowseName
                                    Else
                                        If pMsg = "" Then
                                            pMsg = "Table " & sLayerName & " was not found in the map and will not be exported."
                                        Else
                                            pMsg &= vbCrLf & "Table " & sLayerName & " was not found in the map and will not be exported."
                                        End If
                                    End If
                                End If


                                ' Identity is stripped from every processed element whatever the
                                ' outcome, so the output file holds only resolved names.
                                pVisibleNode.Attributes.RemoveNamedItem("Identity")
                                ' The element is expected to carry a DataLocation attribute
                                ' already; its value is set without a null check, and a missing
                                ' attribute ends the method with False through the outer Catch.
                                pExportWSAttributeNode = pVisibleNode.Attributes.GetNamedItem("DataLocation")
                                If sAppendMessage <> "" Then
                                    ' Example: "C:\Data\a.gdb" becomes Workspace1 with value
                                    ' "C:\DATA\A.GDB"; a later "c:\data\a.gdb" matches that
                                    ' upper-cased value and reuses Workspace1, while "D:\b.mdb"
                                    ' becomes Workspace2.
                                    If pHTableWSNode.ContainsValue(UCase(sAppendMessage)) Then
                                        Dim sKey As Object = ReturnHashKeyForValue(pHTableWSNode, UCase(sAppendMessage))
                                        If Not sKey Is Nothing Then
                                            pExportWSAttributeNode.Value = CType(sKey, String)
                                        End If
                                    Else
                                        pExportWSAttributeNode.Value = "Workspace" & CType(iTemp, String)
                                        pHTableWSNode.Add("Workspace" & CType(iTemp, String), UCase(sAppendMessage))
                                        iTemp = iTemp + 1
                                    End If

                                Else
                                    ' The path is empty here, so an XPath to this element is built
                                    ' from its full node path plus a Name predicate, to delete it
                                    ' after the scan.
                                    pNode = ApConfig.XMLNodeToIXMLNode(pVisibleNode)
                                    Dim sNodeName As String = pVisibleNode.Attributes.GetNamedItem(K_NAME).Value
                                    ' The Name value is put between single quotes in the XPath, or
                                    ' between double quotes when it contains an apostrophe.
                                    sTagNodepath = "//" & pProgWorkMgr.pXMLMgr.GetFullPath(pNode) & "[@" & K_NAME & "=" & If(sNodeName.Contains("'"), """" & sNodeName & """", "'" & sNodeName & "'") & "]"
                                    ' Hashtable.Add throws on a duplicate key, so two unresolved
                                    ' elements with the same Name end the method with False.
                                    pHTableTagNodePath.Add(sNodeName, sTagNodepath)
                                End If

                                ' Field names are translated only in the TagName branch when an
                                ' ApLayer was found, even if its workspace then failed.
                                If Not pApLayer Is Nothing Then
                                    pAttributeNode = pVisibleNode.Attributes.GetNamedItem(K_NAME)
                                    If StrComp(pAttributeNode.Value, "Datasetdata", vbTextCompare) = 0 Then
                                        ' Fields are looked for two ELEMENT levels below the
                                        ' element named Datasetdata.
                                        pFieldNodes = pVisibleNode.SelectNodes("ELEMENT" & "/" & "ELEMENT")
                                        Dim z As Long
                                        For z = 0 To pFieldNodes.Count - 1
                                            pLayerNode = pFieldNodes.Item(z)
                                            If Not pLayerNode Is Nothing Then
                                                pExportWSNode = pLayerNode.Attributes.GetNamedItem("Identity")
                                                If Not pExportWSNode Is Nothing Then
                                                    pAttributeNode = pLayerNode.Attributes.GetNamedItem("IdentityValue")
                                                    If Not pAttributeNode Is Nothing Then
                                                        sLayerName = pExportWSNode.Value
                                                        If StrComp(sLayerName, "TagName", vbTextCompare) = 0 Then
                                                            ' A TagName identity is always changed to FieldName.
                                                            ' If no field matches the tag, the value keeps the
                                                            ' tag name while its Identity already reads
                                                            ' FieldName.
                                                            pExportWSNode.Value = "FieldName"
                                                            sAttributeValue = pAttributeNode.Value
                                                            pField = pApLayer.Fields.GetApFieldByTagName(sAttributeValue)
                                                            If Not pField Is Nothing Then
                                                                pAttributeNode.Value = pField.Alias
                                                            End If
                                                        ElseIf StrComp(sLayerName, "FieldName", vbTextCompare) = 0 Then
                                                            ' A FieldName identity is left as it is; only its
                                                            ' value is swapped for the field's alias when the
                                                            ' field is found.
                                                            sFieldName = pAttributeNode.Value
                                                            pField = pApLayer.Fields.GetApFieldByName(sFieldName)
                                                            If Not pField Is Nothing Then
                                                                pAttributeNode.Value = pField.Alias
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next

                                    End If
                                End If

                            End If
                        End If
                    End If
                Next
                ' Removal runs after the scan and finds each element again by its stored XPath;
                ' SelectSingleNode takes only the first match, so each recorded Name deletes one
                ' element.
                For Each sTagName As String In pHTableTagNodePath.Keys
                    sTagNodepath = CType(pHTableTagNodePath(sTagName), String)
                    pTagNodePath = pXmlDoc.SelectSingleNode(sTagNodepath)
                    If Not pTagNodePath Is Nothing AndAlso Not pTagNodePath.ParentNode Is Nothing Then
                        pTagNodePath.ParentNode.RemoveChild(pTagNodePath)
                    End If
                Next

                ' With no resolved workspace nothing is written, and the method fails with a
                ' message added to any text exMessage already held.
                If pHTableWSNode.Count = 0 Then
                    If exMessage = "" Then
                        exMessage = "The source workspace cannot be defined for any of the layer(s)/table(s) defined in the control file."
                    Else
                        exMessage &= vbCrLf & "The source workspace cannot be defined for any of the layer(s)/table(s) defined in the control file."
                    End If

                    Return False
                End If

                Dim iTempNode As Long

                ' Each CreateWorkspaceNode call inserts its node before ROOT's first child, so
                ' going from N down to 1 leaves them in order. With two paths, Workspace2 goes in
                ' first and Workspace1 is then placed before it.
                For iTempNode = pHTableWSNode.Count - 1 To 0 Step -1
                    sAppendMessage = pHTableWSNode("Workspace" & CType(iTempNode + 1, String))
                    If CreateWorkspaceNode(pXmlDoc, "Workspace" & CType(iTempNode + 1, String), sAppendMessage, exMessage) = False Then
                        Return False
                    End If
                Next
                pXmlDoc.PreserveWhitespace = True
                ' Writing with Encoding.Default uses the system's default code page, and an
                ' existing output file is replaced.
                xWriter = New XmlTextWriter(outControlFile, System.Text.Encoding.Default)
                pXmlDoc.WriteTo(xWriter)
                xWriter.Flush()
                xWriter.Close()

                Return True

            Catch excp As Exception
                exMessage = excp.ToString()
                Return False
            Finally
                ' This runs on every exit, including success and the early returns. A True result
                ' can therefore come with exMessage listing the layers that were skipped.
                If pMsg <> "" Then
                    If exMessage = "" Then
                        exMessage = pMsg
                    Else
                        exMessage &= vbCrLf & pMsg
                    End If
                End If
                ' Only the COM objects last assigned to these variables are released; earlier ones
                ' from previous loop passes are simply replaced.
                If Not pFeatureClass Is Nothing Then
                    Marshal.ReleaseComObject(pFeatureClass)
                    pFeatureClass = Nothing
                End If
                If Not pTable Is Nothing Then
                    Marshal.ReleaseComObject(pTable)
                    pTable = Nothing
                End If
                If Not pWorkspace Is Nothing Then
                    Marshal.ReleaseComObject(pWorkspace)
                    pWorkspace = Nothing
                End If
                If Not pOutWorkspace Is Nothing Then
                    Marshal.ReleaseComObject(pOutWorkspace)
                    pOutWorkspace = Nothing
                End If
                pXmlDoc = Nothing
                xWriter = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Adds, as ROOT's first child, a WORKSPACE node named workspaceName for workspacePath,
        ''' with a child element chosen by the path's extension. It returns False with the exception
        ''' text in exMessage if anything throws, for example when there is no ROOT element.
        ''' </summary>
        Public Shared Function CreateWorkspaceNode(ByRef xmlDoc As XmlDocument, ByRef workspaceName As String, _
        ByVal workspacePath As String, ByRef exMessage As String) As Boolean
            Try
                Dim AttributeNode As XmlNode
                Dim pElementNode As XmlNode
                Dim pCurrentWSNode As XmlNode
                Dim pRoot As XmlNode
                Dim ipos As Long
                Dim pWorkspaceNodes As XmlNodeList

                pRoot = xmlDoc.SelectSingleNode("//ROOT")
                pWorkspaceNodes = xmlDoc.SelectNodes("//WORKSPACE")
                For ipos = 0 To pWorkspaceNodes.Count - 1
                    pCurrentWSNode = pWorkspaceNodes.Item(ipos)
                    ' This is a case-sensitive substring test on the text content of existing
                    ' WORKSPACE elements. Attribute values are not part of InnerText, so nodes
                    ' made by this method, which store the path only in attributes, don't match
                    ' it.
                    If pCurrentWSNode.InnerText.Contains(workspacePath) Then
                        Return True
                    End If

                Next

                pElementNode = xmlDoc.CreateNode(XmlNodeType.Element, "WORKSPACE", Nothing)
                AttributeNode = xmlDoc.CreateNode(XmlNodeType.Attribute, K_NAME, Nothing)
                AttributeNode.Value = workspaceName
                pElementNode.Attributes.SetNamedItem(AttributeNode)
                pCurrentWSNode = pRoot.InsertBefore(pElementNode, pRoot.FirstChild)

                ' The extension test is case-insensitive: ".mdb" gives ACCESS_DATABASE and ".gdb"
                ' gives GEODATABASE, both with Database_Location, while ".sde" gives
                ' ENTERPRISE_SDE_GEODATABASE. Any other path, such as a plain folder, gets a
                ' WORKSPACE node with only its name and still returns True.
                If UCase(workspacePath).EndsWith(".MDB") Then
                    AttributeNode = xmlDoc.CreateNode(XmlNodeType.Attribute, "Database_Location", Nothing)
                    AttributeNode.Value = workspacePath
                    pElementNode = xmlDoc.CreateNode(XmlNodeType.Element, "ACCESS_DATABASE", Nothing)
                    pElementNode.Attributes.SetNamedItem(AttributeNode)
                    pCurrentWSNode.AppendChild(pElementNode)
                ElseIf UCase(workspacePath).EndsWith(".GDB") Then
                    AttributeNode = xmlDoc.CreateNode(XmlNodeType.Attribute, "Database_Location", Nothing)
                    AttributeNode.Value = workspacePath
                    pElementNode = xmlDoc.CreateNode(XmlNodeType.Element, "GEODATABASE", Nothing)
                    pElementNode.Attributes.SetNamedItem(AttributeNode)
                    pCurrentWSNode.AppendChild(pElementNode)
                ElseIf UCase(workspacePath).EndsWith(".SDE") Then
                    AttributeNode = xmlDoc.CreateNode(XmlNodeType.Attribute, "Sde_Workspcace_File", Nothing)
                    AttributeNode.Value = workspacePath
                    pElementNode = xmlDoc.CreateNode(XmlNodeType.Element, "ENTERPRISE_SDE_GEODATABASE", Nothing)
                    pElementNode.Attributes.SetNamedItem(AttributeNode)
                    pCurrentWSNode.AppendChild(pElementNode)
                End If
                Return True
            Catch excp As Exception
                exMessage = excp.ToString()
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Finds the key whose value equals the given one by a linear scan, taking the first match
        ''' in the Hashtable's enumeration order. It returns Nothing when no value matches or when
        ''' the comparison throws.
        ''' </summary>
        Public Shared Function ReturnHashKeyForValue(ByVal hashTable As Hashtable, ByVal value As Object) As Object
            Try
                For Each key As Object In hashTable.Keys
                    ' The late-bound = compares strings exactly, which is why callers pass
                    ' upper-cased paths on both sides.
                    If (hashTable(key) = value) Then
                        Return key
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try

        End Function


        ''' <summary>
        ''' Returns the text with its decimal mark adjusted to the current culture, but does not
        ''' parse it into a number. It acts only when the culture's separator is absent from the
        ''' text and is "." or ","; any other separator leaves the input unchanged.
        ''' </summary>
        Public Shared Function ParseNumberWithRegionalSettingsDelimiter(ByVal NumbertoParse As String) As String
            Try
                Dim sNumberDecimalSeparator As String
                sNumberDecimalSeparator = Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator
                ' Example under a "," culture: "3.5" has no comma, so it becomes "3,5", while
                ' "1.234,5" already has one and is left as is. Under a "." culture "1,234" becomes
                ' "1.234", since a comma is always read as a decimal mark.
                If InStr(NumbertoParse, sNumberDecimalSeparator) = 0 Then
                    If sNumberDecimalSeparator = "." Then
                        If InStr(NumbertoParse, ",") > 0 Then
                            NumbertoParse = Replace(NumbertoParse, ",", sNumberDecimalSeparator)
                        End If
                    ElseIf sNumberDecimalSeparator = "," Then
                        If InStr(NumbertoParse, ".") > 0 Then
                            NumbertoParse = Replace(NumbertoParse, ".", sNumberDecimalSeparator)
                        End If
                    End If
                End If
            Catch ex As Exception
                Return NumbertoParse
            End Try
            Return NumbertoParse
        End Function


        ''' <summary>
        ''' Returns the first map layer whose name matches layerName, ignoring case, from the layers
        ''' GPUtilities lists. When no layer matches, the loop ends and the function returns Nothing
        ''' with exMessage untouched; exMessage is set only when an exception is caught.
        ''' </summary>
        Public Shared Function GetLayerFromMap(ByVal layerName As String, ByRef exMessage As String) As ILayer
            Try

                Dim pMapLayers As IEnumLayer
                Dim pLayer As ILayer
                Dim pGPUtil As IGPUtilities2
                pGPUtil = New GPUtilities

                pMapLayers = pGPUtil.GetMapLayers()
                pMapLayers.Reset()

                pLayer = pMapLayers.Next()

                Do While Not pLayer Is Nothing
                    If StrComp(pLayer.Name, layerName, vbTextCompare) = 0 Then
                        Return pLayer
                    End If
                    pLayer = pMapLayers.Next()
                Loop
            Catch ex As Exception
                exMessage = ex.ToString
                Return Nothing
            End Try
        End Function
#End Region
    End Class
End Namespace
