Namespace HECGeoHMS9
Partial Public Class RiverMerge

    ''' <summary>Clears the cached layers whenever the document's active view changes.</summary>
    Private Sub RerouteEvents()
        mxDoc_ActiveViewChangedEvt = New ESRI.ArcGIS.ArcMapUI.IDocumentEvents_ActiveViewChangedEventHandler(AddressOf MxDoc_ActiveViewChanged)
        AddHandler CType(m_doc, ESRI.ArcGIS.ArcMapUI.IDocumentEvents_Event).ActiveViewChanged, mxDoc_ActiveViewChangedEvt
    End Sub

    ''' <summary>
    ''' Merges the selected reaches of the River layer into one line that keeps the downstream
    ''' reach's HydroID; project points along it that are not at its ends are removed, and reaches
    ''' flowing into it point their NextDownID at it.
    ''' </summary>
    Private Sub mergeRivers(ByVal hmsConfig As HMSConfig, ByVal hmsFunctions As HMSFunctions, ByVal apLayers As ApFramework9.ApLayers)
        Dim riverLayer As ESRI.ArcGIS.Carto.IFeatureLayer = apLayers.GetApLayerByTagName("River").pLayer
        Dim pointLayer As ESRI.ArcGIS.Carto.IFeatureLayer = apLayers.GetApLayerByTagName("ProjectPoint").pLayer
        Dim selection As ESRI.ArcGIS.Geodatabase.ISelectionSet = CType(riverLayer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet
        If selection.Count < 2 Then
            MsgBox("Select at least two connected river segments to merge.", MsgBoxStyle.Information, m_caption)
            Exit Sub
        End If
        Dim htRivers As New Hashtable
        Dim cursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
        selection.Search(Nothing, False, cursor)
        Dim river As ESRI.ArcGIS.Geodatabase.IFeature = cursor.NextRow
        Do While Not river Is Nothing
            htRivers.Add(river.OID, river)
            river = cursor.NextRow
        Loop
        hmsFunctions.mergeRivers(hmsConfig, htRivers, riverLayer.FeatureClass, 0, m_doc.SearchTolerance, pointLayer.FeatureClass, 0)
        CType(riverLayer, ESRI.ArcGIS.Carto.IFeatureSelection).Clear()
        m_activeview.Refresh()
    End Sub

End Class
End Namespace
