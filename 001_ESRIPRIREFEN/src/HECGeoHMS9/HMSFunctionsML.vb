' Copies layer entries between two configurations held in the program's XML settings. The source
' node is found under a named map in FromConfig's map views, or under its template view when no
' map is named. The destination is found the same way in ToConfig, and under a named map each
' missing level is fetched with GetSectionNode from its full path. Each layer in cApLayers is
' matched by TagName, and its source entry is deep-copied into the destination when absent there,
' or replaces the existing entry when bOverwrite is set. The count of copied entries is returned,
' or -1 after an exception is logged.
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

Imports System.Windows.Forms
Imports ESRI.PRIREFEN.HECGeoHMS9.HMSConfig
Imports ESRI.PRIREFEN.HECGeoHMS9.HMSConst
Namespace HECGeoHMS9
Partial Public Class HMSFunctions : Inherits ApFunctions
    ''' <summary>
    ''' Copy section node from ApConfig to another config
    ''' </summary>
    ''' <param name="FromConfig">From config name (active config)</param>
    ''' <param name="ToConfig">To config name</param>
    ''' <param name="cApLayers">Apf layers collection</param>
    ''' <param name="MapNameFrom">Name of map to be copied</param>
    ''' <param name="MapNameTo">Name of map to which content is pasted</param>
    ''' <param name="AttributeName">Attribute name for criteria</param>
    ''' <param name="bOverwrite">Overwrite the existing ApLayer</param>
    ''' <returns>Number of nodes copied</returns>
    Public Shared Function try2CopyApLayersNode(ByVal FromConfig As String, _
                                    ByVal ToConfig As String, _
                                    ByVal cApLayers As ApLayers, _
                                    Optional ByVal MapNameFrom As String = "", _
                                    Optional ByVal MapNameTo As String = "", _
                                    Optional ByVal AttributeName As String = "TagName", _
                                    Optional ByVal bOverwrite As Boolean = False) As Integer
        Dim iTickS As Long = Date.Now.Ticks
        Dim apProgMgr As ApProgWorkMgr = ApConfig.apProgMgr
        Dim iCount As Integer = 0
        Try
            Dim pnode0, pnode1, pnode2 As MSXML2.IXMLDOMNode
            If MapNameFrom <> "" Then
                pnode0 = apProgMgr.GetMapViewsNode(FromConfig)
                pnode1 = apProgMgr.pXMLMgr.GetChildNodeByName(pnode0, MapNameFrom, False)
                ' pnode2 is the source child named by resource string 113; its children named by
                ' resource string 114 carry the TagName attribute matched below.
                pnode2 = apProgMgr.pXMLMgr.GetChildNodeByName(pnode1, apProgMgr.GetResString(113), True)
            Else
                pnode1 = apProgMgr.GetTemplateViewNode(FromConfig)
                pnode2 = apProgMgr.pXMLMgr.GetChildNodeByName(pnode1, apProgMgr.GetResString(113), True)
            End If
            'Second the config to which user tries to paste the new section node
            Dim pnode3, pnode4, pnode5 As MSXML2.IXMLDOMNode
            If MapNameTo <> "" Then
                pnode0 = apProgMgr.GetMapViewsNode(ToConfig)
                ' Each destination level is first looked up as a child. If it is not found,
                ' GetSectionNode is called with the full path built from the root key, ToConfig,
                ' resource string 112, the map name and resource string 113.
                If pnode0 Is Nothing Then
                    pnode0 = apProgMgr.pXMLMgr.GetSectionNode(ApConfig.apProgMgr.GetResString(ApKeyConstants.apkcConfigRootNode) & "/" & _
                                                              ToConfig & "/" & _
                                                              ApConfig.apProgMgr.GetResString(112), Nothing)
                End If
                pnode1 = apProgMgr.pXMLMgr.GetChildNodeByName(pnode0, MapNameTo, False)
                If pnode1 Is Nothing Then
                    pnode1 = apProgMgr.pXMLMgr.GetSectionNode(ApConfig.apProgMgr.GetResString(ApKeyConstants.apkcConfigRootNode) & "/" & _
                                                              ToConfig & "/" & _
                                                              ApConfig.apProgMgr.GetResString(112) & "/" & _
                                                              MapNameTo, Nothing)
                End If
                pnode3 = apProgMgr.pXMLMgr.GetChildNodeByName(pnode1, apProgMgr.GetResString(113), True)
                If pnode3 Is Nothing Then
                    pnode3 = apProgMgr.pXMLMgr.GetSectionNode(ApConfig.apProgMgr.GetResString(ApKeyConstants.apkcConfigRootNode) & "/" & _
                                                              ToConfig & "/" & _
                                                              ApConfig.apProgMgr.GetResString(112) & "/" & _
                                                              MapNameTo & "/" & _
                                                              apProgMgr.GetResString(113), Nothing)
                End If
            Else
                pnode1 = apProgMgr.GetTemplateViewNode(ToConfig)
                pnode3 = apProgMgr.pXMLMgr.GetChildNodeByName(pnode1, apProgMgr.GetResString(113), True)
            End If

            For Each pApLayer As ApLayer In cApLayers
                ' The XPath predicate matches on TagName, and a layer with no entry in the source
                ' leaves the destination unchanged.
                pnode4 = apProgMgr.pXMLMgr.GetChildNodeByName(pnode3, apProgMgr.GetResString(114) & "[@TagName='" & pApLayer.TagName & "']", False)
                If pnode4 Is Nothing Then
                    pnode5 = apProgMgr.pXMLMgr.GetChildNodeByName(pnode2, apProgMgr.GetResString(114) & "[@TagName='" & pApLayer.TagName & "']", False)
                    If pnode5 IsNot Nothing Then
                        ' cloneNode(True) copies the whole subtree. Appending the source node
                        ' itself would move it out of the source config, since a DOM node has only
                        ' one parent.
                        pnode3.appendChild(pnode5.cloneNode(True))
                        iCount = iCount + 1
                    End If
                ElseIf bOverwrite = True Then
                    pnode5 = apProgMgr.pXMLMgr.GetChildNodeByName(pnode2, apProgMgr.GetResString(114) & "[@TagName='" & pApLayer.TagName & "']", False)
                    If pnode5 IsNot Nothing Then
                        ' A replaced entry is removed and its copy appended, so it moves to the
                        ' end of the layers node. For example, take three layers: one missing in
                        ' the destination but found in the source, one already present with
                        ' bOverwrite False, and one absent from both. That call returns 1.
                        pnode3.removeChild(pnode4)
                        pnode3.appendChild(pnode5.cloneNode(True))
                        iCount = iCount + 1
                    End If
                End If
            Next
            Return iCount
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, False, -1, True)
            Return -1
        End Try
    End Function
End Class
End Namespace
