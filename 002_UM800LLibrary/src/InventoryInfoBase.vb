''' <summary>
''' Inventory information raised through UM800L.OnInventoryInfo.
''' </summary>
<DebuggerNonUserCode()> _
Public MustInherit Class InventoryInfoBase
    Inherits EventArgs
End Class

''' <summary>
''' The 'C' frame: count type (0 none, 1 single), tag count and total tags.
''' </summary>
<DebuggerNonUserCode()> _
<DebuggerDisplay("Type: {CountType}, Count: {Count}, Total: {TotalTags}")> _
Public Class InventoryTagCountInfo
    Inherits InventoryInfoBase

    Public ReadOnly CountType As Byte
    Public ReadOnly Count As Integer
    Public ReadOnly TotalTags As Integer

    Public Sub New(ByVal bCountType As Byte, ByVal iCount As Integer, ByVal iTotalTags As Integer)
        Me.CountType = bCountType
        Me.Count = iCount
        Me.TotalTags = iTotalTags
    End Sub

End Class
