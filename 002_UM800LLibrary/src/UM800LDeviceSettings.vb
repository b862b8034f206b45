''' <summary>
''' NR800 (UM800L) settings in the EEPROM image, read and written through the data source on
''' every access. The enum and the offsets below are the register map: image index = EEPROM
''' address, &amp;HFF = not set, words big-endian.
''' </summary>
<DebuggerNonUserCode()> _
Public Class UM800LDeviceSettings : Inherits UHFDeviceSettingsBase

#Region "Register map"
    ''' <summary>
    ''' Image size read and written: the map ends at &amp;H150.
    ''' </summary>
    Public Const ReservedLength As Integer = &H150

    Public Enum UM800LSettingsConstants As Integer
        <SByteConverter()> _
        RF_POWER = &H0                      ' <= 0: index (dBm = value + 27), > 0: dBm
        <PairedValueConverter("&HFF=115200, 9=57600, 8=38400, 7=19200, 6=9600, 5=4800, 4=2400")> _
        BAUDRATE = &H10                     ' code; unlisted codes read as 115200
        DEVICE_ADDRESS = &H11
        TIME_TO_REMOVE = &H13
        REPEAT_INTERVAL = &H14              ' × 100 ms
        SCAN_TAG_MODE = &H19                ' TAG_AUTO_SCAN / TAG_TRIGGERED_SCAN (RegisterIDConstants.INVENTORY_MODE)
        UHF_FREQUENCY_PROFILE_ID = &H1E
        UHF_NUMBER_OF_FREQUENCY = &H1F
        <SettingValueInfo(2)> _
        UHF_FREQUENCY_LISTEN_TIME = &H20
        <SettingValueInfo(2)> _
        UHF_FREQUENCY_MAX_ALLOCATION = &H22
        <SettingValueInfo(2)> _
        UHF_FREQUENCY_IDLE = &H24
        <SByteConverter()> _
        UHF_FREQUENCY_RSSI = &H27           ' one RSSI threshold for all channels
        UHF_FIRST_FREQUENCY = &H28          ' 70 × 3 bytes of kHz, up to &HFA
        TAG_EVENT_TYPE = &H144              ' 1 EPC, 2 PC+EPC, 4 TID, 5 EPC+TID, 6 PC+EPC+TID
    End Enum

    Public Const PrefixOffset As Integer = &H100        ' 32 key-code bytes, &HFF padded
    Public Const PrefixLength As Integer = 32
    Public Const SuffixOffset As Integer = &H120        ' 32 key-code bytes, &HFF padded
    Public Const SuffixLength As Integer = 32
    Public Const AsciiTidSeparatorOffset As Integer = &H140   ' ASCII, &HFF = none
    Public Const VibratorOffset As Integer = &H141            ' 0 = off, else on
    Public Const BuzzerOffset As Integer = &H142              ' 0 = off, else on
    Public Const TagEventIntervalOffset As Integer = &H143    ' × 10 ms

    ''' <summary>
    ''' SCAN_TAG_MODE values. 0 matches ActiveMode.Auto and 1 TriggerSourceIDConstants.TriggerPin;
    ''' any other byte, a blank &amp;HFF included, means triggered (the form's default choice).
    ''' </summary>
    Public Const TAG_AUTO_SCAN As Integer = 0
    Public Const TAG_TRIGGERED_SCAN As Integer = 1
#End Region

    Public Sub New(ByVal oDataSource As DeviceDataSource)
        MyBase.New(oDataSource, GetType(UM800LSettingsConstants))
    End Sub

#Region "Property"
    Public Property ScanTagMode As Integer
        Get
            Return SettingValue(UM800LSettingsConstants.SCAN_TAG_MODE)
        End Get
        Set(ByVal iValue As Integer)
            SettingValue(UM800LSettingsConstants.SCAN_TAG_MODE) = iValue
        End Set
    End Property

    Public Property TagEventType As Integer
        Get
            Return SettingValue(UM800LSettingsConstants.TAG_EVENT_TYPE)
        End Get
        Set(ByVal iValue As Integer)
            SettingValue(UM800LSettingsConstants.TAG_EVENT_TYPE) = iValue
        End Set
    End Property

    Public Property FrequencyProfileID As Integer
        Get
            Return SettingValue(UM800LSettingsConstants.UHF_FREQUENCY_PROFILE_ID)
        End Get
        Set(ByVal iValue As Integer)
            SettingValue(UM800LSettingsConstants.UHF_FREQUENCY_PROFILE_ID) = iValue
        End Set
    End Property

    Public Property RFPower As Integer
        Get
            Return SettingValue(UM800LSettingsConstants.RF_POWER)
        End Get
        Set(ByVal iValue As Integer)
            SettingValue(UM800LSettingsConstants.RF_POWER) = iValue
        End Set
    End Property

    ''' <summary>
    ''' In bps. A rate with no code is not written.
    ''' </summary>
    Public Property Baudrate As Integer
        Get
            Return SettingValue(UM800LSettingsConstants.BAUDRATE)
        End Get
        Set(ByVal iValue As Integer)
            SettingValue(UM800LSettingsConstants.BAUDRATE) = iValue
        End Set
    End Property

    Public Property DeviceAddress As Integer
        Get
            Return SettingValue(UM800LSettingsConstants.DEVICE_ADDRESS)
        End Get
        Set(ByVal iValue As Integer)
            SettingValue(UM800LSettingsConstants.DEVICE_ADDRESS) = iValue
        End Set
    End Property

    Public Property TimeToRemove As Integer
        Get
            Return SettingValue(UM800LSettingsConstants.TIME_TO_REMOVE)
        End Get
        Set(ByVal iValue As Integer)
            SettingValue(UM800LSettingsConstants.TIME_TO_REMOVE) = iValue
        End Set
    End Property

    Public Property RepeatInterval As Integer
        Get
            Return SettingValue(UM800LSettingsConstants.REPEAT_INTERVAL)
        End Get
        Set(ByVal iValue As Integer)
            SettingValue(UM800LSettingsConstants.REPEAT_INTERVAL) = iValue
        End Set
    End Property

    ''' <summary>
    ''' The frequency block &amp;H1E–&amp;HF9. A channel count beyond the table (&amp;HFF on a blank
    ''' device) reads as no channels. Set writes the whole block, the unused table rest as
    ''' &amp;HFF, with the first channel's RSSI; Nothing leaves the block as it is.
    ''' </summary>
    Public Property FrequencyList As UHFFrequencyList
        Get
            Dim oList As New UHFFrequencyList(CType(FrequencyProfileID, UHFFrequencyList.FrequencyProfileIDConstants),
                                              SettingValue(UM800LSettingsConstants.UHF_FREQUENCY_LISTEN_TIME),
                                              SettingValue(UM800LSettingsConstants.UHF_FREQUENCY_MAX_ALLOCATION),
                                              SettingValue(UM800LSettingsConstants.UHF_FREQUENCY_IDLE))
            Dim iCount As Integer = SettingValue(UM800LSettingsConstants.UHF_NUMBER_OF_FREQUENCY)
            Dim iRSSIThreshHold As Integer = SettingValue(UM800LSettingsConstants.UHF_FREQUENCY_RSSI)
            Dim iIndex As Integer

            If (iCount > UHFFrequencyList.GetProfileMaxFrequencyCount(oList.ProfileID)) Then iCount = 0
            Dim bTable() As Byte = DataSource.RegisterBytes(UM800LSettingsConstants.UHF_FIRST_FREQUENCY, iCount * 3)
            For iIndex = 0 To (iCount - 1)
                oList.Add(UHFFrequency.CreateFromBytes(False, iRSSIThreshHold, bTable, iIndex * 3))
            Next
            Return oList
        End Get
        Set(ByVal oList As UHFFrequencyList)
            If (oList Is Nothing) Then Return
            Dim iMaxCount As Integer = UHFFrequencyList.GetProfileMaxFrequencyCount(oList.ProfileID)
            Dim oTable As New List(Of Byte)

            For Each oFrequency As UHFFrequency In oList.Take(iMaxCount)
                oTable.AddRange(oFrequency.ToBytes(False, False))
            Next
            FrequencyProfileID = oList.ProfileID
            SettingValue(UM800LSettingsConstants.UHF_NUMBER_OF_FREQUENCY) = oTable.Count \ 3
            SettingValue(UM800LSettingsConstants.UHF_FREQUENCY_LISTEN_TIME) = oList.ListeningTime
            SettingValue(UM800LSettingsConstants.UHF_FREQUENCY_MAX_ALLOCATION) = oList.MaxAllocationTime
            SettingValue(UM800LSettingsConstants.UHF_FREQUENCY_IDLE) = oList.IdleTime
            If (oList.Count > 0) Then SettingValue(UM800LSettingsConstants.UHF_FREQUENCY_RSSI) = oList.Item(0).RSSIThreshHold
            DataSource.RegisterBytes(UM800LSettingsConstants.UHF_FIRST_FREQUENCY, iMaxCount * 3) = oTable.ToArray()
        End Set
    End Property
#End Region

End Class
