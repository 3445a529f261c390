' Reads and writes the ApLayer entries of an XML configuration held by an ApProgWorkMgr, and
' builds geoprocessing parameters for the tools that use them. A layer is found by its TagName,
' first under MapViews/<map element name> and then under TemplateView. The Update methods resolve
' a data path and name from a geoprocessing value or from plain strings and write them as
' attributes. They write to the given manager's document and, when the ArcMap extension is found
' through ApProgMgrInMap, to that manager's document too. GetApLayerNode copies template entries
' into the map's section when they are missing, so callers can write to a node that may not exist
' yet.
Imports System.Data.OleDb

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry

Imports MSXML2
Imports ApFramework9
Imports ESRI.ArcGIS.Editor

Namespace HECGeoHMS9
Partial Public Class ApConfigGP
    Inherits ApConfig

    ''' <summary>
    ''' Wraps defaultSR in a GPSpatialReference value and returns an editable parameter of spatial
    ''' reference type carrying the given name, display name, direction and parameter type; any
    ''' exception gives Nothing instead of a parameter.
    ''' </summary>
    Public Shared Function GetGPParameterSpatialReference(ByVal defaultSR As ISpatialReference, ByVal paramName As String, ByVal displayName As String, ByVal direction As esriGPParameterDirection, ByVal paramType As esriGPParameterType) As IGPParameterEdit
        Try
            Dim gpspatialref As IGPSpatialReference = New GPSpatialReference()
            gpspatialref.SpatialReference = defaultSR
            Dim gpparamedit As IGPParameterEdit = New GPParameter()
            With gpparamedit
                .Name = paramName
                .DisplayName = displayName
                .DataType = New GPSpatialReferenceType()
                .Value = CType(gpspatialref, IGPValue)
                .Direction = direction
                .ParameterType = paramType
            End With
            Return gpparamedit
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Property MapElementName() As String
        Get
            ' esriFramework.AppRef gives the running ArcGIS application, and each read of this
            ' property asks for it again.
            Dim applicationType As Type = System.Type.GetTypeFromProgID("esriFramework.AppRef")
            Dim application As IApplication = CType(System.Activator.CreateInstance(applicationType), IApplication)
            ' Only inside ArcMap are the shared application, document and focus map refreshed and
            ' the name recomputed from the focus map. Elsewhere the last stored value, from an
            ' earlier read or the setter, is returned unchanged.
            If TypeOf application Is IMxApplication Then
                m_App = application
                m_doc = CType(application.Document, IMxDocument)
                m_map = m_doc.FocusMap
                m_mapElementName = apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, m_map)
            End If
            Return m_mapElementName
        End Get
        Set(ByVal value As String)
            m_mapElementName = value
        End Set
    End Property

    Public Shared Property AhdFileName() As String
        Get
            Return m_ahdFileName
        End Get
        Set(ByVal value As String)
            m_ahdFileName = value
        End Set
    End Property

    Public Shared Property SaveMxdWarning() As Boolean
        Get
            Return m_saveMXDWarning
        End Get
        Set(ByVal value As Boolean)
            m_saveMXDWarning = value
        End Set
    End Property

    Public Shared Property AhGPToolsActive() As Boolean
        Get
            Return m_ahGPToolsActive
        End Get
        Set(ByVal value As Boolean)
            m_ahGPToolsActive = value
        End Set
    End Property

    Public Shared Property ApProgMgrInMap() As ApFramework9.ApProgWorkMgr
        Get
            ' The extension is looked up once and cached. Outside ArcMap the field stays Nothing,
            ' so the lookup is repeated on the next read.
            If m_apProgMgr Is Nothing Then
                Dim applicationType As Type = System.Type.GetTypeFromProgID("esriFramework.AppRef")
                Dim application As IApplication = CType(System.Activator.CreateInstance(applicationType), IApplication)
                Dim extUid As New UID
                extUid.Value = K_ApFramework9PROGID
                If TypeOf application Is IMxApplication Then
                    ' The ApFramework9 extension is found by the CLSID in K_ApFramework9PROGID and
                    ' cast to its manager type; the Update methods test this for Nothing before
                    ' writing the map copy.
                    m_apProgMgr = CType(application.FindExtensionByCLSID(extUid), ApProgWorkMgr)
                End If
            End If
            Return m_apProgMgr
        End Get
        Set(ByVal value As ApProgWorkMgr)

        End Set
    End Property

    ''' <summary>
    ''' Returns the configured ApLayer for tagName and, when bUseDefaultTarget is True, sets the
    ''' ByRef targetLocation from the layer or from the manager's default vector or raster location.
    ''' With bUseDefaultTarget False, targetLocation keeps the caller's value. Any exception ends
    ''' the function with Nothing.
    ''' </summary>
    Public Shared Function GetApLayer(ByRef apProgMgr As ApProgWorkMgr, ByVal configNodeName As String, ByVal mapElementName As String, _
                                            ByVal tagName As String, ByRef targetLocation As String, Optional ByVal bUseDefaultTarget As Boolean = True) _
                                            As ApFramework9.ApLayer
        Dim layerNode As IXMLDOMNode
        Try
            ' An empty map element name skips the per-map section and reads the template entry
            ' directly.
            If mapElementName = "" Then
                Dim xmlPath As String
                xmlPath = "//" & configNodeName & "/TemplateView/ApLayers/ApLayer[@TagName='" & tagName & "']"
                layerNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode(xmlPath)
            Else
                Dim xmlPath As String
                xmlPath = "//" & configNodeName & "/MapViews/" & mapElementName & "/ApLayers/ApLayer[@TagName='" & tagName & "']"
                layerNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode(xmlPath)
                ' A map with no entry of its own for this tag falls back to the TemplateView
                ' definition.
                If layerNode Is Nothing Then
                    xmlPath = "//" & configNodeName & "/TemplateView/ApLayers/ApLayer[@TagName='" & tagName & "']"
                    layerNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode(xmlPath)
                End If
            End If

            Dim pAPLayer As ApFramework9.ApLayer = apProgMgr.GetApLayer(layerNode, "TagName")
            If bUseDefaultTarget Then
                ' An empty TargetLocation means the layer has no location of its own, so one is
                ' derived from its layer type.
                If pAPLayer.TargetLocation = "" Then
                    If pAPLayer.LayerType = ApLayerType.apFeatureLayer Then
                        targetLocation = apProgMgr.GetVectorLocation(configNodeName, mapElementName)
                    End If

                    If pAPLayer.LayerType = ApLayerType.apRasterLayer Then
                        targetLocation = apProgMgr.GetRasterLocation(configNodeName, mapElementName)
                    End If

                    If pAPLayer.LayerType = ApLayerType.apTableLayer Then
                        targetLocation = apProgMgr.GetVectorLocation(configNodeName, mapElementName)
                        ' The last path segment is cut off, leaving its parent with the trailing
                        ' separator. For example "C:\p\Vec\Layers" splits into four parts and the
                        ' last one, "Layers", has 6 characters, which leaves "C:\p\Vec\". A path
                        ' with no "\" is split on "/" instead, and a path with no separator at all
                        ' leaves "".
                        Dim parts As String() = targetLocation.Split("\"c)
                        If parts.Length = 1 Then parts = targetLocation.Split("/"c)
                        targetLocation = targetLocation.Substring(0, targetLocation.Length - parts(parts.Length - 1).Length)
                    End If
                Else
                    ' The two values are joined with no separator added, e.g. "C:\p\" and "Layers"
                    ' give "C:\p\Layers".
                    targetLocation = pAPLayer.TargetLocation & pAPLayer.TargetDatasets
                End If
            End If
            Return pAPLayer
        Catch ex As Exception
        Finally
            ' The node reference is released whether the lookup succeeded or threw.
            layerNode = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as GetApLayer, but feature and raster targets and configured locations are made
    ''' to end in "\" plus the map element name. Table targets are still cut back to their parent
    ''' folder. Any exception returns Nothing.
    ''' </summary>
    Public Shared Function GetApLayer2(ByRef apProgMgr As ApProgWorkMgr, ByVal configNodeName As String, ByVal mapElementName As String, _
                                            ByVal tagName As String, ByRef targetLocation As String, Optional ByVal bUseDefaultTarget As Boolean = True) _
                                            As ApFramework9.ApLayer
        Try
            Dim layerNode As IXMLDOMNode
            If mapElementName = "" Then
                Dim xmlPath As String
                xmlPath = "//" & configNodeName & "/TemplateView/ApLayers/ApLayer[@TagName='" & tagName & "']"
                layerNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode(xmlPath)
            Else
                Dim xmlPath As String
                xmlPath = "//" & configNodeName & "/MapViews/" & mapElementName & "/ApLayers/ApLayer[@TagName='" & tagName & "']"
                layerNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode(xmlPath)
                If layerNode Is Nothing Then
                    xmlPath = "//" & configNodeName & "/TemplateView/ApLayers/ApLayer[@TagName='" & tagName & "']"
                    layerNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode(xmlPath)
                End If
            End If

            Dim pAPLayer As ApFramework9.ApLayer = apProgMgr.GetApLayer(layerNode, "TagName")
            If bUseDefaultTarget Then
                If pAPLayer.TargetLocation = "" Then
                    If pAPLayer.LayerType = ApLayerType.apFeatureLayer Then
                        targetLocation = apProgMgr.GetVectorLocation(configNodeName, mapElementName)
                        ' For example, a vector location "C:\p\Layers" and map "Map1" give
                        ' "C:\p\Layers\Map1", while "C:\p\Map1" is kept. With an empty map name,
                        ' "C:\p" becomes "C:\p\".
                        If Not targetLocation.EndsWith("\" & mapElementName) Then
                            targetLocation = targetLocation & "\" & mapElementName
                        End If
                    End If
                    If pAPLayer.LayerType = ApLayerType.apRasterLayer Then
                        targetLocation = apProgMgr.GetRasterLocation(configNodeName, mapElementName)
                        If Not targetLocation.EndsWith("\" & mapElementName) Then
                            targetLocation = targetLocation & "\" & mapElementName
                        End If
                    End If
                    If pAPLayer.LayerType = ApLayerType.apTableLayer Then
                        targetLocation = apProgMgr.GetVectorLocation(configNodeName, mapElementName)
                        Dim parts As String() = targetLocation.Split("\"c)
                        If parts.Length = 1 Then parts = targetLocation.Split("/"c)
                        targetLocation = targetLocation.Substring(0, targetLocation.Length - parts(parts.Length - 1).Length)
                    End If
                Else
                    ' When the configured location already ends with "\" plus the map element
                    ' name, the configured location is used as it is.
                    If Not pAPLayer.TargetLocation.EndsWith("\" & mapElementName) Then
                        targetLocation = pAPLayer.TargetLocation & "\" & mapElementName
                    Else
                        targetLocation = pAPLayer.TargetLocation
                    End If
                End If
            End If
            Return pAPLayer
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns the ApLayer node for tagName in the map's own section and creates it when missing,
    ''' so later attribute writes always go to the per-map copy rather than the template. With an
    ''' empty map name it only reads the template entry and creates nothing.
    ''' </summary>
    Public Shared Function GetApLayerNode(ByRef apProgMgr As ApProgWorkMgr, ByVal configNodeName As String, ByVal mapElementName As String, _
                                              ByVal tagName As String) As IXMLDOMNode
        Try
            Dim layerNode As IXMLDOMNode
            Dim mapViews As IXMLDOMNode
            Dim mapView As IXMLDOMNode
            Dim APLayers As IXMLDOMNode
            Dim XMLPath As String
            If mapElementName = "" Then
                XMLPath = "//" & configNodeName & "/TemplateView/ApLayers/ApLayer[@TagName='" & tagName & "']"
                layerNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode(XMLPath)
            Else
                XMLPath = "//" & configNodeName & "/MapViews/" & mapElementName & "/ApLayers/ApLayer[@TagName='" & tagName & "']"
                layerNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode(XMLPath)
                If layerNode Is Nothing Then
                    ' No per-map entry was found, so the method checks whether the map already has
                    ' an ApLayers section to add the one entry to.
                    XMLPath = "//" & configNodeName & "/MapViews/" & mapElementName & "/ApLayers"
                    APLayers = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode(XMLPath)

                    ' With no ApLayers section, the MapViews node and the map's node are created
                    ' as needed under the config node before the whole template list is copied in.
                    If APLayers Is Nothing Then
                        mapViews = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & configNodeName & "/MapViews")

                        If mapViews Is Nothing Then
                            Dim template As IXMLDOMNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & configNodeName)
                            mapViews = CreateAndInsertNode(template, "MapViews")
                            mapView = CreateAndInsertNode(mapViews, mapElementName)
                        Else
                            mapView = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & configNodeName & "/MapViews/" & mapElementName)
                            If mapView Is Nothing Then
                                mapView = CreateAndInsertNode(mapViews, mapElementName)
                            End If
                        End If

                        Dim APLayersTemplate As IXMLDOMNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & configNodeName & "/TemplateView/ApLayers")
                        ' mapView is looked up again by its path, so the copy goes under the node
                        ' that the query two lines later searches.
                        mapView = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & configNodeName & "/MapViews/" & mapElementName)
                        ' The whole TemplateView ApLayers element, with every template layer, is
                        ' copied under the map node, and the requested entry is then read back
                        ' from that copy.
                        APLayers = apProgMgr.pXMLMgr.InsertNodeUnder(mapView, APLayersTemplate, True)

                        layerNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & configNodeName & "/MapViews/" & mapElementName & "/ApLayers/ApLayer[@TagName='" & tagName & "']")
                    Else
                        ' The map already has an ApLayers section without this tag, so only the
                        ' matching template ApLayer is copied into it.
                        Dim aPLayerTemplate As IXMLDOMNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & configNodeName & "/TemplateView/ApLayers/ApLayer[@TagName='" & tagName & "']")
                        layerNode = apProgMgr.pXMLMgr.InsertNodeUnder(APLayers, aPLayerTemplate, True)
                    End If
                End If
            End If
            Return layerNode
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Resolves the dataset behind a feature or raster geoprocessing value and writes its name, its
    ''' alias (set to the same name), its location and TargetDatasets into the map's ApLayer node.
    ''' The same values are also written to the node in the in-map manager's document. A Nothing or
    ''' empty value exits early and returns Nothing without touching the XML, as does any exception.
    ''' </summary>
    Public Shared Function UpdateApLayerNode(ByVal gpValue As IGPValue, ByRef apProgMgr As ApProgWorkMgr, ByVal configNodeName As String, ByVal mapElementName As String, _
                                             ByVal tagName As String) As IXMLDOMNode
        Try
            Dim gpUtils As GPUtilities = New GPUtilities

            If gpValue Is Nothing Then Exit Function
            If gpValue.IsEmpty Then Exit Function
            Dim layerName As String
            Dim dataset As IDataset
            Dim dataPath As String
            Dim targetDatasets As String
            If TypeOf gpValue Is IGPFeatureLayer Or TypeOf gpValue Is IDEFeatureClass Then
                Dim featrueClass As IFeatureClass
                Dim filter As IQueryFilter
                ' The feature class is taken from the decoded layer rather than from the value's
                ' text, so the path reflects the actual workspace.
                gpUtils.DecodeFeatureLayer(gpValue, featrueClass, filter)
                If Not featrueClass Is Nothing Then
                    dataset = featrueClass
                    Dim featureDataset As IFeatureDataset = featrueClass.FeatureDataset

                    If featureDataset Is Nothing Then
                        dataPath = dataset.Workspace.PathName
                        layerName = dataset.Name
                    Else
                        ' A feature class inside a feature dataset gets the dataset name appended
                        ' to the workspace path, e.g. "C:\d.gdb" and "Hydro" give
                        ' "C:\d.gdb\Hydro".
                        dataPath = dataset.Workspace.PathName & "\" & featureDataset.Name
                        layerName = dataset.Name
                    End If
                End If
            End If

            If TypeOf gpValue Is IGPRasterLayer Or TypeOf gpValue Is IDERasterDataset Then
                dataset = gpUtils.OpenDataset(gpValue)
                If dataset Is Nothing Then
                    ' When the raster cannot be opened from the value itself, its text is tried as
                    ' a location.
                    dataset = gpUtils.OpenDatasetFromLocation(gpValue.GetAsText)
                End If
                If Not dataset Is Nothing Then
                    dataPath = dataset.Workspace.PathName
                    layerName = dataset.Name
                End If
            End If

            Dim apLayerNode As IXMLDOMNode = GetApLayerNode(apProgMgr, configNodeName, mapElementName, tagName)
            UpdateAttribute(apLayerNode, ApConfigGP.K_NAME, layerName)
            UpdateAttribute(apLayerNode, ApConfigGP.K_ALIAS, layerName)
            UpdateAttribute(apLayerNode, ApConfigGP.K_TARGETLOCATION, dataPath)
            UpdateAttribute(apLayerNode, ApConfigGP.K_TARGETDATASETS, targetDatasets)

            ' The in-map manager keeps its own XML document, so the same node is found or created
            ' there and updated as well.
            If ApProgMgrInMap IsNot Nothing Then
                Dim mapLayerNode As IXMLDOMNode = GetApLayerNode(ApProgMgrInMap, configNodeName, mapElementName, tagName)
                UpdateAttribute(mapLayerNode, ApConfigGP.K_NAME, layerName)
                UpdateAttribute(mapLayerNode, ApConfigGP.K_ALIAS, layerName)
                UpdateAttribute(mapLayerNode, ApConfigGP.K_TARGETLOCATION, dataPath)
                UpdateAttribute(mapLayerNode, ApConfigGP.K_TARGETDATASETS, targetDatasets)
            End If

            Return apLayerNode
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Copies the four values onto the ApLayer object and saves it through the manager's XML
    ''' manager; any exception returns Nothing instead of the layer.
    ''' </summary>
    Public Shared Function UpdateApLayer(ByRef apProgMgr As ApProgWorkMgr, ByRef apLayer As ApFramework9.ApLayer, ByVal name As String, _
                                         ByVal aliasVal As String, ByVal targetLocation As String, ByVal targetDataset As String) _
                                         As ApFramework9.ApLayer
        Try
            apLayer.Name = name
            apLayer.Alias = aliasVal
            apLayer.TargetLocation = targetLocation
            apLayer.TargetDatasets = targetDataset

            apLayer.Save2XML(apProgMgr.pXMLMgr)
            Return apLayer
        Catch ex As System.Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Writes the given name, alias and location into the ApLayer node for tagName, creating the
    ''' per-map node if needed. Any exception returns Nothing.
    ''' </summary>
    Public Shared Function UpdateApLayerNode(ByRef apProgMgr As ApProgWorkMgr, ByVal configNodeName As String, ByVal mapElementName As String, _
                                             ByVal tagName As String, ByVal name As String, ByVal aliasName As String, _
                                             ByVal datapath As String, ByVal targetDataset As String) As IXMLDOMNode
        Try

            Dim apLayerNode As IXMLDOMNode = GetApLayerNode(apProgMgr, configNodeName, mapElementName, tagName)

            UpdateAttribute(apLayerNode, ApConfigGP.K_NAME, name)
            UpdateAttribute(apLayerNode, ApConfigGP.K_ALIAS, aliasName)
            ' In the given manager's node the location and dataset name are joined into one
            ' TargetLocation and TargetDatasets is emptied. For example "C:\p\Layers" and "Cat"
            ' give TargetLocation "C:\p\Layers\Cat".
            UpdateAttribute(apLayerNode, ApConfigGP.K_TARGETLOCATION, datapath & "\" & targetDataset)
            UpdateAttribute(apLayerNode, ApConfigGP.K_TARGETDATASETS, "")

            If ApProgMgrInMap IsNot Nothing Then
                Dim mapLayerNode As IXMLDOMNode = GetApLayerNode(ApProgMgrInMap, configNodeName, mapElementName, tagName)
                UpdateAttribute(mapLayerNode, ApConfigGP.K_NAME, name)
                UpdateAttribute(mapLayerNode, ApConfigGP.K_ALIAS, aliasName)
                ' The in-map manager's node keeps the two parts apart: TargetLocation
                ' "C:\p\Layers" and TargetDatasets "Cat".
                UpdateAttribute(mapLayerNode, ApConfigGP.K_TARGETLOCATION, datapath)
                UpdateAttribute(mapLayerNode, ApConfigGP.K_TARGETDATASETS, targetDataset)
            End If

            Return apLayerNode
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Updates both the ApLayer object and its XML node with the same values, looking the node up
    ''' by the layer's own TagName. The in-map copy is written only when the extension is found. Any
    ''' exception returns Nothing.
    ''' </summary>
    Public Shared Function UpdateApLayerAndNode(ByRef apProgMgr As ApProgWorkMgr, ByVal configNodeName As String, ByVal mapElementName As String, _
                                             ByVal apLayer As ApFramework9.ApLayer, ByVal name As String, ByVal aliasName As String, _
                                             ByVal datapath As String, ByVal targetDataset As String) As IXMLDOMNode
        Try

            ' The object is saved first through UpdateApLayer with the joined location and empty
            ' TargetDatasets. The node attributes below are then set to the same values, and the
            ' node is created first if the map had none.
            UpdateApLayer(apProgMgr, apLayer, name, aliasName, _
                          datapath & "\" & targetDataset, "")
            Dim apLayerNode As IXMLDOMNode = GetApLayerNode(apProgMgr, configNodeName, mapElementName, apLayer.TagName)
            UpdateAttribute(apLayerNode, ApConfigGP.K_NAME, name)
            UpdateAttribute(apLayerNode, ApConfigGP.K_ALIAS, aliasName)
            UpdateAttribute(apLayerNode, ApConfigGP.K_TARGETLOCATION, datapath & "\" & targetDataset)
            UpdateAttribute(apLayerNode, ApConfigGP.K_TARGETDATASETS, "")

            If ApProgMgrInMap IsNot Nothing Then
                Dim mapLayerNode As IXMLDOMNode = GetApLayerNode(ApProgMgrInMap, configNodeName, mapElementName, apLayer.TagName)
                UpdateAttribute(mapLayerNode, ApConfigGP.K_NAME, name)
                UpdateAttribute(mapLayerNode, ApConfigGP.K_ALIAS, aliasName)
                ' As in UpdateApLayerNode, the in-map copy stores location and dataset separately
                ' rather than joined.
                UpdateAttribute(mapLayerNode, ApConfigGP.K_TARGETLOCATION, datapath)
                UpdateAttribute(mapLayerNode, ApConfigGP.K_TARGETDATASETS, targetDataset)
            End If

            Return apLayerNode
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits an output geoprocessing value into a folder path and a name without opening any data,
    ''' since an output may not exist yet. Returns True on success and False if an exception occurs.
    ''' A value that is neither feature nor raster leaves datapath and name as they were and still
    ''' returns True.
    ''' </summary>
    Public Shared Function GetOutputDataPathAndNameFromGPValue(ByVal gpValue As IGPValue, ByRef datapath As String, ByRef name As String, ByVal targetLocation As String) As Boolean
        Try
            Dim gpUtils As GPUtilities = New GPUtilities
            ' The K_DEFAULTLOCATION marker is mapped to an empty path, so a bare name then gets an
            ' empty datapath.
            If targetLocation = K_DEFAULTLOCATION Then targetLocation = ""
            If TypeOf gpValue Is IGPFeatureLayer Or TypeOf gpValue Is IDEFeatureClass Then
                ' Text with a "\" is treated as a full path and parsed into a data element through
                ' the shared m_gpUtilities; text without one is a bare name placed in
                ' targetLocation.
                If gpValue.GetAsText.Contains("\") Then
                    Dim dataElement As IDataElement = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPFeatureLayerType, "")

                    datapath = dataElement.GetPath
                    name = dataElement.Name
                Else
                    ' For example, text "Catchment" with targetLocation "C:\p\Layers" gives
                    ' datapath "C:\p\Layers" and name "Catchment".
                    datapath = targetLocation
                    name = gpValue.GetAsText
                End If
            End If

            If TypeOf gpValue Is IGPRasterLayer Or TypeOf gpValue Is IDERasterDataset Then
                If gpValue.GetAsText.Contains("\") Then
                    Dim dataElement As IDataElement = m_gpUtilities.CreateDataElement(gpValue.GetAsText, New GPRasterLayerType, "")

                    datapath = dataElement.GetPath
                    name = dataElement.Name
                Else
                    datapath = targetLocation
                    name = gpValue.GetAsText
                End If
            End If
            Return True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Opens the existing dataset behind an input geoprocessing value and returns its workspace
    ''' path and name, following the same resolution as UpdateApLayerNode. Returns True, or False if
    ''' an exception occurs. Values that cannot be opened, or are neither feature nor raster, leave
    ''' datapath and name unchanged.
    ''' </summary>
    Public Shared Function GetInputDataPathAndNameFromGPValue(ByVal gpValue As IGPValue, ByRef datapath As String, ByRef name As String) As Boolean
        Try
            Dim dataset As IDataset
            Dim gpUtils As GPUtilities = New GPUtilities

            If TypeOf gpValue Is IGPFeatureLayer Or TypeOf gpValue Is IDEFeatureClass Then
                Dim featrueClass As IFeatureClass
                Dim filter As IQueryFilter

                gpUtils.DecodeFeatureLayer(gpValue, featrueClass, filter)
                If Not featrueClass Is Nothing Then
                    dataset = featrueClass
                    Dim featureDataset As IFeatureDataset = featrueClass.FeatureDataset

                    If featureDataset Is Nothing Then
                        datapath = dataset.Workspace.PathName
                        name = dataset.Name
                    Else
                        ' A feature class inside a feature dataset gets that dataset's name
                        ' appended, so the path names its container rather than the workspace
                        ' alone.
                        datapath = dataset.Workspace.PathName & "\" & featureDataset.Name
                        name = dataset.Name
                    End If
                End If
            End If

            If TypeOf gpValue Is IGPRasterLayer Or TypeOf gpValue Is IDERasterDataset Then
                dataset = gpUtils.OpenDataset(gpValue)

                If dataset Is Nothing Then
                    ' When the raster cannot be opened from the value itself, its text is opened
                    ' as a location instead.
                    dataset = gpUtils.OpenDatasetFromLocation(gpValue.GetAsText)
                End If
                If Not dataset Is Nothing Then
                    datapath = dataset.Workspace.PathName
                    name = dataset.Name
                End If
            End If
            Return True
        Catch ex As Exception
        End Try
    End Function
End Class
End Namespace
