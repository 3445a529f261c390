' Collects the string constants that identify GeoHMS geoprocessing tools, their display names,
' tool categories, environment settings and help file, and adds one shared helper for looking up
' layers. GetApLayer reads the program's XML configuration through the supplied ApProgWorkMgr,
' finds an ApLayer entry by its TagName and turns it into an ApLayer object. When asked, it also
' fills the caller's targetLocation with where that layer's data goes. That location comes from
' the layer's own target, or else from the vector or raster location the manager reports for the
' map element.
Imports ESRI.PRIREFEN.HECGeoHMS9
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.CATALOGUI
Imports ESRI.ArcGIS.esriSystemUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry


Namespace HECGeoHMS9
Public Class ApConfigGPHMS
    Inherits ApConfigGP

    Public Const K_ENVNAME_GEOHMSDOCUMENT As String = "geohmsdocument"
    Public Const K_ENVNAME_GEOHMSPROJECTNAME As String = "geohmsprojectname"
    Public Const K_GEOHMSGP_HELPFILENAME As String = "Geo_HMS_toc.chm"

    Public Const LN_CNLOOKUP As String = "CNLookUp"

    ''' <summary>
    ''' Each tool has a compact _NAME value without spaces and a matching _DISPLAYNAME value for
    ''' display, so the two constants of a pair must be changed together.
    ''' </summary>
    Public Const K_GPNEWGEOHMSCONFIG_NAME As String = "CreateGeoHMSConfig"
    Public Const K_GPNEWGEOHMSCONFIG_DISPLAYNAME As String = "Create GeoHMS Configuration"
    Public Const K_GPOPENGEOHMSCONFIG_NAME As String = "OpenGeoHMSConfig"
    Public Const K_GPOPENGEOHMSCONFIG_DISPLAYNAME As String = "Open GeoHMS Configuration"

    ''' <summary>
    ''' Category names group the tools; four are defined here: setup, basin characteristics,
    ''' hydrologic parameters and utility.
    ''' </summary>
    Public Const K_CAT_GEOHMSSETUP As String = "GeoHMS Setup"
    Public Const K_GEOHMS_RIVERLENGTH_NAME As String = "RiverLength"
    Public Const K_GEOHMS_RIVERLENGTH_DISPLAYNAME As String = "River Length"

    Public Const K_CAT_BASINCHARACTERISTICS As String = "Basin Characteristics"
    Public Const K_CAT_HYDROLOGICPARAMETERS As String = "Hydrologic Parameters"
    Public Const K_CAT_GEOHMSUTILITY As String = "Utility"

    Public Const K_GEOHMS_RIVERSLOPE_NAME As String = "RiverSlope"
    Public Const K_GEOHMS_RIVERSLOPE_DISPLAYNAME As String = "River Slope"
    Public Const K_GEOHMS_BASINSLOPE_NAME As String = "BasinSlope"
    Public Const K_GEOHMS_BASINSLOPE_DISPLAYNAME As String = "Basin Slope"
    Public Const K_GEOHMS_LONGESTFLOWPATH_NAME As String = "LongestFlowpath"
    Public Const K_GEOHMS_LONGESTFLOWPATH_DISPLAYNAME As String = "Longest Flowpath"
    Public Const K_GEOHMS_BASINCENTROID_NAME As String = "BasinCentroid"
    Public Const K_GEOHMS_BASINCENTROID_DISPLAYNAME As String = "Basin Centroid"
    Public Const K_GEOHMS_CENTROIDELEVATION_NAME As String = "CentroidElevation"
    Public Const K_GEOHMS_CENTROIDELEVATION_DISPLAYNAME As String = "Centroid Elevation"
    Public Const K_GEOHMS_CENTROIDALLONGESTFLOWPATH_NAME As String = "CentroidalLongestFlowpath"
    Public Const K_GEOHMS_CENTROIDALLONGESTFLOWPATH_DISPLAYNAME As String = "Centroidal Longest Flowpath"

    Public Const K_GEOHMS_SELECTHMSPROCESSES_NAME As String = "SelectHMSProcesses"
    Public Const K_GEOHMS_SELECTHMSPROCESSES_DISPLAYNAME As String = "Select HMS Processes"
    Public Const K_GEOHMS_RIVERAUTONAME_NAME As String = "RiverAutoName"
    Public Const K_GEOHMS_RIVERAUTONAME_DISPLAYNAME As String = "River Auto Name"
    Public Const K_GEOHMS_BASINAUTONAME_NAME As String = "BasinAutoName"
    Public Const K_GEOHMS_BASINAUTONAME_DISPLAYNAME As String = "Basin Auto Name"
    Public Const K_GEOHMS_GRIDCELLPROCESSING_NAME As String = "GridCellProcessing"
    Public Const K_GEOHMS_GRIDCELLPROCESSING_DISPLAYNAME As String = "Grid Cell Processing"
    Public Const K_GEOHMS_GENERATECNGRID_NAME As String = "GenerateCNGrid"
    Public Const K_GEOHMS_GENERATECNGRID_DISPLAYNAME As String = "Generate CN Grid"
    Public Const K_GEOHMS_GAGETHIESSENPOLYGON_NAME As String = "GageThiessenPolygon"
    Public Const K_GEOHMS_GAGETHIESSENPOLYGON_DISPLAYNAME As String = "GageThiessen Polygon"
    Public Const K_GEOHMS_ADDLATITUDELONGITUDE_NAME As String = "AddLatitudeLongitude"
    Public Const K_GEOHMS_ADDLATITUDELONGITUDE_DISPLAYNAME As String = "Add Latitude Longitude"
    Public Const K_GEOHMS_ASCIIGRIDTODSS_NAME As String = "GenerateDSSfromASCIIGrid"
    Public Const K_GEOHMS_ASCIIGRIDTODSS_DISPLAYNAME As String = "Generate DSS from ASCII Grid"
    Public Const K_GEOHMS_GENERATEASCIIGRID_NAME As String = "GenerateASCIIGrid"
    Public Const K_GEOHMS_GENERATEASCIIGRID_DISPLAYNAME As String = "Generate ASCII Grid"
    Public Const K_GEOHMS_SUBBASINPARAMETERS_FROMRASTER_NAME As String = "SubbasinParametersFromRaster"
    Public Const K_GEOHMS_SUBBASINPARAMETERS_FROMRASTER_DISPLAYNAME As String = "Subbasin Parameters From Raster"
    Public Const K_GEOHMS_SUBBASINPARAMETERS_FROMFEATURES_NAME As String = "SubbasinParametersFromFeatures"
    Public Const K_GEOHMS_SUBBASINPARAMETERS_FROMFEATURES_DISPLAYNAME As String = "Subbasin Parameters From Features"
    Public Const K_GEOHMS_FEATURETORASTER_NAME As String = "FeatureToRaster"
    Public Const K_GEOHMS_FEATURETORASTER_DISPLAYNAME As String = "Feature To Raster"


    ''' <summary>
    ''' Passes the hosting application straight to ApConfigGP; no state of its own is set up here.
    ''' </summary>
    Sub New(ByVal app As IApplication)
        MyBase.New(app)
    End Sub


    ''' <summary>
    ''' Returns the configured ApLayer for tagName under configNodeName, and fills targetLocation by
    ''' reference when bUseDefaultTarget is True.
    ''' </summary>
    Public Shared Function GetApLayer(ByRef apProgMgr As ApFramework9.ApProgWorkMgr, ByVal configNodeName As String, ByVal mapElementName As String, ByVal tagName As String, ByRef targetLocation As String, Optional ByVal bUseDefaultTarget As Boolean = True) As ApFramework9.ApLayer
        Dim pLayer As ApFramework9.ApLayer
        ' Any exception inside is caught with no action, and the function then returns Nothing;
        ' targetLocation keeps whatever value it had reached, so callers need to test the result.
        Try
            Dim layerNode As MSXML2.IXMLDOMNode
            ' With no map element name, only the template layer list is searched; otherwise the
            ' map view's own entry is preferred and the template is the fallback.
            If mapElementName = "" Then
                layerNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & configNodeName & "/TemplateView/ApLayers/ApLayer[@TagName='" & tagName & "']")
            Else
                layerNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & configNodeName & "/MapViews/" & mapElementName & "/ApLayers/ApLayer[@TagName='" & tagName & "']")
                If layerNode Is Nothing Then
                    layerNode = apProgMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & configNodeName & "/TemplateView/ApLayers/ApLayer[@TagName='" & tagName & "']")
                End If

            End If
            ' The node found, or Nothing if neither query matched, is handed to the manager, which
            ' builds the layer keyed on its TagName attribute.
            pLayer = apProgMgr.GetApLayer(layerNode, "TagName")
            ' When bUseDefaultTarget is False, or the layer is none of the three handled types,
            ' targetLocation is left as the caller passed it.
            If bUseDefaultTarget Then
                If pLayer.TargetLocation = "" Then
                    If pLayer.LayerType = ApFramework9.ApLayerType.apFeatureLayer Then
                        targetLocation = apProgMgr.GetVectorLocation(configNodeName, mapElementName)
                        ' The map element name becomes the last path level, and the EndsWith test
                        ' keeps it from being doubled: C:\Work\Map1 stays as it is, while C:\Work
                        ' becomes C:\Work\Map1.
                        If Not (targetLocation.EndsWith("\" + mapElementName)) Then targetLocation = targetLocation & "\" & mapElementName
                    End If

                    If pLayer.LayerType = ApFramework9.ApLayerType.apRasterLayer Then
                        ' Raster layers follow the same rule, but start from the raster location
                        ' instead of the vector one.
                        targetLocation = apProgMgr.GetRasterLocation(configNodeName, mapElementName)
                        If Not (targetLocation.EndsWith("\" + mapElementName)) Then targetLocation = targetLocation & "\" & mapElementName
                    End If

                    If pLayer.LayerType = ApFramework9.ApLayerType.apTableLayer Then
                        targetLocation = apProgMgr.GetVectorLocation(configNodeName, mapElementName)
                        ' Tables drop the last path segment instead. For example,
                        ' C:\Work\Proj.gdb\Map1 splits into four parts whose last, Map1, has
                        ' length 4, so the result is C:\Work\Proj.gdb\ with its trailing separator
                        ' kept. Forward slashes are tried only when no backslash is present, and a
                        ' path with neither separator becomes an empty string.
                        Dim path() As String = targetLocation.Split("\")
                        If path.Length = 1 Then
                            path = targetLocation.Split("/")
                        End If
                        targetLocation = targetLocation.Substring(0, targetLocation.Length - path(path.Length - 1).Length)

                    End If
                Else
                    ' An explicit TargetLocation on the layer overrides the manager's locations,
                    ' and the map element name is appended in the same way unless it is already
                    ' the final level.
                    If Not (pLayer.TargetLocation.EndsWith("\" + mapElementName)) Then
                        targetLocation = pLayer.TargetLocation + "\" + mapElementName
                    Else
                        targetLocation = pLayer.TargetLocation
                    End If
                End If
            End If
            Return pLayer
        Catch ex As Exception

        End Try
    End Function

End Class
End Namespace
