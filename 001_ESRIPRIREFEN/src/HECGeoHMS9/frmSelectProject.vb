' Lets the user pick one project polygon from a project-area layer, restricts that layer's drawing
' to it with a NAME definition expression, and moves the map view between the original, project,
' all-projects and full extents. The constructor captures the document, map, active view, starting
' extent and the layer passed in htParams. Load fills the name list and the name-to-OID table that
' later zoom and tooltip lookups depend on. Changing the project or the Show All box re-applies
' the filter. OK clears the filter and only hides the form, while Cancel also drops the shared
' form reference.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto


Namespace HECGeoHMS9
Partial Public Class frmSelectProject

    Private m_app As IApplication
    Private m_apLayerProjectArea As ApFramework9.ApLayer

    Private m_hmsConfig As New HMSConfig(Nothing, True, "hms")
    Private m_utilsGen As New ApFramework9.ApUtilsGen

    ''' <summary>
    ''' When True, zoom2Ext returns without moving the view.
    ''' </summary>
    Private bLoading As Boolean

    ''' <summary>
    ''' Extent at construction time, so "Original Extent" returns the view to where it was when the
    ''' form opened.
    ''' </summary>
    Private pCurrentExt As IEnvelope

    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView

    Private pToolTip As New ToolTip

    ''' <summary>
    ''' Maps each NAME shown in cboProjectName to its feature OID. It is filled only in Load, so
    ''' lookups before Load find nothing.
    ''' </summary>
    Private htName2OID As Hashtable

    Private m_callingFunction As String

    Public bOk As Boolean = False

    Private m_helptopic As String = "::/HEC-GeoHMS4.2.htm#Start_New_Project"

    Public Enum BrowseType
        [remove] = 0
        browseonly = 1
    End Enum

    ''' <summary>
    ''' htParams must hold "ProjectArea" (the ApLayer to browse) and may hold "Caption". A missing
    ''' or empty caption keeps "Browse Projects", because CStr of Nothing is "".
    ''' </summary>
    Public Sub New(ByVal App As IApplication, _
        ByVal htParams As Hashtable, _
         Optional ByVal callingFunction As String = "")
        MyBase.New()

        Dim sPrjLayerName As String
        Dim sFormCaption As String

        sFormCaption = "Browse Projects"

        m_app = App
        m_doc = m_app.Document
        m_map = m_doc.FocusMap
        ' IMap is used as IActiveView through the COM interface cast, so extent changes and
        ' refreshes act on the focus map.
        m_activeView = m_map
        m_callingFunction = callingFunction

        pCurrentExt = m_activeView.Extent

        m_apLayerProjectArea = htParams.Item("ProjectArea")
        sPrjLayerName = CStr(htParams.Item("Caption"))
        If Not sPrjLayerName = "" Then
            sFormCaption = sPrjLayerName
        End If

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        chkShowAll.Checked = False
        bLoading = True
        Me.cboExtents.Items.Clear()
        Me.Text = sFormCaption

        Me.cboExtents.Items.Add("Original Extent")
        Me.cboExtents.Items.Add("Project")
        Me.cboExtents.Items.Add("All Projects")
        Me.cboExtents.Items.Add("Full Extent")
        ' bLoading is cleared before the selection below, so setting index 0 runs zoom2Ext(0) and
        ' reapplies the original extent.
        bLoading = False

        Me.cboExtents.SelectedIndex = 0
    End Sub

    Private Sub SelectProject_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        m_app = Nothing
    End Sub

    Private Sub SelectProject_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only a user close of the shown form clears the shared reference; other close reasons,
        ' and the end of the dialog when OK hides it, leave it set.
        If e.CloseReason = CloseReason.UserClosing AndAlso Me.Visible Then
            hmsSelectProjectForm = Nothing
        End If
    End Sub

    Private Sub SelectProject_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim startTime As Long = DateTime.Now.Ticks
        htName2OID = New Hashtable

        Dim pFC As IFeatureClass
        Dim apLayerProject As IFeatureLayer

        Try
            ' With no project layer the name list stays empty and no filter is applied.
            If Not m_apLayerProjectArea Is Nothing Then
                apLayerProject = m_apLayerProjectArea.pLayer
                pFC = apLayerProject.FeatureClass

                bLoading = False

                populateCombo(cboProjectName, pFC, "NAME", Nothing, "", False, True, htName2OID)

                bLoading = False

                ' Selecting the first name fires cboProjectName_SelectedIndexChanged, which
                ' filters the layer to that project. If the list is empty this throws, and the
                ' Catch below logs it.
                cboProjectName.SelectedIndex = 0
            End If

        Catch ex As Exception
            write2Log(Me.GetType.ToString & ", " & ex.ToString, True, -1, True)

        Finally
            apLayerProject = Nothing
            pFC = Nothing

            If apProgMgr.iProgDebug Then
                write2Log(Me.GetType.ToString & " finished.", True, startTime, True)
            End If
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        hmsSelectProjectForm = Nothing
        Me.Close()
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        ' An empty expression with bShowall True clears the definition expression, so all projects
        ' draw again after the dialog. Hide, rather than Close, keeps the form object and its
        ' state.
        applyLayerFilter(m_apLayerProjectArea.pLayer, "", True, True)
        Me.Hide()
    End Sub

    Private Sub cboExtents_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboExtents.SelectedIndexChanged
        zoom2Ext(cboExtents.SelectedIndex)
    End Sub
    Private Sub zoom2Ext(Optional ByVal lIndex As Integer = 0)
        ' The guard lets 4 through, but no Case matches it, so index 4 does nothing. -1 (no
        ' selection) falls back to 0 and restores the original extent.
        If lIndex < 0 Or lIndex > 4 Then lIndex = 0

        Try
            If bLoading Then Exit Sub

            Dim pMxDocument As IDocument
            pMxDocument = m_doc

            Select Case lIndex
                Case 0 'Original Extent
                    m_activeView.Extent = pCurrentExt
                    m_activeView.Refresh()
                Case 1 'project
                    Dim sPrjName As String
                    ' If no project is selected, index -1 throws here and the error is logged.
                    sPrjName = CStr(cboProjectName.Items(cboProjectName.SelectedIndex))
                    If Not (sPrjName = "") Then
                        Dim pFeatLayer As IFeatureLayer
                        Dim pFeatClassProject As IFeatureClass
                        Dim pFeatureProject1 As IFeature
                        Dim lOID As Integer
                        Dim pEnvelope1 As IEnvelope
                        Dim pPolygon1 As IPolygon
                        pFeatLayer = m_apLayerProjectArea.pLayer
                        pFeatClassProject = pFeatLayer.FeatureClass

                        ' A name missing from the table gives OID 0, because CInt of Nothing is 0.
                        lOID = CInt(htName2OID.Item(sPrjName))
                        pFeatureProject1 = pFeatClassProject.GetFeature(lOID)

                        If Not (pFeatureProject1 Is Nothing) Then
                            pPolygon1 = pFeatureProject1.Shape
                            ' An empty shape is skipped, so the view is never set to an empty
                            ' envelope.
                            If pPolygon1.IsEmpty = False Then
                                pEnvelope1 = pPolygon1.Envelope
                                m_activeView.Extent = pEnvelope1
                                m_activeView.Refresh()
                            End If
                        End If
                    End If
                Case 2 'projects
                    Dim pFeatLayer As IFeatureLayer
                    Dim pFeatClassProject As IFeatureClass
                    Dim pFeatureDataset As IGeoDataset
                    Dim pEnvelope1 As IEnvelope

                    pFeatLayer = m_apLayerProjectArea.pLayer
                    pFeatClassProject = pFeatLayer.FeatureClass
                    ' The layer's IGeoDataset extent covers the layer as a whole, not only the
                    ' selected project.
                    pFeatureDataset = pFeatLayer
                    pEnvelope1 = pFeatureDataset.Extent
                    m_activeView.Extent = pEnvelope1
                    m_activeView.Refresh()

                Case 3 'Full Extent
                    Dim pUID As New UIDClass
                    Dim pItem As CommandItem

                    pUID.Value = "{0830FB35-7EE6-11D0-87EC-080009EC732A}" 'ID for zoom to full extent

                    ' The built-in ArcMap command is looked up on the document's command bars and
                    ' run, so the map's own full-extent behaviour applies.
                    pItem = pMxDocument.CommandBars.Find(pUID, False, False)
                    pItem.Execute()
            End Select

        Catch ex As Exception
            write2Log(Me.GetType.ToString & ", " & ex.ToString, True, -1, True)
        End Try

    End Sub

    Private Sub cboProjectName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboProjectName.SelectedIndexChanged
        Try
            Dim sPrjName As String, sFilter As String
            Dim pFLProjects As IFeatureLayer
            Dim pFCProjects As IFeatureClass

            pFLProjects = m_apLayerProjectArea.pLayer
            pFCProjects = pFLProjects.FeatureClass

            If Not chkShowAll.Checked Then
                sPrjName = cboProjectName.Text
                ' Single quotes are doubled for the SQL literal; for example, Mill's Run becomes
                ' NAME='Mill''s Run'.
                sFilter = "NAME='" & Replace(sPrjName, "'", "''") & "'"
                ' The contents and view are refreshed here unless the extent choice is Project
                ' (index 1). In that case the zoom below refreshes the view instead.
                applyLayerFilter(pFLProjects, sFilter, chkShowAll.Checked, IIf(cboExtents.SelectedIndex = 1, False, True))
            End If

            Dim lOID As Integer
            Dim pPrjFeature As IFeature
            ' The OID comes from the selected item instead of .Text, but it is the same name used
            ' for the filter.
            lOID = CInt(htName2OID.Item(cboProjectName.Items.Item(cboProjectName.SelectedIndex)))
            pPrjFeature = pFCProjects.GetFeature(lOID)

            If cboExtents.SelectedIndex = 1 Then zoom2Ext(cboExtents.SelectedIndex)

            Dim xIDX As Integer
            xIDX = pPrjFeature.Fields.FindField("DESCRIPTION")

            ' FindField returns -1 when the field is absent, so no tooltip is set then. A field at
            ' position 0 is also skipped by this test.
            If xIDX > 0 Then
                pToolTip.SetToolTip(cboProjectName, "" & pPrjFeature.Value(xIDX))
            End If

        Catch ex As Exception
            write2Log(Me.GetType.ToString & ", " & ex.ToString, True, -1, True)
        End Try
    End Sub

    Private Sub chkShowAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowAll.CheckedChanged
        Dim sFilter As String
        Dim pFLProjects As IFeatureLayer
        pFLProjects = m_apLayerProjectArea.pLayer

        ' Checking the box clears the filter. Unchecking it filters again to the name currently
        ' shown, and the view is always refreshed.
        If chkShowAll.Checked Then
            sFilter = ""
        Else
            sFilter = "NAME='" & Replace(cboProjectName.Text, "'", "''") & "'"
        End If

        applyLayerFilter(pFLProjects, sFilter, chkShowAll.Checked, True)
    End Sub

    ''' <summary>
    ''' bShowall overrides sExpression, so passing True always clears the filter whatever expression
    ''' is given. Any exception, including a layer that does not support IFeatureLayerDefinition, is
    ''' caught and dropped, so callers see no error.
    ''' </summary>
    Public Sub applyLayerFilter(ByVal pFL As IFeatureLayer, _
        ByVal sExpression As String, ByVal bShowall As Boolean, _
        Optional ByVal bUpdateToc As Boolean = False)
        Try
            Dim pFLD As IFeatureLayerDefinition
            pFLD = pFL
            If (bShowall = False) Then
                pFLD.DefinitionExpression = sExpression
            Else
                pFLD.DefinitionExpression = ""
            End If

            If bUpdateToc = True Then
                m_doc.UpdateContents()
                m_activeView.Refresh()
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Dim tmpUtils As ApFramework9.ApUtilsGen

        tmpUtils = apProgMgr.pUtils
        ' The topic string begins with "::/", which appends a page inside the help file to the
        ' file path.
        tmpUtils.OpenHelpFile(0, (getAppPath() & ApConfig.helpFileName) & m_helptopic, "")
    End Sub
End Class
End Namespace
