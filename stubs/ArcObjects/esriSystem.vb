' Stand-in for the host's ESRI.ArcGIS.esriSystem: the UID that names a class or extension by ProgId
' or GUID.
Namespace ESRI.ArcGIS.esriSystem

    Public Interface IUID
        Property Value() As Object
    End Interface

    Public Class UID
        Implements IUID

        Private m_value As Object

        Public Property Value() As Object Implements IUID.Value
            Get
                Return m_value
            End Get
            Set(ByVal value As Object)
                m_value = value
            End Set
        End Property
    End Class

    Public Class UIDClass
        Inherits UID
    End Class

End Namespace
