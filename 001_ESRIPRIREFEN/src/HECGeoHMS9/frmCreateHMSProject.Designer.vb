Namespace HECGeoHMS9
Partial Public Class frmCreateHMSProject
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

    Friend WithEvents lblHMSLocation As System.Windows.Forms.Label
    Friend WithEvents txtHMSLocation As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseLocation As System.Windows.Forms.Button
    Friend WithEvents lblMetFile As System.Windows.Forms.Label
    Friend WithEvents txtMetFile As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseMet As System.Windows.Forms.Button
    Friend WithEvents lblBasinFile As System.Windows.Forms.Label
    Friend WithEvents txtBasinFile As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseBasin As System.Windows.Forms.Button
    Friend WithEvents lblGageFile As System.Windows.Forms.Label
    Friend WithEvents txtGageFile As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseGage As System.Windows.Forms.Button
    Friend WithEvents lblRunName As System.Windows.Forms.Label
    Friend WithEvents txtRunName As System.Windows.Forms.TextBox
    Friend WithEvents lblStart As System.Windows.Forms.Label
    Friend WithEvents dtStart As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblEnd As System.Windows.Forms.Label
    Friend WithEvents dtEnd As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblInterval As System.Windows.Forms.Label
    Friend WithEvents cboInterval As System.Windows.Forms.ComboBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblHMSLocation = New System.Windows.Forms.Label()
        Me.txtHMSLocation = New System.Windows.Forms.TextBox()
        Me.btnBrowseLocation = New System.Windows.Forms.Button()
        Me.lblMetFile = New System.Windows.Forms.Label()
        Me.txtMetFile = New System.Windows.Forms.TextBox()
        Me.btnBrowseMet = New System.Windows.Forms.Button()
        Me.lblBasinFile = New System.Windows.Forms.Label()
        Me.txtBasinFile = New System.Windows.Forms.TextBox()
        Me.btnBrowseBasin = New System.Windows.Forms.Button()
        Me.lblGageFile = New System.Windows.Forms.Label()
        Me.txtGageFile = New System.Windows.Forms.TextBox()
        Me.btnBrowseGage = New System.Windows.Forms.Button()
        Me.lblRunName = New System.Windows.Forms.Label()
        Me.txtRunName = New System.Windows.Forms.TextBox()
        Me.lblStart = New System.Windows.Forms.Label()
        Me.dtStart = New System.Windows.Forms.DateTimePicker()
        Me.lblEnd = New System.Windows.Forms.Label()
        Me.dtEnd = New System.Windows.Forms.DateTimePicker()
        Me.lblInterval = New System.Windows.Forms.Label()
        Me.cboInterval = New System.Windows.Forms.ComboBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblHMSLocation
        '
        Me.lblHMSLocation.Location = New System.Drawing.Point(12, 16)
        Me.lblHMSLocation.Name = "lblHMSLocation"
        Me.lblHMSLocation.Size = New System.Drawing.Size(112, 20)
        Me.lblHMSLocation.TabIndex = 0
        Me.lblHMSLocation.Text = "Project Folder"
        '
        'txtHMSLocation
        '
        Me.txtHMSLocation.Location = New System.Drawing.Point(130, 14)
        Me.txtHMSLocation.Name = "txtHMSLocation"
        Me.txtHMSLocation.Size = New System.Drawing.Size(300, 20)
        Me.txtHMSLocation.TabIndex = 1
        '
        'btnBrowseLocation
        '
        Me.btnBrowseLocation.Location = New System.Drawing.Point(436, 13)
        Me.btnBrowseLocation.Name = "btnBrowseLocation"
        Me.btnBrowseLocation.Size = New System.Drawing.Size(28, 22)
        Me.btnBrowseLocation.TabIndex = 2
        Me.btnBrowseLocation.Text = "..."
        '
        'lblMetFile
        '
        Me.lblMetFile.Location = New System.Drawing.Point(12, 46)
        Me.lblMetFile.Name = "lblMetFile"
        Me.lblMetFile.Size = New System.Drawing.Size(112, 20)
        Me.lblMetFile.TabIndex = 3
        Me.lblMetFile.Text = "Met File"
        '
        'txtMetFile
        '
        Me.txtMetFile.Location = New System.Drawing.Point(130, 44)
        Me.txtMetFile.Name = "txtMetFile"
        Me.txtMetFile.Size = New System.Drawing.Size(300, 20)
        Me.txtMetFile.TabIndex = 4
        '
        'btnBrowseMet
        '
        Me.btnBrowseMet.Location = New System.Drawing.Point(436, 43)
        Me.btnBrowseMet.Name = "btnBrowseMet"
        Me.btnBrowseMet.Size = New System.Drawing.Size(28, 22)
        Me.btnBrowseMet.TabIndex = 5
        Me.btnBrowseMet.Text = "..."
        '
        'lblBasinFile
        '
        Me.lblBasinFile.Location = New System.Drawing.Point(12, 76)
        Me.lblBasinFile.Name = "lblBasinFile"
        Me.lblBasinFile.Size = New System.Drawing.Size(112, 20)
        Me.lblBasinFile.TabIndex = 6
        Me.lblBasinFile.Text = "Basin File"
        '
        'txtBasinFile
        '
        Me.txtBasinFile.Location = New System.Drawing.Point(130, 74)
        Me.txtBasinFile.Name = "txtBasinFile"
        Me.txtBasinFile.Size = New System.Drawing.Size(300, 20)
        Me.txtBasinFile.TabIndex = 7
        '
        'btnBrowseBasin
        '
        Me.btnBrowseBasin.Location = New System.Drawing.Point(436, 73)
        Me.btnBrowseBasin.Name = "btnBrowseBasin"
        Me.btnBrowseBasin.Size = New System.Drawing.Size(28, 22)
        Me.btnBrowseBasin.TabIndex = 8
        Me.btnBrowseBasin.Text = "..."
        '
        'lblGageFile
        '
        Me.lblGageFile.Location = New System.Drawing.Point(12, 106)
        Me.lblGageFile.Name = "lblGageFile"
        Me.lblGageFile.Size = New System.Drawing.Size(112, 20)
        Me.lblGageFile.TabIndex = 9
        Me.lblGageFile.Text = "Gage File"
        '
        'txtGageFile
        '
        Me.txtGageFile.Location = New System.Drawing.Point(130, 104)
        Me.txtGageFile.Name = "txtGageFile"
        Me.txtGageFile.Size = New System.Drawing.Size(300, 20)
        Me.txtGageFile.TabIndex = 10
        '
        'btnBrowseGage
        '
        Me.btnBrowseGage.Location = New System.Drawing.Point(436, 103)
        Me.btnBrowseGage.Name = "btnBrowseGage"
        Me.btnBrowseGage.Size = New System.Drawing.Size(28, 22)
        Me.btnBrowseGage.TabIndex = 11
        Me.btnBrowseGage.Text = "..."
        '
        'lblRunName
        '
        Me.lblRunName.Location = New System.Drawing.Point(12, 136)
        Me.lblRunName.Name = "lblRunName"
        Me.lblRunName.Size = New System.Drawing.Size(112, 20)
        Me.lblRunName.TabIndex = 12
        Me.lblRunName.Text = "Run Name"
        '
        'txtRunName
        '
        Me.txtRunName.Text = "Run1"
        Me.txtRunName.Location = New System.Drawing.Point(130, 134)
        Me.txtRunName.Name = "txtRunName"
        Me.txtRunName.Size = New System.Drawing.Size(200, 20)
        Me.txtRunName.TabIndex = 13
        '
        'lblStart
        '
        Me.lblStart.Location = New System.Drawing.Point(12, 166)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Size = New System.Drawing.Size(112, 20)
        Me.lblStart.TabIndex = 14
        Me.lblStart.Text = "Start"
        '
        'dtStart
        '
        Me.dtStart.CustomFormat = "dd MMM yyyy HH:mm"
        Me.dtStart.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtStart.Location = New System.Drawing.Point(130, 164)
        Me.dtStart.Name = "dtStart"
        Me.dtStart.Size = New System.Drawing.Size(200, 20)
        Me.dtStart.TabIndex = 15
        '
        'lblEnd
        '
        Me.lblEnd.Location = New System.Drawing.Point(12, 196)
        Me.lblEnd.Name = "lblEnd"
        Me.lblEnd.Size = New System.Drawing.Size(112, 20)
        Me.lblEnd.TabIndex = 16
        Me.lblEnd.Text = "End"
        '
        'dtEnd
        '
        Me.dtEnd.CustomFormat = "dd MMM yyyy HH:mm"
        Me.dtEnd.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtEnd.Location = New System.Drawing.Point(130, 194)
        Me.dtEnd.Name = "dtEnd"
        Me.dtEnd.Size = New System.Drawing.Size(200, 20)
        Me.dtEnd.TabIndex = 17
        '
        'lblInterval
        '
        Me.lblInterval.Location = New System.Drawing.Point(12, 226)
        Me.lblInterval.Name = "lblInterval"
        Me.lblInterval.Size = New System.Drawing.Size(112, 20)
        Me.lblInterval.TabIndex = 18
        Me.lblInterval.Text = "Time Interval (min)"
        '
        'cboInterval
        '
        Me.cboInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInterval.Items.AddRange(New Object() {"1", "2", "3", "4", "5", "6", "10", "12", "15", "20", "30", "60", "120", "180", "240", "360", "480", "720", "1440"})
        Me.cboInterval.Location = New System.Drawing.Point(130, 224)
        Me.cboInterval.Name = "cboInterval"
        Me.cboInterval.Size = New System.Drawing.Size(80, 20)
        Me.cboInterval.TabIndex = 19
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(164, 262)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(68, 24)
        Me.btnOK.TabIndex = 20
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(244, 262)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(68, 24)
        Me.btnCancel.TabIndex = 21
        Me.btnCancel.Text = "Cancel"
        '
        'frmCreateHMSProject
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(476, 300)
        Me.Controls.Add(Me.lblHMSLocation)
        Me.Controls.Add(Me.txtHMSLocation)
        Me.Controls.Add(Me.btnBrowseLocation)
        Me.Controls.Add(Me.lblMetFile)
        Me.Controls.Add(Me.txtMetFile)
        Me.Controls.Add(Me.btnBrowseMet)
        Me.Controls.Add(Me.lblBasinFile)
        Me.Controls.Add(Me.txtBasinFile)
        Me.Controls.Add(Me.btnBrowseBasin)
        Me.Controls.Add(Me.lblGageFile)
        Me.Controls.Add(Me.txtGageFile)
        Me.Controls.Add(Me.btnBrowseGage)
        Me.Controls.Add(Me.lblRunName)
        Me.Controls.Add(Me.txtRunName)
        Me.Controls.Add(Me.lblStart)
        Me.Controls.Add(Me.dtStart)
        Me.Controls.Add(Me.lblEnd)
        Me.Controls.Add(Me.dtEnd)
        Me.Controls.Add(Me.lblInterval)
        Me.Controls.Add(Me.cboInterval)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCreateHMSProject"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Create HMS Project"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
