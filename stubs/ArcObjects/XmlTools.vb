' Stand-in for the two XML tools of the outside hydro toolbox whose results the plug-in reads:
' ExportToXML dumps the map's layers and tables that an export control file names into one XML
' file, and TransformXML applies an XSL stylesheet to an XML file (System.Xml.Xsl).
'
' Control file: <ExportControl><Layer Name="map layer or table name"/>…</ExportControl>.
' Dump: <Dump Category="…"><Layer Name="…"><Row><FIELD>value</FIELD>…<Shape Type="…">
' <Part><Point X="…" Y="…"/>…</Part></Shape></Row>…</Layer>…</Dump>; a point shape is one
' part of one point. A layer the map does not hold is left out.
Imports System.Xml
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geoprocessing

    Friend NotInheritable Class XmlTools

        ''' <summary>category, control file, dump file.</summary>
        Friend Shared Sub ExportToXML(ByVal a As IVariantArray, ByVal r As GeoProcessorResult)
            Dim control As New XmlDocument()
            control.Load(CStr(a.Element(1)).Replace("\"c, IO.Path.DirectorySeparatorChar))
            Dim dump As New XmlDocument()
            Dim root = dump.AppendChild(dump.CreateElement("Dump"))
            CType(root, XmlElement).SetAttribute("Category", CStr(a.Element(0)))
            Dim utilities As New GPUtilities()
            For Each entry As XmlElement In control.SelectNodes("//Layer")
                Dim name = entry.GetAttribute("Name")
                Dim table As ITable = Nothing
                Dim layer = TryCast(utilities.FindMapLayer(name), IFeatureLayer)
                If layer IsNot Nothing Then table = CType(layer.FeatureClass, ITable)
                If table Is Nothing AndAlso utilities.FindMapTable(name) IsNot Nothing Then table = utilities.FindMapTable(name).Table
                If table Is Nothing Then Continue For
                Dim element = CType(root.AppendChild(dump.CreateElement("Layer")), XmlElement)
                element.SetAttribute("Name", name)
                Dim rows = table.Search(Nothing, False)
                Dim row = rows.NextRow()
                Do While row IsNot Nothing
                    Dim rowElement = element.AppendChild(dump.CreateElement("Row"))
                    For i As Integer = 0 To table.Fields.FieldCount - 1
                        Dim value = row.Value(i)
                        If TypeOf value Is IGeometry Then
                            rowElement.AppendChild(ShapeElement(dump, CType(value, IGeometry)))
                        ElseIf Not IsDBNull(value) AndAlso value IsNot Nothing Then
                            rowElement.AppendChild(dump.CreateElement(XmlConvert.EncodeName(table.Fields.Field(i).Name))).InnerText = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
                        End If
                    Next
                    row = rows.NextRow()
                Loop
            Next
            dump.Save(CStr(a.Element(2)).Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Sub

        Private Shared Function ShapeElement(ByVal dump As XmlDocument, ByVal shape As IGeometry) As XmlElement
            Dim element = dump.CreateElement("Shape")
            element.SetAttribute("Type", shape.GeometryType.ToString())
            Dim parts As New List(Of IPointCollection)
            If TypeOf shape Is IGeometryCollection AndAlso CType(shape, IGeometryCollection).GeometryCount > 0 Then
                For i As Integer = 0 To CType(shape, IGeometryCollection).GeometryCount - 1
                    parts.Add(CType(CType(shape, IGeometryCollection).Geometry(i), IPointCollection))
                Next
            ElseIf TypeOf shape Is IPointCollection Then
                parts.Add(CType(shape, IPointCollection))
            End If
            For Each part In parts
                Dim partElement = element.AppendChild(dump.CreateElement("Part"))
                For i As Integer = 0 To part.PointCount - 1
                    partElement.AppendChild(PointElement(dump, part.Point(i)))
                Next
            Next
            If TypeOf shape Is IPoint Then element.AppendChild(dump.CreateElement("Part")).AppendChild(PointElement(dump, CType(shape, IPoint)))
            Return element
        End Function

        Private Shared Function PointElement(ByVal dump As XmlDocument, ByVal p As IPoint) As XmlElement
            Dim element = dump.CreateElement("Point")
            element.SetAttribute("X", p.X.ToString("R", Globalization.CultureInfo.InvariantCulture))
            element.SetAttribute("Y", p.Y.ToString("R", Globalization.CultureInfo.InvariantCulture))
            Return element
        End Function

        ''' <summary>input XML, stylesheet, output file.</summary>
        Friend Shared Sub TransformXML(ByVal a As IVariantArray, ByVal r As GeoProcessorResult)
            Dim transform As New Xsl.XslCompiledTransform()
            transform.Load(CStr(a.Element(1)).Replace("\"c, IO.Path.DirectorySeparatorChar))
            transform.Transform(CStr(a.Element(0)).Replace("\"c, IO.Path.DirectorySeparatorChar), CStr(a.Element(2)).Replace("\"c, IO.Path.DirectorySeparatorChar))
        End Sub

    End Class

End Namespace
