' Sends tag-level commands (lock, kill, untraceable, search/select, active mode) through the
' m_oGNetPlus transport and reads their replies back. QueryExWithReplyEPC splits a tag command's
' reply into a tag part, parsed with TagInfo.Parse into m_oCurrentTag, and a leftover payload kept
' in a byte-count or bit-count buffer that the GetReplyWithoutEPCValue overloads read. The
' multi-reply helpers walk all reply values and take the tag from the first matching one. Lock,
' kill and untraceable commands all start their parameters with MakePasswordWithXEPCHeader and
' send through QueryWithReplyEPC, so CurrentTag and CurrentEPC describe the last such command. The
' active-mode calls use interlocked flags so one call of each kind runs at a time, and
' GetFrequency reads a channel table from EEPROM.
Imports System.Text

Partial Public Class UM800L
    Inherits System.ComponentModel.Component

#Region "UM800L - Other Properties and Functions."

    ''' <summary>
    ''' Passes straight through to the transport; the attribute hides it from editor member lists.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Function GetReplyValueSize() As Integer
        Return Me.m_oGNetPlus.GetReplyValueSize
    End Function

#Region "UM800L - Multi reply functions."

    ''' <summary>
    ''' Sends with timeout and resend timeout 0 plus a separate multi-reply timeout, then scans
    ''' every reply value. A status of 21 stops the scan and returns False. When Params is given and
    ''' its first byte does not ask for the previous EPC, the current tag is dropped and must be
    ''' rebuilt from a reply in this call. If no reply supplies it, the result is False even though
    ''' the transport succeeded.
    ''' </summary>
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iMultiReplayTimeout As Integer = 1000) As Boolean
        Dim bResult As Boolean, iStatus As Byte, Value() As Byte
        Dim j As Integer
        Dim bGetTagInfo As Boolean = False
        ' Only the bits under EPCLEN_LENGTH_MASK are compared. A request for the previous EPC
        ' keeps m_oCurrentTag as it is. With Params Nothing, no tag is required from the reply.
        If (Not (Params Is Nothing)) AndAlso ((Params(0) And EPCLEN_LENGTH_MASK) <> EPCLEN_PREVIOUS_EPC) Then
            Me.m_oCurrentTag = Nothing
            bGetTagInfo = True
        End If

        With Me.m_oGNetPlus
            bResult = .QueryEx(bAddress, bFunction, Params, iLength, iOffset, 0, 0, iMultiReplayTimeout)
            If bResult Then
                For j = 0 To .GetReplyValuesCount - 1
                    Value = Nothing
                    If .GetReplyValues(j, iStatus, Value, -1, 0) Then
                        If iStatus = 21 Then ' Error occured.
                            bResult = False
                            Exit For
                        ElseIf (bGetTagInfo AndAlso (iStatus = 6) AndAlso (Not (Value Is Nothing)) AndAlso (Value.Length >= 4) AndAlso (Value(0) = &H81)) Then
                            Dim NewValue() As Byte, iNewLength As Integer
                            ' The first three bytes are dropped. For example, a 15-byte value
                            ' gives a 12-byte array copied from index 3 to 14. The length check
                            ' above leaves at least one byte.
                            iNewLength = Value.Length - 3 ' EPC - PC(2)-RFU
                            ReDim NewValue(0 To iNewLength - 1)
                            Array.Copy(Value, 3, NewValue, 0, iNewLength)
                            Me.m_oCurrentTag = TagInfo.Parse(NewValue, Me.m_oNewTagType)
                            NewValue = Nothing
                            bGetTagInfo = False
                        End If
                    End If
                Next j
            End If
        End With
        ' The transport reported success, but the tag this call expected never arrived.
        If bGetTagInfo Then bResult = False
        Return bResult
    End Function

    ''' <summary>
    ''' Passing Nothing skips the Params(0) test, so the existing current tag is kept and no tag
    ''' reply is required.
    ''' </summary>
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte) As Boolean
        Dim bParams() As Byte = Nothing
        Return Me.QueryExMultiReply(bAddress, bFunction, bParams)
    End Function

    ''' <summary>
    ''' The single byte becomes Params(0), so it is also what the EPC-length test in the main
    ''' overload examines.
    ''' </summary>
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Dim bParams(0 To 0) As Byte
        bParams(0) = Param
        Return Me.QueryExMultiReply(bAddress, bFunction, bParams)
    End Function

    ''' <summary>
    ''' BitConverter writes the value in the platform's byte order. On little-endian systems the
    ''' Short 258 becomes {2, 1}.
    ''' </summary>
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Return Me.QueryExMultiReply(bAddress, bFunction, BitConverter.GetBytes(Param))
    End Function

    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return Me.QueryExMultiReply(bAddress, bFunction, BitConverter.GetBytes(Param))
    End Function

    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Int64) As Boolean
        Return Me.QueryExMultiReply(bAddress, bFunction, BitConverter.GetBytes(Param))
    End Function

    ''' <summary>
    ''' Encoding.Default depends on the runtime and the system code page, so the same string may
    ''' encode differently on different hosts.
    ''' </summary>
    Private Function QueryExMultiReply(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return Me.QueryExMultiReply(bAddress, bFunction, Encoding.Default.GetBytes(Param))
    End Function

    ''' <summary>
    ''' Each QueryMultiReply overload sends to the transport's CurrentAddress and otherwise matches
    ''' the QueryExMultiReply overload of the same shape.
    ''' </summary>
    Private Function QueryMultiReply(ByVal bFunction As Byte) As Boolean
        Return Me.QueryExMultiReply(Me.m_oGNetPlus.CurrentAddress, bFunction)
    End Function

    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Return Me.QueryExMultiReply(Me.m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function

    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Return Me.QueryExMultiReply(Me.m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function

    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return Me.QueryExMultiReply(Me.m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function

    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As Int64) As Boolean
        Return Me.QueryExMultiReply(Me.m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function

    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return Me.QueryExMultiReply(Me.m_oGNetPlus.CurrentAddress, bFunction, Param)
    End Function

    ''' <summary>
    ''' Only this overload lets the caller set the length, offset and multi-reply timeout of the
    ''' parameter block.
    ''' </summary>
    Private Function QueryMultiReply(ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iMultiReplayTimeout As Integer = 1000) As Boolean
        Return Me.QueryExMultiReply(Me.m_oGNetPlus.CurrentAddress, bFunction, Params, iLength, iOffset, iMultiReplayTimeout)
    End Function

#End Region

    ''' <summary>
    ''' Both leftover buffers and the current tag are cleared first, so results from an earlier
    ''' command never survive this call. The return value is the transport's own result. Parsing the
    ''' reply only decides whether CurrentTag is set and what the buffers hold, so a True result can
    ''' still leave CurrentTag Nothing.
    ''' </summary>
    Public Function QueryExWithReplyEPC(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0) As Boolean
        Dim iBlockLength As Integer, iRestLength As Integer
        Me.m_oGNetPlusBitsReplyWithoutEPC.Clear()
        Me.m_oGNetPlusBytesReplyWithoutEPC.Clear()
        Me.m_oCurrentTag = Nothing

        Dim NewTag As TagInfo = Nothing
        With Me.m_oGNetPlus
            ' The trailing -1 is passed where QueryExMultiReply passes its multi-reply timeout.
            Dim bResult As Boolean = .QueryEx(bAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout, -1)
            ' because reply
            ' - EPCInfo - yyy
            ' - HostCmd(Function) - x
            ' - Reply value - y
            ' - TagCmd(Function) - a
            ' - Reply value - b
            ' where a is total bytes(a > 0) if byte reply without EPC
            ' or
            ' <reply tha exclude EPC and RFU><a>
            ' where a is total bits(a > 0) if bits reply without EPC
            ' or
            ' a = 0
            ' or
            ' a = &HFF when Error Occurance.
            ' Therefore first value is always reply with EPC, so ignore it.
            '
            iOffset = 0
            If (Not bResult) Then iOffset = 1 ' HostCmd(Function) - x will set in reply(hardware/firmware issue).
            Dim bReply() As Byte = Nothing
            ' The size check ensures that the byte at iOffset, which holds the tag block length,
            ' exists before it is read.
            If (.GetReplyValueSize > iOffset) AndAlso (.GetReplyValue(bReply, -1, 0)) Then
                iBlockLength = bReply(iOffset) : iOffset += 1
                If (0 < iBlockLength) Then
                    ' If the stated tag length runs past the reply, no tag is parsed. The offset
                    ' still advances, which makes iRestLength negative and keeps m_oCurrentTag
                    ' Nothing.
                    If (iOffset + iBlockLength <= bReply.Length) Then
                        Dim NewValue() As Byte
                        ReDim NewValue(0 To iBlockLength - 1)
                        Array.Copy(bReply, iOffset, NewValue, 0, iBlockLength)
                        NewTag = TagInfo.Parse(NewValue, Me.m_oNewTagType)
                    End If
                    iOffset = iOffset + iBlockLength
                End If
                iRestLength = bReply.Length - iOffset
                If (0 < iRestLength) Then
                    ' The byte-count form is tested first: it applies when the first leftover byte
                    ' equals the leftover count. For example, reply {4,t1,t2,t3,t4,3,&HAA,&HBB}
                    ' gives a 4-byte tag, then rest 3 equals bReply(5), so &HAA,&HBB go to the
                    ' byte buffer. A prefix of 1 with nothing after it appends nothing but still
                    ' keeps the tag.
                    If bReply(iOffset) = iRestLength Then
                        iOffset += 1 : iRestLength -= 1
                        If 0 < iRestLength Then Me.m_oGNetPlusBytesReplyWithoutEPC.Append(bReply, iOffset, iRestLength)
                    ElseIf (2 <= iRestLength) Then
                        ' Bit-count form: a big-endian 16-bit bit count followed by the packed
                        ' bits. For example, leftover {&H00,&H0C,x,y} gives 12 bits, and (12+7)>>3
                        ' = 2 matches the 2 remaining bytes, so x and y go to the bit buffer. A
                        ' mismatch sets iRestLength to -1, which keeps the tag unset.
                        iBlockLength = (CInt(bReply(iOffset)) << 8) Or bReply(iOffset + 1) : iOffset += 2
                        iRestLength = bReply.Length - iOffset
                        If iRestLength <> ((iBlockLength + 7) >> 3) Then
                            iRestLength = -1
                        Else
                            Me.m_oGNetPlusBitsReplyWithoutEPC.Append(bReply, iOffset, iRestLength)
                        End If
                    End If
                End If
                ' A single leftover byte that fits neither form leaves iRestLength at 1, so the
                ' tag is still stored and both buffers stay empty.
                If (0 <= iRestLength) Then
                    Me.m_oCurrentTag = NewTag
                End If
            End If
            Return bResult
        End With
    End Function

    ''' <summary>
    ''' Uses the transport's CurrentAddress; everything else is as in QueryExWithReplyEPC.
    ''' </summary>
    Public Function QueryWithReplyEPC(ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0) As Boolean
        Return Me.QueryExWithReplyEPC(Me.m_oGNetPlus.CurrentAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout)
    End Function

    ''' <summary>
    ''' Parses only the first reply value. The current tag is replaced only when a tag was parsed;
    ''' otherwise the previous one stays. The returned buffer may be Nothing.
    ''' </summary>
    Private Function GetReplyWithTagInfo() As ReplyWithTagInfoBuffer
        Dim oReplyBuffer As ReplyWithTagInfoBuffer = ReplyWithTagInfoBuffer.Parse(Me.m_oGNetPlus.GetReplyValues(0), Me.m_oNewTagType)
        If (Not oReplyBuffer Is Nothing) AndAlso (Not oReplyBuffer.Tag Is Nothing) Then Me.m_oCurrentTag = oReplyBuffer.Tag
        Return oReplyBuffer
    End Function

    ''' <summary>
    ''' This overload and all the public overloads below read the bit-count buffer. Data arrives
    ''' here only when the last QueryExWithReplyEPC reply used the bit-count form.
    ''' </summary>
    Friend Function GetReplyWithoutEPCValue() As ByteBuffer
        Return Me.m_oGNetPlusBitsReplyWithoutEPC
    End Function

    ''' <summary>
    ''' Returns True when CopyTo returns a nonzero value.
    ''' </summary>
    Public Function GetReplyWithoutEPCValue(ByRef Value As Byte) As Boolean
        Return (Me.m_oGNetPlusBitsReplyWithoutEPC.CopyTo(Value) <> 0)
    End Function

    ''' <summary>
    ''' CopyTo takes the offset before the length, the reverse of this method's parameter order.
    ''' </summary>
    Public Function GetReplyWithoutEPCValue(ByRef Value As Byte(), Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return (Me.m_oGNetPlusBitsReplyWithoutEPC.CopyTo(Value, iOffset, iLength) <> 0)
    End Function

    Public Function GetReplyWithoutEPCValue(ByRef Value As Short) As Boolean
        Return (Me.m_oGNetPlusBitsReplyWithoutEPC.CopyTo(Value) <> 0)
    End Function

    Public Function GetReplyWithoutEPCValue(ByRef Value As Integer) As Boolean
        Return (Me.m_oGNetPlusBitsReplyWithoutEPC.CopyTo(Value) <> 0)
    End Function

    Public Function GetReplyWithoutEPCValue(ByRef Value As String) As Boolean
        Return (Me.m_oGNetPlusBitsReplyWithoutEPC.CopyTo(Value) <> 0)
    End Function

    ''' <summary>
    ''' Returns the size of the bit-count buffer, not of the byte-count one.
    ''' </summary>
    Public Function GetReplyWithoutEPCValueSize() As Integer
        Return Me.m_oGNetPlusBitsReplyWithoutEPC.GetSize
    End Function

#End Region

#Region "UM800L - GEN2 Standard Functions and Commands [Single Tag Only]."

    Public ReadOnly Property CurrentEPC() As Gen2.EPCInfo
        Get
            ' Nothing when no tag command has yet set a current tag, or when the last one failed
            ' to produce one.
            Dim EPCInfo As Gen2.EPCInfo = Nothing
            If Not (Me.m_oCurrentTag Is Nothing) Then EPCInfo = Me.m_oCurrentTag.EPCInfo
            Return EPCInfo
        End Get
    End Property

    Public ReadOnly Property CurrentTag() As TagInfo
        Get
            Return Me.m_oCurrentTag
        End Get
    End Property

    ' Lock Tag(EPC + bMemBank + bLockAction) - Lock or permanently lock a user defined block on a tag.
    ' AccessPassword = Used to lock a tage also need to know what the tag's current value.
    '
    Public Function LockTag(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal ParamArray LockInfos() As Gen2.LockTagInfo) As Boolean
        ' bResult starts False, so a Nothing or empty LockInfos returns False without sending
        ' anything.
        Dim bResult As Boolean, Params() As Byte = Nothing, iOffset As Integer = 0
        If (Not (LockInfos Is Nothing)) AndAlso (0 < LockInfos.Length) Then
            bResult = MakePasswordWithXEPCHeader(Params, iOffset, szAccessPassword, szEPC, Me.m_bXEPCExternFlag)
        End If
        If bResult Then
            Dim i As Integer, iBit As Integer, iBits As Integer = 0
            ' Keeps the password/EPC header and appends two bytes per entry. For example, a 9-byte
            ' header and 3 entries give a 15-byte array.
            ReDim Preserve Params(0 To ((LockInfos.Length << 1) + iOffset) - 1)
            For i = 0 To LockInfos.Length - 1
                With LockInfos(i)
                    ' Both MemBank and LockAction must be defined members of their enums;
                    ' otherwise the loop stops and nothing is sent.
                    bResult = [Enum].IsDefined(GetType(Gen2.LockMemBank), .MemBank)
                    If bResult Then bResult = bResult And [Enum].IsDefined(GetType(Gen2.LockAction), .LockAction)
                    If (Not bResult) Then Exit For
                    ' Each bank sets its own bit in iBits. A second entry for the same bank
                    ' returns False before anything is sent.
                    iBit = 1 << .MemBank
                    If (iBits And iBit) = 0 Then
                        Params(iOffset) = .MemBank : Params(iOffset + 1) = .LockAction
                        iOffset += 2 : iBits = iBits Or iBit
                    Else
                        bResult = False : Exit For
                    End If
                End With
            Next i
            If bResult Then
                If Params.Length <> iOffset Then ReDim Preserve Params(0 To iOffset - 1)
                ' Sent as command 97 through QueryWithReplyEPC, so the reply also refreshes
                ' CurrentTag and the leftover buffers.
                bResult = Me.QueryWithReplyEPC(97, Params)
            End If
        End If
        Return bResult
    End Function

    Public Function LockTag(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal ParamArray LockInfos() As Gen2.LockTagInfo) As Boolean
        ' GetTagXEPC turns the tag into the EPC string used in the header.
        Return Me.LockTag(szAccessPassword, Me.GetTagXEPC(oTag), LockInfos)
    End Function

    Public Function LockTag(ByVal szAccessPassword As String, ByVal szEPC As String, ByVal LockInfoList As List(Of Gen2.LockTagInfo)) As Boolean
        ' LockInfoList must not be Nothing, because ToArray is called on it directly.
        Return Me.LockTag(szAccessPassword, szEPC, LockInfoList.ToArray)
    End Function

    Public Function LockTag(ByVal szAccessPassword As String, ByVal oTag As TagInfo, ByVal LockInfoList As List(Of Gen2.LockTagInfo)) As Boolean
        Return Me.LockTag(szAccessPassword, Me.GetTagXEPC(oTag), LockInfoList.ToArray)
    End Function

    Public Function LockTag(ByVal AccessPassword As String, ByVal LockInfoList As List(Of Gen2.LockTagInfo)) As Boolean
        ' A Nothing list falls through to the function's default return value, False, and nothing
        ' is sent.
        If (Not (LockInfoList Is Nothing)) Then
            Return Me.LockTag(AccessPassword, DirectCast(Nothing, String), LockInfoList.ToArray)
        End If
    End Function

    Public Function LockTag(ByVal ParamArray LockInfos() As Gen2.LockTagInfo) As Boolean
        ' Passes Nothing for both password and EPC; MakePasswordWithXEPCHeader decides how that is
        ' encoded.
        Return Me.LockTag(DirectCast(Nothing, String), DirectCast(Nothing, String), LockInfos)
    End Function

    Public Function LockTag(ByVal LockInfoList As List(Of Gen2.LockTagInfo)) As Boolean
        If (Not (LockInfoList Is Nothing)) Then
            Return Me.LockTag(DirectCast(Nothing, String), DirectCast(Nothing, String), LockInfoList.ToArray)
        End If
    End Function

    Public Function LockTag(ByVal AccessPassword As String, ByVal MemBank As Gen2.LockMemBank, ByVal LockAction As Gen2.LockAction) As Boolean
        ' Wraps one bank/action pair into a one-element array, with no EPC.
        Return Me.LockTag(AccessPassword, DirectCast(Nothing, String), New Gen2.LockTagInfo() {New Gen2.LockTagInfo(MemBank, LockAction)})
    End Function

    ' Kill Tag(EPC + bKillPassword(32 bits converted to 8 hexadecimal digits)) - Kills a tag.
    '
    Public Function KillTag(ByVal KillPassword As String) As Boolean
        ' Uses "00000000" as the access password and no EPC.
        Return Me.KillTag("00000000", DirectCast(Nothing, String), KillPassword)
    End Function

    Public Function KillTag(ByVal AccessPassword As String, ByVal KillPassword As String) As Boolean
        Return Me.KillTag(AccessPassword, DirectCast(Nothing, String), KillPassword)
    End Function

    Public Function KillTag(ByVal AccessPassword As String, ByVal oTag As TagInfo, ByVal KillPassword As String) As Boolean
        Return Me.KillTag(AccessPassword, Me.GetTagXEPC(oTag), KillPassword)
    End Function

    Public Function KillTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal KillPassword As String) As Boolean
        ' A Nothing KillPassword returns False without sending. A hex string that decodes to
        ' anything other than exactly 4 bytes is also rejected.
        Dim bResult As Boolean = False, Params() As Byte = Nothing, iOffset As Integer = 0
        If (Not (KillPassword Is Nothing)) Then
            Dim bKillPassword() As Byte = modByte.HexToBytes(KillPassword)
            If (bKillPassword Is Nothing) OrElse (bKillPassword.Length = 4) Then
                bResult = MakePasswordWithXEPCHeader(Params, iOffset, AccessPassword, EPC, Me.m_bXEPCExternFlag)
                If bResult Then
                    ' The upper bound iOffset+4 adds five bytes. The kill password fills the first
                    ' four, and the fifth stays 0. When HexToBytes returns Nothing, all five stay
                    ' 0.
                    ReDim Preserve Params(0 To iOffset + 4)
                    If Not (bKillPassword Is Nothing) Then Array.Copy(bKillPassword, 0, Params, iOffset, bKillPassword.Length)
                    iOffset += 5
                    ' Sent as command 99; the reply updates CurrentTag as in the other tag
                    ' commands.
                    bResult = Me.QueryWithReplyEPC(99, Params)
                End If
            End If
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Writes exactly 7 bytes starting at iOffset, with booleans as 1 or 0. The caller must size
    ''' bBytes to hold iOffset+7 bytes.
    ''' </summary>
    Protected Friend Shared Sub CopyUntraceableInfoToBytes(ByVal oUntraceableInfo As Gen2.UntraceableInfo, ByVal bBytes() As Byte, ByVal iOffset As Integer)
        With oUntraceableInfo
            bBytes(iOffset + 0) = .RFU
            bBytes(iOffset + 1) = IIf(.IsAssertXPCFlagU, 1, 0)
            bBytes(iOffset + 2) = IIf(.IsHideEPC, 1, 0)
            bBytes(iOffset + 3) = .NewEPCWordLength
            bBytes(iOffset + 4) = .HideTID
            bBytes(iOffset + 5) = IIf(.IsHideUserBank, 1, 0)
            bBytes(iOffset + 6) = .Range
        End With
    End Sub

    ' Untraceable Tag(EPC + bUntraceableInfo) - Untraceable a tag.
    ' oUntraceableInfo.bIsAssertXPCFlagU - Assert U bit in the tag's XPC to indicate that the tag is untraceable.
    ' oUntraceableInfo.bHideTID - Selects whether to hide the TID memory bank.
    ' oUntraceableInfo.oRange - Specify the range of the action.
    '
    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal oUntraceableInfo As Gen2.UntraceableInfo) As Boolean
        Dim iOffset As Integer, Params() As Byte = Nothing
        Dim bResult As Boolean = MakePasswordWithXEPCHeader(Params, iOffset, AccessPassword, EPC, Me.m_bXEPCExternFlag)
        If bResult Then
            ' The writes below fill 2 fixed bytes plus 7 info bytes, so
            ' GEN2_UNTRACEABLE_COMMAND_BYTE_LENGTH must be at least 9 for them to fit.
            ReDim Preserve Params(0 To iOffset + GEN2_UNTRACEABLE_COMMAND_BYTE_LENGTH - 1)
            ' Two fixed bytes come before the info block, and the whole block is sent under
            ' GEN2_EXTRA_COMMAND_CODE.
            Params(iOffset + 0) = &HE2 : Params(iOffset + 1) = 0
            CopyUntraceableInfoToBytes(oUntraceableInfo, Params, iOffset + 2)
            bResult = Me.QueryWithReplyEPC(GEN2_EXTRA_COMMAND_CODE, Params)
        End If
        Return bResult
    End Function

    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal oUntraceableInfo As Gen2.UntraceableInfo) As Boolean
        ' No EPC is given, so the header is built from the password alone.
        Return Me.UntraceableTag(AccessPassword, Nothing, oUntraceableInfo)
    End Function

    Public Function UntraceableTag(ByVal oUntraceableInfo As Gen2.UntraceableInfo) As Boolean
        Return Me.UntraceableTag(Nothing, Nothing, oUntraceableInfo)
    End Function

    ''' <summary>
    ''' These overloads build the UntraceableInfo from separate values. Those without bRFU leave the
    ''' RFU value to the shorter UntraceableInfo constructor.
    ''' </summary>
    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As Gen2.UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As Gen2.UntraceableRangeConstants) As Boolean
        Return Me.UntraceableTag(AccessPassword, EPC, New Gen2.UntraceableInfo(bRFU, bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As Gen2.UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As Gen2.UntraceableRangeConstants) As Boolean
        Return Me.UntraceableTag(AccessPassword, Nothing, New Gen2.UntraceableInfo(bRFU, bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal bRFU As Byte, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As Gen2.UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As Gen2.UntraceableRangeConstants) As Boolean
        Return Me.UntraceableTag(Nothing, Nothing, New Gen2.UntraceableInfo(bRFU, bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal EPC As String, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As Gen2.UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As Gen2.UntraceableRangeConstants) As Boolean
        Return Me.UntraceableTag(AccessPassword, EPC, New Gen2.UntraceableInfo(bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal AccessPassword As String, ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As Gen2.UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As Gen2.UntraceableRangeConstants) As Boolean
        Return Me.UntraceableTag(AccessPassword, Nothing, New Gen2.UntraceableInfo(bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

    Public Function UntraceableTag(ByVal bIsAssertXPCFlagU As Boolean, ByVal bIsHideEPC As Boolean, ByVal bNewEPCWordLength As Byte, ByVal bHideTID As Gen2.UntraceableHideTIDConstants, ByVal bIsHideUserBank As Boolean, ByVal bRange As Gen2.UntraceableRangeConstants) As Boolean
        Return Me.UntraceableTag(Nothing, Nothing, New Gen2.UntraceableInfo(bIsAssertXPCFlagU, bIsHideEPC, bNewEPCWordLength, bHideTID, bIsHideUserBank, bRange))
    End Function

#End Region

#Region "UM800L - GEN2 optional functions and commands."

    ' Get current Search tag mode
    '
    Public Function GetSearchTagMode(ByRef iSearchTagMode As SearchTagMode) As Boolean
        ' The mode is preset to StopSearch, so any failure reports that value together with False.
        Dim bResult As Boolean = False : iSearchTagMode = SearchTagMode.StopSearch
        If Me.SearchTag(SearchTagCommand.SearchStatus, DirectCast(Nothing, Gen2.SelectTagInfo)) Then
            Dim Value() As Byte = Nothing
            If (Me.m_oGNetPlus.GetReplyValue(Value, -1, 0)) AndAlso (Not (Value Is Nothing)) AndAlso (0 < Value.Length) Then
                ' The mode is the first byte of the status reply.
                iSearchTagMode = Value(0) : bResult = True
            End If
        End If
        Return bResult
    End Function

    ' Search tag mode - The search mode for inventorying in response to search tag set.
    ' Inventory_Command - The search mode for inventorying interacts with Select and partial algorithm.
    Protected Function SearchTag(ByVal bSearchTagCommand As SearchTagCommand, ByVal oSelectTagInfo As Gen2.SelectTagInfo) As Boolean
        ' Status and mode commands send a single byte. NewSearch and AddSearch pack each mask
        ' entry as action, bank, a 4-byte big-endian start bit, one bit-length byte and then
        ' ceil(bits/8) mask bytes. Command values not listed return False without sending.
        Dim bResult As Boolean = False, Params() As Byte
        Select Case bSearchTagCommand
            Case SearchTagCommand.Inventory_Mode, SearchTagCommand.Inventory_Command, SearchTagCommand.SearchStatus
                ReDim Params(0 To 0)
                Params(0) = bSearchTagCommand
                bResult = Me.m_oGNetPlus.Query(61, Params, -1, 0, 0, 0, -1)
            Case SearchTagCommand.NewSearch, SearchTagCommand.AddSearch
                If (Not (oSelectTagInfo Is Nothing)) AndAlso (Not (oSelectTagInfo.MemBanks Is Nothing)) Then
                    ' Frames are built in a 256-byte scratch array and trimmed before each send.
                    ReDim Params(0 To 256 - 1)
                    Dim i As Integer, iMaskBitLen As Integer, iMaskByteLen As Integer
                    Dim iOffset As Integer = 0

                    For i = 0 To oSelectTagInfo.MemBanks.Length - 1
                        iMaskBitLen = oSelectTagInfo.MemBanks(i).MaskBitLength
                        ' Rounds up to whole bytes. For example, 96 mask bits give 12 bytes, so
                        ' the entry takes 7+12 = 19 bytes.
                        iMaskByteLen = ((iMaskBitLen + 7) >> 3)
                        ' A zero-length mask aborts with False. iOffset is reset so the final send
                        ' is skipped, but frames already flushed stay sent.
                        If iMaskByteLen = 0 Then
                            iOffset = 0 : bResult = False : Exit For
                        ElseIf iOffset + iMaskByteLen + 7 >= 255 Then
                            ReDim Preserve Params(0 To iOffset - 1)
                            bResult = Me.m_oGNetPlus.Query(61, Params, -1, 0, 0, 0, -1)
                            iOffset = 0
                            If (Not bResult) Then Exit For
                            ReDim Params(0 To 256 - 1)
                        End If
                        If iOffset = 0 Then
                            Params(0) = bSearchTagCommand : iOffset = 1
                            If bSearchTagCommand = SearchTagCommand.NewSearch Then
                                With oSelectTagInfo
                                    ' Only the first NewSearch frame carries session and target.
                                    ' Switching to AddSearch makes later flushed frames add to
                                    ' that search instead of restarting it. The change is local
                                    ' because the parameter is ByVal.
                                    Params(1) = .Sesstion : Params(2) = .Target : iOffset = 3
                                    bSearchTagCommand = SearchTagCommand.AddSearch
                                End With
                            End If
                        End If
                        With oSelectTagInfo.MemBanks(i)
                            Params(iOffset + 0) = .Action
                            Params(iOffset + 1) = .MemBank
                            Dim iStartBit As Integer = .MaskStartBit
                            Params(iOffset + 2) = (iStartBit >> 24) And &HFF
                            Params(iOffset + 3) = (iStartBit >> 16) And &HFF
                            Params(iOffset + 4) = (iStartBit >> 8) And &HFF
                            Params(iOffset + 5) = iStartBit And &HFF
                            ' Only the low 8 bits of the bit length are sent; for example, 96 is
                            ' sent as &H60.
                            Params(iOffset + 6) = iMaskBitLen And &HFF
                            iOffset += 7
                            ' MaskDatas must hold at least iMaskByteLen bytes.
                            Array.Copy(.MaskDatas, 0, Params, iOffset, iMaskByteLen)
                            iOffset += iMaskByteLen
                        End With
                    Next i
                    If iOffset > 0 Then
                        ReDim Preserve Params(0 To iOffset - 1)
                        bResult = Me.m_oGNetPlus.Query(61, Params, -1, 0, 0, 0, -1)
                    End If
                End If
        End Select
        Return bResult
    End Function

    Public Function SearchTag(ByVal bNewMode As SearchTagMode) As Boolean
        ' Relies on SearchTagMode values converting to matching SearchTagCommand values. A mode
        ' that is not one of the handled commands returns False.
        Return Me.SearchTag(CType(bNewMode, SearchTagCommand), DirectCast(Nothing, Gen2.SelectTagInfo))
    End Function

    Public Function SearchTag(ByVal bIsNewSearch As Boolean, ByVal oSelectTagInfo As Gen2.SelectTagInfo) As Boolean
        Dim bSearchTagCommand As SearchTagCommand = SearchTagCommand.NewSearch
        If (Not bIsNewSearch) Then
            bSearchTagCommand = SearchTagCommand.AddSearch
        End If
        Return Me.SearchTag(bSearchTagCommand, oSelectTagInfo)
    End Function

    Public Function SearchTag(ByVal oSelectTagInfo As Gen2.SelectTagInfo) As Boolean
        Return Me.SearchTag(True, oSelectTagInfo)
    End Function

    Public Function SearchTag(ByVal oTagInfo As TagInfo) As Boolean
        ' GetSelectTagInfo builds the selection from the tag, and it is always sent as a new
        ' search.
        Return Me.SearchTag(True, Me.GetSelectTagInfo(oTagInfo))
    End Function

    Public Function SearchTag(ByVal bIsNewSearch As Boolean, ByVal bMemBank As Gen2.MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskDatas() As Byte) As Boolean
        ' A new search matches into SL/A and sends the rest to not-SL/B; an added search sends
        ' non-matching tags to not-SL/B. Both use session S0.
        Dim bAction As Gen2.SelectTagAction
        If bIsNewSearch Then
            bAction = Gen2.SelectTagAction.Match_To_SL_A_Else_To_NSL_B
        Else
            bAction = Gen2.SelectTagAction.Not_Match_To_NSL_B
        End If
        Return Me.SearchTag(bIsNewSearch, New Gen2.SelectTagInfo(Gen2.QuerySelectFlag.Inventoried_flag_for_Session_S0, New Gen2.SelectMemBankInfo() {New Gen2.SelectMemBankInfo(bAction, bMemBank, iMaskStartBit, bMaskDatas)}))
    End Function

    Public Function SearchTag(ByVal bIsNewSearch As Boolean, ByVal bMemBank As Gen2.MemBank, ByVal bMaskDatas() As Byte) As Boolean
        ' Passes -1 as the start bit, and SelectMemBankInfo receives it as is.
        Return Me.SearchTag(bIsNewSearch, bMemBank, -1, bMaskDatas)
    End Function

    Public Function SearchTag(ByVal bMemBank As Gen2.MemBank, ByVal iMaskStartBit As Integer, ByVal bMaskDatas() As Byte) As Boolean
        Return Me.SearchTag(True, bMemBank, iMaskStartBit, bMaskDatas)
    End Function

    Public Function SearchTag(ByVal bMemBank As Gen2.MemBank, ByVal bMaskDatas() As Byte) As Boolean
        Return Me.SearchTag(True, bMemBank, -1, bMaskDatas)
    End Function

    ' Switch to other active mode.
    Public Function SetActiveMode(ByVal ActiveMode As ActiveMode) As Boolean
        Dim bResult As Boolean = False
        ' Exchange sets the flag and returns its old value. A call made while another is running
        ' returns False at once instead of waiting.
        If (0 = Threading.Interlocked.Exchange(Me.m_iWaitForActiveMode, 1)) Then ' prevent run in multythreading mode.
            Try
                With Me.m_oGNetPlus
                    bResult = .Query(18, CByte(ActiveMode))
                    If bResult Then
                        bResult = False
                        Dim Params() As Byte = Nothing
                        ' Success needs both the query and a non-Nothing reply value; the reply
                        ' content is not examined.
                        If (.GetReplyValue(Params, -1, 0)) AndAlso (Not (Params Is Nothing)) Then
                            bResult = True
                        End If
                    End If
                End With
            Catch ex As System.Exception
                ' Exceptions are reported and swallowed, leaving the result False.
                DisplayException("UM800L.SetActiveMode - ", ex)
            End Try
            ' Cleared after the Try so that an exception cannot leave the guard set.
            Me.m_iWaitForActiveMode = 0
        End If
        Return bResult
    End Function

    ' Set active mode (or get it when oSettings is Nothing), if it fails then return Nothing.
    '
    Public Function SetActiveMode(ByVal oSettings As ActiveModeSettings) As ActiveModeSettings
        Dim oRet As ActiveModeSettings = Nothing
        ' Uses its own flag, separate from the ActiveMode overload, so the two overloads do not
        ' block each other. A busy guard returns Nothing. When oSettings is Nothing, the query
        ' carries no parameters and only reads the mode.
        If (0 = Threading.Interlocked.Exchange(Me.m_iSetActiveMode, 1)) Then ' prevent run in multythreading mode.
            Dim bIsSupported As Boolean = Me.m_bIsTagEventTypeSupported
            Try
                With Me.m_oGNetPlus
                    Dim bResult As Boolean, iParamsLength As Integer = 0
                    If (Not (oSettings Is Nothing)) Then
                        Dim Params() As Byte
                        Params = oSettings.ToBytes
                        iParamsLength = Params.Length
                        bResult = .Query(18, Params, -1, 0, 0, 0, -1)
                    Else
                        bResult = .Query(18)
                    End If
                    If bResult Then
                        Dim Params() As Byte = Nothing
                        ' Any call other than a one-byte set, including the read, marks support as
                        ' checked and assumes no support unless the reply carries a second byte.
                        If (iParamsLength <> 1) Then Me.m_bIsTagEventTypeChecked = True : bIsSupported = False
                        bResult = .GetReplyValue(Params, -1, 0)
                        If bResult Then
                            If (Not (Params Is Nothing)) AndAlso (0 < Params.Length) Then
                                Dim bActiveMode As ActiveMode = Params(0)
                                Dim bTagEventType As TagEventTypeConstants = TagEventTypeConstants.Unsupported
                                ' A reply of {2, 1} gives mode 2 with event type 1 and sets
                                ' support to True. A one-byte reply gives event type Unsupported.
                                If 2 <= Params.Length Then bIsSupported = True : bTagEventType = Params(1)
                                oRet = New ActiveModeSettings(bActiveMode, bTagEventType)
                            Else
                                bResult = False
                            End If
                        End If
                    End If
                End With
            Catch ex As System.Exception
                DisplayException("UM800L.SetActiveMode - ", ex)
            End Try
            ' A failed call or a one-byte set keeps the result of the last check.
            Me.m_bIsTagEventTypeSupported = bIsSupported
            Me.m_iSetActiveMode = 0
        End If
        Return oRet
    End Function

    Public Function SetActiveMode(ByVal iActiveMode As ActiveMode, ByVal iTagEventType As TagEventTypeConstants) As ActiveModeSettings
        Return Me.SetActiveMode(New ActiveModeSettings(iActiveMode, iTagEventType))
    End Function

    Public Function GetActiveMode() As ActiveModeSettings
        Dim oSettings As ActiveModeSettings = Nothing
        ' Passing Nothing turns SetActiveMode into a read of the current settings.
        Return Me.SetActiveMode(oSettings)
    End Function

    Public ReadOnly Property IsTagEventTypeSupported() As Boolean
        Get
            ' Queries the device only until a check has been recorded. If the guard is busy, the
            ' flag stays unchecked and the stored value is returned.
            If (Not Me.m_bIsTagEventTypeChecked) Then GetActiveMode()
            Return Me.m_bIsTagEventTypeSupported
        End Get
    End Property

    Public Property IsNewSetFrequencySupported() As Boolean
        Get
            Return Me.m_bIsNewSetFrequencySupported
        End Get
        Set(ByVal value As Boolean)
            Me.m_bIsNewSetFrequencySupported = value
        End Set
    End Property

    Public Function GetFrequency() As UHFFrequencyList
        Return Me.GetFrequency(False)
    End Function

    ''' <summary>
    ''' An 8-byte header gives the profile, the channel count and three big-endian 16-bit values.
    ''' The channel table then comes from GetEEPROM(38) at 4 bytes per channel, or GetEEPROM(39)
    ''' with one threshold byte followed by 3 bytes per channel. A failed header read returns
    ''' Nothing. A failed table read returns the list with no channels.
    ''' </summary>
    Public Function GetFrequency(ByVal bIsRSSIThreshHoldOnHead As Boolean) As UHFFrequencyList
        Dim oUHFFrequencyList As UHFFrequencyList = Nothing, iLength As Integer
        Dim Params() As Byte = New Byte(0 To 8 - 1) {}, bResult As Boolean = Me.GetEEPROM(30, Params.Length, Params, 0)
        If bResult Then
            Dim ProfileID As UHFFrequencyList.FrequencyProfileIDConstants
            ' A profile byte of &HFF maps to Europe; any other byte is cast to the enum.
            If Params(0) = &HFF Then
                ProfileID = UHFFrequencyList.FrequencyProfileIDConstants.Europe
            Else
                ProfileID = Params(0)
            End If
            Dim NumberOfChannels As Byte = Params(1), FirstChannel As Integer, MinimumFrequency As Integer, MaximumFrequency As Integer
            FirstChannel = (CInt(Params(2)) << 8) Or Params(3)
            MinimumFrequency = (CInt(Params(4)) << 8) Or Params(5)
            MaximumFrequency = (CInt(Params(6)) << 8) Or Params(7)
            oUHFFrequencyList = New UHFFrequencyList(ProfileID, FirstChannel, MinimumFrequency, MaximumFrequency)
            Params = Nothing
            If FirstChannel = &HFFFF Then FirstChannel = 1
            If MinimumFrequency = &HFFFF Then MinimumFrequency = 10000
            If MaximumFrequency = &HFFFF Then MaximumFrequency = 0
            Dim iSkip As Integer
            If bIsRSSIThreshHoldOnHead Then
                iSkip = 3 : iLength = (65)
            Else
                iSkip = 4 : iLength = (53)
            End If
            ' For example, 10 channels take 40 bytes without the threshold, or 30+1 = 31 bytes
            ' with it. Zero channels skip the table read entirely.
            iLength = NumberOfChannels * iSkip
            If bIsRSSIThreshHoldOnHead Then iLength += 1 ' Add RSSIThreshHold
            If 0 < iLength Then
                Params = New Byte(0 To iLength - 1) {}
                If bIsRSSIThreshHoldOnHead Then
                    bResult = GetEEPROM(39, Params.Length, Params, 0)
                Else
                    bResult = GetEEPROM(38, Params.Length, Params, 0)
                End If
                If bResult Then
                    Dim iIndex As Integer = 0
                    Dim iRSSIThreshHold As Integer? = Nothing ' Default value.
                    Dim oFrequency As UHFFrequency

                    If bIsRSSIThreshHoldOnHead Then
                        ' The leading threshold byte applies to every channel, and the channel
                        ' records start at index 1.
                        iRSSIThreshHold = Params(0) : iIndex = 1
                    End If
                    With oUHFFrequencyList
                        For i As Integer = iIndex To iLength - 1 Step iSkip
                            oFrequency = If(iRSSIThreshHold.HasValue, UHFFrequency.CreateFromBytes(False, iRSSIThreshHold.Value, Params, i), UHFFrequency.CreateFromBytes(False, Params, i))
                            ' Parsing stops at the first record CreateFromBytes cannot build, and
                            ' the channels read before it are kept.
                            If (oFrequency Is Nothing) Then
                                Exit For
                            End If
                            .Add(oFrequency)
                        Next
                    End With
                End If
            End If
        End If
        Return oUHFFrequencyList
    End Function

#End Region

End Class
