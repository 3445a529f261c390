Namespace HECGeoHMS9
''' <summary>
''' Asks for a threshold as a number of cells. The caller may change lblHeader, its tooltip
''' (tltpHeader) and the caption, and reads txtNumberofCells through the shared reference
''' (HMSThresholdForms.ThresholdForm); a cleared reference means the user cancelled.
''' </summary>
Partial Public Class frmStreamThreshold

    ' True once OK is pressed in the current showing; reset each time the form is shown.
    Private m_ok As Boolean = False

    ''' <summary>
    ''' numberOfCells is the threshold offered, shown as a whole number of cells. The spatial
    ''' reference, the fraction and the cell size are taken as the callers pass them.
    ''' </summary>
    Public Sub New(ByVal spatialReference As ESRI.ArcGIS.Geometry.ISpatialReference, _
        ByVal numberOfCells As Double, ByVal fraction As Double, ByVal cellSize As Double)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        txtNumberofCells.Text = CStr(CLng(numberOfCells))
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        m_ok = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        m_ok = False
        Me.Close()
    End Sub

    Private Sub frmStreamThreshold_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Any close other than OK is a cancel: the cleared shared reference tells the caller.
        If Not m_ok AndAlso HMSThresholdForms.ThresholdForm Is Me Then
            HMSThresholdForms.ThresholdForm = Nothing
        End If
    End Sub

    Private Sub frmStreamThreshold_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then m_ok = False
    End Sub
End Class
End Namespace
