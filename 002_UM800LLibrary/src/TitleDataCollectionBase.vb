Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text


Partial Public Class TitleDataBindingList

    ''' <summary>
    ''' Collection of title data items that can be bound to ListControls
    ''' </summary>
    ''' <typeparam name="DataItemType"></typeparam>
    ''' <typeparam name="DataCollectionType"></typeparam>
    ''' <remarks></remarks>
    <System.Diagnostics.DebuggerNonUserCode()> _
    <Serializable()> _
    Public Class TitleDataCollectionBase(Of DataItemType As ITitleDataItem, DataCollectionType As BindingList(Of DataItemType))
        Inherits BindingList(Of DataItemType)

        ''' <summary>
        ''' List of the bounded ListControl
        ''' </summary>
        ''' <remarks></remarks>
        <NonSerialized()> _
        Private m_oBoundListControls As New TitleDataItemUpdaterList(Of DataItemType)()

        ''' <summary>
        ''' Bound controls live in a private NonSerialized field, so XML output carries only the
        ''' items.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' 儲存成XML
        ''' </summary>
        ''' <param name="szFilePath"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SaveToXml(ByVal szFilePath As String) As Boolean
            SaveToXml = False
            Try
                ' The serializer is built for DataCollectionType, so this instance must be of
                ' that type, as TitleDataStringCollection is; otherwise Serialize throws and
                ' False is returned.
                Dim oSerializer As XmlSerializer = New XmlSerializer(GetType(DataCollectionType))
                ' An existing file at the path is overwritten.
                Using oWriter As New System.IO.StreamWriter(szFilePath)
                    oSerializer.Serialize(oWriter, Me)
                End Using
                ' True only once the whole file was written; any failure of path, access or
                ' serializer gives False.
                SaveToXml = True
            Catch ex As Exception
                SaveToXml = False
            End Try
        End Function

        ''' <summary>
        ''' Loads the collection from a file using XML I/O
        ''' </summary>
        ''' <param name="szFilePath"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function LoadFromXml(ByVal szFilePath As String) As DataCollectionType
            ' Without the fallback a failed load returns Nothing.
            Return TitleDataCollectionBase(Of DataItemType, DataCollectionType).LoadFromXml(szFilePath, False)
        End Function
        ''' <summary>
        ''' Loads the collection from a file using XML I/O
        ''' </summary>
        ''' <param name="szFilePath"></param>
        ''' <param name="bIsCreateEmptyOnFail"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function LoadFromXml(ByVal szFilePath As String, ByVal bIsCreateEmptyOnFail As Boolean) As DataCollectionType
            LoadFromXml = Nothing
            Try
                Dim oSerializer As XmlSerializer = New XmlSerializer(GetType(DataCollectionType))
                Using oReader As New System.IO.StreamReader(szFilePath)
                    LoadFromXml = CType(oSerializer.Deserialize(oReader), DataCollectionType)
                End Using
            Catch ex As Exception
                LoadFromXml = Nothing
            End Try
            ' When the read fails, an empty collection is made through the parameterless
            ' constructor; the result is still Nothing if that fails too.
            If (LoadFromXml Is Nothing) AndAlso bIsCreateEmptyOnFail Then
                ' file format may not match
                Try
                    LoadFromXml = CType(Activator.CreateInstance(GetType(DataCollectionType)), DataCollectionType)
                Catch ex As Exception
                    LoadFromXml = Nothing
                End Try
            End If
        End Function

        ''' <summary>
        ''' 匯出成XML字串
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ToXmlString() As String
            Try
                Dim oSerializer As XmlSerializer = New XmlSerializer(GetType(DataCollectionType))
                Using oStream As New System.IO.MemoryStream()
                    oSerializer.Serialize(oStream, Me)
                    ' The stream bytes are decoded as UTF-8 so that FromXmlString, which
                    ' encodes with UTF-8, can read the text back.
                    ToXmlString = System.Text.Encoding.UTF8.GetString(oStream.ToArray)
                End Using
            Catch ex As Exception
                ' Nothing is returned for any serialization failure.
                ToXmlString = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Loads the collection from a XML string
        ''' </summary>
        ''' <param name="szXMLText"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function FromXmlString(ByVal szXMLText As String) As DataCollectionType
            Return TitleDataCollectionBase(Of DataItemType, DataCollectionType).FromXmlString(szXMLText, False)
        End Function

        ''' <summary>
        ''' Loads the collection from a XML string
        ''' </summary>
        ''' <param name="szXMLText"></param>
        ''' <param name="bIsCreateEmptyOnFail"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function FromXmlString(ByVal szXMLText As String, ByVal bIsCreateEmptyOnFail As Boolean) As DataCollectionType
            FromXmlString = Nothing
            Try
                Dim oSerializer As XmlSerializer = New XmlSerializer(GetType(DataCollectionType))
                ' A Nothing string makes GetBytes throw inside the Try, so it is handled like
                ' malformed XML.
                Using oStream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(szXMLText))
                    FromXmlString = CType(oSerializer.Deserialize(oStream), DataCollectionType)
                End Using
            Catch ex As Exception
                FromXmlString = Nothing
            End Try
            If FromXmlString Is Nothing AndAlso bIsCreateEmptyOnFail Then
                ' file format may not match
                Try
                    FromXmlString = CType(Activator.CreateInstance(GetType(DataCollectionType)), DataCollectionType)
                Catch ex As Exception
                    FromXmlString = Nothing
                End Try
            End If
        End Function


        ''' <summary>
        ''' Bounds the ListControl to the Collection.
        ''' If any SelectionText change can update to the collection item
        ''' </summary>
        ''' <param name="oList"></param>
        ''' <remarks></remarks>
        Public Sub BindListControl(ByVal oList As ListControl)
            ' Prevent duplicated bind.
            If Not m_oBoundListControls.Contains(oList) Then
                With oList
                    ' DataSource can only set as one collection.
                    If Not (TypeOf .DataSource Is DataCollectionType) Then
                        .DataSource = Me
                        ' Each control gets its own BindingContext, so controls sharing this
                        ' collection keep separate selections.
                        .BindingContext = New BindingContext
                        ' "Title" must match the ITitleDataItem property name.
                        .DisplayMember = "Title"
                    End If
                End With
                ' Tracking creates an updater that follows the control's selection and typed
                ' text.
                m_oBoundListControls.Add(oList)
            End If
            ' This runs even for an already bound control, so binding again restores its
            ' selection.
            UpdateListControl(oList)
        End Sub

        ''' <summary>
        ''' Bounds multiple ListControl to the Collection.
        ''' If any SelectionText change can update to the collection item
        ''' </summary>
        ''' <param name="oLists"></param>
        ''' <remarks></remarks>
        Public Sub BindListControls(ByVal ParamArray oLists() As ListControl)
            If oLists IsNot Nothing Then
                For Each oList In oLists
                    Me.BindListControl(oList)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Unbind the ListControl to the Collection.
        ''' </summary>
        ''' <param name="oList"></param>
        ''' <remarks></remarks>
        Public Sub UnbindListControl(ByVal oList As ListControl)
            ' oList must not be Nothing; reading DataSource on it throws.
            With oList
                ' Only a control bound to a collection of this type is cleared; others keep
                ' their DataSource.
                If TypeOf .DataSource Is DataCollectionType Then
                    .DataSource = Nothing
                    .DisplayMember = Nothing
                    .BindingContext = Nothing
                End If
            End With
            ' Removing a control that was never bound does nothing.
            m_oBoundListControls.Remove(oList)
        End Sub

        ''' <summary>
        ''' Unbind multiple ListControl to the Collection.
        ''' </summary>
        ''' <param name="oLists"></param>
        ''' <remarks></remarks>
        Public Sub UnbindListControls(ByVal ParamArray oLists() As ListControl)
            If oLists IsNot Nothing Then
                For Each oList In oLists
                    Me.UnbindListControl(oList)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Refresh all of the bounded ListControl controls.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub RefreshBoundListControls()
            ' Binding or unbinding controls while this loop runs would change the list being
            ' enumerated.
            For Each oTitleDataItemUpdater As TitleDataItemUpdater(Of DataItemType) In m_oBoundListControls
                With oTitleDataItemUpdater
                    UpdateListControl(.List)
                End With
            Next
        End Sub


        ''' <summary>
        ''' TryCast object to the DataItemType
        ''' </summary>
        ''' <param name="oItem"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Shared Function ItemTryCast(ByVal oItem As Object) As DataItemType
            ' Nothing is returned for Nothing or for any object that is not DataItemType.
            ItemTryCast = Nothing
            Try
                If TypeOf oItem Is DataItemType Then
                    ItemTryCast = CType(oItem, DataItemType)
                End If
            Catch ex As Exception
                ItemTryCast = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Helper function to update the ListControl to the Collection change.
        ''' </summary>
        ''' <param name="oList"></param>
        ''' <remarks></remarks>
        Private Sub UpdateListControl(ByVal oList As ListControl)
            Dim oLastSelectItem As DataItemType = Nothing
            With oList
                oLastSelectItem = ItemTryCast(.SelectedValue)
                ' The previous selection is kept only if the item is still in this collection;
                ' otherwise the first row is selected, and an empty list is left as is.
                If (Not (oLastSelectItem Is Nothing)) AndAlso Me.Contains(oLastSelectItem) Then
                    ' Reselect the original item.
                    If TypeOf (oList) Is ComboBox Then
                        ' Fix : NotSupportedException
                        ' ComboBox may thrown NotSupportedException : Changing property while handling WM_POSTLAYOUT is not supported.
                        CType(oList, ComboBox).SelectedItem = oLastSelectItem
                    ElseIf TypeOf (oList) Is ListBox Then
                        CType(oList, ListBox).SelectedItem = oLastSelectItem
                    End If
                ElseIf 0 < ListControl_GetCount(oList) Then
                    ' oLastSelectItem is Nothing .
                    .SelectedIndex = 0
                End If
            End With
        End Sub

        ''' <summary>
        ''' 加入項目
        ''' </summary>
        ''' <param name="oItem"></param>
        ''' <remarks></remarks>
        Public Overloads Sub Add(ByVal oItem As DataItemType)
            ' This hides the base Add, so an Add through a BindingList or IList reference
            ' skips the refresh of bound controls.
            MyBase.Add(oItem)
            Me.RefreshBoundListControls()
        End Sub

        ''' <summary>
        ''' Add a new collection item if item type is create able
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>needs to be a HostItemType for which a parameter-less constructor exists</remarks>
        Public Overloads Function AddNew(ByVal szTitle As String, ByVal oData As Object) As DataItemType
            ' The default title uses the count before adding: with 3 items it is "NewItem-3".
            If szTitle Is Nothing Then szTitle = "NewItem-" & Me.Count
            AddNew = Nothing
            Try
                ' This needs a constructor that accepts a title and this data, like (String,
                ' String) for a string item with Nothing data.
                AddNew = CType(Activator.CreateInstance(GetType(DataItemType), New Object() {szTitle, oData}), DataItemType)
            Catch ex As Exception
                ' Failed to create with the expected argument
                AddNew = Nothing
            End Try
            If AddNew Is Nothing Then
                Try
                    ' The fallback uses the parameterless constructor and sets Data through
                    ' the interface, where it is cast to the item's data type.
                    AddNew = CType(Activator.CreateInstance(GetType(DataItemType)), DataItemType)
                    AddNew.Data = oData
                    AddNew.Title = szTitle
                Catch ex As Exception
                    AddNew = Nothing
                End Try
            End If

            ' When both ways of creating fail, Nothing is returned and the collection is
            ' unchanged.
            If AddNew IsNot Nothing Then
                ' Add new data
                Me.Add(AddNew)
            End If
        End Function

        ''' <summary>
        ''' Add a new collection item if item type is create able
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>needs to be a HostItemType for which a parameter-less constructor exists</remarks>
        Public Overloads Function AddNew() As DataItemType
            ' This hides BindingList.AddNew; the new item gets the default "NewItem-" title
            ' and Nothing data.
            Return AddNew(Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Handles the clear operation
        ''' </summary>
        ''' <remarks></remarks>
        Public Overloads Sub Clear()
            ' After clearing, the count is 0, so the refresh keeps no selection and selects no
            ' row.
            MyBase.Clear()
            Me.RefreshBoundListControls()
        End Sub

        ''' <summary>
        ''' 將另一個集合的項目加入，並且更新所有控制項
        ''' </summary>
        ''' <param name="oList"></param>
        ''' <remarks></remarks>
        Public Overloads Sub AddRange(ByVal oList As BindingList(Of DataItemType))
            If Not (oList Is Nothing) Then
                Dim oItem As DataItemType
                For Each oItem In oList
                    ' Each Add already refreshes every bound control, so N items cause N+1
                    ' refreshes.
                    Me.Add(oItem)
                Next
                Me.RefreshBoundListControls()
            End If
        End Sub

        ''' <summary>
        ''' Helper method for DataBinding or listing
        ''' </summary>
        ''' <param name="oList"></param>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Property CurrentItemData(ByVal oList As ListControl) As Object
            Get
                CurrentItemData = Nothing
                If Not (oList Is Nothing) Then
                    ' Nothing is returned when the selection is not an item of this
                    ' collection's type.
                    Dim oCollectionItem As DataItemType = TitleDataCollectionBase(Of DataItemType, DataCollectionType).ItemTryCast(oList.SelectedValue)
                    If oCollectionItem IsNot Nothing Then
                        CurrentItemData = oCollectionItem.Data
                    End If
                End If
            End Get
            Set(ByVal oNewData As Object)
                If oList IsNot Nothing Then
                    Dim oCollectionItem As DataItemType = TitleDataCollectionBase(Of DataItemType, DataCollectionType).ItemTryCast(oList.SelectedValue)
                    If oCollectionItem IsNot Nothing Then
                        ' The value goes through the interface setter and must be castable to
                        ' the item's data type, or InvalidCastException is thrown.
                        oCollectionItem.Data = oNewData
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
                    Dim oCollectionItem As DataItemType = TitleDataCollectionBase(Of DataItemType, DataCollectionType).ItemTryCast(oList.SelectedValue)
                    If oCollectionItem IsNot Nothing Then
                        CurrentItemTitle = oCollectionItem.Title
                    End If
                End If
            End Get
            Set(ByVal szNewTitle As String)
                If oList IsNot Nothing Then
                    Dim oCollectionItem As DataItemType = TitleDataCollectionBase(Of DataItemType, DataCollectionType).ItemTryCast(oList.SelectedValue)
                    If oCollectionItem IsNot Nothing Then
                        oCollectionItem.Title = szNewTitle
                    End If
                End If
            End Set
        End Property

    End Class

End Class
