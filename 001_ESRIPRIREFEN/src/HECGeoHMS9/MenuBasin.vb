Namespace HECGeoHMS9

''' <summary>
''' Menu of the basin processing commands that no other menu lists.
''' </summary>
Public Class MenuBasinProcessing
    Inherits StageMenu

    Public Sub New()
        MyBase.New("Basin Processing", {"DataMgtBasinProcessing", "BasinMerge", "BasinSplit", "SubbasinDivideByMaxArea",
            "RiverMerge", "RiverProfile", "ImportBatchPoints", "BatchPointsDelineate", "IdentifyOutlets", "AssignIDs"}, {0, 1, 5, 6, 9})
    End Sub
End Class

''' <summary>
''' Menu of the basin characteristics commands that no other menu lists.
''' </summary>
Public Class MenuBasinCharacteristics
    Inherits StageMenu

    Public Sub New()
        MyBase.New("Basin Characteristics", {"DataMgtBasinCharact", "RiverLength", "BasinSlope", "LongestFlowPath",
            "BasinCentroid", "CentroidElevationUpdate", "CentroidalFlowPath"}, {0, 1})
    End Sub
End Class

''' <summary>
''' A menu of one stage's commands, given by class name; a group starts at each position listed.
''' </summary>
Public MustInherit Class StageMenu
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

    Private ReadOnly m_caption As String
    Private ReadOnly m_items As String()
    Private ReadOnly m_groupStarts As Integer()

    Protected Sub New(ByVal caption As String, ByVal items As String(), ByVal groupStarts As Integer())
        m_caption = caption
        m_items = items
        m_groupStarts = groupStarts
    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return m_caption
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        itemDef.ID = "ESRI.PRIREFEN.HECGeoHMS9." & m_items(pos)
        itemDef.Group = Array.IndexOf(m_groupStarts, pos) >= 0
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return m_items.Length
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return m_caption
        End Get
    End Property
End Class

End Namespace
