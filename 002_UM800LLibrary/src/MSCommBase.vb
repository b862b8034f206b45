Option Strict On
''' <summary>
''' The part of IMSComm that MSComm, TCPClientComm and GHIDComm share: the settings GNetPlus
''' hands over before each open are kept here, and Input, Output and EnumCommPortEx are built on
''' each transport's own Read, Write and port list. CDHolding, CTSHolding and DSRHolding stay
''' False.
''' </summary>
<DebuggerNonUserCode()> _
Public MustInherit Class MSCommBase
    Implements IMSComm

#Region "Events"
    Public Event OnComm As IMSComm.OnCommEventHandler Implements IMSComm.OnComm
    Public Event OnPort As IMSComm.OnPortEventHandler Implements IMSComm.OnPort
    Private m_iCommEvent As IMSComm.CommEventConstants
    Protected Sub RaiseOnComm(ByVal iCommEvent As IMSComm.CommEventConstants)
        m_iCommEvent = iCommEvent
        RaiseEvent OnComm(Me)
    End Sub
    Protected Sub RaiseOnPort(ByVal iAction As IMSComm.CommPortEventConstants, ByVal szCommPort As String)
        RaiseEvent OnPort(Me, iAction, szCommPort)
    End Sub
    Public ReadOnly Property CommEvent() As IMSComm.CommEventConstants Implements IMSComm.CommEvent
        Get
            Return m_iCommEvent
        End Get
    End Property
#End Region

#Region "Kept settings"
    Public Property Break As Boolean Implements IMSComm.Break
    Public ReadOnly Property CDHolding As Boolean Implements IMSComm.CDHolding
    Public Property CommPort As String Implements IMSComm.CommPort
    Public ReadOnly Property CTSHolding As Boolean Implements IMSComm.CTSHolding
    Public ReadOnly Property DSRHolding As Boolean Implements IMSComm.DSRHolding
    Public Property DTREnable As Boolean Implements IMSComm.DTREnable
    Public Property EOFEnable As Boolean Implements IMSComm.EOFEnable
    Public Property HandShaking As IMSComm.HandshakeConstants Implements IMSComm.HandShaking
    Public Property InBufferSize As Integer Implements IMSComm.InBufferSize
    Public Property InputLen As Integer Implements IMSComm.InputLen
    Public Property InputMode As IMSComm.InputModeConstants Implements IMSComm.InputMode
    Public Property NullDiscard As Boolean Implements IMSComm.NullDiscard
    Public Property OutBufferSize As Integer Implements IMSComm.OutBufferSize
    Public Property ParityReplace As String Implements IMSComm.ParityReplace
    Public Property RThreshold As Integer Implements IMSComm.RThreshold
    Public Property RTSEnable As Boolean Implements IMSComm.RTSEnable
    Public Overridable Property Settings As String Implements IMSComm.Settings
    Public Property SThreshold As Integer Implements IMSComm.SThreshold
#End Region

#Region "Transport"
    Public MustOverride Property PortOpen As Boolean Implements IMSComm.PortOpen
    ''' <summary>
    ''' The number of received bytes waiting to be read. Setting it (to 0) drops them.
    ''' </summary>
    Public MustOverride Property InBufferCount As Integer Implements IMSComm.InBufferCount
    Public MustOverride Function Read(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Read
    Public MustOverride Function Write(ByVal bBuffer As Byte(), ByVal iOffset As Integer, ByVal iLength As Integer) As Integer Implements IMSComm.Write
    Public MustOverride Function IsMyCommPort(ByVal szPortName As String) As Boolean Implements IMSComm.IsMyCommPort
    Public MustOverride Function NumberOfCommPorts() As Integer Implements IMSComm.NumberOfCommPorts
    ''' <summary>
    ''' Nothing for an index out of range.
    ''' </summary>
    Public MustOverride Function EnumCommPort(ByVal Index As Integer) As String Implements IMSComm.EnumCommPort

    ''' <summary>
    ''' Writes go out at once, so nothing waits to be sent.
    ''' </summary>
    Public Property OutBufferCount As Integer Implements IMSComm.OutBufferCount
        Get
            Return 0
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property
    ''' <summary>
    ''' What has arrived, as a Byte() (Nothing when empty). GNetPlus reads through Read instead,
    ''' so InputLen and InputMode are not applied here.
    ''' </summary>
    Public ReadOnly Property Input As Object Implements IMSComm.Input
        Get
            Dim bData() As Byte = Nothing
            Dim iCount As Integer = InBufferCount
            If iCount > 0 Then
                ReDim bData(iCount - 1)
                ReDim Preserve bData(Read(bData, 0, iCount) - 1)
            End If
            Return bData
        End Get
    End Property
    ''' <summary>
    ''' GNetPlus hands over Byte() only.
    ''' </summary>
    Public WriteOnly Property Output As Object Implements IMSComm.Output
        Set(ByVal value As Object)
            Dim bData() As Byte = CType(value, Byte())
            Write(bData, 0, bData.Length)
        End Set
    End Property
    Public Function EnumCommPortEx(ByVal Index As Integer) As String Implements IMSComm.EnumCommPortEx
        Return EnumCommPortEx(EnumCommPort(Index))
    End Function
    ''' <summary>
    ''' The port class of a port this transport handles is its type name, e.g. "TCPClientComm";
    ''' Nothing for any other name.
    ''' </summary>
    Public Function EnumCommPortEx(ByVal Index As String) As String Implements IMSComm.EnumCommPortEx
        If IsMyCommPort(Index) Then
            Return Me.GetType.Name
        End If
        Return Nothing
    End Function
#End Region
End Class
