Namespace HECGeoHMS9
Partial Class frmCreateCrossSections
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents lblXsectionTemplateTable As System.Windows.Forms.Label
    Friend WithEvents cmbXSectionTemplateTable As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbStaNameCriteria As System.Windows.Forms.ComboBox
    Friend WithEvents lblWidthCriteria As System.Windows.Forms.Label
    Friend WithEvents lblStaNameCriteria As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents cmbWidthCriteria As System.Windows.Forms.ComboBox
    Friend WithEvents lblStaValueCriteria As System.Windows.Forms.Label
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cmbXSectionTemplateTable = New System.Windows.Forms.ComboBox
        Me.lblXsectionTemplateTable = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmbStaNameCriteria = New System.Windows.Forms.ComboBox
        Me.lblWidthCriteria = New System.Windows.Forms.Label
        Me.lblStaNameCriteria = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.cmbWidthCriteria = New System.Windows.Forms.ComboBox
        Me.lblStaValueCriteria = New System.Windows.Forms.Label
        Me.btnHelp = New System.Windows.Forms.Button
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.GroupBox2)
        Me.GroupBox1.Controls.Add(Me.lblXsectionTemplateTable)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.cmbStaNameCriteria)
        Me.GroupBox1.Controls.Add(Me.cmbXSectionTemplateTable)
        Me.GroupBox1.Controls.Add(Me.lblWidthCriteria)
        Me.GroupBox1.Controls.Add(Me.lblStaNameCriteria)
        Me.GroupBox1.Controls.Add(Me.btnOK)
        Me.GroupBox1.Controls.Add(Me.btnCancel)
        Me.GroupBox1.Controls.Add(Me.cmbWidthCriteria)
        Me.GroupBox1.Controls.Add(Me.lblStaValueCriteria)
        Me.GroupBox1.Controls.Add(Me.btnHelp)
        Me.GroupBox1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.GroupBox1.Font = New System.Drawing.Font("Arial", 8.0!)
        Me.GroupBox1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.GroupBox1.Location = New System.Drawing.Point(2, 4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(394, 282)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'GroupBox2
        '
        Me.GroupBox2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.GroupBox2.Font = New System.Drawing.Font("Arial", 8.0!)
        Me.GroupBox2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.GroupBox2.Location = New System.Drawing.Point(0, 20)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(376, 16)
        Me.GroupBox2.TabIndex = 40
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "GroupBox2"
        '
        'cmbXSectionTemplateTable
        '
        Me.cmbXSectionTemplateTable.BackColor = System.Drawing.Color.WhiteSmoke
        Me.cmbXSectionTemplateTable.Location = New System.Drawing.Point(207, 44)
        Me.cmbXSectionTemplateTable.Name = "cmbXSectionTemplateTable"
        Me.cmbXSectionTemplateTable.Size = New System.Drawing.Size(144, 21)
        Me.cmbXSectionTemplateTable.TabIndex = 0
        Me.cmbXSectionTemplateTable.Tag = """Select XSection Template Table"""
        '
        'lblXsectionTemplateTable
        '
        Me.lblXsectionTemplateTable.Location = New System.Drawing.Point(13, 36)
        Me.lblXsectionTemplateTable.Name = "lblXsectionTemplateTable"
        Me.lblXsectionTemplateTable.Size = New System.Drawing.Size(107, 40)
        Me.lblXsectionTemplateTable.TabIndex = 1
        Me.lblXsectionTemplateTable.Text = "HMS Project XSection Template Table: "
        '
        'Label1
        '
        Me.Label1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.0!)
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(16, 104)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 16)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Cross Sections:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cmbStaNameCriteria
        '
        Me.cmbStaNameCriteria.BackColor = System.Drawing.Color.WhiteSmoke
        Me.cmbStaNameCriteria.Location = New System.Drawing.Point(128, 100)
        Me.cmbStaNameCriteria.Name = "cmbStaNameCriteria"
        Me.cmbStaNameCriteria.Size = New System.Drawing.Size(77, 24)
        Me.cmbStaNameCriteria.TabIndex = 2
        '
        'lblWidthCriteria
        '
        Me.lblWidthCriteria.Location = New System.Drawing.Point(16, 160)
        Me.lblWidthCriteria.Name = "lblWidthCriteria"
        Me.lblWidthCriteria.Size = New System.Drawing.Size(104, 16)
        Me.lblWidthCriteria.TabIndex = 11
        Me.lblWidthCriteria.Text = "Widths  Using:"
        Me.lblWidthCriteria.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblStaNameCriteria
        '
        Me.lblStaNameCriteria.Location = New System.Drawing.Point(16, 72)
        Me.lblStaNameCriteria.Name = "lblStaNameCriteria"
        Me.lblStaNameCriteria.Size = New System.Drawing.Size(104, 16)
        Me.lblStaNameCriteria.TabIndex = 3
        Me.lblStaNameCriteria.Text = "Station name criteria:"
        Me.lblStaNameCriteria.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnOK
        '
        Me.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOK.Location = New System.Drawing.Point(240, 220)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(72, 25)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCancel.Location = New System.Drawing.Point(320, 220)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 25)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Cancel"
        '
        'cmbWidthCriteria
        '
        Me.cmbWidthCriteria.BackColor = System.Drawing.Color.WhiteSmoke
        Me.cmbWidthCriteria.Location = New System.Drawing.Point(128, 156)
        Me.cmbWidthCriteria.Name = "cmbWidthCriteria"
        Me.cmbWidthCriteria.Size = New System.Drawing.Size(80, 21)
        Me.cmbWidthCriteria.TabIndex = 5
        Me.cmbWidthCriteria.Text = "Feet"
        '
        'lblStaValueCriteria
        '
        Me.lblStaValueCriteria.Location = New System.Drawing.Point(16, 128)
        Me.lblStaValueCriteria.Name = "lblStaValueCriteria"
        Me.lblStaValueCriteria.Size = New System.Drawing.Size(104, 16)
        Me.lblStaValueCriteria.TabIndex = 9
        Me.lblStaValueCriteria.Text = "Distances interval:"
        Me.lblStaValueCriteria.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnHelp
        '
        Me.btnHelp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnHelp.Location = New System.Drawing.Point(283, 253)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(72, 25)
        Me.btnHelp.TabIndex = 8
        Me.btnHelp.Text = "Help"
        '
        'frmCreateCrossSections
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(398, 287)
        Me.Controls.Add(Me.GroupBox1)
        Me.Font = New System.Drawing.Font("Arial", 7.0!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Location = New System.Drawing.Point(336, 1)
        Me.Name = "frmCreateCrossSections"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Tag = """Frame1"""
        Me.Text = """Generate Cross Sections Along Flowline"""
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
