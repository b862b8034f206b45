' Builds the byte payloads for device-data, extra, tag-privacy, hopping-mode, block-buffer and
' block-write commands, sends them through m_oGNetPlus, and turns the replies into result objects.
' Most public methods are thin overloads. They fill in defaults such as the current address,
' password "00000000", PREVIOUS_EPC or a zero block size, or they turn lists and TagInfo objects
' into arrays and XEPC strings, then call one full overload that packs the bytes. Tag-addressed
' commands start from the header made by MakePasswordWithXEPCHeader with m_bXEPCExternFlag, and
' nothing is sent when that header cannot be built. BlockWrite entries may point at data already
' loaded by BlockBuffer through a word offset instead of carrying their own bytes. MultiResultItem
' and MultiResultList hold per-bank outcomes together with their error codes.
Imports System.ComponentModel
Imports System.IO.Ports

Partial Public Class UM800L
    Inherits Component

#Region "COMMON CONSTS"

#End Region


    ''' <summary>
    ''' Packs a set-data command as [SetData, index, encryption type, data...] and sends it as
    ''' DEVICE_DATA_CMD_CODE. It returns False without sending anything when oDeviceData is Nothing,
    ''' and otherwise returns the result of the query.
    ''' </summary>
    Public Function SetDeviceData(ByVal oDeviceData As DeviceData) As Boolean
        Dim bResult As Boolean = False

        If (Not oDeviceData Is Nothing) Then

            ' These defaults are kept when DataIndex falls outside 0–255. In that case the command
            ' goes out with the ProductName index, Unencrypted, and no payload bytes.
            Dim bBuffer As Byte() = Nothing, bDeviceDataIndex As DeviceDataIndexConstants = DeviceDataIndexConstants.ProductName, bEncryptionType As DeviceDataEncryptionTypeConstants = DeviceDataEncryptionTypeConstants.Unencrypted

            With oDeviceData
                If ((.DataIndex >= 0) AndAlso (255 >= .DataIndex)) Then
                    bBuffer = .Datas
                    bDeviceDataIndex = CType(.DataIndex, DeviceDataIndexConstants)
                    bEncryptionType = .CryptoType
                End If
            End With

            ' When Datas is Nothing, the length stays 0, so the command is only the header.
            ' Array.Copy is skipped because it would fail on a Nothing source.
            Dim iDeviceDataLength As Integer = 0
            If (Not bBuffer Is Nothing) Then
                iDeviceDataLength = bBuffer.Length
            End If

            ' The upper bound is length−1, so the array holds exactly
            ' DEVICE_DATA_SET_HEADER_LENGTH header bytes plus the data. For example, with a 3-byte
            ' header and 5 data bytes, the array has 8 elements.
            Dim bCommandValue(DEVICE_DATA_SET_HEADER_LENGTH + iDeviceDataLength - 1) As Byte
            bCommandValue(0) = DeviceDataCmdSubCmdConstants.SetData
            bCommandValue(1) = CByte(bDeviceDataIndex)
            bCommandValue(2) = CByte(bEncryptionType)

            If (iDeviceDataLength > 0) Then
                Array.Copy(bBuffer, 0, bCommandValue, DEVICE_DATA_CMD_SET_DATA_OFFSET, iDeviceDataLength)
            End If

            bResult = m_oGNetPlus.Query(DEVICE_DATA_CMD_CODE, bCommandValue, -1, 0, 0, 0, -1)
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Wraps raw bytes in a DeviceData with encryption type 0. This makes it go through the same
    ''' index range check and packing as the main overload.
    ''' </summary>
    Public Function SetDeviceData(ByVal bDeviceDataIndex As Byte, ByVal bDeviceData As Byte()) As Boolean
        Return SetDeviceData(New DeviceData(bDeviceDataIndex, 0, bDeviceData))
    End Function

    ''' <summary>
    ''' The string form leaves the conversion of the text to bytes to the DeviceData constructor,
    ''' and also uses encryption type 0.
    ''' </summary>
    Public Function SetDeviceData(ByVal bDeviceDataIndex As Byte, ByVal szDeviceData As String) As Boolean
        Return SetDeviceData(New DeviceData(bDeviceDataIndex, 0, szDeviceData))
    End Function

    ''' <summary>
    ''' Sends [GetData, index] and parses the reply. The reply's first byte is the encryption type
    ''' and the rest is the stored data. It returns Nothing when the query fails or there is no
    ''' reply buffer.
    ''' </summary>
    Public Function GetDeviceData(ByVal bDataIndex As Byte) As DeviceData
        Dim bCommandValue(1) As Byte
        bCommandValue(0) = DeviceDataCmdSubCmdConstants.GetData
        bCommandValue(1) = bDataIndex

        Dim oDeviceData As DeviceData = Nothing
        If (m_oGNetPlus.Query(DEVICE_DATA_CMD_CODE, bCommandValue, -1, 0, 0, 0, -1)) Then
            Dim oBytes As ByteBuffer = m_oGNetPlus.GetReplyValue

            If (Not oBytes Is Nothing) Then
                Dim bDeviceEncryptionType As DeviceDataEncryptionTypeConstants = DeviceDataEncryptionTypeConstants.Unencrypted, bBuffer As Byte() = Nothing, bDeviceData As Byte() = Nothing

                ' Take fills bBuffer and returns its length. An empty reply keeps the Unencrypted
                ' default and leaves the data as Nothing, but a DeviceData is still returned.
                Dim iReplyLength As Integer = oBytes.Take(bBuffer)
                If (iReplyLength > 0) Then

                    bDeviceEncryptionType = bBuffer(0)
                    ' With exactly one byte there is only the encryption type, so the data stays
                    ' Nothing. With a reply of 4 bytes, the length drops to 3 and bytes 1–3 are
                    ' copied into a 3-byte array.
                    If (iReplyLength >= 2) Then
                        iReplyLength -= 1
                        ReDim bDeviceData(iReplyLength - 1)
                        Array.Copy(bBuffer, 1, bDeviceData, 0, iReplyLength)
                    End If
                End If

                oDeviceData = New DeviceData(bDataIndex, bDeviceEncryptionType, bDeviceData)
            End If
        End If

        Return oDeviceData
    End Function

    ''' <summary>
    ''' Sends [Unlock, index, key bytes...] with the key placed at
    ''' DEVICE_DATA_CMD_UNLOCK_KEY_OFFSET. A Nothing key array returns False without any query,
    ''' while an empty array sends just the 2-byte prefix.
    ''' </summary>
    Public Function UnlockDeviceData(ByVal bDataIndex As Byte, ByVal bKeys As Byte()) As Boolean
        Dim bResult As Boolean = False
        If (Not bKeys Is Nothing) Then
            Dim iKeyLength As Integer = bKeys.Length
            ' The upper bound 1 + iKeyLength gives 2 + iKeyLength elements. An 8-byte key produces
            ' a 10-byte command.
            Dim bCommand(1 + iKeyLength) As Byte
            bCommand(0) = DeviceDataCmdSubCmdConstants.Unlock
            bCommand(1) = bDataIndex
            Array.Copy(bKeys, 0, bCommand, DEVICE_DATA_CMD_UNLOCK_KEY_OFFSET, iKeyLength)

            bResult = m_oGNetPlus.Query(DEVICE_DATA_CMD_CODE, bCommand, -1, 0, 0, 0, -1)
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Converts the key text with TextToBytes before the byte-array overload runs. Whatever that
    ''' conversion returns decides whether anything is sent.
    ''' </summary>
    Public Function UnlockDeviceData(ByVal bDataIndex As Byte, ByVal szKey As String) As Boolean
        Return UnlockDeviceData(bDataIndex, TextToBytes(szKey))
    End Function

    ''' <summary>
    ''' Builds [extra id, command type, command bytes...] and sends it as UM800L_EXTRA_CMD to the
    ''' given address through QueryEx. The explicit length and the multi-reply timeout are passed
    ''' along with it.
    ''' </summary>
    Public Function ExtraCommand(ByVal bAddress As Byte, ByVal bExtraId As ExtraIdConstants, ByVal bExtraCommandType As ExtraCommandType, ByVal bCommands As Byte(), ByVal iMultiReplayTimeout As Integer) As Boolean
        Dim iExtraCommandLength As Integer = 0
        If (Not bCommands Is Nothing) Then
            iExtraCommandLength = bCommands.Length
        End If

        ' Sized 2 + command length. A Nothing or empty command still sends the two id/type bytes.
        Dim bExtraCommand(1 + iExtraCommandLength) As Byte
        bExtraCommand(0) = bExtraId
        bExtraCommand(1) = bExtraCommandType
        If (iExtraCommandLength > 0) Then
            Array.Copy(bCommands, 0, bExtraCommand, 2, iExtraCommandLength)
        End If

        Return m_oGNetPlus.QueryEx(bAddress, UM800L_EXTRA_CMD, bExtraCommand, bExtraCommand.Length, 0, 0, 0, iMultiReplayTimeout)
    End Function

    ''' <summary>
    ''' Uses the link's current address, command type 0, and the link's own
    ''' WaitMultipleReplyTimeout.
    ''' </summary>
    Public Function ExtraCommand(ByVal bExtraId As ExtraIdConstants, ByVal bCommands As Byte()) As Boolean
        Return ExtraCommand(m_oGNetPlus.CurrentAddress, bExtraId, 0, bCommands, m_oGNetPlus.WaitMultipleReplyTimeout)
    End Function

    Public Function ExtraCommand(ByVal bAddress As Byte, ByVal bExtraId As ExtraIdConstants, ByVal bExtraCommandType As ExtraCommandType, ByVal szCommand As String, ByVal iMultiReplayTimeout As Integer) As Boolean
        Dim bCommands As Byte() = Nothing
        If (Not szCommand Is Nothing) Then
            ' Encoding.Default uses the system's default code page, so the bytes sent for
            ' non-ASCII text depend on the machine's settings.
            bCommands = System.Text.Encoding.Default.GetBytes(szCommand)
        End If
        Return ExtraCommand(bAddress, bExtraId, bExtraCommandType, bCommands, iMultiReplayTimeout)
    End Function

    ''' <summary>
    ''' String counterpart of the short overload, with the same address, type 0 and timeout
    ''' defaults.
    ''' </summary>
    Public Function ExtraCommand(ByVal bExtraId As ExtraIdConstants, ByVal szCommand As String) As Boolean
        Return ExtraCommand(m_oGNetPlus.CurrentAddress, bExtraId, 0, szCommand, m_oGNetPlus.WaitMultipleReplyTimeout)
    End Function

    ''' <summary>
    ''' Sends fully packed parameters with QueryWithReplyEPC, then reads the reply that has the EPC
    ''' removed. The first two reply bytes form a big-endian protect-method code, which the method
    ''' turns into a result bound to m_oCurrentTag. The result is Nothing on failure, on a reply
    ''' shorter than 2 bytes, or on a method code not listed below.
    ''' </summary>
    Public Function ProtectTagPrivacy(ByVal bParams As Byte()) As ProtectTagPrivacy.ProtectTagResult
        Dim oResult As ProtectTagPrivacy.ProtectTagResult = Nothing
        Dim bResult As Boolean = QueryWithReplyEPC(UM800L_PROTECT_TAG_PRIVACY, bParams, -1, 0, 0, 0)

        If (bResult) Then
            bResult = False
            Dim bBuffer As Byte() = Nothing
            ' CopyTo returns the number of bytes copied. Zero means there was no reply data to
            ' decode.
            If (m_oGNetPlusBytesReplyWithoutEPC.CopyTo(bBuffer) <> 0) Then

                If ((Not bBuffer Is Nothing) AndAlso (2 <= bBuffer.Length)) Then

                    Dim oQTConfig As ProtectTagPrivacy.ImpinjQTConfig = Nothing
                    ' Reads big-endian, so reply bytes 01 02 give (1 << 8) Or 2 = 258. The CInt is
                    ' needed before shifting, because shifting a Byte by 8 would not keep the high
                    ' bits.
                    Dim oProtectMethod As ProtectTagPrivacy.ProtectMethodConstants = CType((CInt(bBuffer(0)) << 8) Or bBuffer(1), ProtectTagPrivacy.ProtectMethodConstants)
                    Select Case (oProtectMethod)
                        Case UM800LLibrary.ProtectTagPrivacy.ProtectMethodConstants.Gen2_Untraceable
                            bResult = True
                        Case UM800LLibrary.ProtectTagPrivacy.ProtectMethodConstants.Impinj_QT
                            ' The QT configuration word comes from bytes 2–3 and is read only when
                            ' they exist. A 2-byte Impinj_QT reply still succeeds, but without a
                            ' configuration, so the plain result type is built.
                            If (4 <= bBuffer.Length) Then
                                oQTConfig = New ProtectTagPrivacy.ImpinjQTConfig((CInt(bBuffer(2)) << 8) Or bBuffer(3))
                            End If
                            bResult = True
                        Case UM800LLibrary.ProtectTagPrivacy.ProtectMethodConstants.Impinj_ShortRange
                            bResult = True
                    End Select

                    If (bResult) Then
                        If (Not oQTConfig Is Nothing) Then
                            oResult = New ProtectTagPrivacy.ProtectTagWithQTConfigResult(m_oCurrentTag, oProtectMethod, oQTConfig)
                        Else
                            oResult = New ProtectTagPrivacy.ProtectTagResult(m_oCurrentTag, oProtectMethod)
                        End If
                    End If
                End If
            End If
        End If

        Return oResult
    End Function

    ''' <summary>
    ''' Appends two bytes after the password/XEPC header: the value 2, then the chosen option. ReDim
    ''' Preserve grows the array by exactly two while keeping the header, so a 10-byte header
    ''' becomes 12 bytes.
    ''' </summary>
    Public Function ProtectTagPrivacy(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal bProtectOption As ProtectTagPrivacy.ProtectTagOptionConstants) As ProtectTagPrivacy.ProtectTagResult
        Dim oResult As ProtectTagPrivacy.ProtectTagResult
        Dim iParamLength As Integer, bParams As Byte() = Nothing
        oResult = Nothing
        If (MakePasswordWithXEPCHeader(bParams, iParamLength, szAccessPassword, szEPC, m_bXEPCExternFlag)) Then
            ReDim Preserve bParams(iParamLength + 2 - 1)
            bParams(iParamLength) = 2
            bParams(iParamLength + 1) = bProtectOption
            oResult = ProtectTagPrivacy(bParams)
        End If

        Return oResult
    End Function

    Public Function ProtectTagPrivacy(ByVal bProtectOption As ProtectTagPrivacy.ProtectTagOptionConstants) As ProtectTagPrivacy.ProtectTagResult
        ' Shorthand that uses the all-zero password text and PREVIOUS_EPC. The target is the tag
        ' that PREVIOUS_EPC selects within MakePasswordWithXEPCHeader.
        Return ProtectTagPrivacy("00000000", PREVIOUS_EPC, bProtectOption)
    End Function

    Public Function ProtectTagPrivacy(ByVal szAccessPassword As String, ByVal bProtectOption As ProtectTagPrivacy.ProtectTagOptionConstants) As ProtectTagPrivacy.ProtectTagResult
        ' Passes a Nothing EPC string. How the header treats a missing EPC is left to
        ' MakePasswordWithXEPCHeader.
        Return ProtectTagPrivacy(szAccessPassword, CStr(Nothing), bProtectOption)
    End Function

    Public Function ProtectTagPrivacy(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal bProtectOption As ProtectTagPrivacy.ProtectTagOptionConstants) As ProtectTagPrivacy.ProtectTagResult
        ' GetTagXEPC turns the TagInfo into the EPC text used for the header.
        Return ProtectTagPrivacy(szAccessPassword, GetTagXEPC(oTag), bProtectOption)
    End Function

    Public Function ProtectTagPrivacy(ByVal szAccessPassword As String, ByVal oProtectMethodList As List(Of ProtectTagPrivacy.IProtectCommandArgs)) As ProtectTagPrivacy.ProtectTagResult
        Return ProtectTagPrivacy(szAccessPassword, CStr(Nothing), oProtectMethodList)
    End Function

    Public Function ProtectTagPrivacy(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal oProtectMethodList As List(Of ProtectTagPrivacy.IProtectCommandArgs)) As ProtectTagPrivacy.ProtectTagResult
        Return ProtectTagPrivacy(szAccessPassword, GetTagXEPC(oTag), oProtectMethodList)
    End Function

    ''' <summary>
    ''' Returns Nothing without any query when the list is Nothing or empty. Otherwise the list is
    ''' copied to an array for the ParamArray overload.
    ''' </summary>
    Public Function ProtectTagPrivacy(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal oProtectMethodList As List(Of ProtectTagPrivacy.IProtectCommandArgs)) As ProtectTagPrivacy.ProtectTagResult
        Dim oResult As ProtectTagPrivacy.ProtectTagResult = Nothing
        If ((Not oProtectMethodList Is Nothing) AndAlso (0 < oProtectMethodList.Count)) Then
            oResult = ProtectTagPrivacy(szAccessPassword, szEPC, oProtectMethodList.ToArray())
        End If

        Return oResult
    End Function

    Public Function ProtectTagPrivacy(ByVal szAccessPassword As String, ByVal ParamArray oProtectMethods() As ProtectTagPrivacy.IProtectCommandArgs) As ProtectTagPrivacy.ProtectTagResult
        Return ProtectTagPrivacy(szAccessPassword, CStr(Nothing), oProtectMethods)
    End Function

    Public Function ProtectTagPrivacy(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal ParamArray oProtectMethods() As ProtectTagPrivacy.IProtectCommandArgs) As ProtectTagPrivacy.ProtectTagResult
        Return ProtectTagPrivacy(szAccessPassword, GetTagXEPC(oTag), oProtectMethods)
    End Function

    ''' <summary>
    ''' Concatenates the header with each argument's GetArgumentBytes in array order, then sends the
    ''' whole thing. A ParamArray called with no arguments arrives as an empty array, not Nothing,
    ''' so only the header is sent in that case.
    ''' </summary>
    Public Function ProtectTagPrivacy(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal ParamArray oProtectMethods() As ProtectTagPrivacy.IProtectCommandArgs) As ProtectTagPrivacy.ProtectTagResult
        Dim oResult As ProtectTagPrivacy.ProtectTagResult = Nothing
        If (Not oProtectMethods Is Nothing) Then
            Dim bParams As Byte() = Nothing
            Dim iParamLength As Integer = 0
            oResult = Nothing
            If (MakePasswordWithXEPCHeader(bParams, iParamLength, szAccessPassword, szEPC, m_bXEPCExternFlag)) Then
                Dim oParamList As New List(Of Byte)
                oParamList.AddRange(bParams)
                For Each oNextArgs As ProtectTagPrivacy.IProtectCommandArgs In oProtectMethods
                    oParamList.AddRange(oNextArgs.GetArgumentBytes())
                Next
                bParams = Nothing
                bParams = oParamList.ToArray()
                oResult = ProtectTagPrivacy(bParams)
            End If
        End If

        Return oResult
    End Function

#Region "SET Hopping"
    ''' <summary>
    ''' Sends the 3-byte payload [2, 0, mode] under UE600_CMD_TEST. Only the low 8 bits of the mode
    ''' are kept, so a mode value of &amp;H105 would send &amp;H05.
    ''' </summary>
    Public Function SetHoppingMode(ByVal iMode As HoppingModeConstaints) As Boolean
        Dim bParams(2) As Byte
        bParams(0) = 2
        bParams(1) = 0
        bParams(2) = CByte(iMode And &HFF)

        Return m_oGNetPlus.Query(UE600_CMD_TEST, bParams, -1, 0, 0, 0, -1)
    End Function
#End Region

#Region "Block Write"

    ''' <summary>
    ''' Loads bBuffer into the device's block buffer. The buffer is split into chunks of at most 250
    ''' bytes, and each chunk is sent as a BLOCK_COMMAND_CODE command in one QueryEx batch. The
    ''' summary reply is then decoded into an error count, an error index and a CRC, and that CRC is
    ''' checked against a CRC computed locally over the whole buffer.
    ''' </summary>
    Public Function BlockBuffer(ByVal bBuffer As Byte()) As BlockBufferResult
        Dim oBlockBufferList As New List(Of GNetPlus.GNetPlusCommand)

        Dim iBufferLen As Integer = 0
        If (Not bBuffer Is Nothing) Then
            iBufferLen = bBuffer.Length
        End If

        ' A Nothing or empty buffer sends a single [sub-function, 0] command with no address or
        ' data.
        If (0 >= iBufferLen) Then
            Dim bCommandValue(1) As Byte
            bCommandValue(0) = BLOCK_COMMAND_SUB_FUNCTION_BLOCK_BUFFER
            bCommandValue(1) = 0

            oBlockBufferList.Add(New GNetPlus.GNetPlusCommand(BLOCK_COMMAND_CODE, bCommandValue))
        Else
            Dim iCopyByteLen, iEePromAddress As Integer
            Dim iBytePos, iCopyAvailableByteLen As Integer
            ' Each pass takes up to 250 bytes. A 501-byte buffer gives chunks at byte 0 (250
            ' bytes), byte 250 (250 bytes) and byte 500 (1 byte).
            For iBytePos = 0 To (iBufferLen - 1) Step 250
                iCopyAvailableByteLen = iBufferLen - iBytePos
                If (250 < iCopyAvailableByteLen) Then
                    iCopyAvailableByteLen = 250
                End If

                ' Rounds an odd chunk up to an even byte count so the payload fills whole 16-bit
                ' words. The 1-byte last chunk is sized for 2 data bytes, and the extra byte stays
                ' zero.
                iCopyByteLen = iCopyAvailableByteLen + (iCopyAvailableByteLen And 1)

                ' The array holds a 4-byte prefix (sub-function, flag, 16-bit address) plus the
                ' rounded data length. The 1-byte chunk therefore needs a 6-byte array.
                Dim bCommandValue(3 + iCopyByteLen) As Byte
                bCommandValue(0) = BLOCK_COMMAND_SUB_FUNCTION_BLOCK_BUFFER
                bCommandValue(1) = 0
                ' Byte 1 holds the no-reply flag only for a full 250-byte chunk; shorter chunks
                ' leave it 0.
                If (250 = iCopyAvailableByteLen) Then
                    bCommandValue(1) = BLOCK_COMMAND_SUB_FUNCTION_NO_REPLY_FLAG
                End If

                ' The address is in words, so it is the byte position halved. Chunks at bytes 0,
                ' 250 and 500 are addressed at words 0, 125 (00 7D) and 250 (00 FA).
                iEePromAddress = iBytePos >> 1
                bCommandValue(2) = CByte((iEePromAddress >> 8) And &HFF)
                bCommandValue(3) = CByte(iEePromAddress And &HFF)

                ' Copies only the real bytes, not the rounded length. Any pad byte stays at the
                ' array's default of 0.
                Array.Copy(bBuffer, iBytePos, bCommandValue, 4, iCopyAvailableByteLen)
                oBlockBufferList.Add(New GNetPlus.GNetPlusCommand(BLOCK_COMMAND_CODE, bCommandValue))
            Next
        End If

        Dim oResult As BlockBufferResult = Nothing
        Dim bResult As Byte() = Nothing
        Dim iResultOffset As Integer = 0

        Dim iErrorCode As UM800LErrorCode = UM800LErrorCode.UNKNOWN
        Dim bQueryResult As Boolean = m_oGNetPlus.QueryEx(oBlockBufferList.ToArray)

        ' A reply can be present even when QueryEx reports failure. In that case byte 0 of the
        ' reply carries the device's error code and the summary fields start one byte later.
        If (m_oGNetPlus.GetReplyValue(bResult, -1, 0)) Then

            iErrorCode = UM800LErrorCode.SUCCESS
            If (Not bQueryResult) Then
                iResultOffset = 1
                iErrorCode = CType(bResult(0), UM800LErrorCode)
            End If


            ' Requires exactly three 16-bit big-endian fields after the optional error byte: 6
            ' bytes on success, or 7 with the error byte. Any other length falls through to the
            ' error-only result below.
            If ((iResultOffset + 6) = bResult.Length) Then

                Dim iBufferCRCValue As Integer = -1
                ' Without a buffer the expected CRC stays −1, and the comparison below is skipped,
                ' so a BlockBuffer() call never gets a CRC error.
                If (Not bBuffer Is Nothing) Then
                    ' Uses GNetPlusCRC16 over the whole original buffer starting at &HFFFF, not
                    ' over the chunked and padded payloads. It must therefore match the CRC the
                    ' device computes on the unpadded data.
                    iBufferCRCValue = GNetPlus.GNetPlusCRC16(bBuffer, 0, bBuffer.Length, &HFFFF)
                End If

                Dim iErrorCount As Integer = CInt(bResult(iResultOffset)) << 8 Or bResult(iResultOffset + 1)
                Dim iErrorIndex As Integer = (CInt(bResult(iResultOffset + 2)) << 8) Or bResult(iResultOffset + 3)
                Dim iBufferCRCResult As Integer = (CInt(bResult(iResultOffset + 4)) << 8) Or bResult(iResultOffset + 5)

                ' A CRC mismatch only replaces the error code. The device's count, index and CRC
                ' are still returned, so callers can see the value it reported.
                If ((iBufferCRCResult <> iBufferCRCValue) AndAlso (Not bBuffer Is Nothing)) Then
                    iErrorCode = UM800LErrorCode.GNETPLUS_GNETCHKERR
                End If

                oResult = New BlockBufferResult(iErrorCode, iErrorCount, iErrorIndex, iBufferCRCResult)
            End If
        End If

        ' Reached when there was no reply, or when the reply length was wrong. The error code is
        ' also stored as the link's last error, and the three numeric fields are −1. With no
        ' reply, the code stays UNKNOWN.
        If (oResult Is Nothing) Then
            m_oGNetPlus.SetLastErrorCode(iErrorCode)
            oResult = New BlockBufferResult(iErrorCode, -1, -1, -1)
        End If

        Return oResult
    End Function

    ''' <summary>
    ''' Sends the single empty buffer command and returns its summary.
    ''' </summary>
    Public Function BlockBuffer() As BlockBufferResult
        Return BlockBuffer(Nothing)
    End Function

#Region "Block Write Result"

    ''' <summary>
    ''' Writes one bank range with no password or EPC and a block size of 0. It wraps the data in a
    ''' BlockWriteBufferData so that every overload ends in the same packing method.
    ''' </summary>
    Public Function BlockWrite(ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal bBankDatas As Byte()) As BlockWriteResult
        Return BlockWrite(CStr(Nothing), CStr(Nothing), 0, New Gen2.MemBankData() {New UM800L.BlockWriteBufferData(bMemBank, iStartWordAddress, bBankDatas)})
    End Function

    ''' <summary>
    ''' Range variant with no data of its own: the entry refers to words already in the block
    ''' buffer, starting at iBufferWordOffset.
    ''' </summary>
    Public Function BlockWrite(ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal iBufferWordOffset As Integer) As BlockWriteResult
        Return BlockWrite(CStr(Nothing), CStr(Nothing), 0, New Gen2.MemBankData() {New UM800L.BlockWriteBufferData(bMemBank, iStartWordAddress, iWordLength, iBufferWordOffset)})
    End Function

    ''' <summary>
    ''' Uses write spacing time 0 and passes the list on.
    ''' </summary>
    Public Function BlockWrite(ByVal bOneBlockWords As Byte, ByVal oBlockWriteDataList As List(Of Gen2.MemBankData)) As BlockWriteResult
        Return BlockWrite(bOneBlockWords, 0, oBlockWriteDataList)
    End Function

    ''' <summary>
    ''' Copies the list to an array, or passes Nothing when the list is Nothing, which makes the
    ''' main overload return a PARAMETER error.
    ''' </summary>
    Public Function BlockWrite(ByVal bOneBlockWords As Byte, ByVal bWriteSpacingTime As BlockWriteSpacingTimeConstants, ByVal oBlockWriteDataList As List(Of Gen2.MemBankData)) As BlockWriteResult
        Dim oParams As Gen2.MemBankData() = Nothing
        If (Not oBlockWriteDataList Is Nothing) Then
            oParams = oBlockWriteDataList.ToArray()
        End If
        Return BlockWrite(Nothing, Nothing, bOneBlockWords, bWriteSpacingTime, oParams)
    End Function
#Region "Block Write With AccessPassword"
    ''' <summary>
    ''' Adds the password and EPC to the header and uses block size 0.
    ''' </summary>
    Public Function BlockWrite(ByVal AccessPassword As String, ByVal EPC As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal bBankDatas As Byte()) As BlockWriteResult
        Return BlockWrite(AccessPassword, EPC, 0, New Gen2.MemBankData() {New UM800L.BlockWriteBufferData(bMemBank, iStartWordAddress, bBankDatas)})
    End Function

    ''' <summary>
    ''' Password and EPC form that reads its data from the block buffer.
    ''' </summary>
    Public Function BlockWrite(ByVal AccessPassword As String, ByVal EPC As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal iBufferWordOffset As Integer) As BlockWriteResult
        Return BlockWrite(AccessPassword, EPC, 0, New Gen2.MemBankData() {New UM800L.BlockWriteBufferData(bMemBank, iStartWordAddress, iWordLength, iBufferWordOffset)})
    End Function

    ''' <summary>
    ''' Resolves the tag to its XEPC text with GetTagXEPC before packing.
    ''' </summary>
    Public Function BlockWrite(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal bBankDatas As Byte()) As BlockWriteResult
        Return BlockWrite(AccessPassword, GetTagXEPC(oTag), 0, New Gen2.MemBankData() {New UM800L.BlockWriteBufferData(bMemBank, iStartWordAddress, bBankDatas)})
    End Function

    ''' <summary>
    ''' Tag-addressed form that uses the block buffer.
    ''' </summary>
    Public Function BlockWrite(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal iBufferWordOffset As Integer) As BlockWriteResult
        Return BlockWrite(AccessPassword, GetTagXEPC(oTag), 0, New Gen2.MemBankData() {New UM800L.BlockWriteBufferData(bMemBank, iStartWordAddress, iWordLength, iBufferWordOffset)})
    End Function

    ''' <summary>
    ''' Same as the password/EPC form, but with an explicit block size in words.
    ''' </summary>
    Public Function BlockWrite(ByVal AccessPassword As String, ByVal EPC As String, ByVal bOneBlockWords As Byte, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal bBankDatas As Byte()) As BlockWriteResult
        Return BlockWrite(AccessPassword, EPC, bOneBlockWords, New Gen2.MemBankData() {New UM800L.BlockWriteBufferData(bMemBank, iStartWordAddress, bBankDatas)})
    End Function

    ''' <summary>
    ''' Block buffer form with an explicit block size.
    ''' </summary>
    Public Function BlockWrite(ByVal AccessPassword As String, ByVal EPC As String, ByVal bOneBlockWords As Byte, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal iBufferWordOffset As Integer) As BlockWriteResult
        Return BlockWrite(AccessPassword, EPC, bOneBlockWords, New Gen2.MemBankData() {New UM800L.BlockWriteBufferData(bMemBank, iStartWordAddress, iWordLength, iBufferWordOffset)})
    End Function

    ''' <summary>
    ''' Tag-addressed form with an explicit block size and its own data.
    ''' </summary>
    Public Function BlockWrite(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bOneBlockWords As Byte, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal bBankDatas As Byte()) As BlockWriteResult
        Return BlockWrite(AccessPassword, GetTagXEPC(oTag), bOneBlockWords, New Gen2.MemBankData() {New UM800L.BlockWriteBufferData(bMemBank, iStartWordAddress, bBankDatas)})
    End Function

    ''' <summary>
    ''' Tag-addressed block buffer form with an explicit block size.
    ''' </summary>
    Public Function BlockWrite(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bOneBlockWords As Byte, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal iBufferWordOffset As Integer) As BlockWriteResult

        Return BlockWrite(AccessPassword, GetTagXEPC(oTag), bOneBlockWords, New Gen2.MemBankData() {New UM800L.BlockWriteBufferData(bMemBank, iStartWordAddress, iWordLength, iBufferWordOffset)})
    End Function

    ''' <summary>
    ''' Resolves the tag, then forwards the list.
    ''' </summary>
    Public Function BlockWrite(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bOneBlockWords As Byte, ByVal oBlockWriteDataList As List(Of Gen2.MemBankData)) As BlockWriteResult
        Return BlockWrite(AccessPassword, GetTagXEPC(oTag), bOneBlockWords, oBlockWriteDataList)
    End Function

    ''' <summary>
    ''' Resolves the tag, then forwards the entries.
    ''' </summary>
    Public Function BlockWrite(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bOneBlockWords As Byte, ByVal ParamArray oBlockWriteDatas As Gen2.MemBankData()) As BlockWriteResult
        Return BlockWrite(AccessPassword, GetTagXEPC(oTag), bOneBlockWords, oBlockWriteDatas)
    End Function

    ''' <summary>
    ''' A Nothing list becomes a Nothing array, which ends in the PARAMETER result.
    ''' </summary>
    Public Function BlockWrite(ByVal AccessPassword As String, ByVal EPC As String, ByVal bOneBlockWords As Byte, ByVal oBlockWriteDataList As List(Of Gen2.MemBankData)) As BlockWriteResult
        Dim oParams As Gen2.MemBankData() = Nothing
        If (Not oBlockWriteDataList Is Nothing) Then
            oParams = oBlockWriteDataList.ToArray()
        End If
        Return BlockWrite(AccessPassword, EPC, bOneBlockWords, oParams)
    End Function

    ''' <summary>
    ''' Forwards with write spacing time 0.
    ''' </summary>
    Public Function BlockWrite(ByVal AccessPassword As String, ByVal EPC As String, ByVal bOneBlockWords As Byte, ByVal ParamArray oBlockWriteDatas As Gen2.MemBankData()) As BlockWriteResult
        Return BlockWrite(AccessPassword, EPC, bOneBlockWords, 0, oBlockWriteDatas)
    End Function

    ''' <summary>
    ''' Packs header, BLOCK_WRITE sub-function, block size and spacing time, then for each entry
    ''' adds bank, 16-bit start word, 16-bit word length, and either the data or a 16-bit buffer
    ''' offset. All multi-byte fields are big-endian. For example, bank 3 at word &amp;H0102 with 2
    ''' words of inline data adds 03 01 02 00 02 followed by 4 data bytes.
    ''' </summary>
    Public Function BlockWrite(ByVal AccessPassword As String, ByVal EPC As String, ByVal bOneBlockWords As Byte, ByVal bWriteSpacingTime As BlockWriteSpacingTimeConstants, ByVal ParamArray oBlockWriteDatas As Gen2.MemBankData()) As BlockWriteResult
        Dim iErrorCode As UM800LErrorCode
        Dim oResult As BlockWriteResult = Nothing


        ' Stays PARAMETER when the entry array is Nothing or the password/EPC header cannot be
        ' built, because no query is made in those cases.
        iErrorCode = UM800LErrorCode.PARAMETER

        If (Not oBlockWriteDatas Is Nothing) Then
            Dim iParamLength As Integer = 0
            Dim bParams As Byte() = Nothing

            If (MakePasswordWithXEPCHeader(bParams, iParamLength, AccessPassword, EPC, m_bXEPCExternFlag)) Then
                Dim oParamsList As New List(Of Byte)
                oParamsList.AddRange(bParams)
                oParamsList.Add(BLOCK_COMMAND_SUB_FUNCTION_BLOCK_WRITE)
                oParamsList.Add(bOneBlockWords)

                oParamsList.Add(bWriteSpacingTime)
                ' Each entry is taken as a BlockWriteBufferData, so the members used below are
                ' read from that type.
                For Each oBlockWriteData As BlockWriteBufferData In oBlockWriteDatas

                    With oBlockWriteData
                        Dim bMemBank As Gen2.MemBank = .MemBank
                        Dim iMemWordAddress As Integer = .StartWordAddress
                        Dim iWordLength As Integer = .WordLength
                        Dim bDatas As Byte() = .BankDatas
                        Dim iBufferOffset As Integer = -1

                        If (TypeOf oBlockWriteData Is BlockWriteBufferData) Then
                            With oBlockWriteData
                                ' When the entry uses the block buffer, &H40 is ORed into the bank
                                ' byte and the buffer word offset is sent instead of data. Inline
                                ' data, when present, still takes precedence when the bytes are
                                ' added below.
                                If (.IsUseBlockBuffer) Then
                                    iBufferOffset = .BufferWordOffset
                                    bMemBank = CType(&H40, Gen2.MemBank) Or bMemBank
                                End If
                            End With
                        End If

                        With oParamsList
                            .Add(bMemBank)
                            .Add(CByte((iMemWordAddress >> 8) And &HFF))
                            .Add(CByte(iMemWordAddress And &HFF))

                            .Add(CByte((iWordLength >> 8) And &HFF))
                            .Add(CByte(iWordLength And &HFF))

                            ' With no data and no buffer use, the offset stays −1 and goes out as
                            ' FF FF.
                            If (Not bDatas Is Nothing) Then
                                .AddRange(bDatas)
                            Else
                                .Add(CByte((iBufferOffset >> 8) And &HFF))
                                .Add(CByte(iBufferOffset And &HFF))
                            End If

                        End With
                    End With
                Next
                ' A failed query gives the NAK's code, mapped as LastErrorCode. A successful one starts
                ' from UNKNOWN until a tag info reply is read.
                If (m_oGNetPlus.Query(BLOCK_COMMAND_CODE, oParamsList.ToArray, -1, 0, 0, 0, -1)) Then

                    iErrorCode = UM800LErrorCode.UNKNOWN
                    ' The tag-info reply supplies the device's error code. A 6-byte body carries
                    ' the bank in byte 1, the start word in bytes 2–3 and the word length in bytes
                    ' 4–5, all big-endian.
                    Dim oReplyBuffer As ReplyWithTagInfoBuffer = GetReplyWithTagInfo()
                    If (Not oReplyBuffer Is Nothing) Then

                        iErrorCode = oReplyBuffer.ErrorCode

                        ' Any other body size keeps the reply's error code but leaves the result
                        ' to be built from the code alone below.
                        If ((6 = oReplyBuffer.GetSize)) Then

                            Dim bReplyBytes As Byte() = oReplyBuffer.Buffer

                            Dim bMemBank As Gen2.MemBank = bReplyBytes(0)
                            bMemBank = bReplyBytes(1)

                            Dim iMemWordAddress As Integer = (CInt(bReplyBytes(2)) << 8) Or bReplyBytes(3)
                            Dim iWordLength As Integer = (CInt(bReplyBytes(4)) << 8) Or bReplyBytes(5)

                            oResult = New BlockWriteResult(CType(iErrorCode, Integer), bMemBank, iMemWordAddress, iWordLength)
                        End If
                    End If
                Else
                    ' Turns the link's last error into a UM800LErrorCode through
                    ' ToUM800LErrorCode.
                    iErrorCode = ToUM800LErrorCode(m_oGNetPlus.LastErrorCode, True)
                End If
            End If
        End If

        ' Any path without a decoded 6-byte reply returns a result that carries only the error
        ' code.
        If (oResult Is Nothing) Then
            oResult = New BlockWriteResult(iErrorCode)
        End If

        Return oResult
    End Function
#End Region
#End Region
#End Region

#Region "Extra Commands"


#Region "Multi Result Class"
    ''' <summary>
    ''' One memory bank outcome with its error code. It is built through MultiResultItemData, so the
    ''' raw bank byte, the data and the length are normalized before the base MemBankData is set up.
    ''' </summary>
    <DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}, Result: {ErrorCode}")> _
    Public Class MultiResultItem
        Inherits Gen2.MemBankData(Of UM800L.ResultMemBank)

        ''' <summary>
        ''' 0 is SUCCESS
        ''' </summary>
        Public ReadOnly ErrorCode As UM800LErrorCode
        ''' <summary>
        ''' Looks up the display name for ErrorCode through UM800LErrorCodeToName.
        ''' </summary>
        Public ReadOnly Property ErrorCodeName As String
            Get
                Return UM800LErrorCodeToName(ErrorCode)
            End Get
        End Property


        ''' <summary>
        ''' True only for SUCCESS. Any other code, including UNKNOWN, counts as failure.
        ''' </summary>
        Public ReadOnly Property IsSuccess As Boolean
            Get
                Return (ErrorCode = UM800LErrorCode.SUCCESS)
            End Get
        End Property

        ''' <summary>
        ''' Computes every base-class argument first, because a VB constructor must call MyBase.New
        ''' as its first statement and cannot adjust the values beforehand.
        ''' </summary>
        Protected Class MultiResultItemData
            Public ReadOnly MemBank As Gen2.MemBank, IsValid As Boolean, StartWordAddress As Integer, WordLength As Integer, BankDatas As Byte(), IsLocked As Boolean, IsEndOfMemBank As Boolean
            Public ReadOnly ErrorCode As UM800LErrorCode

            Public Sub New(ByVal bMemBank As Gen2.MemBank, ByVal bIsValid As Boolean, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal bBankDatas As Byte(), ByVal bIsLocked As Boolean, ByVal bIsEndOfMemBank As Boolean, ByVal iErrorCode As UM800LErrorCode)

                ' Bank &HFF marks an item that carries only an error. Address, length, data and
                ' flags are reset so that no range is reported.
                If (bMemBank = &HFF) Then
                    iStartWordAddress = -1
                    iWordLength = 0
                    bBankDatas = Nothing
                    bIsLocked = False
                    bIsEndOfMemBank = False
                Else
                    ' When the lock flag is set, IsLocked is set and the &HDF mask is applied. The
                    ' end-of-bank flag is handled the same way with &HBF, which leaves the plain
                    ' bank value.
                    If ((bMemBank And CType(MEM_BANK_LOCK_FLAG, Gen2.MemBank)) <> 0) Then
                        bIsLocked = True
                        bMemBank = bMemBank And CType(&HDF, Gen2.MemBank)
                    End If

                    If ((bMemBank And CType(MEM_BANK_END_OF_DATA_FLAG, Gen2.MemBank)) <> 0) Then
                        bIsEndOfMemBank = True
                        bMemBank = bMemBank And CType(&HBF, Gen2.MemBank)
                    End If

                    ' When data is given, the word length comes from the data size and ignores the
                    ' length argument. An odd byte count is padded with a zero byte, so 5 bytes
                    ' become 6 bytes and 3 words.
                    If (Not bBankDatas Is Nothing) Then
                        iWordLength = 0
                        Dim iByteLen As Integer = bBankDatas.Length

                        If ((iByteLen And 1) <> 0) Then
                            iByteLen += 1
                            ReDim Preserve bBankDatas(iByteLen - 1)

                        End If

                        iWordLength = iByteLen >> 1
                    End If

                    ' Negative addresses and lengths are clamped to 0 so the base class never gets
                    ' a negative range.
                    If (0 > iStartWordAddress) Then
                        iStartWordAddress = 0
                    End If

                    If (0 > iWordLength) Then
                        iWordLength = 0
                    End If

                End If

                ' Any nonzero error code forces IsValid to False, whatever the caller passed.
                If (0 <> iErrorCode) Then
                    bIsValid = False
                End If


                MemBank = bMemBank
                IsValid = bIsValid
                StartWordAddress = iStartWordAddress

                WordLength = iWordLength


                BankDatas = bBankDatas

                IsLocked = bIsLocked
                IsEndOfMemBank = bIsEndOfMemBank

                ErrorCode = iErrorCode

            End Sub

        End Class


        ''' <summary>
        ''' Hands the normalized values to the base class, casting the bank to ResultMemBank. The
        ''' error code is kept separately on this item.
        ''' </summary>
        Protected Sub New(ByVal oItemData As MultiResultItemData)
            MyBase.New(CType(oItemData.MemBank, UM800L.ResultMemBank), oItemData.IsValid, oItemData.StartWordAddress, oItemData.WordLength, oItemData.BankDatas, oItemData.IsLocked, oItemData.IsEndOfMemBank)
            ErrorCode = oItemData.ErrorCode
        End Sub


        ''' <summary>
        ''' Creates the normalized data with IsValid True and both flags False. The error code and
        ''' the raw bank byte can still change those values.
        ''' </summary>
        Protected Sub New(ByVal bMemBank As UM800L.ResultMemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal bBankDatas As Byte(), ByVal iErrorCode As UM800LErrorCode)
            Me.New(New MultiResultItemData(bMemBank, True, iStartWordAddress, iWordLength, bBankDatas, False, False, iErrorCode))
        End Sub

        ''' <summary>
        ''' Range-only success item with no data.
        ''' </summary>
        Public Sub New(ByVal bMemBank As UM800L.ResultMemBank, ByVal iStartWordAddress As Integer, ByVal WordLength As Integer)
            Me.New(bMemBank, iStartWordAddress, WordLength, Nothing, UM800LErrorCode.SUCCESS)
        End Sub
        ''' <summary>
        ''' Success item whose word length is derived from the data, so the 0 passed here is
        ''' replaced.
        ''' </summary>
        Public Sub New(ByVal bMemBank As UM800L.ResultMemBank, ByVal StartWordAddress As Integer, ByVal bBankDatas As Byte())
            Me.New(bMemBank, StartWordAddress, 0, bBankDatas, UM800LErrorCode.SUCCESS)
        End Sub

        ''' <summary>
        ''' Range item that carries a given error code.
        ''' </summary>
        Public Sub New(ByVal bMemBank As UM800L.ResultMemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal iErrorCode As UM800LErrorCode)
            Me.New(bMemBank, iStartWordAddress, iWordLength, Nothing, iErrorCode)
        End Sub

        ''' <summary>
        ''' Data item with an error code; its length comes from the data.
        ''' </summary>
        Public Sub New(ByVal bMemBank As UM800L.ResultMemBank, ByVal iStartWordAddress As Integer, ByVal bBankDatas As Byte(), ByVal iErrorCode As UM800LErrorCode)
            Me.New(bMemBank, iStartWordAddress, 0, bBankDatas, iErrorCode)
        End Sub

        ''' <summary>
        ''' Error-only item: bank &amp;HFF makes the data class reset the address, length and data.
        ''' </summary>
        Public Sub New(ByVal iErrorCode As UM800LErrorCode)
            Me.New(CType(&HFF, UM800L.ResultMemBank), 0, 0, Nothing, iErrorCode)
        End Sub

    End Class

    Partial Public Class MultiResultList
        Inherits List(Of MultiResultItem)

        ''' <summary>
        ''' Tag the results belong to. It is Nothing when the list was made with the parameterless
        ''' constructor.
        ''' </summary>
        Public ReadOnly TagInfo As TagInfo

        Public Sub New()
            TagInfo = Nothing
        End Sub

        Public Sub New(ByVal oTagInfo As TagInfo)
            TagInfo = oTagInfo
        End Sub

        ''' <summary>
        ''' Parses the EPC text into a TagInfo through TagInfo.Parse.
        ''' </summary>
        Public Sub New(ByVal szEPC As String)
            Me.New(UM800LLibrary.TagInfo.Parse(szEPC))
        End Sub

        ''' <summary>
        ''' Byte form of the same parse.
        ''' </summary>
        Public Sub New(ByVal bEPCs As Byte())
            Me.New(UM800LLibrary.TagInfo.Parse(bEPCs))
        End Sub

        ''' <summary>
        ''' Returns a new array copied from the list, so changing the array does not change the
        ''' list.
        ''' </summary>
        Public Shadows ReadOnly Property Item As MultiResultItem()
            Get
                Return ToArray()
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when there is no TagInfo, instead of failing on a Nothing reference.
        ''' </summary>
        Public ReadOnly Property EPC As Gen2.EPCInfo
            Get
                Dim oEPCInfo As Gen2.EPCInfo = Nothing

                If (Not TagInfo Is Nothing) Then
                    oEPCInfo = TagInfo.EPCInfo
                End If

                Return oEPCInfo
            End Get
        End Property

        ''' <summary>
        ''' All Is Success
        ''' </summary>
        Public ReadOnly Property IsSuccess As Boolean
            Get
                ' Starts as False, so an empty list reports False. It becomes True only when every
                ' item has code 0, and the loop stops at the first nonzero code.
                Dim bResult As Boolean
                If (Count > 0) Then
                    bResult = True
                    For Each oTagMemBank As MultiResultItem In Me
                        If (0 <> oTagMemBank.ErrorCode) Then
                            bResult = False
                            Exit For
                        End If
                    Next
                End If

                Return bResult
            End Get
        End Property

        ''' <summary>
        ''' Collects, in list order, the items whose code equals the given one into a new
        ''' TagMemBankList. The list is empty when nothing matches.
        ''' </summary>
        Public Function GetErrorList(ByVal ErrorCode As UM800L.UM800LErrorCode) As Gen2.TagMemBankList
            Dim oErrorList As New Gen2.TagMemBankList

            If (Count > 0) Then
                For Each oRes As MultiResultItem In Me
                    If (ErrorCode = oRes.ErrorCode) Then
                        oErrorList.Add(oRes)
                    End If
                Next
            End If

            Return oErrorList
        End Function
    End Class
#End Region

#End Region

End Class
