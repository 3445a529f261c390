Namespace ApHydro

    Partial Public Class ApFunctions

        ''' <summary>
        ''' Orders a set of connected river reaches from upstream to downstream. htFeatures holds the
        ''' reaches (IFeature) keyed by ObjectID; htOrders gets, under the same keys, the order of each:
        ''' 0 for a reach that no other reach of the set flows into, then one more for each step down
        ''' the NextDownID links, e.g. A flowing into B flowing into C gives 0, 1, 2. nMaxOrder is the
        ''' largest order given. False when a reach is left without an order (the links loop), a walk
        ''' takes more than nMaxSteps steps, or a link field is missing.
        ''' </summary>
        Public Shared Function getRiverOrdersViaNextDownID(ByVal htFeatures As Hashtable, ByVal htOrders As Hashtable, ByVal NextDownIDFld As String, ByVal KeyIDFld As String, ByVal nMaxSteps As Integer, ByRef nMaxOrder As Integer) As Boolean
            Try
                Dim keyOfID As New Hashtable
                Dim downOfKey As New Hashtable
                For Each entry As DictionaryEntry In htFeatures
                    Dim feature As ESRI.ArcGIS.Geodatabase.IFeature = entry.Value
                    keyOfID(CInt(feature.Value(feature.Fields.FindField(KeyIDFld)))) = entry.Key
                    downOfKey(entry.Key) = CInt(feature.Value(feature.Fields.FindField(NextDownIDFld)))
                Next
                nMaxOrder = -1
                For Each key As Object In htFeatures.Keys
                    ' Walks start at the reaches no other reach of the set flows into.
                    Dim bHead As Boolean = True
                    For Each entry As DictionaryEntry In htFeatures
                        If keyOfID.ContainsKey(downOfKey(entry.Key)) AndAlso keyOfID(downOfKey(entry.Key)).Equals(key) Then bHead = False
                    Next
                    If Not bHead Then Continue For
                    Dim current As Object = key
                    Dim order As Integer = 0
                    Do While current IsNot Nothing
                        If order > nMaxSteps Then Return False
                        If CInt(htOrders(current)) < order Then htOrders(current) = order
                        If order > nMaxOrder Then nMaxOrder = order
                        current = keyOfID(downOfKey(current))
                        order += 1
                    Loop
                Next
                For Each key As Object In htFeatures.Keys
                    If CInt(htOrders(key)) < 0 Then Return False
                Next
                Return True
            Catch ex As Exception
                ApGisUtility.ApConfigBasic.write2Log("getRiverOrdersViaNextDownID: " & ex.ToString, True, -1, True)
                Return False
            End Try
        End Function

        ''' <summary>The name of a map unit, e.g. "Meters", or its abbreviation, e.g. "m"; "" for an unknown unit.</summary>
        Public Shared Function GetMapUnitsName(ByVal units As ESRI.ArcGIS.esriSystem.esriUnits, ByVal bAbbreviated As Boolean) As String
            Select Case units
                Case ESRI.ArcGIS.esriSystem.esriUnits.esriInches : Return IIf(bAbbreviated, "in", "Inches")
                Case ESRI.ArcGIS.esriSystem.esriUnits.esriPoints : Return IIf(bAbbreviated, "pt", "Points")
                Case ESRI.ArcGIS.esriSystem.esriUnits.esriFeet : Return IIf(bAbbreviated, "ft", "Feet")
                Case ESRI.ArcGIS.esriSystem.esriUnits.esriYards : Return IIf(bAbbreviated, "yd", "Yards")
                Case ESRI.ArcGIS.esriSystem.esriUnits.esriMiles : Return IIf(bAbbreviated, "mi", "Miles")
                Case ESRI.ArcGIS.esriSystem.esriUnits.esriNauticalMiles : Return IIf(bAbbreviated, "nmi", "Nautical Miles")
                Case ESRI.ArcGIS.esriSystem.esriUnits.esriMillimeters : Return IIf(bAbbreviated, "mm", "Millimeters")
                Case ESRI.ArcGIS.esriSystem.esriUnits.esriCentimeters : Return IIf(bAbbreviated, "cm", "Centimeters")
                Case ESRI.ArcGIS.esriSystem.esriUnits.esriMeters : Return IIf(bAbbreviated, "m", "Meters")
                Case ESRI.ArcGIS.esriSystem.esriUnits.esriKilometers : Return IIf(bAbbreviated, "km", "Kilometers")
                Case ESRI.ArcGIS.esriSystem.esriUnits.esriDecimalDegrees : Return IIf(bAbbreviated, "dd", "Decimal Degrees")
                Case ESRI.ArcGIS.esriSystem.esriUnits.esriDecimeters : Return IIf(bAbbreviated, "dm", "Decimeters")
            End Select
            Return ""
        End Function

    End Class

End Namespace
