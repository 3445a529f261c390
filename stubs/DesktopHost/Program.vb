' Stand-in for the desktop GIS host program: it makes the application object, adds the data named
' on its command line to the map, loads the plug-in's toolbar into a window and hands the user's
' clicks to the plug-in's commands and tools. An argument ending in .mxd names the document, which
' is saved there at the start.
Module Program

    <STAThread()>
    Sub Main(ByVal args As String())
        Dim paths As String() = Array.ConvertAll(args, Function(a) IO.Path.GetFullPath(a))
        ' The plug-in reads its configuration beside itself through paths relative to the working folder.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Application.EnableVisualStyles()
        Dim app As New HostApplication()
        For Each path As String In paths
            If Not path.EndsWith(".mxd", StringComparison.OrdinalIgnoreCase) Then app.HostDocument.AddData(path)
        Next
        For Each path As String In paths
            If path.EndsWith(".mxd", StringComparison.OrdinalIgnoreCase) Then app.HostDocument.Save(path)
        Next
        Application.Run(New MainForm(app))
    End Sub

End Module
