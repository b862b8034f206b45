''' <summary>
''' One tag as the reader reports it: PC + EPC bytes, optional TID bytes and the report fields.
''' Callers reuse the report slots for other data (UM800L.EEPROMAndEvents.vb), so they are stored as given.
''' </summary>
<DebuggerNonUserCode(), _
 DebuggerDisplay("EPC: {EPCHex}, TID: {TIDHex}")> _
Public Class TagInfo

#Region "Initialization"
    ''' <summary>
    ''' A NewTagType subclass repeats this constructor; UM800L creates it by these nine arguments.
    ''' </summary>
    Public Sub New(ByVal iDeviceID As Integer, ByVal iIndex As Integer, ByVal iRSSI As Integer, ByVal iFrequencyKHz As Integer, ByVal bIsXEPCWithTID As Boolean,
                   ByVal bEPCs As Byte(), ByVal bTIDs As Byte(), ByVal oData As TagData, ByVal iAntenna As Integer)
        Me.DeviceID = iDeviceID
        Me.TagIndex = iIndex
        Me.RSSI = iRSSI
        Me.FrequencyKHz = iFrequencyKHz
        Me.IsXEPCWithTID = bIsXEPCWithTID
        Me.EPCs = bEPCs
        Me.TIDs = bTIDs
        Me.Data = oData
        Me.Antenna = iAntenna
    End Sub

    ''' <summary>
    ''' Index -1, RSSI Integer.MinValue and frequency 0 mark "not reported", as in UM800L.PortAndInventory.vb.
    ''' </summary>
    Public Sub New(ByVal iDeviceID As Integer, ByVal bEPCs As Byte(), ByVal bTIDs As Byte(), ByVal iAntenna As Integer)
        Me.New(iDeviceID, -1, Integer.MinValue, 0, bTIDs IsNot Nothing, bEPCs, bTIDs, Nothing, iAntenna)
    End Sub

    Public Sub New(ByVal bEPCs As Byte(), ByVal bTIDs As Byte())
        Me.New(-1, bEPCs, bTIDs, -1)
    End Sub
#End Region

#Region "Variables"
    Public ReadOnly DeviceID As Integer
    Public ReadOnly TagIndex As Integer
    Public ReadOnly RSSI As Integer
    Public ReadOnly FrequencyKHz As Integer
    Public ReadOnly IsXEPCWithTID As Boolean
    ''' <summary>
    ''' PC + EPC bytes.
    ''' </summary>
    Public ReadOnly EPCs As Byte()
    Public ReadOnly TIDs As Byte()
    Public ReadOnly Data As TagData
    Public ReadOnly Antenna As Integer
#End Region

#Region "Properties"
    Public ReadOnly Property EPCInfo As Gen2.EPCInfo
        Get
            Return CType(Me.EPCs, Gen2.EPCInfo)
        End Get
    End Property

    Public ReadOnly Property TIDInfo As Gen2.TIDInfo
        Get
            Return CType(Me.TIDs, Gen2.TIDInfo)
        End Get
    End Property

    Public ReadOnly Property EPCHex As String
        Get
            Return BytesToHex(Me.EPCs)
        End Get
    End Property

    Public ReadOnly Property TIDHex As String
        Get
            Return BytesToHex(Me.TIDs)
        End Get
    End Property

    ''' <summary>
    ''' The EPC followed by the TID, the form MakePasswordWithXEPCHeader splits again by the PC
    ''' length. A PreviousTagInfo gives UM800L.PREVIOUS_EPC; no EPC gives Nothing.
    ''' </summary>
    Public ReadOnly Property XEPCHex As String
        Get
            If PreviousTagInfo.IsPreviousTag(Me) Then Return UM800L.PREVIOUS_EPC
            If Me.EPCs Is Nothing Then Return Nothing
            Return Me.EPCHex & Me.TIDHex
        End Get
    End Property
#End Region

#Region "Parse"
    Public Shared Function Parse(ByVal szXEPC As String) As TagInfo
        Return Parse(HexToBytes(szXEPC), Nothing)
    End Function

    Public Shared Function Parse(ByVal bXEPCs As Byte()) As TagInfo
        Return Parse(bXEPCs, Nothing)
    End Function

    ''' <summary>
    ''' bXEPCs is PC + EPC; bytes past the length the PC gives are the TID (split by
    ''' PreviousTagInfo.Parse). oNewTagType is built as UM800L.NewTagInfo does, falling back to a
    ''' plain TagInfo. Nothing or empty gives Nothing.
    ''' </summary>
    Public Shared Function Parse(ByVal bXEPCs As Byte(), ByVal oNewTagType As System.Type) As TagInfo
        If bXEPCs Is Nothing OrElse 0 = bXEPCs.Length Then Return Nothing
        Dim oTagInfo As TagInfo = PreviousTagInfo.Parse(bXEPCs, CType(Nothing, Byte()))
        If oNewTagType IsNot Nothing AndAlso oNewTagType.IsSubclassOf(GetType(TagInfo)) Then
            Try
                Return DirectCast(Activator.CreateInstance(oNewTagType, -1, -1, Integer.MinValue, 0, oTagInfo.TIDs IsNot Nothing, oTagInfo.EPCs, oTagInfo.TIDs, Nothing, -1), TagInfo)
            Catch ex As Exception
            End Try
        End If
        Return oTagInfo
    End Function
#End Region

End Class

''' <summary>
''' A tag-command reply: [EPC block length, PC + EPC…, rest…]. On NAK the error code byte comes
''' first. Buffer holds the rest (for BlockWrite: count byte, bank, address, word length).
''' </summary>
<DebuggerNonUserCode()> _
Friend Class ReplyWithTagInfoBuffer

    Public ReadOnly ErrorCode As UM800L.UM800LErrorCode
    Public ReadOnly Tag As TagInfo
    Public ReadOnly Buffer As Byte()

    Private Sub New(ByVal iErrorCode As UM800L.UM800LErrorCode, ByVal oTag As TagInfo, ByVal bBuffer As Byte())
        Me.ErrorCode = iErrorCode
        Me.Tag = oTag
        Me.Buffer = bBuffer
    End Sub

    Public ReadOnly Property GetSize As Integer
        Get
            Return BytesSize(Me.Buffer)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for no reply.
    ''' </summary>
    Public Shared Function Parse(ByVal oReply As GNetBuffer, ByVal oNewTagType As System.Type) As ReplyWithTagInfoBuffer
        If oReply Is Nothing Then Return Nothing
        Dim bDatas As Byte() = Nothing
        oReply.GNetCopyTo(bDatas)
        Dim iLength As Integer = BytesSize(bDatas), iOffset As Integer = 0
        Dim iErrorCode As UM800L.UM800LErrorCode = UM800L.UM800LErrorCode.SUCCESS
        Dim bFunction As Byte = oReply.Buffer(GNetPlus.GNETPACKAGE_FUNCTION)
        If bFunction <> GNetPlus.GNET_ACK Then
            iErrorCode = UM800L.UM800LErrorCode.UNKNOWN
            If bFunction = GNetPlus.GNET_NAK AndAlso 0 < iLength Then iErrorCode = UM800L.ToUM800LErrorCode(bDatas(0)) : iOffset = 1
        End If
        Dim oTag As TagInfo = Nothing
        If iOffset < iLength Then
            Dim iEPCLength As Integer = bDatas(iOffset)
            iOffset += 1
            If 0 < iEPCLength AndAlso iOffset + iEPCLength <= iLength Then
                Dim bEPCs(iEPCLength - 1) As Byte
                Array.Copy(bDatas, iOffset, bEPCs, 0, iEPCLength)
                oTag = TagInfo.Parse(bEPCs, oNewTagType)
            End If
            iOffset += iEPCLength
        End If
        Dim bBuffer As Byte() = Nothing
        If iOffset < iLength Then
            ReDim bBuffer(iLength - iOffset - 1)
            Array.Copy(bDatas, iOffset, bBuffer, 0, bBuffer.Length)
        End If
        Return New ReplyWithTagInfoBuffer(iErrorCode, oTag, bBuffer)
    End Function

End Class
