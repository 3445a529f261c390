Namespace HECGeoHMS9
Partial Public Class BasinMerge

    ''' <summary>
    ''' Merges the selected subbasins of the Subbasin layer into one. They must touch one another.
    ''' The merged subbasin keeps the attributes and HydroID of the subbasin whose NextDownID leads
    ''' out of the selection; subbasins that drained into a merged one now drain into it, and the
    ''' river reaches inside it take its HydroID as DrainID. Returns 0 when merged, 1 when nothing
    ''' was merged, 2 on an error.
    ''' </summary>
    Private Function mergeBasins(ByVal hmsConfig As HMSConfig, ByVal hmsFunctions As HMSFunctions, ByVal apLayers As ApFramework9.ApLayers) As Integer
        Dim iResult As Integer = 1
        Dim lFldIndex As Long
        Dim sMsg As String = ""
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
        Try
            Dim subbasinLayer As ESRI.ArcGIS.Carto.IFeatureLayer = apLayers.GetApLayerByTagName("Subbasin").pLayer
            Dim riverLayer As ESRI.ArcGIS.Carto.IFeatureLayer = apLayers.GetApLayerByTagName("River").pLayer
            Dim fcSubbasin As ESRI.ArcGIS.Geodatabase.IFeatureClass = subbasinLayer.FeatureClass
            Dim selection As ESRI.ArcGIS.Geodatabase.ISelectionSet = CType(subbasinLayer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet
            If selection.Count < 2 Then
                MsgBox("Select at least two adjacent subbasins to merge.", MsgBoxStyle.Information, m_caption)
                Return 1
            End If
            Dim basins As New List(Of ESRI.ArcGIS.Geodatabase.IFeature)
            Dim cursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
            selection.Search(Nothing, False, cursor)
            Dim row As ESRI.ArcGIS.Geodatabase.IRow = cursor.NextRow
            Do While Not row Is Nothing
                basins.Add(row)
                row = cursor.NextRow
            Loop

            ' The subbasins reached from the first one through shared boundaries must be all of them.
            Dim linked As New List(Of ESRI.ArcGIS.Geodatabase.IFeature) From {basins(0)}
            Dim i As Integer = 0
            Do While i < linked.Count
                Dim relOp As ESRI.ArcGIS.Geometry.IRelationalOperator = linked(i).ShapeCopy
                For Each basin In basins
                    If Not linked.Contains(basin) AndAlso Not relOp.Disjoint(basin.ShapeCopy) Then linked.Add(basin)
                Next
                i = i + 1
            Loop
            If linked.Count < basins.Count Then
                MsgBox("The selected subbasins are not adjacent.", MsgBoxStyle.Information, m_caption)
                Return 1
            End If

            ' The outlet subbasin is the first whose NextDownID is none of the selected HydroIDs.
            Dim ids As New List(Of Integer)
            For Each basin In basins
                ids.Add(HMSFunctions.getFieldValueInt(basin, "HYDROID", lFldIndex))
            Next
            Dim outlet As ESRI.ArcGIS.Geodatabase.IFeature = basins(0)
            For Each basin In basins
                If Not ids.Contains(HMSFunctions.getFieldValueInt(basin, "NEXTDOWNID", lFldIndex)) Then
                    outlet = basin
                    Exit For
                End If
            Next
            Dim outletID As Integer = HMSFunctions.getFieldValueInt(outlet, "HYDROID", lFldIndex)

            pWorkspace = CType(fcSubbasin, ESRI.ArcGIS.Geodatabase.IDataset).Workspace
            ApConfig.startEditor(pWorkspace, Nothing)
            ' Each merge deletes both inputs and gives a new feature with the first one's attributes.
            Dim merged As ESRI.ArcGIS.Geodatabase.IFeature = outlet
            For Each basin In basins
                If Not basin Is outlet Then merged = hmsFunctions.doMergeFeature(fcSubbasin, merged, basin)
            Next
            ' A feature made in an edit session gets a new HydroID; the merged one keeps the outlet's.
            lFldIndex = merged.Fields.FindField("HYDROID")
            merged.Value(lFldIndex) = outletID
            merged.Store()
            For Each id In ids
                If id <> outletID Then HMSFunctions.updateNextDownID(fcSubbasin, id, outletID, "NEXTDOWNID")
            Next
            HMSConfig.UpdateDrainIDField(riverLayer.FeatureClass, New List(Of ESRI.ArcGIS.Geodatabase.IFeature) From {merged})
            CType(subbasinLayer, ESRI.ArcGIS.Carto.IFeatureSelection).Clear()
            iResult = 0
        Catch ex As Exception
            iResult = hmsErrorHandler(Nothing, iResult, ex)
        Finally
            If Not pWorkspace Is Nothing Then ApConfig.stopEditor(pWorkspace, iResult = 0, sMsg)
            m_activeview.Refresh()
        End Try
        Return iResult
    End Function

    ''' <summary>
    ''' Tells the user of a failure and returns its code, also left in iResult: 1 for a cancel (an
    ''' empty message or "20000", shown to no one), 2 for any other error, whose message is shown.
    ''' The message is the exception's, else the framework error's.
    ''' </summary>
    Private Function hmsErrorHandler(ByVal pApError As ApFramework9.ApError, ByRef iResult As Integer, ByVal ex As Exception) As Integer
        Dim sMsg As String = ""
        If Not ex Is Nothing Then sMsg = ex.Message
        If sMsg = "" AndAlso Not pApError Is Nothing Then sMsg = pApError.Description
        If sMsg = "" OrElse StrComp(sMsg, CStr(20000), CompareMethod.Text) = 0 Then
            iResult = 1
        Else
            MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
            iResult = 2
        End If
        Return iResult
    End Function

End Class
End Namespace
