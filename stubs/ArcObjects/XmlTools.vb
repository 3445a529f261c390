' Stand-in for the two XML tools of the outside hydro toolbox whose results the plug-in reads:
' ExportToXML dumps the map's layers and tables that an export control file names into one XML
' file, and TransformXML applies an XSL stylesheet to an XML file (System.Xml.Xsl).
'
' Control file: <ExportControl><Layer Name="map layer or table name"/>…</ExportControl>.
' Dump: <Dump Category="…" Map="focus map name"><Layer Name="…"><Row><FIELD>value</FIELD>…
' <Shape Type="…"><Part><Point X="…" Y="…"/>…</Part></Shape></Row>…</Layer>…</Dump>; a point
' shape is one part of one point. An entry names the map layer or table of that name, else the
' first one named so with a project's number after it (HMSNode999); the dump's Layer keeps the
' entry's name. An entry the map does not hold is looked for the same way among the tables of
' the workspaces of its layers and tables (a project's BasinHeader); else it is left out.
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
            Dim map = CType(ESRI.ArcGIS.Framework.AppRef.Current.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
            CType(root, XmlElement).SetAttribute("Map", map.Name)
            For Each entry As XmlElement In control.SelectNodes("//Layer")
                Dim name = entry.GetAttribute("Name")
                Dim table = FindTable(map, name)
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

        ''' <summary>The map's layer or table, else a table of their workspaces, of that name, else of that name and a number.</summary>
        Private Shared Function FindTable(ByVal map As IMap, ByVal name As String) As ITable
            Dim candidates As New List(Of KeyValuePair(Of String, ITable))
            For i As Integer = 0 To map.LayerCount - 1
                Dim layer = TryCast(map.Layer(i), IFeatureLayer)
                If layer IsNot Nothing AndAlso layer.FeatureClass IsNot Nothing Then candidates.Add(New KeyValuePair(Of String, ITable)(layer.Name, CType(layer.FeatureClass, ITable)))
            Next
            Dim tables = CType(map, IStandaloneTableCollection)
            For i As Integer = 0 To tables.StandaloneTableCount - 1
                candidates.Add(New KeyValuePair(Of String, ITable)(tables.StandaloneTable(i).Name, tables.StandaloneTable(i).Table))
            Next
            For Each ws In candidates.Select(Function(c) TryCast(c.Value, IDataset)).Where(Function(d) d IsNot Nothing AndAlso d.Workspace IsNot Nothing).Select(Function(d) d.Workspace).Distinct().ToList()
                Dim datasets = ws.Datasets(esriDatasetType.esriDTTable)
                Dim found = datasets.Next()
                Do While found IsNot Nothing
                    candidates.Add(New KeyValuePair(Of String, ITable)(found.Name, CType(found, ITable)))
                    found = datasets.Next()
                Loop
            Next
            Dim numbered As New Text.RegularExpressions.Regex("^" & Text.RegularExpressions.Regex.Escape(name) & "[0-9]+$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            For Each c In candidates
                If c.Key.Equals(name, StringComparison.OrdinalIgnoreCase) Then Return c.Value
            Next
            Return candidates.FirstOrDefault(Function(c) numbered.IsMatch(c.Key)).Value
        End Function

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
