Option Strict On
''' <summary>
''' Serial transport over System.IO.Ports.SerialPort. Its ports are the ones the system lists.
''' Arriving data raises OnComm with comEvReceive, which wakes GNetPlus's receive thread.
''' </summary>
<DebuggerNonUserCode()> _
Public Class MSComm
    Inherits MSCommBase

    Private WithEvents m_oSerialPort As System.IO.Ports.SerialPort
    Private m_iBaudRate As Integer = 19200

    ''' <summary>
    ''' Only the baud rate, the first field ("19200,N,8,1" or "19200"), is used: the link is always
    ''' 8N1. "AUTO", as the NR800 connects, means 115200, the rate a UM800L holds until its baud
    ''' byte is written. An open port takes a new rate at once.
    ''' </summary>
    Public Overrides Property Settings As String
        Get
            Return m_iBaudRate & ",N,8,1"
        End Get
        Set(ByVal value As String)
            Dim szBaudRate As String = value.Split(","c)(0)
            If String.Compare(szBaudRate, "AUTO", True) = 0 Then
                m_iBaudRate = 115200
            Else
                m_iBaudRate = CInt(szBaudRate)
            End If
            If PortOpen Then
                m_oSerialPort.BaudRate = m_iBaudRate
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting always closes first; setting True then opens CommPort with the settings, DTR, RTS
    ''' and handshaking kept. A port that cannot be opened stays closed, without an exception.
    ''' </summary>
    Public Overrides Property PortOpen As Boolean
        Get
            Return m_oSerialPort IsNot Nothing AndAlso m_oSerialPort.IsOpen
        End Get
        Set(ByVal value As Boolean)
            If m_oSerialPort IsNot Nothing Then
                m_oSerialPort.Dispose()
                m_oSerialPort = Nothing
            End If
            If value Then
                Try
                    m_oSerialPort = New System.IO.Ports.SerialPort(CommPort, m_iBaudRate)
                    With m_oSerialPort
                        .DtrEnable = DTREnable
                        .RtsEnable = RTSEnable
                        .Handshake = CType(HandShaking, System.IO.Ports.Handshake)
                        .Open()
                    End With
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property
    Public Overrides Property InBufferCount As Integer
        Get
            If PortOpen Then
                Return m_oSerialPort.BytesToRead
            End If
            Return 0
        End Get
        Set(ByVal value As Integer)
            If PortOpen Then
                m_oSerialPort.DiscardInBuffer()
            End If
        End Set
    End Property
    Public Overrides Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Return m_oSerialPort.Read(bBuffer, iOffset, iLength)
    End Function
    Public Overrides Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        m_oSerialPort.Write(bBuffer, iOffset, iLength)
        Return iLength
    End Function
    Private Sub m_oSerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles m_oSerialPort.DataReceived
        RaiseOnComm(IMSComm.CommEventConstants.comEvReceive)
    End Sub

#Region "Ports"
    Public Overrides Function IsMyCommPort(ByVal szPortName As String) As Boolean
        Return System.IO.Ports.SerialPort.GetPortNames().Any(Function(szName) String.Compare(szName, szPortName, True) = 0)
    End Function
    Public Overrides Function NumberOfCommPorts() As Integer
        Return System.IO.Ports.SerialPort.GetPortNames().Length
    End Function
    Public Overrides Function EnumCommPort(ByVal Index As Integer) As String
        Return System.IO.Ports.SerialPort.GetPortNames().ElementAtOrDefault(Index)
    End Function
#End Region
End Class
