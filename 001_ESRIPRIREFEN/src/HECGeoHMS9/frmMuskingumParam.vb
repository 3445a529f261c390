Imports ESRI.ArcGIS.Geodatabase

Namespace HECGeoHMS9
''' <summary>
''' Dialog for channel routing parameters; shape lists come from the coded value domains given to
''' the constructor.
''' </summary>
Public Class frmMuskingumParam
    Inherits System.Windows.Forms.Form
    Dim m_kinematicShapeDomain As ICodedValueDomain
    Dim m_muskingumShapeDomain As ICodedValueDomain

    Public m_bok As Boolean
    ''' <summary>
    ''' The "::/" part names a page inside the compiled help file and is appended after its path.
    ''' </summary>
    Dim m_helptopic As String = "::/HEC-GeoHMS4.2.htm#Muskingum_Cunge_and_Kinematic_Wave_Parameters"

    ''' <summary>
    ''' Either domain may be Nothing, which leaves that shape list empty.
    ''' </summary>
    Public Sub New(ByVal kinematicShapeDomain As ICodedValueDomain, ByVal muskingumShapeDomain As ICodedValueDomain)
        m_kinematicShapeDomain = kinematicShapeDomain
        m_muskingumShapeDomain = muskingumShapeDomain

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call
        ' If needed.
    End Sub

#Region "Class Event Handlers"
    Private Sub MuskingumParam_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only a user close clears the shared reference; other close reasons leave it set.
        If e.CloseReason = CloseReason.UserClosing Then
            HMSMuskingumForms.MuskingumForm = Nothing
        End If
    End Sub

    Private Sub MuskingumParam_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim HMSfunctions As New HMSFunctions

        If Not m_kinematicShapeDomain Is Nothing Then
            'Populate kinematic shape combobox from domain
            Call HMSfunctions.PopulateComboBoxFromDomain(m_kinematicShapeDomain, cboKinematicShape)

            'Add current value to address situation where user got grid code not in domain
            cboKinematicShape.Items.Add("[Current Shape]")
            cboKinematicShape.SelectedIndex = cboKinematicShape.Items.IndexOf("[Current Shape]")
        End If

        If Not m_muskingumShapeDomain Is Nothing Then
            'Populate muskingum shape combobox from domain
            Call HMSfunctions.PopulateComboBoxFromDomain(m_muskingumShapeDomain, cboMuskingumShape)

            'Add current value to address situation where user got grid code not in domain
            cboMuskingumShape.Items.Add("[Current Shape]")
            cboMuskingumShape.SelectedIndex = cboMuskingumShape.Items.IndexOf("[Current Shape]")
        End If

        ' Reset on every load so m_bok is True only after OK in this showing.
        m_bok = False
    End Sub


#End Region

#Region "Public Properties"
    Public ReadOnly Property KinematicShapeDomain() As ICodedValueDomain
        Get
            KinematicShapeDomain = m_kinematicShapeDomain
        End Get
    End Property

    Public ReadOnly Property MuskingumShapeDomain() As ICodedValueDomain
        Get
            MuskingumShapeDomain = m_muskingumShapeDomain
        End Get
    End Property

#End Region

    Private Sub btnCancel_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Clears the shared form reference before closing so a fresh dialog is built next time.
        HMSMuskingumForms.MuskingumForm = Nothing
        Me.Close()
    End Sub

    Private Sub btnOK_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Hides rather than closes so the caller can still read m_bok and the entered values.
        m_bok = True
        Me.Hide()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Dim helpFileWPath As String
        Dim param As String = ""            '//HtmlHelp parameter


        'get  configuration info
        helpFileWPath = ApConfigBasic.getAppPath & ApConfig.helpFileName & m_helptopic

        ApConfig.apProgMgr.pUtils.OpenHelpFile(0, helpFileWPath, param)


    End Sub
End Class
End Namespace
