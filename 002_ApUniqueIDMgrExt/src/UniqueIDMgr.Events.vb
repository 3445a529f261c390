Imports ESRI.ArcGIS.Editor

Partial Public Class UniqueIDMgr

    ''' <summary>The handler joined to the editor's OnCreateFeature event while the extension runs.</summary>
    Private dCreateFeature As IEditEvents_OnCreateFeatureEventHandler

    Private Sub WireEvents()
        dCreateFeature = New IEditEvents_OnCreateFeatureEventHandler(AddressOf OnCreateFeature)
        AddHandler m_editEvents.OnCreateFeature, dCreateFeature
    End Sub

End Class
