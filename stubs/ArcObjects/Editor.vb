' Stand-in for the host's ESRI.ArcGIS.Editor: the editor's contract and its events. The editor
' object itself is made by the host program (stubs/DesktopHost).
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Editor

    Public Enum esriEditState
        esriStateNotEditing = 0
        esriStateEditing = 1
        esriStateEditingUnfocused = 2
    End Enum

    Public Interface IEditor
        ReadOnly Property EditState() As esriEditState
        ReadOnly Property EditWorkspace() As IWorkspace
        ReadOnly Property HasEdits() As Boolean
        Sub StartEditing(ByVal workspace As IWorkspace)
        Sub StopEditing(ByVal saveChanges As Boolean)
        Sub StartOperation()
        Sub StopOperation(ByVal menuText As String)
        Sub AbortOperation()
        Function FindExtension(ByVal extensionID As UID) As ESRI.ArcGIS.Framework.IExtension
    End Interface

    Public Delegate Sub IEditEvents_OnCreateFeatureEventHandler(ByVal obj As IObject)

    Public Interface IEditEvents_Event
        Event OnCreateFeature As IEditEvents_OnCreateFeatureEventHandler
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Editor

    ''' <summary>
    ''' The editor: one edit session on one workspace at a time. Stopping with save writes the
    ''' workspace, without save puts it back as it was. A feature stored for the first time during the
    ''' session raises OnCreateFeature. Editor extensions are started with the editor as their data.
    ''' </summary>
    <System.Runtime.InteropServices.ProgId("esriEditor.Editor")>
    Public Class Editor
        Implements IEditor, IEditEvents_Event, ESRI.ArcGIS.Framework.IExtension

        Private m_workspace As Workspace
        Private m_hasEdits As Boolean
        Private ReadOnly m_extensions As New List(Of ESRI.ArcGIS.Framework.IExtension)

        Public Event OnCreateFeature As IEditEvents_OnCreateFeatureEventHandler Implements IEditEvents_Event.OnCreateFeature

        ''' <summary>Starts an editor extension with this editor.</summary>
        Public Sub AddExtension(ByVal extension As ESRI.ArcGIS.Framework.IExtension)
            Dim data As Object = Me
            extension.Startup(data)
            m_extensions.Add(extension)
        End Sub

        Public ReadOnly Property EditState() As esriEditState Implements IEditor.EditState
            Get
                ' Only NotEditing or Editing comes back here, never esriStateEditingUnfocused,
                ' which ArcMap gives while editing a map that lacks the focus.
                Return If(m_workspace Is Nothing, esriEditState.esriStateNotEditing, esriEditState.esriStateEditing)
            End Get
        End Property

        Public ReadOnly Property EditWorkspace() As IWorkspace Implements IEditor.EditWorkspace
            Get
                Return m_workspace
            End Get
        End Property

        Public ReadOnly Property HasEdits() As Boolean Implements IEditor.HasEdits
            Get
                Return m_hasEdits
            End Get
        End Property

        Public Sub StartEditing(ByVal workspace As IWorkspace) Implements IEditor.StartEditing
            If m_workspace IsNot Nothing Then Throw New InvalidOperationException("An edit session is already open.")
            m_workspace = CType(workspace, Workspace)
            m_hasEdits = False
            AddHandler m_workspace.RowCreated, AddressOf RowCreated
            m_workspace.BeginEdit()
        End Sub

        Public Sub StopEditing(ByVal saveChanges As Boolean) Implements IEditor.StopEditing
            If m_workspace Is Nothing Then Return
            RemoveHandler m_workspace.RowCreated, AddressOf RowCreated
            m_workspace.EndEdit(saveChanges)
            m_workspace = Nothing
        End Sub

        Private Sub RowCreated(ByVal row As Row)
            m_hasEdits = True
            If TypeOf row Is IFeature Then RaiseEvent OnCreateFeature(row)
        End Sub

        ''' <summary>
        ''' Operations are not tracked and there is no undo stack. StopOperation only marks
        ''' HasEdits, and AbortOperation keeps every change made since StartOperation. In
        ''' ArcObjects, aborting rolls those changes back.
        ''' </summary>
        Public Sub StartOperation() Implements IEditor.StartOperation
        End Sub

        Public Sub StopOperation(ByVal menuText As String) Implements IEditor.StopOperation
            m_hasEdits = True
        End Sub

        Public Sub AbortOperation() Implements IEditor.AbortOperation
        End Sub

        ''' <summary>
        ''' The UID's value is matched against each extension's type name, Name or ProgId, ignoring
        ''' case. A value given as a GUID finds nothing unless it equals one of these, whereas
        ''' ArcObjects resolves a CLSID as well as a ProgID.
        ''' </summary>
        Public Function FindExtension(ByVal extensionID As UID) As ESRI.ArcGIS.Framework.IExtension Implements IEditor.FindExtension
            Dim wanted = CStr(extensionID.Value)
            Return m_extensions.FirstOrDefault(Function(e) e.GetType().FullName.Equals(wanted, StringComparison.OrdinalIgnoreCase) OrElse e.Name.Equals(wanted, StringComparison.OrdinalIgnoreCase) OrElse
                CType(Attribute.GetCustomAttribute(e.GetType(), GetType(System.Runtime.InteropServices.ProgIdAttribute)), System.Runtime.InteropServices.ProgIdAttribute)?.Value.Equals(wanted, StringComparison.OrdinalIgnoreCase) = True)
        End Function

        Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Framework.IExtension.Name
            Get
                Return "Editor"
            End Get
        End Property

        Public Sub Startup(ByRef initializationData As Object) Implements ESRI.ArcGIS.Framework.IExtension.Startup
        End Sub

        Public Sub Shutdown() Implements ESRI.ArcGIS.Framework.IExtension.Shutdown
            For Each e In m_extensions
                e.Shutdown()
            Next
        End Sub
    End Class

End Namespace
