' Stand-in for the outside framework ApFramework9: the work manager (a desktop extension) that reads
' the configuration XML, answers function parameters and layer definitions, remembers raster and
' vector locations per map, and assigns map layers to requested layers through a dialog.
'
' Configuration layout: a root element (GetResString(109)) holding one element per configuration,
' whose name is the configuration node name:
'   <ApConfigurations><ConfigNodeName><HelpFileName/><SchemaWorkspace/>
'     <TemplateView><ApLayers><ApLayer TagName Name Alias LayerType ShapeType CanCreate …>
'       <ApFields><ApField TagName Name FieldType MustExist …/></ApFields></ApLayer></ApLayers></TemplateView>
'     <MapViews><MapName><RasterLocation/><VectorLocation/><ApLayers>…chosen layers…</ApLayers></MapName></MapViews>
'     <Functions><Function Name="…"><ParamName>value</ParamName>…other nodes…</Function></Functions>
'   </ConfigNodeName></ApConfigurations>
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports MSXML2

Namespace ApFramework9

    ''' <summary>The configuration document and the node helpers the code calls.</summary>
    Public Class ApXmlMgr

        Public ReadOnly DOMDoc As New DOMDocument()
        Friend FilePath As String = ""

        Friend ReadOnly Property Xml() As XmlDocument
            Get
                Return DOMDoc.Document
            End Get
        End Property

        Friend ReadOnly Property Root() As XmlElement
            Get
                Return Xml.DocumentElement
            End Get
        End Property

        ''' <summary>The configuration in use: the one last asked for by name, else the first.</summary>
        Friend ConfigName As String = ""

        Friend ReadOnly Property Config() As XmlElement
            Get
                If Root Is Nothing Then Return Nothing
                Dim named = If(ConfigName = "", Nothing, TryCast(Root.SelectSingleNode(ConfigName), XmlElement))
                Return If(named, Root.ChildNodes.OfType(Of XmlElement)().FirstOrDefault())
            End Get
        End Property

        ''' <summary>The child of a node with this name (or the first node an XPath with a predicate finds).</summary>
        Public Function GetChildNodeByName(ByVal parent As IXMLDOMNode, ByVal name As String, ByVal bIgnoreCase As Boolean) As IXMLDOMNode
            If parent Is Nothing Then Return Nothing
            Dim node = CType(parent, DOMNode).Node
            If name.IndexOfAny({"["c, "/"c}) >= 0 Then Return DOMNode.Wrap(node.SelectSingleNode(name))
            Dim comparison = If(bIgnoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            Return DOMNode.Wrap(node.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(e) e.Name.Equals(name, comparison)))
        End Function

        ''' <summary>The node at a path of element names below a node (the document when Nothing), made where missing.</summary>
        Public Function GetSectionNode(ByVal path As String, ByVal parent As IXMLDOMNode) As IXMLDOMNode
            Dim node As XmlNode = If(parent Is Nothing, CType(Xml, XmlNode), CType(parent, DOMNode).Node)
            For Each part In path.Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                node = Child(node, part)
            Next
            Return DOMNode.Wrap(node)
        End Function

        ''' <summary>The child element of this name, made if missing.</summary>
        Friend Shared Function Child(ByVal parent As XmlNode, ByVal name As String) As XmlElement
            Dim found = TryCast(parent.SelectSingleNode(name), XmlElement)
            If found Is Nothing Then
                found = (If(parent.OwnerDocument, CType(parent, XmlDocument))).CreateElement(name)
                parent.AppendChild(found)
            End If
            Return found
        End Function

        ''' <summary>The element of an ApLayer or ApField with this tag under a parent, made if missing.</summary>
        Friend Shared Function Tagged(ByVal parent As XmlNode, ByVal elementName As String, ByVal tag As String) As XmlElement
            For Each e As XmlElement In parent.SelectNodes(elementName)
                If e.GetAttribute("TagName").Equals(tag, StringComparison.OrdinalIgnoreCase) Then Return e
            Next
            Dim made = parent.OwnerDocument.CreateElement(elementName)
            made.SetAttribute("TagName", tag)
            parent.AppendChild(made)
            Return made
        End Function

        Friend Function MapView(ByVal mapName As String) As XmlElement
            Return Child(Child(Config, "MapViews"), ApUtilsGen.ElementNameOf(mapName))
        End Function

        ''' <summary>Remembers the layer (and field names) chosen for a tag in the map's view.</summary>
        Friend Sub SaveLayerChoice(ByVal layer As ApLayer, Optional ByVal mapName As String = "")
            If Config Is Nothing Then Return
            If mapName = "" Then mapName = CurrentMap
            ' A tag the map has no entry for starts as a copy of the template's definition.
            Dim views = Child(MapView(mapName), "ApLayers")
            Dim template = ApProgWorkMgr.FindTagged(Config.SelectSingleNode("TemplateView/ApLayers"), layer.TagName)
            If ApProgWorkMgr.FindTagged(views, layer.TagName) Is Nothing AndAlso template IsNot Nothing Then views.AppendChild(template.CloneNode(True))
            Dim e = Tagged(views, "ApLayer", layer.TagName)
            e.SetAttribute("Name", layer.Name)
            ' The alias is the name the layer has in the map, which tools take as their default.
            If Not layer.Name.Equals("Null", StringComparison.OrdinalIgnoreCase) Then e.SetAttribute("Alias", layer.Name)
            Dim fields = Child(e, "ApFields")
            For Each f As ApField In layer.Fields
                Tagged(fields, "ApField", f.TagName).SetAttribute("Name", f.Name)
            Next
        End Sub

        Friend CurrentMap As String = "Layers"

        Friend Sub Save()
            If FilePath <> "" Then Xml.Save(FilePath)
        End Sub

        ''' <summary>Adds a copy of a template node under a parent and returns it.</summary>
        Public Function InsertNodeUnder(ByVal parent As IXMLDOMNode, ByVal template As IXMLDOMNode, Optional ByVal deep As Boolean = True) As IXMLDOMNode
            Return parent.appendChild(template.cloneNode(deep))
        End Function

        ''' <summary>Writes the configuration out, to the file named or where it was read from.</summary>
        Public Sub SaveNode2File(ByVal fileName As String, Optional ByVal configNodeName As String = "")
            Xml.Save(If(String.IsNullOrEmpty(fileName), FilePath, fileName).Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Sub

        ''' <summary>The path of a node from the root, as an XPath.</summary>
        Public Function GetFullPath(ByVal node As IXMLDOMNode) As String
            Dim parts As New List(Of String)
            Dim n = CType(node, DOMNode).Node
            While n IsNot Nothing AndAlso n.NodeType = XmlNodeType.Element
                parts.Insert(0, n.Name)
                n = n.ParentNode
            End While
            Return "//" & String.Join("/", parts)
        End Function

        ''' <summary>The first element of this name below a node (the whole document when Nothing).</summary>
        Public Function GetNodeByName(ByVal name As String, ByVal under As IXMLDOMNode) As IXMLDOMNode
            Dim start As XmlNode = If(under Is Nothing, CType(Xml, XmlNode), CType(under, DOMNode).Node)
            Return DOMNode.Wrap(start.SelectSingleNode("descendant-or-self::" & name))
        End Function

        ''' <summary>Replaces, under an existing node, the children a new node also has (matched by the tag attribute), and adds the others.</summary>
        Public Sub UpdateAllNodes(ByVal existing As IXMLDOMNode, ByVal newNode As IXMLDOMNode, ByVal tagAttribute As String)
            Dim target = CType(existing, DOMNode).Node
            For Each c As XmlNode In CType(newNode, DOMNode).Node.ChildNodes
                If c.NodeType <> XmlNodeType.Element Then Continue For
                Dim tag = CType(c, XmlElement).GetAttribute(tagAttribute)
                Dim same As XmlNode = Nothing
                For Each old As XmlNode In target.ChildNodes
                    If old.Name = c.Name AndAlso TypeOf old Is XmlElement AndAlso CType(old, XmlElement).GetAttribute(tagAttribute) = tag Then same = old
                Next
                Dim copy = target.OwnerDocument.ImportNode(c, True)
                If same Is Nothing Then target.AppendChild(copy) Else target.ReplaceChild(copy, same)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The framework's work manager. In the map it is a desktop extension started with the
    ''' application; outside a map it is made with New and reads a configuration file itself.
    ''' </summary>
    <ProgId("ApFramework9.ApProgWorkMgr")>
    Public Class ApProgWorkMgr
        Implements IExtension

        Private m_app As IApplication
        Public ReadOnly Property pUtils As New ApUtilsGen()
        Public ReadOnly pXMLMgr As New ApXmlMgr()
        ''' <summary>Debug flags: 1 logs timings, 2 draws intermediate graphics.</summary>
        Public Property iProgDebug() As Integer

        Public ReadOnly Property pApp() As IApplication
            Get
                Return m_app
            End Get
        End Property

        Public ReadOnly Property pMxDoc() As IMxDocument
            Get
                Return If(m_app Is Nothing, Nothing, TryCast(m_app.Document, IMxDocument))
            End Get
        End Property

        Public ReadOnly Property pMap() As IMap
            Get
                Return If(pMxDoc Is Nothing, Nothing, pMxDoc.FocusMap)
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements IExtension.Name
            Get
                Return "ApProgWorkMgr"
            End Get
        End Property

        ''' <summary>Started by the host with the application as its data.</summary>
        Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
            m_app = TryCast(initializationData, IApplication)
            pUtils.App = m_app
        End Sub

        Public Sub Shutdown() Implements IExtension.Shutdown
        End Sub

        ''' <summary>Reads the configuration file (once) and returns its node name.</summary>
        Public Function LoadXml(ByVal fileName As String) As String
            Dim path = fileName.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If pXMLMgr.Root Is Nothing OrElse Not pXMLMgr.FilePath.Equals(path, StringComparison.OrdinalIgnoreCase) Then
                If Not IO.File.Exists(path) Then Return ""
                pXMLMgr.Xml.Load(path)
                pXMLMgr.FilePath = path
            End If
            pXMLMgr.ConfigName = ""
            Return If(pXMLMgr.Config Is Nothing, "", pXMLMgr.Config.Name)
        End Function

        Private Function ConfigRoot(ByVal configNodeName As String) As XmlElement
            If pXMLMgr.Root Is Nothing Then Return Nothing
            If Not String.IsNullOrEmpty(configNodeName) Then
                If pXMLMgr.Root.SelectSingleNode(configNodeName) Is Nothing Then Return Nothing
                pXMLMgr.ConfigName = configNodeName
            End If
            Return pXMLMgr.Config
        End Function

        ''' <summary>The workspace of the data schema a configuration names, or Nothing when it names none.</summary>
        Public Function GetSchemaWorkspace(ByVal configNodeName As String) As IWorkspace
            Dim root = ConfigRoot(configNodeName)
            Dim node = If(root Is Nothing, Nothing, root.SelectSingleNode("SchemaWorkspace"))
            If node Is Nothing OrElse node.InnerText = "" Then Return Nothing
            Return WorkspaceFactoryBase.OpenPath(ApGisUtility.ApConfigBasic.getAppPath() & node.InnerText)
        End Function

        Public Function GetHelpFileName(ByVal configNodeName As String) As String
            Dim root = ConfigRoot(configNodeName)
            Dim node = If(root Is Nothing, Nothing, root.SelectSingleNode("HelpFileName"))
            Return If(node Is Nothing, "", node.InnerText)
        End Function

        Private Function FunctionNode(ByVal configNodeName As String, ByVal functionName As String, ByVal create As Boolean) As XmlElement
            Dim root = ConfigRoot(configNodeName)
            If root Is Nothing Then Return Nothing
            Dim functions = If(create, ApXmlMgr.Child(root, "Functions"), root.SelectSingleNode("Functions"))
            If functions Is Nothing Then Return Nothing
            For Each f As XmlElement In functions.SelectNodes("Function")
                If f.GetAttribute("Name").Equals(functionName, StringComparison.OrdinalIgnoreCase) Then Return f
            Next
            If Not create Then Return Nothing
            Dim made = pXMLMgr.Xml.CreateElement("Function")
            made.SetAttribute("Name", functionName)
            functions.AppendChild(made)
            Return made
        End Function

        ''' <summary>The text of a function's parameter, or the default.</summary>
        Public Function GetFunctionParam(ByVal configNodeName As String, ByVal functionName As String, ByVal paramName As Object, Optional ByVal defaultValue As String = "") As String
            ' A resource key given in place of a name stands for the name it has.
            If TypeOf paramName Is [Enum] OrElse IsNumeric(paramName) Then paramName = GetResString(paramName)
            Dim f = FunctionNode(configNodeName, functionName, False)
            Dim p = If(f Is Nothing OrElse String.IsNullOrEmpty(paramName), Nothing, f.SelectSingleNode(paramName))
            Return If(p Is Nothing, defaultValue, p.InnerText)
        End Function

        ''' <summary>Sets a function's parameter and writes the configuration out.</summary>
        Public Sub SetFunctionParam(ByVal configNodeName As String, ByVal functionName As String, ByVal paramName As String, ByVal value As String, Optional ByVal extra As String = "")
            Dim f = FunctionNode(configNodeName, functionName, True)
            If f Is Nothing Then Return
            ApXmlMgr.Child(f, paramName).InnerText = value
            pXMLMgr.Save()
        End Sub

        ''' <summary>A node below a function's node, by XPath.</summary>
        Public Function GetFunctionParamNode(ByVal configNodeName As String, ByVal functionName As String, ByVal xpath As String, Optional ByVal defaultValue As String = "") As IXMLDOMNode
            Dim f = FunctionNode(configNodeName, functionName, False)
            Return If(f Is Nothing, Nothing, DOMNode.Wrap(f.SelectSingleNode(xpath)))
        End Function

        Public Function GetMapViewsNode(ByVal configNodeName As String) As IXMLDOMNode
            Dim root = ConfigRoot(configNodeName)
            Return If(root Is Nothing, Nothing, DOMNode.Wrap(ApXmlMgr.Child(root, "MapViews")))
        End Function

        Public Function GetTemplateViewNode(ByVal configNodeName As String) As IXMLDOMNode
            Dim root = ConfigRoot(configNodeName)
            Return If(root Is Nothing, Nothing, DOMNode.Wrap(root.SelectSingleNode("TemplateView")))
        End Function

        ''' <summary>The layer definitions under an ApLayers node, keyed by the attribute named.</summary>
        Public Function GetApLayers(ByVal node As IXMLDOMNode, Optional ByVal keyAttribute As String = "TagName") As ApLayers
            Dim layers As New ApLayers()
            If node Is Nothing Then Return layers
            For Each e As XmlElement In CType(node, DOMNode).Node.SelectNodes("ApLayer")
                layers.Add(ReadLayer(e, keyAttribute))
            Next
            Return layers
        End Function

        Public Function GetApLayer(ByVal node As IXMLDOMNode, ByVal keyAttribute As String) As ApLayer
            If node Is Nothing Then Return Nothing
            Return ReadLayer(CType(CType(node, DOMNode).Node, XmlElement), keyAttribute)
        End Function

        Public Function GetApFields(ByVal node As IXMLDOMNode) As ApFields
            Dim fields As New ApFields()
            If node Is Nothing Then Return fields
            For Each e As XmlElement In CType(node, DOMNode).Node.SelectNodes("ApField")
                fields.Add(ReadField(e))
            Next
            Return fields
        End Function

        Private Shared Function EnumValue(Of T)(ByVal e As XmlElement, ByVal attribute As String, ByVal fallback As T) As T
            Dim text = e.GetAttribute(attribute)
            If text = "" Then Return fallback
            Dim number As Integer
            If Integer.TryParse(text, number) Then Return CType(CObj(number), T)
            Return CType([Enum].Parse(GetType(T), text, True), T)
        End Function

        Friend Shared Function ReadField(ByVal e As XmlElement) As ApField
            Return New ApField() With {.TagName = e.GetAttribute("TagName"), .Name = e.GetAttribute("Name"), .Alias = e.GetAttribute("Alias"),
                .Desc = e.GetAttribute("Desc"), .DomainName = e.GetAttribute("DomainName"), .AdditionalParams = e.GetAttribute("AdditionalParams"),
                .FieldType = EnumValue(e, "FieldType", esriFieldType.esriFieldTypeString), .MustExist = EnumValue(e, "MustExist", ApFieldMustExist.apFieldMustExist),
                .FieldWidth = CInt(Val(e.GetAttribute("FieldWidth")))}
        End Function

        Private Shared ReadOnly LayerAttributes As String() = {"TagName", "Name", "Alias", "Desc", "LayerType", "ShapeType", "CanCreate", "AllowNull", "ForInput", "hasZ", "hasM", "TargetLocation", "TargetDatasets"}

        Friend Shared Function ReadLayer(ByVal e As XmlElement, ByVal keyAttribute As String) As ApLayer
            Dim layer As New ApLayer() With {.TagName = e.GetAttribute(If(String.IsNullOrEmpty(keyAttribute), "TagName", keyAttribute)), .Name = e.GetAttribute("Name"),
                .Alias = e.GetAttribute("Alias"), .Desc = e.GetAttribute("Desc"), .LayerType = EnumValue(e, "LayerType", ApLayerType.apFeatureLayer),
                .ShapeType = EnumValue(e, "ShapeType", esriGeometryType.esriGeometryAny), .Creation = If(e.GetAttribute("CanCreate") = "1", ApLayerCreation.apLayerCreate, ApLayerCreation.apLayerMustExist),
                .AllowNull = e.GetAttribute("AllowNull") = "True", .ForInput = e.GetAttribute("ForInput") <> "False",
                .hasZ = EnumValue(e, "hasZ", ApHas.apHasNA), .hasM = EnumValue(e, "hasM", ApHas.apHasNA),
                .TargetLocation = e.GetAttribute("TargetLocation"), .TargetDatasets = e.GetAttribute("TargetDatasets")}
            For Each a As XmlAttribute In e.Attributes
                If Not LayerAttributes.Contains(a.Name) Then layer.SetTagValue(a.Name, a.Value)
            Next
            Dim fields = e.SelectSingleNode("ApFields")
            If fields IsNot Nothing Then
                For Each f As XmlElement In fields.SelectNodes("ApField")
                    layer.Fields.Add(ReadField(f))
                Next
            End If
            Return layer
        End Function

        ''' <summary>The name the configuration gives a map: its name, spaces made underscores.</summary>
        Public Function GetElementName(ByVal map As IMap) As String
            Return ApUtilsGen.ElementNameOf(map.Name)
        End Function

        Private Function Location(ByVal configNodeName As String, ByVal mapName As String, ByVal kind As String) As String
            If ConfigRoot(configNodeName) Is Nothing Then Return ""
            Dim node = pXMLMgr.MapView(mapName).SelectSingleNode(kind)
            If node IsNot Nothing AndAlso node.InnerText <> "" Then Return node.InnerText
            ' Unset, the data go to a Layers folder beside the saved document (the temporary folder
            ' before it is saved): rasters in the folder, vectors in a geodatabase in it.
            Dim full = pUtils.GetMxdFullName(pApp)
            Dim folder = If(full.EndsWith(".mxd", StringComparison.OrdinalIgnoreCase), IO.Path.GetDirectoryName(full), IO.Path.GetTempPath().TrimEnd(IO.Path.DirectorySeparatorChar))
            folder = IO.Directory.CreateDirectory(IO.Path.Combine(folder, "Layers")).FullName
            Return If(kind = "RasterLocation", folder, IO.Path.Combine(folder, "Layers.gdb"))
        End Function

        Private Sub SetLocation(ByVal configNodeName As String, ByVal location As String, ByVal mapName As String, ByVal kind As String)
            If ConfigRoot(configNodeName) Is Nothing Then Return
            ApXmlMgr.Child(pXMLMgr.MapView(mapName), kind).InnerText = location
            pXMLMgr.Save()
        End Sub

        Public Function GetRasterLocation(ByVal configNodeName As String, ByVal mapName As String) As String
            Return Location(configNodeName, mapName, "RasterLocation")
        End Function

        Public Sub SetRasterLocation(ByVal configNodeName As String, ByVal location As String, ByVal mapName As String)
            SetLocation(configNodeName, location, mapName, "RasterLocation")
        End Sub

        Public Function GetVectorLocation(ByVal configNodeName As String, ByVal mapName As String) As String
            Return Location(configNodeName, mapName, "VectorLocation")
        End Function

        Public Sub SetVectorLocation(ByVal configNodeName As String, ByVal location As String, ByVal mapName As String)
            SetLocation(configNodeName, location, mapName, "VectorLocation")
        End Sub

        ''' <summary>How project data is archived: always in a file geodatabase here.</summary>
        Public Function GetLocationType(ByVal configNodeName As String, ByRef locationType As Short) As ApProgConstants
            locationType = CShort(ApProgConstants.lmatFileGeodatabase)
            Return ApProgConstants.lmatFileGeodatabase
        End Function

        ''' <summary>The names of the unique-ID tables.</summary>
        Public Function GetAppConst(ByVal key As ApProgConstants) As String
            Select Case key
                Case ApProgConstants.lmacidTableName : Return "LAYERKEYTABLE"
                Case ApProgConstants.lmacidGDBInfoTable : Return "APUNIQUEID"
            End Select
            Return ""
        End Function

        ''' <summary>
        ''' Makes the tables the ID generator keeps in a workspace: a key table naming the ID of each
        ''' layer and field, and the table of last IDs.
        ''' </summary>
        Public Sub CreateUniqueIdTables(ByVal workspace As IWorkspace, ByVal keyTable As String, ByVal idTable As String, ByVal layerKeyField As String, ByVal idField As String, ByVal layerNameField As String, ByVal extra As String, ByVal idNameField As String)
            Dim fws = CType(workspace, IFeatureWorkspace)
            Dim ws = CType(workspace, ESRI.ArcGIS.Geodatabase.Workspace)
            If ws.OpenTableOrClass(keyTable) Is Nothing Then
                Dim fields As New Fields()
                For Each n In {layerKeyField, layerNameField, idNameField, "IDFLDNAME"}
                    fields.AddField(New Field() With {.Name = n, .Type = esriFieldType.esriFieldTypeString, .Length = 64})
                Next
                fws.CreateTable(keyTable, fields, Nothing, Nothing, "")
            End If
            If ws.OpenTableOrClass(idTable) Is Nothing Then
                Dim fields As New Fields()
                fields.AddField(New Field() With {.Name = idNameField, .Type = esriFieldType.esriFieldTypeString, .Length = 64})
                fields.AddField(New Field() With {.Name = "LASTID", .Type = esriFieldType.esriFieldTypeInteger})
                fws.CreateTable(idTable, fields, Nothing, Nothing, "")
            End If
        End Sub

        ''' <summary>The framework's fixed strings: the keys of the layer request and of its result.</summary>
        Public Function GetResString(ByVal key As Object) As String
            Select Case CInt(key)
                Case 101 : Return "Caption"
                Case 102 : Return "HelpTopic"
                Case 103 : Return "MapName"
                Case 105 : Return "ProgDebug"
                Case 109 : Return "ApConfigurations"
                Case 112 : Return "MapViews"
                Case 113 : Return "ApLayers"
                Case 114 : Return "ApLayer"
                Case 132 : Return "ConfigNodeName"
                Case 136 : Return "HelpFile"
                Case 143 : Return "ApLayers"
                Case Else : Return "Res" & CInt(key)
            End Select
        End Function

        Public Sub ShowMsgBox(ByVal message As String, ByVal title As String, ByVal style As Object, ByVal modality As Object)
            ApGisUtility.ApConfigBasic.ShowMsg(message, MsgBoxStyle.OkOnly, title)
        End Sub

        ''' <summary>Shows a message in the application's status bar.</summary>
        Public Sub SetMsg(ByVal message As String)
            If m_app IsNot Nothing AndAlso m_app.StatusBar IsNot Nothing Then m_app.StatusBar.Message(0) = message
        End Sub

        ''' <summary>
        ''' Assigns map layers to the requested layers. The request names the dialog's title (key 101),
        ''' help (136, 102), silence (105), map (103) and configuration node (132). Each requested tag
        ''' gets a row listing the map's layers of its kind, preselected from the map's saved choice or
        ''' the configuration; an output may be given a new name. On OK the fields are checked (missing
        ''' required ones fail, missing outputs are created), the layers filled in and the choice saved.
        ''' The result holds the layers under key 0, or Nothing and the error under key 1 (20000 = cancel).
        ''' </summary>
        Public Function GetApLayersByCollection(ByVal requested As ApLayers, ByVal request As dCollection) As dCollection
            Dim result As New dCollection()
            Dim mapName = CStr(If(request.GetValue(GetResString(103)), If(pMap Is Nothing, "", pMap.Name)))
            If mapName <> "" Then pXMLMgr.CurrentMap = mapName
            Dim configNodeName = CStr(If(request.GetValue(GetResString(132)), ""))
            Try
                ApplyConfiguration(requested, configNodeName, mapName)
                Dim title = CStr(If(request.GetValue(GetResString(101)), "Layers"))
                Using dialog As New LayerAssignmentDialog(title, requested, pMap)
                    If dialog.ShowDialog() <> DialogResult.OK Then
                        result.Add(Nothing, "0")
                        result.Add(New ApError(20000, "20000"), "1")
                        Return result
                    End If
                    For Each layer As ApLayer In requested
                        layer.Name = dialog.ChosenName(layer)
                    Next
                End Using
                Resolve(requested, configNodeName, mapName)
                For Each layer As ApLayer In requested
                    pXMLMgr.SaveLayerChoice(layer, mapName)
                Next
                pXMLMgr.Save()
                result.Add(requested, "0")
                result.Add(Nothing, "1")
            Catch ex As ApplicationException
                result.Add(Nothing, "0")
                result.Add(New ApError(20001, ex.Message), "1")
            End Try
            Return result
        End Function

        ''' <summary>Takes kind, shape and names from the configuration: the map's choice, else the template.</summary>
        Friend Sub ApplyConfiguration(ByVal requested As ApLayers, ByVal configNodeName As String, ByVal mapName As String)
            Dim root = ConfigRoot(configNodeName)
            If root Is Nothing Then Return
            For Each layer As ApLayer In requested
                Dim template = FindTagged(root.SelectSingleNode("TemplateView/ApLayers"), layer.TagName)
                Dim chosen = FindTagged(pXMLMgr.MapView(mapName).SelectSingleNode("ApLayers"), layer.TagName)
                If template IsNot Nothing Then
                    Dim t = ReadLayer(template, "TagName")
                    layer.LayerType = t.LayerType
                    If t.ShapeType <> esriGeometryType.esriGeometryAny Then layer.ShapeType = t.ShapeType
                    If layer.Alias = "" Then layer.Alias = t.Alias
                    If layer.Name = "" Then layer.Name = t.Name
                    If t.Creation = ApLayerCreation.apLayerCreate Then layer.Creation = t.Creation
                    For Each tag In t.Tags
                        If layer.GetTagValue(tag.Key) = "" Then layer.SetTagValue(tag.Key, tag.Value)
                    Next
                    For Each tf As ApField In t.Fields
                        Dim f = layer.Fields.GetApFieldByTagName(tf.TagName)
                        If f Is Nothing Then
                            ' A field the template defines and the request does not ask for is found if present, never made.
                            tf.MustExist = ApFieldMustExist.apFieldNoCheck
                            layer.Fields.Add(tf)
                        ElseIf f.Name.Equals(f.TagName, StringComparison.OrdinalIgnoreCase) AndAlso tf.Name <> "" Then
                            f.Name = tf.Name
                        End If
                        If f IsNot Nothing AndAlso f.DomainName = "" Then f.DomainName = tf.DomainName
                        ' A field the template defines is made with the template's type.
                        If f IsNot Nothing Then f.FieldType = tf.FieldType
                    Next
                End If
                If chosen IsNot Nothing Then
                    Dim c = ReadLayer(chosen, "TagName")
                    If c.Name <> "" Then layer.Name = c.Name
                    For Each cf As ApField In c.Fields
                        Dim f = layer.Fields.GetApFieldByTagName(cf.TagName)
                        If f IsNot Nothing AndAlso cf.Name <> "" Then f.Name = cf.Name
                    Next
                End If
                If layer.Name = "" Then layer.Name = layer.TagName
            Next
        End Sub

        Friend Shared Function FindTagged(ByVal parent As XmlNode, ByVal tag As String) As XmlElement
            If parent Is Nothing Then Return Nothing
            For Each e As XmlElement In parent.SelectNodes("ApLayer")
                If e.GetAttribute("TagName").Equals(tag, StringComparison.OrdinalIgnoreCase) Then Return e
            Next
            Return Nothing
        End Function

        ''' <summary>Whether a map layer is of the kind a request asks for.</summary>
        Friend Shared Function Fits(ByVal layer As ILayer, ByVal request As ApLayer) As Boolean
            Select Case request.LayerType
                Case ApLayerType.apRasterLayer : Return TypeOf layer Is IRasterLayer
                Case ApLayerType.apTableLayer : Return False
                Case Else
                    Dim fl = TryCast(layer, IFeatureLayer)
                    If fl Is Nothing OrElse fl.FeatureClass Is Nothing Then Return False
                    Return request.ShapeType = esriGeometryType.esriGeometryAny OrElse fl.FeatureClass.ShapeType = request.ShapeType OrElse
                        (request.ShapeType = esriGeometryType.esriGeometryLine AndAlso fl.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline)
            End Select
        End Function

        Private Function FindInMap(ByVal request As ApLayer) As Object
            If pMap Is Nothing Then Return Nothing
            If request.LayerType = ApLayerType.apTableLayer Then
                Dim tables = CType(pMap, IStandaloneTableCollection)
                For i As Integer = 0 To tables.StandaloneTableCount - 1
                    If tables.StandaloneTable(i).Name.Equals(request.Name, StringComparison.OrdinalIgnoreCase) Then Return tables.StandaloneTable(i)
                Next
                Return Nothing
            End If
            For i As Integer = 0 To pMap.LayerCount - 1
                Dim l = pMap.Layer(i)
                If l.Name.Equals(request.Name, StringComparison.OrdinalIgnoreCase) AndAlso Fits(l, request) Then Return l
            Next
            Return Nothing
        End Function

        ''' <summary>Fills each request with its layer, location and field indexes, creating outputs.</summary>
        Private Sub Resolve(ByVal requested As ApLayers, ByVal configNodeName As String, ByVal mapName As String)
            For Each request As ApLayer In requested
                If request.Name = "" OrElse request.Name.Equals("Null", StringComparison.OrdinalIgnoreCase) Then
                    If request.AllowNull Then
                        request.pLayer = Nothing
                        Continue For
                    End If
                    Throw New ApplicationException("No layer is assigned to " & request.TagName & ".")
                End If
                Dim found = FindInMap(request)
                If TypeOf found Is IStandaloneTable Then
                    request.pTable = CType(found, IStandaloneTable).Table
                ElseIf found IsNot Nothing Then
                    request.pLayer = CType(found, ILayer)
                ElseIf request.LayerType = ApLayerType.apRasterLayer Then
                    request.TargetLocation = GetRasterLocation(configNodeName, mapName)
                    Continue For
                ElseIf request.ForInput Then
                    Throw New ApplicationException("The layer " & request.Name & " for " & request.TagName & " is not in the map.")
                Else
                    Dim location = If(request.TargetLocation <> "", request.TargetLocation, GetVectorLocation(configNodeName, mapName))
                    If location = "" Then Throw New ApplicationException("No vector location is set for the map " & mapName & ".")
                    request.pLayer = CreateOutput(request, location)
                    If pMap IsNot Nothing Then pMap.AddLayer(request.pLayer)
                End If
                Dim dataset = TryCast(If(request.pTable, CObj(request.pLayer)), IDataset)
                If dataset IsNot Nothing AndAlso dataset.Workspace IsNot Nothing Then request.TargetLocation = dataset.Workspace.PathName
                Dim table = If(request.pTable, If(TypeOf request.pLayer Is IFeatureLayer, CType(CType(request.pLayer, IFeatureLayer).FeatureClass, ITable), Nothing))
                If table IsNot Nothing Then CheckFields(request, table)
            Next
        End Sub

        ''' <summary>Finds each requested field; a missing required one fails, a missing output is added.</summary>
        Private Sub CheckFields(ByVal request As ApLayer, ByVal table As ITable)
            Dim missing As New List(Of String)
            For Each f As ApField In request.Fields
                f.index = table.FindField(f.Name)
                If f.index >= 0 Then Continue For
                Select Case f.MustExist
                    Case ApFieldMustExist.apFieldMustExist, ApFieldMustExist.apFieldMustExistUseName
                        missing.Add(f.Name)
                    Case ApFieldMustExist.apFieldCreateIfMissing
                        ' A field the template defines is made with the template's type.
                        Dim template = If(pXMLMgr.Config Is Nothing, Nothing, FindTagged(pXMLMgr.Config.SelectSingleNode("TemplateView/ApLayers"), request.TagName))
                        Dim tf = If(template Is Nothing, Nothing, ReadLayer(template, "TagName").Fields.GetApFieldByTagName(f.TagName))
                        table.AddField(New Field() With {.Name = f.Name, .Type = If(tf Is Nothing, f.FieldType, tf.FieldType), .Length = If(f.FieldWidth > 0, f.FieldWidth, 50), .AliasName = f.Alias, .Domain = DomainOf(CType(table, IDataset).Workspace, f)})
                        f.index = table.FindField(f.Name)
                End Select
            Next
            If missing.Count > 0 Then
                Throw New ApplicationException("The layer " & request.Name & " (" & request.TagName & ") is missing the required field(s): " & String.Join(", ", missing) & ".")
            End If
        End Sub

        ''' <summary>
        ''' Fills a request from a tool's value: a layer of the map by that name, else the dataset at
        ''' the path (an output that does not exist yet is created; a raster output keeps its path).
        ''' </summary>
        Friend Sub FillFromValue(ByVal request As ApLayer, ByVal text As String, ByVal isOutput As Boolean)
            Dim found As ILayer = Nothing
            If pMap IsNot Nothing Then
                For i As Integer = 0 To pMap.LayerCount - 1
                    If pMap.Layer(i).Name.Equals(text, StringComparison.OrdinalIgnoreCase) Then found = pMap.Layer(i)
                Next
            End If
            Dim folder As String = ""
            Dim name = ApGisUtility.ApConfigBasic.getFileName(text, folder)
            folder = folder.TrimEnd("\"c, "/"c)
            Dim mapTable = New ESRI.ArcGIS.Geoprocessing.GPUtilities().FindMapTable(text)
            If found IsNot Nothing Then
                request.pLayer = found
                request.Name = found.Name
            ElseIf mapTable IsNot Nothing Then
                request.pTable = mapTable.Table
                request.Name = mapTable.Name
            ElseIf request.LayerType = ApLayerType.apRasterLayer Then
                request.Name = name
                request.TargetLocation = folder
                If Not isOutput Then
                    Dim raster As New RasterLayer()
                    raster.CreateFromFilePath(text)
                    request.pLayer = raster
                End If
                Return
            Else
                request.Name = IO.Path.GetFileNameWithoutExtension(name)
                Dim ws = CType(WorkspaceFactoryBase.OpenPath(folder), ESRI.ArcGIS.Geodatabase.Workspace)
                Dim data = ws.OpenTableOrClass(request.Name)
                If data Is Nothing Then
                    If Not isOutput Then Throw New ApplicationException("The dataset " & text & " does not exist.")
                    request.pLayer = CreateOutput(request, folder)
                ElseIf TypeOf data Is IFeatureClass Then
                    request.pLayer = New FeatureLayer() With {.FeatureClass = CType(data, IFeatureClass)}
                Else
                    request.pTable = data
                End If
            End If
            Dim dataset = TryCast(If(request.pTable, CObj(request.pLayer)), IDataset)
            If dataset IsNot Nothing AndAlso dataset.Workspace IsNot Nothing Then request.TargetLocation = dataset.Workspace.PathName
            Dim table = If(request.pTable, If(TypeOf request.pLayer Is IFeatureLayer, CType(CType(request.pLayer, IFeatureLayer).FeatureClass, ITable), Nothing))
            If table IsNot Nothing Then CheckFields(request, table)
        End Sub

        ''' <summary>
        ''' The domain the configuration names for a field, as the workspace holds it; one the workspace
        ''' lacks is first added to it from the configuration's schema workspace. Nothing when it names none
        ''' or neither holds it.
        ''' </summary>
        Private Function DomainOf(ByVal workspace As IWorkspace, ByVal f As ApField) As IDomain
            If f.DomainName = "" Then Return Nothing
            Dim domains = CType(workspace, IWorkspaceDomains)
            If domains.DomainByName(f.DomainName) Is Nothing Then
                Dim schema = TryCast(GetSchemaWorkspace(""), IWorkspaceDomains)
                Dim fromSchema = If(schema Is Nothing, Nothing, schema.DomainByName(f.DomainName))
                If fromSchema IsNot Nothing Then domains.AddDomain(fromSchema)
            End If
            Return domains.DomainByName(f.DomainName)
        End Function

        ''' <summary>Makes a new feature class for an output request in a folder or geodatabase.</summary>
        Private Function CreateOutput(ByVal request As ApLayer, ByVal location As String) As ILayer
            Dim ws = CType(WorkspaceFactoryBase.OpenPath(location), IFeatureWorkspace)
            ' One made by an earlier run is taken as it is.
            Dim existing = TryCast(CType(ws, ESRI.ArcGIS.Geodatabase.Workspace).OpenTableOrClass(request.Name), IFeatureClass)
            If existing IsNot Nothing Then Return New FeatureLayer() With {.FeatureClass = existing, .Name = request.Name}
            Dim fields As New Fields()
            Dim shapeType = If(request.ShapeType = esriGeometryType.esriGeometryAny OrElse request.ShapeType = esriGeometryType.esriGeometryLine, If(request.ShapeType = esriGeometryType.esriGeometryLine, esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPolygon), request.ShapeType)
            fields.AddField(New Field() With {.Name = "Shape", .Type = esriFieldType.esriFieldTypeGeometry,
                .GeometryDef = New GeometryDef() With {.GeometryType = shapeType, .SpatialReference = If(pMap Is Nothing, Nothing, pMap.SpatialReference), .HasZ = request.hasZ = ApHas.apHasTrue}})
            For Each f As ApField In request.Fields
                fields.AddField(New Field() With {.Name = f.Name, .Type = f.FieldType, .Length = If(f.FieldWidth > 0, f.FieldWidth, 50), .AliasName = f.Alias, .Domain = DomainOf(CType(ws, IWorkspace), f)})
            Next
            Dim fc = ws.CreateFeatureClass(request.Name, fields, Nothing, Nothing, esriFeatureType.esriFTSimple, "Shape", "")
            Return New FeatureLayer() With {.FeatureClass = fc, .Name = request.Name}
        End Function
    End Class

    Public Class ApProgWorkMgrClass
        Inherits ApProgWorkMgr
    End Class

    ''' <summary>The layer-assignment dialog: one row per requested layer.</summary>
    Public Class LayerAssignmentDialog
        Inherits Form

        Private ReadOnly m_boxes As New Dictionary(Of ApLayer, ComboBox)

        Public Sub New(ByVal title As String, ByVal requested As ApLayers, ByVal map As IMap)
            Text = title
            StartPosition = FormStartPosition.CenterScreen
            AutoSize = True
            AutoSizeMode = AutoSizeMode.GrowAndShrink
            Padding = New Padding(12)
            Dim grid As New TableLayoutPanel() With {.ColumnCount = 2, .AutoSize = True, .Dock = DockStyle.Fill}
            For Each request As ApLayer In requested
                grid.Controls.Add(New Label() With {.Text = If(request.Alias <> "", request.Alias, request.TagName), .AutoSize = True, .Anchor = AnchorStyles.Left})
                Dim box As New ComboBox() With {.Width = 240, .Name = request.TagName}
                If map IsNot Nothing Then
                    For i As Integer = 0 To map.LayerCount - 1
                        If ApProgWorkMgr.Fits(map.Layer(i), request) Then box.Items.Add(map.Layer(i).Name)
                    Next
                End If
                If request.AllowNull Then box.Items.Add("Null")
                ' An input that may be left out and is not in the map is preselected as left out.
                box.Text = If(request.ForInput AndAlso request.AllowNull AndAlso Not box.Items.Contains(request.Name), "Null", request.Name)
                grid.Controls.Add(box)
                m_boxes(request) = box
            Next
            Dim ok As New Button() With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            grid.Controls.Add(ok)
            grid.Controls.Add(cancel)
            Controls.Add(grid)
            AcceptButton = ok
            CancelButton = cancel
        End Sub

        ''' <summary>The layer name chosen or typed for a request.</summary>
        Public Function ChosenName(ByVal request As ApLayer) As String
            Return m_boxes(request).Text.Trim()
        End Function
    End Class

End Namespace
