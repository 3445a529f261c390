Namespace HECGeoHMS9
Partial Public Class frmStreamThreshold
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

    Friend WithEvents lblHeader As System.Windows.Forms.Label
    Friend WithEvents tltpHeader As System.Windows.Forms.ToolTip
    Friend WithEvents lblNumberofCells As System.Windows.Forms.Label
    Friend WithEvents txtNumberofCells As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.tltpHeader = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblNumberofCells = New System.Windows.Forms.Label()
        Me.txtNumberofCells = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblHeader
        '
        Me.lblHeader.Location = New System.Drawing.Point(12, 12)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(260, 20)
        Me.lblHeader.TabIndex = 0
        Me.lblHeader.Text = "Specify Stream Threshold"
        '
        'lblNumberofCells
        '
        Me.lblNumberofCells.Location = New System.Drawing.Point(12, 44)
        Me.lblNumberofCells.Name = "lblNumberofCells"
        Me.lblNumberofCells.Size = New System.Drawing.Size(100, 20)
        Me.lblNumberofCells.TabIndex = 1
        Me.lblNumberofCells.Text = "Number of Cells"
        '
        'txtNumberofCells
        '
        Me.txtNumberofCells.Location = New System.Drawing.Point(120, 42)
        Me.txtNumberofCells.Name = "txtNumberofCells"
        Me.txtNumberofCells.Size = New System.Drawing.Size(152, 20)
        Me.txtNumberofCells.TabIndex = 2
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(60, 80)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(68, 24)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(144, 80)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(68, 24)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        '
        'frmStreamThreshold
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(284, 118)
        Me.Controls.Add(Me.lblHeader)
        Me.Controls.Add(Me.lblNumberofCells)
        Me.Controls.Add(Me.txtNumberofCells)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmStreamThreshold"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Stream Threshold"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
