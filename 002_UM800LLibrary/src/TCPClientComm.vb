Option Strict On
''' <summary>
''' TCP client transport. A port name is "host:port"; the ports it lists are the entries of the
''' environment variable UM800L_TCP_PORTS ("host:port" entries separated by ";"), none when it is
''' not set. Received bytes wait in the socket until GNetPlus polls InBufferCount and reads them.
''' Settings is kept but means nothing here.
''' </summary>
<DebuggerNonUserCode()> _
Public Class TCPClientComm
    Inherits MSCommBase

    Private Const PORTS_ENVIRONMENT_VARIABLE As String = "UM800L_TCP_PORTS"
    Private m_oClient As System.Net.Sockets.TcpClient

#Region "Properties set by TCPKeepAlive and TCPAutoReconnectOnce"
    ''' <summary>
    ''' When the server closes the connection, connect again once before reporting the port
    ''' removed.
    ''' </summary>
    Public Property IsAutoReconnectOnce As Boolean
    ''' <summary>
    ''' Kept only, not applied to the socket: no code here creates a TCPKeepAlive.
    ''' </summary>
    Public Property KeepAlive As TCPKeepAlive
#End Region

#Region "Transport"
    ''' <summary>
    ''' Setting always closes first; setting True then connects to CommPort. A connection that
    ''' fails leaves the port closed, without an exception.
    ''' </summary>
    Public Overrides Property PortOpen As Boolean
        Get
            Return m_oClient IsNot Nothing
        End Get
        Set(ByVal value As Boolean)
            If m_oClient IsNot Nothing Then
                m_oClient.Close()
                m_oClient = Nothing
            End If
            If value Then
                Dim iIndex As Integer = CommPort.LastIndexOf(":"c)
                Try
                    m_oClient = New System.Net.Sockets.TcpClient(CommPort.Substring(0, iIndex), CInt(CommPort.Substring(iIndex + 1)))
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property
    ''' <summary>
    ''' A socket that is readable with nothing to read has been closed by the server: the port
    ''' then closes (reconnecting once if IsAutoReconnectOnce) and, if it stays closed, OnPort
    ''' reports it with comEvRemoveClosed.
    ''' </summary>
    Public Overrides Property InBufferCount As Integer
        Get
            SyncLock Me
                If m_oClient Is Nothing Then
                    Return 0
                End If
                With m_oClient.Client
                    Dim iCount As Integer = .Available
                    If iCount = 0 AndAlso .Poll(0, System.Net.Sockets.SelectMode.SelectRead) AndAlso .Available = 0 Then
                        PortOpen = IsAutoReconnectOnce
                        If Not PortOpen Then
                            RaiseOnPort(IMSComm.CommPortEventConstants.comEvRemoveClosed, CommPort)
                        End If
                    End If
                    Return iCount
                End With
            End SyncLock
        End Get
        Set(ByVal value As Integer)
            Dim iCount As Integer = InBufferCount
            If iCount > 0 Then
                Read(New Byte(iCount - 1) {}, 0, iCount)
            End If
        End Set
    End Property
    Public Overrides Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Return m_oClient.Client.Receive(bBuffer, iOffset, iLength, System.Net.Sockets.SocketFlags.None)
    End Function
    Public Overrides Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Return m_oClient.Client.Send(bBuffer, iOffset, iLength, System.Net.Sockets.SocketFlags.None)
    End Function
#End Region

#Region "Ports"
    Public Overrides Function IsMyCommPort(ByVal szPortName As String) As Boolean
        Return szPortName IsNot Nothing AndAlso System.Text.RegularExpressions.Regex.IsMatch(szPortName, "^.+:\d+$")
    End Function
    Private Shared Function GetPortNames() As String()
        Return (Environment.GetEnvironmentVariable(PORTS_ENVIRONMENT_VARIABLE) & "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
    End Function
    Public Overrides Function NumberOfCommPorts() As Integer
        Return GetPortNames().Length
    End Function
    Public Overrides Function EnumCommPort(ByVal Index As Integer) As String
        Return GetPortNames().ElementAtOrDefault(Index)
    End Function
#End Region
End Class
