' Stand-in for the COM runtime of the host. The host's objects are COM objects: the plug-in releases
' its references to them with Marshal.ReleaseComObject, and finds the running application through
' the class registered under a ProgId (Type.GetTypeFromProgID). Here they are .NET objects, which
' the runtime refuses to release, and Mono keeps no ProgId registry. So the host lets a release of
' an object that is not a COM object do nothing (answering no references left), and answers a ProgId
' with the loaded class that carries it in its ProgId attribute.
Imports System.Reflection
Imports System.Runtime.InteropServices

Public NotInheritable Class ComRuntime

    Private Shared s_patched As Boolean

    ''' <summary>Patches the runtime once per process.</summary>
    Public Shared Sub Allow()
        If s_patched Then Return
        s_patched = True
        Dim harmony As New HarmonyLib.Harmony("DesktopHost.ComRuntime")
        harmony.Patch(GetType(Marshal).GetMethod("ReleaseComObject"), New HarmonyLib.HarmonyMethod(GetType(ComRuntime).GetMethod("Release")))
        harmony.Patch(GetType(Type).GetMethod("GetTypeFromProgID", {GetType(String)}), New HarmonyLib.HarmonyMethod(GetType(ComRuntime).GetMethod("FromProgId")))
        ' The programs registered beside the host: the spreadsheet program's stand-in.
        Assembly.Load("Excel")
    End Sub

    ''' <summary>Runs before the runtime's release: an object that is not a COM object is left to the garbage collector.</summary>
    Public Shared Function Release(ByVal o As Object, ByRef __result As Integer) As Boolean
        If o Is Nothing OrElse Marshal.IsComObject(o) Then Return True
        __result = 0
        Return False
    End Function

    ''' <summary>Runs instead of the runtime's lookup: the loaded class whose ProgId attribute names the ProgId.</summary>
    Public Shared Function FromProgId(ByVal progID As String, ByRef __result As Type) As Boolean
        For Each assembly As Assembly In AppDomain.CurrentDomain.GetAssemblies()
            If assembly.IsDynamic Then Continue For
            Dim types As Type()
            Try
                types = assembly.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
            End Try
            For Each t As Type In types
                Dim attribute = CType(System.Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute)), ProgIdAttribute)
                If attribute IsNot Nothing AndAlso String.Equals(attribute.Value, progID, StringComparison.OrdinalIgnoreCase) Then
                    __result = t
                    Return False
                End If
            Next
        Next
        __result = Nothing
        Return False
    End Function

End Class
