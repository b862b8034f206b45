Option Strict On
''' <summary>
''' USB HID transport over HidSharp. Its ports are the HID devices present, in device path order,
''' named from the prefix: its first word numbered from 1, then the rest of it with "Name" replaced
''' by the product name ("HID (Name)" gives "HID1 (NR800)", the default "HID" gives "HID1"). So a
''' name survives GNetPlus's port-name filter ("HID1"), and this transport claims any name that
''' begins with the first word and a number; the number picks the device.
''' Report packing, both ways: report ID 0, the payload length, then the payload, zero-filled to
''' the report length; a longer write goes out in as many reports as it needs.
''' With no HID device or no HID access it lists no ports and stays closed, without an exception.
''' </summary>
<DebuggerNonUserCode()> _
Public Class GHIDComm
    Inherits MSCommBase

    Private ReadOnly m_szPrefixWord As String
    Private ReadOnly m_szPrefixRest As String
    Private m_oStream As HidSharp.HidStream
    Private ReadOnly m_oRxBuffer As New ByteBuffer

    Public Sub New(ByVal szPortPrefix As String)
        Dim iIndex As Integer = (szPortPrefix & " ").IndexOf(" "c)
        m_szPrefixWord = szPortPrefix.Substring(0, iIndex)
        m_szPrefixRest = szPortPrefix.Substring(iIndex)
    End Sub
    Public Sub New()
        Me.New("HID")
    End Sub

#Region "Transport"
    ''' <summary>
    ''' Setting always closes first; setting True then opens the device CommPort numbers. A device
    ''' that is missing or cannot be opened leaves the port closed, without an exception.
    ''' </summary>
    Public Overrides Property PortOpen As Boolean
        Get
            Return m_oStream IsNot Nothing
        End Get
        Set(ByVal value As Boolean)
            If m_oStream IsNot Nothing Then
                m_oStream.Dispose()
                m_oStream = Nothing
            End If
            If value AndAlso IsMyCommPort(CommPort) Then
                Try
                    Dim oDevice As HidSharp.HidDevice = GetDevices().ElementAtOrDefault(CInt(System.Text.RegularExpressions.Regex.Match(CommPort.Substring(m_szPrefixWord.Length), "^\d+").Value) - 1)
                    If oDevice IsNot Nothing AndAlso oDevice.TryOpen(m_oStream) Then
                        m_oStream.ReadTimeout = System.Threading.Timeout.Infinite
                        Dim oThread As New System.Threading.Thread(AddressOf ReceiveProc)
                        oThread.IsBackground = True
                        oThread.Start(m_oStream)
                    End If
                Catch ex As Exception
                    m_oStream = Nothing
                End Try
            End If
        End Set
    End Property
    ''' <summary>
    ''' Moves the payload of each input report into the receive buffer until the stream closes.
    ''' </summary>
    Private Sub ReceiveProc(ByVal oStream As Object)
        Try
            With CType(oStream, HidSharp.HidStream)
                Dim bReport(.Device.GetMaxInputReportLength - 1) As Byte
                Do
                    Dim iCount As Integer = .Read(bReport, 0, bReport.Length)
                    If iCount > 2 Then
                        SyncLock m_oRxBuffer
                            m_oRxBuffer.Append(bReport, 2, Math.Min(bReport(1), iCount - 2))
                        End SyncLock
                        RaiseOnComm(IMSComm.CommEventConstants.comEvReceive)
                    End If
                Loop
            End With
        Catch ex As Exception
        End Try
    End Sub
    Public Overrides Property InBufferCount As Integer
        Get
            SyncLock m_oRxBuffer
                Return m_oRxBuffer.Size
            End SyncLock
        End Get
        Set(ByVal value As Integer)
            SyncLock m_oRxBuffer
                m_oRxBuffer.Clear()
            End SyncLock
        End Set
    End Property
    Public Overrides Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        SyncLock m_oRxBuffer
            Return m_oRxBuffer.Take(bBuffer, iOffset, iLength)
        End SyncLock
    End Function
    Public Overrides Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Dim bReport(m_oStream.Device.GetMaxOutputReportLength - 1) As Byte
        Dim iDone As Integer = 0
        While iDone < iLength
            Dim iCount As Integer = Math.Min(iLength - iDone, bReport.Length - 2)
            Array.Clear(bReport, 0, bReport.Length)
            bReport(1) = CByte(iCount)
            Array.Copy(bBuffer, iOffset + iDone, bReport, 2, iCount)
            m_oStream.Write(bReport)
            iDone += iCount
        End While
        Return iLength
    End Function
#End Region

#Region "Ports"
    Private Shared Function GetDevices() As HidSharp.HidDevice()
        Try
            Return HidSharp.DeviceList.Local.GetHidDevices().OrderBy(Function(oDevice) oDevice.DevicePath).ToArray
        Catch ex As Exception
            Return New HidSharp.HidDevice() {}
        End Try
    End Function
    Public Overrides Function IsMyCommPort(ByVal szPortName As String) As Boolean
        Return szPortName IsNot Nothing AndAlso System.Text.RegularExpressions.Regex.IsMatch(szPortName, "^" & System.Text.RegularExpressions.Regex.Escape(m_szPrefixWord) & "\d", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function
    Public Overrides Function NumberOfCommPorts() As Integer
        Return GetDevices().Length
    End Function
    Public Overrides Function EnumCommPort(ByVal Index As Integer) As String
        Dim oDevice As HidSharp.HidDevice = GetDevices().ElementAtOrDefault(Index)
        If oDevice Is Nothing Then
            Return Nothing
        End If
        Dim szName As String = oDevice.DevicePath
        Try
            szName = oDevice.GetProductName()
        Catch ex As Exception
        End Try
        Return m_szPrefixWord & (Index + 1) & m_szPrefixRest.Replace("Name", szName)
    End Function
#End Region
End Class
