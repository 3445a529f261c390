Namespace HECGeoHMS9
''' <summary>
''' Dialog for generating cross sections along a flowline.
''' </summary>
Public Class frmCreateCrossSections

    ''' <summary>
    ''' Sets up the controls defined in the designer file.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

End Class
End Namespace
