' Stand-in for the host's ESRI.ArcGIS.GeoprocessingUI: the toolbox extension that finds tools by
' name, and the helper that opens a tool's dialog. The toolbox itself is the host program's.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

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

    ''' <summary>
    ''' Opens a plain dialog for the tool, titled with its name: a row per parameter that is not
    ''' derived (a list of choices where its domain or kind gives some, else a text box), the tool's
    ''' validation after each change, and on OK the tool's run with its messages shown at the end.
    ''' Validation errors keep the dialog open and are shown.
    ''' </summary>
    Public Class GPToolCommandHelper
        Implements IGPToolCommandHelper

        Private m_tool As IGPTool

        Public Sub SetTool(ByVal tool As IGPTool) Implements IGPToolCommandHelper.SetTool
            m_tool = tool
        End Sub

        Public Sub Invoke(ByVal parentHWnd As Integer) Implements IGPToolCommandHelper.Invoke
            Dim parameters = m_tool.ParameterInfo
            Using dialog As New ToolDialog(m_tool, parameters)
                If dialog.ShowDialog() <> DialogResult.OK Then Return
            End Using
            Dim messages As New ESRI.ArcGIS.Geodatabase.GPMessages()
            Try
                m_tool.Execute(parameters, New ESRI.ArcGIS.Display.StepProgressor(), Nothing, messages)
            Catch ex As Exception
                messages.AddError(-1, ex.Message)
            End Try
            Dim lines As New List(Of String)
            For i As Integer = 0 To messages.Count - 1
                If messages.GetMessage(i).Description <> "" Then lines.Add(messages.GetMessage(i).Description)
            Next
            MessageBox.Show(String.Join(Environment.NewLine, lines), m_tool.DisplayName)
        End Sub
    End Class

    Friend Class ToolDialog
        Inherits Form

        Private ReadOnly m_tool As IGPTool
        Private ReadOnly m_parameters As IArray
        Private ReadOnly m_boxes As New Dictionary(Of IGPParameter, ComboBox)
        Private m_refreshing As Boolean

        Public Sub New(ByVal tool As IGPTool, ByVal parameters As IArray)
            m_tool = tool
            m_parameters = parameters
            Text = tool.Name
            StartPosition = FormStartPosition.CenterScreen
            AutoSize = True
            AutoSizeMode = AutoSizeMode.GrowAndShrink
            Padding = New Padding(12)
            Dim grid As New TableLayoutPanel() With {.ColumnCount = 2, .AutoSize = True, .Dock = DockStyle.Fill}
            Dim title As New Label() With {.Text = tool.DisplayName, .AutoSize = True}
            grid.Controls.Add(title)
            grid.SetColumnSpan(title, 2)
            For i As Integer = 0 To parameters.Count - 1
                Dim p = CType(parameters.Element(i), IGPParameter)
                If p.ParameterType = esriGPParameterType.esriGPParameterTypeDerived Then Continue For
                grid.Controls.Add(New Label() With {.Text = p.DisplayName & If(p.ParameterType = esriGPParameterType.esriGPParameterTypeOptional, " (optional)", ""), .AutoSize = True, .Anchor = AnchorStyles.Left})
                Dim box As New ComboBox() With {.Name = p.Name, .Width = 320}
                box.Items.AddRange(Choices(p).ToArray())
                grid.Controls.Add(box)
                m_boxes(p) = box
                AddHandler box.TextChanged, Sub() Changed(p, box.Text)
            Next
            Dim ok As New Button() With {.Text = "OK"}
            Dim cancel As New Button() With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            AddHandler ok.Click, AddressOf Accept
            grid.Controls.Add(ok)
            grid.Controls.Add(cancel)
            Controls.Add(grid)
            AcceptButton = ok
            CancelButton = cancel
            ShowValues(Nothing)
        End Sub

        ''' <summary>The names of a coded domain, or the map layers of a layer or table parameter.</summary>
        Private Shared Function Choices(ByVal p As IGPParameter) As List(Of String)
            Dim result As New List(Of String)
            Dim coded = TryCast(p.Domain, IGPCodedValueDomain)
            If coded IsNot Nothing Then
                For i As Integer = 0 To coded.CodeCount - 1
                    result.Add(coded.Name(i))
                Next
            ElseIf TypeOf p.DataType Is GPFeatureLayerType OrElse TypeOf p.DataType Is GPRasterLayerType OrElse TypeOf p.DataType Is GPTableViewType Then
                Dim app = ESRI.ArcGIS.Framework.AppRef.Current
                Dim map = If(app Is Nothing, Nothing, CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap)
                For i As Integer = 0 To If(map Is Nothing, 0, map.LayerCount) - 1
                    result.Add(map.Layer(i).Name)
                Next
            End If
            Return result
        End Function

        ''' <summary>Shows each value, but for the parameter being typed in.</summary>
        Private Sub ShowValues(ByVal typing As IGPParameter)
            m_refreshing = True
            For Each entry In m_boxes
                If entry.Key IsNot typing Then entry.Value.Text = If(entry.Key.Value Is Nothing, "", entry.Key.Value.GetAsText())
            Next
            m_refreshing = False
        End Sub

        ''' <summary>Takes the text as the parameter's value and lets the tool update the others.</summary>
        Private Sub Changed(ByVal p As IGPParameter, ByVal text As String)
            If m_refreshing Then Return
            CType(p, IGPParameterEdit).Value = p.DataType.CreateValue(text)
            m_tool.Validate(m_parameters, True, Nothing)
            ShowValues(p)
        End Sub

        Private Sub Accept(ByVal sender As Object, ByVal e As EventArgs)
            Dim messages = m_tool.Validate(m_parameters, False, Nothing)
            Dim errors As New List(Of String)
            For i As Integer = 0 To If(messages Is Nothing, 0, messages.Count) - 1
                If messages.GetMessage(i).IsError Then errors.Add(messages.GetMessage(i).Description)
            Next
            If errors.Count > 0 Then
                MessageBox.Show(String.Join(Environment.NewLine, errors), m_tool.DisplayName)
            Else
                DialogResult = DialogResult.OK
            End If
        End Sub
    End Class

    Public Class GPToolCommandHelperClass
        Inherits GPToolCommandHelper
    End Class

End Namespace
