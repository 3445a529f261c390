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

    ''' <summary>
    ''' A layer file on disk, an XML element Layer (attributes Name, DisplayField) holding a
    ''' SimpleRenderer (attribute Label) with one SimpleMarkerSymbol (Size) or SimpleLineSymbol
    ''' (Width), each with a Color "red,green,blue". Its layer is a feature layer drawn so; without a
    ''' file, one named after the path with default drawing.
    ''' </summary>
    Public Class GxLayer
        Implements IGxFile, IGxLayer

        Private m_layer As ESRI.ArcGIS.Carto.ILayer

        Public Property Path() As String Implements IGxFile.Path

        Public Property Layer() As ESRI.ArcGIS.Carto.ILayer Implements IGxLayer.Layer
            Get
                If m_layer Is Nothing Then m_layer = Read(Path.Replace("\"c, IO.Path.DirectorySeparatorChar))
                Return m_layer
            End Get
            Set(ByVal value As ESRI.ArcGIS.Carto.ILayer)
                m_layer = value
            End Set
        End Property

        Private Shared Function Read(ByVal file As String) As ESRI.ArcGIS.Carto.ILayer
            Dim layer As New ESRI.ArcGIS.Carto.FeatureLayer() With {.Name = IO.Path.GetFileNameWithoutExtension(file)}
            If Not IO.File.Exists(file) Then Return layer
            Dim root = Xml.Linq.XElement.Load(file)
            If root.Attribute("Name") IsNot Nothing Then layer.Name = CStr(root.Attribute("Name"))
            layer.DisplayField = CStr(root.Attribute("DisplayField"))
            Dim renderer = root.Element("SimpleRenderer")
            If renderer Is Nothing Then Return layer
            Dim symbol = renderer.Elements().FirstOrDefault()
            Dim drawn As ESRI.ArcGIS.Display.ISymbol = Nothing
            If symbol IsNot Nothing Then
                Dim rgb = CStr(symbol.Attribute("Color")).Split(","c).Select(Function(v) CInt(v)).ToArray()
                Dim color As New ESRI.ArcGIS.Display.RgbColor() With {.Red = rgb(0), .Green = rgb(1), .Blue = rgb(2)}
                If symbol.Name = "SimpleMarkerSymbol" Then drawn = New ESRI.ArcGIS.Display.SimpleMarkerSymbol() With {.Color = color, .Size = CDbl(symbol.Attribute("Size"))}
                If symbol.Name = "SimpleLineSymbol" Then drawn = New ESRI.ArcGIS.Display.SimpleLineSymbol() With {.Color = color, .Width = CDbl(symbol.Attribute("Width"))}
            End If
            layer.Renderer = New ESRI.ArcGIS.Carto.SimpleRenderer() With {.Label = CStr(renderer.Attribute("Label")), .Symbol = drawn}
            Return layer
        End Function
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
