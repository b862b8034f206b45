Option Strict On
''' <summary>
''' Command codes the UM800L partials send through GNetPlus. Where the code itself does not
''' imply a value, it is taken from the same operation's OUT id in modAMS.REPORT_ID.
''' </summary>
Partial Public Class GNetPlus

    Public Enum Commands As Byte
        ''' <summary>
        ''' [addrH, addrL, data…]; FF FF as the address commits the EEPROM to the registers.
        ''' </summary>
        CMD_SET_EEPROM = &H22
        ''' <summary>
        ''' Not implied by the code; modAMS OUT_AUTO_SCAN is the guess.
        ''' </summary>
        CMD_MULTI_POLLING = &H5D
        CMD_RADIOTEST = &HF0
    End Enum

    Public Enum GNetCommandConstants As Byte
        ''' <summary>
        ''' [0] firmware text, [1] hardware text.
        ''' </summary>
        VER = &H10
        ''' <summary>
        ''' EEPROM read [addrH, addrL(, len)].
        ''' </summary>
        IDS_GNET_READ = &H24
        ''' <summary>
        ''' RF chip register read [reg] → [value…].
        ''' </summary>
        IDS_GNET_SET = &H1C
        ''' <summary>
        ''' RF chip register write [reg, value].
        ''' </summary>
        IDS_GNET_CLEAR = &H1A
        IDS_GNET_SEND_FREQUENCIES = &H41
        IDS_GNET_BOOSTER_CONFIGURATION = &H59
    End Enum

    ''' <summary>
    ''' The first data byte of an event frame, as the ASCII letter each name spells.
    ''' </summary>
    Public Enum CharConstants As Byte
        CAP_C = &H43
        CAP_D = &H44
        CAP_I = &H49
        CAP_R = &H52
        CAP_S = &H53
        LOWER_B = &H62
        LOWER_C = &H63
    End Enum

    ''' <summary>
    ''' Byte-based, so Query sends a register as one data byte.
    ''' </summary>
    Public Enum GNetCommandArgumentTypeConstants As Byte
        ''' <summary>
        ''' The PLL word register (3 bytes back). No value is implied by the code; &amp;H17 is a
        ''' pick, clear of the registers read elsewhere (4, 10, 13, 34).
        ''' </summary>
        Register_RFPLLLCKDETSUPMUXREG = &H17
    End Enum

End Class

''' <summary>
''' Written unqualified in UM800L.PortAndInventory.vb, which has no Imports, so these enums are top-level.
''' </summary>
Public Enum QueryCodes As Byte
    SELECT_TAG = &H33
    DIRECT_GEN2_COMMAND000 = &H65
End Enum

Public Enum CommandGroupConstants As Byte
    CS108_CS468_UM800_UM800L_UM800LV_UMR800L_INVENTORY_GROUP = &H31
End Enum

''' <summary>
''' EEPROM addresses (written unqualified in UM800L.EEPROMAndEvents.vb).
''' </summary>
Public Enum RegisterIDConstants As Byte
    BAUDRATE = &H10
    DEVICEADDRESS = &H11
    INVENTORY_MODE = &H19
End Enum

''' <summary>
''' RF chip registers (written unqualified in UM800L.FrequencyAndRF.vb).
''' </summary>
Public Enum To800L_Registers As Byte
    RFHPOWRREG = 34
    ''' <summary>
    ''' Not implied by the code; 13 is the register GetReflectPowerGValue reads as the TX
    ''' amplifier setting.
    ''' </summary>
    RFTXAMPREG = 13
End Enum
