' Stand-in for the terrain preprocessing tools of the outside hydro toolbox (alias "archydro") as
' the geoprocessor runs them by name: the single steps and the batch model made of them. The terrain
' itself is not processed here: a step checks that its input dataset exists and succeeds; the model
' runs its steps in order on its own input, each kept in the geoprocessor's results.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geoprocessing

    Friend NotInheritable Class ArcHydroTools

        ''' <summary>The steps of terrain preprocessing, in the order the batch model runs them.</summary>
        Private Shared ReadOnly ModelSteps As String() = {"FillSinks", "FlowDirection", "FlowAccumulation", "StreamDefinition", "StreamSegmentation",
            "CatchmentGridDelineation", "CatchmentPolyProcessing", "DrainageLineProcessing", "AdjointCatchment"}

        Friend Shared Sub Register(ByVal tools As Dictionary(Of String, GeoProcessor.Tool))
            For Each name In ModelSteps.Concat({"DEMReconditioning", "BuildWalls"})
                tools(name & "_archydro") = AddressOf RunStep
            Next
            tools("TerrainPreprocessing_archydro") = AddressOf RunModel
        End Sub

        ''' <summary>A step: its input, a path or a layer of the map, must exist.</summary>
        Private Shared Sub RunStep(ByVal a As IVariantArray, ByVal r As GeoProcessorResult)
            Dim input = CStr(a.Element(0))
            Dim utilities As New GPUtilities()
            If utilities.FindMapLayer(input) Is Nothing AndAlso utilities.OpenDatasetFromLocation(input) Is Nothing Then
                Throw New ArgumentException("The input " & input & " does not exist.")
            End If
            r.Value = input
        End Sub

        ''' <summary>The batch model: each step in order on the model's arguments; a failed step ends it.</summary>
        Private Shared Sub RunModel(ByVal a As IVariantArray, ByVal r As GeoProcessorResult)
            For Each name In ModelSteps
                Dim stepResult = CType(New GeoProcessor().Execute(name & "_archydro", a, Nothing), GeoProcessorResult)
                For i As Integer = 0 To stepResult.Messages.Count - 1
                    r.Messages.Add(stepResult.Messages.GetMessage(i))
                Next
                If stepResult.MaxSeverity >= 2 Then Return
            Next
        End Sub
    End Class

End Namespace
