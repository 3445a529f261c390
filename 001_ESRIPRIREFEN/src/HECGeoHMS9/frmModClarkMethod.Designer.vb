Namespace HECGeoHMS9
Partial Public Class frmModClarkMethod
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

    Friend WithEvents grpMethod As System.Windows.Forms.GroupBox
    Friend WithEvents optSHG As System.Windows.Forms.RadioButton
    Friend WithEvents optHRAP As System.Windows.Forms.RadioButton
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grpMethod = New System.Windows.Forms.GroupBox()
        Me.optSHG = New System.Windows.Forms.RadioButton()
        Me.optHRAP = New System.Windows.Forms.RadioButton()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.grpMethod.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpMethod
        '
        Me.grpMethod.Controls.Add(Me.optSHG)
        Me.grpMethod.Controls.Add(Me.optHRAP)
        Me.grpMethod.Location = New System.Drawing.Point(12, 8)
        Me.grpMethod.Name = "grpMethod"
        Me.grpMethod.Size = New System.Drawing.Size(220, 76)
        Me.grpMethod.TabIndex = 0
        Me.grpMethod.TabStop = False
        Me.grpMethod.Text = "Grid System"
        '
        'optSHG
        '
        Me.optSHG.Checked = True
        Me.optSHG.Location = New System.Drawing.Point(16, 20)
        Me.optSHG.Name = "optSHG"
        Me.optSHG.Size = New System.Drawing.Size(180, 20)
        Me.optSHG.TabIndex = 0
        Me.optSHG.TabStop = True
        Me.optSHG.Text = "SHG"
        '
        'optHRAP
        '
        Me.optHRAP.Location = New System.Drawing.Point(16, 46)
        Me.optHRAP.Name = "optHRAP"
        Me.optHRAP.Size = New System.Drawing.Size(180, 20)
        Me.optHRAP.TabIndex = 1
        Me.optHRAP.Text = "HRAP"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(46, 96)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(68, 24)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(130, 96)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(68, 24)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        '
        'frmModClarkMethod
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(244, 134)
        Me.Controls.Add(Me.grpMethod)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmModClarkMethod"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Grid Cell Method"
        Me.grpMethod.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
