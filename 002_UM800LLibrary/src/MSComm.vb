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
    Private m_iParity As System.IO.Ports.Parity = System.IO.Ports.Parity.None
    Private m_iDataBits As Integer = 8
    Private m_iStopBits As System.IO.Ports.StopBits = System.IO.Ports.StopBits.One
    Private Const PARITY_LETTERS As String = "NOEMS"

    ''' <summary>
    ''' "baud,parity,data bits,stop bits" as in "19200,N,8,1"; a lone baud rate keeps the other
    ''' fields. "AUTO", as the NR800 connects, means 115200: the rate of baud code &amp;HFF, which a
    ''' UM800L holds until its baud byte is written (UM800L.5.vb SetUM800LBaudrate). Reading gives
    ''' the settings in force, e.g. "115200,N,8,1". An open port takes new settings at once.
    ''' </summary>
    Public Overrides Property Settings As String
        Get
            Return String.Format("{0},{1},{2},{3}", m_iBaudRate, PARITY_LETTERS.Chars(m_iParity), m_iDataBits, CInt(m_iStopBits))
        End Get
        Set(ByVal value As String)
            Dim szFields() As String = value.Split(","c)
            If String.Compare(szFields(0), "AUTO", True) = 0 Then
                m_iBaudRate = 115200
            Else
                m_iBaudRate = CInt(szFields(0))
            End If
            If szFields.Length >= 4 Then
                m_iParity = CType(PARITY_LETTERS.IndexOf(Char.ToUpper(szFields(1).Chars(0))), System.IO.Ports.Parity)
                m_iDataBits = CInt(szFields(2))
                m_iStopBits = CType(CInt(szFields(3)), System.IO.Ports.StopBits)
            End If
            If PortOpen Then
                With m_oSerialPort
                    .BaudRate = m_iBaudRate
                    .Parity = m_iParity
                    .DataBits = m_iDataBits
                    .StopBits = m_iStopBits
                End With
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
                    m_oSerialPort = New System.IO.Ports.SerialPort(CommPort, m_iBaudRate, m_iParity, m_iDataBits, m_iStopBits)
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
