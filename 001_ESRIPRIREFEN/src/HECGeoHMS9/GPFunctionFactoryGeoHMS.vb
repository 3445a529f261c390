Namespace HECGeoHMS9

''' <summary>
''' The factory of the project's geoprocessing tools, under the alias "geohms": every class of this
''' assembly that is a geoprocessing function, found by its name.
''' </summary>
Public Class GPFunctionFactoryGeoHMS
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.Name
        Get
            ' The factory's name comes from HMSConfig, while the alias below is fixed.
            Return HMSConfig.GEOHMSTOOLS_NAME
        End Get
    End Property

    Public ReadOnly Property [Alias]() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.Alias
        Get
            Return "geohms"
        End Get
    End Property

    ''' <summary>
    ''' A new UID is built on each read, holding this class's full type name as its value rather
    ''' than a GUID string.
    ''' </summary>
    Public ReadOnly Property CLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.CLSID
        Get
            Dim id As New ESRI.ArcGIS.esriSystem.UID
            id.Value = Me.GetType.FullName
            Return id
        End Get
    End Property

    ''' <summary>A new instance of every geoprocessing function of this assembly.</summary>
    Private Function AllFunctions() As List(Of ESRI.ArcGIS.Geoprocessing.IGPFunction)
        Dim functions As New List(Of ESRI.ArcGIS.Geoprocessing.IGPFunction)
        ' Every type in this assembly is checked on each call, so the list is rebuilt and each
        ' function is made anew whenever a name is looked up or listed.
        For Each functionType As Type In Me.GetType.Assembly.GetTypes
            ' Interfaces count as abstract, so only concrete classes that implement IGPFunction
            ' pass. Each must have a public parameterless constructor, or CreateInstance throws.
            If Not functionType.IsAbstract AndAlso GetType(ESRI.ArcGIS.Geoprocessing.IGPFunction).IsAssignableFrom(functionType) Then
                functions.Add(Activator.CreateInstance(functionType))
            End If
        Next
        Return functions
    End Function

    Public Function GetFunction(ByVal Name As String) As ESRI.ArcGIS.Geoprocessing.IGPFunction Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunction
        ' The name match ignores case, the first matching type in assembly order wins, and an
        ' unknown name gives Nothing.
        Return AllFunctions.Find(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function GetFunctionName(ByVal Name As String) As ESRI.ArcGIS.Geoprocessing.IGPName Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionName
        Dim gpFunction As ESRI.ArcGIS.Geoprocessing.IGPFunction = GetFunction(Name)
        ' An unknown name yields Nothing here instead of a name object with empty fields.
        If gpFunction Is Nothing Then Return Nothing
        Return FunctionNameOf(gpFunction)
    End Function

    Public Function GetFunctionNames() As ESRI.ArcGIS.Geoprocessing.IEnumGPName Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionNames
        ' Names come in the same order as AllFunctions finds the types.
        Return New ESRI.ArcGIS.Geoprocessing.EnumGPName(AllFunctions.ConvertAll(Function(f) FunctionNameOf(f)))
    End Function

    Public Function GetFunctionEnvironments() As ESRI.ArcGIS.Geoprocessing.IEnumGPEnvironment Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionEnvironments
        ' This factory offers no tool environments.
        Return Nothing
    End Function

    Private Function FunctionNameOf(ByVal gpFunction As ESRI.ArcGIS.Geoprocessing.IGPFunction) As ESRI.ArcGIS.Geoprocessing.IGPName
        Dim functionName As New ESRI.ArcGIS.Geoprocessing.GPFunctionName
        functionName.Name = gpFunction.Name
        functionName.DisplayName = gpFunction.DisplayName
        ' The toolset is chosen from the tool's Name, not its display name.
        functionName.Category = CategoryOf(gpFunction.Name)
        ' This links the name back to this factory, whose GetFunction resolves it.
        functionName.Factory = Me
        Return functionName
    End Function

    ''' <summary>The toolset a tool is listed under.</summary>
    Private Shared Function CategoryOf(ByVal toolName As String) As String
        ' Names are compared to the constants as written. For example, the river slope tool gets
        ' the basin characteristics toolset and the grid cell processing tool gets the hydrologic
        ' parameters toolset.
        Select Case toolName
            Case ApConfigGPHMS.K_GEOHMS_RIVERLENGTH_NAME, ApConfigGPHMS.K_GEOHMS_RIVERSLOPE_NAME, ApConfigGPHMS.K_GEOHMS_BASINSLOPE_NAME, _
                 ApConfigGPHMS.K_GEOHMS_LONGESTFLOWPATH_NAME, ApConfigGPHMS.K_GEOHMS_BASINCENTROID_NAME, ApConfigGPHMS.K_GEOHMS_CENTROIDELEVATION_NAME, _
                 ApConfigGPHMS.K_GEOHMS_CENTROIDALLONGESTFLOWPATH_NAME
                Return ApConfigGPHMS.K_CAT_BASINCHARACTERISTICS
            Case ApConfigGPHMS.K_GEOHMS_SELECTHMSPROCESSES_NAME, ApConfigGPHMS.K_GEOHMS_RIVERAUTONAME_NAME, ApConfigGPHMS.K_GEOHMS_BASINAUTONAME_NAME, _
                 ApConfigGPHMS.K_GEOHMS_GRIDCELLPROCESSING_NAME, ApConfigGPHMS.K_GEOHMS_SUBBASINPARAMETERS_FROMRASTER_NAME, _
                 ApConfigGPHMS.K_GEOHMS_SUBBASINPARAMETERS_FROMFEATURES_NAME
                Return ApConfigGPHMS.K_CAT_HYDROLOGICPARAMETERS
            ' Any name in neither list falls into the utility toolset.
            Case Else
                Return ApConfigGPHMS.K_CAT_GEOHMSUTILITY
        End Select
    End Function

End Class

End Namespace
