''' <summary>
''' Holds only the UHF860 register addresses that SetEEPROM checks for a link change. They are
''' the same as RegisterIDConstants.BAUDRATE and DEVICEADDRESS.
''' </summary>
<DebuggerNonUserCode()> _
Public Class UHF860DeviceSettings

    Public Enum UHF860SettingsConstants As Integer
        BAUDRATE = &H10
        DEVICE_ADDRESS = &H11
    End Enum

End Class
