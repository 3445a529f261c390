' Stand-in for the COM runtime of the host: the host's objects are COM objects, and the plug-in
' releases its references to them with Marshal.ReleaseComObject. Here they are .NET objects, which
' the runtime refuses to release, so the host lets a release of an object that is not a COM object
' do nothing (answering no references left), as the runtime would once the last reference went.
Imports System.Runtime.InteropServices

Public NotInheritable Class ComReleases

    Private Shared s_patched As Boolean

    ''' <summary>Patches Marshal.ReleaseComObject once per process.</summary>
    Public Shared Sub Allow()
        If s_patched Then Return
        s_patched = True
        Dim harmony As New HarmonyLib.Harmony("DesktopHost.ComReleases")
        harmony.Patch(GetType(Marshal).GetMethod("ReleaseComObject"), New HarmonyLib.HarmonyMethod(GetType(ComReleases).GetMethod("Release")))
    End Sub

    ''' <summary>Runs before the runtime's release: an object that is not a COM object is left to the garbage collector.</summary>
    Public Shared Function Release(ByVal o As Object, ByRef __result As Integer) As Boolean
        If o Is Nothing OrElse Marshal.IsComObject(o) Then Return True
        __result = 0
        Return False
    End Function

End Class
