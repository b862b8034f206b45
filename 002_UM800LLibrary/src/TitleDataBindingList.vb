Imports System.Windows.Forms

    ''' <summary>
    ''' Help to create the Databinding collection for ComboBox and ListBox
    ''' </summary>
    ''' <remarks></remarks>
<System.Diagnostics.DebuggerNonUserCode()> _
    Public Class TitleDataBindingList

        ''' <summary>
        ''' Help to get the list item count
        ''' </summary>
        ''' <param name="oList"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Shared Function ListControl_GetCount(ByVal oList As ListControl) As Integer
            ' Only ComboBox and ListBox expose Items, so any other ListControl, or Nothing, counts
            ' as 0.
            Dim iCount As Integer = 0
            If (Not (oList Is Nothing)) Then
                If TypeOf oList Is ComboBox Then
                    iCount = CType(oList, ComboBox).Items.Count
                ElseIf TypeOf oList Is ListBox Then
                    iCount = CType(oList, ListBox).Items.Count
                End If
            End If
            Return iCount
        End Function

        ''' <summary>
        ''' I am using BindingList to bind ComboBox and ListBox.
        ''' I implement INotifyPropertyChanged to send bipDirectional data change to ComboBox or ListBox.
        ''' </summary>
        ''' <remarks></remarks>
        Public Interface ITitleDataItem
            Inherits System.ComponentModel.INotifyPropertyChanged
            ''' <summary>
            ''' Title will be show on the combobox or listbox.
            ''' When user change the title of the data item by code, the combobox will change also.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Property Title As String
            ''' <summary>
            ''' Title is used to represent Data item.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Property Data As Object

        End Interface

        ''' <summary>
        ''' Data classes base for bipDirectional Databind data collection to ComboBox or ListBox.
        ''' </summary>
        ''' <typeparam name="ItemDataType"></typeparam>
        ''' <remarks></remarks>
        <Serializable()> _
        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Class TitleDataItemBase(Of ItemDataType)
            Implements ITitleDataItem

#Region "ITitleEntity"

            ''' <summary>
            ''' ObservableCollection need it 
            ''' </summary>
            ''' <remarks></remarks>
            Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

            Private m_szTitle As String
            ''' <summary>
            ''' Title will be show on the combobox or listbox.
            ''' When user change the title of the data item by code, the combobox will change also.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property Title() As String Implements ITitleDataItem.Title
                Get
                    Return m_szTitle
                End Get
                Set(ByVal value As String)
                    ' VB string "=" treats Nothing and "" as equal, so switching between them
                    ' raises no PropertyChanged and bound controls keep their text.
                    If Not m_szTitle = value Then
                        m_szTitle = value
                        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Title"))
                    End If
                End Set
            End Property

            Private m_oData As ItemDataType
            ''' <summary>
            ''' This lets code holding only ITitleDataItem set Data as Object; the CType throws
            ''' InvalidCastException when the value is not ItemDataType.
            ''' </summary>
            Private Property ITitleDataItem_Data() As Object Implements ITitleDataItem.Data
                Get
                    Return m_oData
                End Get
                Set(ByVal value As Object)
                    m_oData = CType(value, ItemDataType)
                End Set
            End Property

            ''' <summary>
            ''' Title is used to represent Data item.
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Property Data() As ItemDataType
                Get
                    Return m_oData
                End Get
                Set(ByVal value As ItemDataType)
                    ' Data raises no PropertyChanged, so bound controls never redraw for a Data
                    ' change; only Title is shown.
                    If Not Object.Equals(m_oData, value) Then
                        m_oData = value
                    End If
                End Set
            End Property

#End Region

            ''' <summary>
            ''' The default item has title "Undefined" and the default value of ItemDataType as
            ''' data.
            ''' </summary>
            Public Sub New()
                Me.New("Undefined", Nothing)
            End Sub

            Public Sub New(ByVal szTitle As String, ByVal oData As ItemDataType)
                ' No handler can be attached yet, so the PropertyChanged raised by the Title
                ' setter here has no listener.
                Me.Data = oData
                Me.Title = szTitle
            End Sub

            ''' <summary>
            ''' Title is used to represent Data item.
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Overrides Function ToString() As String
                ' Returning Title keeps the shown text right even in a control whose DisplayMember
                ' is not set.
                Return Me.Title
            End Function

            ''' <summary>
            ''' Helper method for DataBinding or listing
            ''' </summary>
            ''' <param name="oLisit"></param>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Shared Property CurrentItemData(ByVal oLisit As ListControl) As ItemDataType
                Get
                    ' Nothing is returned when the list is Nothing, when the selection is not this
                    ' item type, or when reading the selection throws.
                    CurrentItemData = Nothing
                    If Not (oLisit Is Nothing) Then
                        Try
                            Dim oTypeItem As TitleDataItemBase(Of ItemDataType) = TryCast(oLisit.SelectedValue, TitleDataItemBase(Of ItemDataType))
                            If Not (oTypeItem Is Nothing) Then
                                CurrentItemData = oTypeItem.Data
                            End If
                        Catch ex As Exception
                            CurrentItemData = Nothing
                        End Try
                    End If
                End Get
                Set(ByVal oNewData As ItemDataType)
                    If oLisit IsNot Nothing Then
                        ' With no matching selected item the new data is dropped without any
                        ' error.
                        Dim oTypeItem As TitleDataItemBase(Of ItemDataType) = TryCast(oLisit.SelectedValue, TitleDataItemBase(Of ItemDataType))
                        If Not (oTypeItem Is Nothing) Then
                            oTypeItem.Data = oNewData
                        End If
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Helper method for DataBinding or listing
            ''' </summary>
            ''' <param name="oList"></param>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Shared Property CurrentItemTitle(ByVal oList As ListControl) As String
                Get
                    CurrentItemTitle = Nothing
                    If Not (oList Is Nothing) Then
                        ' The result is Nothing when no item of this type is selected.
                        Dim oTypeItem As TitleDataItemBase(Of ItemDataType) = TryCast(oList.SelectedValue, TitleDataItemBase(Of ItemDataType))
                        If Not (oTypeItem Is Nothing) Then
                            CurrentItemTitle = oTypeItem.Title
                        End If
                    End If
                End Get
                Set(ByVal szNewTitle As String)
                    If oList IsNot Nothing Then
                        Dim oTypeItem As TitleDataItemBase(Of ItemDataType) = TryCast(oList.SelectedValue, TitleDataItemBase(Of ItemDataType))
                        If Not (oTypeItem Is Nothing) Then
                            oTypeItem.Title = szNewTitle
                        End If
                    End If
                End Set
            End Property

        End Class

        ''' <summary>
        ''' System.String type
        ''' </summary>
        ''' <remarks></remarks>
        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Class TitleDataStringItem
            Inherits TitleDataItemBase(Of String)

            Public Sub New()
                Me.New("Undefined", Nothing)
            End Sub

            Public Sub New(ByVal szTitle As String, ByVal szData As String)
                Me.Title = szTitle
                Me.Data = szData
            End Sub

            ''' <summary>
            ''' Helper method for DataBinding or listing
            ''' </summary>
            ''' <param name="oList"></param>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Shared Shadows Property CurrentItemData(ByVal oList As ListControl) As String
                Get
                    Dim szData As String = TitleDataItemBase(Of String).CurrentItemData(oList)
                    ' Data is stored with bare LF line breaks and handed out with
                    ' Environment.NewLine, e.g. "a" & vbLf & "b" is read back as "a" & vbCrLf &
                    ' "b" on Windows.
                    If (Environment.NewLine <> vbLf) AndAlso (szData IsNot Nothing) Then
                        szData = szData.Replace(vbLf, Environment.NewLine)
                    End If
                    Return szData
                End Get
                Set(ByVal szNewValue As String)
                    If (szNewValue IsNot Nothing) AndAlso (Environment.NewLine <> vbLf) Then
                        ' The setter reverses the getter, so the stored text keeps only LF; a bare
                        ' LF in the new value is left as it is.
                        szNewValue = szNewValue.Replace(Environment.NewLine, vbLf)
                    End If
                    TitleDataItemBase(Of String).CurrentItemData(oList) = szNewValue
                End Set
            End Property

        End Class

        ''' <summary>
        ''' System.String type
        ''' </summary>
        ''' <remarks></remarks>
        <System.Diagnostics.DebuggerNonUserCode()> _
        Public Class TitleDataStringCollection
            Inherits TitleDataCollectionBase(Of TitleDataStringItem, TitleDataStringCollection)

            ''' <summary>
            ''' The collection passes itself as the second type argument so that XML save and load
            ''' use this concrete type.
            ''' </summary>
            Public Sub New()
                MyBase.New()
            End Sub

        End Class

    End Class
