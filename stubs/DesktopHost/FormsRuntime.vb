' Stand-in for the host's forms runtime. The host runs on the Windows forms runtime, where a modal
' dialog that ends by Hide or by its DialogResult raises FormClosing with CloseReason.None, and only
' a close (Close, the window's close box) gives CloseReason.UserClosing; the plug-in's dialogs tell
' OK from a close by that. Mono gives UserClosing for all three, so the host lets a modal dialog's
' closing events carry UserClosing only while a close message is handled.
Imports System.Reflection

Public NotInheritable Class FormsRuntime

    Private Shared s_patched As Boolean
    <ThreadStatic> Private Shared s_closeMessages As Integer

    ''' <summary>Patches the runtime once per process.</summary>
    Public Shared Sub Allow()
        If s_patched Then Return
        s_patched = True
        Dim harmony As New HarmonyLib.Harmony("DesktopHost.FormsRuntime")
        Dim wmClose = GetType(Form).GetMethod("WmClose", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim closing = GetType(Form).GetMethod("FireClosingEvents", BindingFlags.NonPublic Or BindingFlags.Instance)
        If wmClose Is Nothing OrElse closing Is Nothing Then Return
        harmony.Patch(wmClose, New HarmonyLib.HarmonyMethod(GetType(FormsRuntime).GetMethod("EnterClose")), New HarmonyLib.HarmonyMethod(GetType(FormsRuntime).GetMethod("LeaveClose")))
        harmony.Patch(closing, New HarmonyLib.HarmonyMethod(GetType(FormsRuntime).GetMethod("Closing")))
    End Sub

    Public Shared Sub EnterClose()
        s_closeMessages += 1
    End Sub

    Public Shared Sub LeaveClose()
        s_closeMessages -= 1
    End Sub

    ''' <summary>Runs before the closing events: a modal dialog ended otherwise than by a close reports no reason.</summary>
    Public Shared Sub Closing(ByVal __instance As Form, ByRef reason As CloseReason)
        If reason = CloseReason.UserClosing AndAlso __instance.Modal AndAlso s_closeMessages = 0 Then reason = CloseReason.None
    End Sub

End Class
