Imports System.Xml
Imports System.IO
Imports System.Collections.Generic
Imports ApUniqueIDMgr
Imports System.Collections
Imports System.Reflection
Imports System.Resources
Imports System.Runtime.Serialization
Imports System.Windows.Forms

''' <summary>
''' Shared helpers for Windows Forms and for loading configuration. They show messages, or send them
''' to the log in silent mode, select or add combo box text, collect the leaf controls of a form,
''' save and load objects as SOAP files, and fill combo boxes with enum names. ApConfigIDMgr reads
''' an XML configuration file into shared fields: the unique ID definitions, table and field names,
''' the database provider and connection string, and a debug level. When the debug level is above
''' zero it also opens a log file. LoadConfigXML replaces the shared mUniqueIDs collection that
''' htUniqueIDs and GetSupportedUIDs return, so it must run before callers read that collection. If
''' nothing loads, a single HYDROID default is added. The remaining members are a lazily created
''' ResourceManager and a single synchronized settings instance.
''' </summary>
Public Class ApConfigG
    Inherits ApConfigBasic

    'para control
    Public Shared Function ShowMessage(ByVal sMsg As String, _
                                    Optional ByVal sTitle As String = "", _
                                    Optional ByVal buttons As System.Windows.Forms.MessageBoxButtons = MessageBoxButtons.OK, _
                                    Optional ByVal icon As System.Windows.Forms.MessageBoxIcon = MessageBoxIcon.None, _
                                    Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, _
                                    Optional ByVal options As MessageBoxOptions = Nothing, _
                                    Optional ByVal bAddTime As Boolean = False, _
                                    Optional ByVal nTime As Long = -1) As DialogResult
        Dim ln As Long = DateTime.Now.Ticks

        Try
            ' In silent mode the text is only passed to write2Log and no dialog appears. Control
            ' then reaches the end without a Return, so the caller gets DialogResult.None.
            If ApConfigBasic.bSilent Then
                ApConfigBasic.write2Log(sMsg, True)
            Else
                If bAddTime Then
                    sMsg = sMsg & " @" & DateTime.Now
                End If
                If nTime > 0 Then
                    ' nTime is an earlier DateTime.Now.Ticks value, so the suffix shows elapsed
                    ' seconds. For example, a value taken 25,000,000 ticks before gives "
                    ' ds=2.5s".
                    sMsg = sMsg & " ds=" & ((DateTime.Now.Ticks - nTime) / TimeSpan.TicksPerSecond) & "s"
                End If
                If sTitle <> "" Then
                    ' Only when a title is given are the buttons, icon, default button and options
                    ' passed on.
                    Return MessageBox.Show(sMsg, sTitle, buttons, icon, defaultButton, options)
                Else
                    ' Without a title, the caption is built from the executing assembly's file
                    ' location and version. The call below uses just text and caption, so all
                    ' other styling arguments are ignored.
                    sTitle = Assembly.GetExecutingAssembly.Location & ", " & Assembly.GetExecutingAssembly.GetName.Version.ToString
                    Return MessageBox.Show(sMsg, sTitle)
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns the index of the matching item after selecting it. It returns -1 when the text was
    ''' added, -2 when nothing matched and nothing was added, and -3 on any exception.
    ''' </summary>
    Public Shared Function cboSetText(ByVal cboBox As System.Windows.Forms.ComboBox, ByVal sText As String, _
                            Optional ByVal bCaseSensitive As Boolean = False, _
                            Optional ByVal bAdd As Boolean = False) As Integer
        Dim ln As Long = DateTime.Now.Ticks
        Dim bFound As Boolean = False

        Try
            Dim itmText, itmText1 As String
            If Not bCaseSensitive Then
                ' Both sides are trimmed, and when case is ignored both are upper-cased. For
                ' example, sText "alpha" matches an item " Alpha " at index 0, which gets
                ' selected, and 0 is returned.
                itmText = UCase(sText).Trim
            Else
                itmText = sText.Trim
            End If

            Dim n, nFound As Integer
            n = cboBox.Items.Count
            bFound = False
            If n = 0 Then
                If bAdd Then
                    ' The untrimmed sText is added. In this empty-list case the new item is not
                    ' selected, unlike the add path below.
                    cboBox.Items.Add(sText)
                    Return -1
                Else
                    Return -2 'no change
                End If
            Else
                For i As Integer = 0 To n - 1
                    ' CStr runs on every item, so an item that cannot convert to a string throws
                    ' and the function returns -3.
                    itmText1 = CStr(cboBox.Items(i)).Trim
                    If Not bCaseSensitive Then
                        itmText1 = UCase(itmText1)
                    End If
                    If itmText1.Equals(itmText) Then
                        nFound = i
                        bFound = True
                        ' The first match wins, so among duplicate items only the lowest index is
                        ' ever selected.
                        Exit For
                    End If
                Next i
                If bFound Then
                    cboBox.SelectedIndex = nFound
                    Return nFound
                Else
                    If bAdd Then
                        cboBox.Items.Add(sText)
                        cboBox.SelectedIndex = cboBox.Items.Count - 1
                        Return -1
                    Else
                        ' When nothing matches and adding is off, the selection resets to the
                        ' first item instead of staying where it was.
                        cboBox.SelectedIndex = 0
                        Return -2
                    End If
                End If
            End If
        Catch ex As Exception
            Return -3
        End Try
    End Function

    ''' <summary>
    ''' Returns only leaf controls, found through GetControls. An exception stops the walk and
    ''' returns what was collected so far.
    ''' </summary>
    Public Shared Function GetFormControls(ByVal oForm As System.Windows.Forms.Form) As ArrayList
        Dim ln As Long = DateTime.Now.Ticks

        Dim arControls As New ArrayList

        Try
            For Each ct As System.Windows.Forms.Control In oForm.Controls
                GetControls(ct, arControls)
            Next
        Catch ex As Exception
        Finally
            ' Timing from ln is logged only when bit value 4 is set in ProgDebugLevel, for example
            ' at levels 4, 5 or 12.
            If (ProgDebugLevel And 4) = 4 Then
                ApConfigBasic.write2Log("GetFormControls:", True, ln)
            End If
        End Try

        Return arControls
    End Function

    ''' <summary>
    ''' Adds leaf controls to arList in depth-first order. A child that has its own children is
    ''' recursed into rather than added. For example, a Panel holding a Button and a TextBox
    ''' contributes the Button and the TextBox but not the Panel. An empty Panel has no children, so
    ''' it counts as a leaf.
    ''' </summary>
    Public Shared Sub GetControls(ByVal cContainer As System.Windows.Forms.Control, ByVal arList As ArrayList)
        Dim ctrl As System.Windows.Forms.Control

        If cContainer.Controls Is Nothing Then
            Exit Sub
        End If
        If cContainer.Controls.Count > 0 Then
            For Each ctrl In cContainer.Controls
                If ctrl.Controls.Count > 0 Then
                    GetControls(ctrl, arList)
                Else
                    arList.Add(ctrl)
                End If
            Next
        Else
            ' Reached only when the starting control itself has no children, so that control is
            ' added.
            arList.Add(cContainer)
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' FileMode.Create overwrites an existing file. Returns False on any failure, including an
    ''' object the SoapFormatter cannot serialize. A failed write can leave a partial file behind.
    ''' </summary>
    Public Shared Function saveToSoap(ByVal sPath As String, ByVal o As Object) As Boolean
        Dim flStream As System.IO.FileStream = Nothing
        Dim streamContext As StreamingContext
        Dim soapF As System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        Try
            flStream = New System.IO.FileStream(sPath, IO.FileMode.Create)
            streamContext = New StreamingContext(StreamingContextStates.File)
            soapF = New System.Runtime.Serialization.Formatters.Soap.SoapFormatter(Nothing, streamContext)
            soapF.Serialize(flStream, o)
            flStream.Close()
            ' Clearing the reference after the explicit close keeps the Finally block from closing
            ' the stream a second time.
            flStream = Nothing
            Return True
        Catch ex As Exception
            Return False
        Finally
            If flStream IsNot Nothing Then flStream.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the deserialized object graph, which the caller must cast. It returns Nothing when
    ''' the file is missing, cannot be opened or cannot be deserialized.
    ''' </summary>
    Public Shared Function loadFromSoap(ByVal sPath As String) As Object
        'Load the object state
        Dim streamContext As StreamingContext
        Dim flStream As System.IO.FileStream = Nothing
        Dim soapF As System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        Try
            flStream = New System.IO.FileStream(sPath, IO.FileMode.Open)
            streamContext = New StreamingContext(StreamingContextStates.File)
            soapF = New System.Runtime.Serialization.Formatters.Soap.SoapFormatter(Nothing, streamContext)

            loadFromSoap = soapF.Deserialize(flStream)
            flStream.Close()
        Catch ex As Exception
            loadFromSoap = Nothing
        Finally
            If flStream IsNot Nothing Then flStream.Close()
        End Try
    End Function

    '***
    'info : fill icombo with Enum contents
    'input: ByVal cboList As krComboBox.krComboBox
    '              ByVal Source As System.Type, ByVal SourceVal As System.Type
    'output:
    'return:
    ' If you want the combobox item to show "Null", add the item to the Enum
    ' do not set it to 0.
    ' If you did not check bClearAll before you load the List, the item will be appended.
    '***
    Public Shared Function LoadEnumToCombo(ByVal cboList As System.Windows.Forms.ComboBox, _
                        ByVal Source As System.Type, _
                        Optional ByVal SelectedIndex As Integer = 0, _
                        Optional ByVal bClearAll As Boolean = True) As Integer
        Dim nReturn As Integer = 0
        Dim nItemCount As Integer
        Dim aNames As System.Array = Nothing
        Dim aValues As System.Array = Nothing
        Dim i As Integer
        Dim sName As String
        Dim lVal As Integer
        Try
            ' EnumsGet fills the name and value arrays and returns how many entries to read. Only
            ' the names become combo items, so callers must map a selected name back to its enum
            ' value themselves.
            nItemCount = EnumsGet(Source, aNames, aValues)

            If bClearAll Then
                cboList.Items.Clear()
            End If

            For i = 0 To nItemCount - 1
                sName = aNames(i)
                lVal = aValues(i)

                cboList.Items.Add(sName)
            Next i

            ' A negative SelectedIndex leaves the selection alone. An index past the last item
            ' throws, so -1 is returned even though the items were already added.
            If SelectedIndex >= 0 And cboList.Items.Count > 0 Then
                cboList.SelectedIndex = SelectedIndex
            End If
        Catch ex As Exception
            ' Returns 0 on success and -1 on any failure, including a failure part way through
            ' filling.
            nReturn = -1
        End Try

        Return nReturn
    End Function

End Class

''' <summary>
''' Holds the shared configuration state. Its field defaults stay in effect until LoadConfigXML
''' finds a ProgParams element that overrides them.
''' </summary>
Public Class ApConfigIDMgr
    Inherits ApConfigG
    Public Const ConfigFileName As String = "ApUniqueIDConfig.xml"
    ''' <summary>
    ''' Set to the name of the root element of the last file that was loaded.
    ''' </summary>
    Public Shared ConfigNodeName As String
    ''' <summary>
    ''' Holds either the path of the file that was read or a text explaining why defaults are used.
    ''' </summary>
    Public Shared ConfigInfo As String
    Public Shared TB_UniqueID As String = "ApUniqueID"
    Public Shared FD_LastID As String = "LASTID"
    Public Shared FD_IDName As String = "IDNAME"
    Public Shared FD_IDFLDName As String = "IDFLDNAME"

    ''' <summary>
    ''' The K_ constants are the child element names that LoadConfigXML recognizes under ProgParams.
    ''' </summary>
    Public Const K_ProgParams As String = "ProgParams"
    Public Const K_TBUniqueID As String = "TB_UNIQUEID"
    Public Const K_FDLASTID As String = "FD_LASTID"
    Public Const K_FDIDNAME As String = "FD_IDNAME"
    Public Const K_FDIDFLDNAME As String = "FD_IDFLDNAME"
    Public Const K_FDIDTYPE As String = "FD_IDTYPE"

    Public Const K_ApDebug As String = "DEBUG"
    Public Const K_DBConn As String = "DBCONN"
    Public Const K_DBProvider As String = "DBPROVIDER"
    Public Shared DBFactory As String = ""
    Public Shared DBConnString As String = ""

    ''' <summary>
    ''' Any value above zero makes LoadConfigXML open a log and write the loaded settings to it. A
    ''' non-numeric setting falls back to 0.
    ''' </summary>
    Public Shared DebugLevel As Integer = 0

    Public Shared bConfigLoaded As Boolean = False


    ''' <summary>
    ''' Turns any failure to open the named table from the workspace into Nothing instead of an
    ''' exception, so callers must test the result.
    ''' </summary>
    Public Shared Function Try2OpenTable(ByVal pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal sTableName As String) As ESRI.ArcGIS.Geodatabase.ITable
        Try
            Return pFeatureWorkspace.OpenTable(sTableName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetSupportedUIDs(Optional ByVal sXMLFile As String = "") As ApUniqueIDMgr.UniqueIDs
        ' Returns whatever the last LoadConfigXML or property assignment stored. The file name
        ' argument does not change the result.
        Return ApConfigIDMgr.htUniqueIDs(sXMLFile)
    End Function

    Private Shared mUniqueIDs As UniqueIDs
    ''' <summary>
    ''' Both Get and Set work on the single shared mUniqueIDs, whatever XMLFileName is passed.
    ''' </summary>
    Public Shared Property htUniqueIDs(Optional ByVal XMLFileName As String = "") As ApUniqueIDMgr.UniqueIDs
        Get
            Return mUniqueIDs
        End Get
        Set(ByVal Value As ApUniqueIDMgr.UniqueIDs)
            mUniqueIDs = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads every manifest resource as a .resources stream and merges all key/value pairs into one
    ''' table. Failures are stored as entries instead of being thrown. One counter, i, numbers both
    ''' kinds, giving keys such as "err_res1" and then "err_dict2". An embedded file that is not in
    ''' .resources format makes the ResourceReader constructor throw, which produces an err_res
    ''' entry.
    ''' </summary>
    Public Shared Function GetResourcesFromAssembly() As Hashtable
        Dim i As Integer
        Dim arRes() As String = Assembly.GetExecutingAssembly.GetManifestResourceNames
        Dim htRes As New Hashtable

        Dim sResName As String
        Dim dict As IDictionaryEnumerator
        Dim myKey As String
        Dim myValue As Object
        Dim myReader As ResourceReader
        Dim myStrm As System.IO.Stream

        Dim res As ResourceManager
        For Each sResName In arRes
            myStrm = Nothing
            myReader = Nothing
            Try
                res = New System.Resources.ResourceManager(sResName, System.Reflection.Assembly.GetExecutingAssembly())
                myStrm = Assembly.GetExecutingAssembly.GetManifestResourceStream(sResName)
                myReader = New ResourceReader(myStrm)
                dict = myReader.GetEnumerator()

                While dict.MoveNext()
                    Try
                        myKey = dict.Key
                        myValue = dict.Value
                        HashtableAddValue(htRes, myKey, myValue, False)
                    Catch ex As Exception
                        i += 1
                        HashtableAddValue(htRes, "err_dict" & i, ex.Message, False)
                    End Try
                End While
            Catch ex As Exception
                i += 1
                HashtableAddValue(htRes, "err_res" & i, ex.Message, False)
            Finally
                ' Reader and stream are closed for each resource, even after an error.
                If myReader IsNot Nothing Then myReader.Close()
                If myStrm IsNot Nothing Then myStrm.Close()
            End Try
        Next sResName
        Return htRes
    End Function

    Public Shared Function LoadConfigXML(ByVal XmlFileName As String) As Boolean
        Dim i As Integer = 0
        Dim bReturn As Boolean = False
        Dim ndChild As XmlNode
        Dim ndProgParams As XmlNode = Nothing

        ' The collection is replaced first. IDs from an earlier load are therefore lost even when
        ' this file is missing or fails to parse.
        mUniqueIDs = New UniqueIDs

        Try
            If fileExist(XmlFileName) Then
                ConfigInfo = XmlFileName

                Dim xmlDoc As XmlDocument = New XmlDocument()
                xmlDoc.Load(XmlFileName)
                Dim xmlNode As XmlNode = xmlDoc.DocumentElement
                ConfigNodeName = xmlNode.Name


                ' First pass: the first child whose name equals the collection's type name is
                ' handed to LoadXMLNode. The GoTo ends the search, so later siblings with the same
                ' name are ignored. Errors on single nodes are swallowed.
                For Each ndChild In xmlNode.ChildNodes
                    Try
                        If ndChild.NodeType = XmlNodeType.Comment Then Continue For
                        If ndChild.NodeType = XmlNodeType.Text Then Continue For
                        If ndChild.NodeType = XmlNodeType.Whitespace Then Continue For

                        If ndChild.Name = mUniqueIDs.GetType.Name Then
                            bReturn = mUniqueIDs.LoadXMLNode(ndChild)
                            GoTo load_ProgParams
                        End If
                    Catch ex As Exception
                    End Try
                Next
load_ProgParams:

                ' Second pass: only the first ProgParams element is used.
                For Each ndChild In xmlNode.ChildNodes
                    Try
                        If ndChild.NodeType = XmlNodeType.Comment Then Continue For
                        If ndChild.NodeType = XmlNodeType.Text Then Continue For
                        If ndChild.NodeType = XmlNodeType.Whitespace Then Continue For

                        If ndChild.Name = K_ProgParams Then
                            ndProgParams = ndChild
                            GoTo load_ProgParamsList
                        End If
                    Catch ex As Exception
                    End Try
                Next
load_ProgParamsList:
                Dim nodeName, sBase As String
                Dim logFilePath As String = ""
                If Not ndProgParams Is Nothing Then
                    ' Each recognized child overwrites the matching shared setting. Unknown
                    ' element names are ignored, and when a name repeats, the last one wins.
                    For Each ndChild In ndProgParams.ChildNodes
                        Try
                            If ndChild.NodeType = XmlNodeType.Comment Then Continue For
                            If ndChild.NodeType = XmlNodeType.Text Then Continue For
                            If ndChild.NodeType = XmlNodeType.Whitespace Then Continue For
                            nodeName = ndChild.Name
                            Select Case nodeName
                                Case K_TBUniqueID
                                    TB_UniqueID = ndChild.InnerText
                                Case K_FDLASTID
                                    FD_LastID = ndChild.InnerText
                                Case K_FDIDNAME
                                    FD_IDName = ndChild.InnerText
                                Case K_FDIDFLDNAME
                                    FD_IDFLDName = ndChild.InnerText
                                Case K_DBConn
                                    DBConnString = ndChild.InnerText
                                Case K_DBProvider
                                    DBFactory = ndChild.InnerText
                                Case K_ApDebug
                                    ' TryParse writes into DebugLevel, so it is set back to 0
                                    ' explicitly when parsing fails.
                                    If Not Integer.TryParse(ndChild.InnerText, DebugLevel) Then
                                        DebugLevel = 0
                                    End If
                                Case "LOGFILEPATH"
                                    logFilePath = ndChild.InnerText
                            End Select
                        Catch ex As Exception
                        End Try
                    Next
                End If

                ' bReturn is reused here as a flag for the log directory. It is cleared so that
                ' the application path is used as the fallback unless makeSureDirExist leaves it
                ' True.
                If DebugLevel > 0 Then
                    bReturn = False
                    If logFilePath.Trim <> "" Then
                        makeSureDirExist(logFilePath, bReturn)
                    End If
                    If Not bReturn Then
                        sBase = getAppPath()
                        logFilePath = sBase
                    End If
                    ' Ensures a trailing backslash, so "logs" becomes "logs\" before openLogFile
                    ' gets it.
                    logFilePath = IIf(logFilePath.EndsWith("\"), logFilePath, logFilePath & "\")
                    'open the logile if not opened
                    bReturn = openLogFile("UIDEX", logFilePath, True)

                    ' Lines are numbered from 0, for example "0.UniqueID
                    ' FldName=HYDROID,IDName=HYDROID,Name=HYDROID".
                    If bReturn Then
                        write2Log("AppPath=" & getAppPath())
                        write2Log("ApConfigIDMgr.DebugLevel=" & DebugLevel)
                        write2Log("SupportedUniqueIDs.count=" & mUniqueIDs.Count)
                        If mUniqueIDs.Count > 0 Then
                            i = 0
                            Dim uid As UniqueID
                            For Each uid In mUniqueIDs.Values
                                write2Log(i & ".UniqueID FldName=" & uid.FieldName & ",IDName=" & uid.IDName & ",Name=" & uid.Name)
                                i = i + 1
                            Next
                        End If
                    End If
                End If
                bReturn = True
            Else
                ConfigInfo = XmlFileName & " does not exist, using default."
                bReturn = False
            End If
            ' At this point bReturn is True for both an existing and a missing file. Only an
            ' exception below leaves it False.
            bReturn = True
        Catch ex As Exception
            ConfigInfo = "Using default, " & ex.Message
            bReturn = False
        End Try
        If mUniqueIDs Is Nothing Then
            mUniqueIDs = New UniqueIDs
        End If
        ' When no IDs were loaded, the result comes from AddDefaultUniqueIDs. A missing or
        ' unreadable file therefore normally returns True once the default is in place, and
        ' ConfigInfo records the reason.
        If mUniqueIDs.Count = 0 Then
            bReturn = AddDefaultUniqueIDs()
        End If

        Return bReturn
    End Function


    ''' <summary>
    ''' Acts only when the shared collection is missing or empty, so IDs that were already loaded
    ''' are never mixed with the default.
    ''' </summary>
    Public Shared Function AddDefaultUniqueIDs() As Boolean
        Dim bReturn As Boolean = True
        Dim pUniqueID As UniqueID
        Try

            If mUniqueIDs Is Nothing OrElse mUniqueIDs.Count = 0 Then
                mUniqueIDs = New UniqueIDs
                pUniqueID = New UniqueID

                'add default ids
                pUniqueID.Name = "HYDROID" '"Master Hydrology ID"
                pUniqueID.IDName = "HYDROID"
                pUniqueID.FieldName = "HYDROID"
                ' The entry is keyed by FieldName, so the only default is reached under "HYDROID".
                HashtableAddValue(mUniqueIDs, pUniqueID.FieldName, pUniqueID, True)
            End If
            bReturn = True
        Catch ex As Exception
            bReturn = False
        End Try

        Return bReturn
    End Function

End Class

Namespace My.Resources
    ''' <summary>
    ''' Lookups go through one ResourceManager for the fixed base name in this assembly, together
    ''' with an optional culture override.
    ''' </summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' The manager is built on first access and then reused for the rest of the
                ' process.
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ESRI.PRIREFEN.ApUniqueIDMgrExt.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                ' While this stays Nothing, lookups made with it use the current thread's UI
                ' culture.
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
    End Module
End Namespace

Namespace My
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0"), _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' One instance is created when the type first loads. It is wrapped by
        ''' ApplicationSettingsBase.Synchronized so that access through Default goes through a
        ''' synchronized wrapper.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
    End Class
End Namespace
