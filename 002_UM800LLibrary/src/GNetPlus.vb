Option Strict On

Imports System.ComponentModel
Imports System.Threading

<DebuggerNonUserCode()> _
Partial Public Class GNetPlus
    Inherits Component
    Implements IMSComm
    ''' <summary>
    ''' Largest data length a GNetPlus packet can carry, because the length travels in one byte; the
    ''' same value also serves throughout as the &amp;HFF mask for taking the low byte of an
    ''' integer.
    ''' </summary>
    Public Const GNETPLUS_PACKAGE_MAX_DATA_SIZE As Integer = &HFF
    ''' <summary>
    ''' Lower bound that the MaxPackageDataSize setter clamps to; any value of 16 or less becomes
    ''' 16.
    ''' </summary>
    Public Const GNETPLUS_PACKAGE_MIN_DATA_SIZE As Integer = &H10
    ''' <summary>
    ''' Chunk size that GetRegister and SetRegister fall back to when the configured package size is
    ''' below 1, and the size Polling assumes when the device reply has fewer than two data bytes.
    ''' </summary>
    Private Const GNETPLUS_PACKAGE_DEFAULT_DATA_SIZE As Integer = &H80
    ''' <summary>
    ''' The pause in milliseconds between QueryEx attempts.
    ''' </summary>
    Private Const QUERY_RETRY_DELAY As Integer = &H32

#Region "Events"
    ' === MSComm Events ===
    ' OnComm
    ' OnPort
    ' === GNetPlus Events ===
    ' OnPortOpen
    ' OnGNetPlus
    ' OnGNetEvent
    ' OnGNetError
    ' OnGNetPlusError
    ' OnMonitor
    ' OnReplyWithoutQuery 

    Public Event OnComm As IMSComm.OnCommEventHandler Implements IMSComm.OnComm
    Public Event OnPort As IMSComm.OnPortEventHandler Implements IMSComm.OnPort
    ''' <summary>
    ''' OnPortOpen is raised directly from the CommPort, PortOpen and Settings setters, on the
    ''' caller's thread, and exceptions from its handlers are swallowed.
    ''' </summary>
    Public Event OnPortOpen As OnPortOpenHandler
    Public Event OnGNetEvent As OnGNetEventHandler
    Public Event OnGNetPlus As OnGNetPlusEventHandler
    ''' <summary>
    ''' Raised synchronously from doDataReceive, which may be running on the receive thread,
    ''' whenever a GNetPlus reply arrives while no QueryEx is waiting; handlers that set Handled
    ''' keep the packet out of the Rx buffer and the reply list.
    ''' </summary>
    Public Event OnReplyWithoutQuery As OnReplyWithoutQueryHandler
    Public Event OnGNetPlusError As OnGNetErrorHandler
    Public Event OnGNetError As OnGNetErrorHandler
    ''' <summary>
    ''' Output monitoring is raised directly by Write, Output, SendGNetCMD and QueryEx, while input
    ''' monitoring is queued through PostEvent and raised later by OnPostEvent.
    ''' </summary>
    Public Event OnMonitor As OnMonitorEventHandler

#End Region

    ''' <summary>
    ''' Address used by every Query overload. QueryEx overwrites it with the address byte of each
    ''' checksum-valid reply, which is what SetSlaveAddress checks afterwards.
    ''' </summary>
    Public CurrentAddress As Byte = &H0
    ''' <summary>
    ''' Number of complete send-and-wait attempts each QueryEx makes; each attempt waits up to its
    ''' own full timeout, and attempts are separated by QUERY_RETRY_DELAY.
    ''' </summary>
    Public GNetRetry As Integer = 1
    ''' <summary>
    ''' Result of the latest operation: device error codes taken from NAK replies, or the
    ''' IDS_GNET_ERR codes set by this class. QueryEx resets it to OK before sending.
    ''' </summary>
    Private m_iGNetErrorCode As GNetErrorConstants = GNetErrorConstants.IDS_MF_ERR_OK
    ''' <summary>
    ''' Function byte that marks a received GNetPlus packet as an unsolicited device event instead
    ''' of a reply; see the GNetPlusEventCode setter for the values it refuses.
    ''' </summary>
    Private m_bGNetPlusEventCode As Byte = GNET_EVN
    ''' <summary>
    ''' Bit flags: the GNetPlus bit is set while QueryEx waits and the GNet bit while SendGNetCMD
    ''' waits. doDataReceive uses them to parse the matching frame type even when GNetEvent excludes
    ''' it, and QueryEx refuses to start while its bit is set.
    ''' </summary>
    Private m_iGNetCMDMode As GNetCMDModeConstants = GNetCMDModeConstants.GNetCMD_None
    ''' <summary>
    ''' Tick count of the previous receive batch; when the gap to the next batch reaches
    ''' GNetTimeout, doDataReceive abandons any half-received frame before parsing new bytes.
    ''' </summary>
    Private m_iLastReceivedTicks As Integer = Environment.TickCount
    Private WithEvents m_oWinMsg As New WinMsgMgr
    ''' <summary>
    ''' Chunk size used by GetRegister and SetRegister. Opening the port resets it to 255 and
    ''' Polling replaces it with the value the device reports.
    ''' </summary>
    Private m_iMaxPackageDataSize As Integer = GNETPLUS_PACKAGE_MAX_DATA_SIZE
    ''' <summary>
    ''' Port list gathered from all transports by NumberOfCommPorts; the tick count below records
    ''' when it was built so the enumeration methods can reuse it for up to 100 ms.
    ''' </summary>
    Private m_oPortInfoList As New List(Of PortInfo)
    Private m_iPortListTickCount As Integer
    ''' <summary>
    ''' Set while SendGNetCMD is sending and waiting; a nested call made during that wait, for
    ''' example from an event handler run by DoEvents, returns Nothing without sending.
    ''' </summary>
    Private m_bIsSendCMD As Boolean
    Public CommMonitorType As CommMonitorTypeConstants = CommMonitorTypeConstants.comMonitorNone
    ''' <summary>
    ''' Set by the OnComm handler when the transport reports a framing error; it ends the current
    ''' QueryEx attempt's wait loop early and is cleared at the start of every attempt.
    ''' </summary>
    Private m_bIsFrameError As Boolean
    ''' <summary>
    ''' Counts SendGNetCMD and QueryEx calls in progress, including calls still waiting for the
    ''' lock, so GNetBusy can report activity.
    ''' </summary>
    Private m_iBusy As Integer = 0

    ' Const for GNetPlus
    Private Const GNET_SOH As Byte = 1
    Private Const GNET_STX As Byte = 2
    Private Const GNET_CR As Byte = 13
    ''' <summary>
    ''' Function codes a device puts in a GNetPlus reply: ACK for success with optional data, NAK
    ''' for failure with an error code in the data.
    ''' </summary>
    Protected Friend Const GNET_ACK As Byte = 6
    Protected Friend Const GNET_NAK As Byte = 21
    Private Const GNET_EVN As Byte = 18

    ''' <summary>
    ''' Offsets into a received GNetPlus packet as stored in m_oGNetBuffer, where the leading SOH
    ''' has already been dropped: address 0, function 1, length 2, data from 3. The header size of 5
    ''' is these three bytes plus the two CRC bytes, so data size equals package size minus 5.
    ''' </summary>
    Friend Const GNETPACKAGE_ADDR As Integer = 0
    Friend Const GNETPACKAGE_FUNCTION As Integer = 1
    Friend Const GNETPACKAGE_LENGTH As Integer = 2
    Friend Const GNETPACKAGE_DATA As Integer = 3
    Friend Const GNETPACKAGE_HEADER_SIZE As Integer = 5

    ' Date-Time constants for GNetPlus 
    Private Const GNETTIME_SECOND As Integer = 0
    Private Const GNETTIME_MINUTE As Integer = 1
    Private Const GNETTIME_HOUR As Integer = 2
    Private Const GNETTIME_DAYOFWEEK As Integer = 3
    Private Const GNETTIME_DAY As Integer = 4
    Private Const GNETTIME_MONTH As Integer = 5
    Private Const GNETTIME_YEAR As Integer = 6

    ''' <summary>
    ''' Bytes that were not consumed by a recognised frame; this is what Read, Input and
    ''' InBufferCount expose, capped by doDataReceive at the Rx limit.
    ''' </summary>
    Private m_oRxBuffer As New ByteBuffer
    ''' <summary>
    ''' Frame currently being assembled by doDataReceive, without its SOH or STX start byte; it
    ''' survives between calls so a frame split across several reads is continued.
    ''' </summary>
    Private m_oGNetBuffer As New GNetBuffer
    ''' <summary>
    ''' Data part of the last ACK or NAK reply taken by QueryEx, or the assembled register contents
    ''' after a successful GetRegister; GetReplyValue reads from here.
    ''' </summary>
    Private m_oGNetPlusReply As New ByteBuffer
    ''' <summary>
    ''' Every GNetPlus reply packet collected since QueryEx last cleared the list, capped at 1024
    ''' entries by doDataReceive and guarded by its own SyncLock.
    ''' </summary>
    Private m_oGNetPlusReplys As New List(Of GNetBuffer)
    ''' <summary>
    ''' Reply slots filled by doDataReceive and polled by the waiting methods: m_tGNetPlus for
    ''' QueryEx and m_tGNet for SendGNetCMD.
    ''' </summary>
    Private m_tGNetPlus As New GNetPackage
    Private m_tGNet As New GNetPackage

    ''' <summary>
    ''' Transport currently in use; declared WithEvents so its OnComm event reaches
    ''' m_oMSComm_OnComm, and most IMSComm members simply forward to it.
    ''' </summary>
    Private WithEvents m_oMSComm As IMSComm
    ''' <summary>
    ''' All registered transports, at most one per concrete type; its instance also serves as the
    ''' lock that serialises SendGNetCMD and QueryEx.
    ''' </summary>
    Private m_oMSCommList As New List(Of IMSComm)
    ''' <summary>
    ''' Kept in a field so the identical delegate instance is attached to the OnPort event of each
    ''' transport added.
    ''' </summary>
    Private ReadOnly m_oOnPortHandler As IMSComm.OnPortEventHandler = AddressOf m_oMSComms_OnPort

    ''' <summary>
    ''' Wait limit for SendGNetCMD; doDataReceive calls Reset on it for every payload byte of a GNet
    ''' reply, so a long reply that keeps arriving does not time out.
    ''' </summary>
    Private m_oSendGNetCmdTimeout As New Timeout
    ''' <summary>
    ''' Which frame kinds doDataReceive parses when no command is pending; with GNetEvent_None every
    ''' received byte also goes to the Rx buffer.
    ''' </summary>
    Public GNetEvent As GNetEventConstants = GNetEventConstants.GNetEvent_Both
    Public GNetTimeout As Integer = 1000
    ''' <summary>
    ''' When above zero, successful exchanges are followed by WaitReceiveEmpty, which waits until
    ''' the line has been quiet this many milliseconds (never longer than GNetTimeout).
    ''' </summary>
    Public HalfDuplexTimeout As Integer = 0
    ''' <summary>
    ''' Encoding used to turn string parameters, passwords, records and register strings into bytes
    ''' and back.
    ''' </summary>
    Private m_oEncoding As System.Text.Encoding = System.Text.Encoding.Default
    ''' <summary>
    ''' Exception caught by the last Write, Output or QueryEx; cleared at the start of each of those
    ''' calls.
    ''' </summary>
    Private m_oLastError As Exception

    ''' <summary>
    ''' Formats the process id and managed thread id as "process.thread".
    ''' </summary>
    Protected Function GetCurrentProccessThreadID() As String
        Return CStr(Process.GetCurrentProcess.Id) & "." & CStr(Thread.CurrentThread.ManagedThreadId)
    End Function

    ''' <summary>
    ''' Registers each non-null transport passed in, subject to the filtering in AddMSComm, and
    ''' creates a default MSComm when none was accepted, so a current transport always exists after
    ''' construction.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Sub New(ByVal ParamArray oMSComms() As IMSComm)
        If oMSComms IsNot Nothing Then
            For Each oMSComm As IMSComm In oMSComms
                If oMSComm IsNot Nothing Then
                    AddMSComm(oMSComm)
                End If
            Next
        End If
        If 0 = m_oMSCommList.Count Then
            AddMSComm(New MSComm)
        End If
    End Sub

    ''' <summary>
    ''' Sets the flag that the SendGNetCMD and QueryEx wait loops check; both reset it when they
    ''' start, so calling Cancel only affects a wait already in progress.
    ''' </summary>
    Public Sub Cancel()
        m_bIsCancel = True
    End Sub

#Region "public property for GNetPlus"
    Public ReadOnly Property LastErrorCode() As GNetErrorConstants
        Get
            Return m_iGNetErrorCode
        End Get
    End Property
    ''' <summary>
    ''' Lets other parts of the assembly record an error code that LastErrorCode will then report.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Protected Friend Sub SetLastErrorCode(ByVal iGNetErrorCode As GNetErrorConstants)
        m_iGNetErrorCode = iGNetErrorCode
    End Sub
#End Region
#Region "private method for MSComm"
    ''' <summary>
    ''' Receives the current transport's OnComm events. The event code is read from m_oMSComm, not
    ''' from sender. Receive notifications only wake the receive thread when it exists, so reading
    ''' stays on one path; otherwise the data is parsed here directly.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Sub m_oMSComm_OnComm(ByVal sender As Object) Handles m_oMSComm.OnComm
        Dim oMSComm As IMSComm
        If TypeOf (sender) Is IMSComm Then
            oMSComm = CType(sender, IMSComm)
        Else
            oMSComm = m_oMSComm
        End If
        Dim iCommEvent As IMSComm.CommEventConstants = m_oMSComm.CommEvent
        If IMSComm.CommEventConstants.comEvReceive = iCommEvent Then
            ' MSComm內部又開一個Thread, 雖然OnData 不會再進來
            ' 但是MSComm本身會一直post Message, 所以要等待OnDataReceive return後
            ' 再把後續的Message清除掉
            ' 否則不管MSComm.Event = OnData會再次進入OnData事件
            ' 重複RaiseEvent OnData
            If m_oReceiveThreadWait IsNot Nothing Then
                ReceiveThreadWaitSet()
            Else
                OnDataReceive()
            End If
        Else
            ' A framing error is remembered so the running QueryEx attempt stops waiting; the
            ' event is still posted so OnComm subscribers see it.
            If IMSComm.CommEventConstants.comEventFrame = iCommEvent Then
                m_bIsFrameError = True
            End If
            PostCommEvent(iCommEvent)
        End If
    End Sub
    ''' <summary>
    ''' Port notifications from any registered transport are queued and re-raised as OnPort from
    ''' OnPostEvent.
    ''' </summary>
    Private Sub m_oMSComms_OnPort(sender As Object, iAction As IMSComm.CommPortEventConstants, CommPort As String)
        PostEvent(New OnPortEventArgs(iAction, CommPort))
    End Sub
    ''' <summary>
    ''' Ignores Nothing, a transport already in the list, and any transport whose exact runtime type
    ''' matches one already registered. The first transport accepted becomes the current one.
    ''' </summary>
    Public Sub AddMSComm(ByVal oMSComm As IMSComm)
        If oMSComm IsNot Nothing AndAlso Not m_oMSCommList.Contains(oMSComm) Then
            Dim bIsMyType As Boolean = False
            Dim oType As Type = oMSComm.GetType
            Dim iIndex As Integer
            For iIndex = 0 To m_oMSCommList.Count - 1
                bIsMyType = oType.Equals(m_oMSCommList(iIndex).GetType)
                If bIsMyType Then
                    Exit For
                End If
            Next
            If Not bIsMyType Then
                m_oMSCommList.Add(oMSComm)
                AddHandler oMSComm.OnPort, m_oOnPortHandler
                If m_oMSComm Is Nothing Then
                    m_oMSComm = oMSComm
                End If
            End If
        End If
    End Sub
    Public ReadOnly Property MSCommCount() As Integer
        Get
            Return m_oMSCommList.Count
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing instead of throwing when Index is outside 0 to MSCommCount - 1.
    ''' </summary>
    Default Public ReadOnly Property MSComm(ByVal Index As Integer) As IMSComm
        Get
            Dim oMSComm As IMSComm = Nothing
            If Index >= 0 AndAlso Index < m_oMSCommList.Count Then
                oMSComm = m_oMSCommList(Index)
            End If
            Return oMSComm
        End Get
    End Property
    Public ReadOnly Property CurrentMSComm() As IMSComm
        Get
            Return m_oMSComm
        End Get
    End Property
    Public Property Break() As Boolean Implements IMSComm.Break
        Get
            Return m_oMSComm.Break
        End Get
        Set(ByVal value As Boolean)
            m_oMSComm.Break = value
        End Set
    End Property
    Public ReadOnly Property CDHolding() As Boolean Implements IMSComm.CDHolding
        Get
            Return m_oMSComm.CDHolding
        End Get
    End Property
    ''' <summary>
    ''' Value reported by CommEvent; fireOnCommEvent sets it only while OnComm handlers run and
    ''' restores the previous value afterwards.
    ''' </summary>
    Private m_iCommEvent As IMSComm.CommEventConstants = 0
    Public ReadOnly Property CommEvent() As IMSComm.CommEventConstants Implements IMSComm.CommEvent
        Get
            Return m_iCommEvent
        End Get
    End Property
    Public Property PortName() As String
        Get
            Return CommPort
        End Get
        Set(ByVal value As String)
            CommPort = value
        End Set
    End Property
    ''' <summary>
    ''' Names containing a colon pass through unchanged. Otherwise leading letters are gathered,
    ''' digits count only after a letter, and any other character stops the scan; the letters
    ''' followed by the digits are returned, or Nothing when either part is empty. Examples: "COM3"
    ''' gives "COM3"; "COM 3" stops at the space and gives Nothing; "3" gives Nothing.
    ''' </summary>
    Private Function FilterPortName(ByVal szPortName As String) As String
        If szPortName IsNot Nothing Then
            Dim iIndex As Integer = szPortName.IndexOf(":"c)
            If 0 > iIndex Then
                Dim oString As New System.Text.StringBuilder
                Dim oNumber As New System.Text.StringBuilder
                For Each c As Char In szPortName
                    If Char.IsNumber(c) Then
                        ' 數字必須在有string的情況下出現
                        If 0 >= oString.Length Then
                            Exit For
                        End If
                        oNumber.Append(c)
                    ElseIf Char.IsLetter(c) Then
                        oString.Append(c)
                    Else
                        Exit For
                    End If
                Next
                szPortName = Nothing
                If 0 < oString.Length AndAlso 0 < oNumber.Length Then
                    With oString
                        .Append(oNumber)
                        szPortName = .ToString
                    End With
                End If
            End If
        End If
        Return szPortName
    End Function
    ''' <summary>
    ''' When the current transport does not claim the new name, it is closed (raising OnPortOpen
    ''' False) and the first registered transport that claims the filtered name becomes current; if
    ''' none does, the current one is kept. The port is left closed, so callers must set PortOpen
    ''' again.
    ''' </summary>
    Public Property CommPort() As String Implements IMSComm.CommPort
        Get
            Dim szCommPort As String = Nothing
            If m_oMSComm IsNot Nothing Then
                szCommPort = m_oMSComm.CommPort
            End If
            Return szCommPort
        End Get
        Set(ByVal value As String)
            If m_oMSComm IsNot Nothing Then
                Dim iIndex As Integer
                Dim szCommPort As String = FilterPortName(value)
                With m_oMSComm
                    If Not .IsMyCommPort(szCommPort) Then
                        If .PortOpen Then
                            .PortOpen = False
                            Try
                                RaiseEvent OnPortOpen(Me, False)
                            Catch ex As Exception
                            End Try
                            Thread.Sleep(250)
                        End If
                        For iIndex = 0 To m_oMSCommList.Count - 1
                            If m_oMSCommList(iIndex).IsMyCommPort(szCommPort) Then
                                m_oMSComm = m_oMSCommList(iIndex)
                                Exit For
                            End If
                        Next
                    End If
                End With
                ' The raw value is kept when the chosen transport accepts it, otherwise the
                ' filtered name is assigned.
                With m_oMSComm
                    If Not .IsMyCommPort(value) Then
                        value = szCommPort
                    End If
                    .CommPort = value
                End With
            End If
        End Set
    End Property
    Public ReadOnly Property CTSHolding() As Boolean Implements IMSComm.CTSHolding
        Get
            Return m_oMSComm.CTSHolding
        End Get
    End Property
    Public ReadOnly Property DSRHolding() As Boolean Implements IMSComm.DSRHolding
        Get
            Return m_oMSComm.DSRHolding
        End Get
    End Property
    ''' <summary>
    ''' Each cached field like this one keeps the value last set by the caller so the PortOpen
    ''' setter can apply it again to whichever transport is current when the port opens, since
    ''' CommPort may have switched transports in between.
    ''' </summary>
    Private m_bIsDTREnable As Boolean
    Public Property DTREnable() As Boolean Implements IMSComm.DTREnable
        Get
            Return m_oMSComm.DTREnable
        End Get
        Set(ByVal value As Boolean)
            m_bIsDTREnable = value
            m_oMSComm.DTREnable = value
        End Set
    End Property
    Public Property EOFEnable() As Boolean Implements IMSComm.EOFEnable
        Get
            Return m_oMSComm.EOFEnable
        End Get
        Set(ByVal value As Boolean)
            m_oMSComm.EOFEnable = value
        End Set
    End Property
    Private m_iHandShaking As IMSComm.HandshakeConstants = IMSComm.HandshakeConstants.comNone
    Public Property HandShaking() As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
        Get
            Return m_oMSComm.HandShaking
        End Get
        Set(ByVal value As IMSComm.HandshakeConstants)
            m_iHandShaking = value
            m_oMSComm.HandShaking = value
        End Set
    End Property
    ''' <summary>
    ''' The getter first drains the transport through the parser, so it reports bytes waiting in
    ''' m_oRxBuffer after framed data has been removed, not the raw transport count.
    ''' </summary>
    Public Property InBufferCount() As Integer Implements IMSComm.InBufferCount
        Get
            With m_oMSComm
                If .PortOpen AndAlso .InBufferCount > 0 Then
                    OnDataReceive()
                End If
            End With
            Return m_oRxBuffer.Size
        End Get
        Set(ByVal value As Integer)
            ' Only zero is acted on, and it clears the transport's input buffer; bytes already
            ' moved into m_oRxBuffer stay there.
            If value = 0 Then
                m_oMSComm.InBufferCount = 0
            End If
        End Set
    End Property
    Private m_iInBufferSize As Integer = 10240
    Public Property InBufferSize() As Integer Implements IMSComm.InBufferSize
        Get
            Return m_oMSComm.InBufferSize
        End Get
        Set(ByVal value As Integer)
            m_iInBufferSize = value
            m_oMSComm.InBufferSize = value
        End Set
    End Property
    ''' <summary>
    ''' Pulls pending transport data through the parser, then removes and copies up to the smallest
    ''' of the buffered count, iLength and the room left in bBuffer after iOffset. Example: 10 bytes
    ''' buffered, iLength 4, an 8-byte array and iOffset 6 give 4, then 2 bytes copied.
    ''' </summary>
    Public Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Read
        Dim iReadCount As Integer
        Dim iCount As Integer
        m_oLastError = Nothing
        With m_oMSComm
            If .PortOpen AndAlso .InBufferCount > 0 Then
                OnDataReceive()
            End If
        End With
        iCount = m_oRxBuffer.Size
        If iCount > iLength Then
            iCount = iLength
        End If
        If iCount + iOffset > bBuffer.Length Then
            iCount = bBuffer.Length - iOffset
        End If
        If iCount > 0 Then
            iReadCount = m_oRxBuffer.Take(bBuffer, iOffset, iCount)
        End If
        Return iReadCount
    End Function
    ''' <summary>
    ''' Takes everything buffered, or at most m_iInputLen bytes when that is above zero: with 30
    ''' bytes buffered and InputLen 16, 16 are returned and 14 remain. With nothing buffered, text
    ''' mode yields an empty string and binary mode yields Nothing.
    ''' </summary>
    Public ReadOnly Property Input() As Object Implements IMSComm.Input
        Get
            Dim bBuffer() As Byte = Nothing
            Dim oData As Object = Nothing
            Dim iCount As Integer
            ' 先呼叫, 可以callback OnDataReceive
            With m_oMSComm
                If .PortOpen AndAlso .InBufferCount > 0 Then
                    OnDataReceive()
                End If
            End With
            iCount = m_oRxBuffer.Size
            If iCount > 0 AndAlso m_iInputLen > 0 AndAlso iCount > m_iInputLen Then
                iCount = m_iInputLen
            End If
            If iCount > 0 Then
                ReDim bBuffer(iCount - 1)
                Read(bBuffer, 0, iCount)
            End If
            Select Case InputMode
                Case IMSComm.InputModeConstants.comInputModeText
                    oData = If(bBuffer Is Nothing, String.Empty, System.Text.Encoding.Default.GetString(bBuffer))
                Case Else
                    oData = bBuffer
            End Select
            Return oData
        End Get
    End Property
    Private m_iInputLen As Integer = 0
    Public Property InputLen() As Integer Implements IMSComm.InputLen
        Get
            Return m_oMSComm.InputLen
        End Get
        Set(ByVal value As Integer)
            m_iInputLen = value
            m_oMSComm.InputLen = value
        End Set
    End Property
    Private m_iInputMode As IMSComm.InputModeConstants = IMSComm.InputModeConstants.comInputModeBinary
    Public Property InputMode() As IMSComm.InputModeConstants Implements IMSComm.InputMode
        Get
            Return m_oMSComm.InputMode
        End Get
        Set(ByVal value As IMSComm.InputModeConstants)
            m_iInputMode = value
            m_oMSComm.InputMode = value
        End Set
    End Property
    Public Property NullDiscard() As Boolean Implements IMSComm.NullDiscard
        Get
            Return m_oMSComm.NullDiscard
        End Get
        Set(ByVal value As Boolean)
            m_oMSComm.NullDiscard = value
        End Set
    End Property
    Public Property OutBufferCount() As Integer Implements IMSComm.OutBufferCount
        Get
            Return m_oMSComm.OutBufferCount
        End Get
        Set(ByVal value As Integer)
            m_oMSComm.OutBufferCount = value
        End Set
    End Property
    Private m_iOutBufferSize As Integer = 10240
    Public Property OutBufferSize() As Integer Implements IMSComm.OutBufferSize
        Get
            Return m_oMSComm.OutBufferSize
        End Get
        Set(ByVal value As Integer)
            m_iOutBufferSize = value
            m_oMSComm.OutBufferSize = value
        End Set
    End Property
    ''' <summary>
    ''' Writes a copy of the requested slice, trimming a length that runs past the array: a 10-byte
    ''' array with iOffset 6 and iLength 8 sends 4 bytes. Failures set LastErrorCode and are not
    ''' thrown; the return value is what the transport reports as written.
    ''' </summary>
    Public Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Write
        Dim iCount As Integer = 0
        m_oLastError = Nothing
        If m_oMSComm IsNot Nothing AndAlso m_oMSComm.PortOpen AndAlso bBuffer IsNot Nothing Then
            If iLength + iOffset > bBuffer.Length Then
                iLength = bBuffer.Length - iOffset
            End If
            If iLength > 0 Then
                Dim bData(iLength - 1) As Byte
                Array.Copy(bBuffer, iOffset, bData, 0, iLength)
                Try
                    iCount = m_oMSComm.Write(bData, 0, iLength)
                    If 0 < iCount AndAlso 0 <> (CommMonitorType And CommMonitorTypeConstants.comMonitorRAW) Then
                        RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, bData)
                    End If
                Catch oEx As Exception
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                    m_oLastError = oEx
                End Try
            End If
        End If
        Return iCount
    End Function
    ''' <summary>
    ''' Accepts a byte array, a string (encoded with m_oEncoding) or a single byte; values of any
    ''' other type are ignored without error. A closed port only sets IDS_GNET_ERR_PORTCLOSE.
    ''' </summary>
    Public WriteOnly Property Output() As Object Implements IMSComm.Output
        Set(ByVal value As Object)
            Dim bCommand() As Byte = Nothing
            Dim bIsConvert As Boolean = True
            m_oLastError = Nothing
            If m_oMSComm IsNot Nothing AndAlso m_oMSComm.PortOpen Then
                Try
                    If TypeOf (value) Is Byte() Then
                        bCommand = CType(value, Byte())
                    ElseIf TypeOf (value) Is String Then
                        bCommand = m_oEncoding.GetBytes(CType(value, String))
                    ElseIf TypeOf (value) Is Byte Then
                        ReDim bCommand(0)
                        bCommand(0) = CType(value, Byte)
                    Else
                        bIsConvert = False
                    End If
                    If bIsConvert Then
                        m_oMSComm.Output = bCommand
                        If 0 <> (CommMonitorType And CommMonitorTypeConstants.comMonitorRAW) Then
                            RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, bCommand)
                        End If
                    End If
                Catch oEx As Exception
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                    m_oLastError = oEx
                End Try
            Else
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
            End If
        End Set
    End Property
    Public Property ParityReplace() As String Implements IMSComm.ParityReplace
        Get
            Return m_oMSComm.ParityReplace
        End Get
        Set(ByVal value As String)
            m_oMSComm.ParityReplace = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns False when no transport exists. The setter always closes first: it stops
    ''' the receive thread, drops queued events and buffered data, and raises OnPortOpen False only
    ''' if the port really was open.
    ''' </summary>
    Public Property PortOpen() As Boolean Implements IMSComm.PortOpen
        Get
            If m_oMSComm IsNot Nothing Then
                Return m_oMSComm.PortOpen
            End If
        End Get
        Set(ByVal value As Boolean)
            ' Because the close steps run for both values, setting True on an open port reopens it
            ' and discards anything received so far.
            m_bIsOpenPortError = False
            ReceiveThreadDestroy()
            If m_oPostEventList IsNot Nothing Then
                m_oPostEventList.Clear()
            End If
            If m_oRxBuffer IsNot Nothing Then
                m_oRxBuffer.Clear()
            End If
            If m_oMSComm IsNot Nothing Then
                Dim bWasOpen As Boolean
                With m_oMSComm
                    ' OnPortOpen(False) is raised only for a real close.
                    bWasOpen = .PortOpen
                    .PortOpen = False
                    If bWasOpen Then
                        Try
                            RaiseEvent OnPortOpen(Me, False)
                        Catch ex As Exception
                        End Try
                    End If
                    m_oRxBuffer.Clear()
                    ' Cached settings are pushed to the current transport before opening, and the
                    ' package size returns to 255 so a size learned from an earlier device by
                    ' Polling does not carry over.
                    If value Then
                        m_iMaxPackageDataSize = GNETPLUS_PACKAGE_MAX_DATA_SIZE
                        .DTREnable = m_bIsDTREnable
                        .RTSEnable = m_bIsRTSEnable
                        .HandShaking = m_iHandShaking
                        .InputLen = m_iInputLen
                        .InputMode = m_iInputMode
                        .InBufferSize = m_iInBufferSize
                        .OutBufferSize = m_iOutBufferSize
                        .Settings = m_szSettings
                        .RThreshold = m_iRThreshold
                        .SThreshold = m_iSThreshold
                        .InBufferCount = 0
                        .OutBufferCount = 0
                        .PortOpen = True
                        ' The receive thread starts before OnPortOpen True is raised, so handlers
                        ' can query at once; if the transport did not open, IsOpenPortError
                        ' reports it instead.
                        If .PortOpen Then
                            ReceiveThreadCreate()
                            Try
                                RaiseEvent OnPortOpen(Me, True)
                            Catch ex As Exception
                            End Try
                        Else
                            m_bIsOpenPortError = True
                        End If
                    End If
                End With
            End If
        End Set
    End Property
    ''' <summary>
    ''' True when the most recent attempt to open the port failed; every PortOpen assignment clears
    ''' it first.
    ''' </summary>
    Private m_bIsOpenPortError As Boolean = False
    Public ReadOnly Property IsOpenPortError() As Boolean
        Get
            Return m_bIsOpenPortError
        End Get
    End Property

    Private m_iRThreshold As Integer = 1
    Public Property RThreshold() As Integer Implements IMSComm.RThreshold
        Get
            Return m_oMSComm.RThreshold
        End Get
        Set(ByVal value As Integer)
            m_iRThreshold = value
            m_oMSComm.RThreshold = value
        End Set
    End Property
    Private m_bIsRTSEnable As Boolean
    Public Property RTSEnable() As Boolean Implements IMSComm.RTSEnable
        Get
            Return m_oMSComm.RTSEnable
        End Get
        Set(ByVal value As Boolean)
            m_bIsRTSEnable = value
            m_oMSComm.RTSEnable = value
        End Set
    End Property
    ''' <summary>
    ''' Serial settings applied when the port is opened, kept so they survive a transport switch.
    ''' </summary>
    Private m_szSettings As String = "19200,N,8,1"
    Public Property Settings() As String Implements IMSComm.Settings
        Get
            Return m_oMSComm.Settings
        End Get
        Set(ByVal value As String)
            m_szSettings = value
            With m_oMSComm
                ' Applying settings can change the transport's open state. OnPortOpen fires
                ' only when the state changed.
                Dim bWasOpen As Boolean = .PortOpen
                .Settings = value
                If bWasOpen <> .PortOpen Then
                    Try
                        RaiseEvent OnPortOpen(Me, .PortOpen)
                    Catch ex As Exception
                    End Try
                End If
            End With
        End Set
    End Property
    Private m_iSThreshold As Integer = 1
    Public Property SThreshold() As Integer Implements IMSComm.SThreshold
        Get
            Return m_oMSComm.SThreshold
        End Get
        Set(ByVal value As Integer)
            m_iSThreshold = value
            m_oMSComm.SThreshold = value
        End Set
    End Property

    Public Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
        Return m_oMSComm.IsMyCommPort(szPortName)
    End Function
    ''' <summary>
    ''' Rebuilds the cached list from every registered transport, skipping empty names, and records
    ''' when it was built; returns the number of ports found.
    ''' </summary>
    Public Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
        Dim szPortName As String
        Dim szPortClass As String
        Dim iIndex As Integer
        m_oPortInfoList.Clear()
        For Each oMSComm As IMSComm In m_oMSCommList
            For iIndex = 0 To oMSComm.NumberOfCommPorts - 1
                szPortName = oMSComm.EnumCommPort(iIndex)
                If szPortName IsNot Nothing AndAlso szPortName.Length > 0 Then
                    szPortClass = oMSComm.EnumCommPortEx(szPortName)
                    m_oPortInfoList.Add(New PortInfo(szPortName, szPortClass))
                End If
            Next
        Next
        m_iPortListTickCount = Environment.TickCount
        Return m_oPortInfoList.Count
    End Function
    ''' <summary>
    ''' Reuses the cached list when it was built within the last 100 ms, otherwise rebuilds it;
    ''' returns Nothing rather than an empty array when no ports exist.
    ''' </summary>
    Public Function EnumCommPort() As PortInfo()
        Dim oPortInfoList() As PortInfo = Nothing
        If Math.Abs(Environment.TickCount - m_iPortListTickCount) > 100 Then
            NumberOfCommPorts()
        End If
        If m_oPortInfoList.Count > 0 Then
            oPortInfoList = m_oPortInfoList.ToArray
        End If
        Return oPortInfoList
    End Function
    ''' <summary>
    ''' Only a request for index 0 can trigger a rebuild, so a caller that walks indices 0 to n-1
    ''' reads one consistent snapshot.
    ''' </summary>
    Public Function EnumCommPort(ByVal Index As Integer) As String Implements IMSComm.EnumCommPort
        Dim szPortName As String = Nothing
        If Index = 0 AndAlso Math.Abs(Environment.TickCount - m_iPortListTickCount) > 100 Then
            NumberOfCommPorts()
        End If
        If Index >= 0 AndAlso Index < m_oPortInfoList.Count Then
            szPortName = m_oPortInfoList(Index).PortName
        End If
        Return szPortName
    End Function

    Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements IMSComm.EnumCommPortEx
        Dim szPortClass As String = Nothing
        If Index = 0 AndAlso Math.Abs(Environment.TickCount - m_iPortListTickCount) > 100 Then
            NumberOfCommPorts()
        End If
        If Index >= 0 AndAlso Index < m_oPortInfoList.Count Then
            szPortClass = m_oPortInfoList(Index).PortClass
        End If
        Return szPortClass
    End Function
    ''' <summary>
    ''' A numeric string is treated as a list index; any other string is matched case-insensitively
    ''' against cached port names, without refreshing the cache. Returns Nothing when nothing
    ''' matches.
    ''' </summary>
    Public Function EnumCommPortEx(ByVal Index As String) As String Implements IMSComm.EnumCommPortEx
        Dim szPortClass As String = Nothing
        Dim iIndex As Integer

        If IsNumeric(Index) Then
            Dim iPortInfoIndex As Integer
            If Integer.TryParse(Index, iPortInfoIndex) Then
                szPortClass = EnumCommPortEx(iPortInfoIndex)
            End If
        Else
            With m_oPortInfoList
                For iIndex = 0 To .Count - 1
                    With .Item(iIndex)
                        If String.Compare(.PortName, Index, True) = 0 Then
                            szPortClass = .PortClass
                            Exit For
                        End If
                    End With
                Next
            End With
        End If
        Return szPortClass
    End Function
    Public Property Timeout() As Integer
        Get
            Return GNetTimeout
        End Get
        Set(ByVal value As Integer)
            GNetTimeout = value
        End Set
    End Property
    ''' <summary>
    ''' Sends a GNet text command and waits for the text reply ending in CR, returning it or Nothing
    ''' on timeout, cancel or a closed port. The GNet mode bit makes doDataReceive parse STX frames
    ''' even when GNetEvent excludes them, and keeps the reply from also being posted as
    ''' OnGNetEvent.
    ''' </summary>
    Public Function SendGNetCMD(ByVal szCMD As String, Optional ByVal bIsRxChkSum As Boolean = False, Optional ByVal bIsTxChkSum As Boolean = False) As String
        Dim szResult As String = Nothing
        Dim bCommand() As Byte = Nothing
        Dim bFrame() As Byte
        Dim iChkSum As Integer
        Dim iCMDLen As Integer
        ' Counted before taking the lock so GNetBusy is already true while this call waits for a
        ' running query to finish.
        m_iBusy += 1
        SyncLock m_oMSCommList
            If Not m_bIsSendCMD Then
                m_bIsSendCMD = True
                m_iGNetCMDMode = m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNet
                m_bIsCancel = False
                Try
                    ' append CR
                    iCMDLen = 0
                    If szCMD IsNot Nothing Then
                        iCMDLen = szCMD.Length
                        bCommand = m_oEncoding.GetBytes(szCMD)
                        ' The length is taken again from the encoded bytes because an encoding may
                        ' produce more bytes than the string has characters.
                        iCMDLen = bCommand.Length
                    End If
                    If bIsTxChkSum Then
                        ReDim bFrame(iCMDLen + 3)
                    Else
                        ReDim bFrame(iCMDLen + 1)
                    End If
                    If iCMDLen > 0 Then
                        Array.Copy(bCommand, 0, bFrame, 1, iCMDLen)
                    End If
                    bFrame(0) = GNET_STX
                    ' append checksum to GNetCMD
                    Dim iIndex As Integer
                    ' The checksum is the byte sum of the command modulo 256, written as two
                    ' uppercase hex characters: nibbles above 9 get 55 added ('A' to 'F'), others
                    ' get 48 ('0' to '9'). Example: "AB" sums 0x41 + 0x42 = 0x83, so the frame is
                    ' 02 41 42 38 33 0D.
                    If bIsTxChkSum AndAlso iCMDLen > 0 Then
                        For iIndex = 0 To UBound(bCommand)
                            iChkSum = (iChkSum + bCommand(iIndex)) And GNETPLUS_PACKAGE_MAX_DATA_SIZE
                        Next
                        bFrame(iCMDLen + 1) = CType(iChkSum >> 4, Byte)
                        bFrame(iCMDLen + 2) = CType(iChkSum And &HF, Byte)
                        For iIndex = iCMDLen + 1 To iCMDLen + 2
                            If bFrame(iIndex) > 9 Then
                                bFrame(iIndex) += CType(55, Byte)
                            Else
                                bFrame(iIndex) = CType(bFrame(iIndex) + 48, Byte)
                            End If
                        Next
                    End If
                    bFrame(UBound(bFrame)) = GNET_CR

                    ' clear bCommand for memory leakage 
                    bCommand = Nothing

                    ' send GNetCMD
                    m_oSendGNetCmdTimeout.Timeout = GNetTimeout
                    ' Clearing the flag before sending keeps a reply left from an earlier command
                    ' from being taken as this one's. Whether the reply checksum matched ends up
                    ' in m_tGNet.IsCheckSum; the returned text does not depend on it.
                    m_tGNet.IsReceived = False
                    m_tGNet.IsCheckSum = bIsRxChkSum
                    With m_oMSComm
                        If .PortOpen Then
                            ' Wait for receive
                            .Output = bFrame
                            Dim iMonitorType As CommMonitorTypeConstants
                            iMonitorType = CommMonitorType
                            If Not CommMonitorTypeConstants.comMonitorNone = iMonitorType Then
                                Dim bMonitorBuffer() As Byte
                                bMonitorBuffer = CType(bFrame.Clone, Byte())
                                If CommMonitorTypeConstants.comMonitorRAW = (iMonitorType And CommMonitorTypeConstants.comMonitorRAW) Then
                                    Try
                                        RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, bMonitorBuffer)
                                    Catch ex As Exception
                                    End Try
                                End If
                                If CommMonitorTypeConstants.comMonitorGNet = (iMonitorType And CommMonitorTypeConstants.comMonitorGNet) Then
                                    Try
                                        RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorGNet, CommMonitorEventConstants.comEvOutput, bMonitorBuffer)
                                    Catch ex As Exception
                                    End Try
                                End If
                                bMonitorBuffer = Nothing
                            End If

                            m_oSendGNetCmdTimeout.Reset()
                            ' Each pass sleeps, pumps messages and parses anything pending, so
                            ' event handlers may run inside this wait; incoming reply bytes call
                            ' Reset on the timeout, extending the wait while the reply is still
                            ' arriving.
                            While Not m_bIsCancel AndAlso Not m_oSendGNetCmdTimeout.IsTimeout
                                DoSleepAndEvents()
                                Try
                                    If Not .PortOpen Then
                                        Exit While
                                    End If
                                    If .InBufferCount > 0 Then
                                        OnDataReceive()
                                    End If
                                Catch ex As Exception
                                End Try
                                If m_tGNet.IsReceived Then
                                    m_tGNet.Package.CopyTo(szResult)
                                    Exit While
                                End If
                            End While
                        End If
                    End With
                Catch ex As Exception
                End Try
                ' For half-duplex lines the call also waits until the device stops sending before
                ' releasing the lock.
                If m_tGNet.IsReceived AndAlso 0 < HalfDuplexTimeout Then
                    WaitReceiveEmpty(HalfDuplexTimeout)
                End If
                ' ANDing with the mask clears only the GNet bit, leaving a concurrent GNetPlus bit
                ' untouched.
                m_iGNetCMDMode = m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet_Mask
                m_bIsSendCMD = False
            End If
        End SyncLock
        m_iBusy -= 1
        Return szResult
    End Function
    ''' <summary>
    ''' Bitwise reflected CRC-16: each byte is XORed into the low end and shifted out eight times,
    ''' XORing CRC_POLYNOM whenever a 1 bit leaves. With the default preset a single 0x00 byte
    ''' yields 0x40BF. A range outside the array ends in the preset value. Senders cover address
    ''' through data; the receiver covers the stored packet minus its two CRC bytes.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Protected Friend Shared Function GNetPlusCRC16(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer, Optional ByVal iCRCPreset As Integer = &HFFFF) As Integer
        Dim iCRC As Integer = iCRCPreset
        Dim i As Integer
        Dim j As Integer
        Try
            For i = iOffset To iOffset + iLength - 1
                iCRC = iCRC Xor bBuffer(i)
                For j = 0 To 7
                    If 0 = (iCRC And 1) Then
                        iCRC = iCRC >> 1
                    Else
                        iCRC = (iCRC >> 1) Xor CRC_POLYNOM
                    End If
                Next
            Next
        Catch ex As Exception
            iCRC = CRC_PRESET
        End Try
        Return (iCRC And CRC_PRESET)
    End Function
    Private Const CRC_PRESET As Integer = &HFFFF
    Private Const CRC_POLYNOM As Integer = &HA001

    ''' <summary>
    ''' The Query overloads send to CurrentAddress with default timeouts and retries; Short, Integer
    ''' and Long parameters are serialised with BitConverter, so they go out in the machine's byte
    ''' order.
    ''' </summary>
    Public Overloads Function Query(ByVal bFunction As Byte) As Boolean
        Dim bParams() As Byte = Nothing
        Return QueryEx(CurrentAddress, bFunction, bParams, -1, 0, 0, 0, -1)
    End Function
    Public Overloads Function Query(ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Dim bParam(0) As Byte
        bParam(0) = Param
        Return QueryEx(CurrentAddress, bFunction, bParam, -1, 0, 0, 0, -1)
    End Function
    Public Overloads Function Query(ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Return QueryEx(CurrentAddress, bFunction, BitConverter.GetBytes(Param), -1, 0, 0, 0, -1)
    End Function
    Public Overloads Function Query(ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return QueryEx(CurrentAddress, bFunction, BitConverter.GetBytes(Param), -1, 0, 0, 0, -1)
    End Function
    Public Overloads Function Query(ByVal bFunction As Byte, ByVal Param As Long) As Boolean
        Return QueryEx(CurrentAddress, bFunction, BitConverter.GetBytes(Param), -1, 0, 0, 0, -1)
    End Function
    Public Overloads Function Query(ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return QueryEx(CurrentAddress, bFunction, m_oEncoding.GetBytes(Param), -1, 0, 0, 0, -1)
    End Function
    Public Overloads Function Query(ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean
        Return QueryEx(CurrentAddress, bFunction, Params, iLength, iOffset, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
    End Function
    Public Overloads Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte) As Boolean
        Dim bParams() As Byte = Nothing
        Return QueryEx(bAddress, bFunction, bParams, -1, 0, 0, 0, -1)
    End Function
    Public Overloads Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Dim bParam(0) As Byte
        bParam(0) = Param
        Return QueryEx(bAddress, bFunction, bParam, -1, 0, 0, 0, -1)
    End Function
    Public Overloads Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Return QueryEx(bAddress, bFunction, BitConverter.GetBytes(Param), -1, 0, 0, 0, -1)
    End Function
    Public Overloads Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Return QueryEx(bAddress, bFunction, BitConverter.GetBytes(Param), -1, 0, 0, 0, -1)
    End Function
    Public Overloads Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As Long) As Boolean
        Return QueryEx(bAddress, bFunction, BitConverter.GetBytes(Param), -1, 0, 0, 0, -1)
    End Function
    Public Overloads Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Return QueryEx(bAddress, bFunction, m_oEncoding.GetBytes(Param), -1, 0, 0, 0, -1)
    End Function
    ''' <summary>
    ''' Sleeping 1 ms and pumping Windows messages keeps the UI and posted events alive during the
    ''' synchronous wait loops, which also means event handlers can run in the middle of a query.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Sub DoSleepAndEvents()
        Try
            Thread.Sleep(1)                 ' yield threads
            System.Windows.Forms.Application.DoEvents() 'Allow messages to be processed
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns once no new data has been seen for iTimeout ms, or after GNetTimeout in total. Both
    ''' bytes waiting at the transport and a finished parse pass by another thread (seen through
    ''' m_iDoDataReceivedCount) restart the quiet period. Example: 30 ms quiet time with a 1000 ms
    ''' GNetTimeout.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Sub WaitReceiveEmpty(ByVal iTimeout As Integer)
        Dim oQueryTimeout As New Timeout
        Dim oTimeout As New Timeout
        Dim iPreDoDataReceivedCount As Integer = m_iDoDataReceivedCount

        ' The quiet period can never exceed the overall cap, otherwise the overall cap would
        ' always fire first.
        If iTimeout > GNetTimeout Then
            iTimeout = GNetTimeout
        End If
        oQueryTimeout.Timeout = GNetTimeout
        oQueryTimeout.Reset()
        oTimeout.Timeout = iTimeout
        With m_oMSComm
            While .PortOpen AndAlso Not oTimeout.IsTimeout
                DoSleepAndEvents()
                If .InBufferCount > 0 Then
                    oTimeout.Reset()
                    OnDataReceive()
                End If
                If iPreDoDataReceivedCount <> m_iDoDataReceivedCount Then
                    iPreDoDataReceivedCount = m_iDoDataReceivedCount
                    oTimeout.Reset()
                End If
                If oQueryTimeout.IsTimeout Then
                    Exit While
                End If
            End While
        End With
    End Sub

    ''' <summary>
    ''' Checked by the wait loops and the multiple-reply wait; set by Cancel, cleared when
    ''' SendGNetCMD or QueryEx starts.
    ''' </summary>
    Private m_bIsCancel As Boolean
    Private m_bIsQuerying As Boolean
    Private Const SOH As Byte = 1
    Private Const ACK As Byte = 6
    Private Const NAK As Byte = 21
    Private Const EVN As Byte = 18
    ''' <summary>
    ''' Offsets into an outgoing GNetPlus frame, which still includes the SOH: header 0, address 1,
    ''' function 2, length 3, data 4, CRC high at 4 + length and CRC low at 5 + length. They are one
    ''' higher than the GNETPACKAGE offsets used for received packets.
    ''' </summary>
    Private Const GNETPLUS_HEADER As Integer = 0
    Private Const GNETPLUS_ADDRESS As Integer = 1
    Private Const GNETPLUS_FUNCTION As Integer = 2
    Private Const GNETPLUS_LENGTH As Integer = 3
    Private Const GNETPLUS_CRC16_H As Integer = 4
    Private Const GNETPLUS_CRC16_L As Integer = 5
    Private Const GNETPLUS_NO_DATA_SIZE As Integer = 6
    Private Const GNETPLUS_DATA As Integer = 4
    Private Const GNETPLUS_WITHOUT_CRC_SIZE As Integer = 3

    ''' <summary>
    ''' Masks for NAK error codes one to four bytes wide, selected by ErrorCodeLength.
    ''' </summary>
    Private Shared ReadOnly ERROR_CODE_MASKS() As Integer = {&HFF, &HFFFF, &HFFFFFF, &HFFFFFFFF}
    ''' <summary>
    ''' Until ErrorCodeLength is set the length reads 0 and the mask -1 keeps every bit of a NAK
    ''' error code.
    ''' </summary>
    Private m_iErrorCodeLength As Integer = 0
    Private m_iErrorCodeMask As Integer = -1
    ''' <summary>
    ''' Wait limit for the current QueryEx attempt; doDataReceive calls Reset on it while a
    ''' non-event reply packet is still being assembled, so a long reply does not time out halfway.
    ''' </summary>
    Private m_oQueryTimeout As New Timeout
    ''' <summary>
    ''' Values 1 to 3 are kept and anything else becomes 4; the mask is picked at length - 1, so
    ''' setting 2 selects &amp;HFFFF and NAK error codes keep only their low 16 bits.
    ''' </summary>
    Public Property ErrorCodeLength() As Integer
        Get
            Return m_iErrorCodeLength
        End Get
        Set(ByVal value As Integer)
            Dim iLen As Integer = value
            If iLen >= 1 AndAlso iLen <= 3 Then
                m_iErrorCodeLength = value
            Else
                m_iErrorCodeLength = 4
            End If
            m_iErrorCodeMask = ERROR_CODE_MASKS((m_iErrorCodeLength - 1) And &H3)
        End Set
    End Property
    ''' <summary>
    ''' Concatenates the frames of several GNetPlusCommand objects and sends them in one write. The
    ''' wait ends at the first reply; the others are gathered into the reply list only when a
    ''' multiple-reply timeout is in effect.
    ''' </summary>
    Protected Friend Overloads Function QueryEx(ByVal iTimeout As Integer, ByVal iReSendCmdTimeout As Integer, ByVal iWaitMultipleReplyTimeout As Integer, ByVal ParamArray oCommandList() As GNetPlusCommand) As Boolean
        Dim bResult As Boolean = False
        If oCommandList IsNot Nothing Then
            Dim oCommands As New List(Of Byte)
            For Each oCommand As GNetPlusCommand In oCommandList
                oCommands.AddRange(CType(oCommand.ToBytes, IEnumerable(Of Byte)))
            Next
            Dim bCommands() As Byte = oCommands.ToArray
            bResult = QueryEx(bCommands, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
        End If
        Return bResult
    End Function
    Public Overloads Function QueryEx(ByVal iTimeout As Integer, ByVal ParamArray oCommandList() As GNetPlusCommand) As Boolean
        Return QueryEx(iTimeout, 0, -1, oCommandList)
    End Function

    Public Overloads Function QueryEx(ByVal ParamArray oCommandList() As GNetPlusCommand) As Boolean
        Return QueryEx(GNetTimeout, 0, -1, oCommandList)
    End Function
    ''' <summary>
    ''' Normalises the parameter slice: no array, or an offset past its end, means no data; length
    ''' -1 means the whole array; a slice past the end is shortened. Example: 10 parameters, offset
    ''' 4, length -1 gives 10, shortened to 6. The length is then capped at 255 before the frame is
    ''' built.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Overloads Function QueryEx(ByVal bAddress As Byte, ByVal bFunction As Byte, ByVal Params() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean
        Dim bResult As Boolean = False
        If Params Is Nothing Then
            iLength = 0
            iOffset = 0
        ElseIf iOffset >= Params.Length Then
            iLength = 0
            iOffset = 0
        Else
            If iLength = -1 Then
                iLength = Params.Length
            End If
            If iOffset + iLength > Params.Length Then
                iLength = Params.Length - iOffset
            End If
        End If
        ' The length travels in a single byte, so it is capped at 255.
        If iLength > GNETPLUS_PACKAGE_MAX_DATA_SIZE Then
            iLength = GNETPLUS_PACKAGE_MAX_DATA_SIZE
        End If
        ' The frame is six bytes plus data: SOH, address, function, length, data, CRC high, CRC
        ' low; two parameter bytes make an eight-byte frame.
        Dim bData(iLength + GNETPLUS_NO_DATA_SIZE - 1) As Byte
        bData(GNETPLUS_HEADER) = GNET_SOH
        bData(GNETPLUS_ADDRESS) = bAddress
        bData(GNETPLUS_FUNCTION) = bFunction
        bData(GNETPLUS_LENGTH) = CType(iLength, Byte)
        If 0 < iLength Then
            Array.Copy(Params, iOffset, bData, GNETPLUS_DATA, iLength)
        End If
        ' The CRC skips the SOH and covers address, function, length and data, which is length + 3
        ' bytes starting at offset 1.
        Dim iChkSum As Integer = GNetPlusCRC16(bData, 1, iLength + 3, CRC_PRESET)
        bData(GNETPLUS_CRC16_H + iLength) = CType(iChkSum >> 8, Byte)
        bData(GNETPLUS_CRC16_L + iLength) = CType(iChkSum And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)
        bResult = QueryEx(bData, iTimeout, iReSendCmdTimeout, iWaitMultipleReplyTimeout)
        ' Address 0 skips the half-duplex quiet wait here.
        If bResult AndAlso 0 < bAddress AndAlso 0 < HalfDuplexTimeout Then
            m_iBusy += 1
            Try
                WaitReceiveEmpty(HalfDuplexTimeout)
            Catch ex As Exception
            End Try
            m_iBusy -= 1
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' Core send-and-wait. Requires an open port and no other GNetPlus query in progress, reporting
    ''' PORTCLOSE or WAITCMDDONE otherwise. It clears the reply list, sends, polls for the reply,
    ''' then turns the reply into the result: True only for ACK, with LastErrorCode describing every
    ''' other outcome.
    ''' </summary>
    Protected Friend Overloads Function QueryEx(ByVal bCommands() As Byte, Optional ByVal iTimeout As Integer = 0, Optional ByVal iReSendCmdTimeout As Integer = 0, Optional ByVal iWaitMultipleReplyTimeout As Integer = -1) As Boolean
        Dim bIsOutput As Boolean
        Dim bResult As Boolean
        Dim bData() As Byte
        Dim iMonitorType As CommMonitorTypeConstants

        Dim oReSendCmdTimeout As New Timeout(iReSendCmdTimeout)

        m_iBusy += 1
        bResult = False
        SyncLock m_oMSCommList
            m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK
            m_oLastError = Nothing
            If m_oMSComm.PortOpen Then
                m_bIsCancel = False
                ' The GNetPlus bit both blocks a nested query started from an event handler during
                ' the wait and tells doDataReceive to parse SOH frames even if GNetEvent excludes
                ' them.
                If 0 = (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) Then
                    m_iGNetCMDMode = m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNetPlus
                    m_bIsQuerying = True
                    If iWaitMultipleReplyTimeout < 0 Then
                        iWaitMultipleReplyTimeout = m_iWaitMultipleReplyTimeout
                    End If
                    Try
                        SyncLock m_oGNetPlusReplys
                            m_oGNetPlusReplys.Clear()
                        End SyncLock
                        iMonitorType = CommMonitorType
                        If 0 >= iTimeout Then
                            iTimeout = GNetTimeout
                        End If
                        ' Positive resend intervals are reset to zero here, so within one attempt
                        ' the command is written exactly once.
                        If iReSendCmdTimeout > 0 Then
                            iReSendCmdTimeout = 0
                        End If
                        Dim iRetry As Integer
                        ' Each attempt clears the frame-error, no-data-reply and received flags
                        ' and restarts the wait; an attempt ends on a reply, cancel, closed port,
                        ' framing error or timeout.
                        For iRetry = 1 To GNetRetry
                            bIsOutput = True
                            m_bIsFrameError = False
                            m_bIsReplyWithoutData = False
                            m_tGNetPlus.IsReceived = False
                            m_oQueryTimeout.Timeout = iTimeout
                            ' A framing error reported by OnComm ends the attempt at once instead
                            ' of waiting out the timeout.
                            While Not m_oQueryTimeout.IsTimeout AndAlso Not m_bIsCancel AndAlso Not m_bIsFrameError
                                If iReSendCmdTimeout > 0 AndAlso oReSendCmdTimeout.IsTimeout Then
                                    bIsOutput = True
                                    oReSendCmdTimeout.Reset()
                                End If
                                If bIsOutput Then
                                    bIsOutput = False
                                    Try
                                        m_oMSComm.Output = bCommands
                                        If Not CommMonitorTypeConstants.comMonitorNone = iMonitorType Then
                                            bData = CType(bCommands.Clone, Byte())
                                            ' GNET-CMD包
                                            If CommMonitorTypeConstants.comMonitorRAW = (iMonitorType And CommMonitorTypeConstants.comMonitorRAW) Then
                                                Try
                                                    RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvOutput, bData)
                                                Catch ex As Exception
                                                End Try
                                            End If
                                            If CommMonitorTypeConstants.comMonitorGNetPlus = (iMonitorType And CommMonitorTypeConstants.comMonitorGNetPlus) Then
                                                Try
                                                    RaiseEvent OnMonitor(Me, CommMonitorTypeConstants.comMonitorGNetPlus, CommMonitorEventConstants.comEvOutput, bData)
                                                Catch ex As Exception
                                                End Try
                                            End If
                                            bData = Nothing
                                        End If
                                    Catch oEx As Exception
                                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                                        m_oLastError = oEx
                                        Exit For
                                    End Try
                                End If
                                DoSleepAndEvents()
                                Try
                                    With m_oMSComm
                                        If Not .PortOpen OrElse m_bIsCancel Then
                                            Exit For
                                        End If
                                        If .InBufferCount > 0 Then
                                            OnDataReceive()
                                        End If
                                    End With
                                Catch oEx As Exception
                                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                                    m_oLastError = oEx
                                End Try
                                ' Leaving the For directly skips the retry delay once a reply has
                                ' arrived.
                                If m_tGNetPlus.IsReceived Then
                                    Exit For
                                End If
                            End While
                            If m_bIsCancel Then
                                Exit For
                            End If
                            ' No delay follows the last attempt, so the total wait stays close to
                            ' GNetRetry times the timeout.
                            If iRetry < GNetRetry Then
                                ' Attempts are 50 ms apart (QUERY_RETRY_DELAY is &H32).
                                Thread.Sleep(QUERY_RETRY_DELAY)
                            End If
                        Next iRetry

                        ' check package is received or not 
                        If m_tGNetPlus.IsReceived Then
                            ' check checksum and clear para reply for calling 'GetReplyValue(...)
                            If m_tGNetPlus.IsCheckSum Then
                                ' chksum is ok, update address and reply code
                                CurrentAddress = m_tGNetPlus.Package.Buffer(GNETPACKAGE_ADDR)
                                ' The reply's data part, package size minus the five header and
                                ' CRC bytes, becomes the value read by GetReplyValue; an ACK with
                                ' no data leaves it empty.
                                m_oGNetPlusReply.Clear()
                                Dim iDataSize As Integer
                                Dim oMsg As GNetBuffer = m_tGNetPlus.Package
                                With oMsg
                                    iDataSize = .GetSize - GNETPACKAGE_HEADER_SIZE
                                    If iDataSize > 0 Then
                                        m_oGNetPlusReply.AllocMem(iDataSize)
                                        .GNetCopyTo(m_oGNetPlusReply.Buffer, m_oGNetPlusReply.LBound, iDataSize)
                                    End If
                                    ' Only ACK counts as success; a NAK's data is read as the
                                    ' error code, and any other function byte is reported as an
                                    ' unknown error.
                                    Select Case .Buffer(GNETPACKAGE_FUNCTION)
                                        Case GNET_ACK
                                            bResult = True
                                        Case GNET_NAK
                                            Dim iErrorCode As Integer
                                            m_tGNetPlus.Package.GNetCopyTo(iErrorCode)
                                            ' The mask from ErrorCodeLength drops bytes of the NAK
                                            ' data beyond the configured code width.
                                            iErrorCode = iErrorCode And m_iErrorCodeMask
                                            m_iGNetErrorCode = CType(iErrorCode, GNetErrorConstants)
                                        Case Else
                                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                                    End Select
                                End With
                            Else
                                ' gnetplus - checksum error
                                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR
                            End If
                            ' Extra replies are awaited only with a positive multiple-reply
                            ' timeout, and not after a single failed reply carrying exactly one
                            ' data byte, which is taken as a plain NAK.
                            Dim bIsWaitMultipleReply As Boolean = (iWaitMultipleReplyTimeout > 0)
                            If Not bResult AndAlso 1 >= m_oGNetPlusReplys.Count _
                                    AndAlso 1 = m_oGNetPlusReply.GetSize Then
                                bIsWaitMultipleReply = False
                            End If
                            ' Every newly collected reply restarts the wait; once an ACK without
                            ' data or a NAK with one byte has arrived and nothing new came in, the
                            ' wait ends early.
                            If bIsWaitMultipleReply Then
                                Dim oWaitMultipleReplyTimeout As New Timeout
                                Dim iPreGNetPlusReplysCount As Integer = m_oGNetPlusReplys.Count

                                oWaitMultipleReplyTimeout.Timeout = iWaitMultipleReplyTimeout
                                While Not oWaitMultipleReplyTimeout.IsTimeout AndAlso Not m_bIsCancel
                                    DoSleepAndEvents()
                                    Try
                                        With m_oMSComm
                                            If .PortOpen AndAlso .InBufferCount > 0 Then
                                                OnDataReceive()
                                            End If
                                        End With
                                    Catch oEx As Exception
                                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                                        m_oLastError = oEx
                                    End Try
                                    If iPreGNetPlusReplysCount <> m_oGNetPlusReplys.Count Then
                                        iPreGNetPlusReplysCount = m_oGNetPlusReplys.Count
                                        oWaitMultipleReplyTimeout.Reset()
                                    ElseIf m_bIsReplyWithoutData Then
                                        Exit While
                                    End If
                                End While
                            End If
                        ElseIf m_bIsCancel Then
                            ' Cancel is checked before timeout so a cancelled wait reports
                            ' USERCANCEL instead of TIMEOUT.
                            bResult = False
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_USERCANCEL
                        Else
                            ' No receive gnetplus - timeout
                            If m_oMSComm.PortOpen Then
                                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_TIMEOUT
                            Else
                                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                            End If
                        End If
                    Catch oEx As Exception
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                        m_oLastError = oEx
                    End Try
                    ' ANDing with the mask clears only the GNetPlus bit, so a concurrent GNet
                    ' command keeps its own bit.
                    m_iGNetCMDMode = m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus_Mask
                    m_bIsQuerying = False
                Else
                    ' 其他GNetPlus-CMD未完成
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE
                End If
            Else
                ' 通訊埠未開起, 不能送GNetPlus-CMD
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
            End If
            ' CurrentAddress has already been replaced by the replying address, so a reply from
            ' address 0 skips the half-duplex wait.
            If bResult AndAlso 0 < CurrentAddress _
                    AndAlso 0 < HalfDuplexTimeout Then
                WaitReceiveEmpty(HalfDuplexTimeout)
            End If
        End SyncLock
        m_iBusy -= 1
        Return bResult
    End Function
    ''' <summary>
    ''' Set by ReceiveThreadDestroy to ask the receive thread to stop.
    ''' </summary>
    Private m_bIsCloseReceiveThread As Boolean = False
    ''' <summary>
    ''' True while ReceiveThreadProc runs; ReceiveThreadDestroy spins on it.
    ''' </summary>
    Private m_bIsReceiveThreadAlive As Boolean = False
    Private m_bIsReplyWithoutData As Boolean = False
    ''' <summary>
    ''' Wake-up event of the running receive thread, published by the thread itself and cleared when
    ''' it exits; the OnComm handler signals it instead of reading data.
    ''' </summary>
    Private m_oReceiveThreadWait As ManualResetEvent = Nothing
    ''' <summary>
    ''' Shared by all instances, so one ApplicationExit handler wakes and closes every registered
    ''' receive thread event.
    ''' </summary>
    Private Shared m_oAppExitToSetWaitHandle As New AppExitToSetWaitHandle
    <DebuggerNonUserCode()> _
    Private Sub ReceiveThreadProc()
        Dim iRxCount As Integer
        m_bIsReceiveThreadAlive = True

        ' The event is registered with the application-exit list so shutdown can wake a thread
        ' that is blocked on it.
        Dim oReceiveThreadWait As New ManualResetEvent(False)
        m_oReceiveThreadWait = oReceiveThreadWait
        m_oAppExitToSetWaitHandle.Add(m_oReceiveThreadWait)
        While Not m_bIsCloseReceiveThread AndAlso Not m_oAppExitToSetWaitHandle.IsApplicationExited
            Try
                iRxCount = 0
                SyncLock m_oMSComm
                    iRxCount = m_oMSComm.InBufferCount
                End SyncLock
                ' The double check before blocking avoids sleeping up to 100 ms when data arrived
                ' during the 1 ms yield.
                If iRxCount = 0 Then
                    '' yield thread
                    Thread.Sleep(1)
                    If m_bIsCloseReceiveThread Then
                        Exit While
                    End If
                    If m_oAppExitToSetWaitHandle.IsApplicationExited Then
                        Exit While
                    End If
                    '' recheck rx count
                    SyncLock m_oMSComm
                        iRxCount = m_oMSComm.InBufferCount
                    End SyncLock
                    If iRxCount = 0 Then
                        SyncLock oReceiveThreadWait
                            With oReceiveThreadWait
                                With .SafeWaitHandle
                                    If .IsInvalid OrElse .IsClosed Then
                                        Exit While
                                    End If
                                End With
                                If m_bIsCloseReceiveThread Then
                                    Exit While
                                End If
                                If m_oAppExitToSetWaitHandle.IsApplicationExited Then
                                    Exit While
                                End If
                                ' Resetting just before WaitOne means a Set that comes later wakes
                                ' the thread immediately; a Set that came earlier is dropped,
                                ' which delays reading by at most the 100 ms wait.
                                .Reset()
                                .WaitOne(100, False)
                            End With
                        End SyncLock
                        SyncLock m_oMSComm
                            iRxCount = m_oMSComm.InBufferCount
                        End SyncLock
                    End If
                End If
                ' Reading goes through OnDataReceive so the thread never parses at the same time
                ' as a query loop or the OnComm handler.
                If iRxCount > 0 Then
                    OnDataReceive()
                End If
            Catch ex As Exception
                Exit While
            End Try
        End While
        ' On exit the handle is closed and the shared fields cleared, which is what ends the spin
        ' in ReceiveThreadDestroy.
        With oReceiveThreadWait.SafeWaitHandle
            If Not .IsClosed AndAlso Not .IsInvalid Then
                .Close()
            End If
        End With
        m_oReceiveThreadWait = Nothing
        m_oReceiveThread = Nothing
        m_bIsReceiveThreadAlive = False
    End Sub
    ''' <summary>
    ''' Wakes the receive thread if one is running. The field is copied to a local because the
    ''' thread can clear it at any moment, and errors from a handle closed in between are swallowed.
    ''' </summary>
    Private Sub ReceiveThreadWaitSet()
        If m_oReceiveThreadWait IsNot Nothing Then
            Try
                Dim oReceiveThreadWait As ManualResetEvent = m_oReceiveThreadWait
                If oReceiveThreadWait IsNot Nothing Then
                    With oReceiveThreadWait
                        If Not .SafeWaitHandle.IsClosed AndAlso Not .SafeWaitHandle.IsInvalid Then
                            .Set()
                        End If
                    End With
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub
    Private m_oReceiveThread As Thread = Nothing
    ''' <summary>
    ''' Any existing receive thread is stopped first, so at most one runs per instance; the stop
    ''' flag is cleared before the new thread starts.
    ''' </summary>
    Private Sub ReceiveThreadCreate()
        ReceiveThreadDestroy()
        m_oReceiveThread = New Thread(AddressOf Me.ReceiveThreadProc)
        m_bIsCloseReceiveThread = False
        m_oReceiveThread.Start()
    End Sub
    ''' <summary>
    ''' Raises the stop flag and keeps signalling the thread's event until the thread reports it has
    ''' finished; it waits only when the thread has already published its event.
    ''' </summary>
    Private Sub ReceiveThreadDestroy()
        Try
            m_bIsCloseReceiveThread = True
            If m_oReceiveThread IsNot Nothing AndAlso m_oReceiveThreadWait IsNot Nothing Then
                While m_bIsReceiveThreadAlive
                    m_bIsCloseReceiveThread = True
                    ReceiveThreadWaitSet()
                    Thread.Sleep(1)
                End While
            End If
        Catch ex As Exception
        End Try
        m_oReceiveThread = Nothing
    End Sub
    ''' <summary>
    ''' Entry gate for OnDataReceive, changed only under the transport lock.
    ''' </summary>
    Private m_bIsOnDataReceived As Boolean = False
    <DebuggerNonUserCode()> _
    Private Sub OnDataReceive()
        Dim bIsIn As Boolean = False
        SyncLock m_oMSComm
            If Not m_bIsOnDataReceived Then
                m_bIsOnDataReceived = True
                bIsIn = True
            End If
        End SyncLock
        If bIsIn Then
            Try
                doDataReceive()
            Catch ex As Exception
            End Try
            SyncLock m_oMSComm
                m_bIsOnDataReceived = False
            End SyncLock
        Else
            Try
                Thread.Sleep(1)
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Incremented on every parse pass that received bytes, wrapping to 0 at Integer.MaxValue;
    ''' WaitReceiveEmpty compares it to notice activity by other threads.
    ''' </summary>
    Private m_iDoDataReceivedCount As Integer = 0

    ''' <summary>
    ''' Parser state kept between calls: not in a frame, inside a GNetPlus packet (after SOH), or
    ''' inside a GNet text frame (after STX).
    ''' </summary>
    Private m_iReceiveAction As OnReceivedConstants = OnReceivedConstants.OnReceived_None
    <DebuggerNonUserCode()> _
    Private Sub doDataReceive()
        Dim iCount As Integer
        Dim bBuffer() As Byte = Nothing
        Dim iMonitorType As CommMonitorTypeConstants = Nothing
        Dim iRxBufferLimit As Integer

        SyncLock m_oMSComm
            With m_oMSComm
                Try
                    iCount = .InBufferCount
                    If iCount > 0 Then
                        ReDim bBuffer(iCount - 1)
                        iCount = .Read(bBuffer, 0, iCount)
                        ' ********************
                        ' reduce rx data
                        ' ********************
                        iMonitorType = CommMonitorType
                        ' The Rx buffer limit is at least 4096 bytes: an InBufferSize of 1024
                        ' still allows 4096, while 10240 allows 10240.
                        If m_iInBufferSize < &H1000 Then
                            iRxBufferLimit = &H1000
                        Else
                            iRxBufferLimit = m_iInBufferSize
                        End If
                    End If
                Catch ex As Exception
                    iCount = 0
                End Try
            End With
        End SyncLock
        If iCount > 0 Then
            Dim oRxBuffer As New ByteBuffer
            Dim bIsRxOver As Boolean = False
            Dim iBufferIndex As Integer = 0
            Dim bIsLastReceive As Boolean = False
            Dim bIsGNetPlus As Boolean
            Dim bIsGNet As Boolean

            ' The counter wraps to 0 instead of overflowing.
            If m_iDoDataReceivedCount < Integer.MaxValue Then
                m_iDoDataReceivedCount += 1
            Else
                m_iDoDataReceivedCount = 0
            End If

            ' A gap of GNetTimeout or more since the previous batch means any frame still being
            ' assembled is stale and is dropped before the first new byte.
            If Math.Abs(Environment.TickCount - m_iLastReceivedTicks) >= GNetTimeout Then
                bIsLastReceive = True
            End If
            ' A frame type is parsed when GNetEvent asks for it or when a pending command of that
            ' type needs its reply.
            bIsGNetPlus = False
            If 0 <> (GNetEvent And GNetEventConstants.GNetEvent_GNetPlus) Then
                bIsGNetPlus = True
            ElseIf 0 <> (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) Then
                bIsGNetPlus = True
            End If
            bIsGNet = False
            If 0 <> (GNetEvent And GNetEventConstants.GNetEvent_GNet) Then
                bIsGNet = True
            ElseIf 0 <> (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) Then
                bIsGNet = True
            End If

            ' Raw monitor data is copied into its own array because bBuffer is discarded after
            ' this pass.
            If iCount > 0 AndAlso 0 <> (iMonitorType And CommMonitorTypeConstants.comMonitorRAW) Then
                Try
                    Dim bData() As Byte
                    ReDim bData(iCount - 1)
                    Array.Copy(bBuffer, bData, iCount)
                    PostEvent(New OnMonitorEventArgs(CommMonitorTypeConstants.comMonitorRAW, CommMonitorEventConstants.comEvInput, bData))
                    bData = Nothing
                Catch ex As Exception
                End Try
            End If

            Dim bRxByte As Byte
            Dim iIndex As Integer
            ' The loop consumes bytes from the local replay queue oRxBuffer before new bytes, so
            ' data rescued from an abandoned frame is parsed again from the idle state.
            While iBufferIndex < iCount
                Dim bIsReceive As Boolean = True
                ' m_oRxBuffer已滿, 不能再增加資料
                If m_oRxBuffer.Size >= iRxBufferLimit Then
                    ' When the Rx buffer is full, further plain bytes are dropped and a
                    ' comEventRxOver notification is posted at the end, but frame parsing
                    ' continues.
                    bIsRxOver = True
                    bIsReceive = False
                End If
                ' Timeout, 清除尚未結束的 GNetPlus or GNet
                If bIsLastReceive Then
                    ' Abandoning a frame puts its start byte into the Rx buffer, posts the partial
                    ' frame as an OnGNetPlusError (for SOH and STX frames alike) and queues its
                    ' bytes for replay. Example: a stale partial packet 01 05 02 puts 01 into the
                    ' Rx buffer, then 05 and 02 are parsed again from the idle state.
                    bIsLastReceive = False
                    If m_iReceiveAction <> OnReceivedConstants.OnReceived_None Then
                        Dim bTimeoutCMD As Byte
                        bTimeoutCMD = GNET_SOH
                        If m_iReceiveAction = OnReceivedConstants.OnReceived_STX Then
                            bTimeoutCMD = GNET_STX
                        End If
                        If Not bIsRxOver Then
                            ' m_oRxBuffer未滿
                            m_oRxBuffer.Append(bTimeoutCMD)
                        End If
                        Dim iBufferLen As Integer
                        Dim bBufferData() As Byte = Nothing
                        ' Take empties the frame buffer, so the replayed bytes cannot also remain
                        ' part of a frame.
                        m_oGNetBuffer.Take(bBufferData)
                        If bBufferData IsNot Nothing Then
                            oRxBuffer.Append(bBufferData)
                            iBufferLen = bBufferData.Length
                            If iBufferLen > 0 Then
                                Dim bTimeoutData() As Byte
                                ReDim bTimeoutData(iBufferLen)
                                Array.Copy(bBufferData, 0, bTimeoutData, 1, iBufferLen)
                                bTimeoutData(0) = bTimeoutCMD
                                PostEvent(New OnGNetPlusErrorEventArgs(bTimeoutData))
                            End If
                        End If
                    End If
                    m_iReceiveAction = OnReceivedConstants.OnReceived_None
                End If
                ' Replayed bytes do not advance iBufferIndex; only new bytes from the transport
                ' do.
                If oRxBuffer.Size > 0 Then
                    oRxBuffer.Take(bRxByte)
                Else
                    bRxByte = bBuffer(iBufferIndex)
                    iBufferIndex += 1
                End If

                ' With no event parsing requested, every byte is also kept as plain data, even one
                ' that belongs to a reply frame of a pending command.
                If GNetEvent = GNetEventConstants.GNetEvent_None Then
                    ' 不回傳任何事件,所有資料皆put到m_oRxBuffer
                    If bIsReceive Then
                        m_oRxBuffer.Append(bRxByte)
                        bIsReceive = False
                    End If
                End If

                Select Case m_iReceiveAction
                    Case OnReceivedConstants.OnReceived_None
                        ' Start bytes open a frame only for the frame kinds enabled; otherwise
                        ' they are treated as plain data.
                        Select Case bRxByte
                            Case GNET_SOH
                                '' GNetPlus-CMD start
                                If bIsGNetPlus Then
                                    m_iReceiveAction = OnReceivedConstants.OnReceived_SOH
                                    m_oGNetBuffer.Clear()
                                End If
                            Case GNET_STX
                                '' GNet-CMD start
                                If bIsGNet Then
                                    m_iReceiveAction = OnReceivedConstants.OnReceived_STX
                                    m_oGNetBuffer.Clear()
                                End If
                        End Select
                        ' 此資料需要放到m_oRxBuffer
                        If bIsReceive AndAlso OnReceivedConstants.OnReceived_None = m_iReceiveAction Then
                            ' Start bytes that opened a frame are not stored as plain data; all
                            ' other bytes in the idle state are.
                            m_oRxBuffer.Append(bRxByte)
                        End If
                    Case OnReceivedConstants.OnReceived_SOH
                        Dim bGNetPlusData() As Byte = Nothing
                        m_oGNetBuffer.Append(bRxByte)
                        ' gnetplus-cmd 
                        iIndex = m_oGNetBuffer.Size
                        ' Once the length byte is present, the packet is complete at length + 5
                        ' stored bytes (address, function, length, data, two CRC bytes): a length
                        ' of 2 completes at 7 bytes.
                        If iIndex > GNETPACKAGE_LENGTH Then
                            ' 0 1 2 3 4 5 6 7 8 9 10 11 12 13 14 15
                            ' s a c l d[0]..d[n] c[0] c[1] e 
                            ' s a c  =  3 byte  (s(1) + a(1) + c(1))
                            ' d  = n byte = l (is value)
                            ' e = 1 byte (event code)
                            ' c = 2 byte
                            ' Package size = 3(head) + l + csum(2)
                            Dim iGNetPlusDataLength As Integer
                            iGNetPlusDataLength = m_oGNetBuffer.Buffer(GNETPACKAGE_LENGTH)
                            If iIndex >= iGNetPlusDataLength + GNETPACKAGE_DATA + 2 Then
                                m_oGNetBuffer.CopyTo(bGNetPlusData)
                                Dim iCheckSum As Integer = (CInt(bGNetPlusData(GNETPACKAGE_DATA + iGNetPlusDataLength)) << 8) + _
                                    bGNetPlusData(iGNetPlusDataLength + GNETPACKAGE_DATA + 1)
                                ' The CRC is computed over everything but the last two bytes and
                                ' compared with those two bytes read high first.
                                If GNetPlusCRC16(bGNetPlusData, 0, iIndex - 2, CRC_PRESET) = iCheckSum Then
                                    ' event or reply
                                    If bGNetPlusData(GNETPACKAGE_FUNCTION) = m_bGNetPlusEventCode Then
                                        ' Device events are posted as OnGNetPlus with the sender's
                                        ' address and a fresh array for the data; they do not
                                        ' touch the reply slot, so a waiting query keeps waiting.
                                        Dim bEventData() As Byte = Nothing
                                        ' Event: 需新開一個Byte, 否則會使m_oGNetPlusBuffer錯亂
                                        m_oGNetBuffer.GNetCopyTo(bEventData)
                                        PostEvent(New OnGNetPlusEventArgs(bGNetPlusData(GNETPACKAGE_ADDR), bEventData))
                                        bEventData = Nothing
                                    Else
                                        ' gnetplus-reply 
                                        Dim bIsHandledReplyWithoutQuery As Boolean = False
                                        ' Any packet that is not an event is stored as the latest
                                        ' reply and marks the reply slot as received with a valid
                                        ' checksum, whether or not a query is waiting.
                                        With m_tGNetPlus
                                            With .Package
                                                .Clear()
                                                .Append(bGNetPlusData, 0, iIndex)
                                            End With
                                            .IsCheckSum = True
                                            .IsReceived = True
                                        End With
                                        ' Without a running query, the packet's data (size minus
                                        ' the five header and CRC bytes, so 2 for a 7-byte packet)
                                        ' is offered to OnReplyWithoutQuery; if no handler marks
                                        ' it handled, SOH plus the packet goes to the Rx buffer as
                                        ' plain data while there is room.
                                        If Not m_bIsQuerying Then
                                            Dim oArgs As OnReplyWithoutQueryArgs
                                            Dim iDataLen As Integer = iIndex
                                            Dim bReplyDatas() As Byte = Nothing
                                            If iDataLen > GNETPACKAGE_HEADER_SIZE Then
                                                iDataLen = iDataLen - GNETPACKAGE_HEADER_SIZE
                                                ReDim bReplyDatas(iDataLen - 1)
                                                Array.Copy(bGNetPlusData, GNETPACKAGE_DATA, bReplyDatas, 0, iDataLen)
                                            Else
                                                iDataLen = 0
                                            End If
                                            oArgs = New OnReplyWithoutQueryArgs(bGNetPlusData(GNETPACKAGE_ADDR), bGNetPlusData(GNETPACKAGE_FUNCTION), bReplyDatas)
                                            Try
                                                RaiseEvent OnReplyWithoutQuery(Me, oArgs)
                                                bIsHandledReplyWithoutQuery = oArgs.Handled
                                            Catch ex As Exception
                                            End Try
                                            If Not bIsHandledReplyWithoutQuery Then
                                                With m_oRxBuffer
                                                    If .Size < iRxBufferLimit Then
                                                        .Append(GNET_SOH)
                                                        .Append(bGNetPlusData, 0, iIndex)
                                                    End If
                                                End With
                                            End If
                                            bReplyDatas = Nothing
                                        End If
                                        ' An ACK with no data or a NAK with exactly one byte
                                        ' counts as a complete answer, letting the multiple-reply
                                        ' wait in QueryEx end early.
                                        If 0 = iGNetPlusDataLength AndAlso GNET_ACK = bGNetPlusData(GNETPACKAGE_FUNCTION) Then
                                            m_bIsReplyWithoutData = True
                                        ElseIf 1 = iGNetPlusDataLength AndAlso GNET_NAK = bGNetPlusData(GNETPACKAGE_FUNCTION) Then
                                            m_bIsReplyWithoutData = True
                                        End If
                                        If Not bIsHandledReplyWithoutQuery Then
                                            SyncLock m_oGNetPlusReplys
                                                ' The reply list is capped at 1024 packets; later
                                                ' replies in the same query are dropped.
                                                If m_oGNetPlusReplys.Count < &H400 Then
                                                    m_oGNetPlusReplys.Add(New GNetBuffer(bGNetPlusData, 0, iIndex))
                                                End If
                                            End SyncLock
                                        End If
                                    End If
                                Else
                                    ' gnetplus data checksum Error
                                    ReDim bGNetPlusData(iIndex)
                                    ' On a CRC failure the whole packet, with its SOH restored, is
                                    ' posted as OnGNetPlusError.
                                    m_oGNetBuffer.GNetCopyTo(bGNetPlusData, 1)
                                    bGNetPlusData(0) = GNET_SOH
                                    PostEvent(New OnGNetPlusErrorEventArgs(bGNetPlusData))
                                    bGNetPlusData = Nothing
                                    ' Setting the stale flag and leaving the parser state
                                    ' unchanged makes the next loop pass abandon this packet and
                                    ' replay its bytes from the idle state, so a real SOH inside
                                    ' corrupted data can still start a packet.
                                    bIsLastReceive = True
                                End If
                                ' The GNetPlus monitor receives the packet with its SOH restored
                                ' in front, whether or not the CRC matched.
                                If 0 <> (iMonitorType And CommMonitorTypeConstants.comMonitorGNetPlus) Then
                                    Dim bData() As Byte
                                    ReDim bData(iIndex)
                                    m_oGNetBuffer.CopyTo(bData, 1)
                                    bData(0) = GNET_SOH
                                    PostEvent(New OnMonitorEventArgs(CommMonitorTypeConstants.comMonitorGNetPlus, CommMonitorEventConstants.comEvInput, bData))
                                    bData = Nothing
                                End If
                                ' After a good packet the frame buffer is cleared and the parser
                                ' returns to idle; after a bad one both are left for the replay
                                ' step.
                                If Not bIsLastReceive Then
                                    m_oGNetBuffer.Clear()
                                    m_iReceiveAction = OnReceivedConstants.OnReceived_None
                                End If
                            Else
                                ' While a non-event packet is still incomplete, every byte calls
                                ' Reset on the query timeout, so a slow long reply is not cut off.
                                If m_oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION) <> m_bGNetPlusEventCode Then
                                    m_oQueryTimeout.Reset()
                                End If
                            End If
                        End If
                    Case OnReceivedConstants.OnReceived_STX
                        ' gnet-cmd
                        iIndex = m_oGNetBuffer.Size
                        Select Case bRxByte
                            ' An SOH inside a GNet frame drops that frame without an error event
                            ' and starts a GNetPlus packet.
                            Case GNET_SOH
                                ' gnetplus-cmd start
                                m_iReceiveAction = OnReceivedConstants.OnReceived_SOH
                                m_oGNetBuffer.Clear()
                            Case GNET_STX
                                ' gnet-cmd start but previous stx not end
                                '                       ErrorCode
                                '-----------------------------------------
                                '   STX     |   None        |   0 (reset)
                                '   STX-STX |   GNet-STX    |   1 (GNET_STX)
                                '   STX-SOH |   GNet-SOH    |   2 (GNET_SOH)
                                '   STX-?   |   COMBINE(?)  |   4 (GNET_CHAR)

                                Dim bReplyBuffer() As Byte = Nothing
                                ' 需新開一個Byte, 否則會使ByteBuffer.Buffer錯亂
                                ReDim bReplyBuffer(iIndex)
                                ' A second STX before the CR posts the unfinished frame, with its
                                ' STX restored, as OnGNetError and starts over.
                                m_oGNetBuffer.GNetCopyTo(bReplyBuffer, 1)
                                bReplyBuffer(0) = GNET_STX
                                PostEvent(New OnGNetErrorEventArgs(bReplyBuffer))
                                m_oGNetBuffer.Clear()
                                bReplyBuffer = Nothing
                            Case GNET_CR
                                'read gnet-cmd end

                                ' gnet
                                With m_tGNet
                                    .Package.Clear()
                                    If .IsCheckSum Then
                                        Dim szCheckSum As String
                                        ' append data 
                                        .IsCheckSum = False
                                        ' With a reply checksum expected, the last two characters
                                        ' are read as a hex number and compared with GNetCheckSum
                                        ' of the preceding bytes; IsNumeric keeps non-hex
                                        ' characters from reaching CByte. The package keeps the
                                        ' text without those two characters, and a frame of two
                                        ' bytes or fewer stays empty.
                                        If iIndex > 2 Then
                                            ' calc checksum
                                            szCheckSum = "&H" & Chr(m_oGNetBuffer.Buffer(iIndex - 2)) & Chr(m_oGNetBuffer.Buffer(iIndex - 1))
                                            ' check gnet checksum should be [A..F] only else will parse error
                                            If IsNumeric(szCheckSum) AndAlso CByte(szCheckSum) = GNetCheckSum(m_oGNetBuffer.Buffer, 0, iIndex - 2) Then
                                                .IsCheckSum = True
                                            End If
                                            ' copy data
                                            .Package.Append(m_oGNetBuffer.Buffer, 0, iIndex - 2)
                                        End If
                                    Else
                                        ' copy data and cr
                                        .Package.Append(m_oGNetBuffer.Buffer, 0, iIndex)
                                    End If
                                End With

                                ' copy GNet-CMD 
                                If 0 = (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) Then
                                    ' A GNet frame is posted as OnGNetEvent only when no
                                    ' SendGNetCMD is waiting; a pending command receives it
                                    ' through m_tGNet instead.
                                    Dim szEvent As String = Nothing
                                    If 0 <> m_oGNetBuffer.CopyTo(szEvent) Then
                                        PostEvent(New OnGNetEventArgs(szEvent))
                                    End If
                                End If
                                ' raise monitor
                                If 0 <> (iMonitorType And CommMonitorTypeConstants.comMonitorGNet) Then
                                    Dim bData() As Byte
                                    ReDim bData(iIndex + 1)
                                    m_oGNetBuffer.CopyTo(bData, 1)
                                    bData(0) = GNET_STX
                                    bData(UBound(bData)) = GNET_CR
                                    PostEvent(New OnMonitorEventArgs(CommMonitorTypeConstants.comMonitorGNet, CommMonitorEventConstants.comEvInput, bData))
                                    bData = Nothing
                                End If
                                m_oGNetBuffer.Clear()
                                ' The received flag is set only after the package and monitor
                                ' copies are complete, since SendGNetCMD reads the package as soon
                                ' as it sees the flag.
                                m_tGNet.IsReceived = True
                                m_iReceiveAction = OnReceivedConstants.OnReceived_None
                            Case Else
                                m_oGNetBuffer.Append(bRxByte)
                                m_oSendGNetCmdTimeout.Reset()
                        End Select
                End Select
            End While
            ' RxOver is posted once per batch, no matter how many bytes were dropped.
            If bIsRxOver Then
                PostCommEvent(IMSComm.CommEventConstants.comEventRxOver)
            End If
            ' A receive notification is posted only when the Rx buffer reaches RThreshold;
            ' PostCommEvent keeps at most one such notification queued.
            If m_iRThreshold > 0 AndAlso m_oRxBuffer.Size >= m_iRThreshold Then
                PostCommEvent(IMSComm.CommEventConstants.comEvReceive)
            End If
            bBuffer = Nothing
            ' Recorded after the batch so the next call can measure the gap for stale-frame
            ' detection.
            m_iLastReceivedTicks = Environment.TickCount
        End If
    End Sub
    Private WithEvents m_oPostEventTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Queues an event for OnPostEvent and schedules a callback through m_oWinMsg only when the
    ''' queue goes from empty to one item; later events wait for that callback.
    ''' </summary>
    Private Sub PostEvent(ByVal oEvent As EventArgs)
        Try
            SyncLock m_oPostEventList
                With m_oPostEventList
                    .Add(oEvent)
                    If 1 >= .Count Then
                        m_oWinMsg.BeginInvoke(m_oPostEventHandler)
                    End If
                End With
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Nesting depth of OnPostEvent; only the outermost call drains the queue.
    ''' </summary>
    Private m_iDoEventCount As Integer = 0
    ''' <summary>
    ''' Number of comEvReceive notifications currently queued, kept at 0 or 1 by PostCommEvent.
    ''' </summary>
    Private m_iReceiveEventCount As Integer = 0
    Private m_oPostEventList As New List(Of EventArgs)
    Private ReadOnly m_oPostEventHandler As OnPostEventHandler = AddressOf OnPostEvent
    ''' <summary>
    ''' Raises queued events in order, handling only as many as were queued when it started. A
    ''' nested call, for example through DoEvents inside a handler, processes nothing. A handler
    ''' exception stops the batch; the remaining events stay queued for the timer.
    ''' </summary>
    Private Sub OnPostEvent()
        Dim oEvent As EventArgs
        Dim iPostEventCount As Integer = 0
        SyncLock m_oPostEventList
            m_iDoEventCount += 1
            If 1 >= m_iDoEventCount Then
                iPostEventCount = m_oPostEventList.Count
            End If
        End SyncLock
        Try
            While 0 < iPostEventCount
                iPostEventCount -= 1
                SyncLock m_oPostEventList
                    With m_oPostEventList
                        oEvent = .Item(0)
                        .Remove(oEvent)
                    End With
                End SyncLock
                ' The receive counter is lowered before OnComm fires, so data arriving while the
                ' handler runs can queue a new receive notification.
                If TypeOf oEvent Is OnCommEventArgs Then
                    Dim iCommEvent As IMSComm.CommEventConstants = CType(oEvent, OnCommEventArgs).CommEvent
                    If IMSComm.CommEventConstants.comEvReceive = iCommEvent Then
                        SyncLock m_oPostEventList
                            If 0 < m_iReceiveEventCount Then
                                m_iReceiveEventCount -= 1
                            End If
                        End SyncLock
                    End If
                    fireOnCommEvent(iCommEvent)
                ElseIf TypeOf oEvent Is OnGNetPlusEventArgs Then ' GNetPlus Event
                    With CType(oEvent, OnGNetPlusEventArgs)
                        RaiseEvent OnGNetPlus(Me, .Address, .Buffer)
                    End With
                ElseIf TypeOf oEvent Is OnGNetEventArgs Then ' GNet Event
                    With CType(oEvent, OnGNetEventArgs)
                        RaiseEvent OnGNetEvent(Me, .EventData)
                    End With
                ElseIf TypeOf oEvent Is OnMonitorEventArgs Then ' Monitor Event
                    With CType(oEvent, OnMonitorEventArgs)
                        RaiseEvent OnMonitor(Me, .Type, .Direction, .Buffer)
                    End With
                ElseIf TypeOf oEvent Is OnPortEventArgs Then
                    With CType(oEvent, OnPortEventArgs)
                        RaiseEvent OnPort(Me, .Action, .CommPort)
                    End With
                ElseIf TypeOf oEvent Is OnGNetPlusErrorEventArgs Then ' GNetPlus error
                    With CType(oEvent, OnGNetPlusErrorEventArgs)
                        RaiseEvent OnGNetPlusError(Me, .Buffer)
                    End With
                ElseIf TypeOf oEvent Is OnGNetErrorEventArgs Then ' GNet error
                    With CType(oEvent, OnGNetErrorEventArgs)
                        RaiseEvent OnGNetError(Me, .Buffer)
                    End With
                End If
            End While
        Catch ex As Exception
        End Try
        ' Leftover events trigger a one-shot 1 ms timer, but only while the port is open;
        ' otherwise they wait until the next PortOpen assignment clears the queue.
        SyncLock m_oPostEventList
            m_iDoEventCount -= 1
            With m_oPostEventList
                If 0 < .Count Then
                    If m_oPostEventTimer Is Nothing Then
                        m_oPostEventTimer = New System.Windows.Forms.Timer
                        m_oPostEventTimer.Interval = 1
                    End If
                    If m_oMSComm IsNot Nothing AndAlso m_oMSComm.PortOpen Then
                        m_oPostEventTimer.Enabled = True
                    End If
                Else
                    If 0 < m_iReceiveEventCount Then
                        m_iReceiveEventCount = 0
                    End If
                End If
            End With
        End SyncLock
    End Sub
    <DebuggerNonUserCode()> _
    Private Sub m_oPostEventTimer_Tick(sender As Object, e As EventArgs) Handles m_oPostEventTimer.Tick
        ' The timer is disabled before draining so each tick runs once; OnPostEvent enables it
        ' again if events remain.
        m_oPostEventTimer.Enabled = False
        OnPostEvent()
    End Sub
    ''' <summary>
    ''' Byte sum modulo 256 over the range; a length of -1 or one past the end runs to the array
    ''' end. Example: 0x41 and 0x42 give 0x83.
    ''' </summary>
    Private Function GNetCheckSum(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Byte
        Dim iSum As Integer
        Dim iMaxLength As Integer = bBuffer.Length - iOffset
        If iLength = -1 OrElse iLength > iMaxLength Then
            iLength = iMaxLength
        End If
        Dim i As Integer
        For i = iOffset To iOffset + iLength - 1
            iSum = (iSum + bBuffer(i)) And GNETPLUS_PACKAGE_MAX_DATA_SIZE
        Next
        Return CType(iSum, Byte)
    End Function
    ''' <summary>
    ''' Sends function 0 to the given address. Returns -1 if the query fails, 0 for an ACK without
    ''' data, otherwise up to four data bytes read little-endian after zero padding. The second data
    ''' byte becomes the package size (128 if missing), assigned directly without the setter's
    ''' clamp. Example: data 03 40 returns 0x4003 = 16387 and sets the size to 64.
    ''' </summary>
    Public Function Polling(ByVal bAddress As Byte) As Integer
        Dim iLowerByte As Integer
        Dim bParamValues() As Byte
        Polling = -1
        If QueryEx(bAddress, 0) Then
            Polling = 0
            iLowerByte = GNETPLUS_PACKAGE_DEFAULT_DATA_SIZE
            bParamValues = Nothing
            If GetReplyValue(bParamValues) AndAlso bParamValues IsNot Nothing AndAlso 0 < bParamValues.Length Then
                If bParamValues.Length < 4 Then
                    ReDim Preserve bParamValues(3)
                End If
                Polling = BitConverter.ToInt32(bParamValues, 0)
                If 2 <= bParamValues.Length Then
                    iLowerByte = bParamValues(1)
                End If
            End If
            m_iMaxPackageDataSize = iLowerByte
        End If
    End Function
    ''' <summary>
    ''' Values of 16 or less become 16 and values above 255 become 255.
    ''' </summary>
    Public Property MaxPackageDataSize() As Integer
        Get
            Return m_iMaxPackageDataSize
        End Get
        Set(ByVal value As Integer)
            If value <= GNETPLUS_PACKAGE_MIN_DATA_SIZE Then
                value = GNETPLUS_PACKAGE_MIN_DATA_SIZE
            ElseIf value > GNETPLUS_PACKAGE_MAX_DATA_SIZE Then
                value = GNETPLUS_PACKAGE_MAX_DATA_SIZE
            End If
            m_iMaxPackageDataSize = value
        End Set
    End Property
    ''' <summary>
    ''' Uses function 1, drops one trailing zero byte and decodes the rest with the system default
    ''' encoding; returns Nothing when the query fails or no text remains.
    ''' </summary>
    Public Function GetVersion() As String
        Dim szVersion As String = Nothing
        If Query(1) Then
            Dim bBuffer() As Byte = Nothing
            If GetReplyValue(bBuffer) Then
                Dim iLength As Integer = 0
                If bBuffer IsNot Nothing Then
                    iLength = bBuffer.Length
                End If
                ' Only a single terminating zero is removed; further zero bytes stay in the text.
                If 0 < iLength AndAlso 0 = bBuffer(iLength - 1) Then
                    iLength -= 1
                End If
                If 0 < iLength Then
                    szVersion = System.Text.Encoding.Default.GetString(bBuffer, 0, iLength)
                End If
            End If
        End If
        Return szVersion
    End Function
    Public Function GetVersion(ByRef szVersion As String) As Boolean
        szVersion = GetVersion()
        Return (szVersion IsNot Nothing AndAlso 0 < szVersion.Length)
    End Function
    ''' <summary>
    ''' Sends function 2 with the new address. Success requires an ACK and that the reply came from
    ''' the new address, since QueryEx copies the reply's address into CurrentAddress.
    ''' </summary>
    Public Function SetSlaveAddress(ByVal bCurrentAddress As Byte, ByVal bNewAddress As Byte) As Boolean
        SetSlaveAddress = False
        If QueryEx(bCurrentAddress, 2, bNewAddress) Then
            If Me.CurrentAddress = bNewAddress Then
                SetSlaveAddress = True
            End If
        End If
    End Function
    Public Function SetSlaveAddress(ByVal bNewAddress As Byte) As Boolean
        Return SetSlaveAddress(CurrentAddress, bNewAddress)
    End Function
    ''' <summary>
    ''' Function 2 with five parameter bytes: the new address, then the serial number reversed from
    ''' BitConverter's order, which on a little-endian machine is most significant byte first;
    ''' 0x01020304 is sent as 01 02 03 04.
    ''' </summary>
    Public Function SetSlaveAddress(ByVal bCurrentAddress As Byte, ByVal bNewAddress As Byte, ByVal iSlaveSerialNumber As Integer) As Boolean
        Dim bParam(4) As Byte
        SetSlaveAddress = False
        bParam(0) = bNewAddress
        Dim bSNParams() As Byte = BitConverter.GetBytes(iSlaveSerialNumber)
        Array.Reverse(bSNParams)
        Array.Copy(bSNParams, 0, bParam, 1, bSNParams.Length)
        If QueryEx(bCurrentAddress, 2, bParam) Then
            If Me.CurrentAddress = bNewAddress Then
                SetSlaveAddress = True
            End If
        End If
    End Function
    Public Function SetSlaveAddress(ByVal bNewAddress As Byte, ByVal iSlaveSerialNumber As Integer) As Boolean
        Return SetSlaveAddress(CurrentAddress, bNewAddress, iSlaveSerialNumber)
    End Function
    ''' <summary>
    ''' Login, Logoff and SetPassword are plain queries with function codes 3, 4 and 5; string forms
    ''' are encoded with m_oEncoding.
    ''' </summary>
    Public Function Login(ByVal bPasswords() As Byte) As Boolean
        Return Query(3, bPasswords)
    End Function
    Public Function Login(ByVal szPassword As String) As Boolean
        Return Login(m_oEncoding.GetBytes(szPassword))
    End Function
    Public Function Logoff() As Boolean
        Return Query(4)
    End Function
    Public Function SetPassword(ByVal bPasswords() As Byte) As Boolean
        Return Query(5, bPasswords)
    End Function
    Public Function SetPassword(ByVal szPassword As String) As Boolean
        Return SetPassword(m_oEncoding.GetBytes(szPassword))
    End Function
    ''' <summary>
    ''' Reads the value's hex digits as decimal digits: 0x59 becomes 59, and 0x5A fails to parse and
    ''' returns -1.
    ''' </summary>
    Private Function BCDToValue(ByVal iBCDValue As Integer) As Integer
        Dim iValue As Integer = 0
        If Not Integer.TryParse(iBCDValue.ToString("X"), iValue) Then
            iValue = -1
        End If
        Return iValue
    End Function
    ''' <summary>
    ''' Reads the decimal digits as hex: 59 becomes 0x59; a negative value fails and returns -1.
    ''' </summary>
    Private Function ValueToBCD(ByVal iValue As Integer) As Integer
        Dim iBCDValue As Integer = 0
        If Not Integer.TryParse(CStr(iValue), Globalization.NumberStyles.HexNumber, Nothing, iBCDValue) Then
            iBCDValue = -1
        End If
        Return iBCDValue
    End Function
    ''' <summary>
    ''' Accepts years 2000 to 2099 only, sending the year minus 2000 and each field in BCD, so
    ''' 13:45:30 becomes hour 0x13, minute 0x45, second 0x30. The day of week counts Sunday as 1.
    ''' Other years set IDS_GNET_ERR_OUTOFSIZE without sending.
    ''' </summary>
    Public Function SetDateTime(ByVal dtDateAndTime As Date) As Boolean
        Dim bIsOk As Boolean = False
        Dim iYear As Integer = Year(dtDateAndTime)
        Dim bParams() As Byte
        Select Case iYear
            Case 2000 To 2099
                ReDim bParams(6)
                bParams(GNETTIME_YEAR) = CType(ValueToBCD(iYear - 2000), Byte)
                bParams(GNETTIME_MONTH) = CType(ValueToBCD(Month(dtDateAndTime)), Byte)
                bParams(GNETTIME_DAY) = CType(ValueToBCD(Day(dtDateAndTime)), Byte)
                bParams(GNETTIME_DAYOFWEEK) = CType(ValueToBCD(Weekday(dtDateAndTime, FirstDayOfWeek.Sunday)), Byte)
                bParams(GNETTIME_HOUR) = CType(ValueToBCD(Hour(dtDateAndTime)), Byte)
                bParams(GNETTIME_MINUTE) = CType(ValueToBCD(Minute(dtDateAndTime)), Byte)
                bParams(GNETTIME_SECOND) = CType(ValueToBCD(Second(dtDateAndTime)), Byte)
                If Query(7, bParams) Then
                    bIsOk = True
                End If
            Case Else
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End Select
        Return bIsOk
    End Function
    ''' <summary>
    ''' Returns the default Date value when reading fails.
    ''' </summary>
    Public Overloads Function GetDateTime() As Date
        Dim dtDateTime As Date
        GetDateTime(dtDateTime)
        Return dtDateTime
    End Function
    ''' <summary>
    ''' Uses function 8 and decodes the BCD fields, ignoring the day of week; the year byte is added
    ''' to 2000.
    ''' </summary>
    Public Overloads Function GetDateTime(ByRef dtDateTime As Date) As Boolean
        Dim bIsOk As Boolean = False
        Dim iYear As Integer
        Dim iMonth As Integer
        Dim iDay As Integer
        Dim iHour As Integer
        Dim iMinute As Integer
        Dim iSecond As Integer
        Dim bParams() As Byte
        dtDateTime = Nothing
        If Query(8) Then
            ReDim bParams(6)
            If GetReplyValue(bParams) Then
                iYear = BCDToValue(bParams(GNETTIME_YEAR)) + 2000
                iMonth = BCDToValue(bParams(GNETTIME_MONTH))
                iDay = BCDToValue(bParams(GNETTIME_DAY))
                iHour = BCDToValue(bParams(GNETTIME_HOUR))
                iMinute = BCDToValue(bParams(GNETTIME_MINUTE))
                iSecond = BCDToValue(bParams(GNETTIME_SECOND))

                ' A field that is not valid BCD decodes to -1, which the DateTime constructor
                ' rejects with an exception.
                dtDateTime = New DateTime(iYear, iMonth, iDay, iHour, iMinute, iSecond)
                bIsOk = True
            End If
        End If
        Return bIsOk
    End Function
    ''' <summary>
    ''' Reads iLength bytes starting at register iAddress into Value at iOffset, allocating Value
    ''' when it is Nothing. Each request is function 9 with the address high byte, low byte and a
    ''' count. Example: 300 bytes with a package size of 128 are read as 128, 128 and 44 bytes from
    ''' iAddress, iAddress + 128 and iAddress + 256.
    ''' </summary>
    Public Overloads Function GetRegister(ByVal iAddress As Integer, ByVal iLength As Integer, ByRef Value() As Byte, ByVal iOffset As Integer) As Boolean
        Dim bIsOk As Boolean = False
        If iOffset < 0 Then
            iOffset = 0
        End If
        If Value IsNot Nothing Then
            If iLength <= 0 Then
                iLength = Value.Length
            End If
            If iOffset + iLength > Value.Length Then
                iLength = Value.Length - iOffset
            End If
        ElseIf iLength > 0 Then
            ' A missing array is created large enough for the offset plus the length, and the
            ' caller receives it through ByRef.
            ReDim Value(iOffset + iLength - 1)
        End If
        If iLength > 0 Then
            Dim iIndex As Integer
            Dim iSize As Integer
            Dim iAddr As Integer
            Dim bParams(2) As Byte
            bIsOk = True
            ' Out-of-range package sizes fall back to 255 or to the default of 128.
            iSize = m_iMaxPackageDataSize
            If iSize > GNETPLUS_PACKAGE_MAX_DATA_SIZE Then
                iSize = GNETPLUS_PACKAGE_MAX_DATA_SIZE
            ElseIf iSize < 1 Then
                iSize = GNETPLUS_PACKAGE_DEFAULT_DATA_SIZE
            End If
            For iIndex = 0 To iLength - 1 Step iSize
                Dim iDataSize As Integer = iLength - iIndex
                If iDataSize > iSize Then
                    iDataSize = iSize
                End If
                iAddr = iAddress + iIndex
                ' Only the low 16 bits of the address are sent, high byte first.
                bParams(0) = CType((iAddr >> 8) And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)
                bParams(1) = CType(iAddr And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)
                bParams(2) = CType(iDataSize And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)
                bIsOk = Query(9, bParams)
                If bIsOk Then
                    bIsOk = GetReplyValue(Value, iDataSize, iOffset + iIndex)
                End If
                If Not bIsOk Then
                    Exit For
                End If
            Next iIndex
            If bIsOk Then
                ' 結果存入m_oGNetPlusReply狀態
                m_oGNetPlusReply.Clear()
                ' After all chunks succeed, the whole Value becomes the single stored reply, so
                ' GetReplyValue and GetReplyValues afterwards see the full buffer, not just the
                ' last chunk.
                m_oGNetPlusReply.Append(Value)
                ' 同時設定m_oGNetPlusReplys狀態, 避免GetReplyValues失敗
                SyncLock m_oGNetPlusReplys
                    m_oGNetPlusReplys.Clear()
                    m_oGNetPlusReplys.Add(New GNetBuffer(Value))
                End SyncLock
            End If
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
        Return bIsOk
    End Function
    ''' <summary>
    ''' The fixed-size overloads read Len(Value) bytes (1, 2, 4 or 8) and decode them with
    ''' BitConverter in the machine's byte order.
    ''' </summary>
    Public Overloads Function GetRegister(ByVal iAddress As Integer, ByRef Value As Byte) As Boolean
        Dim bData() As Byte
        Dim iLength As Integer = Len(Value)
        Dim bIsOK As Boolean
        ReDim bData(iLength - 1)
        bIsOK = GetRegister(iAddress, iLength, bData, 0)
        If bIsOK Then
            Value = bData(0)
        End If
        Return bIsOK
    End Function
    Public Overloads Function GetRegister(ByVal iAddress As Integer, ByRef Value As Short) As Boolean
        Dim bData() As Byte
        Dim iLength As Integer = Len(Value)
        Dim bIsOK As Boolean
        ReDim bData(iLength - 1)
        bIsOK = GetRegister(iAddress, iLength, bData, 0)
        If bIsOK Then
            Value = BitConverter.ToInt16(bData, 0)
        End If
        Return bIsOK
    End Function
    Public Overloads Function GetRegister(ByVal iAddress As Integer, ByRef Value As Integer) As Boolean
        Dim bData() As Byte
        Dim iLength As Integer = Len(Value)
        Dim bIsOK As Boolean
        ReDim bData(iLength - 1)
        bIsOK = GetRegister(iAddress, iLength, bData, 0)
        If bIsOK Then
            Value = BitConverter.ToInt32(bData, 0)
        End If
        Return bIsOK
    End Function
    Public Overloads Function GetRegister(ByVal iAddress As Integer, ByRef Value As Long) As Boolean
        Dim bData() As Byte
        Dim iLength As Integer = Len(Value)
        Dim bIsOK As Boolean
        ReDim bData(iLength - 1)
        bIsOK = GetRegister(iAddress, iLength, bData, 0)
        If bIsOK Then
            Value = BitConverter.ToInt64(bData, 0)
        End If
        Return bIsOK
    End Function
    ''' <summary>
    ''' Reads exactly iLength bytes and decodes them with m_oEncoding; Value stays Nothing when
    ''' iLength is zero or less or the read fails.
    ''' </summary>
    Public Overloads Function GetRegister(ByVal iAddress As Integer, ByVal iLength As Integer, ByRef Value As String) As Boolean
        Dim bData() As Byte = Nothing
        GetRegister = False
        Value = Nothing
        If iLength > 0 Then
            ReDim bData(iLength - 1)
            GetRegister = GetRegister(iAddress, iLength, bData, 0)
            If GetRegister Then
                Value = m_oEncoding.GetString(bData)
            End If
        End If
    End Function
    ''' <summary>
    ''' Writes Value from iOffset to register iAddress in chunks sent as function 10 with the
    ''' address high byte, low byte and the data. A missing or empty slice sets
    ''' IDS_GNET_ERR_OUTOFSIZE; the first failed chunk stops the rest.
    ''' </summary>
    Public Function SetRegister(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal Value() As Byte, ByVal iOffset As Integer) As Boolean
        Dim bIsOk As Boolean = False
        If iOffset < 0 Then
            iOffset = 0
        End If
        If Value IsNot Nothing Then
            If iLength <= 0 Then
                iLength = Value.Length
            End If
            If iOffset + iLength > Value.Length Then
                iLength = Value.Length - iOffset
            End If
        Else
            iLength = 0
        End If
        If iLength > 0 Then
            bIsOk = True
            Dim iIndex As Integer
            Dim iDataLen As Integer
            Dim iAddr As Integer
            Dim bParams() As Byte = Nothing
            Dim iSize As Integer
            iSize = m_iMaxPackageDataSize

            ' GNetPlus限制最多0xFF, 但設備有緩衝區
            ' 所以劃分時扣除SetRegister本身的command byte and address word 
            ' 減少傳輸的次數
            ' Set register最多只需送出DATA 0xFD
            If iSize > GNETPLUS_PACKAGE_MAX_DATA_SIZE - 2 Then
                iSize = GNETPLUS_PACKAGE_MAX_DATA_SIZE - 2
            ElseIf iSize < 1 Then
                iSize = GNETPLUS_PACKAGE_DEFAULT_DATA_SIZE
            End If

            For iIndex = 0 To iLength - 1 Step iSize
                iDataLen = iLength - iIndex
                If iDataLen > iSize Then
                    iDataLen = iSize
                End If
                iAddr = iAddress + iIndex
                ' The parameter array is reallocated only when the chunk size changes, so every
                ' full-size chunk reuses it.
                If bParams Is Nothing OrElse 2 + iDataLen <> bParams.Length Then
                    ReDim bParams(1 + iDataLen)
                Else
                    Array.Clear(bParams, 0, bParams.Length)
                End If
                bParams(0) = CType(iAddr >> 8 And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)
                bParams(1) = CType(iAddr And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)
                Array.Copy(Value, iOffset + iIndex, bParams, 2, iDataLen)
                bIsOk = Query(10, bParams)
                If Not bIsOk Then
                    Exit For
                End If
            Next iIndex
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
        Return bIsOk
    End Function
    ''' <summary>
    ''' These overloads pass length -1 so the whole converted value is written; numbers use
    ''' BitConverter's machine byte order.
    ''' </summary>
    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Byte) As Boolean
        Dim bValue() As Byte = {Value}
        Return SetRegister(iAddress, -1, bValue, 0)
    End Function
    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Short) As Boolean
        Dim bValue() As Byte = BitConverter.GetBytes(Value)
        Return SetRegister(iAddress, -1, bValue, 0)
    End Function
    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Integer) As Boolean
        Dim bValue() As Byte = BitConverter.GetBytes(Value)
        Return SetRegister(iAddress, -1, bValue, 0)
    End Function
    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As Long) As Boolean
        Dim bValue() As Byte = BitConverter.GetBytes(Value)
        Return SetRegister(iAddress, -1, bValue, 0)
    End Function
    ''' <summary>
    ''' iLength is trimmed to the encoded byte count, so a shorter length writes only a prefix of
    ''' the string.
    ''' </summary>
    Public Function SetRegister(ByVal iAddress As Integer, ByVal iLength As Integer, ByVal Value As String) As Boolean
        Dim bValue() As Byte = m_oEncoding.GetBytes(Value)
        Return SetRegister(iAddress, iLength, bValue, 0)
    End Function
    Public Function SetRegister(ByVal iAddress As Integer, ByVal Value As String) As Boolean
        Dim bValue() As Byte = m_oEncoding.GetBytes(Value)
        Return SetRegister(iAddress, -1, bValue, 0)
    End Function
    ''' <summary>
    ''' Function 0x0B; the reply data is treated as big-endian, reversed and zero-padded before
    ''' reading four bytes. Example: data 01 02 becomes 02 01 00 00, read as 258. Returns -1 on
    ''' failure.
    ''' </summary>
    Public Function GetRecordCount() As Integer
        Dim iCount As Integer = -1
        Dim bParamValues() As Byte

        If Query(&HB) Then
            bParamValues = Nothing
            If GetReplyValue(bParamValues) AndAlso bParamValues IsNot Nothing AndAlso 0 < bParamValues.Length Then
                Array.Reverse(bParamValues, 0, bParamValues.Length)
                If bParamValues.Length < 4 Then
                    ReDim Preserve bParamValues(3)
                End If
                iCount = BitConverter.ToInt32(bParamValues, 0)
            End If
        End If
        Return iCount
    End Function
    ''' <summary>
    ''' Record navigation uses function 0x0C for the first record and 0x0D for the next; the result
    ''' reflects only the query, not whether the reply data could be copied out.
    ''' </summary>
    Public Overloads Function GetFirstRecord() As Boolean
        Return Query(&HC)
    End Function
    Public Overloads Function GetFirstRecord(ByRef Value As String) As Boolean

        Dim bResult As Boolean
        bResult = Query(&HC)
        If bResult Then
            GetReplyValue(Value)
        End If
        Return bResult
    End Function
    Public Overloads Function GetFirstRecord(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Dim bResult As Boolean
        bResult = Query(&HC)
        If bResult Then
            GetReplyValue(Value, iLength, iOffset)
        End If
        Return bResult
    End Function
    Public Overloads Function GetNextRecord() As Boolean
        Return Query(&HD)
    End Function
    Public Overloads Function GetNextRecord(ByRef Value As String) As Boolean
        Dim bResult As Boolean
        bResult = Query(&HD)
        If bResult Then
            GetReplyValue(Value)
        End If
        Return bResult
    End Function
    Public Overloads Function GetNextRecord(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Dim bResult As Boolean
        bResult = Query(&HD)
        If bResult Then
            GetReplyValue(Value, iLength, iOffset)
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' EraseRecords, RecoverRecords, AddRecord, Reset and GoToISP are plain queries with function
    ''' codes 0x0E, 0x10, 0x0F, 0x1E and 0x1F.
    ''' </summary>
    Public Function EraseRecords() As Boolean
        Return Query(&HE)
    End Function
    Public Function RecoverRecords() As Boolean
        Return Query(&H10)
    End Function
    Public Overloads Function AddRecord(ByVal Value As String) As Boolean
        Return AddRecord(m_oEncoding.GetBytes(Value))
    End Function
    Public Overloads Function AddRecord(ByVal Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return Query(&HF, Value, iLength, iOffset)
    End Function
    Public Function Reset() As Boolean
        Return Query(&H1E)
    End Function
    Public Function GoToISP() As Boolean
        Return Query(&H1F)
    End Function
#End Region
#Region "Advance functions for handle Long/Huge header format and/or reply data of package"
    ''' <summary>
    ''' When a reply read fails and no other error is recorded, a lost-byte mark on the last reply
    ''' package turns into IDS_GNET_ERR_LOSTBYTE; the result itself passes through unchanged.
    ''' </summary>
    Private Function CheckLostByte(ByVal bResult As Boolean) As Boolean
        If Not bResult AndAlso 0 = m_iGNetErrorCode AndAlso m_tGNetPlus.Package.IsLostByte Then
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' Sets LastErrorCode from the given reply alone: a lost-byte mark on an ACK, the unmasked NAK
    ''' error code, or unknown for any other function byte. The result passes through unchanged.
    ''' </summary>
    Private Function CheckLostByte(ByVal oGNetBuffer As GNetBuffer, ByVal bResult As Boolean) As Boolean
        Dim iErrorCode As Integer
        With oGNetBuffer
            m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK
            Select Case .Buffer(GNETPACKAGE_FUNCTION)
                Case GNET_ACK
                    If .IsLostByte Then
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE
                    End If
                Case GNET_NAK
                    .GNetCopyTo(iErrorCode)
                    m_iGNetErrorCode = CType(iErrorCode, GNetErrorConstants)
                    ' error status
                Case Else
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                    ' no handle
            End Select
        End With
        Return bResult
    End Function

    ''' <summary>
    ''' Default wait for extra replies when a QueryEx call passes a negative value; 0 means no extra
    ''' wait.
    ''' </summary>
    Private m_iWaitMultipleReplyTimeout As Integer = 0
    Public Property WaitMultipleReplyTimeout() As Integer
        Get
            Return m_iWaitMultipleReplyTimeout
        End Get
        Set(ByVal value As Integer)
            m_iWaitMultipleReplyTimeout = value
        End Set
    End Property
    ''' <summary>
    ''' Index must lie between 0 and GetReplyValuesCount() - 1; the List indexer throws for anything
    ''' else.
    ''' </summary>
    Public Function GetReplyValuesCount() As Integer
        Return m_oGNetPlusReplys.Count
    End Function
    Public Function GetReplyValuesSize(ByVal iIndex As Integer) As Integer
        Return m_oGNetPlusReplys(iIndex).GetDataSize
    End Function
    ''' <summary>
    ''' Returns the live list, which the next QueryEx clears and doDataReceive keeps appending to.
    ''' </summary>
    Friend Function GetReplyValues() As List(Of GNetBuffer)
        Return m_oGNetPlusReplys
    End Function
    Friend Function GetReplyValues(ByVal iIndex As Integer) As GNetBuffer
        Dim oBuffer As GNetBuffer = Nothing
        If m_oGNetPlusReplys IsNot Nothing AndAlso _
                0 <= iIndex AndAlso iIndex < m_oGNetPlusReplys.Count Then
            oBuffer = m_oGNetPlusReplys(iIndex)
        End If
        Return oBuffer
    End Function
    ''' <summary>
    ''' Each GetReplyValues overload reads the data of one collected reply, gives its function byte
    ''' (ACK, NAK or another) as the reply code, and sets LastErrorCode from that reply; True means
    ''' data was copied.
    ''' </summary>
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Byte) As Boolean
        Dim bResult As Boolean = False
        Dim oMsg As GNetBuffer
        bReplyCode = Nothing
        oMsg = m_oGNetPlusReplys(iIndex)
        If oMsg IsNot Nothing Then
            bResult = (0 <> oMsg.GNetCopyTo(Value))
            bResult = CheckLostByte(oMsg, bResult)
            bReplyCode = oMsg.Buffer(GNETPACKAGE_FUNCTION)
        End If
        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Byte) As Boolean
        Dim bResult As Boolean = False
        Dim oMsg As GNetBuffer
        oMsg = m_oGNetPlusReplys(iIndex)
        If oMsg IsNot Nothing Then
            bResult = (0 <> oMsg.GNetCopyTo(Value))
            bResult = CheckLostByte(oMsg, bResult)
        End If
        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Dim bResult As Boolean = False
        Dim oMsg As GNetBuffer
        bReplyCode = Nothing
        oMsg = m_oGNetPlusReplys(iIndex)
        If oMsg IsNot Nothing Then
            bResult = (0 <> oMsg.GNetCopyTo(Value))
            bResult = CheckLostByte(oMsg, bResult)
            bReplyCode = oMsg.Buffer(GNETPACKAGE_FUNCTION)
        End If
        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Dim bResult As Boolean = False
        Dim oMsg As GNetBuffer
        oMsg = m_oGNetPlusReplys(iIndex)
        If oMsg IsNot Nothing Then
            bResult = (0 <> oMsg.GNetCopyTo(Value))
            bResult = CheckLostByte(oMsg, bResult)
        End If
        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Short) As Boolean
        Dim bResult As Boolean = False
        Dim oMsg As GNetBuffer
        bReplyCode = Nothing
        oMsg = m_oGNetPlusReplys(iIndex)
        If oMsg IsNot Nothing Then
            bResult = (0 <> oMsg.GNetCopyTo(Value))
            bResult = CheckLostByte(oMsg, bResult)
            bReplyCode = oMsg.Buffer(GNETPACKAGE_FUNCTION)
        End If
        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Short) As Boolean
        Dim bResult As Boolean = False
        Dim oMsg As GNetBuffer
        oMsg = m_oGNetPlusReplys(iIndex)
        If oMsg IsNot Nothing Then
            bResult = (0 <> oMsg.GNetCopyTo(Value))
            bResult = CheckLostByte(oMsg, bResult)
        End If
        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As Integer) As Boolean
        Dim bResult As Boolean = False
        Dim oMsg As GNetBuffer
        bReplyCode = Nothing
        oMsg = m_oGNetPlusReplys(iIndex)
        If oMsg IsNot Nothing Then
            bResult = (0 <> oMsg.GNetCopyTo(Value))
            bResult = CheckLostByte(oMsg, bResult)
            bReplyCode = oMsg.Buffer(GNETPACKAGE_FUNCTION)
        End If
        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As Integer) As Boolean
        Dim bResult As Boolean = False
        Dim oMsg As GNetBuffer
        oMsg = m_oGNetPlusReplys(iIndex)
        If oMsg IsNot Nothing Then
            bResult = (0 <> oMsg.GNetCopyTo(Value))
            bResult = CheckLostByte(oMsg, bResult)
        End If
        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef bReplyCode As Byte, ByRef Value As String) As Boolean
        Dim bResult As Boolean = False
        Dim oMsg As GNetBuffer
        bReplyCode = Nothing
        oMsg = m_oGNetPlusReplys(iIndex)
        If oMsg IsNot Nothing Then
            bResult = (0 <> oMsg.GNetCopyTo(Value))
            bResult = CheckLostByte(oMsg, bResult)
            bReplyCode = oMsg.Buffer(GNETPACKAGE_FUNCTION)
        End If
        Return bResult
    End Function
    Public Function GetReplyValues(ByVal iIndex As Integer, ByRef Value As String) As Boolean
        Dim bResult As Boolean = False
        Dim oMsg As GNetBuffer
        oMsg = m_oGNetPlusReplys(iIndex)
        If oMsg IsNot Nothing Then
            bResult = (0 <> oMsg.GNetCopyTo(Value))
            bResult = CheckLostByte(oMsg, bResult)
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' The GetReplyValue overloads copy from the last stored reply data; an empty copy returns
    ''' False and may set IDS_GNET_ERR_LOSTBYTE.
    ''' </summary>
    Friend Overloads Function GetReplyValue() As ByteBuffer
        Return m_oGNetPlusReply
    End Function
    Public Overloads Function GetReplyValue(ByRef Value As Byte) As Boolean
        Return CheckLostByte(0 <> m_oGNetPlusReply.CopyTo(Value))
    End Function
    Public Overloads Function GetReplyValue(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iOffset As Integer = 0) As Boolean
        Return CheckLostByte(0 <> m_oGNetPlusReply.CopyTo(Value, iOffset, iLength))
    End Function
    Public Overloads Function GetReplyValue(ByRef Value As Short) As Boolean
        Return CheckLostByte(0 <> m_oGNetPlusReply.CopyTo(Value))
    End Function
    Public Overloads Function GetReplyValue(ByRef Value As Integer) As Boolean
        Return CheckLostByte(0 <> m_oGNetPlusReply.CopyTo(Value))
    End Function
    Public Overloads Function GetReplyValue(ByRef Value As String) As Boolean
        Return CheckLostByte(0 <> m_oGNetPlusReply.CopyTo(Value))
    End Function
    Public Function GetReplyValueSize() As Integer
        Return m_oGNetPlusReply.GetSize
    End Function
    ''' <summary>
    ''' True while any SendGNetCMD or QueryEx call is active or waiting for the lock.
    ''' </summary>
    Public ReadOnly Property GNetBusy() As Boolean
        Get
            Return m_iBusy <> 0
        End Get
    End Property
    ''' <summary>
    ''' ACK and NAK are refused because doDataReceive would otherwise treat every reply as a device
    ''' event and no query could ever complete.
    ''' </summary>
    Public Property GNetPlusEventCode() As Byte
        Get
            Return m_bGNetPlusEventCode
        End Get
        Set(ByVal value As Byte)
            Select Case value
                Case GNET_ACK, GNET_NAK
                Case Else
                    m_bGNetPlusEventCode = value
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Switches all monitor kinds on or off; reading returns True when any kind is enabled.
    ''' </summary>
    Public Property IsMonitor() As Boolean
        Get
            Return 0 <> CommMonitorType
        End Get
        Set(ByVal value As Boolean)
            If value Then
                CommMonitorType = CommMonitorTypeConstants.comMonitorAll
            Else
                CommMonitorType = CommMonitorTypeConstants.comMonitorNone
            End If
        End Set
    End Property

    ''' <summary>
    ''' Posts a comm event, keeping at most one comEvReceive queued: if three batches arrive before
    ''' the queue is drained, OnComm fires once for receive.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Sub PostCommEvent(ByVal iCommEvent As IMSComm.CommEventConstants)
        Dim bPostEvent As Boolean = True
        If IMSComm.CommEventConstants.comEvReceive = iCommEvent Then
            SyncLock m_oPostEventList
                If 0 >= m_iReceiveEventCount Then
                    m_iReceiveEventCount += 1
                Else
                    bPostEvent = False
                End If
            End SyncLock
        End If
        If bPostEvent Then
            PostEvent(New OnCommEventArgs(iCommEvent))
        End If
    End Sub
    ''' <summary>
    ''' A receive notification fires only if the Rx buffer still holds at least RThreshold bytes
    ''' when it is dispatched, so a Read done in between suppresses it. CommEvent reports the event
    ''' only while handlers run.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Sub fireOnCommEvent(ByVal iCommEvent As IMSComm.CommEventConstants)
        If IMSComm.CommEventConstants.comEvReceive = iCommEvent Then
            If m_iRThreshold > 0 Then
                Dim iRxCount As Integer
                Try
                    iRxCount = m_oRxBuffer.Size
                Catch ex As Exception
                    iRxCount = 0
                End Try
                If iRxCount >= m_iRThreshold Then
                    Dim iSaveCommEvent As IMSComm.CommEventConstants = m_iCommEvent
                    Try
                        m_iCommEvent = iCommEvent
                        RaiseEvent OnComm(Me)
                    Catch ex As Exception
                    End Try
                    m_iCommEvent = iSaveCommEvent
                    Exit Sub
                End If
            End If
        Else
            ' fire event
            Dim iSaveCommEvent As IMSComm.CommEventConstants = m_iCommEvent
            Try
                m_iCommEvent = iCommEvent
                RaiseEvent OnComm(Me)
            Catch ex As Exception
            End Try
            m_iCommEvent = iSaveCommEvent
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Handed to OnReplyWithoutQuery; setting Handled keeps the packet out of both the Rx buffer
    ''' and the reply list. ReplyDatas is Nothing when the reply has no data.
    ''' </summary>
    Public Class OnReplyWithoutQueryArgs
        Inherits EventArgs
        Public Handled As Boolean = False
        Public ReadOnly Address As Integer
        Public ReadOnly ReplyCode As Integer
        Public ReadOnly ReplyDatas() As Byte
        Public Sub New(ByVal iAddress As Integer, ByVal iReplyCode As Integer, ByVal bReplyDatas() As Byte)
            Address = iAddress
            ReplyCode = iReplyCode
            ReplyDatas = bReplyDatas
        End Sub
        Public ReadOnly Property ReplyDataLength() As Integer
            Get
                Dim iLength As Integer = 0
                If ReplyDatas IsNot Nothing Then
                    iLength = ReplyDatas.Length
                End If
                Return iLength
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Name and class text of one port, as reported by the transport that enumerated it.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class PortInfo
        Public ReadOnly PortName As String
        Public ReadOnly PortClass As String
        Public Sub New(ByVal szPortName As String, ByVal szPortClass As String)
            PortName = szPortName
            PortClass = szPortClass
        End Sub
    End Class

    ''' <summary>
    ''' Reply slot shared between doDataReceive and a waiting call; Package holds the frame without
    ''' its start byte.
    ''' </summary>
    Private Class GNetPackage
        Public IsReceived As Boolean
        Public IsCheckSum As Boolean
        Public Package As New GNetBuffer
    End Class

    ''' <summary>
    ''' Builds one GNetPlus packet for the command-list QueryEx overloads, with the same layout and
    ''' CRC range as the single-request QueryEx; the two-argument constructor uses address 0.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class GNetPlusCommand
        Public Const ANY_ADDRESS As Integer = 0
        Private Const GNETPLUS_MIN_LENGTH As Integer = 6
        Public Address As Byte
        Public Code As Byte
        Public ParameterDatas() As Byte
        Public Sub New(ByVal bAddress As Byte, ByVal bCode As Byte, ByVal ParamArray bParameterDatas() As Byte)
            Address = bAddress
            Code = bCode
            ParameterDatas = bParameterDatas
        End Sub
        Public Sub New(ByVal bCode As Byte, ByVal ParamArray bParameterDatas() As Byte)
            Me.New(0, bCode, bParameterDatas)
        End Sub
        ''' <summary>
        ''' Returns the frame as a byte array typed Object; parameter data beyond 255 bytes is
        ''' dropped, and a command with no data gives six bytes.
        ''' </summary>
        Public Function ToBytes() As Object
            Dim bData() As Byte
            Dim iCRC As Integer
            Dim iLength As Integer = 0
            If ParameterDatas IsNot Nothing Then
                iLength = ParameterDatas.Length
            End If
            If iLength > GNETPLUS_PACKAGE_MAX_DATA_SIZE Then
                iLength = GNETPLUS_PACKAGE_MAX_DATA_SIZE
            End If
            ReDim bData(GNETPLUS_MIN_LENGTH + iLength - 1)
            bData(GNETPLUS_HEADER) = GNET_SOH
            bData(GNETPLUS_ADDRESS) = Address
            bData(GNETPLUS_FUNCTION) = Code
            bData(GNETPLUS_LENGTH) = CType(iLength And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)
            If 0 < iLength Then
                Array.Copy(ParameterDatas, 0, bData, GNETPLUS_DATA, iLength)
            End If
            ' The CRC covers address, function, length and data, skipping the SOH, and is stored
            ' high byte first right after the data.
            iCRC = GNetPlus.GNetPlusCRC16(bData, 1, 3 + iLength, CRC_PRESET)
            iLength = iLength + GNETPLUS_CRC16_H
            bData(iLength) = CType((iCRC >> 8) And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)
            bData(iLength + 1) = CType(iCRC And GNETPLUS_PACKAGE_MAX_DATA_SIZE, Byte)
            Return bData
        End Function
    End Class

    ''' <summary>
    ''' Collects receive thread wake-up events so that when the Windows Forms application exits,
    ''' every waiting thread is woken and its loop sees IsApplicationExited.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Class AppExitToSetWaitHandle
        Inherits List(Of EventWaitHandle)
        Private m_bIsApplicationExited As Boolean = False
        Public ReadOnly Property IsApplicationExited() As Boolean
            Get
                Return m_bIsApplicationExited
            End Get
        End Property
        ''' <summary>
        ''' Marks the exit, then removes, signals and closes each registered handle, skipping ones
        ''' already closed, and finally unhooks itself from ApplicationExit.
        ''' </summary>
        Private Sub OnApplicationExit(ByVal sender As Object, ByVal e As EventArgs)
            m_bIsApplicationExited = True
            Try
                While Count > 0
                    Try
                        Dim oWaitHandle As EventWaitHandle = Me.Item(0)
                        Remove(oWaitHandle)
                        Dim bIsValid As Boolean
                        With oWaitHandle
                            bIsValid = True
                            With .SafeWaitHandle
                                If .IsClosed OrElse .IsInvalid Then
                                    bIsValid = False
                                End If
                            End With
                            If bIsValid Then
                                .Set()
                                .Close()
                            End If
                        End With
                    Catch ex As Exception
                    End Try
                End While
            Catch
            End Try
            Try
                RemoveHandler System.Windows.Forms.Application.ApplicationExit, AddressOf OnApplicationExit
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' Hooks ApplicationExit when the shared instance is created.
        ''' </summary>
        Public Sub New()
            Try
                AddHandler System.Windows.Forms.Application.ApplicationExit, AddressOf OnApplicationExit
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Queued by PostCommEvent and turned back into an OnComm event by OnPostEvent.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Class OnCommEventArgs
        Inherits EventArgs
        Public ReadOnly CommEvent As IMSComm.CommEventConstants
        Public Sub New(ByVal iCommEvent As IMSComm.CommEventConstants)
            CommEvent = iCommEvent
        End Sub
    End Class

    ''' <summary>
    ''' Carries an OnPort notification from a transport to OnPostEvent.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Class OnPortEventArgs
        Inherits EventArgs
        Public ReadOnly Action As IMSComm.CommPortEventConstants
        Public ReadOnly CommPort As String
        Public Sub New(ByVal iAction As IMSComm.CommPortEventConstants, ByVal szCommPort As String)
            Action = iAction
            CommPort = szCommPort
        End Sub
    End Class

    ''' <summary>
    ''' Carries a device event packet's address and data to OnPostEvent.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Class OnGNetPlusEventArgs
        Inherits EventArgs
        Public ReadOnly Address As Integer
        Public ReadOnly Buffer() As Byte
        Public Sub New(ByVal iAddress As Integer, ByVal bBuffer() As Byte)
            Address = iAddress
            Buffer = bBuffer
        End Sub
    End Class

    ''' <summary>
    ''' Carries the text of an unsolicited GNet frame to OnPostEvent.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Class OnGNetEventArgs
        Inherits EventArgs
        Public ReadOnly EventData As String
        Public Sub New(ByVal szEvent As String)
            EventData = szEvent
        End Sub
    End Class

    ''' <summary>
    ''' Carries monitored input bytes with their monitor kind and direction to OnPostEvent.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Class OnMonitorEventArgs
        Inherits EventArgs
        Public ReadOnly Type As CommMonitorTypeConstants
        Public ReadOnly Direction As CommMonitorEventConstants
        Public ReadOnly Buffer() As Byte
        Public Sub New(ByVal iType As CommMonitorTypeConstants, ByVal iDirection As CommMonitorEventConstants, ByVal bBuffer() As Byte)
            Type = iType
            Direction = iDirection
            Buffer = bBuffer
        End Sub
    End Class

    ''' <summary>
    ''' Carries a GNetPlus packet that failed its CRC, or an abandoned partial frame, with its start
    ''' byte restored.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Class OnGNetPlusErrorEventArgs
        Inherits EventArgs
        Public ReadOnly Buffer() As Byte
        Public Sub New(ByVal bBuffer() As Byte)
            Buffer = bBuffer
        End Sub
    End Class

    ''' <summary>
    ''' Carries an unfinished GNet frame cut off by a new STX, with its STX restored.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Private Class OnGNetErrorEventArgs
        Inherits EventArgs
        Public ReadOnly Buffer() As Byte
        Public Sub New(ByVal bBuffer() As Byte)
            Buffer = bBuffer
        End Sub
    End Class

    Public Enum CommMonitorEventConstants
        comEvOutput = 0
        comEvInput = 1
    End Enum
    ''' <summary>
    ''' Bit flags that can be combined; comMonitorAll enables raw, GNet and GNetPlus monitoring
    ''' together.
    ''' </summary>
    Public Enum CommMonitorTypeConstants
        comMonitorNone = 0
        comMonitorRAW = &H1
        comMonitorGNetPlus = &H2
        comMonitorGNet = &H4
        comMonitorAll = comMonitorRAW Or comMonitorGNet Or comMonitorGNetPlus
    End Enum
    ''' <summary>
    ''' Each mask is the bitwise complement of its flag, so ANDing the mode with it clears that flag
    ''' alone.
    ''' </summary>
    Private Enum GNetCMDModeConstants
        GNetCMD_None = 0
        GNetCMD_GNetPlus = 1
        GNetCMD_GNetPlus_Mask = Not GNetCMD_GNetPlus
        GNetCMD_GNet = 2
        GNetCMD_GNet_Mask = Not GNetCMD_GNet
    End Enum
    Public Enum GNetDataTypeConstants
        gnetByte = 0
        gnetByteArray = 1
        gnetString = 2
    End Enum
    ''' <summary>
    ''' Values below &amp;H100 come from the data of device NAK replies; the &amp;H200 range is set
    ''' by this class for port, timeout, checksum, size, busy and cancel conditions.
    ''' </summary>
    Public Enum GNetErrorConstants
        IDS_MF_ERR_OK = 0
        IDS_MF_ERR_CRCNZ = 1
        IDS_MF_ERR_CRC = 2
        IDS_MF_ERR_EMPTY = 3
        IDS_MF_ERR_AUTH = 4
        IDS_MF_ERR_PTY = 5
        IDS_MF_ERR_CODE = 6
        IDS_MF_ERR_UNKNOWN = 7
        IDS_MF_ERR_SERNR = 8
        IDS_MF_ERR_KEY = 9
        IDS_MF_ERR_NOAUTH = 10
        IDS_MF_ERR_BITCOUNT = 11
        IDS_MF_ERR_BYTECOUNT = 12
        IDS_MF_ERR_IDLE = 13
        IDS_MF_ERR_TRANSFER = 14
        IDS_MF_ERR_WRITE = 15
        IDS_MF_ERR_INCR = 16
        IDS_MF_ERR_DECR = 17
        IDS_MF_ERR_READ = 18
        IDS_MF_ERR_ORVERFLOW = 19
        IDS_MF_ERR_POLLING = 20
        IDS_MF_ERR_FRAMING = 21
        IDS_MF_ERR_ACCESS = 22
        IDS_MF_ERR_UNKNOWNCMD = 23
        IDS_MF_ERR_COLLISION = 24
        IDS_MF_ERR_INIT = 25
        IDS_MF_ERR_INTERFACE = 26
        IDS_MF_ERR_TIMEOUT = 27
        IDS_MF_ERR_NOBIT = 28
        IDS_MF_ERR_MFUNKNOWN = 29
        IDS_MF_ERR_QUIT = 30
        IDS_MF_ERR_NOTAG = 31
        IDS_MF_ERR_CHKFAILED = 32
        IDS_MF_ERR_COMP = 33
        IDS_MF_ERR_RXBUFOVER = 34
        IDS_MF_ERR_SENDNR = 35
        IDS_MF_ERR_TXBUFOVER = 36
        IDS_MF_ERR_BAUDRATE = 37
        IDS_MF_ERR_BAUD_REQ = 38
        IDS_MF_ERR_PARAM = 39
        IDS_MF_ERR_BREAK = 40
        IDS_MF_ERR_NY_IMP = 41
        IDS_MF_ERR_NORC500 = 42
        IDS_MF_ERR_RC500NOTAUTH = 43
        IDS_MF_ERR_DESMODE = 44
        IDS_MF_ERR_HOSTAUTH = 45
        IDS_MF_ERR_LOADMODE = 46
        IDS_MF_ERR_DESKEY = 47
        IDS_MF_ERR_KEYLOAD = 48
        IDS_MF_ERR_FIFOBUF = 49
        IDS_MF_ERR_ADDRESS = 50
        IDS_MF_ERR_DES_KEYLOAD = 51
        IDS_MF_ERR_SEL_CNT = 52
        IDS_MF_ERR_TESTMODE = 53
        IDS_MF_ERR_TEST = 54
        IDS_MF_ERR_TIMEOUTCOUNT = 55
        IDS_MF_ERR_CMDABORT = 56
        IDS_MF_ERR_INVALID_BASE = 57
        IDS_MF_ERR_RC500_RESET = 58
        IDS_MF_ERR_WRONG_VALUE = 59
        IDS_MF_ERR_VALUE = 60
        IDS_MF_ERR_SAK = 61
        IDS_MF_ERR_DENY = &HE0
        IDS_MF_ERR_ILLEGAL = &HE4
        IDS_MF_ERR_OVERRUN = &HE6
        IDS_MF_ERR_CRC_ERROR = &HE7
        IDS_MF_ERR_OUTOFMEM = &HED
        IDS_MF_ERR_OUTOFRANGE = &HEE
        IDS_MF_ERR_UNKNOWN_ERROR = &HEF
        IDS_GNET_ERR_UNKNOWN = &H200
        IDS_GNET_ERR_PORTCLOSE = &H201
        IDS_GNET_ERR_TIMEOUT = &H202
        IDS_GNET_ERR_LOSTBYTE = &H203
        IDS_GNET_ERR_OUTOFSIZE = &H204
        IDS_GNET_ERR_GNETCHKERR = &H205
        IDS_GNET_ERR_WAITCMDDONE = &H206
        IDS_GNET_ERR_USERCANCEL = &H207
    End Enum
    ''' <summary>
    ''' Bit flags: GNetEvent_Both is the GNetPlus and GNet flags combined.
    ''' </summary>
    Public Enum GNetEventConstants
        GNetEvent_None = 0
        GNetEvent_GNetPlus = 1
        GNetEvent_GNet = 2
        GNetEvent_Both = 3
    End Enum
    Public Delegate Sub OnGNetErrorHandler(ByVal sender As Object, ByVal bBuffer() As Byte)
    Public Delegate Sub OnGNetEventHandler(ByVal sender As Object, ByVal szEvent As String)
    Public Delegate Sub OnGNetPlusEventHandler(ByVal sender As Object, ByVal iAddress As Integer, ByVal bBuffer() As Byte)
    Public Delegate Sub OnMonitorEventHandler(ByVal sender As Object, ByVal iType As CommMonitorTypeConstants, ByVal iEvent As CommMonitorEventConstants, ByVal bBuffer() As Byte)
    Public Delegate Sub OnPortOpenHandler(ByVal sender As Object, ByVal bIsPortOpened As Boolean)
    ''' <summary>
    ''' Signature of OnPostEvent, used for the BeginInvoke callback.
    ''' </summary>
    Private Delegate Sub OnPostEventHandler()
    ''' <summary>
    ''' Parser states for doDataReceive: idle, inside a GNetPlus packet, inside a GNet text frame.
    ''' </summary>
    Private Enum OnReceivedConstants
        OnReceived_None = 0
        OnReceived_SOH = 1
        OnReceived_STX = 2
    End Enum
    Public Delegate Sub OnReplyWithoutQueryHandler(ByVal sender As Object, ByVal e As OnReplyWithoutQueryArgs)
End Class
