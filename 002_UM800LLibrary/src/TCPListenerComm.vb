Option Strict On
''' <summary>
''' Stand-in: no code creates one; UM800L only tests for this type, to skip its device check on
''' port open. It inherits TCPClientComm so that it is a working IMSComm; waiting for a device to
''' connect in is not written.
''' </summary>
<DebuggerNonUserCode()> _
Public Class TCPListenerComm
    Inherits TCPClientComm
End Class
