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
    Private ReadOnly m_timer As New Timer() With {.Interval = 100}

    Public Sub New()
        AddHandler m_timer.Tick, AddressOf CloseDialogs
        m_timer.Start()
    End Sub

    Private Sub CloseDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
            ' Mono's message box draws its text itself and keeps it in this field.
            Dim message = dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Seen.Add(If(message Is Nothing, dialog.Text, CStr(message.GetValue(dialog))))
            If Answer Is Nothing OrElse message IsNot Nothing Then dialog.Close() Else Answer(dialog)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_timer.Dispose()
    End Sub

End Class
