' Defines the contract for a serial-port object: properties for line signals, buffer sizes and
' counts, port settings and the open state, plus byte-range Read and Write alongside the
' Object-typed Input and Output. It also covers port enumeration and two events, OnComm for port
' conditions reported through CommEvent and OnPort for ports added or removed.
Option Explicit On
Option Strict On
Option Infer Off

Public Interface IMSComm

#Region "Properties"

    Property Break() As Boolean

    ReadOnly Property CDHolding() As Boolean

    Property CommPort() As String

    ReadOnly Property CTSHolding() As Boolean

    ReadOnly Property DSRHolding() As Boolean

    Property DTREnable() As Boolean

    Property EOFEnable() As Boolean

    Property HandShaking() As HandshakeConstants

    Property InBufferCount() As Integer

    Property InBufferSize() As Integer

    ''' <summary>
    ''' Takes a buffer, offset and length, so callers can move raw bytes without going through the
    ''' Object-typed Input property.
    ''' </summary>
    Function Read(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer

    ReadOnly Property Input() As Object

    Property InputLen() As Integer

    Property InputMode() As InputModeConstants

    Property NullDiscard() As Boolean

    Property OutBufferCount() As Integer

    Property OutBufferSize() As Integer

    Function Write(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer

    ''' <summary>
    ''' Typed as Object, so the implementing class decides which value types it accepts for sending.
    ''' </summary>
    WriteOnly Property Output() As Object

    Property ParityReplace() As String

    Property PortOpen() As Boolean

    Property RThreshold() As Integer

    Property RTSEnable() As Boolean

    Property Settings() As String

    Property SThreshold() As Integer

    ReadOnly Property CommEvent() As CommEventConstants

#End Region

#Region "Methods"

    Function IsMyCommPort(ByVal szPortName As String) As Boolean

    Function NumberOfCommPorts() As Integer

    Function EnumCommPort(ByVal Index As Integer) As String

    ''' <summary>
    ''' Overloaded by Integer index and by String, so a port can be looked up either by position or
    ''' by name.
    ''' </summary>
    Function EnumCommPortEx(ByVal Index As Integer) As String

    Function EnumCommPortEx(ByVal Index As String) As String

#End Region

#Region "Events"

    ''' <summary>
    ''' 串口异常事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Event OnComm(ByVal sender As Object)

    ''' <summary>
    ''' 串口添加/移除事件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="iAction"></param>
    ''' <param name="CommPort"></param>
    ''' <remarks></remarks>
    Event OnPort(ByVal sender As Object, ByVal iAction As CommPortEventConstants, ByVal CommPort As String)

#End Region

#Region "Constants"

    Enum InputModeConstants
        comInputModeText = 0
        comInputModeBinary = 1
    End Enum

    ''' <summary>
    ''' Two groups share this enum: the comEvent* members start at 1001 and the comEv* members run 1
    ''' to 7, with comEvPower at 256. A caller can tell the groups apart by range.
    ''' </summary>
    Enum CommEventConstants
        comEventBreak = 1001
        comEventFrame = 1004
        comEventOverrun = 1006
        comEventRxOver = 1008
        comEventRxParity = 1009
        comEventTxFull = 1010
        comEvSend = 1
        comEvReceive = 2
        comEvCTS = 3
        comEvDSR = 4
        comEvCD = 5
        comEvRing = 6
        comEvEOF = 7
        comEvPower = 256
    End Enum

    ''' <summary>
    ''' comBoth is 3, the same as comXonXoff Or comRtsCts (1 Or 2).
    ''' </summary>
    Enum HandshakeConstants
        comNone = 0
        comXonXoff = 1
        comRtsCts = 2
        comBoth = 3
    End Enum

    Enum CommPortEventConstants
        comEvRemove = 0
        comEvPlugin = 1
        comEvRemoveClosed = 2
        ''' <summary>
        ''' The same three values under the names the NR800 program uses.
        ''' </summary>
        pwfAdded = comEvPlugin
        ''' <summary>
        ''' These aliases share values with the members above, so in a Select Case that lists both
        ''' names of one value, only the first matching Case runs.
        ''' </summary>
        pwfRemoved_ImmediateClose = comEvRemove
        pwfRemoved_DelayedClose = comEvRemoveClosed
    End Enum

#End Region


End Interface
