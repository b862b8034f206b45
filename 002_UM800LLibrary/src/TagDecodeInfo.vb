''' <summary>
''' Parses a decoded tag record from a byte buffer into device serial number, TID, serial number,
''' decode type and a list of typed items, then derives PC+EPC bytes for the TagInfo base.
''' DecodeDataList does all the reading first, since the buffer constructor must pass its results up
''' in one chained call. A second constructor builds the same shape from EPC and TID bytes already
''' read. IndexOf, Find and the Has properties search the item list. Parse creates a chosen subclass
''' by reflection or falls back to this class.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode>
<System.Diagnostics.DebuggerDisplay("{ToString()}")>
Public Class TagDecodeInfo
    Inherits TagInfo

#Region "Initialization"
    Private Class DecodeDataList

        ''' <summary>
        ''' Reads in order: a length byte and the device serial number, a length byte and the TID, a
        ''' serial number bit length and its bytes, and a decode type byte. Then come groups of
        ''' subtype, length and data up to the buffer end. Each length is one byte, so no field
        ''' exceeds 255 bytes.
        ''' </summary>
        Public Sub New(bDecodeDatas As Byte(), iOffset As Integer)
            DataList = New List(Of TagDecodeData)

            Dim bPCs As Byte() = Nothing
            Dim bEPCDatas As Byte() = Nothing
            Dim iEPCDatasLength As Integer

            '获取 DeviceSerialNumber
            Dim iDeviceSerialNumberLength As Integer = bDecodeDatas(iOffset)
            iOffset += 1
            ' A zero length gives Nothing, since GetBytesData rejects a zero bit length.
            DeviceSerialNumber = BytesData.GetBytesData(True, bDecodeDatas, iOffset, iDeviceSerialNumberLength << 3)
            iOffset += iDeviceSerialNumberLength

            '获取 TID
            Dim iTIDLength As Integer = bDecodeDatas(iOffset)
            iOffset += 1
            If 0 < iTIDLength Then
                TIDs = New Byte(0 To iTIDLength - 1) {}
                Array.Copy(bDecodeDatas, iOffset, TIDs, 0, iTIDLength)
            End If
            iOffset += iTIDLength

            '获取 SerialNumber
            Dim iSerialNumberBitLength As Integer = bDecodeDatas(iOffset)
            ' This length is in bits, so the byte count rounds up (12 bits take 2 bytes);
            ' iTIDLength is reused to hold it.
            iTIDLength = (iSerialNumberBitLength + 7) >> 3
            iOffset += 1
            SerialNumber = BytesData.GetBytesData(True, bDecodeDatas, iOffset, iSerialNumberBitLength)
            iOffset += iTIDLength

            '获取解码信息
            DecodeType = CType(bDecodeDatas(iOffset), TagDecodeInfo.DecodedTypeConstants)
            iOffset += 1
            Do While bDecodeDatas.Length > iOffset
                ' The decode type fills the high byte and the subtype the low byte, so decode type
                ' 0xBA with subtype 0x01 gives 0xBA01, UDC_ASCII.
                Dim iDataType As DataTypeConstants = CType(CInt(DecodeType) << 8 Or bDecodeDatas(iOffset), DataTypeConstants)
                iOffset += 1
                Dim iDataByteLength As Integer = bDecodeDatas(iOffset)
                iOffset += 1
                ' A zero length or one running past the buffer gives Nothing; that item is dropped
                ' but the offset still moves past its length.
                Dim oData = TagDecodeData.GetDecodeData(iDataType, True, bDecodeDatas, iOffset, iDataByteLength << 3)
                If oData IsNot Nothing Then
                    DataList.Add(oData)
                    ' A later item of the same kind replaces the earlier bytes.
                    Select Case iDataType
                        Case DataTypeConstants.TagData_PC
                            bPCs = oData.Bytes
                        Case DataTypeConstants.TagData_PC_EPC
                            EPCs = oData.Bytes
                        Case DataTypeConstants.TagData_EPC, DataTypeConstants.TagData_ASCII_EPC
                            bEPCDatas = oData.Bytes
                    End Select
                End If
                iOffset += iDataByteLength
            Loop
            ' PC+EPC is built here only when no TagData_PC_EPC item was read.
            If EPCs Is Nothing Then
                Dim iEPCBytes As Integer
                If bPCs IsNot Nothing AndAlso bPCs.Length = 2 Then
                    ' The top five bits of the first PC byte are a word count, doubled to bytes:
                    ' 0x30 >> 3 = 6 words, 12 bytes. A PC that is not exactly 2 bytes leaves the
                    ' count at 0.
                    iEPCBytes = (CInt(bPCs(0) >> 3) And &H1F) << 1
                End If
                If bEPCDatas IsNot Nothing Then
                    iEPCDatasLength = bEPCDatas.Length
                    ' With a PC, the EPC data must match its length or EPCs stays Nothing; without
                    ' a PC, any length is accepted.
                    If iEPCBytes = iEPCDatasLength OrElse bPCs Is Nothing Then
                        If bPCs IsNot Nothing Then
                            EPCs = New Byte(0 To 2 + iEPCBytes - 1) {}
                            Array.Copy(bPCs, 0, EPCs, 0, 2)
                        Else
                            iEPCBytes = iEPCDatasLength
                            EPCs = New Byte(0 To 2 + iEPCBytes - 1) {}
                            ' Builds a PC first byte from the word count, rounding odd lengths up:
                            ' 12 bytes and 11 bytes both give 6 words and 0x30; the second PC byte
                            ' stays 0.
                            EPCs(0) = CByte(((iEPCDatasLength + 1) >> 1 << 3) And &HF8)
                        End If
                        ' EPC bytes follow the two PC bytes, so EPCs is 2 bytes longer than the
                        ' copied data.
                        Array.Copy(bEPCDatas, 0, EPCs, 2, iEPCBytes)
                    End If
                End If
            End If
        End Sub

        Public DataList As List(Of TagDecodeData)

        Public DecodeType As TagDecodeInfo.DecodedTypeConstants
        Public DeviceSerialNumber As BytesData
        Public SerialNumber As BytesData
        Public TIDs As Byte()
        Public EPCs As Byte()
        Public PC As Integer

    End Class

    Private Sub New(iDeviceID As Integer, oData As DecodeDataList)
        MyBase.New(iDeviceID, oData.EPCs, oData.TIDs, -1)

        With oData
            Me.DecodeType = .DecodeType
            Me.SerialNumber = .SerialNumber
            Me.DeviceSerialNumber = .DeviceSerialNumber

            Me.DataList = .DataList
        End With
    End Sub
    Public Sub New(iDeviceID As Integer, bDecodeDatas As Byte(), iOffset As Integer)
        ' Building DecodeDataList inside the chained call runs the parsing before the base
        ' constructor, which must be the first statement.
        Me.New(iDeviceID, New DecodeDataList(bDecodeDatas, iOffset))
    End Sub
    ''' <summary>
    ''' For tags read without a decode record: the decode type is TagData, both serial numbers are
    ''' Nothing, and items come straight from bEPCs and bTIDs.
    ''' </summary>
    Public Sub New(iDeviceID As Integer, iIndex As Integer, iRSSI As Integer, iFrequencyKHz As Integer, bIsXEPCWithTID As Boolean, bEPCs() As Byte, bTIDs() As Byte, oData As TagData, iAntenna As Integer)
        MyBase.New(iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, oData, iAntenna)

        Me.DecodeType = DecodedTypeConstants.TagData
        Me.SerialNumber = Nothing
        Me.DeviceSerialNumber = Nothing

        If bEPCs IsNot Nothing OrElse bTIDs IsNot Nothing Then
            Dim oDataList = New List(Of TagDecodeData)
            With oDataList
                If bEPCs IsNot Nothing Then
                    ' An empty array yields a Nothing entry, which IndexOf and ToString skip.
                    .Add(TagDecodeData.GetDecodeData(TagDecodeInfo.DataTypeConstants.TagData_PC_EPC, True, bEPCs))
                End If
                If bTIDs IsNot Nothing Then
                    .Add(TagDecodeData.GetDecodeData(TagDecodeInfo.DataTypeConstants.TagData_TID, True, bTIDs))
                End If
            End With
            Me.DataList = oDataList
        Else
            ' With neither array the list is Nothing, so IndexOf returns -1.
            Me.DataList = Nothing
        End If
    End Sub
#End Region

#Region "Variables"
    Public ReadOnly DecodeType As TagDecodeInfo.DecodedTypeConstants
    Public ReadOnly SerialNumber As BytesData
    Public ReadOnly DeviceSerialNumber As BytesData
    Public ReadOnly DataList As List(Of TagDecodeData)
#End Region

#Region "Decodes"
    Public Enum DecodedTypeConstants As Integer
        TagData = &H0
        UDC = &HBA
        EAN_UPC = &H30
        Manager = &HBF
    End Enum
    ''' <summary>
    ''' Each value puts a DecodedTypeConstants value in the high byte and a subtype in the low byte,
    ''' matching how the decoder builds item kinds; Manager_UserName is 0xBF04.
    ''' </summary>
    Public Enum DataTypeConstants As Integer
        TagData_PC = (TagDecodeInfo.DecodedTypeConstants.TagData << 8) Or &H1
        TagData_EPC = (TagDecodeInfo.DecodedTypeConstants.TagData << 8) Or &H2
        TagData_PC_EPC = (TagDecodeInfo.DecodedTypeConstants.TagData << 8) Or &H3
        TagData_TID = (TagDecodeInfo.DecodedTypeConstants.TagData << 8) Or &H4
        TagData_User = (TagDecodeInfo.DecodedTypeConstants.TagData << 8) Or &H8
        TagData_ASCII_EPC = (TagDecodeInfo.DecodedTypeConstants.TagData << 8) Or &H10
        TagData_Deactive = (TagDecodeInfo.DecodedTypeConstants.TagData << 8) Or &H12
        TagData_Reactive = (TagDecodeInfo.DecodedTypeConstants.TagData << 8) Or &H13

        UDC_BCD = (TagDecodeInfo.DecodedTypeConstants.UDC << 8) Or &H0
        UDC_ASCII = (TagDecodeInfo.DecodedTypeConstants.UDC << 8) Or &H1

        EAN_UPC_WithoutEAS = (TagDecodeInfo.DecodedTypeConstants.EAN_UPC << 8) Or &H0
        EAN_UPC_WithEAS = (TagDecodeInfo.DecodedTypeConstants.EAN_UPC << 8) Or &H1

        Manager_CardType = (TagDecodeInfo.DecodedTypeConstants.Manager << 8) Or &H0
        Manager_IssueDate = (TagDecodeInfo.DecodedTypeConstants.Manager << 8) Or &H1
        Manager_UserID_BCD = (TagDecodeInfo.DecodedTypeConstants.Manager << 8) Or &H2
        Manager_UserID_ASCII = (TagDecodeInfo.DecodedTypeConstants.Manager << 8) Or &H3
        Manager_UserName = (TagDecodeInfo.DecodedTypeConstants.Manager << 8) Or &H4
    End Enum
    ''' <summary>
    ''' Returns the position of the first non-Nothing item of that kind, or -1 when none matches or
    ''' the list is Nothing.
    ''' </summary>
    Public Function IndexOf(iDataType As DataTypeConstants) As Integer
        Dim iDataIndex As Integer = -1
        Dim oDataList = Me.DataList
        If oDataList IsNot Nothing Then
            Dim iDataLength = oDataList.Count
            For Index = 0 To iDataLength - 1
                Dim oTagData = oDataList.Item(Index)
                If oTagData IsNot Nothing AndAlso iDataType = oTagData.DataType Then
                    iDataIndex = Index
                    Exit For
                End If
            Next
        End If
        Return iDataIndex
    End Function
    Public Function Find(iDataType As DataTypeConstants) As TagDecodeData
        Dim oData As TagDecodeData = Nothing
        ' Reuses IndexOf and returns Nothing when no item matches.
        Dim iIndex = IndexOf(iDataType)
        If 0 <= iIndex Then
            Dim oDataList = Me.DataList
            If oDataList IsNot Nothing AndAlso iIndex < oDataList.Count Then
                oData = oDataList(iIndex)
            End If
        End If
        Return oData
    End Function
    Public ReadOnly Property HasPC As Boolean
        Get
            ' A PC counts as present either alone or inside a combined PC+EPC item.
            Dim iHasPC = IndexOf(DataTypeConstants.TagData_PC)
            If 0 > iHasPC Then
                iHasPC = IndexOf(DataTypeConstants.TagData_PC_EPC)
            End If
            Return 0 <= iHasPC
        End Get
    End Property
    Public ReadOnly Property HasASCII_EPC As Boolean
        Get
            Dim iHas = IndexOf(DataTypeConstants.TagData_ASCII_EPC)
            Return 0 <= iHas
        End Get
    End Property
    Public Overrides Function ToString() As String
        Dim oBuilder = New System.Text.StringBuilder
        With oBuilder
            .Append("Device S/N: ")
            Dim oDeviceSerialNumber = Me.DeviceSerialNumber
            If oDeviceSerialNumber IsNot Nothing Then
                .Append(oDeviceSerialNumber.ToHexString)
            Else
                .Append("<Null>")
            End If
            .Append(", Decode: ")
            .Append(Me.DecodeType.ToString)

            Dim oSerialNumber = Me.SerialNumber
            If oSerialNumber IsNot Nothing Then
                ' The serial number appears only when it has bytes, as the decimal value of its
                ' big-endian ToLong.
                If 0 < oSerialNumber.ByteLength Then
                    .Append(", S/N: ")
                    .Append(oSerialNumber.ToLong.ToString)
                End If
            End If

            .Append(", TID: ")
            .Append(Me.TIDHex)
            Dim oDataList = Me.DataList
            If oDataList IsNot Nothing Then
                For Each oTagData In oDataList
                    If oTagData IsNot Nothing Then
                        With oTagData
                            oBuilder.Append(", ")
                            oBuilder.Append(.DataType.ToString)
                            oBuilder.Append(": ")
                            Select Case .DataType
                                ' These kinds are shown as text in the system default code page;
                                ' all others as upper-case hex without separators.
                                Case DataTypeConstants.TagData_ASCII_EPC, DataTypeConstants.UDC_BCD, DataTypeConstants.UDC_ASCII
                                    oBuilder.Append(.ToString)
                                Case Else
                                    oBuilder.Append(.ToHexString)
                            End Select
                        End With
                    End If
                Next
            End If
            Return .ToString
        End With
    End Function
#End Region

#Region "Overrides"
    Public Overloads Shared Function Parse(iAddress As Integer, bBuffer As Byte(), iOffset As Integer, oNewTagType As Type) As TagDecodeInfo
        Dim oTag As TagDecodeInfo = Nothing

        Try
            ' Only a strict subclass is created by reflection, and it needs a constructor taking
            ' (Integer, Byte(), Integer). TagDecodeInfo itself or an unrelated type goes straight
            ' to the fallback.
            If oNewTagType IsNot Nothing AndAlso oNewTagType.IsSubclassOf(GetType(TagDecodeInfo)) Then
                oTag = DirectCast(System.Activator.CreateInstance(oNewTagType, iAddress, bBuffer, iOffset), TagDecodeInfo)
            End If
        Catch ex As System.Exception
            ' Any failure creating the subclass, including one from its own parsing, leads to the
            ' fallback; an exception from the fallback below is not caught.
            oTag = Nothing
        End Try
        If oTag Is Nothing Then
            oTag = New TagDecodeInfo(iAddress, bBuffer, iOffset)
        End If
        Return oTag
    End Function
    Public Overloads Shared Function Parse(iAddress As Integer, bBuffer As Byte(), iOffset As Integer) As TagDecodeInfo
        Return Parse(iAddress, bBuffer, iOffset, Nothing)
    End Function
#End Region

End Class
