Namespace HECGeoHMS9
Partial Public Class frmTerrainPreProSelection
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

    Friend WithEvents lblMethods As System.Windows.Forms.Label
    Friend WithEvents cboMethods As System.Windows.Forms.ComboBox
    Friend WithEvents lblCells As System.Windows.Forms.Label
    Friend WithEvents txtCells As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblMethods = New System.Windows.Forms.Label()
        Me.cboMethods = New System.Windows.Forms.ComboBox()
        Me.lblCells = New System.Windows.Forms.Label()
        Me.txtCells = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblMethods
        '
        Me.lblMethods.Location = New System.Drawing.Point(12, 16)
        Me.lblMethods.Name = "lblMethods"
        Me.lblMethods.Size = New System.Drawing.Size(100, 20)
        Me.lblMethods.TabIndex = 0
        Me.lblMethods.Text = "Method"
        '
        'cboMethods
        '
        Me.cboMethods.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMethods.Location = New System.Drawing.Point(120, 14)
        Me.cboMethods.Name = "cboMethods"
        Me.cboMethods.Size = New System.Drawing.Size(220, 21)
        Me.cboMethods.Sorted = True
        Me.cboMethods.TabIndex = 1
        '
        'lblCells
        '
        Me.lblCells.Location = New System.Drawing.Point(12, 48)
        Me.lblCells.Name = "lblCells"
        Me.lblCells.Size = New System.Drawing.Size(100, 20)
        Me.lblCells.TabIndex = 2
        Me.lblCells.Text = "Threshold (cells)"
        '
        'txtCells
        '
        Me.txtCells.Location = New System.Drawing.Point(120, 46)
        Me.txtCells.Name = "txtCells"
        Me.txtCells.Size = New System.Drawing.Size(120, 20)
        Me.txtCells.TabIndex = 3
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(96, 84)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(68, 24)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(180, 84)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(68, 24)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        '
        'frmTerrainPreProSelection
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(352, 122)
        Me.Controls.Add(Me.lblMethods)
        Me.Controls.Add(Me.cboMethods)
        Me.Controls.Add(Me.lblCells)
        Me.Controls.Add(Me.txtCells)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmTerrainPreProSelection"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Terrain Preprocessing"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
