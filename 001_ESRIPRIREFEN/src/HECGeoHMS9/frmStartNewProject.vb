' Dialog that lets the user name a new project area, or pick an unfinished one, before a project
' is set up in the project-area feature class. On load it reads the unfinished project features
' into the name list and caches each one's description and HydroID. OK strips spaces from the
' name, appends it to the target paths, and calls StartNewProjectWk to check the name and, for a
' new name, write a project feature in an edit session. The caller reads bOK and the public path
' fields and properties after the dialog hides itself. The shared
' HMSNewProjectForms.newProjectForm reference must point at this instance, because OK and
' StartNewProjectWk read the entered values through it.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System.Collections
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ApHydro.HydroInterop
Imports ApFramework9
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.HECGeoHMS9

Namespace HECGeoHMS9
Public Class frmStartNewProject

    ''' <summary>
    ''' Host application reference, released when the form is disposed.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' Project-area layer passed in under the "ProjectArea" key; it is both queried and written to.
    ''' </summary>
    Private m_apLayerProject As ApLayer
    Private m_hmsConfig As HMSConfig
    Private m_utilsGen As ApUtilsGen

    ''' <summary>
    ''' One tooltip component serves both the Show Projects and Browse buttons.
    ''' </summary>
    Private pToolTip As New System.Windows.Forms.ToolTip


    ''' <summary>
    ''' Workspace, target path and database name of the main project; Load fills the workspace and
    ''' name from the project-area layer, and the sub-project properties fall back to these values.
    ''' </summary>
    Public sMainProjectWorkspace As String
    Public sMainProjectTargetPath As String
    Public sMainProjectMdbName As String


    ''' <summary>
    ''' Result for the caller: true only after StartNewProjectWk returned 0 on OK, and false after
    ''' Cancel.
    ''' </summary>
    Public bOK As Boolean = False
    ''' <summary>
    ''' Sub-project location; it stays empty until the Outside option or Browse sets it, or a
    ''' property getter copies the main value in.
    ''' </summary>
    Private sSubProjectWorkspace As String
    Private sSubProjectTargetPath As String
    Private sSubProjectMdbName As String

    ''' <summary>
    ''' Cache of unfinished projects built in Load, keyed by project name; updateDesc reads
    ''' descriptions back from it.
    ''' </summary>
    Private cApFieldsProject As New ApFields

    ''' <summary>
    ''' Topic anchor that btnHelp_Click appends to the help file path.
    ''' </summary>
    Private m_helptopic As String = "::/HEC-GeoHMS4.2.htm#Start_New_Project"

    ''' <summary>
    ''' Takes the project layer, configuration and general utilities from htParams under the keys
    ''' "ProjectArea", "HMSCONFIG" and "UTILSGEN"; a missing key leaves that field Nothing.
    ''' </summary>
    Public Sub New(ByVal App As IApplication, ByVal htParams As Hashtable)
        MyBase.New()

        m_app = App
        m_apLayerProject = htParams.Item("ProjectArea")
        m_hmsConfig = htParams.Item("HMSCONFIG")
        m_utilsGen = htParams.Item("UTILSGEN")

        InitializeComponent()
        ' The tooltip is attached after InitializeComponent because the button does not exist
        ' before it runs.
        pToolTip.SetToolTip(cmdShowProjects, "Show existing projects.")

    End Sub

    Private Sub lstDescription_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Exit Sub

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Clears the shared form reference so the form is not reused after the dialog is
        ' cancelled.
        HMSNewProjectForms.newProjectForm = Nothing
        bOK = False
        Me.Close()
    End Sub

    Private Sub DefineNewProject_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        m_app = Nothing
    End Sub

    Private Sub DefineNewProject_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only user closes of the shown form clear the shared form reference. Closes for other
        ' reasons, and the end of the dialog when OK hides it, leave it set.
        If e.CloseReason = CloseReason.UserClosing AndAlso Me.Visible Then
            HMSNewProjectForms.newProjectForm = Nothing
        End If
    End Sub

    Private Sub DefineNewProject_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim pCursor As IFeatureCursor = Nothing

        Try

            ' With no project layer, the name list stays empty and only the method list and target
            ' path are set up.
            If Not m_apLayerProject Is Nothing Then

                Dim pFeatLayer As IFeatureLayer
                pFeatLayer = m_apLayerProject.pLayer
                Dim pDataset As IDataset
                pDataset = pFeatLayer.FeatureClass
                sMainProjectWorkspace = pDataset.Workspace.PathName
                ' Derives the database name from the workspace path.
                sMainProjectMdbName = ApConfigBasic.getFileName(sMainProjectWorkspace, sMainProjectTargetPath, "", "")

                'gather existing names and then, 
                'only add new one that is not among these names

                Dim pQF As IQueryFilter
                pQF = New QueryFilter
                Dim apFieldDone As ApField
                apFieldDone = m_apLayerProject.Fields.GetApFieldByTagName("ISDONE")
                ' Only unfinished projects are listed: ISDONE equal to 0 or null. Field names come
                ' from the layer's field tags.
                pQF.WhereClause = apFieldDone.Name & "=0 Or " & apFieldDone.Name & " is null"
                pCursor = pFeatLayer.Search(pQF, False)
                Dim pFeature As IFeature
                pFeature = pCursor.NextFeature

                Dim lFieldNumName As Long
                Dim lFieldNumDesc As Long

                ' The cursor's own NAME and DESCRIPTION fields are looked up by literal name;
                ' without NAME the list is left unfilled, and without DESCRIPTION the cached
                ' descriptions stay unset.
                lFieldNumName = pCursor.Fields.FindField("NAME")
                lFieldNumDesc = pCursor.Fields.FindField("DESCRIPTION")

                If lFieldNumName >= 0 Then

                    cboProjectName.Items.Clear()

                    While Not pFeature Is Nothing

                        Dim sNameValue As String

                        ' Prefixing "" turns a null field value into an empty string, so features
                        ' with blank names are skipped below.
                        sNameValue = "" & pFeature.Value(lFieldNumName)

                        If sNameValue <> "" Then
                            cboProjectName.Items.Add(sNameValue)

                            'Collect all existing names
                            Dim apFieldProject As ApField
                            ' Each listed project is kept as an ApField named by the project name,
                            ' holding its description in Desc and its HydroID as a string in
                            ' Value.
                            apFieldProject = cApFieldsProject.Create(sNameValue, ApFieldMustExist.apFieldNoCheck, esriFieldType.esriFieldTypeString, sNameValue, Nothing, 0, 0, Nothing, 1)
                            If lFieldNumDesc >= 0 Then
                                apFieldProject.Desc = "" & pFeature.Value(lFieldNumDesc)
                            End If
                            apFieldProject.Value = CStr(m_utilsGen.GetHydroID(pFeature, "HYDROID"))
                            cApFieldsProject.Add(apFieldProject, apFieldProject.Name)

                        End If

                        pFeature = pCursor.NextFeature()
                    End While

                End If

            End If

            cboMethod.Items.Add("Original Stream Definition")
            cboMethod.Items.Add("A New Threshold")
            cboMethod.Items.Add("Maximum Area")
            ' Selects the first method by default.
            cboMethod.SelectedIndex = 0


            txtTarget.Text = sMainProjectTargetPath
            pToolTip.SetToolTip(btnBrowse, "Browse for [or create] sub-project root directory.")

            ' Setting Checked from code raises CheckedChanged but not Click, so the sub-project
            ' defaults in rdoOutside_Click are not applied at load.
            rdoOutside.Checked = True

        Catch ex As Exception

            Throw ex
        Finally
            ' The cursor is a COM object and is released whether or not loading failed.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        ' Name and description are both required; an empty one keeps the dialog open.
        If cboProjectName.Text = "" Then
            MsgBox("Please enter a valid name for the project!", MsgBoxStyle.Information, Me.Text)
            Exit Sub
        End If
        If txtDescription.Text = "" Then
            MsgBox("Please enter a valid description for the project!", MsgBoxStyle.Information, Me.Text)
            Exit Sub
        End If

        'Main Target Path, Workspace, and MainDB name are filled with RIGHT values (Projec level)

        'Remove all spaces in the string
        Dim sNewSubProjectName As String
        sNewSubProjectName = HMSNewProjectForms.newProjectForm.cboProjectName.Text

        ' Spaces are removed and written back to the box, so the stored project name has none:
        ' "Upper Creek" becomes "UpperCreek".
        sNewSubProjectName = sNewSubProjectName.Replace(" ", "")
        HMSNewProjectForms.newProjectForm.cboProjectName.Text = sNewSubProjectName

        Dim sPrevMainTargetPath As String = sMainProjectTargetPath
        Dim sPrevSubTargetPath As String = sSubProjectTargetPath
        ' The cleaned name becomes a subfolder: main path C:\Work with name UpperCreek gives
        ' C:\Work\UpperCreek. The sub path is extended only if something already set it; otherwise
        ' the SubProjectTargetPath getter later falls back to the extended main path.
        sMainProjectTargetPath = sMainProjectTargetPath & "\" & sNewSubProjectName
        If Not sSubProjectTargetPath = "" Then
            sSubProjectTargetPath = sSubProjectTargetPath & "\" & sNewSubProjectName
        End If


        ' Any nonzero result puts both paths back, so a repeated OK does not append the name
        ' twice.
        If Not StartNewProjectWk(m_apLayerProject, "Verify New Project Name") = 0 Then
            sMainProjectTargetPath = sPrevMainTargetPath
            sSubProjectTargetPath = sPrevSubTargetPath
            Exit Sub
        End If
        bOK = True
        ' Hiding rather than closing leaves the form and its values readable by the caller.
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Outside mode fills any empty sub-project setting from the main project and shows the sub
    ''' target path, which Browse can then change.
    ''' </summary>
    Private Sub rdoOutside_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoOutside.Click
        If sSubProjectWorkspace = "" Then
            sSubProjectWorkspace = sMainProjectWorkspace
        End If

        If sSubProjectMdbName = "" Then
            sSubProjectMdbName = sMainProjectMdbName
        End If

        If sSubProjectTargetPath = "" Then
            sSubProjectTargetPath = sMainProjectTargetPath
        End If

        'Outside definition
        txtTarget.Text = SubProjectTargetPath
        btnBrowse.Enabled = True

    End Sub

    Private Sub cboMethod_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboMethod.SelectedIndexChanged

    End Sub


    ''' <summary>
    ''' Returns 0 when the name can be used and 20003 on any failure after showing the error. An
    ''' existing unfinished project with the same name is reused without writing anything; a name
    ''' not found gets a new project feature.
    ''' </summary>
    Private Function StartNewProjectWk(ByVal apLayerProject As ApLayer, _
                                       ByVal title As String) As Long
        Dim fwBrinoDor As IFeatureWorkspace = Nothing
        Dim BrinoDorWorkspace As IWorkspace = Nothing
        Dim pCursor As IFeatureCursor = Nothing
        Dim bStartedEditing As Boolean = False
        Try
            'check exist polygon name
            Dim apFieldTag As ApField
            Dim pFeatLayer As IFeatureLayer
            pFeatLayer = apLayerProject.pLayer
            Dim pFeatClass As IFeatureClass
            pFeatClass = pFeatLayer.FeatureClass


            Dim pQF As IQueryFilter
            pQF = New QueryFilter

            apFieldTag = apLayerProject.Fields.GetApFieldByTagName("NAME")
            pQF = New QueryFilter
            ' Single quotes are doubled for the SQL literal: O'Neil becomes NAME = 'O''Neil'.
            pQF.WhereClause = apFieldTag.Name & " = '" & Replace(cboProjectName.Text, "'", "''") & "'"

            Dim lProjectNameIndex As Integer
            lProjectNameIndex = pFeatClass.FindField(apFieldTag.Name)
            Dim lProjectDoneIndex As Integer
            ' ISDONE is looked up by literal field name here; if it is absent, sValue stays
            ' Nothing and a same-named project is treated as unfinished and reused.
            lProjectDoneIndex = pFeatClass.FindField("ISDONE")


            apFieldTag = apLayerProject.Fields.GetApFieldByTagName("DESCRIPTION")
            Dim lDescriptionIndex As Integer
            lDescriptionIndex = pFeatClass.FindField(apFieldTag.Name)

            apFieldTag = apLayerProject.Fields.GetApFieldByTagName("METADATA")
            Dim lMetadataIndex As Integer
            lMetadataIndex = pFeatClass.FindField(apFieldTag.Name)

            pCursor = pFeatClass.Search(pQF, False)


            Dim pF As IFeature
            Dim bNewProject As Boolean

            pF = pCursor.NextFeature()
            If Not pF Is Nothing Then
                Dim sValue As String
                If lProjectDoneIndex >= 0 Then
                    sValue = "" & pF.Value(lProjectDoneIndex)
                End If
                ' Only a matching project marked done ("1") rejects the name; the exception goes
                ' to the Catch below, which shows its message.
                If sValue = "1" Then
                    Dim exNameExists As ApplicationException
                    Dim errMsg As String
                    errMsg = "Project with the same name exists. Please enter a new name!"
                    exNameExists = New ApplicationException(errMsg)
                    Throw exNameExists
                End If
                bNewProject = False
            Else
                bNewProject = True
            End If

            ' set workspace
            Dim pHMSFunctions As New HMSFunctions

            Dim pMxDoc As IMxDocument
            Dim pMap As IMap
            pMxDoc = m_app.Document
            pMap = pMxDoc.FocusMap

            If bNewProject = True Then
                'Editor and workspace are set to new project
                Dim pDataset As IDataset
                Dim leWorkspace As IWorkspace
                pDataset = pFeatClass
                leWorkspace = pDataset.Workspace

                Dim sourceWorkspace As IFeatureWorkspace


                BrinoDorWorkspace = pHMSFunctions.GetHMSInstallWorkspace(m_app)
                fwBrinoDor = BrinoDorWorkspace
                sourceWorkspace = leWorkspace

                ' Before the first write, domains from the install workspace are copied into the
                ' project's workspace.
                ApFunctions.CopyAllDomains(fwBrinoDor, sourceWorkspace)

                Dim pTable As ITable
                pTable = pHMSFunctions.OpenTable(sourceWorkspace, "BasinHeader")
                ' BasinHeader is copied from the install workspace only when the project workspace
                ' lacks it and the install workspace has it.
                If pTable Is Nothing Then
                    pTable = pHMSFunctions.OpenTable(fwBrinoDor, "BasinHeader")
                    If Not pTable Is Nothing Then
                        pHMSFunctions.CopyTableToWorkspace(sourceWorkspace, pTable, "BasinHeader", Nothing)
                    End If
                End If


                m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

                ' The feature is created inside an edit session and operation; bStartedEditing
                ' tells the Catch whether there is a session to abandon.
                ApConfig.Editor.StartEditing(leWorkspace)
                bStartedEditing = True
                ApConfig.Editor.StartOperation()

                Dim pNewFeature As IFeature
                pNewFeature = pFeatClass.CreateFeature()
                pNewFeature.Value(lProjectNameIndex) = HMSNewProjectForms.newProjectForm.cboProjectName.Text
                pNewFeature.Value(lDescriptionIndex) = HMSNewProjectForms.newProjectForm.txtDescription.Text
                pNewFeature.Value(lMetadataIndex) = HMSNewProjectForms.newProjectForm.txtMetadata.Text
                pNewFeature.Store()

                ApConfig.Editor.StopOperation("")
                ' True saves the edits, so the new project feature is committed before returning
                ' 0.
                ApConfig.Editor.StopEditing(True)
            End If
            Return 0

        Catch ex As Exception
            ' remove new project
            If bStartedEditing AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If


            ' popup a message here
            If StrComp(ex.Message, CStr(20000), vbTextCompare) <> 0 Then
                MsgBox(ex.Message, vbInformation, title)
            End If

            Return 20003
        Finally
            ' The cursor and the install workspace are COM objects and are released on both
            ' success and failure.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not fwBrinoDor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fwBrinoDor)
                fwBrinoDor = Nothing
            End If
            If Not BrinoDorWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(BrinoDorWorkspace)
                BrinoDorWorkspace = Nothing
            End If
        End Try

    End Function


    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Try
            Dim sRasterLocation As String
            Dim sRootPath As String
            Dim uid As New UIDClass
            Dim sNewPrjPath As String

            'Read configuration file

            Dim config As HMSConfig = New HMSConfig(Nothing, True, "hms")

            'Find the extension and get the ApUtilsGen object
            uid = New UIDClass
            ' The framework extension is located by ProgID; without it the dialog cannot choose a
            ' start folder, so it stops here.
            uid.Value = "ApFramework9.ApProgWorkMgr"
            Dim pAphWks As ApProgWorkMgr
            pAphWks = m_app.FindExtensionByCLSID(uid)

            If pAphWks Is Nothing Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If
            sRasterLocation = pAphWks.GetRasterLocation(ApConfig.configNodeName(""), "")
            ' A configured raster location of "DefaultLocation", in any letter case, is replaced
            ' by the folder of the current map document.
            If StrComp(sRasterLocation, "DefaultLocation", vbTextCompare) = 0 Then
                sRootPath = pAphWks.pUtils.GetMxdPath(m_app)
                sRasterLocation = sRootPath
            End If
            fldrDlg.Description = "Select Root Directory to Store Project"
            fldrDlg.SelectedPath = sRasterLocation
            If fldrDlg.ShowDialog() = DialogResult.OK Then
                sNewPrjPath = fldrDlg.SelectedPath
                ' Only a non-empty chosen folder replaces the sub-project target path. Errors
                ' during browsing are ignored and leave the previous path in place.
                If Not sNewPrjPath = "" Then
                    txtTarget.Text = sNewPrjPath
                    sSubProjectTargetPath = sNewPrjPath
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub rdoOutside_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoOutside.CheckedChanged

    End Sub

    Private Sub rdoInside_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoInside.CheckedChanged

    End Sub

    ''' <summary>
    ''' Inside mode shows the main target path and disables Browse, but keeps any sub path chosen
    ''' earlier.
    ''' </summary>
    Private Sub rdoInside_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoInside.Click
        'Inside definition
        txtTarget.Text = sMainProjectTargetPath
        btnBrowse.Enabled = False

    End Sub

    Private Sub GroupBox1_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupBox1.Enter

    End Sub

    ''' <summary>
    ''' Both click and selection change fill the description from the cache when an existing project
    ''' name is picked.
    ''' </summary>
    Private Sub cboProjectName_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboProjectName.Click
        If cboProjectName.SelectedIndex >= 0 Then
            Dim sNameID As String
            sNameID = cboProjectName.Items.Item(cboProjectName.SelectedIndex)
            updateDesc(sNameID)
        End If


    End Sub

    Private Sub cboProjectName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboProjectName.SelectedIndexChanged

        If cboProjectName.SelectedIndex >= 0 Then
            Dim sNameID As String
            sNameID = cboProjectName.Items.Item(cboProjectName.SelectedIndex)
            updateDesc(sNameID)
        End If

    End Sub

    ''' <summary>
    ''' Copies the cached description for the named project into the description box; an unknown
    ''' name or a lookup error leaves the box unchanged.
    ''' </summary>
    Private Sub updateDesc(ByVal sName As String)
        Try
            Dim apFieldFound As ApField
            apFieldFound = cApFieldsProject.GetApFieldByName(sName)
            If Not apFieldFound Is Nothing Then
                Me.txtDescription.Text = apFieldFound.Desc
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Each getter copies the main value into an empty sub field and keeps it, so later changes to
    ''' the main value no longer reach that field.
    ''' </summary>
    Public ReadOnly Property SubProjectWorkspace() As String
        Get
            If sSubProjectWorkspace = "" Then
                sSubProjectWorkspace = sMainProjectWorkspace
            End If

            Return sSubProjectWorkspace
        End Get
    End Property

    Public ReadOnly Property SubProjectTargetPath() As String
        Get
            If sSubProjectTargetPath = "" Then
                sSubProjectTargetPath = sMainProjectTargetPath
            End If

            Return sSubProjectTargetPath
        End Get
    End Property

    Public ReadOnly Property SubProjectMdbName() As String
        Get
            If sSubProjectMdbName = "" Then
                sSubProjectMdbName = sMainProjectMdbName
            End If

            Return sSubProjectMdbName
        End Get
    End Property

    ''' <summary>
    ''' Opens a browse-only, always-on-top, modeless project list after closing any list already
    ''' open, keeping a single instance in the shared reference.
    ''' </summary>
    Private Sub cmdViewProjects_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdShowProjects.Click

        Dim hshtblParams As New Hashtable

        hshtblParams.Add("ProjectArea", m_apLayerProject)
        hshtblParams.Add("Caption", "Browse Projects")
        hshtblParams.Add("BrowseType", frmSelectProject.BrowseType.browseonly)


        'Open the form
        If Not HMSSelectProjectForms.hmsSelectProjectForm Is Nothing Then
            HMSSelectProjectForms.hmsSelectProjectForm.Close()
        End If


        Dim frmSelectPrj As New frmSelectProject(m_app, hshtblParams, "Start New Project")
        HMSSelectProjectForms.hmsSelectProjectForm = frmSelectPrj
        HMSSelectProjectForms.hmsSelectProjectForm.TopMost = True
        HMSSelectProjectForms.hmsSelectProjectForm.Show()

    End Sub

    Private Sub DefineNewProject_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Dim pHelp As ApUtilsGen

        pHelp = ApConfig.apProgMgr.pUtils
        ' Help path is the application path, the help file name and this dialog's topic anchor,
        ' joined in that order.
        pHelp.OpenHelpFile(0, ApConfigBasic.getAppPath() & ApConfig.helpFileName & m_helptopic, "")

    End Sub

    Private Sub Label2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label2.Click

    End Sub

    Private Sub txtMetadata_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMetadata.TextChanged

    End Sub
End Class
End Namespace
