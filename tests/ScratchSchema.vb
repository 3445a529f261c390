Imports ESRI.ArcGIS.Geodatabase

Public Class ScratchSchema
    <Fact>
    Public Sub MakeSchema()
        Dim path = "/tmp/gen/GeoHMSSchema.mdb"
        If IO.File.Exists(path) Then IO.File.Delete(path)
        Dim ws = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory().OpenFromFile(path, 0)
        Dim domains = CType(ws, IWorkspaceDomains)
        Dim Coded = Function(name As String, type As esriFieldType, pairs As String()) As CodedValueDomain
                        Dim d As New CodedValueDomain() With {.Name = name, .FieldType = type}
                        For i As Integer = 0 To pairs.Length - 1 Step 2
                            d.AddCode(If(type = esriFieldType.esriFieldTypeString, CObj(pairs(i)), CObj(CInt(pairs(i)))), pairs(i + 1))
                        Next
                        domains.AddDomain(d)
                        Return d
                    End Function
        Dim Same = Function(names As String()) names.SelectMany(Function(n) {n, n}).ToArray()
        Coded("HyElemType", esriFieldType.esriFieldTypeSmallInteger, {"1", "Junction", "2", "Reservoir", "3", "Diversion", "4", "Source", "5", "Sink"})
        Dim units = Coded("HMSUnits", esriFieldType.esriFieldTypeString, {"English", "English", "Metric", "SI"})
        Coded("LossMethod", esriFieldType.esriFieldTypeString, Same({"Deficit Constant", "SCS", "Green and Ampt", "Initial+Constant", "Soil Moisture Account", "Gridded Soil Moisture Account", "Gridded SCS", "Exponential"}))
        Coded("TransformMethod", esriFieldType.esriFieldTypeString, Same({"Clark", "Modified Clark", "SCS", "Snyder", "User-Specified S-Graph", "User-Specified UH", "Kinematic Wave"}))
        Coded("BaseflowMethod", esriFieldType.esriFieldTypeString, Same({"Recession", "Monthly Constant", "SMA Groundwater", "Bounded Recession"}))
        Coded("RouteMethod", esriFieldType.esriFieldTypeString, Same({"Lag", "Muskingum Cunge", "Kinematic Wave", "Muskingum", "Straddle Stagger", "Modified Puls"}))
        Dim fws = CType(ws, IFeatureWorkspace)
        Dim MakeTable = Function(name As String, fieldsText As String) As ITable
                            Dim fields As New Fields()
                            fields.AddField(New Field() With {.Name = "OBJECTID", .Type = esriFieldType.esriFieldTypeOID})
                            For Each spec In fieldsText.Split(" "c)
                                Dim p = spec.Split(":"c)
                                Dim t = If(p(1) = "L", esriFieldType.esriFieldTypeInteger, If(p(1) = "D", esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeString))
                                fields.AddField(New Field() With {.Name = p(0), .Type = t, .Length = If(t = esriFieldType.esriFieldTypeString, 32, 0)})
                            Next
                            Return fws.CreateTable(name, fields, Nothing, Nothing, "")
                        End Function
        Dim hf As New Fields()
        hf.AddField(New Field() With {.Name = "OBJECTID", .Type = esriFieldType.esriFieldTypeOID})
        hf.AddField(New Field() With {.Name = "PROJUNIT", .Type = esriFieldType.esriFieldTypeString, .Length = 16, .Domain = units})
        Dim header = fws.CreateTable("BasinHeader", hf, Nothing, Nothing, "")
        Dim row = header.CreateRow()
        row.Value(header.FindField("PROJUNIT")) = "English"
        row.Store()
        MakeTable("LossRate_DeficitConstant", "FEATUREID:L PctImp:D IDeficit:D MaxDeficit:D ConstLoss:D")
        MakeTable("LossRate_SCS", "FEATUREID:L PctImp:D InitAbst:D BasinCN:D")
        MakeTable("LossRate_GreenAndAmpt", "FEATUREID:L PctImp:D ILoss:D WetDeficit:D WFSuction:D HyConduct:D")
        MakeTable("LossRate_InitialConstant", "FEATUREID:L PctImp:D ILoss:D ConstLoss:D")
        MakeTable("LossRate_SMA", "FEATUREID:L PctImp:D")
        MakeTable("LossRate_GriddedSMA", "FEATUREID:L PctImp:D")
        MakeTable("LossRate_GriddedSCS", "FEATUREID:L PRetention:D InitAbst:D")
        MakeTable("LossRate_Exponential", "FEATUREID:L PctImp:D ILoss:D PrecipExp:D StartLoss:D LossRatio:D")
        MakeTable("Transform_Clark", "FEATUREID:L Tc:D StoreCoeff:D")
        MakeTable("Transform_ModClark", "FEATUREID:L Tc:D StoreCoeff:D")
        MakeTable("Transform_SCS", "FEATUREID:L BasinLag:D")
        MakeTable("Transform_Snyder", "FEATUREID:L SnyderTp:D SnyderCp:D")
        MakeTable("Transform_UserSpecSGraph", "FEATUREID:L SGraph:S BasinLag:D")
        MakeTable("Transform_UserSpecUHGraph", "FEATUREID:L UHGraph:S")
        MakeTable("Transform_KinematicWave", "FEATUREID:L")
        MakeTable("Baseflow_Recession", "FEATUREID:L Recession:D InitialFlo:D IFloType:S Threshold:D ThresType:S")
        MakeTable("Baseflow_MonthlyConstant", "FEATUREID:L")
        MakeTable("Baseflow_LinearReservoir", "FEATUREID:L")
        MakeTable("Baseflow_BoundedRecession", "FEATUREID:L Recession:D InitialFlo:D")
        MakeTable("Route_Lag", "FEATUREID:L BasinLag:D")
        MakeTable("Route_MuskingumCunge", "FEATUREID:L ChnShape:S ReachLen:D EnergySlp:D ChnSdSlp:D ChnManN:D ChnWidth:D")
        MakeTable("Route_KinematicWave", "FEATUREID:L ChnShape:S ReachLen:D EnergySlp:D ChnSdSlp:D ChnManN:D ChnWidth:D")
        MakeTable("Route_Muskingum", "FEATUREID:L MuskingumK:D MuskingumX:D MuskingumS:D")
        MakeTable("Route_StraddleStagger", "FEATUREID:L Lag:D StraddleStg:D")
        MakeTable("Route_ModifiedPuls", "FEATUREID:L Subreaches:D TableName:S")
        CType(ws, Workspace).Save()
    End Sub
End Class
