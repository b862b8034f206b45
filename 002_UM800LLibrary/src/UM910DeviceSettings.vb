Option Strict On
<DebuggerNonUserCode()> _
Public Class UM910DeviceSettings : Inherits UHFDeviceSettingsBase

    ''' <summary>
    ''' Must cover the highest register used: GPIO_CONFIGURES_2 at &amp;H140 spans 16 bytes,
    ''' ending at &amp;H150 (336 bytes).
    ''' </summary>
    Private Const DEFAULT_REGISTERS_SIZE As Integer = &H150

    ''' <summary>
    ''' UM910 setting constants
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum UM910SettingsConstants As Integer
        ''' <summary>
        ''' Marks no register. It lies below every real address, and those start at &amp;H0.
        ''' </summary>
        UNDEFINE = -1

        <UHFDeviceSettingsBase.SettingValueInfo(1, -15, -19, 33)> _
        <UHFDeviceSettingsBase.SByteConverter()> _
        RF_POWER = &H0

        ' Modulation
        <UHFDeviceSettingsBase.SByteConverter()> _
        RF_SENSITIVITY = &H1


        GEN2_RX_DECODE = &H2

        GEN2_SESSION = &H3

        GEN2_LINK_FREQUENCY = &H4


        'Trigger buttons
        <UHFDeviceSettingsBase.SettingBitValueInfo(0, 4)> _
        TRIGGER_A_SOURCE = &H5

        ''' <summary>
        ''' Shares address &amp;H5 with TRIGGER_A_SOURCE, so both members have the same numeric
        ''' value. Converting &amp;H5 back to a name cannot tell them apart; only the bit-field
        ''' attributes separate them.
        ''' </summary>
        <UHFDeviceSettingsBase.SettingBitValueInfo(4, 4)>
        TRIGGER_B_SOURCE = &H5

        ' bit 7-6 =  (R/W; default=00) Buzzer type (00=None, 01=Always 10=Following Command)
        ' bit 5-4 = (R/W; default=01) RF on/off (01=Always, 00=Following Commands)
        ' bit 3 = not used (DC are filled by “0”)
        ' bit 2-0 = (RO) “001”=Class 1 Gen 2)
        DEVICE_OPTIONS = &H6

        GEN2_TREXT = &H7

        GEN2_BEGIN_Q = &H8

        DEVICE_EVENT_MASK = &HD

        TAG_EVENT_TYPE = &HE

        <UHFDeviceSettingsBase.PairedValueConverter("&HFF=115200, 9=57600, 8=38400, 7=19200, 6=9600, 5=4800, 4=2400")> _
        BAUDRATE = &H10

        DEVICE_ADDRESS = &H11

        ACTIVE_MODE = &H12

        TIME_TO_REMOVE = &H13

        REPEAT_INTERVAL = &H14

        'USA/Europe Frequency Hopping Delay Time 
        HOPPING_DELAY_TIME = &H15

        OUTPUT_INTERFACE = &H16

        <UHFDeviceSettingsBase.SettingValueInfo(1, 0L, 0L, &H7F)> _
        WIEGAND_START_BIT = &H17

        <UHFDeviceSettingsBase.SettingValueInfo(1, 26L, 1L, &H80)> _
        WIEGAND_BITS = &H18

        ' bit 7 =  (R/W; default=0) EPC tag first (0=TID&EPC at the same time, 1=TID first)
        ' bit 6 = (R/W; default=0) Leader tag (0=Disable, 1=Enable)
        ' bit 5-4 = (R/W; default=00) Tag single frequency (00=All frequency, 01=Single Frequency and Function 1, 10=Single Frequency and Function 2)
        ' bit 3-2 = not used (DC are filled by “0”)
        ' bit 1-0 = (R/W; default=00) Inventory Type (00=TID&EPC, 01=TID, 10=EPC)

        SCAN_TAG_MODE = &H19

        ''' <summary>
        ''' The upper bound 13106800 is 65534 steps of 200. The high byte is kept at &amp;H1D,
        ''' not in the register next to this one.
        ''' </summary>
        <UHFDeviceSettingsBase.SettingValueInfo(1, 5000, 0, 13106800, False, False)> _
        <UHFDeviceSettingsBase.StepValueConverter(200)> _
        <UHFDeviceSettingsBase.SettingMergeInfo(New Integer() {SCAN_TAG_TIMEOUT_HIGHBYTE})> _
        SCAN_TAG_TIMEOUT = &H1A

        SCAN_TAG_TIMEOUT_HIGHBYTE = &H1D

        UHF_FREQUENCY_PROFILE_ID = &H1E


        UHF_NUMBER_OF_FREQUENCY = &H1F


        <UHFDeviceSettingsBase.SettingValueInfo(2)> _
        UHF_FREQUENCY_LISTEN_TIME = &H20

        <UHFDeviceSettingsBase.SettingValueInfo(2)> _
        UHF_FREQUENCY_MAX_ALLOCATION = &H22

        <UHFDeviceSettingsBase.SettingValueInfo(2)> _
        UHF_FREQUENCY_IDLE = &H24

        <UHFDeviceSettingsBase.SByteConverter()> _
        UHF_FREQUENCY_RSSI = &H27

        <UHFDeviceSettingsBase.SettingValueInfo(3)> _
        <UHFDeviceSettingsBase.SettingArrayInfo(&H46, 3)> _
        UHF_FIRST_FREQUENCY = &H28

        ''' <summary>
        ''' The merge info ties this block to GPIO_CONFIGURES_2 at &amp;H140. The two 16-byte
        ''' blocks are not contiguous.
        ''' </summary>
        <UHFDeviceSettingsBase.SettingValueInfo(16, False)> _
        <UHFDeviceSettingsBase.SettingMergeInfo(New Integer() {GPIO_CONFIGURES_2})> _
        GPIO_CONFIGURES = &H100


        <UHFDeviceSettingsBase.SettingValueInfo(16, False)> _
        GPIO_CONFIGURES_2 = &H140


    End Enum

    Public Sub New(ByVal oDataSource As DeviceDataSource)

        ' The size check is a shared function inside the MyBase.New argument because no
        ' instance code may run before the base constructor.
        MyBase.New(CheckOrNewDataSourceSize(oDataSource), GetType(UM910SettingsConstants))

    End Sub

    Public Sub New()
        MyBase.New(CheckOrNewDataSourceSize(Nothing), GetType(UM910SettingsConstants))
    End Sub

    ''' <summary>
    ''' Returns the given source, or a new one when Nothing, grown to at least
    ''' DEFAULT_REGISTERS_SIZE. A larger buffer is left as is. The caller's object is changed in
    ''' place, not copied.
    ''' </summary>
    Private Shared Function CheckOrNewDataSourceSize(ByVal oDataSource As DeviceDataSource) As DeviceDataSource

        If (oDataSource Is Nothing) Then
            oDataSource = New DeviceDataSource()
        End If

        With oDataSource
            ' the unknow file size is 0, passing from server connection
            ' if the file size is less than default registers length, trigger the re-allocate process
            If (DEFAULT_REGISTERS_SIZE > .RegisterBufferSize) Then .RegisterBufferSize = DEFAULT_REGISTERS_SIZE
        End With

        Return oDataSource

    End Function


End Class
