Option Strict On
''' <summary>
''' stand-in: the USB HID transport. This build has no USB HID access and no Windows DLLs, so
''' it lists no ports, claims no port name and cannot open.
''' </summary>
<DebuggerNonUserCode()> _
Public Class GHIDComm
    Inherits MSCommBase

    ''' <summary>
    ''' szPortPrefix names the HID ports; the stand-in has none to name.
    ''' </summary>
    Public Sub New(ByVal szPortPrefix As String)
    End Sub
    Public Sub New()
    End Sub

    Public Overrides Property PortOpen As Boolean
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property
    Public Overrides Property InBufferCount As Integer
        Get
            Return 0
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property
    Public Overrides Function Read(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Return 0
    End Function
    Public Overrides Function Write(ByVal bBuffer() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Return 0
    End Function
    Public Overrides Function IsMyCommPort(ByVal szPortName As String) As Boolean
        Return False
    End Function
    Public Overrides Function NumberOfCommPorts() As Integer
        Return 0
    End Function
    Public Overrides Function EnumCommPort(ByVal Index As Integer) As String
        Return Nothing
    End Function
End Class
