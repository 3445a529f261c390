' Turns the class into an ArcGIS Editor extension that fills configured ID fields on each newly
' created feature. Startup accepts the Editor, calls WireEvents and builds a generator shared by
' all instances, configured from ApUniqueIDConfig.xml. OnCreateFeature resolves an ID name for
' each configured UniqueID whose field exists on the row, then asks that generator for the next
' value. It uses an external database when a connection string and factory are configured, and
' otherwise the key table in the feature's own workspace. The EventDisabled flag pauses this work
' without unwiring, and Shutdown detaches the handler before dropping the editor references.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor

Imports System.Xml

Imports ApGisUtility
Imports ApUniqueIDMgr
<ProgId("ApUniqueIDMgrExt.UniqueIDMgr")> _
<ComClass("782b3683-0025-4450-bdd8-fee9250996c8", "f38b1bbd-8a1a-413c-bccf-da45f1621e85", "ee79412f-d517-40fa-b93b-bf22c99dd1d9")> _
Partial Public Class UniqueIDMgr
    Implements IExtension

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces escape to literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{guid} around the plain GUID text.
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Registering the CLSID in the Editor extensions component category is what makes the
        ' Editor create this class and pass itself to Startup.
        ESRI.ArcGIS.ADF.CATIDs.EditorExtensions.Register(sKey)
    End Sub

    ''' <summary>
    ''' Mirrors ArcGISCategoryRegistration with the same key, so registration and unregistration
    ''' stay symmetric.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.EditorExtensions.Unregister(sKey)
    End Sub

#End Region
    ''' <summary>
    ''' m_editor and m_editEvents hold the same Editor object through two interfaces; both are set
    ''' in Startup and cleared in Shutdown.
    ''' </summary>
    Private m_editor As IEditor
    Private m_editEvents As IEditEvents_Event

    ''' <summary>
    ''' When True, OnCreateFeature returns at once; EventDisabled and DisableEvent both write this
    ''' flag.
    ''' </summary>
    Private bEventDisabled As Boolean
    Public Sub New()
        bEventDisabled = False
    End Sub

    Public Property EventDisabled() As Boolean
        Get
            Return Me.bEventDisabled
        End Get
        Set(ByVal value As Boolean)
            Me.bEventDisabled = value
        End Set
    End Property

    Public Sub DisableEvent(ByVal bDisable As Boolean)
        bEventDisabled = bDisable
    End Sub

    ''' <summary>
    ''' Returns the runtime type name, so a subclass would report its own name.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IExtension.Name
        Get
            Dim tS As String
            tS = Me.GetType().Name
            Return tS
        End Get
    End Property

    Public Sub Shutdown() Implements IExtension.Shutdown
        ' The handler must be removed before m_editEvents is cleared, because RemoveEvents goes
        ' through that reference.
        Me.RemoveEvents()
        m_editEvents = Nothing
        m_editor = Nothing
    End Sub

    Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
        Try
            ' The extension's initialization data is the Editor object
            If TypeOf initializationData Is Editor Then
                m_editor = DirectCast(initializationData, IEditor)
                ' The assignment casts the same Editor to its event interface so the handler can
                ' be attached.
                m_editEvents = m_editor
                WireEvents()
                ' The generator is Shared, so only the first started instance builds it.
                If mUniqueIDGen Is Nothing Then
                    InitialApUIDGen()
                End If
            End If
        Catch exc As Exception
            ' Errors are shown to the user instead of propagating into the host application.
            MsgBox(exc.ToString)
        End Try
    End Sub


    Public Sub RemoveEvents()
        ' Detaches the stored dCreateFeature delegate and clears it.
        RemoveHandler m_editEvents.OnCreateFeature, dCreateFeature
        dCreateFeature = Nothing
    End Sub

    ''' <summary>
    ''' Runs for each feature the Editor creates and writes IDs into the row before it is stored; it
    ''' never throws to the Editor.
    ''' </summary>
    Private Sub OnCreateFeature(ByVal obj As ESRI.ArcGIS.Geodatabase.IObject)
        Try
            If bEventDisabled Then
                Exit Sub
            End If
            Dim IDs As UniqueIDs
            Dim aID As Integer, iFieldIndex As Integer
            Dim aRow As IRow = obj
            Dim pobjT As IObjectClass = aRow.Table
            Dim pDataset As IDataset
            pDataset = pobjT
            Dim pWorkspace As IWorkspace
            Dim pUniq As UniqueID
            pWorkspace = pDataset.Workspace
            Dim pUIDGen As ApUniqueIDMgr.ApUIDGen
            pUIDGen = UniqueIDServer
            Dim bHasKeyTable As Boolean
            Dim bHasKeyField As Boolean
            Dim aIDName As String = ""
            Dim FD_FLDName As String = ""
            Dim TB_Layer As String
            Dim pTable As ITable
            Dim pFWksp As IFeatureWorkspace

            ' The configured ID definitions, one per target field name.
            IDs = ApConfigIDMgr.htUniqueIDs()
            bHasKeyTable = False
            bHasKeyField = False

            TB_Layer = pDataset.Name
            TB_Layer = ApGisUtility.ApConfigBasic.GetBaseName(TB_Layer)
            ' Work continues only when at least one definition is configured.
            If Not IDs Is Nothing And IDs.Count > 0 Then
                ' 1) check if the TB_UniqueID is defined?

                Dim dbconn As String = pUIDGen.DBConnString
                Dim dbfactory As String = pUIDGen.DBFactory
                ' Database route: the generator's connection string and factory must both be
                ' non-empty.
                If Not dbconn = "" And Not dbfactory = "" Then
                    For Each pUniq In IDs.Values
                        Try
                            ' A definition applies only if the new row has its field; a result of
                            ' -1 skips it.
                            iFieldIndex = aRow.Fields.FindField(pUniq.FieldName)
                            aIDName = pUniq.IDName
                            Dim s_dbconn As String = ""
                            Dim s_dbfactory As String = ""
                            Dim bTmp As Boolean = False
                            If iFieldIndex >= 0 Then
                                s_dbconn = pUniq.DBConn
                                s_dbfactory = pUniq.DBFactory
                                ' Per-definition settings win when set. For example, if
                                ' pUniq.DBConn is empty, the generator's dbconn is used.
                                s_dbconn = IIf(s_dbconn = "", dbconn, s_dbconn)
                                s_dbfactory = IIf(s_dbfactory = "", dbfactory, s_dbfactory)
                                bHasKeyTable = pUIDGen.CheckLayerKeyTable(s_dbconn, s_dbfactory, bTmp, bHasKeyField)
                                If bHasKeyTable Then
                                    ' get layerName
                                    aIDName = pUIDGen.GetIDName(s_dbconn, s_dbfactory, TB_Layer, pUniq.FieldName)
                                End If
                                ' A failed or empty lookup falls back to the definition's own
                                ' IDName.
                                If aIDName = "" Then
                                    aIDName = pUniq.IDName
                                End If
                                aID = pUIDGen.GetNextID(aIDName, 1, s_dbconn, s_dbfactory)
                                aRow.Value(iFieldIndex) = aID
                            End If
                        Catch ex As Exception
                            ' Each definition has its own Try, so one failure is logged and the
                            ' remaining fields are still filled.
                            ApGisUtility.ApConfigBasic.write2Log(Me.GetType.ToString + "-257:" + ex.ToString)
                        End Try
                    Next
                    ' Leaving here keeps the workspace route below from running a second time
                    ' after the database route.
                    Exit Sub
                End If
                ' Workspace route: the key table is opened from the feature's own workspace.
                pFWksp = pWorkspace
                pTable = ApConfigIDMgr.Try2OpenTable(pFWksp, pUIDGen.TB_LayerKey)
                ' The key table counts only if it opens and has at least one row; bHasKeyField
                ' then records whether the FD_IDFLDName column exists.
                If pTable Is Nothing Then
                    bHasKeyTable = False
                Else
                    If pTable.RowCount(Nothing) = 0 Then
                        bHasKeyTable = False
                    Else
                        bHasKeyTable = True
                        ' check "TB_NAME"
                        iFieldIndex = pTable.Fields.FindField(pUIDGen.FD_IDFLDName)
                        ' THE FIELD DOES NOT EXIST
                        If iFieldIndex < 0 Then
                            bHasKeyField = False
                        Else
                            bHasKeyField = True
                        End If
                    End If
                End If
                ' get layerName
                TB_Layer = ApConfigBasic.GetBaseName(pDataset.Name)


                For Each pUniq In IDs.Values
                    Try
                        iFieldIndex = aRow.Fields.FindField(pUniq.FieldName)
                        If iFieldIndex >= 0 Then
                            If bHasKeyTable Then
                                ' The field name is passed to the lookup only when the key table
                                ' has that column; otherwise an empty string is passed.
                                If bHasKeyField Then
                                    FD_FLDName = pUniq.FieldName
                                Else
                                    FD_FLDName = ""
                                End If
                                aIDName = pUIDGen.GetIDName(pTable, TB_Layer, FD_FLDName)
                                If aIDName = "" Then
                                    aIDName = pUniq.IDName
                                End If
                            Else
                                aIDName = pUniq.IDName
                            End If

                            ' The final fallback when both the lookup and the definition give an
                            ' empty name.
                            If aIDName = "" Then
                                aIDName = "HYDROID"
                            End If
                            ' This overload draws the next value through the feature's workspace
                            ' rather than a connection string.
                            aID = pUIDGen.GetNextID(pWorkspace, aIDName, 1)
                            aRow.Value(iFieldIndex) = aID
                        End If
                    Catch ex As Exception
                        ApGisUtility.ApConfigBasic.write2Log(Me.GetType.ToString + "-303:" + ex.Message)
                    End Try
                Next
            End If
        Catch ex As Exception
            ' Failures outside the per-definition loops are only logged, so the feature is still
            ' created, with its ID fields possibly unset.
            ApGisUtility.ApConfigBasic.write2Log(Me.GetType.ToString + "-360:" + ex.Message)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Writes a sample configuration of three definitions (NAME0/UniqueID0/UniqueIDMgr0 through
    ''' NAME2/UniqueID2/UniqueIDMgr2) to the root of drive C and returns their count, 3.
    ''' </summary>
    Private Function SaveConfig2File(ByVal FileName As String) As Integer
        Dim IDs As New UniqueIDs
        Dim i As Integer
        Dim aUid As UniqueID
        For i = 0 To 2
            aUid = New UniqueID

            With aUid
                .IDName = "NAME" + CStr(i)
                .FieldName = "UniqueID" + CStr(i)
                .IDMgr = "UniqueIDMgr" + CStr(i)
            End With
            IDs.Add(aUid.Name, aUid)
        Next
        Dim xdoc As XmlDocument
        xdoc = IDs.ToXMLDoc()
        xdoc.Save("c:\" + FileName)
        Return IDs.Count
    End Function


#Region "pulic property"

    ''' <summary>
    ''' A single generator for the whole process, built once by InitialApUIDGen.
    ''' </summary>
    Private Shared mUniqueIDGen As ApUniqueIDMgr.ApUIDGen
    Public ReadOnly Property UniqueIDServer() As ApUniqueIDMgr.ApUIDGen
        Get
            ' Built lazily, so callers may read UniqueIDServer before or after Startup.
            If mUniqueIDGen Is Nothing Then
                InitialApUIDGen()
            End If
            Return mUniqueIDGen
        End Get
    End Property
    Public Function GetExePath() As String
        Return ApConfigBasic.getAppPath
    End Function
    ''' <summary>
    ''' Builds a Name=Value report, one entry per CRLF-separated line, and appends the generator's
    ''' own report.
    ''' </summary>
    Public Function GetConfigReport() As String
        Dim ReturnStr As String
        ReturnStr = "ExePath=" + GetExePath()
        ReturnStr = ReturnStr + vbCrLf + "LogFileName=" + ApConfigBasic.LogFileName
        ReturnStr = ReturnStr + vbCrLf + "ConfigInfo=" + ApConfigIDMgr.ConfigInfo
        ReturnStr = ReturnStr + vbCrLf + "DebugLevel=" + CStr(ApConfigIDMgr.DebugLevel)
        ReturnStr = ReturnStr + vbCrLf + "LogFileOpened=" + CStr(ApConfigBasic.LogFileOpened)
        ReturnStr = ReturnStr + vbCrLf + "EventDisabled=" + CStr(Me.EventDisabled)
        ReturnStr = ReturnStr + vbCrLf + "TB_UniqueID=" + ApConfigIDMgr.TB_UniqueID
        ReturnStr = ReturnStr + vbCrLf + "FD_IDName=" + ApConfigIDMgr.FD_IDName
        ReturnStr = ReturnStr + vbCrLf + "FD_LastName=" + ApConfigIDMgr.FD_LastID
        ReturnStr = ReturnStr + vbCrLf + "ConfigNodeName=" + ApConfigIDMgr.ConfigNodeName
        ReturnStr = ReturnStr + vbCrLf + "UniqueIDs.XML=" + ApConfigIDMgr.htUniqueIDs().ToXMLString()
        If Not UniqueIDServer Is Nothing Then
            ReturnStr = ReturnStr + vbCrLf + UniqueIDServer.GetConfigReport
        End If
        Return ReturnStr
    End Function
    Public Function GetSupportedUIDs(Optional ByVal sXMLFile As String = "") As UniqueIDs
        ' An empty sXMLFile is passed through unchanged to htUniqueIDs.
        GetSupportedUIDs = ApConfigIDMgr.htUniqueIDs(sXMLFile)
    End Function
    ''' <summary>
    ''' Returns True when the generator already exists. Otherwise it returns the result of
    ''' LoadConfigXML, or False if opening the log fails.
    ''' </summary>
    Public Function InitialApUIDGen() As Boolean
        InitialApUIDGen = True
        If mUniqueIDGen Is Nothing Then
            ' The generator is assigned before the configuration loads, so later calls skip setup
            ' entirely even when loading returned False.
            mUniqueIDGen = New ApUIDGen
            InitialApUIDGen = ApConfigIDMgr.LoadConfigXML(ApConfigBasic.getAppPath + "ApUniqueIDConfig.xml")
            ' Defaults are added both when no table was loaded and when it loaded empty.
            If ApConfigIDMgr.htUniqueIDs() Is Nothing Then
                ApConfigIDMgr.AddDefaultUniqueIDs()
            ElseIf ApConfigIDMgr.htUniqueIDs().Count = 0 Then
                ApConfigIDMgr.AddDefaultUniqueIDs()
            End If
            ' Each non-empty configured name overrides the generator's own value; empty entries
            ' keep the generator's settings.
            If ApConfigIDMgr.TB_UniqueID <> "" Then
                mUniqueIDGen.TB_UniqueID = ApConfigIDMgr.TB_UniqueID
            End If
            If ApConfigIDMgr.FD_IDName <> "" Then
                mUniqueIDGen.FD_IDName = ApConfigIDMgr.FD_IDName
            End If
            If ApConfigIDMgr.FD_LastID <> "" Then
                mUniqueIDGen.FD_LastID = ApConfigIDMgr.FD_LastID
            End If
            If ApConfigIDMgr.DBConnString <> "" Then
                ' DBFactory is copied only together with a non-empty connection string, which is
                ' the pair OnCreateFeature checks before taking the database route.
                mUniqueIDGen.DBConnString = ApConfigIDMgr.DBConnString
                mUniqueIDGen.DBFactory = ApConfigIDMgr.DBFactory
            End If

            If ApConfigBasic.LogFileName <> "" Then
                Try
                    Dim iPlace As Integer
                    Dim sUID As String = ApConfigBasic.GetFilePath(ApConfigBasic.LogFileName)
                    iPlace = InStr(sUID, "LogFiles")
                    ' The log folder is cut just before "LogFiles". For example,
                    ' "C:\App\LogFiles\x" has "LogFiles" at position 8, so Left keeps the first 7
                    ' characters, "C:\App\".
                    If iPlace > 0 Then sUID = Left(sUID, iPlace - 1)
                    mUniqueIDGen.OpenLogFile("UID", sUID)
                Catch ex As Exception
                    ApConfigBasic.write2Log(Me.GetType.ToString + "-425:" + ex.Message)
                    ' A log-opening failure is logged through ApConfigBasic and reported as False,
                    ' but the generator stays in place.
                    InitialApUIDGen = False
                End Try
            End If
        End If
    End Function
#End Region

End Class
