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
        For Each plugIn As String In PlugIns
            For Each type As Type In Assembly.Load(plugIn).GetTypes()
                If Not type.IsAbstract AndAlso Matches(type, id) Then Return Activator.CreateInstance(type)
            Next
        Next
        Return Nothing
    End Function

End Class
