Option Explicit On
Option Strict On


Partial Public Class UM800L
    Inherits System.ComponentModel.Component

#Region "Event declarations"
#End Region 'Event declarations

#Region "Constants"
#End Region 'Constants

#Region "Variables"
#End Region 'Variables

#Region "Multi command functions"
    ''' <summary>
    ''' 用優化過的GEN2指令來讀取Tag值
    ''' </summary>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="EPC">指定Tag的EPC，如果是傳null或空字串則會忽略範圍過濾功能</param>
    ''' <param name="TagMemBankList">指定要讀取的資料清單</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MultiReadTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        ' Builds one request for function 59: the password/EPC header, then one 5-byte record per
        ' requested block. It turns the replies into a MultiResultList. Data replies for one bank
        ' at back-to-back word addresses are joined into a single item. Lock replies and NAK
        ' replies each become their own item. A failure that leaves nothing to parse becomes one
        ' item carrying LastErrorCode.
        Dim bSuccess As Boolean = False
        Dim oResults As MultiResultList = Nothing
        Dim iMemBankValue As Integer
        With (m_oGNetPlus)
            Dim iLen As Integer
            Dim bBuffer() As Byte
            Dim iParamCount As Integer = 0
            ' The record loop below writes starting at index iParamCount and grows bBuffer from
            ' there, so it relies on this call to fill bBuffer with the header and set iParamCount
            ' to the header's byte count. When this returns False, nothing is built or sent.
            bSuccess = MakePasswordWithXEPCHeader(bBuffer, iParamCount, AccessPassword, EPC, m_bXEPCExternFlag)
            If bSuccess = True Then
                If Not TagMemBankList Is Nothing Then
                    Dim iBankCnt As Integer = TagMemBankList.Length
                    If iBankCnt > 0 Then
                        ' Every block takes exactly five bytes: the bank, the start word address
                        ' high then low, and the word length high then low. Example: a 6-byte
                        ' header with 2 blocks gives indexes 0..15, a 16-byte buffer.
                        ReDim Preserve bBuffer(iParamCount + (iBankCnt * 5) - 1)
                        For Each Block As Gen2.MemBankData In TagMemBankList
                            ' A bank outside 0..3 ends the loop with bSuccess False. The partly
                            ' filled buffer is then dropped, no query is sent, and the result
                            ' holds only the LastErrorCode item.
                            If Block.MemBank < 0 OrElse Block.MemBank > 3 Then
                                bSuccess = False
                                Exit For
                            End If
                            ' Negative values are rejected, but values above 65535 are not. Only
                            ' their low 16 bits reach the buffer through the masks below.
                            If Block.StartWordAddress < 0 OrElse Block.WordLength < 0 Then
                                bSuccess = False
                                Exit For
                            End If
                            bBuffer(iParamCount) = CByte(Block.MemBank)
                            ' Big-endian order. Example: StartWordAddress 258 (&H102) is written
                            ' as &H01 then &H02.
                            bBuffer(iParamCount + 1) = CByte((Block.StartWordAddress >> 8) And &HFF)
                            bBuffer(iParamCount + 2) = CByte(Block.StartWordAddress And &HFF)
                            bBuffer(iParamCount + 3) = CByte((Block.WordLength >> 8) And &HFF)
                            bBuffer(iParamCount + 4) = CByte(Block.WordLength And &HFF)
                            ' After the last valid block, iParamCount equals the buffer length
                            ' again.
                            iParamCount += 5
                        Next Block
                    End If
                End If
            End If
            ' Replies are parsed only when this call sent the query.
            Dim bIsQueried As Boolean = bSuccess
            If bSuccess = True Then
                ' Shrinks the buffer to the bytes actually written, which matters when the header
                ' builder handed back a longer array than it filled. When nothing extra is
                ' present, no resize happens.
                If iParamCount <> bBuffer.Length Then ReDim Preserve bBuffer(iParamCount - 1)
                ' Sends function 59 with the whole buffer, waiting up to
                ' MULTI_READ_TAG_REPLY_TIMEOUT. The replies are then read back through
                ' .GetReplyValuesCount and .GetReplyValues on m_oGNetPlus.
                bSuccess = QueryMultiReply(59, bBuffer, -1, 0, MULTI_READ_TAG_REPLY_TIMEOUT)
            End If
            ' The list is tied to m_oCurrentTag on both the error path and the parsing path.
            oResults = New MultiResultList(m_oCurrentTag)
            ' A query that was sent and reported failure, but still left two or more replies, is
            ' parsed anyway. Data read before the failure is then kept instead of being replaced
            ' by a single error item.
            If bSuccess = False AndAlso (Not bIsQueried OrElse .GetReplyValuesCount() <= 1) Then
                oResults.Add(New MultiResultItem(LastErrorCode))
            Else
                Dim bCode As Byte
                Dim iValue As Integer
                ' Run state for the block being assembled. iBankValue is its bank byte (-1 when
                ' there is none), iBankOffset its first word address, iBankLength the bytes
                ' gathered so far, and bBankBlocks those bytes.
                Dim iBankValue As Integer = -1
                Dim iBankOffset As Integer = 0
                Dim iBankLength As Integer = 0
                Dim bBankBlocks() As Byte = Nothing
                ' Replies are handled in arrival order; that order decides how runs are joined and
                ' split.
                For iIndex As Integer = 0 To .GetReplyValuesCount() - 1
                    bBuffer = Nothing
                    ' Each read starts from NAK rather than from the previous reply's code.
                    bCode = GNET_NAK
                    ' A reply that cannot be read, or that comes back with no byte array, is
                    ' skipped and adds no item.
                    If .GetReplyValues(iIndex, bCode, bBuffer, -1, 0) AndAlso Not bBuffer Is Nothing Then
                        If bCode = GNET_ACK Then
                            ' ACK replies shorter than five bytes are ignored. Byte 0 is the bank
                            ' byte and bytes 1-2 the big-endian word address. After that come
                            ' either a 16-bit lock value (lock flag set) or the data bytes.
                            If bBuffer.Length >= 5 Then
                                iValue = (CInt(bBuffer(1)) << 8) Or bBuffer(2)
                                iMemBankValue = bBuffer(0)
                                ' The pending data run is reported first so that items keep the
                                ' order of the replies. The lock item then records the raw bank
                                ' byte, the address and the lock value from bytes 3-4.
                                If (iMemBankValue And MEM_BANK_LOCK_FLAG) <> 0 Then
                                    'Lock_XX
                                    Dim iValueLock As Integer = (CInt(bBuffer(3)) << 8) Or bBuffer(4)
                                    If iBankValue <> -1 AndAlso Not bBankBlocks Is Nothing Then
                                        oResults.Add(New MultiResultItem(CType(CByte(iBankValue), ResultMemBank), iBankOffset, bBankBlocks))
                                        iBankValue = -1
                                        iBankOffset = 0
                                        iBankLength = 0
                                        bBankBlocks = Nothing
                                    End If
                                    oResults.Add(New MultiResultItem(CType(CByte(iMemBankValue), ResultMemBank), iValue, iValueLock))
                                Else
                                    ' A bank byte of &H81 produces no item and leaves the current
                                    ' run untouched.
                                    If Not bBuffer(0) = &H81 Then
                                        ' Data begins at byte 3, so the shortest accepted reply (5
                                        ' bytes) carries one word.
                                        iLen = bBuffer.Length - 3
                                        ' A reply extends the run only if its masked bank matches
                                        ' and its address is exactly the word after the run's end
                                        ' (byte count halved). Example: bank 3, offset 0, 4 bytes
                                        ' ends at word 2. A bank 3 reply at word 2 is appended,
                                        ' making 8 bytes. One at word 3, or for another bank,
                                        ' reports the run and starts a new one.
                                        If (iBankValue And MEM_BANK_BANKS_MASK) <> (iMemBankValue And MEM_BANK_BANKS_MASK) OrElse iValue <> (iBankOffset + (iBankLength >> 1)) Then
                                            If iBankValue <> -1 AndAlso Not bBankBlocks Is Nothing Then
                                                oResults.Add(New MultiResultItem(CType(CByte(iBankValue), ResultMemBank), iBankOffset, bBankBlocks))
                                            End If
                                            bBankBlocks = Nothing
                                            ' A new run keeps the full bank byte of its first
                                            ' reply. Matching above compares only the
                                            ' MEM_BANK_BANKS_MASK bits, so replies that differ in
                                            ' other bits still join it.
                                            iBankValue = iMemBankValue
                                            iBankOffset = iValue
                                            iBankLength = 0
                                        End If
                                        ' Grows the run buffer by this reply's data. At the start
                                        ' of a run bBankBlocks is Nothing, and ReDim Preserve
                                        ' creates it.
                                        ReDim Preserve bBankBlocks(iBankLength + iLen - 1)
                                        Array.Copy(bBuffer, 3, bBankBlocks, iBankLength, iLen)
                                        iBankLength += iLen
                                    End If
                                End If
                            End If
                        ElseIf bCode = GNET_NAK Then
                            ' A NAK closes any run being assembled, so data read before the error
                            ' is reported ahead of it.
                            If iBankLength > 0 Then
                                oResults.Add(New MultiResultItem(CType(CByte(iBankValue), ResultMemBank), iBankOffset, bBankBlocks))
                                bBankBlocks = Nothing
                                iBankLength = 0
                                iBankValue = -1
                            End If
                            ' NAK layouts: 4-5 bytes put the error code in byte 3. Six or more
                            ' bytes add a 16-bit size in bytes 3-4 and put the error code in byte
                            ' 5. A single byte is a general error code. Two- and three-byte NAKs
                            ' add nothing.
                            If bBuffer.Length >= 4 Then
                                Dim iAckSize As Integer = 0
                                iMemBankValue = bBuffer(0)
                                iValue = (CInt(bBuffer(1)) << 8) Or bBuffer(2)
                                Dim eErrorCode As UM800LErrorCode
                                If bBuffer.Length >= 6 Then
                                    iAckSize = (CInt(bBuffer(3)) << 8) Or bBuffer(4)
                                    eErrorCode = ToUM800LErrorCode(bBuffer(5))
                                Else
                                    eErrorCode = ToUM800LErrorCode(bBuffer(3))
                                End If
                                ' An error code that converts to 0 adds no item.
                                If eErrorCode <> 0 Then
                                    oResults.Add(New MultiResultItem(CType(CByte(iMemBankValue), ResultMemBank), iValue, iAckSize, eErrorCode))
                                End If
                            ElseIf bBuffer.Length = 1 Then
                                ' This error is not tied to a bank or an address.
                                oResults.Add(New MultiResultItem(ToUM800LErrorCode(bBuffer(0))))
                            End If
                        End If
                    End If
                Next
                ' Reports the final run, which no later reply closed.
                If Not bBankBlocks Is Nothing Then
                    oResults.Add(New MultiResultItem(CType(CByte(iBankValue), ResultMemBank), iBankOffset, bBankBlocks))
                End If
            End If
        End With
        Return oResults
    End Function


    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="bMemBank">指定要寫入的G2 memory bank</param>
    ''' <param name="iStartWordAdress">指定要寫入的起始word address</param>
    ''' <param name="bBankDatas">指定要寫入的資料</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As MultiResultList
        ' Uses direct write with no access password and no EPC filter. CStr(Nothing) types the
        ' null EPC as String, so the call binds to the EPC overload rather than the TagInfo one; a
        ' bare Nothing would make that choice ambiguous.
        Return MultiWriteTag(False, Nothing, CStr(Nothing), New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        ' With no arguments, ParamArray passes an empty array, so no blocks are added and at most
        ' the header is sent.
        Return MultiWriteTag(False, Nothing, CStr(Nothing), TagMemBankList)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        ' ToArray needs a list object. A Nothing list throws NullReferenceException before any
        ' command is built.
        Return MultiWriteTag(False, Nothing, CStr(Nothing), TagMemBankList.ToArray)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="bMemBank">指定要寫入的G2 memory bank</param>
    ''' <param name="iStartWordAdress">指定要寫入的起始word address</param>
    ''' <param name="bBankDatas">指定要寫入的資料</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As MultiResultList
        ' Same as the plain single-block form, except the access password is handed on to the
        ' header builder.
        Return MultiWriteTag(False, AccessPassword, CStr(Nothing), New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        Return MultiWriteTag(False, AccessPassword, CStr(Nothing), TagMemBankList)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiWriteTag(False, AccessPassword, CStr(Nothing), TagMemBankList.ToArray)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="EPC">指定Tag的EPC，如果是傳null或空字串則會忽略範圍過濾功能</param>
    ''' <param name="bMemBank">指定要寫入的G2 memory bank</param>
    ''' <param name="iStartWordAdress">指定要寫入的起始word address</param>
    ''' <param name="bBankDatas">指定要寫入的資料</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As MultiResultList
        ' The EPC string is handed on unchanged; the header builder turns it into the filter part
        ' of the header.
        Return MultiWriteTag(False, AccessPassword, EPC, New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="EPC">指定Tag的EPC，如果是傳null或空字串則會忽略範圍過濾功能</param>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiWriteTag(False, AccessPassword, EPC, TagMemBankList.ToArray)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="EPC">指定Tag的EPC，如果是傳null或空字串則會忽略範圍過濾功能</param>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        Return MultiWriteTag(False, AccessPassword, EPC, TagMemBankList)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="oTag">指定Tag，如果是傳null或空字串則會忽略範圍過濾功能</param>
    ''' <param name="bMemBank">指定要寫入的G2 memory bank</param>
    ''' <param name="iStartWordAdress">指定要寫入的起始word address</param>
    ''' <param name="bBankDatas">指定要寫入的資料</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As MultiResultList
        ' GetTagXEPC turns the tag into the EPC string used for the filter, so this behaves like
        ' the EPC-string overload.
        Return MultiWriteTag(False, AccessPassword, GetTagXEPC(oTag), New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="oTag">指定Tag，如果是傳null或空字串則會忽略範圍過濾功能</param>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiWriteTag(False, AccessPassword, GetTagXEPC(oTag), TagMemBankList.ToArray)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="oTag">指定Tag，如果是傳null或空字串則會忽略範圍過濾功能</param>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        Return MultiWriteTag(False, AccessPassword, GetTagXEPC(oTag), TagMemBankList)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="IsWriteCheckMode">0=直接寫入模式, 1=寫入效驗模式，將資料寫入到Tag的EPROM後會立即要求tag讀取該區block內容與設定資料比對，若相同則回應寫入成功，若不同則回應寫入失敗</param>
    ''' <param name="bMemBank">指定要寫入的G2 memory bank</param>
    ''' <param name="iStartWordAdress">指定要寫入的起始word address</param>
    ''' <param name="bBankDatas">指定要寫入的資料</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As MultiResultList
        ' Runs the single block in write-check mode, with no password and no filter.
        Return MultiWriteTag(IsWriteCheckMode, Nothing, CStr(Nothing), New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        ' Write-check form of the ParamArray overload, again with CStr(Nothing) to select the
        ' EPC-string target.
        Return MultiWriteTag(IsWriteCheckMode, Nothing, CStr(Nothing), TagMemBankList)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="IsWriteCheckMode">0=直接寫入模式, 1=寫入效驗模式，將資料寫入到Tag的EPROM後會立即要求tag讀取該區block內容與設定資料比對，若相同則回應寫入成功，若不同則回應寫入失敗</param>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, Nothing, CStr(Nothing), TagMemBankList.ToArray)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="IsWriteCheckMode">0=直接寫入模式, 1=寫入效驗模式，將資料寫入到Tag的EPROM後會立即要求tag讀取該區block內容與設定資料比對，若相同則回應寫入成功，若不同則回應寫入失敗</param>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="bMemBank">指定要寫入的G2 memory bank</param>
    ''' <param name="iStartWordAdress">指定要寫入的起始word address</param>
    ''' <param name="bBankDatas">指定要寫入的資料</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, CStr(Nothing), New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="IsWriteCheckMode">0=直接寫入模式, 1=寫入效驗模式，將資料寫入到Tag的EPROM後會立即要求tag讀取該區block內容與設定資料比對，若相同則回應寫入成功，若不同則回應寫入失敗</param>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, CStr(Nothing), TagMemBankList)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="IsWriteCheckMode">0=直接寫入模式, 1=寫入效驗模式，將資料寫入到Tag的EPROM後會立即要求tag讀取該區block內容與設定資料比對，若相同則回應寫入成功，若不同則回應寫入失敗</param>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, CStr(Nothing), TagMemBankList.ToArray)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="IsWriteCheckMode">0=直接寫入模式, 1=寫入效驗模式，將資料寫入到Tag的EPROM後會立即要求tag讀取該區block內容與設定資料比對，若相同則回應寫入成功，若不同則回應寫入失敗</param>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="EPC">指定Tag的EPC，如果是傳null或空字串則會忽略範圍過濾功能</param>
    ''' <param name="bMemBank">指定要寫入的G2 memory bank</param>
    ''' <param name="iStartWordAdress">指定要寫入的起始word address</param>
    ''' <param name="bBankDatas">指定要寫入的資料</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal EPC As String, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, EPC, New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="IsWriteCheckMode">0=直接寫入模式, 1=寫入效驗模式，將資料寫入到Tag的EPROM後會立即要求tag讀取該區block內容與設定資料比對，若相同則回應寫入成功，若不同則回應寫入失敗</param>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="EPC">指定Tag的EPC，如果是傳null或空字串則會忽略範圍過濾功能</param>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal EPC As String, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, EPC, TagMemBankList.ToArray)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="IsWriteCheckMode">0=直接寫入模式, 1=寫入效驗模式，將資料寫入到Tag的EPROM後會立即要求tag讀取該區block內容與設定資料比對，若相同則回應寫入成功，若不同則回應寫入失敗</param>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="oTag">指定Tag，如果是傳null或空字串則會忽略範圍過濾功能</param>
    ''' <param name="bMemBank">指定要寫入的G2 memory bank</param>
    ''' <param name="iStartWordAdress">指定要寫入的起始word address</param>
    ''' <param name="bBankDatas">指定要寫入的資料</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAdress As Integer, ByVal bBankDatas() As Byte) As MultiResultList
        ' Combines write-check mode, password and a tag filter taken from GetTagXEPC.
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, GetTagXEPC(oTag), New Gen2.MemBankData(bMemBank, iStartWordAdress, bBankDatas))
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="IsWriteCheckMode">0=直接寫入模式, 1=寫入效驗模式，將資料寫入到Tag的EPROM後會立即要求tag讀取該區block內容與設定資料比對，若相同則回應寫入成功，若不同則回應寫入失敗</param>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="oTag">指定Tag，如果是傳null或空字串則會忽略範圍過濾功能</param>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal TagMemBankList As List(Of Gen2.MemBankData)) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, GetTagXEPC(oTag), TagMemBankList.ToArray)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="IsWriteCheckMode">0=直接寫入模式, 1=寫入效驗模式，將資料寫入到Tag的EPROM後會立即要求tag讀取該區block內容與設定資料比對，若相同則回應寫入成功，若不同則回應寫入失敗</param>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="oTag">指定Tag，如果是傳null或空字串則會忽略範圍過濾功能</param>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        Return MultiWriteTag(IsWriteCheckMode, AccessPassword, GetTagXEPC(oTag), TagMemBankList)
    End Function

    ''' <summary>
    ''' 用優化過的GEN2指令來寫資料到Tag
    ''' </summary>
    ''' <param name="IsWriteCheckMode">0=直接寫入模式, 1=寫入效驗模式，將資料寫入到Tag的EPROM後會立即要求tag讀取該區block內容與設定資料比對，若相同則回應寫入成功，若不同則回應寫入失敗</param>
    ''' <param name="AccessPassword">指定進入Tag操作狀態的Access Password，如果是傳null或空字串則會忽略不進行Access操作指令</param>
    ''' <param name="EPC">指定Tag的EPC，如果是傳null或空字串則會忽略範圍過濾功能</param>
    ''' <param name="TagMemBankList">指定要寫入的資料清單</param>
    ''' <returns>The multiple result list for multiple error codes</returns>
    ''' <remarks></remarks>
    Public Function MultiWriteTag(ByVal IsWriteCheckMode As Boolean, ByVal AccessPassword As String, ByVal EPC As String, ByVal ParamArray TagMemBankList() As Gen2.MemBankData) As MultiResultList
        ' Splits every MemBankData into blocks sized to m_oGNetPlus.MaxPackageDataSize and packs
        ' them into one or more packages. The first package starts with the password/EPC header;
        ' later ones start with EPCLEN_PREVIOUS_EPC. Each package is sent with function 57. The
        ' replies become result items, and touching successful items of one bank are merged.
        Dim bSuccess As Boolean = False
        Dim oResults As MultiResultList
        ' Finished packages in send order. A package is added whenever the current one has no room
        ' for another block.
        Dim oEachPackageBuffer As New List(Of Byte())

        With (m_oGNetPlus)
            Dim bBuffer() As Byte
            Dim iParamCount As Integer = 0
            bSuccess = MakePasswordWithXEPCHeader(bBuffer, iParamCount, AccessPassword, EPC, m_bXEPCExternFlag)
            If bSuccess = True Then
                If Not TagMemBankList Is Nothing Then
                    ' Read once. Every package, header included, is kept below this size.
                    Dim iMaxPackageDataSize As Integer = .MaxPackageDataSize
                    '切割每一個包資料
                    For i As Integer = 0 To TagMemBankList.Length - 1
                        Dim oBankData As Gen2.MemBankData = TagMemBankList(i)
                        ' Entries with a negative start address, a WordLength of zero or less, or
                        ' no data are skipped silently. WordLength is only checked here; the
                        ' amount written comes from BankDatas.Length.
                        If oBankData.StartWordAddress >= 0 AndAlso oBankData.WordLength > 0 AndAlso Not oBankData.BankDatas Is Nothing Then
                            Dim iBlockLength As Integer
                            Dim iBlockStartWordAddress As Integer
                            Dim iBlockCount As Integer = 0

                            iBlockStartWordAddress = oBankData.StartWordAddress

                            ' Only whole words are written; an odd trailing byte is left out.
                            Do While iBlockCount < oBankData.BankDatas.Length - 1
                                ' Candidate size: 1 bank byte, 2 address bytes, 2 length bytes,
                                ' plus all data still left in this entry.
                                iBlockLength = 1 + 2 + 2 + (oBankData.BankDatas.Length - iBlockCount)

                                ' A block that would reach or pass the limit is cut to the room
                                ' left. Example: limit 64 with 10 bytes used leaves 54.
                                If iParamCount + iBlockLength >= iMaxPackageDataSize Then
                                    iBlockLength = iMaxPackageDataSize - iParamCount
                                End If

                                ' Five header bytes plus whole words always give an odd total, so
                                ' an even total is cut by one to drop the unpaired data byte.
                                ' Example: 54 becomes 53, i.e. 48 data bytes or 24 words. Seven
                                ' remaining data bytes give 12, then 11, i.e. 6 data bytes.
                                If (iBlockLength And &H1) = 0 Then     'iBlockLength是不是奇數 = 偶數
                                    iBlockLength = iBlockLength - 1
                                End If

                                ' Fewer than seven bytes cannot hold the 5-byte block header plus
                                ' one word. The current package is therefore closed and a fresh
                                ' one begun with EPCLEN_PREVIOUS_EPC as its only header byte. The
                                ' loop then retries the same data in the new package.
                                If iBlockLength < 7 Then     ' Except 1+1+2+1+2
                                    oEachPackageBuffer.Add(bBuffer)
                                    ReDim bBuffer(0)
                                    iParamCount = 1
                                    bBuffer(0) = EPCLEN_PREVIOUS_EPC    '表示完了
                                Else
                                    ' Makes room for this block; at this point iBlockLength still
                                    ' counts its 5 header bytes.
                                    ReDim Preserve bBuffer(iParamCount + iBlockLength - 1)
                                    iBlockLength -= 5
                                    ' Example: 53 - 5 = 48 data bytes, giving a word length of 24.
                                    Dim iBlockWordLength As Integer = iBlockLength >> 1

                                    ' MULTI_WRITE_MEM_BANK_WRITE_CHECK_FLAG is OR-ed into the bank
                                    ' byte of every block when write-check mode is on.
                                    If IsWriteCheckMode Then
                                        'Set to register and write check...
                                        bBuffer(iParamCount) = CByte(MULTI_WRITE_MEM_BANK_WRITE_CHECK_FLAG Or oBankData.MemBank)
                                    Else
                                        bBuffer(iParamCount) = CByte(oBankData.MemBank)
                                    End If
                                    bBuffer(iParamCount + 1) = CByte((iBlockStartWordAddress >> 8) And &HFF)
                                    bBuffer(iParamCount + 2) = CByte((iBlockStartWordAddress) And &HFF)
                                    bBuffer(iParamCount + 3) = CByte((iBlockWordLength >> 8) And &HFF)
                                    bBuffer(iParamCount + 4) = CByte((iBlockWordLength) And &HFF)
                                    iParamCount += 5
                                    Array.Copy(oBankData.BankDatas, iBlockCount, bBuffer, iParamCount, iBlockLength)
                                    iParamCount += iBlockLength
                                    ' Advances the byte position in BankDatas and the word address
                                    ' together, so the next block continues where this one
                                    ' stopped, in this package or the next. Example: start word 2
                                    ' plus 24 words means the next block starts at word 26.
                                    iBlockCount += iBlockLength
                                    iBlockStartWordAddress += iBlockWordLength
                                End If
                            Loop
                        End If
                    Next
                    ' Adds the last, partly filled package. A header with no usable entries still
                    ' yields a header-only package, which is sent.
                    If iParamCount > 0 Then
                        oEachPackageBuffer.Add(bBuffer)
                    End If
                End If
            End If
            Dim bReplyCode As Byte
            If bSuccess = True Then
                Dim iLen As Integer
                Dim oReplyResults As New MultiResultList
                For Each bBuffer In oEachPackageBuffer
                    ' Each package is its own function 57 command, and its replies are read right
                    ' after it is sent. A failed query that still left replies is parsed, and
                    ' sending continues.
                    bSuccess = QueryMultiReply(57, bBuffer, -1, 0, MULTI_WRITE_TAG_REPLY_TIMEOUT)
                    iLen = .GetReplyValuesCount()
                    ' With no replies, a successful query moves on to the next package. A failed
                    ' one records UNKNOWN and stops, so the remaining packages are not sent.
                    If iLen = 0 Then
                        If bSuccess Then
                            Continue For
                        Else
                            oReplyResults.Add(New MultiResultItem(UM800LErrorCode.UNKNOWN))
                            Exit For
                        End If
                    End If
                    bReplyCode = GNET_NAK
                    For iIndex As Integer = 0 To iLen - 1
                        bBuffer = Nothing
                        If .GetReplyValues(iIndex, bReplyCode, bBuffer, -1, 0) AndAlso Not bBuffer Is Nothing Then
                            ' Reply layout: byte 0 bank, bytes 1-2 start word address, bytes 3-4
                            ' word length, and on a NAK byte 5 the error code. A reply shorter
                            ' than what its branch indexes throws here. The Catch records it as
                            ' UNKNOWN instead of ending the whole write.
                            Try
                                ' A one-byte NAK carries only a general error code. A one-byte ACK
                                ' falls to the else branch, throws on byte 1, and is recorded as
                                ' UNKNOWN.
                                If bBuffer.Length = 1 AndAlso bReplyCode = GNET_NAK Then
                                    oReplyResults.Add(New MultiResultItem(ToUM800LErrorCode(bBuffer(0))))
                                Else
                                    Dim iMemBank As Gen2.LockMemBank = CType(bBuffer(0), Gen2.LockMemBank)
                                    Dim iStartWordAddress As Integer = (CInt(bBuffer(1)) << 8) Or bBuffer(2)
                                    Dim iWordLength As Integer = (CInt(bBuffer(3)) << 8) Or bBuffer(4)
                                    If bReplyCode = GNET_ACK Then
                                        'Lock_XX
                                        If bBuffer(0) <> &H81 Then
                                            ' A lock-flagged ACK whose bank bits are 0 is
                                            ' relabelled by address: words 0-1 become KillPassword
                                            ' and words 2-3 become AccessPassword. Other addresses
                                            ' keep the raw byte.
                                            If (iMemBank And CType(MEM_BANK_LOCK_FLAG, Gen2.LockMemBank)) <> 0 AndAlso (iMemBank And CType(MEM_BANK_BANKS_MASK, Gen2.LockMemBank)) = 0 Then
                                                Select Case iStartWordAddress
                                                    Case 0 To 1
                                                        iMemBank = Gen2.LockMemBank.KillPassword
                                                    Case 2 To 3
                                                        iMemBank = Gen2.LockMemBank.AccessPassword
                                                End Select
                                            End If
                                            oReplyResults.Add(New MultiResultItem(CType(iMemBank, ResultMemBank), iStartWordAddress, iWordLength))
                                        End If
                                    Else
                                        ' Any reply code other than ACK, with six or more bytes,
                                        ' becomes a failed item with its error code from byte 5.
                                        oReplyResults.Add(New MultiResultItem(CType(iMemBank, ResultMemBank), iStartWordAddress, iWordLength, ToUM800LErrorCode(bBuffer(5))))
                                    End If
                                End If
                            Catch ex As Exception
                                oReplyResults.Add(New MultiResultItem(UM800LErrorCode.UNKNOWN))
                            End Try
                        End If
                    Next
                Next
                ' Merge pass. One pending item is held while the rest are walked in order. A
                ' non-mergeable item emits the pending one and takes its place. When no reply
                ' produced an item, the list stays empty.
                oResults = New MultiResultList(m_oCurrentTag)
                If oReplyResults.Count > 0 Then
                    Dim bAddItem As Boolean
                    Dim oNextItem As MultiResultItem
                    Dim oMergeItem As MultiResultItem = oReplyResults(0)
                    For iIndex As Integer = 1 To oReplyResults.Count - 1
                        oNextItem = oReplyResults(iIndex)
                        bAddItem = True
                        ' Only a successful pending item can absorb the next one, and only when
                        ' that item is also successful, has the same bank and starts at pending
                        ' start + length. Example: bank 1 start 2 length 24, then bank 1 start 26
                        ' length 6, merge into start 2 length 30. A failure or a gap emits the
                        ' pending item instead.
                        If oMergeItem.IsSuccess Then
                            '合併連續的成功區塊
                            With oNextItem
                                If .IsSuccess AndAlso .MemBank = oMergeItem.MemBank AndAlso oMergeItem.StartWordAddress + oMergeItem.WordLength = .StartWordAddress Then
                                    Dim iMergeStartWordAddress As Integer = oMergeItem.StartWordAddress
                                    Dim iMergeWordLength As Integer = oMergeItem.WordLength + .WordLength
                                    ' Merging builds a new item instead of changing either source.
                                    ' Failed items pass through unchanged.
                                    oMergeItem = New MultiResultItem(.MemBank, iMergeStartWordAddress, iMergeWordLength)
                                    bAddItem = False
                                End If
                            End With
                        End If
                        If bAddItem Then
                            oResults.Add(oMergeItem)
                            oMergeItem = oNextItem
                        End If
                    Next
                    ' Emits the last pending item, which the loop never adds.
                    If Not oMergeItem Is Nothing Then
                        oResults.Add(oMergeItem)
                    End If
                End If
            Else
                ' Reached only when MakePasswordWithXEPCHeader returned False, so nothing was
                ' sent. Unlike the query path, this list is created without m_oCurrentTag.
                oResults = New MultiResultList
                oResults.Add(New MultiResultItem(LastErrorCode))
            End If
        End With
        Return oResults
    End Function

#End Region 'Multi command functions

#Region "Multi & device info functions"
    ''' <summary>
    ''' 取得是否為CYTEREN機器，優先透過自定義DeviceInfo來比對，如果沒有DeviceInfo才透過測試來檢查
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsCYTERENDevice() As Boolean
        Get
            ' While m_bIsCYTERENDeviceChecked is False, each read runs CheckIsCYTERENDevice;
            ' otherwise the cached m_bIsCYTERENDevice is returned.
            Dim bIsDevice As Boolean = False
            If Not m_bIsCYTERENDeviceChecked Then
                bIsDevice = _
                    CheckIsCYTERENDevice()
            Else
                bIsDevice = m_bIsCYTERENDevice
            End If
            Return bIsDevice
        End Get
    End Property

    Public ReadOnly Property IsCYTERENDeviceChecked() As Boolean
        Get
            Return m_bIsCYTERENDeviceChecked
        End Get
    End Property

    Private Function CheckIsCYTERENDevice() As Boolean
        Dim bIsDevice As Boolean = False
        ' The challenge runs only with the port open and either no recorded check or an expired
        ' m_oGetDeviceInfoTimeout. Otherwise the cached result is returned when a check is
        ' recorded, and False when none is.
        If m_oGNetPlus.PortOpen = True AndAlso (Not m_bIsCYTERENDeviceChecked OrElse m_oGetDeviceInfoTimeout.IsTimeout) Then
            With Me.m_oGNetPlus
                ' Eighteen bytes: two reserved zero bytes followed by the 16-byte challenge.
                Dim bBuffer(17) As Byte
                Dim oDeviceInfo As DeviceInfo
                Dim sKey As String = Nothing
                oDeviceInfo = GetDeviceInfo()
                If Not oDeviceInfo Is Nothing Then
                    ' The ROMNumber from GetDeviceInfo is the source of the key. Without device
                    ' info no query is sent and the result is False.
                    sKey = oDeviceInfo.ROMNumber
                End If
                If Not sKey Is Nothing Then
                    ' Repeats the ROM number and keeps the first 16 characters (Mid is 1-based).
                    ' Example: a 10-character number becomes its 10 characters followed by its
                    ' first 6. A number under 8 characters gives a key shorter than 16.
                    sKey = Mid(sKey & sKey, 1, 16)
                    bBuffer(0) = 0      '預留
                    bBuffer(1) = 0      '預留

                    ' A new cryptographic random challenge is made on every check, so a reply
                    ' recorded from an earlier check does not match.
                    Using oRandom As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
                        Dim bChallenge(15) As Byte
                        oRandom.GetBytes(bChallenge)
                        Array.Copy(bChallenge, 0, bBuffer, 2, 16)
                    End Using

                    ' Sends the 18 bytes as function 240. A failed query leaves the result False.
                    bIsDevice = Me.m_oGNetPlus.Query(240, bBuffer, -1, 0, 0, 0, -1)

                    If bIsDevice Then
                        Dim bReplyValue() As Byte = Nothing
                        Dim bDec() As Byte

                        bIsDevice = .GetReplyValue(bReplyValue, -1, 0)
                        If bIsDevice Then
                            ' Only a 16-byte reply is decrypted; any other length, or no reply
                            ' value, means False.
                            If bReplyValue IsNot Nothing AndAlso bReplyValue.Length() = 16 Then
                                ' If ensure ROMNumber is correct, but you do not use key, you can't be verification...
                                bDec = DecryptAES(bReplyValue, sKey)
                                If bDec IsNot Nothing Then
                                    ' The decrypted bytes must equal the challenge byte for byte,
                                    ' compared against bBuffer from index 2. A result shorter than
                                    ' 16 bytes, or any differing byte, means False.
                                    For i As Integer = 0 To 15
                                        If i >= bDec.Length() Then
                                            bIsDevice = False
                                            Exit For
                                        End If

                                        If bDec(i) <> bBuffer(2 + i) Then
                                            bIsDevice = False
                                            Exit For
                                        End If
                                    Next
                                Else
                                    bIsDevice = False
                                End If
                            Else
                                bIsDevice = False
                            End If
                        End If
                    End If
                End If
            End With
            ' Stores the outcome so later calls that skip the challenge can return it.
            m_bIsCYTERENDevice = bIsDevice
        Else
            If m_bIsCYTERENDeviceChecked Then
                bIsDevice = m_bIsCYTERENDevice
            End If
        End If
        Return bIsDevice
    End Function

    Private Function EncryptAES(ByVal Input As String, ByVal [Key] As String) As String
        ' String form: the input goes through modByte.StringToBytes, is encrypted, and is turned
        ' back with modByte.BytesToString.
        Return modByte.BytesToString(EncryptAES(modByte.StringToBytes(Input), [Key]))
    End Function

    Private Function EncryptAES(ByVal Input() As Byte, ByVal [Key] As String) As Byte()
        Dim aEncrypt() As Byte
        Try
            Dim rd As New CRijndael
            ' The key is the ASCII bytes of Key. On any exception the input is returned unchanged
            ' rather than Nothing.
            aEncrypt = rd.EncryptECBData(Input, System.Text.Encoding.ASCII.GetBytes([Key]))
        Catch ex As Exception
            aEncrypt = Input
        End Try

        Return aEncrypt
    End Function

    Private Function DecryptAES(ByVal Input As String, ByVal [Key] As String) As String
        ' String form of decryption, converted through modByte the same way as EncryptAES.
        Return modByte.BytesToString(DecryptAES(modByte.StringToBytes(Input), [Key]))
    End Function

    Private Function DecryptAES(ByVal Input() As Byte, ByVal [Key] As String) As Byte()
        Dim aDecrypt() As Byte
        Try
            Dim rd As New CRijndael
            ' Returns Nothing on any exception. CheckIsCYTERENDevice treats that as a failed
            ' check.
            aDecrypt = rd.DecryptECBData(Input, System.Text.Encoding.ASCII.GetBytes([Key]))
        Catch ex As Exception
            aDecrypt = Nothing
        End Try
        Return aDecrypt
    End Function

    Public ReadOnly Property LastErrorCode() As UM800LErrorCode
        Get
            ' Converts m_oGNetPlus's last error to UM800LErrorCode. MultiReadTag and MultiWriteTag
            ' use it as the single item of their failure results.
            Return ToUM800LErrorCode(m_oGNetPlus.LastErrorCode, True)
        End Get
    End Property

    Public ReadOnly Property LastErrorCodeName() As String
        Get
            ' Name of the code LastErrorCode currently returns, looked up on each read.
            Return UM800LErrorCodeToName(LastErrorCode)
        End Get
    End Property

    Public Property WaitMultipleReplyTimeout() As Integer
        Get
            ' No copy is kept here; reads and writes go straight to m_oGNetPlus.
            Return Me.m_oGNetPlus.WaitMultipleReplyTimeout
        End Get
        Set(ByVal value As Integer)
            Me.m_oGNetPlus.WaitMultipleReplyTimeout = value
        End Set
    End Property

#End Region 'Multi & device info functions

#Region "Query device & multiple readers/devices functions"
    ''' <summary>
    ''' EditorBrowsableState.Never hides these from editor member lists, yet they stay public. Each
    ''' Query overload forwards its arguments unchanged to m_oGNetPlus.
    ''' </summary>
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function Query(ByVal [bFunction] As Byte) As Boolean
        Return Me.m_oGNetPlus.Query([bFunction])
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function Query(ByVal [bFunction] As Byte, ByVal Param As Byte) As Boolean
        Return Me.m_oGNetPlus.Query([bFunction], Param)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function Query(ByVal [bFunction] As Byte, ByVal Param As Short) As Boolean
        Return Me.m_oGNetPlus.Query([bFunction], Param)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function Query(ByVal [bFunction] As Byte, ByVal Param As Integer) As Boolean
        Return Me.m_oGNetPlus.Query([bFunction], Param)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function Query(ByVal [bFunction] As Byte, ByVal Param As Long) As Boolean
        Return Me.m_oGNetPlus.Query([bFunction], Param)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function Query(ByVal [bFunction] As Byte, ByVal Param As String) As Boolean
        Return Me.m_oGNetPlus.Query([bFunction], Param)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function Query(ByVal [bFunction] As Byte, ByVal [Params]() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean
        ' The optional defaults (length -1, offset 0, timeouts 0 and 0, multiple-reply wait -1)
        ' are passed through exactly as given.
        Return Me.m_oGNetPlus.Query([bFunction], [Params], iLength, iOffset, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal [bFunction] As Byte) As Boolean
        ' Each QueryEx overload mirrors a Query overload with bAddress passed first, unchanged, to
        ' m_oGNetPlus.QueryEx.
        Return Me.m_oGNetPlus.QueryEx(bAddress, [bFunction])
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal [bFunction] As Byte, ByVal Param As Byte) As Boolean
        Return Me.m_oGNetPlus.QueryEx(bAddress, [bFunction], Param)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal [bFunction] As Byte, ByVal Param As Short) As Boolean
        Return Me.m_oGNetPlus.QueryEx(bAddress, [bFunction], Param)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal [bFunction] As Byte, ByVal Param As Integer) As Boolean
        Return Me.m_oGNetPlus.QueryEx(bAddress, [bFunction], Param)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal [bFunction] As Byte, ByVal Param As Long) As Boolean
        Return Me.m_oGNetPlus.QueryEx(bAddress, [bFunction], Param)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal [bFunction] As Byte, ByVal Param As String) As Boolean
        Return Me.m_oGNetPlus.QueryEx(bAddress, [bFunction], Param)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function QueryEx(ByVal bAddress As Byte, ByVal [bFunction] As Byte, ByVal [Params]() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean
        Return Me.m_oGNetPlus.QueryEx(bAddress, [bFunction], [Params], iLength, iOffset, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValuesCount() As Integer
        ' Reply accessors for use after Query or QueryEx: the count here, then per-index size and
        ' values below, all read from m_oGNetPlus.
        Return Me.m_oGNetPlus.GetReplyValuesCount()
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValuesSize(ByVal iIndex As Integer) As Integer
        Return Me.m_oGNetPlus.GetReplyValuesSize(iIndex)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Friend Function GetReplyValues() As List(Of GNetBuffer)
        ' Friend, so only code in this assembly receives the raw List(Of GNetBuffer).
        Return Me.m_oGNetPlus.GetReplyValues()
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Byte) As Boolean
        Return Me.m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Byte) As Boolean
        Return Me.m_oGNetPlus.GetReplyValues(iIndex, Value)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        ' Same call MultiReadTag and MultiWriteTag make on m_oGNetPlus to get each reply's code
        ' and bytes.
        Return Me.m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value, iLength, iOffset)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return Me.m_oGNetPlus.GetReplyValues(iIndex, Value, iLength, iOffset)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Short) As Boolean
        Return Me.m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Short) As Boolean
        Return Me.m_oGNetPlus.GetReplyValues(iIndex, Value)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Integer) As Boolean
        Return Me.m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Integer) As Boolean
        Return Me.m_oGNetPlus.GetReplyValues(iIndex, Value)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As String) As Boolean
        Return Me.m_oGNetPlus.GetReplyValues(iIndex, bReplyCode, Value)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As String) As Boolean
        Return Me.m_oGNetPlus.GetReplyValues(iIndex, Value)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValue() As ByteBuffer
        ' GetReplyValue overloads forward to m_oGNetPlus.GetReplyValue. CheckIsCYTERENDevice uses
        ' the byte-array form on m_oGNetPlus to read its 16-byte answer.
        Return Me.m_oGNetPlus.GetReplyValue()
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValue(ByRef Value As Byte) As Boolean
        Return Me.m_oGNetPlus.GetReplyValue(Value)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValue(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return Me.m_oGNetPlus.GetReplyValue(Value, iLength, iOffset)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValue(ByRef Value As Short) As Boolean
        Return Me.m_oGNetPlus.GetReplyValue(Value)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValue(ByRef Value As Integer) As Boolean
        Return Me.m_oGNetPlus.GetReplyValue(Value)
    End Function
    <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)> _
    Public Function GetReplyValue(ByRef Value As String) As Boolean
        Return Me.m_oGNetPlus.GetReplyValue(Value)
    End Function
#End Region 'Query device & multiple readers/devices functions

End Class
