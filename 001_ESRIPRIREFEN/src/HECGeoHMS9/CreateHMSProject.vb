' Adds an ArcMap command that builds a HEC-HMS project folder from files chosen on a setup dialog.
' OnClick captures the document, focus map and active view and stops quietly unless the document
' is saved. It then calls HMSProjectSetupWp, which calls HMSProjectSetupWk. HMSProjectSetupWk
' depends on the view and cursor fields that OnClick sets. It copies the met, gage, DSS and basin
' files into the chosen folder, writes the .run, .hms and control files, copies shapefile-related
' files from the map's raster folder, and shows a report. The value 20000 acts as a quiet cancel
' code through every method and never produces an error message.
Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Collections
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Utility
Imports ApFramework9

Namespace HECGeoHMS9
'************************************************************************************************
' NAME: CreateHMS Project
'
' Description: Creates a HMS project with proj, met, basin, control files and within a specified
'               HMS directory
'
'************************************************************************************************

<ComClass(CreateHMSProject.ClassId, CreateHMSProject.InterfaceId, CreateHMSProject.EventsId)> _
Public Class CreateHMSProject
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "DCE6BBA9-6EEF-41DB-951C-8FC1819A1D27"
    Public Const InterfaceId As String = "FBD212E0-BFA2-4584-8A75-2731D4B25C1C"
    Public Const EventsId As String = "891D1719-7209-4546-9D33-E08C8D4CD69F"
#End Region
    ''' <summary>
    ''' Set by OnCreate from the hook. The document, map and view fields below are filled on each
    ''' OnClick, so they always reflect the map in focus when the command runs.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen

    '-------------------- Standard methods --------------------
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        ' The configuration object supplies the tool category used to build the command name.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Create HEC-HMS Project"
        m_message = "Create HEC-HMS Project"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        If Not ApConfig.apProgMgr Is Nothing Then
            ' Reads the help topic from the framework's function parameters, but only when the
            ' framework manager is loaded.
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, _
                "HMSProjectSetup", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkHelpTopic), "")
        End If
        ' Falls back to the caption when no topic is configured, so the help topic is never empty.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            ' An unsaved document aborts the command with the sentinel message 20000, which the
            ' catch below recognises and does not display.
            If Not m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) Then
                Throw New System.ApplicationException(CStr(20000))
            End If
            m_mousecursor = New MouseCursor
            ' The cursor is set again inside HMSProjectSetupWk, which calls SetCursor on this
            ' field and so needs OnClick to have created it first.
            m_mousecursor.SetCursor(2)
            HMSProjectSetupWp()
        Catch exc As Exception
            ' Every exception except the sentinel is shown to the user; the sentinel means the
            ' user was already informed or chose to stop.
            If StrComp(exc.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                ApConfigBasic.ShowMsg(exc.Message, MsgBoxStyle.Information, m_caption, False, -1)
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Reports only real failures of the worker. A return of 20000 (overwrite declined) or 0
    ''' (success or dialog dismissed) shows nothing, and the silent argument suppresses even the
    ''' failure message.
    ''' </summary>
    Private Overloads Sub HMSProjectSetupWp(Optional ByVal silent As Integer = 0)
        Dim formTitle As String
        Dim lRet As Long
        Try
            ' HMSProjectSetupWk uses apProgMgr without checking it, so this guard must run first.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            formTitle = "HMS Project Setup"
            lRet = HMSProjectSetupWk(formTitle)
            ' Example: if the user answers No to the overwrite prompt, the worker returns 20000
            ' and no message appears; a return of 20003 with silent = 0 shows the generic error.
            If lRet <> CLng(20000) Then
                If silent = 0 Then
                    If lRet <> 0 Then MsgBox("Error occurred HMS project setup definition!", MsgBoxStyle.Information, formTitle)
                End If
            End If

        Catch exc As Exception
            ' Exceptions rethrown by the worker, such as a failed copy, end up here with their own
            ' message.
            MsgBox(exc.Message, MsgBoxStyle.Information, "HMSProjectSetupWp")

        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 on success or when the dialog is dismissed, and 20000 when the user refuses to
    ''' overwrite. On any exception it sets 20003 and rethrows, so the caller sees the exception
    ''' rather than that value.
    ''' </summary>
    Public Function HMSProjectSetupWk(ByVal title As String) As Long


        Try
            Dim sElev As String
            Dim fbasin As FileInfo
            Dim s_file As String
            Dim fgage As FileInfo
            Dim fmet As FileInfo
            Dim fdss As FileInfo
            Dim sdss As String
            Dim fhms As FileInfo
            Dim HMSdir As String
            Dim dsBasin As DateTime
            Dim deBasin As DateTime
            Dim fcontrol As FileInfo
            Dim sdir1 As String
            Dim RasterPath As String
            Dim projname As String
            Dim runname As String
            Dim hmsversion As String
            Dim zFullFilePath As String
            Dim strBuilder As StringBuilder
            Dim frmProjectSetupWk As frmCreateHMSProject
            Dim sHMSdir As String
            Dim psr As Boolean
            Dim zFullName As String
            hmsversion = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, _
                "HMSModel", "hmsversion", "")
            ' Falls back to the literal default when no HMS version is configured; the value is
            ' written into the project file header.
            hmsversion = IIf(hmsversion = "", "3.4.0", hmsversion)

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Creating HMS project."
            RasterPath = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName, m_map.Name)
            ' Guarantees a trailing backslash so file names can be appended directly, for example
            ' C:\r becomes C:\r\ and C:\r\ stays unchanged.
            RasterPath = IIf(Right(RasterPath, 1) = "\", RasterPath, RasterPath & "\")
            projname = ApConfig.apProgMgr.pMap.Name

            ' Closes any dialog still held in the shared form slot so that only one setup form
            ' exists at a time.
            If Not HMSCreateHMSProjectForms.CreateHMSProject Is Nothing Then
                HMSCreateHMSProjectForms.CreateHMSProject.Close()
            End If

            frmProjectSetupWk = New frmCreateHMSProject(RasterPath)
            HMSCreateHMSProjectForms.CreateHMSProject = frmProjectSetupWk
            HMSCreateHMSProjectForms.CreateHMSProject.ShowDialog()
            ' Leaving here returns the default value 0, so cancelling the dialog is treated as
            ' success and reports nothing.
            If HMSCreateHMSProjectForms.CreateHMSProject Is Nothing Then Exit Function
            If Not HMSCreateHMSProjectForms.CreateHMSProject.bOK Then Exit Function

            sHMSdir = HMSCreateHMSProjectForms.CreateHMSProject.txtHMSLocation.Text
            ApConfig.MakeSureDirectoryPathExists(sHMSdir & "\")
            ' From here on, the project file is named after the map name from the framework
            ' manager, not after any text entered on the form.
            HMSdir = sHMSdir & "\" & projname & ".hms"

            s_file = HMSCreateHMSProjectForms.CreateHMSProject.txtMetFile.Text
            sElev = HMSCreateHMSProjectForms.CreateHMSProject.txtBasinFile.Text

            runname = HMSCreateHMSProjectForms.CreateHMSProject.txtRunName.Text

            '''' Construct Control File Name
            zFullFilePath = sHMSdir & "\" & runname & "_control" & ".control"

            ''  delete files if they already exist
            fhms = New FileInfo(HMSdir)

            ' An existing .hms file is deleted only after confirmation. Declining returns 20000
            ' before any file is touched.
            If fhms.Exists Then
                If MsgBox(HMSdir & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Overwrite") = MsgBoxResult.No Then
                    HMSProjectSetupWk = 20000
                    Exit Function
                Else
                    psr = True
                    fhms.Delete()
                End If
            End If

            ''copy relevant files
            strBuilder = New StringBuilder
            strBuilder.Append("--- HMS project file copy report ---")
            strBuilder.Append(vbCrLf)
            strBuilder.Append(vbCrLf)
            strBuilder.Append(fhms.Name & " successfully copied")
            strBuilder.Append(vbCrLf)
            fmet = New FileInfo(s_file)
            ' Overwrites a file of the same name in the project folder. A missing source file
            ' throws, which ends the whole setup with code 20003.
            fmet.CopyTo(sHMSdir & "\" & fmet.Name, True)
            strBuilder.Append(fmet.Name & " successfully copied")
            strBuilder.Append(vbCrLf)

            sdir1 = HMSCreateHMSProjectForms.CreateHMSProject.txtGageFile.Text
            fgage = New FileInfo(sdir1)
            ' The gage file is optional and is renamed to the project name when copied.
            If fgage.Exists Then
                fgage.CopyTo(sHMSdir & "\" & projname & ".gage", True)
                strBuilder.Append(fgage.Name & " successfully copied")
                strBuilder.Append(vbCrLf)
            End If

            ' Derives the DSS name by replacing the last four characters of the met path. For
            ' example, D:\x\met1.met becomes D:\x\met1.dss, so this assumes a three-letter
            ' extension.
            sdss = s_file.Substring(0, s_file.Length - 4) & ".dss"

            fdss = New FileInfo(sdss)
            If fdss.Exists Then
                fdss.CopyTo(sHMSdir & "\" & fdss.Name, True)
                strBuilder.Append(fdss.Name & " successfully copied")
                strBuilder.Append(vbCrLf)
            End If


            fbasin = New FileInfo(sElev)
            ' The basin file is required in the same way as the met file; a missing source throws.
            fbasin.CopyTo(sHMSdir & "\" & fbasin.Name, True)
            strBuilder.Append(fbasin.Name & " successfully copied")
            strBuilder.Append(vbCrLf)

            ' The .run file is required even though the 2 links that use it are not (Basin - Project)
            Dim runFilePath As String = sHMSdir & "\" & projname & ".run"
            ' Opens the file in append mode, so a run file left from an earlier setup keeps its
            ' entries and gains another Run block.
            Using swRun As New StreamWriter(runFilePath, True)
                swRun.WriteLine("Run: " & runname)
                swRun.WriteLine("      Default Description: Yes")
                If fdss.Exists Then
                    swRun.WriteLine("      DSS File: " & fdss.Name)
                End If
                swRun.WriteLine("      Basin: " & projname)
                ' The Precip name is the met file name without its extension, matching the
                ' Precipitation entry written to the project file.
                swRun.WriteLine("      Precip: " & System.IO.Path.GetFileNameWithoutExtension(fmet.Name))
                swRun.WriteLine("      Control: " & runname & "_control")
                swRun.WriteLine("End:")
                swRun.Flush()
                swRun.Close()
            End Using
            strBuilder.Append(projname & ".run" & " successfully copied")
            strBuilder.Append(vbCrLf)

            '' get control file data
            deBasin = HMSCreateHMSProjectForms.CreateHMSProject.dtStart.Value
            ' deBasin holds the form's start value and dsBasin holds its end value; the control
            ' file below writes them in that order.
            dsBasin = HMSCreateHMSProjectForms.CreateHMSProject.dtEnd.Value

            ' A combo box text that is not a whole number makes CLng throw, and the setup fails
            ' with 20003 after the earlier files have already been copied.
            Dim delTAmin As Long = CLng(HMSCreateHMSProjectForms.CreateHMSProject.cboInterval.Text)


            '' write project file  "myproject.hms"
            Using sw As New StreamWriter(HMSdir)
            sw.WriteLine("Project: " & projname)
            sw.WriteLine("     Description: GeoHMS generated project for " & projname)
            sw.WriteLine("     Version: " & hmsversion)
            If fdss.Exists Then
                sw.WriteLine("      DSS File: " & fdss.Name)
            End If
            sw.WriteLine("End:")
            sw.WriteLine("")

            ' Uses the same four-character trim as the DSS path. For example, met1.met gives the
            ' precipitation name met1.
            sw.WriteLine("Precipitation: " & fmet.Name.Substring(0, fmet.Name.Length - 4))
            sw.WriteLine("     FileName: " & fmet.Name)
            sw.WriteLine("     Description: GeoHMS generated met file for " & projname)
            sw.WriteLine("End:")
            sw.WriteLine("")

            sw.WriteLine("Basin: " & projname)
            sw.WriteLine("     FileName: " & fbasin.Name)
            sw.WriteLine("     Description: GeoHMS generated basin file for " & projname)
            sw.WriteLine("End:")
            sw.WriteLine("")

            ' Fixed default settings are written for every generated project; none of them come
            ' from the form.
            sw.WriteLine("ProjectSettings:")
            sw.WriteLine("     Default Unit System: English")
            sw.WriteLine("     Default Loss Method: Initial+Constant")
            sw.WriteLine("     Default Transform Method: Modified Clark")
            sw.WriteLine("     Default Baseflow Method: Recession")
            sw.WriteLine("     Default Route Method: Muskingum")
            sw.WriteLine("     Default Precip Method: Specified Average")
            sw.WriteLine("     Default Evapotrans Method: Unspecified Evapotranspiration")
            sw.WriteLine("     Default Snow Method: Undefined")
            sw.WriteLine("End:")
            sw.WriteLine("")
            sw.Flush()

            zFullFilePath = sHMSdir & "\" & runname & "_control" & ".control"
            ' The control file path is the same one built earlier from the run name.
            fcontrol = New FileInfo(zFullFilePath)
            ' control file deletion in case user deleted whole HMS project but kept files
            If fcontrol.Exists Then
                ' An existing control file is removed here and rewritten below.
                fcontrol.Delete()
            End If
                ' add dummy control file name in case user does not like default generated by HMS
                Using sw
                    ' Adds a Control entry to the project file so that the project references the
                    ' control file written below by its exact name.
                    sw.WriteLine("")
                    sw.WriteLine("Control: " & runname & "_control")
                    sw.WriteLine("     FileName: " & runname & "_control" & ".control")
                    sw.WriteLine("     Description:")
                    sw.WriteLine("End:")
                    sw.Flush()
                End Using
            sw.Close()
            End Using

            ' make sure the control file name matches the run name containing date
            ' because HMS uses the same name as run for the date format.

            Using swControl As New StreamWriter(zFullFilePath)
                swControl.WriteLine("Control: " & runname & "_control")
                ' Uses the invariant culture, so month names are in English whatever the machine
                ' locale is.
                swControl.WriteLine("     Last Modified Date: " & Now.ToString("dd MMMM yyyy", System.Globalization.CultureInfo.InvariantCulture))

                ' Hours and minutes are not zero-padded, so 09:05 is written as 9:5; the start and
                ' end times follow the same pattern.
                swControl.WriteLine("     Last Modified Time: " & Now.Hour & ":" & Now.Minute)
                swControl.WriteLine("     Start Date: " & deBasin.ToString("dd MMMM yyyy", System.Globalization.CultureInfo.InvariantCulture))
                swControl.WriteLine("     Start Time: " & deBasin.Hour & ":" & deBasin.Minute)
                swControl.WriteLine("     End Date: " & dsBasin.ToString("dd MMMM yyyy", System.Globalization.CultureInfo.InvariantCulture))
                swControl.WriteLine("     End Time: " & dsBasin.Hour & ":" & dsBasin.Minute)
                ' The interval is written as the plain number taken from the combo box.
                swControl.WriteLine("     Time Interval: " & delTAmin)
                swControl.WriteLine("End:")
                swControl.Flush()
                swControl.Close()
            End Using
            strBuilder.Append(runname & "_control.control" & " successfully copied")
            strBuilder.Append(vbCrLf)

            Dim dirInfo As New DirectoryInfo(RasterPath)
            Dim dirHMSProject As New DirectoryInfo(sHMSdir)
            Dim fdirHMSInfo As FileInfo
            Dim RasterFile As FileInfo
            ' Only the values matter here. ContainsValue compares them with FileInfo.Extension
            ' using case-sensitive equality, so .SHP would not match .shp.
            Dim extList As New Hashtable
            extList.Add("map", ".map")
            extList.Add("mod", ".mod")
            extList.Add("dbf", ".dbf")
            extList.Add("shp", ".shp")
            extList.Add("shx", ".shx")
            extList.Add("sbx", ".sbx")
            extList.Add("sbn", ".sbn")
            extList.Add("prj", ".prj")

            ' copy shp, dbf files from raster folder
            If dirInfo.Exists AndAlso dirHMSProject.Exists Then
                For Each RasterFile In dirInfo.GetFiles
                    If extList.ContainsValue(RasterFile.Extension) Then
                        ' HMSdir is reused here as the source path in the raster folder; the
                        ' project file has already been written, so its earlier value is no longer
                        ' needed.
                        zFullName = sHMSdir & "\" & RasterFile.Name
                        HMSdir = RasterPath & RasterFile.Name
                        ' When the HMS folder is the raster folder itself, source and target are
                        ' the same file and copying is skipped.
                        If String.Compare(System.IO.Path.GetFullPath(zFullName), System.IO.Path.GetFullPath(HMSdir), StringComparison.OrdinalIgnoreCase) = 0 Then
                            ' Source and target are the same file, so it is already in place.
                        ElseIf ApConfigBasic.fileExist(HMSdir) Then
                            fdirHMSInfo = New FileInfo(zFullName)
                            ' File.Copy below does not overwrite, so an existing target must be
                            ' removed first. If removal fails, the file is noted in the report and
                            ' skipped.
                            If fdirHMSInfo.Exists Then
                                Try
                                    fdirHMSInfo.Delete()
                                Catch ex As Exception
                                    strBuilder.Append(RasterFile.Name & " already exists in the HMS project directory and could not be deleted")
                                    strBuilder.Append(vbCrLf)
                                    Continue For
                                End Try
                            End If
                            File.Copy(HMSdir, zFullName, False)
                            strBuilder.Append(RasterFile.Name & " successfully copied")
                            strBuilder.Append(vbCrLf)
                        Else
                            strBuilder.Append(RasterFile.Name & " does not exist in the source directory")
                            strBuilder.Append(vbCrLf)
                        End If
                    End If
                Next
            End If

            ' The report is shown modally, so the method returns only after the user closes it.
            ApConfig.apProgMgr.ShowMsgBox(strBuilder.ToString, title, Nothing, VBRUN.FormShowConstants.vbModal)
            Return 0

        Catch caught As Exception
            HMSProjectSetupWk = 20003 'HMSErrors.failCreateHMSProj
            Throw caught
        Finally
            ' Runs on success, failure and early exit alike, and uses the active view captured in
            ' OnClick.
            m_activeview.Refresh()
        End Try

    End Function

End Class
End Namespace
