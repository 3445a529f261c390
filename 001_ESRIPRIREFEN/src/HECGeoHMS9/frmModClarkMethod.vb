Namespace HECGeoHMS9
''' <summary>
''' Lets the user choose the grid system for the gridded transform: SHG or HRAP. The caller reads
''' optSHG, optHRAP and m_sr through the shared reference
''' (HMSModClarkMethodForms.ModClarkMethodForm); a cleared reference means the user cancelled.
''' </summary>
Partial Public Class frmModClarkMethod

    ' True once OK is pressed in the current showing; reset each time the form is shown.
    Private m_ok As Boolean = False

    ' Spatial reference for the grid cells, as given to the constructor.
    Public m_sr As ESRI.ArcGIS.Geometry.ISpatialReference

    Public Sub New(ByVal spatialReference As ESRI.ArcGIS.Geometry.ISpatialReference)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        m_sr = spatialReference
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        m_ok = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        m_ok = False
        Me.Close()
    End Sub

    Private Sub frmModClarkMethod_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Any close other than OK is a cancel: the cleared shared reference tells the caller.
        If Not m_ok AndAlso HMSModClarkMethodForms.ModClarkMethodForm Is Me Then
            HMSModClarkMethodForms.ModClarkMethodForm = Nothing
        End If
    End Sub

    Private Sub frmModClarkMethod_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then m_ok = False
    End Sub
End Class
End Namespace
