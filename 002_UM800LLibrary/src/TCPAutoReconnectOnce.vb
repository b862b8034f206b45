Option Strict On
''' <summary>
''' If the value is True, TCPClientComm will auto reconnecting once time if connecting lost
''' </summary>
''' <remarks></remarks>
<DebuggerNonUserCode(), _
 DebuggerDisplay("IsAutoReconnectOnce: {IsAutoReconnectOnce}")> _
Public Class TCPAutoReconnectOnce : Inherits MSCommPropertyBase(Of TCPClientComm)
    Public Sub New(ByVal bIsAutoReconnectOnce As Boolean)
        Me.IsAutoReconnectOnce = bIsAutoReconnectOnce
    End Sub
    ''' <summary>
    ''' The default constructor turns reconnect-once on.
    ''' </summary>
    Public Sub New()
        Me.New(True)
    End Sub
    Public ReadOnly IsAutoReconnectOnce As Boolean
    ''' <summary>
    ''' The flag is read-only, so each instance applies one fixed value to the connection.
    ''' </summary>
    Protected Friend Overrides Sub OnUpdateProperty(ByVal oMSComm As TCPClientComm)
        oMSComm.IsAutoReconnectOnce = Me.IsAutoReconnectOnce
    End Sub
End Class
