' Stand-in for the desktop GIS host program: it makes the application object, loads the plug-in's
' toolbar into a window and hands the user's clicks to the plug-in's commands and tools.
Module Program

    <STAThread()>
    Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Application.Run(New MainForm(New HostApplication()))
    End Sub

End Module
