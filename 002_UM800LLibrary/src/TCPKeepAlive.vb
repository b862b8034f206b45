Option Strict On
''' <summary>
''' tcp keep alive setting object
''' </summary>
''' <remarks></remarks>
<DebuggerNonUserCode(), _
 DebuggerDisplay("KeepAlive: {OnOff}, Idle Time: {Time}, Interval: {Interval}")> _
 Public Class TCPKeepAlive : Inherits MSCommPropertyBase(Of TCPClientComm)

    ''' <summary>
    ''' Both are in milliseconds: the first probe goes after 3000 ms idle, then one every 500 ms
    ''' while unanswered.
    ''' </summary>
    Public Const DEFAULT_KEEP_ALIVE_TIME As Integer = 3000
    Public Const DEFAULT_KEEP_ALIVE_INTERVAL As Integer = 500

    ''' <summary>
    ''' Keep-Alive Enable/Disable state is boolean value? So change to OnOff
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly OnOff As Boolean

    ''' <summary>
    ''' If keep-alive enable, time is the idle time (on inactivity) value to 
    ''' send the first keep-alive packet of the connection.
    ''' </summary>
    ''' <remarks>unit: millisecond</remarks>
    Public ReadOnly Time As Integer

    ''' <summary>
    ''' If keep-alive enable, Interval is the time interval for send next keep-alive 
    ''' packets once the first keep-alive packet has been sent and the peer failed to 
    ''' respond to the keep-alive packet.
    ''' </summary>
    ''' <remarks>unit: millisecond</remarks>
    Public ReadOnly Interval As Integer

    ''' <summary>
    ''' The constructor needs all values: OnOff, KeepAliveTime, Interval
    ''' </summary>
    ''' <param name="bIsOnOff"></param>
    ''' <param name="iKeepAliveTime"></param>
    ''' <param name="iKeepAliveInterval"></param>
    ''' <remarks></remarks>
    Private Sub New(ByVal bIsOnOff As Boolean, ByVal iKeepAliveTime As Integer, ByVal iKeepAliveInterval As Integer)
        Me.OnOff = bIsOnOff
        Me.Time = iKeepAliveTime
        Me.Interval = iKeepAliveInterval
    End Sub

    ''' <summary>
    ''' Supplying times always enables keep-alive; use New(False) to disable it.
    ''' </summary>
    Public Sub New(ByVal iKeepAliveTime As Integer, ByVal iKeepAliveInterval As Integer)
        Me.New(True, iKeepAliveTime, iKeepAliveInterval)
    End Sub
    Public Sub New(ByVal bIsOnOff As Boolean)
        Me.New(bIsOnOff, DEFAULT_KEEP_ALIVE_TIME, DEFAULT_KEEP_ALIVE_INTERVAL)
    End Sub
    Public Sub New()
        Me.New(True, DEFAULT_KEEP_ALIVE_TIME, DEFAULT_KEEP_ALIVE_INTERVAL)
    End Sub

    Public Function GetBytes() As Byte()

        ' Twelve bytes holding three 4-byte integers in BitConverter order: on/off at 0, time
        ' at 4, interval at 8.
        Dim bBytes(11) As Byte

        ' CInt(True) is -1 in Visual Basic; masking with 1 writes 1 for on and 0 for off.
        BitConverter.GetBytes(CInt(Me.OnOff) And 1).CopyTo(bBytes, 0)
        BitConverter.GetBytes(Me.Time).CopyTo(bBytes, 4)
        BitConverter.GetBytes(Me.Interval).CopyTo(bBytes, 8)

        Return bBytes

    End Function

    Protected Friend Overrides Sub OnUpdateProperty(ByVal oMSComm As TCPClientComm)
        ' The connection keeps this instance itself. Its fields are read-only, so it cannot
        ' change after being handed over.
        oMSComm.KeepAlive = Me
    End Sub

End Class
