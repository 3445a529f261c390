Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices

Namespace HECGeoHMS9
<ComClass(RemoveProject.ClassId, RemoveProject.InterfaceId, RemoveProject.EventsId)> _
Public Class RemoveProject
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "Class Constants"
  Public Const ClassId As String = "C6B192FD-7189-4D01-A4EB-13102472F238"
  Public Const InterfaceId As String = "2DC9653E-F0E5-401E-977B-E23CB557FC9E"
  Public Const EventsId As String = "697FF6FA-C2A6-4633-BAC4-CBE22D0CD3EA"
#End Region
  'Member variables
  Private m_app As IApplication
  Private m_doc As IMxDocument
  Private m_map As IMap
  Private m_activeview As IActiveView
  Private m_hmsConfig As HMSConfig
  Private m_mousecursor As IMouseCursor
  Private m_hmsFunctions As New HMSFunctions
  Private m_helpTopic As String
  Private m_utilsGen As New ApFramework9.ApUtilsGen

  Public Overrides Sub OnCreate(ByVal hook As Object)
    ' Get the Application object from the hook
    m_app = hook

    m_hmsConfig = New HMSConfig(m_app, True, "hms")
    ' Set the properties of the current instance of the Command
    Me.m_bitmap = Nothing
    Me.m_category = m_hmsConfig.ToolsCategory
    Me.m_caption = "Remove Project"
    Me.m_message = "Remove Project"
    Me.m_name = Me.m_category & "_" & Me.m_caption
    Me.m_toolTip = Me.m_caption
    Me.m_helpFile = ApConfig.helpFileName
    If Not ApConfig.apProgMgr Is Nothing Then
      m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "RemoveProject", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), "")
    End If
    m_helpTopic = IIf(m_helpTopic = "", Me.m_caption, m_helpTopic)
    m_helpTopic = "Start New Project"
  End Sub

  Public Overrides Sub OnClick()
    Dim reply As Long
    Dim currMapName As String

    Try
      m_doc = m_app.Document
      m_map = m_doc.FocusMap
      m_activeview = m_map
      m_mousecursor = New MouseCursor
      m_mousecursor.SetCursor(2)

      currMapName = ApConfig.apProgMgr.GetElementName(m_map)

      ' On first use the current map becomes the main view. It is stored in both the config and
      ' the shared field so later runs compare against it.
      If (HMSConfig.MainProjectViewName = "") Then
        ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "GenerateProject", "MainViewName", currMapName)
        HMSConfig.MainProjectViewName = currMapName
      ElseIf (HMSConfig.MainProjectViewName) <> currMapName Then
        reply = MsgBox("You can only remove projects from Main View." & vbCrLf & _
                       "Would you like to use active map '" & currMapName & "' as Main View and proceed?", _
            MsgBoxStyle.YesNo)
        If (reply = vbYes) Then
          ApConfig.apProgMgr.SetFunctionParam(ApConfig.configNodeName, "GenerateProject", "MainViewName", currMapName)
          HMSConfig.MainProjectViewName = currMapName
        Else
          Exit Sub
        End If
      End If

      RemoveProjectWp()
    Catch ex As Exception
      ' An exception whose message is exactly the text 20000 is treated as a quiet cancel, so no
      ' message box is shown for it.
      If (StrComp(ex.Message, 20000, CompareMethod.Text) <> 0) Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
    Finally

    End Try

  End Sub

#Region ""
  '****************************************************************************
  ' Sub: RemoveProjectWp
  '
  ' Syntax: RemoveProjectWp()
  '
  ' Parameters Type Description
  '
  ' Returns: Nothing
  '
  ' Date: 5/20/2002
  '
  ' Changes:   2/20/2003
  '                      Modified to remove proejct from main view
  '                      Disabled refesh of views
  '            3/20/2003
  '                      Moved remove project to a sub funtion RemoveProjectWk
  '            5/15/2003 (version 1.0.5)
  '                      Added code to remove project from Main View
  '            2/28/2005
  '                      Support geodatabase
  '
  ' Purpose: Removes selected project from specified GeoDatabase and disk
  '     ADDITIONS:
  '      1) This routine prompts the user for two existing GeoDatabase
  '         feature classes. The pGeoDatabase should already exists for now.
  ' MODIFICATIONS:
  '      1) User prompts for Project Area and Project Point GeoDatabase..
  '      2) Prompts user to select project to REMOVE and root data directory
  '         (under which all project and catchment data get stored)
  '      3) Sets ISREMOVED field to TRUE => project no longer displayed in list
  '         of available projects to remove or for use as input to other tools
  '      4) Deletes all subdirectories.
  '      5) Removes project raster data from disk and ANY GRID layers from
  '         current map document
  '      6) Removes project point data from disk and ANY Feature(ie shape) layers
  '         from current map document
  '      7) Broke out actual removing into separate RemoveProjectWk
  '      8) Provides message status when finished.
  '****************************************************************************
  '
  Private Sub RemoveProjectWp(Optional ByVal silent As Integer = 0)
    Dim layers As ApFramework9.ApLayers    'array of layers
    Dim dColl As ApFramework9.dCollection
    Dim pError As ApFramework9.ApError
    Dim errMsg As String

    Try
      If ApConfig.apProgMgr Is Nothing Then
        MsgBox("ApFramework9 is not loaded, load the framework and try again!")
        Exit Sub
      End If

      Dim extUid As New UIDClass
      extUid = New UIDClass
      extUid.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
      ' FindExtension yields Nothing when the extension is not loaded. The check stops before any
      ' layer lookup or deletion happens.
      Dim uniqueIdMgr As ApUniqueIDMgrExt.UniqueIDMgr = ApConfig.Editor.FindExtension(extUid)
      If uniqueIdMgr Is Nothing Then
        MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
        Exit Sub
      End If

      'Setup parameter array
      Dim fcTags As String
      Dim fcDTType As String
      Dim fcDTNull As String
      Dim fcDTDef As String
      Dim fcDTWidth As String
      Dim fcDTPrecision As String
      Dim fcDTFixedWidth As String
      Dim fcAliasName As String
      Dim fcModelName As String
      Dim fcDescription As String
      Dim params() As Object

      ' Each list is comma separated and parallel: position 0 describes ProjectArea and position 1
      ' describes ProjectPoint. Every non-empty list must keep the same count and order as fcTags.
      fcTags = "ProjectArea,ProjectPoint"
      fcDTType = "1,1"
      fcDTNull = "2,2"
      fcDTDef = "0,0"
      fcDTWidth = "4,1"
      fcDTPrecision = "1,1"
      fcDTFixedWidth = ""
      fcAliasName = "ProjectArea,ProjectPoint"
      fcModelName = "ProjectArea,ProjectPoint"
      fcDescription = "ProjectArea,ProjectPoint"
      params = New Object() {fcTags, fcDTType, fcDTNull, fcDTDef, fcDTWidth, fcDTPrecision, fcDTFixedWidth, fcAliasName, fcModelName, fcDescription}

      'Setup project header arrays
      Dim toolTitle As String
      Dim fExpandPath As String
      Dim fViewName As String
      toolTitle = "Remove Project"
      fViewName = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
      fExpandPath = CStr(0)
      ' The help link replaces spaces in the topic with underscores, so "Start New Project" ends
      ' in "#Start_New_Project".
      Dim strHeader() As Object = New Object() {toolTitle, ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), "", fExpandPath, fViewName, ApConfig.configNodeName}

      'Setup required field parameters for each input feature class and put them in instruction col
      'The first value has to be the layer tag.
      Dim instructCol As New Collection
      With instructCol
        'ProjectPoint Layer
        .Add("ProjectPoint,PROJECTID, 1, 1, 8, 0, 1, ProjectID, ProjectID, ProjectID")
        'ProjectArea Layer
        .Add("ProjectArea,ISREMOVED, 0, 0, 1, 0, 1, IsRemoved, IsRemoved, IsRemoved")
        .Add("ProjectArea, HYDROID, 1, 1, 8, 0, 1, HydroID, HydroID, HydroID")
        .Add("ProjectArea, NAME, 1, 4, 20, 0, 1, Name, Name, Name")
      End With

      'Make sure input layers conform  -- couldn't use standard GetLayers function since we needed special tags.
      dColl = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, params, strHeader, instructCol)

      'Setup error mssg if error colleciton is nothing
      If (dColl Is Nothing) Then
        errMsg = "Problem with input themes.  Operation cancelled!"
        Dim ex As New ApplicationException(errMsg)
        Throw ex
      End If

      ' Key "0" holds the resolved layers and key "1" holds the error. An error numbered 20000
      ' means the user cancelled, so the sub exits without a message.
      layers = dColl.GetValue(CStr(0))
      'Only one of the collection objects exists
      If layers Is Nothing Then
        pError = dColl.GetValue(CStr(1))
        If Not pError Is Nothing Then
          errMsg = "Problem with input themes.  Operation cancelled!"
          If pError.Number <> 20000 Then
            errMsg = pError.toString & " " & errMsg
            Dim ex As New ApplicationException(errMsg)
            Throw ex
          Else
            Exit Sub
          End If
        End If
      Else
        If layers.Count = 0 Then
          errMsg = "Problem with input layers,Operation cancelled!"
          Dim ex As New ApplicationException(errMsg)
          Throw ex
        End If

        ' RemoveProjectWk returns 0 on success, 20000 when it has already shown its own message,
        ' and 20003 after an exception. Only 0 and 20003 produce a message here, and only when
        ' silent is 0.
        Dim ErrID As Long = RemoveProjectWk(layers, toolTitle)
        If (ErrID <> 20000) Then
          If (silent = 0) Then
            If (ErrID = 0) Then
              MsgBox("Project removed successfully!", MsgBoxStyle.Information, toolTitle)
            Else
              MsgBox("Error occurred while removing project!", MsgBoxStyle.Information, toolTitle)
            End If
          End If
        End If
      End If

    Catch exc As Exception
      MsgBox(exc.Message, MsgBoxStyle.Information, "RemoveProjectWk")
    End Try
  End Sub
#End Region


  Private Function RemoveProjectWk(ByVal inputLayers As ApFramework9.ApLayers, _
                                   ByVal title As String) As Long
    Dim flds As ApFramework9.ApFields
    Dim pQF As IQueryFilter
    Dim pFC As IFeatureCursor
    Dim pFeat As IFeature
    Dim colIsRemoved As Integer
    Dim markravalue As Object
    Dim SuccessRa As Boolean
    Dim SuccessGra As Boolean
    Dim strMsg As String
    Dim bEditStarted As Boolean = False

    Try
      '1) Get project area Grid and update ISREMOVED field value = TRUE for selected project in project area 
      Dim paGrid As ApFramework9.ApLayer
      paGrid = inputLayers.GetApLayerByTagName("ProjectArea")

      Dim pPAFtrLyr As IFeatureLayer
      pPAFtrLyr = paGrid.pLayer
      Dim pPAFC As IFeatureClass
      pPAFC = pPAFtrLyr.FeatureClass

      '2) Get the ProjectPoint layer for the same project
      Dim projPointLayer As ApFramework9.ApLayer = inputLayers.GetApLayerByTagName("ProjectPoint")

      Dim pPTFtrLyr As IFeatureLayer
      pPTFtrLyr = projPointLayer.pLayer
      Dim pPTFC As IFeatureClass
      pPTFC = pPTFtrLyr.FeatureClass

      ' browse caption
      Dim browseProj As Hashtable
      browseProj = New Hashtable
      browseProj.Add("ProjectArea", paGrid)
      browseProj.Add("Caption", "Browse for projects to remove")
      browseProj.Add("BrowseType", frmSelectProject.BrowseType.remove)

      ' Any previous instance is closed so the shared holder only ever references the form opened
      ' here.
      If (Not HMSSelectProjectForms.hmsSelectProjectForm Is Nothing) Then HMSSelectProjectForms.hmsSelectProjectForm.Close()
      Dim fmSelectProject As frmSelectProject = New frmSelectProject(m_app, browseProj, m_caption)
      HMSSelectProjectForms.hmsSelectProjectForm = fmSelectProject

      HMSSelectProjectForms.hmsSelectProjectForm.ShowDialog()
      ' A holder left as Nothing after the dialog is treated as a cancel. Nothing has been removed
      ' yet at this point.
      If (HMSSelectProjectForms.hmsSelectProjectForm Is Nothing) Then
        Return 20000
      End If

      'Check existence of the input name
      Dim projectName As String = HMSSelectProjectForms.hmsSelectProjectForm.cboProjectName.Text
      'Check to see if the map in the toc exists
      If (ApConfig.apProgMgr.pUtils.ElementNameExist(m_doc, projectName) = False) Then
        strMsg = "There is no dataframe defined for project " & _
                              projectName & " in the Table of Contents."
        strMsg = strMsg & vbCrLf & "Project files need to be in the map to be automatically deleted!"
        strMsg = strMsg & vbCrLf & "You need to manually delete the project files, project point(s) " & _
                                   "and project area for project " & projectName & "."
        ApConfig.apProgMgr.ShowMsgBox(strMsg, _
                                     m_caption, _
                                     VBRUN.FormShowConstants.vbModeless, _
                                     VBRUN.FormShowConstants.vbModal)
        Return 20000
      End If

      ' The element name, not the display name, keys the raster folder, the feature dataset and
      ' the config map view node below. It must be resolved while the map is still in the
      ' document.
      Dim mapName As String = ApConfig.apProgMgr.pUtils.GetMapElementName(m_doc, projectName, Nothing)

      'Get the existing project map from ToC
      Dim ProjMap As IMap = ApConfig.apProgMgr.pUtils.GetMapByName(m_doc, projectName)

      Dim rasterLocation As String = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName, projectName)
      Dim vectorLocation As String = ApConfig.apProgMgr.GetVectorLocation(ApConfig.configNodeName, projectName)

      'Get the vector project area workspace
      Dim pVectorProjPolyWS As IWorkspace = ApConfig.apProgMgr.pUtils.getWorkSpace(ProjMap)
      ' remove map project from main view
      m_doc.Maps.Remove(ProjMap)
      m_doc.UpdateContents()
      m_activeview.Refresh()

      ' Stays -1 when the config value is missing or not numeric. In that case neither vector
      ' branch runs and SuccessGra stays False, so the area feature is only flagged, never
      ' deleted.
      Dim insideMain As Integer = -1
      Dim resultStr As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GenerateProject", "InsideMain", projectName)
      If (IsNumeric(resultStr) = True) Then
        insideMain = CInt(resultStr)
      End If

      Dim mapViewsNode As MSXML2.IXMLDOMNode = ApConfig.apProgMgr.GetMapViewsNode(ApConfig.configNodeName)
      Dim mvNode As MSXML2.IXMLDOMNode
      If (Not mapViewsNode Is Nothing) Then
        mvNode = ApConfig.apProgMgr.pXMLMgr.GetChildNodeByName(mapViewsNode, mapName, True)
        If (Not mvNode Is Nothing) Then
          mapViewsNode.removeChild(mvNode)
        End If
      End If

      'Delete the folder for this project 
      SuccessRa = ApFunctions.DeleteFolder(rasterLocation & mapName)
      ' 1 means the project vectors live in a feature dataset named after the map inside the
      ' project workspace. 0 means they live at a separate path that is deleted as a file.
      If (insideMain = 1) Then
        Dim pFDS As IFeatureDataset
        pFDS = m_hmsFunctions.OpenFeatureDataset(pVectorProjPolyWS, mapName)
        SuccessGra = ApFunctions.DeleteDataset(pFDS)
      End If
      If (insideMain = 0) Then
        SuccessGra = ApFunctions.DeleteFile(vectorLocation)
      End If

      ' Now edit project layers and remove references to projects layers
      pQF = New QueryFilter

      flds = paGrid.Fields
      Dim pApField As ApFramework9.ApField = flds.GetApFieldByTagName("NAME")
      pQF = New QueryFilter
      ' Single quotes are doubled so the name stays a valid SQL literal. For example, Bob's Creek
      ' becomes 'Bob''s Creek'.
      pQF.WhereClause = pApField.Name & " = '" & Replace(HMSSelectProjectForms.hmsSelectProjectForm.cboProjectName.Text, "'", "''") & "'"
      '
      flds = paGrid.Fields
      pApField = flds.GetApFieldByTagName("HYDROID")
      Dim projectIDColIdx As Integer = pApField.index

      flds = paGrid.Fields
      pApField = flds.GetApFieldByTagName("ISREMOVED")
      colIsRemoved = pApField.index
      'Get the info needed to set the IsRemoved afield
      '1) search and get the row 
      pFC = pPAFC.Search(pQF, False)
      pFeat = pFC.NextFeature
      'Get info needed to set the ProjectID field
      Dim dSet As IDataset
      dSet = pPAFC
      Dim ws As IWorkspace = dSet.Workspace

      m_utilsGen.Try2RegisterAsVersioned(dSet, True)
      'Start Edit
      ApConfig.Editor.StartEditing(ws)
      bEditStarted = True
      ' One operation wraps both the area edit and the point deletions, so they are stopped
      ' together below.
      ApConfig.Editor.StartOperation()  'We could turn this off

      If Not pFeat Is Nothing Then
        ' The area's HydroID links it to the points, whose PROJECTID holds the same value.
        markravalue = pFeat.Value(projectIDColIdx)
        ' Features are deleted only when both the folder and the vector data were deleted.
        ' Otherwise ISREMOVED is set to 1, which keeps the record but hides the project from later
        ' project lists.
        If (SuccessGra And SuccessRa) = True Then
          pFeat.Delete()
        Else
          pFeat.Value(colIsRemoved) = 1
          pFeat.Store()
        End If
      End If
      ' The area cursor is released here because pFC is reused for the point search. The Finally
      ' block only releases the last cursor.
      Marshal.ReleaseComObject(pFC)
      pFC = Nothing

      '2)  edit ProjectPoint layer
      flds = projPointLayer.Fields
      pApField = flds.GetApFieldByTagName("PROJECTID")
      pQF = New QueryFilter

      ' A null HydroID skips the point search entirely, so no points are touched.
      If Not markravalue Is Nothing AndAlso Not IsDBNull(markravalue) Then
        pQF.WhereClause = pApField.Name & " = " & CLng(markravalue)

        pFC = pPTFC.Search(pQF, False)
        pFeat = pFC.NextFeature
        While Not pFeat Is Nothing
          ' Points are never flagged, only deleted, and only when both disk deletions succeeded.
          If (SuccessGra And SuccessRa) = True Then
            pFeat.Delete()
          End If
          pFeat = pFC.NextFeature
        End While
      End If

      ' Stop edit
      ApConfig.Editor.StopOperation("")
      ' StopEditing(True) saves the edits made above.
      ApConfig.Editor.StopEditing(True)

      ' Returning 20000 tells the caller the message has already been shown, so no second box
      ' appears.
      If Not ((SuccessGra = True) And (SuccessRa = True)) Then
        strMsg = "The function removed the project references from ArcMap for the project '" & _
                                 projectName & "'."
        strMsg = strMsg & vbCrLf & "However, it could not successfully delete project files from disk due to lock " & _
                                   "conflicts with ArcMap."
        strMsg = strMsg & vbCrLf & "The field 'ISREMOVED' has been set to 1 in layer '" & _
                                 pPAFC.AliasName & "."
        strMsg = strMsg & vbCrLf & "You need to manually delete the project files as well as project " & _
                                   "point(s) and project area features for project from Main View."
        ApConfig.apProgMgr.ShowMsgBox(strMsg, _
                                     m_caption, _
                                     VBRUN.FormShowConstants.vbModeless, _
                                     VBRUN.FormShowConstants.vbModal)
        Return 20000
      End If
      Return 0

    Catch e As Exception
      ' When an exception occurs during the edit session started here, the open operation is
      ' closed and the edits are discarded with StopEditing(False).
      If bEditStarted AndAlso (ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing) Then
        ApConfig.Editor.StopOperation("")
        ApConfig.Editor.StopEditing(False)
      End If

      If StrComp(e.Message, 20000, CompareMethod.Text) <> 0 Then MsgBox(e.Message, MsgBoxStyle.Information, title)
      Return 20003
    Finally
      ' The cursor and filter are released on every path, including early returns and exceptions.
      If Not pFC Is Nothing Then
        Marshal.ReleaseComObject(pFC)
        pFC = Nothing
      End If

      If Not pQF Is Nothing Then
        Marshal.ReleaseComObject(pQF)
        pQF = Nothing
      End If
    End Try
  End Function

End Class
End Namespace
