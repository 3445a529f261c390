Namespace HECGeoHMS9
''' <summary>
''' Asks where the met file is to be written. The caller presets txtMetFile and reads it back
''' after ShowDialog; a cleared shared reference (HMSMetFileSelectionForms.MetFilePathForm) means
''' the user cancelled.
''' </summary>
Partial Public Class frmMetFileSelection

    ' True once OK is pressed in the current showing; reset each time the form is shown.
    Private m_ok As Boolean = False

    ' Folder the browse dialog opens in when the text box holds no usable path.
    Private m_metPath As String

    Public Sub New(ByVal metPath As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        m_metPath = metPath
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Using dlg As New System.Windows.Forms.SaveFileDialog
            dlg.Filter = "Met files (*.met)|*.met"
            dlg.DefaultExt = "met"
            ' The callers ask about overwriting themselves.
            dlg.OverwritePrompt = False
            Dim folder As String = ""
            Try
                If txtMetFile.Text <> "" Then
                    folder = System.IO.Path.GetDirectoryName(txtMetFile.Text)
                    dlg.FileName = System.IO.Path.GetFileName(txtMetFile.Text)
                End If
            Catch ex As Exception
            End Try
            If folder = "" OrElse Not System.IO.Directory.Exists(folder) Then folder = m_metPath
            If folder <> "" AndAlso System.IO.Directory.Exists(folder) Then dlg.InitialDirectory = folder
            If dlg.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                txtMetFile.Text = dlg.FileName
            End If
        End Using
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        m_ok = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        m_ok = False
        Me.Close()
    End Sub

    Private Sub frmMetFileSelection_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Any close other than OK is a cancel: the cleared shared reference tells the caller.
        If Not m_ok AndAlso HMSMetFileSelectionForms.MetFilePathForm Is Me Then
            HMSMetFileSelectionForms.MetFilePathForm = Nothing
        End If
    End Sub

    Private Sub frmMetFileSelection_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then m_ok = False
    End Sub
End Class
End Namespace
