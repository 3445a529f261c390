<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Closes each modal dialog or message box that a command opens while it is alive, and keeps its
''' title, or for a message box its message.
''' </summary>
Friend NotInheritable Class DialogWatcher
    Implements IDisposable

    Public ReadOnly Seen As New List(Of String)
    ''' <summary>When set, answers each dialog that is not a message box instead of closing it.</summary>
    Public Answer As Action(Of Form)
    Private ReadOnly m_answered As New HashSet(Of Form)
    Private ReadOnly m_timer As New Timer() With {.Interval = 100}

    Public Sub New()
        AddHandler m_timer.Tick, AddressOf CloseDialogs
        m_timer.Start()
    End Sub

    Private Sub CloseDialogs(ByVal sender As Object, ByVal e As EventArgs)
        ' Only the topmost dialog can take input; one shown over another closes before it.
        Dim dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
        If dialog Is Nothing Then Return
        ' Mono's message box draws its text itself and keeps it in this field.
        Dim message = dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' A dialog is answered once; still open after that, it is closed.
        If Answer Is Nothing OrElse message IsNot Nothing OrElse Not m_answered.Contains(dialog) Then Seen.Add(If(message Is Nothing, dialog.Text, CStr(message.GetValue(dialog))))
        ' The answer runs after this tick, so that a message box it brings up is closed by the next.
        If Answer Is Nothing OrElse message IsNot Nothing OrElse Not m_answered.Add(dialog) Then dialog.Close() Else dialog.BeginInvoke(Answer, dialog)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Dispose()
    End Sub

End Class
