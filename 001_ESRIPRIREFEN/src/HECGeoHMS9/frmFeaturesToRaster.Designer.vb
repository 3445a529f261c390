Namespace HECGeoHMS9
Partial Public Class frmFeaturesToRaster
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents dgrdFeatures As System.Windows.Forms.DataGridView
    Friend WithEvents colLayerTag As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents colInputFeatures As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colValueField As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colOutputName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lblRefRaster As System.Windows.Forms.Label
    Friend WithEvents txtRefRaster As System.Windows.Forms.TextBox
    Friend WithEvents lblCellsize As System.Windows.Forms.Label
    Friend WithEvents txtCellsize As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.dgrdFeatures = New System.Windows.Forms.DataGridView()
        Me.colLayerTag = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.colInputFeatures = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colValueField = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOutputName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblRefRaster = New System.Windows.Forms.Label()
        Me.txtRefRaster = New System.Windows.Forms.TextBox()
        Me.lblCellsize = New System.Windows.Forms.Label()
        Me.txtCellsize = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        CType(Me.dgrdFeatures, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgrdFeatures
        '
        Me.dgrdFeatures.AllowUserToAddRows = True
        Me.dgrdFeatures.AllowUserToDeleteRows = True
        Me.dgrdFeatures.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgrdFeatures.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colLayerTag, Me.colInputFeatures, Me.colValueField, Me.colOutputName})
        Me.dgrdFeatures.Location = New System.Drawing.Point(12, 12)
        Me.dgrdFeatures.Name = "dgrdFeatures"
        Me.dgrdFeatures.Size = New System.Drawing.Size(560, 180)
        Me.dgrdFeatures.TabIndex = 0
        '
        'colLayerTag
        '
        Me.colLayerTag.HeaderText = "Parameter Layer"
        Me.colLayerTag.Name = "colLayerTag"
        Me.colLayerTag.Width = 120
        '
        'colInputFeatures
        '
        Me.colInputFeatures.HeaderText = "Input Features"
        Me.colInputFeatures.Name = "colInputFeatures"
        Me.colInputFeatures.Width = 180
        '
        'colValueField
        '
        Me.colValueField.HeaderText = "Value Field"
        Me.colValueField.Name = "colValueField"
        Me.colValueField.Width = 100
        '
        'colOutputName
        '
        Me.colOutputName.HeaderText = "Output Raster"
        Me.colOutputName.Name = "colOutputName"
        Me.colOutputName.Width = 110
        '
        'lblRefRaster
        '
        Me.lblRefRaster.Location = New System.Drawing.Point(12, 206)
        Me.lblRefRaster.Name = "lblRefRaster"
        Me.lblRefRaster.Size = New System.Drawing.Size(110, 20)
        Me.lblRefRaster.TabIndex = 1
        Me.lblRefRaster.Text = "Reference Raster"
        '
        'txtRefRaster
        '
        Me.txtRefRaster.Location = New System.Drawing.Point(128, 204)
        Me.txtRefRaster.Name = "txtRefRaster"
        Me.txtRefRaster.Size = New System.Drawing.Size(444, 20)
        Me.txtRefRaster.TabIndex = 2
        '
        'lblCellsize
        '
        Me.lblCellsize.Location = New System.Drawing.Point(12, 236)
        Me.lblCellsize.Name = "lblCellsize"
        Me.lblCellsize.Size = New System.Drawing.Size(110, 20)
        Me.lblCellsize.TabIndex = 3
        Me.lblCellsize.Text = "Cell Size"
        '
        'txtCellsize
        '
        Me.txtCellsize.Location = New System.Drawing.Point(128, 234)
        Me.txtCellsize.Name = "txtCellsize"
        Me.txtCellsize.Size = New System.Drawing.Size(120, 20)
        Me.txtCellsize.TabIndex = 4
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(216, 272)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(68, 24)
        Me.btnOK.TabIndex = 5
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(300, 272)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(68, 24)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        '
        'frmFeaturesToRaster
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(584, 310)
        Me.Controls.Add(Me.dgrdFeatures)
        Me.Controls.Add(Me.lblRefRaster)
        Me.Controls.Add(Me.txtRefRaster)
        Me.Controls.Add(Me.lblCellsize)
        Me.Controls.Add(Me.txtCellsize)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFeaturesToRaster"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Features to Raster"
        CType(Me.dgrdFeatures, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
