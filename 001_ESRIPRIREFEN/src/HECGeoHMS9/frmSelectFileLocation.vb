Namespace HECGeoHMS9
''' <summary>
''' Asks for an existing file. The caller sets lblLocation and the filter and title of fileDlg
''' before ShowDialog and reads txtLocation afterwards; a cleared shared reference
''' (HMSSelectFileForms.SelectFileLocation) means the user cancelled.
''' </summary>
Partial Public Class frmSelectFileLocation

    ' True once OK is pressed in the current showing; reset each time the form is shown.
    Private m_ok As Boolean = False

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        If fileDlg.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
            txtLocation.Text = fileDlg.FileName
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

    Private Sub frmSelectFileLocation_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Any close other than OK is a cancel: the cleared shared reference tells the caller.
        If Not m_ok AndAlso HMSSelectFileForms.SelectFileLocation Is Me Then
            HMSSelectFileForms.SelectFileLocation = Nothing
        End If
    End Sub

    Private Sub frmSelectFileLocation_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then m_ok = False
    End Sub
End Class
End Namespace
