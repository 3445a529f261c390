Namespace HECGeoHMS9
''' <summary>
''' Asks for a folder. The caller sets lblLocation, fldrDlg.SelectedPath and txtLocation before
''' ShowDialog and reads txtLocation afterwards; a cleared shared reference
''' (HMSSelectDirectoryForms.SelectDirectoryForm) means the user cancelled.
''' </summary>
Partial Public Class frmSelectDirectory

    ' True once OK is pressed in the current showing; reset each time the form is shown.
    Private m_ok As Boolean = False

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        If txtLocation.Text <> "" AndAlso System.IO.Directory.Exists(txtLocation.Text) Then
            fldrDlg.SelectedPath = txtLocation.Text
        End If
        If fldrDlg.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
            txtLocation.Text = fldrDlg.SelectedPath
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        m_ok = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        m_ok = False
        Me.Close()
    End Sub

    Private Sub frmSelectDirectory_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Any close other than OK is a cancel: the cleared shared reference tells the caller.
        If Not m_ok AndAlso HMSSelectDirectoryForms.SelectDirectoryForm Is Me Then
            HMSSelectDirectoryForms.SelectDirectoryForm = Nothing
        End If
    End Sub

    Private Sub frmSelectDirectory_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then m_ok = False
    End Sub
End Class
End Namespace
