' Stand-in for the text viewer (notepad) that the plug-in starts with Shell("notepad ""file"""):
' it shows the file named on its command line, read-only, in a plain window.
Module Program

    Sub Main(ByVal args As String())
        Dim file = String.Join(" ", args).Trim(""""c)
        Dim text = If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        Dim viewer As New Form() With {.Text = IO.Path.GetFileName(file) & " - notepad", .Width = 640, .Height = 480}
        viewer.Controls.Add(New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Fill, .Text = text})
        Application.Run(viewer)
    End Sub

End Module
