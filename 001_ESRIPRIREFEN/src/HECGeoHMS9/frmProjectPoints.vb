Namespace HECGeoHMS9
''' <summary>
''' Asks for the name and description of a new project point. The caller presets both text boxes,
''' shows the form modally and reads bOk, txtPointName and txtDescription afterwards.
''' </summary>
Partial Public Class frmProjectPoints

    ' True only after OK in this showing.
    Public bOk As Boolean = False

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Presets the point name and description.
    ''' </summary>
    Public Sub setNameDesc(ByVal pointName As String, ByVal description As String)
        txtPointName.Text = pointName
        txtDescription.Text = description
    End Sub

    ''' <summary>
    ''' Sets the form caption.
    ''' </summary>
    Public Sub setTitle(ByVal title As String)
        Me.Text = title
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bOk = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        bOk = False
        Me.Close()
    End Sub
End Class
End Namespace
