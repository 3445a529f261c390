Namespace HECGeoHMS9
''' <summary>
''' Lets the user pick the HMS unit system. The list holds the descriptions of the coded value
''' domain given to the constructor, in domain order; the caller reads bok, cboUnits.Text and
''' cboUnits.SelectedIndex after ShowDialog.
''' </summary>
Partial Public Class frmHMSUnitSelection

    ' True only after OK in this showing.
    Public bok As Boolean = False

    ''' <summary>
    ''' A domain of Nothing leaves the unit list empty.
    ''' </summary>
    Public Sub New(ByVal codedValueDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        If Not codedValueDomain Is Nothing Then
            Dim i As Integer
            For i = 0 To codedValueDomain.CodeCount - 1
                cboUnits.Items.Add(codedValueDomain.Name(i))
            Next
        End If
        If cboUnits.Items.Count > 0 Then
            cboUnits.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bok = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        bok = False
        Me.Close()
    End Sub
End Class
End Namespace
