' Stand-in for the outside framework ApFramework9: ApConfig, the shared state that a plug-in's
' configuration class inherits (the work manager, the editor, the configuration node and help file,
' the application folder) and the helpers that run on it.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ApGisUtility

Namespace ApFramework9

    Public Class ApConfig
        Inherits ApConfigBasic

        Public Const K_ApFramework9PROGID As String = "ApFramework9.ApProgWorkMgr"
        Public Const K_TagName As String = "TagName"
        ''' <summary>The folder of layer files below the application folder, and their extension.</summary>
        Public Const lyrFilePathWBS As String = "lyrfiles\"
        Public Const lyrFileExt As String = ".lyr"

        Protected Shared m_App As IApplication
        Protected Shared m_xmlLoaded As Boolean
        Protected Shared m_ApProgMgr As ApProgWorkMgr
        Protected Shared m_AppPath As String = ""
        Protected Shared m_ConfigNodeName As String = ""
        Protected Shared m_HelpFileName As String = ""
        Protected Shared m_editor As IEditor

        ''' <summary>The name of the HMS element chosen in the element list.</summary>
        Public Shared element As String = ""

        Public Sub New(ByVal app As IApplication)
            If app IsNot Nothing Then m_App = app
        End Sub

        Public Sub New(ByVal app As IApplication, ByVal xmlFile As String, ByVal bCreateLog As Boolean, ByVal logFileHd As String, Optional ByVal extra As String = "")
            Me.New(app)
            If bCreateLog AndAlso Not LogFileOpened Then openLogFile(logFileHd, getAppPath() & "LogFiles")
        End Sub

        Public Shared ReadOnly Property apProgMgr() As ApProgWorkMgr
            Get
                Return m_ApProgMgr
            End Get
        End Property

        Public Shared ReadOnly Property Editor() As IEditor
            Get
                Return m_editor
            End Get
        End Property

        Public Shared ReadOnly Property pApp() As IApplication
            Get
                Return m_App
            End Get
        End Property

        Public Shared ReadOnly Property pMap() As IMap
            Get
                Return If(m_ApProgMgr Is Nothing, Nothing, m_ApProgMgr.pMap)
            End Get
        End Property

        Public Shared ReadOnly Property apUtilsGen() As ApUtilsGen
            Get
                Return If(m_ApProgMgr Is Nothing, New ApUtilsGen(), m_ApProgMgr.pUtils)
            End Get
        End Property

        Public Shared ReadOnly Property appPath() As String
            Get
                Return If(m_AppPath = "", getAppPath(), m_AppPath)
            End Get
        End Property

        Public Shared ReadOnly Property helpFileName() As String
            Get
                Return m_HelpFileName
            End Get
        End Property

        ''' <summary>
        ''' The configuration node name. With a file name, that configuration is loaded first when
        ''' none is yet.
        ''' </summary>
        Public Shared Property configNodeName(Optional ByVal configFile As String = "") As String
            Get
                If m_ConfigNodeName = "" AndAlso configFile <> "" AndAlso m_ApProgMgr IsNot Nothing Then
                    m_ConfigNodeName = m_ApProgMgr.LoadXml(appPath & configFile)
                End If
                Return m_ConfigNodeName
            End Get
            Set(ByVal value As String)
                m_ConfigNodeName = value
            End Set
        End Property

        ''' <summary>The debug flags of the work manager.</summary>
        Public Shared Function ProgDebug(Optional ByVal configNode As String = "") As Integer
            Return If(m_ApProgMgr Is Nothing, 0, m_ApProgMgr.iProgDebug)
        End Function

        ''' <summary>Redraws the focus map.</summary>
        Public Shared Sub refreshMap(Optional ByVal bRefresh As Boolean = True, Optional ByVal bContents As Boolean = True)
            If bRefresh AndAlso pMap IsNot Nothing Then CType(pMap, IActiveView).Refresh()
        End Sub

        ''' <summary>Opens an edit session on the workspace unless one is open, and starts an operation.</summary>
        Public Shared Sub startEditor(ByVal workspace As IWorkspace, ByVal objectClass As Object)
            If m_editor Is Nothing Then Return
            If m_editor.EditState = esriEditState.esriStateNotEditing Then m_editor.StartEditing(workspace)
            m_editor.StartOperation()
        End Sub

        ''' <summary>Ends the operation and the edit session, saving or discarding the edits.</summary>
        Public Shared Sub stopEditor(ByVal workspace As IWorkspace, ByVal bSave As Boolean, ByRef sMsg As String)
            If m_editor Is Nothing OrElse m_editor.EditState = esriEditState.esriStateNotEditing Then Return
            m_editor.StopOperation(sMsg)
            m_editor.StopEditing(bSave)
        End Sub

        ''' <summary>Tries a few times to stop editing; True when the session is closed.</summary>
        Public Shared Function tryToStopEditor(ByVal workspace As IWorkspace, ByVal bSave As Boolean, ByRef sMsg As String, Optional ByVal nTries As Integer = 1, Optional ByVal nWait As Integer = 0) As Boolean
            For i As Integer = 1 To Math.Max(1, nTries)
                Try
                    stopEditor(workspace, bSave, sMsg)
                    Return True
                Catch ex As Exception When i < nTries
                    Threading.Thread.Sleep(nWait)
                End Try
            Next
            Return False
        End Function

        ''' <summary>
        ''' Asks the user, through the work manager, for the map layers of a request. Cancel raises an
        ''' error whose message is "20000"; any other failure raises its description.
        ''' </summary>
        Public Shared Function findLayers(ByVal layers As ApLayers, ByVal caption As String, ByVal helpTopic As String, ByVal nFlag As Integer, ByVal helpFile As String,
                                          ByVal debug As Integer, Optional ByVal mapName As String = "", Optional ByVal configNode As String = "") As ApLayers
            Dim request As New dCollection()
            request.Add(caption, m_ApProgMgr.GetResString(101))
            request.Add(helpFile, m_ApProgMgr.GetResString(136))
            request.Add(helpTopic, m_ApProgMgr.GetResString(102))
            request.Add(debug, m_ApProgMgr.GetResString(105))
            request.Add(If(mapName = "", m_ApProgMgr.pMap.Name, mapName), m_ApProgMgr.GetResString(103))
            request.Add(configNode, m_ApProgMgr.GetResString(132))
            Dim answer = m_ApProgMgr.GetApLayersByCollection(layers, request)
            Dim found = CType(answer.GetValue(0), ApLayers)
            If found Is Nothing Then
                Dim failure = CType(answer.GetValue(1), ApError)
                Throw New Exception(If(failure.Number = 20000, "20000", failure.Description))
            End If
            Return found
        End Function

        ''' <summary>
        ''' Fills a combo box with the values of a field (each once when bUnique), optionally after an
        ''' empty entry, records value → object ID, and selects the text given.
        ''' </summary>
        Public Shared Sub populateCombo(ByVal cbo As ComboBox, ByVal table As Object, ByVal fieldName As String, ByVal filter As IQueryFilter,
                                        ByVal selectText As String, ByVal bAddEmpty As Boolean, ByVal bUnique As Boolean, ByVal htValue2OID As Hashtable)
            cbo.Items.Clear()
            If bAddEmpty Then cbo.Items.Add("")
            Dim rows = CType(table, ITable).Search(filter, False)
            Dim index = CType(table, ITable).FindField(fieldName)
            Dim row = rows.NextRow()
            Do While row IsNot Nothing
                Dim text = If(IsDBNull(row.Value(index)) OrElse row.Value(index) Is Nothing, "", CStr(row.Value(index)))
                If Not (bUnique AndAlso cbo.Items.Contains(text)) Then
                    cbo.Items.Add(text)
                    If htValue2OID IsNot Nothing Then htValue2OID(text) = row.OID
                End If
                row = rows.NextRow()
            Loop
            If selectText <> "" Then cbo.SelectedItem = selectText
        End Sub

        ''' <summary>True when every requested layer has a map layer or table; msg lists the others. False while no layers were requested yet.</summary>
        Public Shared Function allLayersOk(ByVal layers As ApLayers, ByRef msg As String) As Boolean
            msg = ""
            If layers Is Nothing Then Return False
            For Each l As ApLayer In layers
                If l.pLayer Is Nothing AndAlso l.pTable Is Nothing AndAlso Not l.AllowNull Then msg &= l.TagName & " "
            Next
            msg = msg.Trim()
            Return msg = ""
        End Function

        ''' <summary>Creates the folders of a path up to its last separator.</summary>
        Public Shared Function MakeSureDirectoryPathExists(ByVal path As String) As Boolean
            Dim cut = path.LastIndexOfAny(New Char() {"\"c, "/"c})
            If cut > 0 Then IO.Directory.CreateDirectory(path.Substring(0, cut).Replace("\"c, IO.Path.DirectorySeparatorChar))
            Return True
        End Function

        Public Shared Function XMLNodeToIXMLNode(ByVal node As Xml.XmlNode) As MSXML2.IXMLDOMNode
            Return MSXML2.DOMNode.Wrap(node)
        End Function

        ''' <summary>
        ''' Fills an input request from a tool's value: a layer of the map by name, else the dataset
        ''' at a path. Missing required fields are reported in msg.
        ''' </summary>
        Public Shared Function UpdateInputApLayerWithData(ByVal mgr As ApProgWorkMgr, ByVal configNodeName As String, ByVal mapElementName As String,
                                                          ByVal value As IGPValue, ByVal layer As ApLayer, ByRef msg As String) As Boolean
            If value Is Nothing OrElse value.IsEmpty Then
                If Not layer.AllowNull Then msg = "No value is given for " & layer.TagName & "."
                Return layer.AllowNull
            End If
            Try
                mgr.FillFromValue(layer, value.GetAsText(), False)
                Return True
            Catch ex As ApplicationException
                msg = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Fills an output request from a tool's value (a path): opens or creates the feature class.</summary>
        Public Shared Function UpdateOutputApLayerWithData(ByVal mgr As ApProgWorkMgr, ByVal configNodeName As String, ByVal mapElementName As String,
                                                           ByVal value As IGPValue, ByVal layer As ApLayer, ByRef msg As String) As Boolean
            If value Is Nothing OrElse value.IsEmpty Then
                msg = "No output is given for " & layer.TagName & "."
                Return False
            End If
            Try
                ' A new output takes its shape and fields from the configuration.
                Dim requested As New ApLayers()
                requested.Add(layer, layer.TagName)
                mgr.ApplyConfiguration(requested, configNodeName, mapElementName)
                mgr.FillFromValue(layer, value.GetAsText(), True)
                Return True
            Catch ex As ApplicationException
                msg = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
