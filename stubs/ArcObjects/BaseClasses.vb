' Stand-in for the host's ESRI.ArcGIS.ADF.BaseClasses: the base command, tool and menu classes that
' the plug-in's commands inherit, with the protected fields they set.
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.ADF.BaseClasses

    Public MustInherit Class BaseCommand
        Implements ICommand

        Protected m_bitmap As System.Drawing.Bitmap
        Protected m_caption As String
        Protected m_category As String
        Protected m_checked As Boolean
        Protected m_enabled As Boolean = True
        Protected m_helpFile As String
        Protected m_helpID As Integer
        Protected m_message As String
        Protected m_name As String
        Protected m_toolTip As String

        ''' <summary>
        ''' Always 0 here, whatever m_bitmap holds, while the ArcObjects base class returns a bitmap
        ''' handle made from m_bitmap, so commands built on this stub show no image.
        ''' </summary>
        Public Overridable ReadOnly Property Bitmap() As Integer Implements ICommand.Bitmap
            Get
                Return 0
            End Get
        End Property

        Public Overridable ReadOnly Property Caption() As String Implements ICommand.Caption
            Get
                Return m_caption
            End Get
        End Property

        Public Overridable ReadOnly Property Category() As String Implements ICommand.Category
            Get
                Return m_category
            End Get
        End Property

        Public Overridable ReadOnly Property Checked() As Boolean Implements ICommand.Checked
            Get
                Return m_checked
            End Get
        End Property

        Public Overridable ReadOnly Property Enabled() As Boolean Implements ICommand.Enabled
            Get
                Return m_enabled
            End Get
        End Property

        Public Overridable ReadOnly Property HelpContextID() As Integer Implements ICommand.HelpContextID
            Get
                Return m_helpID
            End Get
        End Property

        Public Overridable ReadOnly Property HelpFile() As String Implements ICommand.HelpFile
            Get
                Return m_helpFile
            End Get
        End Property

        Public Overridable ReadOnly Property Message() As String Implements ICommand.Message
            Get
                Return m_message
            End Get
        End Property

        Public Overridable ReadOnly Property Name() As String Implements ICommand.Name
            Get
                Return m_name
            End Get
        End Property

        Public Overridable ReadOnly Property Tooltip() As String Implements ICommand.Tooltip
            Get
                Return m_toolTip
            End Get
        End Property

        Public MustOverride Sub OnClick() Implements ICommand.OnClick
        Public MustOverride Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
    End Class

    Public MustInherit Class BaseTool
        Inherits BaseCommand
        Implements ITool

        Protected m_cursor As System.Windows.Forms.Cursor
        Protected m_deactivate As Boolean = True

        ''' <summary>
        ''' Always 0 here, whatever m_cursor holds, while the ArcObjects base tool returns the
        ''' handle of m_cursor.
        ''' </summary>
        Public Overridable ReadOnly Property Cursor() As Integer Implements ITool.Cursor
            Get
                Return 0
            End Get
        End Property

        Public Overridable Function Deactivate() As Boolean Implements ITool.Deactivate
            Return m_deactivate
        End Function

        Public Overridable Function OnContextMenu(ByVal x As Integer, ByVal y As Integer) As Boolean Implements ITool.OnContextMenu
            Return False
        End Function

        Public Overridable Sub OnDblClick() Implements ITool.OnDblClick
        End Sub

        Public Overridable Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer) Implements ITool.OnKeyDown
        End Sub

        Public Overridable Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer) Implements ITool.OnKeyUp
        End Sub

        Public Overridable Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseDown
        End Sub

        Public Overridable Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseMove
        End Sub

        Public Overridable Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseUp
        End Sub

        Public Overridable Sub Refresh(ByVal hdc As Integer) Implements ITool.Refresh
        End Sub
    End Class

    ''' <summary>A menu whose items are added by ID in the constructor.</summary>
    Public MustInherit Class BaseMenu
        Implements IMenuDef

        Private ReadOnly m_items As New List(Of String)
        Private ReadOnly m_groups As New List(Of Boolean)
        Private m_beginGroup As Boolean

        Protected Sub AddItem(ByVal id As String)
            m_items.Add(id)
            m_groups.Add(m_beginGroup)
            m_beginGroup = False
        End Sub

        Protected Sub BeginGroup()
            m_beginGroup = True
        End Sub

        Public MustOverride ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Public MustOverride ReadOnly Property Name() As String Implements IMenuDef.Name

        Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
            Get
                Return m_items.Count
            End Get
        End Property

        Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IMenuDef.GetItemInfo
            itemDef.ID = m_items(pos)
            itemDef.Group = m_groups(pos)
        End Sub
    End Class

End Namespace
