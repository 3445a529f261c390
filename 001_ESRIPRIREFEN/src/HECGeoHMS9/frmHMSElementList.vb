Namespace HECGeoHMS9
''' <summary>
''' Holds the element combo box that the toolbar tool control hosts. The form itself is never
''' shown; the toolbar takes the combo's window handle, and the selected element name is read from
''' cboElements.Text.
''' </summary>
Partial Public Class frmHMSElementList

    ' Set by the tool control when it gets the focus; told when the user has picked an element.
    Public completionNotify As ESRI.ArcGIS.SystemUI.ICompletionNotify

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Fills the combo box with the names of the elements a project point can be changed to (those whose TYPE
    ''' the Add HMS Elements tool sets) and selects the first one.
    ''' </summary>
    Public Sub init()
        cboElements.Items.Clear()
        cboElements.Items.Add(HMSConfig.C_RESERVOIR)
        cboElements.Items.Add(HMSConfig.C_DIVERSION)
        cboElements.Items.Add(HMSConfig.C_SOURCE)
        cboElements.SelectedIndex = 0
    End Sub

    Private Sub cboElements_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboElements.SelectionChangeCommitted
        If Not completionNotify Is Nothing Then
            completionNotify.SetComplete()
        End If
    End Sub
End Class
End Namespace
