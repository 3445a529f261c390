' Stand-in for the host's toolbox extension. The tools that the plug-in's commands look up in the
' outside hydro toolbox (alias "archydro") are plain stand-ins whose dialog only shows their name,
' but AssignHydroID: its dialog takes the layers to number, and OK runs the geoprocessor's tool.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Resolves a tool name of the form tool_alias by splitting at its last underscore, so
''' FlowDirection_archydro gives tool FlowDirection and alias archydro. A plug-in function factory
''' whose alias matches, ignoring case, supplies the function wrapped in FunctionTool, which keeps
''' the function's parameters after the first read; a matching factory without that function gives
''' Nothing. Failing a factory, a listed name with alias archydro becomes an ArcHydroTool, which
''' fails validation and execution with its display name unless it is AssignHydroID. That tool
''' passes its layer parameter as text to the geoprocessor and copies the run's messages, making
''' only the last an error when the maximum severity is at least 2.
''' </summary>
<ProgId("esriGeoprocessingUI.ArcToolboxExtension")>
Public Class ArcToolboxExtension
    Implements IExtension, IArcToolboxExtension, IArcToolbox

    Private Shared ReadOnly ArcHydroTools As String() = {"AdjointCatchment", "AssignHydroID", "BuildWalls",
        "CatchmentGridDelineation", "CatchmentPolyProcessing", "DEMReconditioning", "DrainageLineProcessing", "ExportToXML",
        "FillSinks", "FlowAccumulation", "FlowDirection", "StreamDefinition", "StreamSegmentation", "TransformXML"}

    Public ReadOnly Property Name() As String Implements IExtension.Name
        Get
            Return "ArcToolbox"
        End Get
    End Property

    Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
    End Sub

    Public Sub Shutdown() Implements IExtension.Shutdown
    End Sub

    Public ReadOnly Property ArcToolbox() As IArcToolbox Implements IArcToolboxExtension.ArcToolbox
        Get
            Return Me
        End Get
    End Property

    ''' <summary>Finds "Tool_alias"; a name that no loaded toolbox holds answers Nothing.</summary>
    Public Function GetToolByNameString(ByVal toolName As String) As IGPTool Implements IArcToolbox.GetToolByNameString
        Dim separator As Integer = toolName.LastIndexOf("_"c)
        If separator < 0 Then Return Nothing
        Dim tool As String = toolName.Substring(0, separator)
        Dim factory As IGPFunctionFactory = Factories().FirstOrDefault(Function(f) f.Alias.Equals(toolName.Substring(separator + 1), StringComparison.OrdinalIgnoreCase))
        If factory IsNot Nothing Then
            Dim gpFunction As IGPFunction = factory.GetFunction(tool)
            Return If(gpFunction Is Nothing, Nothing, New FunctionTool(gpFunction))
        End If
        If toolName.Substring(separator + 1).Equals("archydro", StringComparison.OrdinalIgnoreCase) AndAlso
           System.Array.Exists(ArcHydroTools, Function(t) t.Equals(tool, StringComparison.OrdinalIgnoreCase)) Then
            Return New ArcHydroTool(toolName)
        End If
        Return Nothing
    End Function

    ''' <summary>The plug-ins' function factories.</summary>
    Public Shared Function Factories() As IEnumerable(Of IGPFunctionFactory)
        Return ItemResolver.PlugInTypes().Where(Function(t) GetType(IGPFunctionFactory).IsAssignableFrom(t)).Select(Function(t) CType(Activator.CreateInstance(t), IGPFunctionFactory))
    End Function

    ''' <summary>A tool made from a factory's function: its parameters, kept between calls, and its validation and run.</summary>
    Public Class FunctionTool
        Implements IGPTool

        Private ReadOnly m_function As IGPFunction
        Private m_parameters As IArray

        Public Sub New(ByVal gpFunction As IGPFunction)
            m_function = gpFunction
        End Sub

        Public ReadOnly Property Name() As String Implements IGPTool.Name
            Get
                Return m_function.Name
            End Get
        End Property

        Public ReadOnly Property DisplayName() As String Implements IGPTool.DisplayName
            Get
                Return m_function.DisplayName
            End Get
        End Property

        Public ReadOnly Property ParameterInfo() As IArray Implements IGPTool.ParameterInfo
            Get
                If m_parameters Is Nothing Then m_parameters = m_function.ParameterInfo
                Return m_parameters
            End Get
        End Property

        Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPTool.Validate
            Return m_function.Validate(paramvalues, updateValues, envMgr)
        End Function

        Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPTool.Execute
            m_function.Execute(paramvalues, trackcancel, envMgr, message)
        End Sub
    End Class

    Private Class ArcHydroTool
        Implements IGPTool

        Private ReadOnly m_name As String
        ' The parameters of AssignHydroID, the one tool run here; none for the others.
        Private ReadOnly m_parameters As IArray = New ArrayClass()

        Public Sub New(ByVal name As String)
            m_name = name
            If name.Equals("AssignHydroID_archydro", StringComparison.OrdinalIgnoreCase) Then m_parameters.Add(New GPParameter() With {.Name = "in_layers", .DisplayName = "Input Layers", .DataType = New GPFeatureLayerType(), .Value = New GPFeatureLayer(), .ParameterType = esriGPParameterType.esriGPParameterTypeRequired})
        End Sub

        Public ReadOnly Property Name() As String Implements IGPTool.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property DisplayName() As String Implements IGPTool.DisplayName
            Get
                Return m_name & If(m_parameters.Count > 0, "", " (a tool of the outside hydro toolbox, not run here)")
            End Get
        End Property

        Public ReadOnly Property ParameterInfo() As IArray Implements IGPTool.ParameterInfo
            Get
                Return m_parameters
            End Get
        End Property

        Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPTool.Validate
            Dim messages As New GPMessages()
            If m_parameters.Count = 0 Then messages.AddError(1, DisplayName)
            Return messages
        End Function

        ''' <summary>Runs the geoprocessor's tool of this name on the layers, or gives the error of a tool not run here.</summary>
        Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPTool.Execute
            If m_parameters.Count = 0 Then
                message.AddError(1, DisplayName)
                Return
            End If
            Dim layers As New VarArray()
            layers.Add(CType(paramvalues.Element(0), IGPParameter).Value.GetAsText())
            Dim result = New GeoProcessor().Execute(m_name, layers, trackcancel)
            For i As Integer = 0 To result.MessageCount - 1
                If result.MaxSeverity >= 2 AndAlso i = result.MessageCount - 1 Then message.AddError(1, result.GetMessage(i)) Else message.AddMessage(result.GetMessage(i))
            Next
        End Sub
    End Class

End Class
