Imports DesktopHost

Public Class LauncherTests

    ''' <summary>
    ''' Builds a fresh host form over the shared test application while a watcher runs. It clicks
    ''' the first menu item whose text equals caption and returns what the watcher recorded. First
    ''' throws when no item has that caption, and both objects are disposed on leaving.
    ''' </summary>
    Private Shared Function Click(ByVal caption As String) As List(Of String)
        Using host As New MainForm(TestHost.App), watcher As New DialogWatcher()
            HostStartTests.MenuItems(host).First(Function(i) i.Text = caption).PerformClick()
            Return watcher.Seen
        End Using
    End Function

    <Fact>
    Public Sub FlowDirectionOpensTheToolItNames()
        Assert.Equal({"Flowdirection_archydro"}, Click("Flow Direction"))
    End Sub

    <Fact>
    Public Sub HelpOpensTheConfiguredHelpPage()
        Using host As New MainForm(TestHost.App), watcher As New DialogWatcher()
            host.ToolBar.Items.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Help").PerformClick()
            Assert.Empty(watcher.Seen)
        End Using
        ' The help page is not something the watcher records, so it is looked up among the open
        ' forms after the host is gone. Single fails if no open form, or more than one, carries
        ' that title.
        Dim page = Application.OpenForms.Cast(Of Form)().Single(Function(f) f.Text = "PluginHelp.htm")
        Dim text = page.Controls(0).Text
        page.Close()
        Assert.Contains("Data Management", text)
    End Sub

End Class
