Namespace HECGeoHMS9
''' <summary>
''' Modeless board that shows one message. The caller sets the caption, shows the form and then
''' puts the text into lblMessage.
''' </summary>
Partial Public Class frmDisplayBoard

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
End Class
End Namespace
