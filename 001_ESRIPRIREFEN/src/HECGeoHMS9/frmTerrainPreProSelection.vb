Namespace HECGeoHMS9
''' <summary>
''' Lets the user pick a terrain preprocessing method. The caller sets m_hash (method name to
''' model name) and txtCells before ShowDialog; the method list is filled from the keys of m_hash
''' when the form loads. The caller reads bOK and cboMethods.Text afterwards.
''' </summary>
Partial Public Class frmTerrainPreProSelection

    ' Method names (keys) offered in cboMethods, mapped to the model each one runs.
    Public m_hash As System.Collections.Hashtable

    ' True only after OK in this showing.
    Public bOK As Boolean = False

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub frmTerrainPreProSelection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        cboMethods.Items.Clear()
        If Not m_hash Is Nothing Then
            For Each methodName As Object In m_hash.Keys
                cboMethods.Items.Add(CStr(methodName))
            Next
        End If
        If cboMethods.Items.Count > 0 Then
            cboMethods.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bOK = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        bOK = False
        Me.Close()
    End Sub
End Class
End Namespace
