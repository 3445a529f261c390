Namespace HECGeoHMS9
Partial Public Class frmHMSElementList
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

    Friend WithEvents cboElements As System.Windows.Forms.ComboBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cboElements = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'cboElements
        '
        Me.cboElements.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboElements.Location = New System.Drawing.Point(0, 0)
        Me.cboElements.Name = "cboElements"
        Me.cboElements.Size = New System.Drawing.Size(120, 21)
        Me.cboElements.TabIndex = 0
        '
        'frmHMSElementList
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(120, 21)
        Me.Controls.Add(Me.cboElements)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmHMSElementList"
        Me.ShowInTaskbar = False
        Me.Text = "HMS Elements"
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
