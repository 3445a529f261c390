' Stand-in for the host's ESRI.ArcGIS.Catalog and ESRI.ArcGIS.CartoUI: a layer file read from disk
' (its renderer and labels are plain holders) and the renderer property page name.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Catalog

    Public Interface IGxFile
        Property Path() As String
    End Interface

    Public Interface IGxLayer
        Property Layer() As ESRI.ArcGIS.Carto.ILayer
    End Interface

    ''' <summary>A layer file on disk: its layer is a feature layer named after the file, with default drawing.</summary>
    Public Class GxLayer
        Implements IGxFile, IGxLayer

        Private m_layer As ESRI.ArcGIS.Carto.ILayer

        Public Property Path() As String Implements IGxFile.Path

        Public Property Layer() As ESRI.ArcGIS.Carto.ILayer Implements IGxLayer.Layer
            Get
                If m_layer Is Nothing Then m_layer = New ESRI.ArcGIS.Carto.FeatureLayer() With {.Name = IO.Path.GetFileNameWithoutExtension(Path.Replace("\"c, "/"c))}
                Return m_layer
            End Get
            Set(ByVal value As ESRI.ArcGIS.Carto.ILayer)
                m_layer = value
            End Set
        End Property
    End Class

End Namespace

Namespace ESRI.ArcGIS.CartoUI

    Public Interface IRendererPropertyPage
        ReadOnly Property ClassID() As UID
    End Interface

    ''' <summary>The property page of unique-value renderers, named by its class ID.</summary>
    Public Class UniqueValuePropertyPage
        Implements IRendererPropertyPage

        Public ReadOnly Property ClassID() As UID Implements IRendererPropertyPage.ClassID
            Get
                Return New UID() With {.Value = "esriCartoUI.UniqueValuePropertyPage"}
            End Get
        End Property
    End Class

End Namespace
