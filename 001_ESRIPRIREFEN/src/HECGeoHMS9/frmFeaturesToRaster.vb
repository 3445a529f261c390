Namespace HECGeoHMS9
''' <summary>
''' Lists the feature-to-raster conversions to run. Each grid row holds the parameter layer tag
''' (column 0), the input features (column 1), the value field (column 2) and the output raster
''' name (column 3). The last grid row is the empty new-entry row. The reference raster and cell
''' size are optional.
''' </summary>
Partial Public Class frmFeaturesToRaster

    ' True once OK is pressed in the current showing; reset each time the form is shown.
    Private m_ok As Boolean = False

    ' Parameter fields whose APLAYER tags are offered in column 0. Set by the caller before the
    ' form is first shown.
    Public Shared m_paramFields As ApFramework9.ApFields

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub frmFeaturesToRaster_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        colLayerTag.Items.Clear()
        If m_paramFields Is Nothing Then Exit Sub

        Dim layerTag As String
        For Each paramField As ApFramework9.ApField In m_paramFields
            layerTag = ""
            Try
                layerTag = paramField.GetAdditionalParams().GetValueString("APLAYER")
            Catch ex As Exception
            End Try
            If layerTag <> "" AndAlso Not colLayerTag.Items.Contains(layerTag) Then
                colLayerTag.Items.Add(layerTag)
            End If
        Next
    End Sub

    ' A newly chosen layer tag also becomes the output raster name when none is given yet.
    Private Sub dgrdFeatures_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgrdFeatures.CellValueChanged
        If e.RowIndex < 0 OrElse e.ColumnIndex <> 0 Then Exit Sub
        Dim row As System.Windows.Forms.DataGridViewRow = dgrdFeatures.Rows(e.RowIndex)
        If row.Cells(3).Value Is Nothing OrElse CStr(row.Cells(3).Value) = "" Then
            row.Cells(3).Value = row.Cells(0).Value
        End If
    End Sub

    ' Commits a combo box choice at once so CellValueChanged fires.
    Private Sub dgrdFeatures_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgrdFeatures.CurrentCellDirtyStateChanged
        If dgrdFeatures.IsCurrentCellDirty AndAlso dgrdFeatures.CurrentCell.ColumnIndex = 0 Then
            dgrdFeatures.CommitEdit(System.Windows.Forms.DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        dgrdFeatures.EndEdit()
        m_ok = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        m_ok = False
        Me.Close()
    End Sub

    Private Sub frmFeaturesToRaster_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Any close other than OK is a cancel: the cleared shared reference tells the caller.
        If Not m_ok AndAlso HMSFeaturesToRasterForms.FeaturesSelection Is Me Then
            HMSFeaturesToRasterForms.FeaturesSelection = Nothing
        End If
    End Sub

    Private Sub frmFeaturesToRaster_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then m_ok = False
    End Sub
End Class
End Namespace
