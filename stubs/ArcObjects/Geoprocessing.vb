' Stand-in for the host's ESRI.ArcGIS.Geoprocessing: tools, functions and their factories.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geoprocessing

    Public Interface IGPTool
        ReadOnly Property Name() As String
        ReadOnly Property DisplayName() As String
        ReadOnly Property ParameterInfo() As IArray
        Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
    End Interface

    Public Interface IGPFunction
        ReadOnly Property Name() As String
        ReadOnly Property DisplayName() As String
        ReadOnly Property FullName() As IName
        Function GetRenderer(ByVal pParam As IGPParameter) As Object
        ReadOnly Property HelpContext() As Integer
        ReadOnly Property HelpFile() As String
        Function IsLicensed() As Boolean
        ReadOnly Property MetadataFile() As String
        ReadOnly Property DialogCLSID() As UID
        ReadOnly Property ParameterInfo() As IArray
        Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
    End Interface

    Public Interface IGPFunction2
        Inherits IGPFunction
        Shadows ReadOnly Property Name() As String
        Shadows ReadOnly Property DisplayName() As String
        Shadows ReadOnly Property FullName() As IName
        Shadows Function GetRenderer(ByVal pParam As IGPParameter) As Object
        Shadows ReadOnly Property HelpContext() As Integer
        Shadows ReadOnly Property HelpFile() As String
        Shadows Function IsLicensed() As Boolean
        Shadows ReadOnly Property MetadataFile() As String
        Shadows ReadOnly Property DialogCLSID() As UID
        Shadows ReadOnly Property ParameterInfo() As IArray
        Shadows Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Shadows Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
        Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager)
        Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages)
    End Interface

    Public Interface IGPFunctionFactory
        ReadOnly Property Name() As String
        ReadOnly Property [Alias]() As String
        ReadOnly Property CLSID() As UID
        Function GetFunction(ByVal Name As String) As IGPFunction
        Function GetFunctionName(ByVal Name As String) As IGPName
        Function GetFunctionNames() As IEnumGPName
        Function GetFunctionEnvironments() As IEnumGPEnvironment
    End Interface

    Public Interface IGPName
        Inherits IName
        ReadOnly Property Name() As String
        ReadOnly Property DisplayName() As String
        ReadOnly Property Category() As String
    End Interface

    Public Interface IGPFunctionName
        Inherits IGPName
        ReadOnly Property Factory() As IGPFunctionFactory
    End Interface

    ''' <summary>The name of a factory's function; opening it asks the factory for the function.</summary>
    Public Class GPFunctionName
        Implements IGPFunctionName

        Public Property Name() As String Implements IGPName.Name
        Public Property DisplayName() As String Implements IGPName.DisplayName
        Public Property Category() As String Implements IGPName.Category
        Public Property Factory() As IGPFunctionFactory Implements IGPFunctionName.Factory

        Public Function Open() As Object Implements IName.Open
            Return Factory.GetFunction(Name)
        End Function
    End Class

    Public Class EnumGPName
        Implements IEnumGPName

        Private ReadOnly m_names As List(Of IGPName)
        Private m_next As Integer

        Public Sub New(ByVal names As IEnumerable(Of IGPName))
            m_names = names.ToList()
        End Sub

        Public Function [Next]() As IGPName Implements IEnumGPName.Next
            If m_next >= m_names.Count Then Return Nothing
            m_next += 1
            Return m_names(m_next - 1)
        End Function

        Public Sub Reset() Implements IEnumGPName.Reset
            m_next = 0
        End Sub
    End Class

    Public Interface IEnumGPName
        Function [Next]() As IGPName
        Sub Reset()
    End Interface

    Public Interface IGPEnvironment
        ReadOnly Property Name() As String
        Property Value() As IGPValue
    End Interface

    Public Interface IEnumGPEnvironment
        Function [Next]() As IGPEnvironment
        Sub Reset()
    End Interface

    Public Interface IGPEnvironmentManager
        Function FindEnvironment(ByVal Name As String) As IGPEnvironment
    End Interface

    Public Interface IGPParameter
        ReadOnly Property Name() As String
        ReadOnly Property DisplayName() As String
        ReadOnly Property DataType() As IGPDataType
        ReadOnly Property Value() As IGPValue
        ReadOnly Property Direction() As esriGPParameterDirection
        ReadOnly Property ParameterType() As esriGPParameterType
        ReadOnly Property Domain() As IGPDomain
        ReadOnly Property Enabled() As Boolean
        ReadOnly Property Category() As String
    End Interface

    Public Enum esriGPParameterDirection
        esriGPParameterDirectionInput = 0
        esriGPParameterDirectionOutput = 1
    End Enum

    Public Enum esriGPParameterType
        esriGPParameterTypeRequired = 0
        esriGPParameterTypeOptional = 1
        esriGPParameterTypeDerived = 2
    End Enum

End Namespace
