Imports System.Windows.Forms
Imports System.ComponentModel

Partial Public Class TitleDataBindingList
    ''' <summary>
    ''' I am sorry that I can't find a new way to update listcontrol selection article when its databinding list member change.
    ''' So, I must create a updater to get the work done.
    ''' When there is a ListControl bind in my TitleDataCollectionBase.
    ''' The updater will keep track on the selection change so the ListControl selection can be keeped without me control it.
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Class TitleDataItemUpdater(Of ListItemType As ITitleDataItem)

        ''' <summary>
        ''' WithEvents hooks the control's events for as long as this updater holds the control.
        ''' </summary>
        Private WithEvents m_oList As ListControl
        Public ReadOnly Property List As ListControl
            Get
                Return m_oList
            End Get
        End Property

        Private m_oLastSelectItem As ListItemType
        Private m_iLastSelectIndex As Integer
        Public ReadOnly Property LastSelectIndex As Integer
            Get
                Return m_iLastSelectIndex
            End Get
        End Property
        Public ReadOnly Property LastSelectItem As ListItemType
            Get
                Return m_oLastSelectItem
            End Get
        End Property

        ''' <summary>
        ''' Creates the updater for the ListControl
        ''' </summary>
        ''' <param name="oList"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal oList As ListControl)
            Me.m_oList = oList
            With oList
                ' SelectedValue must be Nothing or a ListItemType here, or the CType throws
                ' and the updater is never created.
                m_oLastSelectItem = CType(.SelectedValue, ListItemType)
                m_iLastSelectIndex = .SelectedIndex
            End With
        End Sub

        ''' <summary>
        ''' Lets go of the control; WithEvents then unhooks its handlers.
        ''' </summary>
        Public Sub Release()
            Me.m_oList = Nothing
        End Sub

        Private m_bIsIndexUpdating As Boolean = False
        Private m_bIsTextUpdating As Boolean = False

        ''' <summary>
        ''' This runs on SelectedValueChanged; both flags are checked so that a text update and
        ''' an index update never run inside each other.
        ''' </summary>
        Private Sub m_oList_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_oList.SelectedValueChanged
            ' Prevent index updating recursion.
            If m_bIsIndexUpdating OrElse m_bIsTextUpdating Then Exit Sub
            ' Index change updating start.
            m_bIsIndexUpdating = True
            ' Exceptions are swallowed so the flag below is always reset and later events are
            ' not ignored for good.
            Try
                SelectedIndexChangedHandler(TryCast(sender, ListControl))
            Catch ex As Exception
            End Try
            ' Index change updating end.
            m_bIsIndexUpdating = False
        End Sub

        Private Sub SelectedIndexChangedHandler(ByVal oList As ListControl)
            If (oList Is Nothing) OrElse Not Object.Equals(oList, m_oList) Then Exit Sub

            Dim iIndex As Integer = oList.SelectedIndex
            Dim oData As Object
            With oList
                iIndex = .SelectedIndex
                oData = .SelectedValue
            End With
            ' Only real list items are remembered, so a stray value never replaces the last
            ' known item.
            If (oData IsNot Nothing) AndAlso (TypeOf oData Is ListItemType) Then
                Try
                    m_oLastSelectItem = CType(oData, ListItemType)
                Catch ex As Exception
                End Try
            End If
            ' A selected index of -1 means the selection was lost, e.g. the selected item was
            ' removed; the old index is then restored.
            If -1 <> iIndex Then
                ' 雖然選中了，但是清單可能有更新發生。
                m_iLastSelectIndex = iIndex
            Else
                ' Last selection was changed.
                iIndex = m_iLastSelectIndex
                If -1 <> iIndex Then
                    Dim iCount As Integer = ListControl_GetCount(oList)
                    ' The old index is clamped to the last row: last index 4 with 3 rows left
                    ' selects row 2; with 0 rows it sets -1.
                    If iCount <= iIndex Then
                        iIndex = iCount - 1
                    End If
                    ' Setting SelectedIndex fires SelectedValueChanged again, and the flag set
                    ' by the caller makes that call exit at once.
                    oList.SelectedIndex = iIndex
                End If
            End If
        End Sub

        Private Sub m_oList_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_oList.TextChanged
            ' Prevent index updating recursion.
            If m_bIsTextUpdating OrElse m_bIsIndexUpdating Then Exit Sub
            ' Index change updating start.
            m_bIsTextUpdating = True
            Try
                TitleChangedToUpdateItem(TryCast(sender, ListControl))
            Catch ex As Exception
            End Try
            ' Index change updating end.
            m_bIsTextUpdating = False
        End Sub

        Private Sub TitleChangedToUpdateItem(ByVal oList As ListControl)
            ' A typed-in text in an editable ComboBox leaves SelectedValue as Nothing, so the
            ' last selected item is renamed instead.
            Dim oItem As ListItemType = CType(oList.SelectedValue, ListItemType)
            If oItem Is Nothing Then
                ' This is a editable ComboBox (DropDownType=ComboBox or DropDownType=DropDown )
                ' and if user change it text by typing, DataBindings will not update the SelectedItem.
                ' Manually update the item is required here.
                oItem = m_oLastSelectItem
                If oItem IsNot Nothing Then
                    ' The new Title raises PropertyChanged, which can change the control text
                    ' again; the text flag blocks that re-entry.
                    oItem.Title = oList.Text
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' ListControl updater list
    ''' </summary>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Class TitleDataItemUpdaterList(Of ListItemType As ITitleDataItem)
        Inherits List(Of TitleDataItemUpdater(Of ListItemType))

        ''' <summary>
        ''' Controls are matched with Object.Equals, which is reference identity for controls;
        ''' -1 means the control is not tracked.
        ''' </summary>
        Public Overridable Overloads Function IndexOf(ByVal oList As ListControl) As Integer
            Dim iIndex As Integer = -1
            For Index As Integer = 0 To Me.Count - 1
                Dim oUpdater As TitleDataItemUpdater(Of ListItemType) = Me.Item(Index)
                If Object.Equals(oList, oUpdater.List) Then
                    iIndex = Index
                    Exit For
                End If
            Next
            Return iIndex
        End Function
        Public Overridable Overloads Function Contains(ByVal oList As ListControl) As Boolean
            Dim iIndex As Integer = Me.IndexOf(oList)
            Return (Not (iIndex = -1))
        End Function
        Public Overridable Overloads Sub Add(ByVal oList As ListControl)
            ' Duplicates are not checked here; BindListControl calls Contains first.
            Dim oUpdater As New TitleDataItemUpdater(Of ListItemType)(oList)
            MyBase.Add(oUpdater)
        End Sub
        ''' <summary>
        ''' Removing a control that is not tracked does nothing.
        ''' </summary>
        Public Overridable Overloads Sub Remove(ByVal oList As ListControl)
            Dim iIndex As Integer = Me.IndexOf(oList)
            If iIndex <> -1 Then
                Me.Item(iIndex).Release()
                Me.RemoveAt(iIndex)
            End If
        End Sub
    End Class

End Class
