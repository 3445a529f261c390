Namespace HECGeoHMS9
''' <summary>
''' Only the type of a shared holder property; no code opens this form yet.
''' </summary>
Partial Public Class frmCentroidMethod

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
End Class
End Namespace
