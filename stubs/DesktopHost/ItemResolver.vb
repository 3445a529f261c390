' Part of the host stand-in: finds the plug-in's classes by the IDs that toolbars and menus give.
Imports System.Reflection
Imports System.Runtime.InteropServices

Public NotInheritable Class ItemResolver

    Private Shared ReadOnly PlugIns As String() = {"ESRIPRIREFEN"}

    ''' <summary>A type answers to its ProgId attribute or to its full name, in any case.</summary>
    Public Shared Function Matches(ByVal type As Type, ByVal id As String) As Boolean
        Dim progId As ProgIdAttribute = CType(Attribute.GetCustomAttribute(type, GetType(ProgIdAttribute)), ProgIdAttribute)
        Return String.Equals(type.FullName, id, StringComparison.OrdinalIgnoreCase) OrElse
            (progId IsNot Nothing AndAlso String.Equals(progId.Value, id, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Creates the plug-in class with this ID, or answers Nothing when none has it.</summary>
    Public Shared Function Create(ByVal id As String) As Object
        Dim type As Type = PlugInTypes().FirstOrDefault(Function(t) Matches(t, id))
        Return If(type Is Nothing, Nothing, Activator.CreateInstance(type))
    End Function

    ''' <summary>The classes of the plug-ins that can be made.</summary>
    Public Shared Function PlugInTypes() As IEnumerable(Of Type)
        Return PlugIns.SelectMany(Function(p) Assembly.Load(p).GetTypes()).Where(Function(t) t.IsClass AndAlso Not t.IsAbstract)
    End Function

End Class
