''' <summary>
''' The firmware and hardware texts the reader reports (UM800L.GetDeviceInfo).
''' </summary>
<DebuggerNonUserCode(), _
 DebuggerDisplay("ROM: {ROMFullVersion}, Hardware: {HardwardVersion}")> _
Public Class DeviceInfo

    ''' <summary>
    ''' The firmware text as reported, e.g. "ROM-T0800 V1.00".
    ''' </summary>
    Public ReadOnly ROMFullVersion As String
    Public ReadOnly HardwardVersion As String
    ''' <summary>
    ''' The firmware text up to its first space ("ROM-T0800"), or all of it when it has none. It
    ''' keys the AES device check on port open.
    ''' </summary>
    Public ReadOnly ROMNumber As String

    Public Sub New(ByVal szFirmware As String, ByVal szHardware As String)
        Me.ROMFullVersion = szFirmware
        Me.HardwardVersion = szHardware
        Dim iSpace As Integer = szFirmware.IndexOf(" "c)
        If iSpace < 0 Then iSpace = szFirmware.Length
        Me.ROMNumber = szFirmware.Substring(0, iSpace)
    End Sub

End Class
