Namespace HECGeoHMS9
''' <summary>
''' Collects what the HMS project needs: the project folder, the met, basin and gage files, the run
''' name, the start and end of the run and the time interval in minutes. The caller reads bOK and
''' the controls after ShowDialog.
''' </summary>
Partial Public Class frmCreateHMSProject

    ' True only after OK in this showing.
    Public bOK As Boolean = False

    ' Folder where the met, basin and gage files were written; used to preset the file boxes.
    Private m_rasterPath As String

    ''' <summary>
    ''' rasterPath is the folder that holds the generated met, basin and gage files. The first file
    ''' of each kind found there is preset, and the project folder is preset to its HMS subfolder.
    ''' </summary>
    Public Sub New(ByVal rasterPath As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        m_rasterPath = rasterPath

        dtStart.Value = System.DateTime.Today
        dtEnd.Value = System.DateTime.Today.AddDays(1)
        cboInterval.SelectedItem = "60"

        If m_rasterPath <> "" AndAlso System.IO.Directory.Exists(m_rasterPath) Then
            txtHMSLocation.Text = System.IO.Path.Combine(m_rasterPath, "HMS")
            txtMetFile.Text = FirstFile("*.met")
            txtBasinFile.Text = FirstFile("*.basin")
            txtGageFile.Text = FirstFile("*.gage")
        End If
    End Sub

    ' Returns the full path of the first file in the raster folder that matches the pattern, or "".
    Private Function FirstFile(ByVal pattern As String) As String
        Dim files() As String = System.IO.Directory.GetFiles(m_rasterPath, pattern)
        If files.Length > 0 Then
            System.Array.Sort(files)
            Return files(0)
        End If
        Return ""
    End Function

    ' Shows an open dialog for one kind of file and puts the chosen path into the text box.
    Private Sub BrowseFile(ByVal target As System.Windows.Forms.TextBox, ByVal filter As String)
        Using dlg As New System.Windows.Forms.OpenFileDialog
            dlg.Filter = filter
            If target.Text <> "" AndAlso System.IO.File.Exists(target.Text) Then
                dlg.InitialDirectory = System.IO.Path.GetDirectoryName(target.Text)
                dlg.FileName = System.IO.Path.GetFileName(target.Text)
            ElseIf m_rasterPath <> "" AndAlso System.IO.Directory.Exists(m_rasterPath) Then
                dlg.InitialDirectory = m_rasterPath
            End If
            If dlg.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                target.Text = dlg.FileName
            End If
        End Using
    End Sub

    Private Sub btnBrowseLocation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseLocation.Click
        Using dlg As New System.Windows.Forms.FolderBrowserDialog
            If txtHMSLocation.Text <> "" AndAlso System.IO.Directory.Exists(txtHMSLocation.Text) Then
                dlg.SelectedPath = txtHMSLocation.Text
            ElseIf m_rasterPath <> "" AndAlso System.IO.Directory.Exists(m_rasterPath) Then
                dlg.SelectedPath = m_rasterPath
            End If
            If dlg.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                txtHMSLocation.Text = dlg.SelectedPath
            End If
        End Using
    End Sub

    Private Sub btnBrowseMet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseMet.Click
        BrowseFile(txtMetFile, "Met files (*.met)|*.met")
    End Sub

    Private Sub btnBrowseBasin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseBasin.Click
        BrowseFile(txtBasinFile, "Basin files (*.basin)|*.basin")
    End Sub

    Private Sub btnBrowseGage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseGage.Click
        BrowseFile(txtGageFile, "Gage files (*.gage)|*.gage")
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bOK = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        bOK = False
        Me.Close()
    End Sub
End Class
End Namespace
