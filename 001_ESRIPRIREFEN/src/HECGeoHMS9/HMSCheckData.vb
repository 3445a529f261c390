' Runs a consistency check over four HMS project layers (River, Subbasin, ProjectPoint and
' Centroid) as an ArcGIS command and writes the findings to a text log. OnCreate sets the
' command's caption, category and help topic; OnClick captures the current document, focus map and
' view into fields, makes sure the ApFramework9 work-manager extension is loaded, and calls
' HMSCheckDataWp. HMSCheckDataWp resolves the four layers through
' HMSFunctions.GetApLayersByWrapper and hands them to HMSCheckDataWk. HMSCheckDataWk opens
' SkelConstCheck.txt and runs five checks in a fixed order, all writing through one shared
' StreamWriter, then folds their counts into 0, 1 or -1. The later methods read m_doc,
' m_activeview and m_mousecursor, which only OnClick sets, so OnClick has to run before any of
' them.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports System.IO
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.PRIREFEN.HECGeoHMS9.apIHMS


Namespace HECGeoHMS9
''' <summary>
''' The three GUIDs register this class with COM; they must stay identical to ClassId, InterfaceId
''' and EventsId below, or the command is registered under different identifiers.
''' </summary>
<ComClass("84DB744A-A514-4C85-BB47-312B5D97A749", "A1131C34-E2BC-4E5B-8BBD-25FECE56486B", "C50843B5-4B42-4E68-ACE6-81A5C0E991AF")> _
Public Class HMSCheckData
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "Class GUIDs"
    ''' <summary>
    ''' Exposed as constants so registration code and the ComClass attribute share one set of
    ''' identifiers.
    ''' </summary>
    Public Const ClassId As String = "84DB744A-A514-4C85-BB47-312B5D97A749"
    Public Const InterfaceId As String = "A1131C34-E2BC-4E5B-8BBD-25FECE56486B"
    Public Const EventsId As String = "C50843B5-4B42-4E68-ACE6-81A5C0E991AF"
#End Region

#Region "Class Members"
    Private Const SW_SHOWNORMAL As Integer = 1
    ''' <summary>
    ''' Application hook received in OnCreate; the document, status bar, progress bar and extension
    ''' lookup are all reached through it.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' Set anew in each OnClick; CheckSkelRiverConnect and CheckSkelVIPRelevance read its
    ''' SearchTolerance, so it is Nothing until the command has been clicked once.
    ''' </summary>
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    ''' <summary>
    ''' Same object as m_map, seen through IActiveView; HMSCheckDataWk and CheckSkelUnique refresh
    ''' it in their Finally blocks.
    ''' </summary>
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    ''' <summary>
    ''' Created in OnCreate; supplies the tools category and receives the project ID read in
    ''' HMSCheckDataWp.
    ''' </summary>
    Private m_hmsConfig As HMSConfig
    ''' <summary>
    ''' Created in OnClick and reused by HMSCheckDataWk, which calls SetCursor on it without
    ''' creating its own.
    ''' </summary>
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    ''' <summary>
    ''' Source of GetApLayersByWrapper, which turns the layer descriptions built in HMSCheckDataWp
    ''' into an ApLayers collection.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' After OnCreate this holds a fixed topic text; HMSCheckDataWp turns it into the anchor of the
    ''' help link it passes to the wrapper.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Setup is left to OnCreate, because the application hook only arrives there.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region "Overridden Class Methods"
    'Replace calls to ShellExecute API's with Shell-call
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" ( _
                    ByVal hwnd As Long, _
                    ByVal lpOperation As String, _
                    ByVal lpFile As String, _
                    ByVal lpParameters As String, _
                    ByVal lpDirectory As String, _
                    ByVal nShowCmd As Long) As Long


    ''' <summary>
    ''' Called once by the framework with the application object as hook; fills the base-class
    ''' caption, name, category, tooltip and help settings that the framework shows for the command.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        ' HMSConfig is built from the same application object; its ToolsCategory becomes this
        ' command's category.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        'framework
        MyClass.m_bitmap = Nothing
        MyClass.m_category = m_hmsConfig.ToolsCategory
        MyClass.m_caption = "Check Data"
        MyClass.m_message = "Check Data"
        ' The name joins category and caption with an underscore, so with a category of Tools the
        ' name would be Tools_Check Data.
        MyClass.m_name = MyClass.m_category & "_" & MyClass.m_caption
        MyClass.m_toolTip = MyClass.m_caption
        MyClass.m_helpFile = ApConfig.helpFileName
        'topic
        If Not ApConfig.apProgMgr Is Nothing Then
            ' The topic is looked up under the CheckData function entry only when the program
            ' manager exists; otherwise the field stays Nothing, which VB compares equal to "" in
            ' the next step.
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), _
                    "CheckData", _
                    ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apkHelpTopic), _
                    "")
        End If
        ' IIf evaluates both branches and returns Object; when the lookup gave a blank or Nothing,
        ' the caption "Check Data" becomes the base-class help topic.
        MyClass.m_helpTopic = IIf(m_helpTopic = "", MyClass.m_caption, m_helpTopic)

        ' This overwrites only the private field, not the base-class topic set just above;
        ' HMSCheckDataWp later turns "HMS Data Check" into the anchor HMS_Data_Check.
        m_helpTopic = "HMS Data Check"
    End Sub

    ''' <summary>
    ''' Entry point for a click: refreshes the map references, confirms the framework extension is
    ''' present and runs the wrapper with silent set to 0.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim apProgWork As ApFramework9.ApProgWorkMgr
        Dim uid As ESRI.ArcGIS.esriSystem.UID

        Try
            ' Document and focus map are re-read on every click, so the checks always work on
            ' whichever map has focus at that moment.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The map object also implements IActiveView; this assignment is an interface cast on
            ' the same COM object.
            m_activeview = m_map
            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor
            ' Uses the same cursor id that HMSCheckDataWk and the check methods set while they
            ' run.
            m_mousecursor.SetCursor(2)


            uid = New ESRI.ArcGIS.esriSystem.UID
            uid = New ESRI.ArcGIS.esriSystem.UID
            ' The extension is found by its ProgID; when it is not loaded, the user is told and
            ' nothing is checked.
            uid.Value = "ApFramework9.ApProgWorkMgr"
            apProgWork = CType(m_app.FindExtensionByCLSID(uid), ApFramework9.ApProgWorkMgr)
            If apProgWork Is Nothing Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If

            ' A silent value of 0 lets HMSCheckDataWp show the final result dialog and the offer
            ' to open the log.
            HMSCheckDataWp(0)

        Catch er As Exception
            ' A message of "20000" (compared without regard to case) and the user-cancel text are
            ' swallowed; any other exception is shown with this class's type name.
            If StrComp(er.Message, "20000", CompareMethod.Text) <> 0 And er.Message <> "Operation cancelled by the user!" Then
                ApConfigBasic.ShowMsg(Me.GetType.ToString & vbCrLf & er.Message, MsgBoxStyle.Information, m_caption, False, -1)
            End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Builds parallel comma-separated descriptions of the four layers, lets GetApLayersByWrapper
    ''' resolve them, runs HMSCheckDataWk and reports its result; a nonzero silent value suppresses
    ''' the closing dialog.
    ''' </summary>
    Private Sub HMSCheckDataWp(ByVal silent As Integer)
        Dim pApLayers As ApFramework9.ApLayers
        Dim sProjectID As String
        Dim layerNames As String
        Dim xLabel1, xLabel2 As String
        Dim pxScale As String
        Dim bAutoAddToMap1 As String
        Dim selectedLayerNames As String
        Dim dCollection As ApFramework9.dCollection
        Dim v As String
        Dim sArgs As String
        Dim vArgs As Object()
        Dim sInputTheme As String
        Dim sTitleTheme As String
        Dim lResult As Integer
        Dim LogFile As String
        Dim msg As String
        Dim strs As Object()
        Dim retCd As Long

        Try

            ' Every later step goes through apConfig.apProgMgr, so the method stops early when the
            ' framework is missing.
            If apConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            ' The active project ID is read from the GenerateProject entry of the configuration
            ' node.
            sProjectID = apConfig.apProgMgr.GetFunctionParam(apConfig.configNodeName(""), "GenerateProject", "ActiveProjectID", "")
            ' A blank ID becomes 999; IIf returns Object, so the number turns back into the string
            ' "999" on assignment.
            sProjectID = IIf(sProjectID = "", 999, sProjectID)
            ' A non-numeric ID is left out of m_hmsConfig, which keeps whatever ProjectID it had
            ' before.
            If IsNumeric(sProjectID) Then m_hmsConfig.ProjectID = sProjectID

            ' Every list below has four entries in the same order: River, Subbasin, ProjectPoint,
            ' Centroid. These tag names are the ones the check methods later pass to
            ' GetApLayerByTagName, so a change here must be matched there, and the position of
            ' each entry must stay aligned across all lists.
            layerNames = "River" & "," & "Subbasin" & "," & "ProjectPoint" & "," & "Centroid"
            v = "1" & "," & "1" & "," & "1" & "," & "1"
            sArgs = "0" & "," & "0" & "," & "0" & "," & "0"
            xLabel1 = "0" & "," & "0" & "," & "0" & "," & "0"
            xLabel2 = "3" & "," & "4" & "," & "1" & "," & "1"
            pxScale = "1" & "," & "1" & "," & "1" & "," & "1"
            bAutoAddToMap1 = ""
            ' selectedLayerNames, sInputTheme and sTitleTheme spell the point layer as
            ' ProjectPoints or Project Points; they are passed to the wrapper exactly as written.
            selectedLayerNames = "River" & "," & "Subbasin" & "," & "ProjectPoints" & "," & "Centroid"
            sInputTheme = "River" & "," & "Subbasin" & "," & "Project Points" & "," & "Centroid"

            sTitleTheme = "River" & "," & "Subbasin" & "," & "ProjectPoints" & "," & "Centroid"

            'Note: the last one is the title
            strs = New Object() {layerNames, v, sArgs, xLabel1, xLabel2, pxScale, bAutoAddToMap1, selectedLayerNames, sInputTheme, sTitleTheme}
            msg = "HMS Check Data"
            ' The second element is a compiled-help link built from the application path, the help
            ' file name and the topic with spaces turned into underscores; the last two elements
            ' are the focus map's element name and the configuration node name.
            vArgs = New Object() {msg, _
       ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/HEC-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), _
       "", "1", apConfig.apProgMgr.GetElementName(apConfig.apProgMgr.pMxDoc.FocusMap), apConfig.configNodeName("")}

            '
            'otherWks
            '
            Dim otherCol As Collection

            ' Extra field descriptions for the wrapper, one comma string per field, each starting
            ' with the layer tag and the field tag.
            otherCol = New Collection
            With otherCol
                ' These Subbasin NAME and HYDROID tags are the ones CheckSkelUnique and the
                ' containment checks later fetch with GetApFieldByTagName.
                .Add("Subbasin,NAME, 1, 4, 20, 0, 1, Name, Name, Name")
                .Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
            End With
            '
            dCollection = m_hmsFunctions.GetApLayersByWrapper(apConfig.apProgMgr, strs, vArgs, otherCol)
            ' A Nothing result means the layers could not be resolved at all; the exception is
            ' caught at the end of this method and shown together with its stack trace.
            If dCollection Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Dim appEx As New ApplicationException(msg)
                Throw appEx
            Else
                ' The wrapper's collection keeps the resolved layers under key "0" and an ApError
                ' under key "1" when resolution failed.
                pApLayers = dCollection.GetValue("0")
                If pApLayers Is Nothing Then
                    ' When neither layers nor an ApError came back, no branch applies and the
                    ' method returns without any message.
                    Dim ap As ApFramework9.ApError = dCollection.GetValue("1")
                    If Not ap Is Nothing Then
                        msg = "Problem with input themes.  Operation cancelled!"
                        ' ApError number 20000 ends the method quietly; any other number is
                        ' prefixed to the message and raised.
                        If ap.Number <> 20000 Then
                            msg = ap.toString & " " & msg
                            Dim appEx As New ApplicationException(msg)
                            Throw appEx
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    ' An empty layer collection is reported as an input problem before any log
                    ' file is created.
                    If pApLayers.Count = 0 Then
                        msg = "Problem with input themes.  Operation cancelled!"
                        Dim appEx As New ApplicationException(msg)
                        Throw appEx
                    End If

                    ' LogFile is passed ByRef and comes back holding the full path of the log that
                    ' HMSCheckDataWk wrote.
                    retCd = HMSCheckDataWk(pApLayers, "HMS Check Data", LogFile)

                    ' A return of 20000 also suppresses the dialog; for the values 0, 1 and -1
                    ' that HMSCheckDataWk returns, the message is chosen by sign.
                    If retCd <> 20000 AndAlso silent = 0 Then
                        If retCd = 0 Then
                            msg = "HMS check data is completed!"
                        ElseIf retCd < 0 Then
                            msg = "Error occurred during data checking!"
                        Else
                            msg = "Data problem(s) found."
                        End If

                        ' For a result of 1 the text reads "Data problem(s) found. Would you like
                        ' to see logfile ?" followed by a new line and the log path.
                        msg = msg & " " & "Would you like to see logfile ? " & vbCrLf & "LogFile=" & LogFile

                        lResult = ApConfigBasic.ShowMsg(msg, MsgBoxStyle.YesNo, "HMS Check Data", False, -1)

                        If lResult = vbYes Then
                            ' The path is wrapped in double quotes so a folder with spaces reaches
                            ' Notepad as a single argument.
                            msg = "notepad """ & LogFile & """"
                            Shell(msg, AppWinStyle.NormalFocus)
                        End If
                    End If
                End If
            End If

        Catch er As Exception
            ' A user cancel shows only its message; every other exception is shown as the type
            ' name plus the full exception text.
            If er.Message = "Operation cancelled by the user!" Then
                ApConfigBasic.ShowMsg(er.Message, MsgBoxStyle.Information, "HMSCheckData", False, -1)
            Else
                ApConfigBasic.ShowMsg(Me.GetType.ToString & vbCrLf & er.ToString, MsgBoxStyle.OkOnly, "HMSCheckData", False, -1)
            End If
        End Try
    End Sub

    ' HMSCheckDataWk
    ' Checks the River, Subbasin, ProjectPoint and Centroid layers
    ' and writes the results to SkelConstCheck.txt
    '[out] sFileName: path of the log file
    '[return] = 0: no problem found
    '[return] = 1: problem(s) found
    '[return] < 0: error occurred
    Public Function HMSCheckDataWk(ByVal apLayers As ApFramework9.ApLayers, _
                                   ByVal title As String, _
                                   Optional ByRef sFileName As String = "") As Long
        Dim lngStart As Long
        Dim ExecResult As Integer
        Dim sCheckResults As String
        Dim txtLogFile As System.IO.StreamWriter
        Dim txtLogFileStream As System.IO.FileStream
        ' Each of the five variables holds one check's result: 0 for clean, a positive problem
        ' count, or -1 for a runtime error. In VB.NET all names in this Dim become Long.
        Dim nError1, nError2, nError3, nError4, nError5 As Long
        Dim pProjectDir As String
        Dim pProjectName As String
        Dim fNameLog As System.IO.FileInfo

        ' Start time in ticks, passed to write2Log in the Finally block when debug bit 1 is set.
        lngStart = DateTime.Now.Ticks()
        ExecResult = 0

        Try

            'Set an Hourglass cursor while checking
            m_mousecursor.SetCursor(2)

            ' The status bar shows what is running while the five checks execute.
            m_app.StatusBar.Message(0) = "Checking data for HMS consistency."
            ' The log folder is the document's folder plus a subfolder named after the map
            ' element. For a document path of D:\Work and a map named Basin1, the log becomes
            ' D:\Work\Basin1\SkelConstCheck.txt.
            pProjectDir = apConfig.apProgMgr.pUtils.GetMxdPath(apConfig.pApp)
            Try
                ' A trailing backslash is added only when missing, so the path works both with and
                ' without one.
                pProjectDir = IIf(Microsoft.VisualBasic.Strings.Right(pProjectDir, 1) = "\", pProjectDir, pProjectDir & "\")
                pProjectName = apConfig.apProgMgr.GetElementName(m_map)
                pProjectDir = pProjectDir & pProjectName 'check data will be in geodatabase name folder
                pProjectDir = IIf(Microsoft.VisualBasic.Strings.Right(pProjectDir, 1) = "\", pProjectDir, pProjectDir & "\")
                apConfig.MakeSureDirectoryPathExists(pProjectDir)
            Catch ex As Exception
                ' If building or creating the subfolder fails, the log goes into whatever folder
                ' pProjectDir had reached, and the map's own Name is used as the project name in
                ' the header.
                pProjectDir = IIf(Microsoft.VisualBasic.Strings.Right(pProjectDir, 1) = "\", pProjectDir, pProjectDir & "\")
                pProjectName = apConfig.apProgMgr.pMap.Name
            End Try
            ' The log path is written back through the ByRef parameter, so the caller learns it
            ' even when a later step fails.
            sFileName = pProjectDir & "SkelConstCheck.txt"
            '
            Try
                ' The old log is deleted first because FileMode.OpenOrCreate does not truncate;
                ' otherwise a shorter new log would leave the tail of the old one behind. Errors
                ' from the delete are ignored.
                fNameLog = New System.IO.FileInfo(sFileName)
                If fNameLog.Exists Then
                    fNameLog.Delete()
                End If
            Catch er As Exception
                'do nothing
            End Try
            '
            txtLogFileStream = New FileStream(sFileName, FileMode.OpenOrCreate, FileAccess.Write)
            ' The writer wraps the file stream; the Finally block closes the writer first, so its
            ' buffer is flushed before the stream closes.
            txtLogFile = New StreamWriter(txtLogFileStream)
            '
            txtLogFile.WriteLine("HMS Consistency Checking Log")
            ' The header is followed by five sections, each framed by a start line and an end line
            ' around one check's output.
            txtLogFile.WriteLine("----------------------------")
            txtLogFile.WriteLine("")
            txtLogFile.WriteLine("Project: " & pProjectName)
            txtLogFile.WriteLine("File Creation Date: " & DateTime.Now.Date)
            txtLogFile.WriteLine("File Creation Time: " & DateTime.Now.ToString("HH:mm:ss"))
            txtLogFile.WriteLine("")

            'check uniqueness of rivers, subbasin and project pointname
            txtLogFile.WriteLine("Checking uniqueness of names ...")
            ' CheckSkelUnique rethrows every exception, so an error there skips the remaining four
            ' checks and goes to the Catch below. The other four checks log their own non-cancel
            ' errors and return -1, which lets the later checks still run.
            nError1 = CheckSkelUnique(apLayers, txtLogFile)
            txtLogFile.WriteLine("End of checking uniqueness of names.")
            txtLogFile.WriteLine("")

            'check river containment
            txtLogFile.WriteLine("Checking river containment...")
            ' Runs subbasin by subbasin and checks that each river's midpoint lies inside the
            ' subbasin it names.
            nError2 = CheckSkelContainRiver(apLayers, txtLogFile)
            txtLogFile.WriteLine("End of checking river containment.")
            txtLogFile.WriteLine("")

            'check centroids
            txtLogFile.WriteLine("Checking centroid...")
            ' Expects exactly one centroid per subbasin, lying inside it.
            nError3 = CheckSkelContainCenter(apLayers, txtLogFile)
            txtLogFile.WriteLine("End of Checking centroid.")
            txtLogFile.WriteLine("")

            'check all river's connectivity
            txtLogFile.WriteLine("Checking river's connectivity...")
            ' Walks every river and checks its downstream link through FROM_NODE and TO_NODE, or
            ' an outlet point at its end.
            nError4 = CheckSkelRiverConnect(apLayers, txtLogFile)
            txtLogFile.WriteLine("End of checking river's connectivity.")
            txtLogFile.WriteLine("")

            'check vip location relevances
            txtLogFile.WriteLine("Checking project points [VIP points]...")
            ' Walks every project point and checks the upstream and downstream river ends it
            ' touches against its TYPE.
            nError5 = CheckSkelVIPRelevance(apLayers, txtLogFile)
            txtLogFile.WriteLine("End of checking project points [VIP points].")
            txtLogFile.WriteLine("")

            'print summary
            txtLogFile.WriteLine("")
            ' The summary begins with the finish time, so the header time and this line together
            ' give the run's duration.
            txtLogFile.WriteLine("Checking Finished: " & DateTime.Now.ToString("HH:mm:ss"))
            txtLogFile.WriteLine("")
            txtLogFile.WriteLine("")
            txtLogFile.WriteLine("CHECKING SUMMARY")
            txtLogFile.WriteLine("****************")
            txtLogFile.WriteLine("")
            'Uniqueness
            If nError1 = 0 Then
                ' Each summary line follows the same rule: 0 means no problems, a negative value a
                ' runtime error, and a positive value is written as a count.
                txtLogFile.WriteLine("Unique names         - no problems.")
            Else
                If nError1 < 0 Then
                    sCheckResults = "Unique names         - encounters a runtime error."
                Else
                    ' Str puts a leading space before a positive number, so a count of 3 reads
                    ' "total of  3 problems!" with two spaces.
                    sCheckResults = "Unique names         - total of " & Str(nError1) & " problems!"
                End If
                txtLogFile.WriteLine(sCheckResults)
            End If
            'River Containment
            If nError2 = 0 Then
                txtLogFile.WriteLine("River containment    - no problems.")
            Else
                If nError2 < 0 Then
                    sCheckResults = "River containment    - encounters a runtime error."
                Else
                    sCheckResults = "River containment    - total of " & Str(nError2) & " problems!"
                End If
                txtLogFile.WriteLine(sCheckResults)
            End If
            'Centroids containment
            If nError3 = 0 Then
                txtLogFile.WriteLine("Center containment   - no problems.")
            Else
                If nError3 < 0 Then
                    sCheckResults = "Center containment   - encounters a runtime error."
                Else
                    sCheckResults = "Center containment   - total of " & Str(nError3) & " problems!"
                End If
                txtLogFile.WriteLine(sCheckResults)
            End If
            'River connectivity
            If nError4 = 0 Then
                txtLogFile.WriteLine("River connectivity   - no problems.")
            Else
                If nError4 < 0 Then
                    sCheckResults = "River connectivity   - encounters a runtime error."
                Else
                    sCheckResults = "River connectivity   - total of " & Str(nError4) & " problems!"
                End If
                txtLogFile.WriteLine(sCheckResults)
            End If
            'VIP relevance
            If nError5 = 0 Then
                txtLogFile.WriteLine("VIP relevance        - no problems.")
            Else
                If nError5 < 0 Then
                    sCheckResults = "VIP relevance        - encounters a runtime error."
                Else
                    sCheckResults = "VIP relevance        - total of " & Str(nError5) & " problems!"
                End If
                txtLogFile.WriteLine(sCheckResults)
            End If
            ' The overall result is 0 only when all five checks are zero.
            If nError1 = 0 And nError2 = 0 And nError3 = 0 And _
               nError4 = 0 And nError5 = 0 Then
                ExecResult = 0
            Else
                ' Any negative check outranks found problems. For example, results 2, 0, -1, 0, 0
                ' give -1, while 2, 0, 1, 0, 0 give 1.
                If nError1 < 0 Or nError2 < 0 Or nError3 < 0 Or _
                   nError4 < 0 Or nError5 < 0 Then
                    ExecResult = -1
                Else
                    ExecResult = 1
                End If
            End If

        Catch er As Exception
            ' An open edit session is stopped only when it holds no unsaved edits, so a failed check
            ' keeps any pending edits.
            If ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing AndAlso Not ApConfig.Editor.HasEdits() Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' A user cancel is rethrown after the edit-session cleanup, so HMSCheckDataWp shows
            ' the cancel message; the Finally block still closes the log.
            If er.Message = "Operation cancelled by the user!" Then
                Throw er
            Else
                ' Other errors are written into the log if the writer was opened, and the whole
                ' run returns -1.
                If txtLogFile IsNot Nothing Then
                    txtLogFile.WriteLine(Me.GetType.ToString & ", " & er.ToString)
                End If
                ExecResult = -1
            End If
        Finally

            ' The view is refreshed in every outcome, including a cancel.
            m_activeview.Refresh()

            ' The writer is flushed and closed even after an error, so partial output stays
            ' readable in the file.
            If Not txtLogFile Is Nothing Then
                txtLogFile.Flush()
                txtLogFile.Close()
            End If

            If Not txtLogFileStream Is Nothing Then
                txtLogFileStream.Close()
            End If
            '
            If (ApConfig.ProgDebug And 1) = 1 Then ApConfigBasic.write2Log("HMSCheckDataWk. ", False, lngStart, True)
        End Try

        ' ExecResult keeps 0 from initialisation when the Catch block swallowed nothing and all
        ' checks passed.
        HMSCheckDataWk = ExecResult

    End Function

    ' Function: CheckSkelUnique
    ' result: check uniqueness of River HydroID and Name, Subbasin HydroID and Name,
    '         and VIP Name
    '[return] = number of problems found
    Private Function CheckSkelUnique(ByVal apLayers As ApFramework9.ApLayers, _
                                     ByVal txtlogFile As System.IO.StreamWriter) As Integer
        ' Runs five uniqueness sub-checks through CheckUniqueID: River HydroID, River name,
        ' Subbasin HydroID, Subbasin name, and ProjectPoint name.
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pApLayer As ApFramework9.ApLayer
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pApFieldName As ApFramework9.ApField
        Dim pApFieldHydroId As ApFramework9.ApField
        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim msg As String
        Dim lngStart As Long
        Dim iResult2, i As Integer
        Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor

        lngStart = DateTime.Now.Ticks()

        Dim uArrayList As System.Collections.ArrayList
        Dim _FeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim _FeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim _Field As ApFramework9.ApField
        Dim sFieldName As String
        Dim pApLayerRiver As ApFramework9.ApLayer
        Dim pFeatureLayerRiver As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureClassRiver As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pApFieldNameRiver As ApFramework9.ApField
        Dim pApFieldHydroIdRiver As ApFramework9.ApField
        Dim pApLayerVIP As ApFramework9.ApLayer


        Try

            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pMouseCursor.SetCursor(2)

            ' The counter i counts failing sub-checks, not duplicated values, so the result ranges
            ' from 0 to 5. For example, three duplicated river names and one blank subbasin name
            ' give i = 2.
            i = 0
            'set river table
            'River Name
            'HydroId
            pApLayerRiver = apLayers.GetApLayerByTagName("River") 'River...
            pFeatureLayerRiver = pApLayerRiver.pLayer
            pFeatureClassRiver = pFeatureLayerRiver.FeatureClass
            ' UpdateFieldsIndex matches the ApField entries to the feature class's actual fields
            ' before their names are used below.
            pApLayerRiver.Fields.UpdateFieldsIndex(pFeatureClassRiver)

            ' The fields are found by tag; the .Name of each is the real column name passed to
            ' CheckUniqueID and used in its where clause.
            pApFieldNameRiver = pApLayerRiver.Fields.GetApFieldByTagName("NAME")
            pApFieldHydroIdRiver = pApLayerRiver.Fields.GetApFieldByTagName("HYDROID")

            pApLayer = apLayers.GetApLayerByTagName("Subbasin") 'Subbasin...
            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)

            pApFieldName = pApLayer.Fields.GetApFieldByTagName("NAME")
            pApFieldHydroId = pApLayer.Fields.GetApFieldByTagName("HYDROID")

            pApLayerVIP = apLayers.GetApLayerByTagName("ProjectPoint") 'ProjectPoint...
            ' For project points only the NAME field is checked.
            _FeatureLayer = pApLayerVIP.pLayer
            _FeatureClass = _FeatureLayer.FeatureClass
            pApLayerVIP.Fields.UpdateFieldsIndex(_FeatureClass)
            _Field = pApLayerVIP.Fields.GetApFieldByTagName("NAME")

            i = 0

            ' The same text goes to the framework's message display and to the log, so the log
            ' shows which sub-check each listing belongs to.
            msg = "  Checking River HydroID uniqueness:"
            apConfig.apProgMgr.SetMsg((msg))
            txtlogFile.WriteLine(msg)
            'Check River HydroID uniqueness
            uArrayList = New System.Collections.ArrayList
            ' The feature class is passed as an ITable. sFieldName receives CheckUniqueID's
            ' message on a return of -1 or -2, and a fresh ArrayList is used for each sub-check
            ' because CheckUniqueID skips values already in the list.
            iResult2 = CheckUniqueID(pFeatureClassRiver, pApFieldHydroIdRiver.Name, uArrayList, sMsg:=sFieldName)
            ' A return of 0 means the scan finished; the list then tells whether duplicates exist.
            ' After the test, iResult2 is reused as the loop index.
            If iResult2 = 0 Then
                If uArrayList.Count = 0 Then
                    txtlogFile.WriteLine("  End of checking River HydroID uniqueness - all IDs are unique.")
                Else
                    ' A sub-check with any number of duplicated values adds only one to i.
                    i = i + 1
                    msg = "  Duplicated River " & pApFieldHydroIdRiver.Name & ":"
                    txtlogFile.WriteLine(msg)
                    For iResult2 = 0 To uArrayList.Count - 1
                        txtlogFile.WriteLine(uArrayList.Item(iResult2))
                    Next iResult2
                    txtlogFile.WriteLine("  End of checking River HydroID uniqueness - problem with listed HydroIDs.")
                End If
                txtlogFile.Flush()
            Else
                ' A blank value or a failure inside CheckUniqueID also counts as one problem, and
                ' its message is logged.
                i = i + 1
                txtlogFile.WriteLine(sFieldName)
                txtlogFile.WriteLine("  End of checking River HydroID uniqueness - problem(s) found.")
                txtlogFile.Flush()
            End If
            'Check River name uniqueness
            msg = "  Checking River Name uniqueness:"
            apConfig.apProgMgr.SetMsg((msg))
            txtlogFile.WriteLine(msg)
            ' The River name check follows the same pattern, with the duplicated names indented in
            ' the log.
            uArrayList = New System.Collections.ArrayList
            iResult2 = CheckUniqueID(pFeatureClassRiver, pApFieldNameRiver.Name, uArrayList, sMsg:=sFieldName)
            If iResult2 = 0 Then
                If uArrayList.Count = 0 Then
                    txtlogFile.WriteLine("  End of checking River Name uniqueness - all Names are unique.")
                    txtlogFile.Flush()
                Else
                    i = i + 1
                    msg = "    Duplicated River Name: "
                    txtlogFile.WriteLine(msg)
                    For iResult2 = 0 To uArrayList.Count - 1
                        txtlogFile.WriteLine("    " & uArrayList.Item(iResult2))
                    Next iResult2
                    txtlogFile.WriteLine("  End of checking River Name uniqueness - problem with listed Names.")
                    txtlogFile.Flush()
                End If
            Else
                i = i + 1
                txtlogFile.WriteLine("  " & sFieldName)
                txtlogFile.Flush()
            End If

            'Check Drainage Areas HydroId uniquenss
            msg = "  Checking Drainage Area HydroID uniqueness:"
            apConfig.apProgMgr.SetMsg((msg))
            txtlogFile.WriteLine(msg)
            uArrayList = New System.Collections.ArrayList
            ' pFeatureClass is the Subbasin layer; the log calls it Drainage Area.
            iResult2 = CheckUniqueID(pFeatureClass, pApFieldHydroId.Name, uArrayList, sMsg:=sFieldName)
            If iResult2 = 0 Then
                If uArrayList.Count = 0 Then
                    txtlogFile.WriteLine("  End of checking Drainage Area HydroID uniqueness - all IDs are unique.")
                Else
                    i = i + 1
                    msg = "    Duplicated Drainage Area HydroID: "
                    txtlogFile.WriteLine(msg)
                    For iResult2 = 0 To uArrayList.Count - 1
                        txtlogFile.WriteLine("    " & uArrayList.Item(iResult2))
                    Next iResult2
                    txtlogFile.WriteLine("  End of checking Drainage Area HydroID uniqueness - problem with listed HydroIDs.")
                    txtlogFile.Flush()
                End If
            Else
                i = i + 1
                txtlogFile.WriteLine("    " & sFieldName)
                txtlogFile.Flush()
            End If

            msg = "  Checking Drainage Area Name uniqueness:"
            apConfig.apProgMgr.SetMsg((msg))
            txtlogFile.WriteLine(msg)
            uArrayList = New System.Collections.ArrayList
            ' The Subbasin NAME field comes from the wrapper's extra field list built in
            ' HMSCheckDataWp.
            iResult2 = CheckUniqueID(pFeatureClass, pApFieldName.Name, uArrayList, sMsg:=sFieldName)
            If iResult2 = 0 Then
                If uArrayList.Count = 0 Then
                    txtlogFile.WriteLine("  End of checking Drainage Area Name uniqueness - all Names are unique.")
                Else
                    i = i + 1
                    msg = "    Duplicated Drainage Area Name: "
                    txtlogFile.WriteLine(msg)
                    For iResult2 = 0 To uArrayList.Count - 1
                        txtlogFile.WriteLine("    " & uArrayList.Item(iResult2))
                    Next iResult2
                    txtlogFile.WriteLine("  End of checking Drainage Area Name uniqueness - problem with listed Names.")
                    txtlogFile.Flush()
                End If
            Else
                i = i + 1
                txtlogFile.WriteLine(sFieldName)
                txtlogFile.Flush()
            End If

            'Check VIP Name uniqueness
            msg = "  Checking VIP Name uniqueness:"
            apConfig.apProgMgr.SetMsg((msg))
            txtlogFile.WriteLine(msg)
            uArrayList = New System.Collections.ArrayList
            ' _FeatureClass and _Field belong to the ProjectPoint layer, which the log calls VIP.
            iResult2 = CheckUniqueID(_FeatureClass, _Field.Name, uArrayList, sMsg:=sFieldName)
            If iResult2 = 0 Then
                If uArrayList.Count = 0 Then
                    txtlogFile.WriteLine("  End of checking VIP Name uniqueness - all Names are unique.")
                Else
                    i = i + 1
                    msg = "    Duplicated VIP Name: "
                    txtlogFile.WriteLine(msg)
                    For iResult2 = 0 To uArrayList.Count - 1
                        txtlogFile.WriteLine("    " & uArrayList.Item(iResult2))
                    Next iResult2
                    txtlogFile.WriteLine("  End of checking VIP Name uniqueness - problem with listed Names.")
                    txtlogFile.Flush()
                End If
            Else
                i = i + 1
                txtlogFile.WriteLine(sFieldName)
                txtlogFile.Flush()
            End If

            'End of Check VIP Name uniqueness

        Catch er As Exception
            ' Every exception, including a user cancel, propagates to HMSCheckDataWk, and i is not
            ' returned in that case.
            Throw er
        Finally

            ' The Finally block runs the same cleanup as the other checks, whether the sub-checks
            ' succeeded or an exception is on its way out.
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If

            ' An edit session with no unsaved edits is stopped here as well, whether the check
            ' succeeded or failed.
            If Not ApConfig.Editor Is Nothing Then
                If ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing AndAlso Not ApConfig.Editor.HasEdits() Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(False)
                End If
            End If

            ' The view is refreshed after the uniqueness check even though no geometry changed.
            m_activeview.Refresh()

            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            If (ApConfig.ProgDebug And 1) = 1 Then ApConfigBasic.write2Log("CheckSkelUnique. ", False, lngStart, True)
        End Try

        ' i is returned only when all five sub-checks ran without an exception.
        CheckSkelUnique = i

    End Function

    ''' <summary>
    ''' Check subbasin area contains centoid
    ''' </summary>
    ''' <param name="txtlogFile">Stream writer to the log file</param>
    ''' <returns>error code</returns>
    ''' <remarks></remarks>
    Public Function CheckSkelContainCenter(ByVal apLayers As ApFramework9.ApLayers, _
                                           ByVal txtlogFile As System.IO.StreamWriter) As Integer
        ' For each subbasin, counts the centroids whose DRAINID equals the subbasin's HYDROID.
        ' Zero or several is one problem; exactly one must lie inside the subbasin polygon. The
        ' result is the problem count, or -1 on an error other than a cancel.
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pApLayer As ApFramework9.ApLayer
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer

        Dim pApFieldIDLabel As ApFramework9.ApField
        Dim pApFieldHydroId As ApFramework9.ApField
        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeatureCursorL As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pRowCount As Integer

        Dim RowsSelected As Long
        Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim msg As String
        Dim lngStart As Long

        Dim errCntFea As Integer
        Dim pFeatureL, pFeatureA As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFeatureLayerA As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureClassA As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pPolygonA As ESRI.ArcGIS.Geometry.IPolygon
        Dim pRelationshipPolygon As ESRI.ArcGIS.Geometry.IRelationalOperator
        Dim pPointL As ESRI.ArcGIS.Geometry.IPoint
        Dim iLCount As Integer
        Dim pApFieldHydroIDArea As ApFramework9.ApField
        Dim pApLayerArea As ApFramework9.ApLayer 'Subbasin

        ' Start ticks, used for the debug timing entry in Finally.
        lngStart = DateTime.Now.Ticks()

        Try

            'initial
            errCntFea = 0

            'Create a new instance of a Mouse Cursor.
            Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pMouseCursor.SetCursor(2)

            ' Centroid fields are indexed first; the where clause below still uses the literal
            ' column name DRAINID.
            errCntFea = 0
            'For Centoid closing layer name: Centroid
            pApLayer = apLayers.GetApLayerByTagName("Centroid") 'Centroid...
            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)

            ' pApFieldIDLabel and pApFieldHydroId are looked up here, but the loop only reads the
            ' Subbasin HYDROID field.
            pApFieldIDLabel = pApLayer.Fields.GetApFieldByTagName("DRAINID")
            pApFieldHydroId = pApLayer.Fields.GetApFieldByTagName("HYDROID")

            'subbasin
            pApLayerArea = apLayers.GetApLayerByTagName("Subbasin") 'Subbasin...
            ' The Subbasin layer is the one the loop walks; each of its polygons is tested against
            ' its centroid.
            pFeatureLayerA = pApLayerArea.pLayer
            pFeatureClassA = pFeatureLayerA.FeatureClass
            pApLayerArea.Fields.UpdateFieldsIndex(pFeatureClassA)

            pApFieldHydroIDArea = pApLayerArea.Fields.GetApFieldByTagName("HYDROID")

            'Perform query
            RowsSelected = pFeatureClassA.FeatureCount(Nothing)
            ' With no subbasins the loop is skipped and the check returns 0.
            If RowsSelected > 0 Then
                Dim pCancelTracker As ESRI.ArcGIS.esriSystem.ITrackCancel

                ' The status bar's progress bar advances one step per subbasin, from 0 up to the
                ' subbasin count.
                pStepProgressor = m_app.StatusBar.ProgressBar
                pStepProgressor.Show()
                pStepProgressor.MaxRange = RowsSelected
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Defining meteorological model."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0

                ' Continue is polled once per subbasin. A false result raises an
                ' ApplicationException whose exact text the Catch blocks here, in HMSCheckDataWk
                ' and in HMSCheckDataWp compare against, so that text must not change.
                pCancelTracker = New ESRI.ArcGIS.Display.CancelTracker

                ' The cursor is non-recycling, so each feature keeps its own shape while the inner
                ' search runs.
                pFeatureCursor = pFeatureClassA.Search(Nothing, False)
                pFeatureA = pFeatureCursor.NextFeature

                ' One filter is reused; only its WhereClause changes per subbasin.
                Dim pQueryFilter As New ESRI.ArcGIS.Geodatabase.QueryFilter

                While Not pFeatureA Is Nothing
                    pRowCount = pRowCount + 1
                    If Not pCancelTracker.Continue Then
                        Dim msgErr As String
                        msgErr = "Operation cancelled by the user!"
                        Dim appEx As New ApplicationException(msgErr)
                        Throw appEx
                    End If

                    'If ID is available
                    Dim lVal As Integer
                    Try
                        ' A null or non-integer HYDROID fails the conversion. The subbasin is
                        ' logged and the error rethrown, so the outer Catch logs it and the whole
                        ' check returns -1 at that subbasin.
                        lVal = pFeatureA.Value(pApFieldHydroIDArea.index)
                    Catch errA As Exception
                        msg = "    Drainage Area (oid=" & pFeatureA.OID & ") does not have a HYDROID value."
                        txtlogFile.WriteLine(msg)
                        apConfig.apProgMgr.SetMsg(msg)
                        Throw errA
                    End Try
                    ' For a subbasin with HYDROID 17 the clause is DRAINID=17.
                    pQueryFilter.WhereClause = "DRAINID=" & lVal
                    'Only one centroid is allowed to be subbasin
                    'select only centroids that are relevant to this drainage area.
                    iLCount = pFeatureClass.FeatureCount(pQueryFilter)
                    ' Zero and more than one both add exactly one problem, whatever the count.
                    If iLCount = 0 Then
                        msg = " End of checking basin ID: " & lVal & " - PROBLEM: no matching centroids. "
                        txtlogFile.WriteLine(msg)
                        errCntFea = errCntFea + 1
                    ElseIf iLCount > 1 Then
                        msg = " End of checking basin ID: " & lVal & " - PROBLEM: two many centroids. "
                        txtlogFile.WriteLine(msg)
                        errCntFea = errCntFea + 1
                    Else
                        ' The polygon is cast to IRelationalOperator so Contains can test each
                        ' centroid point against it.
                        pPolygonA = pFeatureA.Shape
                        pRelationshipPolygon = pPolygonA
                        ' The inner search returns the single matching centroid, whose point must
                        ' lie inside the polygon.
                        pFeatureCursorL = pFeatureClass.Search(pQueryFilter, False)
                        pFeatureL = pFeatureCursorL.NextFeature
                        While Not pFeatureL Is Nothing
                            pPointL = pFeatureL.Shape
                            '
                            If Not pRelationshipPolygon.Contains(pPointL) Then
                                ' Each uncontained centroid adds one problem and logs its object
                                ' ID together with the subbasin ID.
                                errCntFea = errCntFea + 1
                                msg = " Checking basin ID: " & lVal & " - PROBLEM: centroid (oid=" & pFeatureL.OID & ",DrainID=" & lVal & " is not contained by the watershed."
                                txtlogFile.WriteLine(msg)
                            End If
                            '
                            pFeatureL = pFeatureCursorL.NextFeature
                        End While
                        ' The inner cursor is released on every pass, so COM cursors do not pile
                        ' up over many subbasins.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorL)
                        pFeatureCursorL = Nothing
                    End If
                    ' The message shows progress as the current row and the total, for example
                    ' "Basin Contains Centoid (3 of 40)".
                    pStepProgressor.Message = "Basin Contains Centoid (" & pRowCount & " of " & RowsSelected & ")"
                    pStepProgressor.Step()
                    pFeatureA = pFeatureCursor.NextFeature
                End While

            End If

        Catch er As Exception
            ' A cancel propagates; other errors are logged and turn the result into -1, discarding
            ' the count so far.
            If er.Message = "Operation cancelled by the user!" Then
                Throw er
            Else
                If txtlogFile IsNot Nothing Then
                    txtlogFile.WriteLine(Me.GetType.ToString & ", " & er.ToString)
                End If
                errCntFea = -1
            End If
        Finally
            ' The outer cursor is released and the progress bar hidden on every exit path.
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If
            If (ApConfig.ProgDebug And 1) = 1 Then ApConfigBasic.write2Log("CheckSkelContainCenter. ", False, lngStart, True)

        End Try
        '
        Return errCntFea
    End Function

    ''' <summary>
    ''' Check if subbasin area contains riverline
    ''' </summary>
    ''' <param name="txtlogFile">Stream writer to the log file</param>
    ''' <returns>error code</returns>
    ''' <remarks></remarks>
    Function CheckSkelContainRiver(ByVal apLayers As ApFramework9.ApLayers, _
                                   ByVal txtlogFile As System.IO.StreamWriter) As Integer
        ' For each subbasin, at least one river must carry its HYDROID in DRAINID, and every such
        ' river's midpoint must lie inside the subbasin polygon. The result counts problems, or is
        ' -1 on an error other than a cancel.
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pApLayer As ApFramework9.ApLayer
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer

        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeatureCursorL As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pRowCount As Integer
        Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim RowsSelected As Long
        Dim msg As String
        Dim lngStart As Long

        Dim errCntFea As Integer
        Dim pFeatureL, pFeatureA As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFeatureLayerA As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureClassA As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pPolygonA As ESRI.ArcGIS.Geometry.IPolygon
        Dim pRelationshipPolygon As ESRI.ArcGIS.Geometry.IRelationalOperator
        Dim pPolylineL As ESRI.ArcGIS.Geometry.IPolyline
        Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim iLCount As Integer
        Dim pApFieldIDLabel As ApFramework9.ApField
        Dim pApFieldHydroId As ApFramework9.ApField
        Dim pApFieldHydroIDArea As ApFramework9.ApField
        Dim pApLayerArea As ApFramework9.ApLayer

        lngStart = DateTime.Now.Ticks()

        Try

            'initial
            errCntFea = 0

            'Create a new instance of a Mouse Cursor.
            Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pMouseCursor.SetCursor(2)

            ' River fields are indexed here; DRAINID is used below as a literal column name in the
            ' where clause.
            errCntFea = 0
            pApLayer = apLayers.GetApLayerByTagName("River")
            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)

            pApFieldIDLabel = pApLayer.Fields.GetApFieldByTagName("DRAINID")
            pApFieldHydroId = pApLayer.Fields.GetApFieldByTagName("HYDROID")

            pApLayerArea = apLayers.GetApLayerByTagName("Subbasin")
            pFeatureLayerA = pApLayerArea.pLayer
            pFeatureClassA = pFeatureLayerA.FeatureClass
            pApLayerArea.Fields.UpdateFieldsIndex(pFeatureClassA)

            ' Only the Subbasin HYDROID field is read from the subbasin records.
            pApFieldHydroIDArea = pApLayerArea.Fields.GetApFieldByTagName("HYDROID")

            'Perform query
            RowsSelected = pFeatureClassA.FeatureCount(Nothing)
            ' With no subbasins, nothing is checked and the result stays 0.
            If RowsSelected > 0 Then
                Dim pCancelTracker As ESRI.ArcGIS.esriSystem.ITrackCancel

                pStepProgressor = m_app.StatusBar.ProgressBar
                pStepProgressor.Show()
                pStepProgressor.MaxRange = RowsSelected
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Chekc Basin Contains River."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0

                pCancelTracker = New ESRI.ArcGIS.Display.CancelTracker

                ' Walks every subbasin with a non-recycling cursor; the progress bar advances once
                ' per subbasin.
                pFeatureCursor = pFeatureClassA.Search(Nothing, False)
                pFeatureA = pFeatureCursor.NextFeature

                pQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter

                While Not pFeatureA Is Nothing
                    pRowCount = pRowCount + 1
                    If Not pCancelTracker.Continue Then
                        Dim msgErr As String
                        msgErr = "Operation cancelled by the user!"
                        Dim appEx As New ApplicationException(msgErr)
                        Throw appEx
                    End If

                    'If ID is available
                    Dim lVal As Integer
                    Try
                        ' A missing or non-integer HYDROID is logged with the subbasin's object ID
                        ' and rethrown, which ends the check with -1.
                        lVal = pFeatureA.Value(pApFieldHydroIDArea.index)
                    Catch errVal As Exception
                        msg = "    Drainage Area (oid=" & pFeatureA.OID & ") does not have a HYDROID value."
                        txtlogFile.WriteLine(msg)
                        apConfig.apProgMgr.SetMsg(msg)
                        Throw errVal
                    End Try

                    ' Selects the rivers assigned to this subbasin. Unlike centroids, any number
                    ' of rivers above zero is accepted.
                    pQueryFilter.WhereClause = "DRAINID=" & lVal
                    iLCount = pFeatureClass.FeatureCount(pQueryFilter)
                    ' A subbasin with no river counts as one problem, and its rivers are not
                    ' searched.
                    If iLCount = 0 Then
                        msg = " End of checking basin ID: " & lVal & " - PROBLEM: no matching river segments. "
                        txtlogFile.WriteLine(msg)
                        errCntFea = errCntFea + 1
                    Else
                        ' The polygon is viewed through IRelationalOperator for the containment
                        ' test below.
                        pPolygonA = pFeatureA.Shape
                        pRelationshipPolygon = pPolygonA
                        pFeatureCursorL = pFeatureClass.Search(pQueryFilter, False)
                        Dim pCentroid As ESRI.ArcGIS.Geometry.IPoint
                        pFeatureL = pFeatureCursorL.NextFeature
                        While Not pFeatureL Is Nothing

                            'Instead of the geometric centroid of the basin,
                            'use the middle point of the line feature
                            pPolylineL = pFeatureL.Shape
                            ' A new point receives the midpoint: QueryPoint with 0.5 as a ratio
                            ' along the whole line, so a 1000 m river is tested at its 500 m mark.
                            pCentroid = New ESRI.ArcGIS.Geometry.Point

                            'Get the middle point of the line
                            pPolylineL.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, _
                                                  0.5, True, pCentroid)

                            ' A midpoint outside the polygon adds one problem per river, logged
                            ' with the river's object ID.
                            If Not pRelationshipPolygon.Contains(pCentroid) Then
                                errCntFea = errCntFea + 1
                                msg = " Checking basin ID: " & lVal & " - PROBLEM: river (oid=" & pFeatureL.OID & ",DrainID=" & lVal & " is not contained by the watershed."
                                txtlogFile.WriteLine(msg)
                            End If
                            '
                            pFeatureL = pFeatureCursorL.NextFeature
                        End While
                        ' The per-subbasin river cursor is released before the next subbasin is
                        ' read.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorL)
                        pFeatureCursorL = Nothing
                    End If
                    pStepProgressor.Message = "Basin Contains River (" & pRowCount & " of " & RowsSelected & ")"
                    pStepProgressor.Step()
                    pFeatureA = pFeatureCursor.NextFeature
                End While

            End If

        Catch er As Exception
            ' Cancellation propagates to HMSCheckDataWk; any other error yields -1 after being
            ' logged.
            If er.Message = "Operation cancelled by the user!" Then
                Throw er
            Else
                If txtlogFile IsNot Nothing Then
                    txtlogFile.WriteLine(Me.GetType.ToString & ", " & er.ToString)
                End If
                errCntFea = -1
            End If
        Finally

            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If

            If (ApConfig.ProgDebug And 1) = 1 Then ApConfigBasic.write2Log("CheckSkelContainRiver. ", False, lngStart, True)

        End Try
        '
        Return errCntFea
    End Function

    ''' <summary>
    ''' Check if every riverline segment connects downstream to another river or to an outlet project point
    ''' </summary>
    ''' <param name="txtlogFile">Text file for logging</param>
    ''' <returns>Error code</returns>
    ''' <remarks></remarks>
    Function CheckSkelRiverConnect(ByVal apLayers As ApFramework9.ApLayers, _
                                   ByVal txtlogFile As System.IO.StreamWriter) As Integer
        ' Walks every river. A blank TO_NODE is one problem; no river with a matching FROM_NODE
        ' requires an outlet project point at the river's end; more than one matching river counts
        ' as a split. The result is the problem count or -1.
        Dim pApLayer As ApFramework9.ApLayer

        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim RowsSelected As Long
        Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim msg As String
        Dim lngStart As Long
        Dim lTypeValue As Integer
        Dim pRowCount As Integer

        Dim errCntFea As Integer
        Dim pFeatureL, pFeatureP As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pPointL As ESRI.ArcGIS.Geometry.IPoint
        Dim pQueryFtr As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pPolylineL As ESRI.ArcGIS.Geometry.IPolyline
        Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator
        Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pFeatureCursorP As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim iLCount As Integer
        Dim pCancelTracker As ESRI.ArcGIS.esriSystem.ITrackCancel
        Dim lVal1 As String
        Dim lVal2 As Integer
        Dim pApFieldAreaLabel As ApFramework9.ApField
        Dim pApFieldHydroId As ApFramework9.ApField
        Dim sDescription As String

        lngStart = DateTime.Now.Ticks()

        Dim lVal3 As String
        Dim sRow As ESRI.ArcGIS.Geodatabase.IRow
        Dim pUtilsGen As ApFramework9.ApUtilsGen

        'geometric tolerance
        Dim pPointSearchTolerance As Double

        Dim lFeatureClassPP As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureLayerP As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pApLayerPP As ApFramework9.ApLayer
        Dim pFeatureLayerL As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureClassL As ESRI.ArcGIS.Geodatabase.IFeatureClass

        Try

            ' The document's search tolerance is the buffer radius used to find a project point
            ' near a river's end.
            pPointSearchTolerance = m_doc.SearchTolerance

            'initial
            errCntFea = 0


            'Create a new instance of a Mouse Cursor.
            Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pMouseCursor.SetCursor(2)

            errCntFea = 0
            'For River closing layer name: River
            pApLayer = apLayers.GetApLayerByTagName("River") 'River...
            pFeatureLayerL = pApLayer.pLayer
            pFeatureClassL = pFeatureLayerL.FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClassL)
            Dim pApFieldName As ApFramework9.ApField
            ' The downstream-node field is found by tag first, then by the column name TO_NODE,
            ' then TONODE.
            pApFieldName = pApLayer.Fields.GetApFieldByTagName("TO_NODE")
            If pApFieldName Is Nothing Then pApFieldName = pApLayer.Fields.GetApFieldByName("TO_NODE")
            If pApFieldName Is Nothing Then pApFieldName = pApLayer.Fields.GetApFieldByName("TONODE")
            pApFieldAreaLabel = pApLayer.Fields.GetApFieldByTagName("HYDROID")

            'ProjectPoints layer
            pApLayerPP = apLayers.GetApLayerByTagName("ProjectPoint")
            ' Project points are needed only for rivers without a downstream river.
            pFeatureLayerP = pApLayerPP.pLayer
            lFeatureClassPP = pFeatureLayerP.FeatureClass
            pApLayerPP.Fields.UpdateFieldsIndex(lFeatureClassPP)
            pApFieldHydroId = pApLayerPP.Fields.GetApFieldByTagName("HYDROID")

            'Perform query
            RowsSelected = pFeatureClassL.FeatureCount(Nothing)
            ' With no rivers the check returns 0 without showing progress.
            If RowsSelected > 0 Then

                pStepProgressor = m_app.StatusBar.ProgressBar
                pStepProgressor.Show()
                pStepProgressor.MaxRange = RowsSelected
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Check river connectivity."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0

                pCancelTracker = New ESRI.ArcGIS.Display.CancelTracker

                ' Each river is read once through a non-recycling cursor, and the progress bar
                ' advances once per river.
                pFeatureCursor = pFeatureClassL.Search(Nothing, False)
                pFeatureL = pFeatureCursor.NextFeature

                ' One query filter is reused for every FROM_NODE lookup.
                pQueryFtr = New ESRI.ArcGIS.Geodatabase.QueryFilter

                While Not pFeatureL Is Nothing
                    pRowCount = pRowCount + 1
                    If Not pCancelTracker.Continue Then
                        Dim msgErr As String
                        msgErr = "Operation cancelled by the user!"
                        Dim appEx As New ApplicationException(msgErr)
                        Throw appEx
                    End If

                    ' Connected arc has flow direction
                    'Identify downstream node
                    lVal1 = "" & pFeatureL.Value(pApFieldName.index)

                    'Check null value
                    If lVal1 = "" Then
                        ' A blank TO_NODE also covers a null value, because concatenating with ""
                        ' turns it into an empty string; iLCount is then set to 1 so no neighbour
                        ' logic runs.
                        msg = "  Checking River Connectivity: river oid=" & pFeatureL.OID & "TO_NODE field has blank value."
                        txtlogFile.WriteLine(msg)
                        errCntFea = errCntFea + 1
                        'a blank value is logged once and no neighbours are queried
                        iLCount = 1
                    Else
                        ' CInt raises on a non-numeric TO_NODE, which ends the whole check with
                        ' -1. For TO_NODE 42 the query counts rivers with FROM_NODE=42.
                        lVal2 = CInt(lVal1)
                        pQueryFtr.WhereClause = "FROM_NODE=" & lVal2
                        iLCount = pFeatureClassL.FeatureCount(pQueryFtr)
                    End If
                    ' A zero count means nothing continues downstream, so the river's end point
                    ' must carry an outlet.
                    If iLCount = 0 Then
                        'usually, the point layer is made based on the raised start
                        'point/end point of the river line.
                        pPolylineL = pFeatureL.Shape
                        ' QueryToPoint copies the line's last vertex, the downstream end, into the
                        ' new point.
                        pPointL = New ESRI.ArcGIS.Geometry.Point()
                        pPolylineL.QueryToPoint(pPointL)
                        'first, find the associate point name under this point
                        pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass
                        ' A positive tolerance searches within a buffer polygon of that radius; a
                        ' zero or negative tolerance searches only the exact point.
                        If pPointSearchTolerance > 0 Then
                            pTopoOp = pPointL
                            pGeometry = pTopoOp.Buffer(pPointSearchTolerance)
                        Else
                            pGeometry = pPointL
                        End If

                        ' Project points that intersect the search geometry are candidates for
                        ' this river's outlet.
                        pSpatialFilter.Geometry = pGeometry
                        pSpatialFilter.GeometryField = lFeatureClassPP.ShapeFieldName
                        pSpatialFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                        pFeatureCursorP = lFeatureClassPP.Search(pSpatialFilter, False)
                        ' Only the first project point found is examined, even when several lie
                        ' inside the buffer.
                        pFeatureP = pFeatureCursorP.NextFeature
                        ' No point at the end counts as one missing connection.
                        If pFeatureP Is Nothing Then
                            errCntFea = errCntFea + 1
                            msg = "End of checking river: oid=" & pFeatureL.OID & " - PROBLEM: connectivity missing."
                            txtlogFile.WriteLine(msg)
                            apConfig.apProgMgr.SetMsg(msg)
                        Else
                            'only an outlet point (type=0) may end a river
                            pUtilsGen = apConfig.apProgMgr.pUtils

                            ' The point feature is handed to GetValue as an IRow to read the TYPE
                            ' column by name.
                            sRow = pFeatureP
                            lVal3 = pUtilsGen.GetValue(sRow, "TYPE")
                            pFeatureP = sRow
                            ' A blank or non-numeric TYPE makes CInt raise, which ends the check
                            ' with -1.
                            lTypeValue = CInt(lVal3)
                            'CInt is probably going to throw an error if not found
                            If lTypeValue <> 0 Then
                                ' Only TYPE 0 is accepted at a river's end; any other type counts
                                ' one problem and is logged with its value.
                                errCntFea = errCntFea + 1
                                msg = "End of checking river: oid=" & pFeatureL.OID & " - PROBLEM: connectivity missing. Project Point Found with Type=" & lTypeValue
                                txtlogFile.WriteLine(msg)
                                apConfig.apProgMgr.SetMsg(msg)
                            End If

                        End If
                        ' The point cursor is released per river; the Finally block releases it
                        ' too if an exception left it open.
                        If Not pFeatureCursorP Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorP)
                            pFeatureCursorP = Nothing
                        End If
                    ElseIf iLCount > 1 Then
                        'it is normal during project generation for subbasin delineation for
                        'a river line to split.
                        errCntFea = errCntFea + 1
                        ' A downstream split adds one to the problem count even though the message
                        ' calls it a warning; two rivers starting at node 42 add exactly one.
                        msg = "End of checking river: oid=" & pFeatureL.OID & " - Warning: down stream split found."
                        txtlogFile.WriteLine(msg)
                        apConfig.apProgMgr.SetMsg(msg)
                    End If
                    ' The step advances once per river, whichever branch ran.
                    pStepProgressor.Message = "Checking River Connectivity (" & pRowCount & " of " & RowsSelected & ")"
                    pStepProgressor.Step()
                    pFeatureL = pFeatureCursor.NextFeature
                End While
            End If

        Catch er As Exception
            ' Cancellation goes back to HMSCheckDataWk; other errors are logged and turn the
            ' result into -1.
            If er.Message = "Operation cancelled by the user!" Then
                Throw er
            Else
                If txtlogFile IsNot Nothing Then
                    txtlogFile.WriteLine(Me.GetType.ToString & ", " & er.ToString)
                End If
                errCntFea = -1
                sDescription = "Problem running: CheckSchelRiverConnect, " & er.ToString
            End If
        Finally

            ' The Finally block releases both cursors and hides the progress bar on every exit.
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pFeatureCursorP Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorP)
                pFeatureCursorP = Nothing
            End If
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If
            If (ApConfig.ProgDebug And 1) = 1 Then ApConfigBasic.write2Log("CheckSkelRiverConnect. ", False, lngStart, True)
        End Try
        '
        Return errCntFea
    End Function

    ''' <summary>
    ''' Check that every project point has the river connectivity its type requires
    ''' </summary>
    ''' <param name="txtlogFile">Text file for logging</param>
    ''' <returns>Error code</returns>
    ''' <remarks></remarks>
    Function CheckSkelVIPRelevance(ByVal apLayers As ApFramework9.ApLayers, _
                                   ByVal txtlogFile As System.IO.StreamWriter) As Integer
        ' For every project point, finds the rivers within the search tolerance and counts those
        ' starting there and those ending there. It then tests those counts against the point's
        ' TYPE and returns the problem count, or -1 on an error other than a cancel.
        Dim pApLayer As ApFramework9.ApLayer

        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim RowsSelected As Long
        Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim msg As String
        Dim lngStart As Long
        Dim pRowCount As Integer

        Dim errCntFea As Integer
        Dim pFeatureP As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pPointL, pPointDL, pPointUL As ESRI.ArcGIS.Geometry.IPoint
        Dim pQueryFtr As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim pPolylineL As ESRI.ArcGIS.Geometry.IPolyline
        Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator
        Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pFeatureCursorL As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim iLCount As Integer
        Dim pCancelTracker As ESRI.ArcGIS.esriSystem.ITrackCancel
        Dim pRltnPoint As ESRI.ArcGIS.Geometry.IRelationalOperator
        Dim lVal As Integer
        Dim blnFeat As Boolean
        'Point Type
        '0-Outlet. 1-Inlet, 2-Split, 3-Diversion, 4-Confluence
        Dim pFieldNamePointName, pFieldNamePointType As ApFramework9.ApField
        Dim pApLayerPP As ApFramework9.ApLayer
        Dim sDescription As String

        lngStart = DateTime.Now.Ticks()

        Dim pFeatureD As ESRI.ArcGIS.Geodatabase.IFeature
        Dim lPointIDValue As String
        Dim pPointSearchTolerance As Double

        Dim pFeatureLayerL, pFeatureLayerP As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureClassL, pFeatureClassP As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim iPDownLCount, iPTopLCount, iPTopAreaCount, iPSplitLCount As Integer

        Try

            'initial
            errCntFea = 0

            'Create a new instance of a Mouse Cursor.
            Dim pMouseCursor As ESRI.ArcGIS.Framework.IMouseCursor
            pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
            pMouseCursor.SetCursor(2)

            errCntFea = 0
            'For River closing layer name: River
            pApLayer = apLayers.GetApLayerByTagName("River")

            ' Rivers are searched spatially for each project point.
            pFeatureLayerL = pApLayer.pLayer
            pFeatureClassL = pFeatureLayerL.FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClassL)

            'ProjectPoint layer
            pApLayerPP = apLayers.GetApLayerByTagName("ProjectPoint")
            pFeatureLayerP = pApLayerPP.pLayer
            pFeatureClassP = pFeatureLayerP.FeatureClass
            pApLayerPP.Fields.UpdateFieldsIndex(pFeatureClassP)

            ' TYPE is found by tag and NAME by column name; a missing TYPE field leaves
            ' pFieldNamePointType as Nothing, which the inner Catch handles.
            pFieldNamePointType = pApLayerPP.Fields.GetApFieldByTagName("TYPE")
            pFieldNamePointName = pApLayerPP.Fields.GetApFieldByName("NAME")

            'Perform query
            RowsSelected = pFeatureClassL.FeatureCount(Nothing)
            ' The document's search tolerance sets the buffer radius around each point.
            pPointSearchTolerance = m_doc.SearchTolerance
            ' The guard and the progress range use the river count, while the loop walks project
            ' points; with no rivers at all, no point is checked and the result is 0.
            If RowsSelected > 0 Then

                pStepProgressor = m_app.StatusBar.ProgressBar
                pStepProgressor.Show()
                pStepProgressor.MaxRange = RowsSelected
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Check VIP relevance."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0

                pCancelTracker = New ESRI.ArcGIS.Display.CancelTracker

                ' Every project point is read once through a non-recycling cursor.
                pFeatureCursor = pFeatureClassP.Search(Nothing, False)
                pFeatureP = pFeatureCursor.NextFeature

                pQueryFtr = New ESRI.ArcGIS.Geodatabase.QueryFilter

                While Not pFeatureP Is Nothing
                    pRowCount = pRowCount + 1
                    If Not pCancelTracker.Continue Then
                        Dim msgErr As String
                        msgErr = "Operation cancelled by the user!"
                        Dim appEx As New ApplicationException(msgErr)
                        Throw appEx
                    End If
                    ' The shape is used as a point for the log line and the search geometry.
                    pPointL = pFeatureP.Shape

                    ' A null NAME becomes an empty string here instead of raising.
                    lPointIDValue = "" & pFeatureP.Value(pFieldNamePointName.index)

                    ' Every point gets its own log line with its name and coordinates, before any
                    ' problem found for it.
                    txtlogFile.WriteLine("  Checking VIP Point: " & lPointIDValue & " x=" & pPointL.X & ", y=" & pPointL.Y)
                    'find the river lines under this point
                    pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilter
                    ' With a positive tolerance the search area is a buffer around the point;
                    ' otherwise the point itself.
                    If pPointSearchTolerance > 0 Then
                        pTopoOp = pPointL
                        pGeometry = pTopoOp.Buffer(pPointSearchTolerance)
                    Else
                        pGeometry = pPointL
                    End If
                    pSpatialFilter.Geometry = pGeometry
                    pSpatialFilter.GeometryField = pFeatureClassP.ShapeFieldName
                    pSpatialFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                    ' Zero rivers near the point counts one problem, and its TYPE is not read.
                    iLCount = pFeatureClassL.FeatureCount(pSpatialFilter)
                    If iLCount = 0 Then
                        errCntFea = errCntFea + 1
                        msg = "  End of checking point: name=" & lPointIDValue & " oid=" & pFeatureP.OID & " - PROBLEM: no river under the point."
                        txtlogFile.WriteLine(msg)
                        apConfig.apProgMgr.SetMsg(msg)
                    Else
                        Try
                            ' A TYPE value that cannot become an Integer is caught by the inner
                            ' Catch below as an invalid TYPE value.
                            lVal = pFeatureP.Value(pFieldNamePointType.index)
                            ' Touch tests use the search geometry, so a river end within the
                            ' tolerance counts as touching the point.
                            pRltnPoint = pGeometry

                            pFeatureCursorL = pFeatureClassL.Search(pSpatialFilter, False)

                            ' Both counters are reset for each point before its rivers are
                            ' scanned.
                            iPDownLCount = 0
                            iPTopLCount = 0
                            iPTopAreaCount = 0

                            'For a closing VIP, it should have river line that ends 
                            'at the vip from the upstream direction
                            pFeatureD = pFeatureCursorL.NextFeature
                            ' Each nearby river is classified by which of its ends falls inside
                            ' the search area; one river can add to both counters.
                            While Not pFeatureD Is Nothing
                                pPolylineL = pFeatureD.Shape
                                pPointDL = New ESRI.ArcGIS.Geometry.Point
                                pPointUL = New ESRI.ArcGIS.Geometry.Point
                                ' The from-point is the river's upstream end, so a match means a
                                ' river leaving the point (iPDownLCount). The to-point is its
                                ' downstream end, so a match means a river arriving (iPTopLCount).
                                pPolylineL.QueryFromPoint(pPointDL)
                                pPolylineL.QueryToPoint(pPointUL)

                                ' Disjoint false means the end touches the search area.
                                If Not pRltnPoint.Disjoint(pPointDL) Then iPDownLCount = iPDownLCount + 1
                                If Not pRltnPoint.Disjoint(pPointUL) Then iPTopLCount = iPTopLCount + 1

                                pFeatureD = pFeatureCursorL.NextFeature
                            End While
                            ' The river cursor is released before the TYPE rules run, so the
                            ' Finally block only sees it if scanning raised.
                            If Not pFeatureCursorL Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorL)
                                pFeatureCursorL = Nothing
                            End If
                            '
                            If lVal = 0 Then

                                ' An outlet (TYPE 0) needs at least one arriving river and no
                                ' leaving river; any other combination counts one problem.
                                If iPTopLCount > 0 And iPDownLCount = 0 Then
                                    msg = "  End of checking point: name=" & lPointIDValue & " oid=" & pFeatureP.OID & " - No PROBLEM found."

                                Else
                                    errCntFea = errCntFea + 1
                                    msg = "  End of checking point: name=" & lPointIDValue & " oid=" & pFeatureP.OID & " - PROBLEM: outlet point does not have right river connectivity."
                                End If
                                txtlogFile.WriteLine(msg)
                            End If
                            '
                            If lVal = 2 Or lVal = 4 Or lVal = 3 Then
                                ' Types 2, 3 and 4 need at least one arriving and one leaving
                                ' river.
                                If iPDownLCount > 0 And iPTopLCount > 0 Then
                                    msg = "  End of checking point: name=" & lPointIDValue & " oid=" & pFeatureP.OID & " - No PROBLEM found."
                                Else
                                    blnFeat = False
                                    ' A point with no river ends nearby passes only if its name
                                    ' ends in _x and exactly one river crosses it. For example, a
                                    ' point named P5_x lying mid-line on one river is accepted.
                                    If iPDownLCount = 0 And iPTopLCount = 0 Then
                                        'This check is being done for when the type-check is perfomed for points created by
                                        'the TopoFlip module which ulitizes the add split code. The split points are neither up or downstream
                                        'of the river features
                                        If lPointIDValue.EndsWith("_x") Then
                                            ' The count is repeated with the same spatial filter,
                                            ' so it equals iLCount from above.
                                            iPSplitLCount = pFeatureClassL.FeatureCount(pSpatialFilter)
                                            If iPSplitLCount = 1 Then
                                                blnFeat = True
                                            Else
                                                blnFeat = False
                                            End If
                                        Else
                                            blnFeat = False
                                        End If
                                    Else
                                        blnFeat = False
                                    End If

                                    ' Any other shortfall, such as only arriving rivers, counts
                                    ' one problem.
                                    If blnFeat = False Then
                                        errCntFea = errCntFea + 1
                                        msg = "  End of checking point: name=" & lPointIDValue & " oid=" & pFeatureP.OID & " - PROBLEM: split point does not have right river connectivity."
                                    Else
                                        msg = "  End of checking point: name=" & lPointIDValue & " oid=" & pFeatureP.OID & " - No PROBLEM: split point is on a merged river line."
                                    End If
                                End If
                                txtlogFile.WriteLine(msg)
                            End If
                            ' TYPE values not handled here, such as 5, write no result line and
                            ' add no problem.
                            If lVal = 1 Then
                                ' An inlet (TYPE 1) needs exactly one leaving river and no
                                ' arriving river, so two leaving rivers fail it.
                                If iPTopLCount = 0 And iPDownLCount = 1 Then
                                    msg = "  End of checking point: name=" & lPointIDValue & " oid=" & pFeatureP.OID & " - No PROBLEM found."
                                Else
                                    errCntFea = errCntFea + 1
                                    msg = "  End of checking point: name=" & lPointIDValue & " oid=" & pFeatureP.OID & " - PROBLEM: inlet point does not have right river connectivity."
                                End If
                                txtlogFile.WriteLine(msg)
                            End If

                        Catch erTYPE As Exception
                            ' Any error inside the TYPE checks adds one problem before the cause
                            ' is examined.
                            errCntFea = errCntFea + 1
                            ' A missing TYPE field is logged with the layer's alias and rethrown,
                            ' which ends the whole check with -1.
                            If pFieldNamePointType Is Nothing Then
                                msg = "  End of checking point: name=" & lPointIDValue & " oid=" & pFeatureP.OID & " - PROBLEM: invalid TYPE field does not exist in " & pFeatureClassP.AliasName & " layer."
                                txtlogFile.WriteLine(msg)
                                Throw erTYPE
                            Else
                                ' An unreadable TYPE value only logs and counts, and checking
                                ' moves on to the next point.
                                msg = "  End of checking point: name=" & lPointIDValue & " oid=" & pFeatureP.OID & " - PROBLEM: invalid TYPE field value."
                                txtlogFile.WriteLine(msg)
                                apConfig.apProgMgr.SetMsg(msg)
                            End If
                        End Try
                    End If
                    ' The step advances once per project point, not once per river as the range
                    ' was set.
                    pStepProgressor.Message = "Checking VIP Relevance (" & pRowCount & " of " & RowsSelected & ")"
                    pStepProgressor.Step()
                    pFeatureP = pFeatureCursor.NextFeature
                End While

            End If

        Catch er As Exception
            ' Cancellation propagates; other errors are logged and set the result to -1.
            If er.Message = "Operation cancelled by the user!" Then
                Throw er
            Else
                If txtlogFile IsNot Nothing Then
                    txtlogFile.WriteLine(Me.GetType.ToString & ", " & er.ToString)
                End If
                errCntFea = -1
                sDescription = "Problem running: CheckSchelVIPRelevance, " & er.ToString
            End If
        Finally
            ' The river cursor is released here if an exception left it open in the middle of a
            ' scan.
            If Not pFeatureCursorL Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorL)
                pFeatureCursorL = Nothing
            End If
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If
            If (ApConfig.ProgDebug And 1) = 1 Then ApConfigBasic.write2Log("CheckSkelVIPRelevance. ", False, lngStart, True)
        End Try
        '
        Return errCntFea
    End Function

    'Check Uniqueness of values in an attribute table field
    ' Description: Values that occur more than once in the field are added to arList.
    ' Return:
    ' = 0: check completed (duplicated values, if any, are in arList)
    ' = -1: blank value found (message in sMsg)
    ' = -2: function failed (message in sMsg)
    Function CheckUniqueID(ByVal inTable As ESRI.ArcGIS.Geodatabase.ITable, _
                           ByVal FieldName As String, _
                           ByVal arList As System.Collections.ArrayList, _
                           Optional ByRef sMsg As String = "") As Integer
        ' Scans every row of inTable and, for each value not already known to be duplicated,
        ' counts the rows holding that value with a where clause; a count above 1 puts the value
        ' into arList.
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim lngStart As Long
        Dim sValue As String
        Dim pRow As ESRI.ArcGIS.Geodatabase.IRow
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim qFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
        Dim fCount As Integer
        Dim TableName As String
        Dim sqDelimt As String
        Dim fIndex As Integer
        '
        lngStart = DateTime.Now.Ticks()
        ' Numeric fields get no quote marks; string and date fields get single quotes around the
        ' value.
        sqDelimt = ""
        fIndex = -1
        fCount = 0
        '
        Try
            'Add delimeters for queries.
            'delimeters needed for string.
            pDataset = inTable
            ' The table name appears only in the blank-value message.
            TableName = pDataset.Name
            'Get field index
            fIndex = inTable.Fields.FindField(FieldName)
            ' A field that is not found leaves fIndex at -1, the scan is skipped, and the result
            ' is 0 with an empty list.
            If fIndex >= 0 Then
                Dim pField As ESRI.ArcGIS.Geodatabase.IField
                Dim pFieldType As ESRI.ArcGIS.Geodatabase.esriFieldType
                pField = inTable.Fields.Field(fIndex)
                pFieldType = pField.Type
                ' Only string and date fields are quoted; every other type is compared as an
                ' unquoted literal.
                If pFieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Or pFieldType = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDate Then sqDelimt = "'"
                qFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                ' The full table is read once; each distinct value then costs one more RowCount
                ' query.
                pCursor = inTable.Search(Nothing, False)
                pRow = pCursor.NextRow()
                While Not pRow Is Nothing
                    Try
                        ' A null or unreadable value becomes an empty string and is then treated
                        ' as blank.
                        sValue = "" & pRow.Value(fIndex)
                    Catch exValue As Exception
                        sValue = ""
                    End Try

                    ' The first blank value stops the scan with -1. Duplicates already in arList
                    ' stay there, but CheckSkelUnique does not list them for a -1 result.
                    If sValue = "" Then
                        CheckUniqueID = -1
                        sMsg = "  Blank value found in " & FieldName & " field. " & _
                               "[" & TableName & "]"
                        Exit Function
                    End If
                    ' A value already listed is not queried again; a name used three times is
                    ' counted once, on its first row, and added once.
                    If arList.Contains(sValue) = False Then
                        ' Single quotes inside a value are doubled, so Bear's Creek becomes
                        ' NAME='Bear''s Creek' for a field called NAME.
                        qFilter.WhereClause = FieldName & "=" & sqDelimt & Replace(sValue, "'", "''") & sqDelimt
                        fCount = inTable.RowCount(qFilter)
                        ' Each duplicated value enters the list once, in the order its first row
                        ' is read.
                        If fCount > 1 Then arList.Add(sValue)
                    End If
                    pRow = pCursor.NextRow
                End While
            End If
            '
            CheckUniqueID = 0

        Catch ex As Exception
            ' Any exception returns -2 with the full exception text in sMsg.
            CheckUniqueID = -2
            sMsg = "Problem running: CheckUniqueID, " & ex.ToString
        Finally
            ' This also runs after the Exit Function for a blank value, because Finally executes
            ' on every exit from the Try block.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
        '
    End Function
#End Region

End Class
End Namespace
