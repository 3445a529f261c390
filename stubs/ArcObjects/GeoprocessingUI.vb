' Stand-in for the host's ESRI.ArcGIS.GeoprocessingUI: the toolbox extension that finds tools by
' name, and the helper that opens a tool's dialog. The toolbox itself is the host program's.
Imports ESRI.ArcGIS.Geoprocessing

Namespace ESRI.ArcGIS.GeoprocessingUI

    Public Interface IArcToolbox
        Function GetToolByNameString(ByVal toolName As String) As IGPTool
    End Interface

    Public Interface IArcToolboxExtension
        ReadOnly Property ArcToolbox() As IArcToolbox
    End Interface

    Public Interface IGPToolCommandHelper
        Sub SetTool(ByVal tool As IGPTool)
        Sub Invoke(ByVal parentHWnd As Integer)
    End Interface

    ''' <summary>Opens a plain dialog for the tool, titled with its name.</summary>
    Public Class GPToolCommandHelper
        Implements IGPToolCommandHelper

        Private m_tool As IGPTool

        Public Sub SetTool(ByVal tool As IGPTool) Implements IGPToolCommandHelper.SetTool
            m_tool = tool
        End Sub

        Public Sub Invoke(ByVal parentHWnd As Integer) Implements IGPToolCommandHelper.Invoke
            Using dialog As New Form
                dialog.Text = m_tool.Name
                dialog.StartPosition = FormStartPosition.CenterScreen
                dialog.AutoSize = True
                dialog.AutoSizeMode = AutoSizeMode.GrowAndShrink
                dialog.Padding = New Padding(12)
                Dim label As New Label With {.Text = m_tool.DisplayName, .AutoSize = True, .Location = New Drawing.Point(12, 12)}
                Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Drawing.Point(12, 48)}
                Dim cancelButton As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Drawing.Point(96, 48)}
                dialog.Controls.AddRange(New Control() {label, okButton, cancelButton})
                dialog.AcceptButton = okButton
                dialog.CancelButton = cancelButton
                dialog.ShowDialog()
            End Using
        End Sub
    End Class

    Public Class GPToolCommandHelperClass
        Inherits GPToolCommandHelper
    End Class

End Namespace
