' Gathers the types used by the UM800L component, which derives from Component. It has handler
' delegates, tag memory banks, reader error codes and block-buffer and block-write descriptors and
' results, plus option enums for triggers, GPIO, search, inventory and device data.
' BlockBufferInfo and BlockWriteBufferData hold sizes and offsets in 16-bit words and derive byte
' views by shifting left one bit. Result classes carry a UM800LErrorCode, and IsSuccess checks it.
' Several enums give two names to one value, so turning such a value back into a name is
' ambiguous.
Option Explicit On
Option Strict On
Option Infer Off

Partial Public Class UM800L
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' Each handler takes the sender plus one payload object: tag info, inventory info, a device
    ''' event or a sensor event.
    ''' </summary>
    Public Delegate Sub OnNewTagHandler(ByVal sender As Object, ByVal oTagInfo As TagInfo)

    Public Delegate Sub OnRemoveTagHandler(ByVal sender As Object, ByVal oTagInfo As TagInfo)

    Public Delegate Sub OnInventoryInfoHandler(ByVal sender As Object, ByVal oInfo As InventoryInfoBase)

    Public Delegate Sub OnDeviceEventHandler(ByVal sender As Object, ByVal oDeviceEvent As DeviceEventArgsBase)

    Public Delegate Sub OnSensorEventHandler(ByVal sender As Object, ByVal oSersorEvent As SersorEventArgsBase)

#Region "Essential Enums"

    ''' <summary>
    ''' 表示读写操作的数据在标签中的位置
    ''' </summary>
    Public Enum ResultMemBank As Byte
        ''' <summary>
        ''' 无效
        ''' </summary>
        Invalid = &HFF
        ''' <summary>
        ''' 保留
        ''' </summary>
        Reserved = &H0
        ''' <summary>
        ''' EPC
        ''' </summary>
        EPC = &H1
        ''' <summary>
        ''' TID
        ''' </summary>
        TID = &H2
        ''' <summary>
        ''' USER
        ''' </summary>
        User = &H3
        ''' <summary>
        ''' Kill 密码
        ''' </summary>
        KillPassword = &H4
        ''' <summary>
        ''' 访问密码
        ''' </summary>
        AccessPassword = &H5
    End Enum

    ''' <summary>
    ''' Zero is success, the negative codes cover reader, chip, Gen2 and SLR900 conditions, and the
    ''' GNETPLUS codes sit at 512 and up. The sign alone separates the two families.
    ''' </summary>
    Public Enum UM800LErrorCode As Integer
        SUCCESS = 0
        UNKNOWN = -1
        NO_MEMORY = -2
        BUSY = -3
        IO_ERROR = -4
        TIMEOUT = -5
        REQUEST = -6
        NO_MESSAGE = -7
        PARAMETER = -8
        PROTOCOL = -9
        PROTOCOL_CRC = -10
        CHIP_NO_RESPONSE = -16
        CHIP_HEADER = -17
        CHIP_PREAMBLE = -18
        CHIP_RX_COUNT = -19
        CHIP_CRC = -20
        CHIP_FIFO = -21
        CHIP_REFLECTED_POWER = -22
        CHIP_BUS_PINS = -23
        CHIP_ENABLE_PIN = -24
        CHIP_CRYSTAL = -25
        CHIP_LOCK_PLL = -26
        CHIP_RF_POWER_OFF = -27
        ''' <summary>
        ''' GEN2_REQUEST and GEN2_PARAM reuse the values of REQUEST (-6) and PARAMETER (-8), so
        ''' ToString on -6 or -8 may give either name.
        ''' </summary>
        GEN2_REQUEST = -6
        GEN2_PARAM = -8
        GEN2_SELECT = -33
        GEN2_ACCESS = -34
        GEN2_REQRN = -35
        GEN2_CHANNEL_TIMEOUT = -36
        GEN2_PC_LENGTH_ERROR = -37
        GEN2_WRITE_CHECK_ERROR = -38
        GEN2_HANDLE_ERROR = -39
        GEN2_ACK_NO_EPC = -40
        GEN2_CANNOT_ACCESS_TAG = -41
        ''' <summary>
        ''' The Gen2 tag-reply codes count up from -128, leaving -42 through -105 unused here.
        ''' </summary>
        GEN2_NOT_COVERED = -128
        GEN2_NO_SUPPORTED = -127
        GEN2_PRIVILEGES = -126
        GEN2_MEMOORY_OVERRUN = -125
        GEN2_MEMORY_LOCK = -124
        GEN2_CRYPTO = -123
        GEN2_NOT_ENCAPSULATED = -122
        GEN2_BUFFER_OVERFLOW = -121
        GEN2_SECUREITY_TIMEOUT = -120
        GEN2_ERROR_NO_POWER = -117
        GEN2_ERROR_UNKNOWN = -113
        SLR900_INVALID_PASSWORD = -112
        SLR900_BATTERY = -110
        SLR900_INVALID_COMMAND = -109
        SLR900_EEPROM_BUSY = -106
        GNETPLUS_UNKNOWN = 512
        GNETPLUS_PORTCLOSE = 513
        GNETPLUS_TIMEOUT = 514
        GNETPLUS_LOSTBYTE = 515
        GNETPLUS_OUTOFSIZE = 516
        GNETPLUS_GNETCHKERR = 517
        GNETPLUS_WAITCMDDONE = 518
        GNETPLUS_USERCANCEL = 519
    End Enum

#End Region

#Region "Block Buffer"

    Partial Public Class BlockBufferInfo

        ''' <summary>
        ''' Counted in 16-bit words; MaximumByteSize doubles it, so 256 words reads as 512 bytes.
        ''' </summary>
        Public ReadOnly Maximum As Integer

        ''' <summary>
        ''' 已保存的数据长度
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Length As Integer

        Public ReadOnly Property MaximumByteSize() As Integer
            Get
                ' A left shift by one doubles the value. On a result built from only an error
                ' code, Maximum is -1, so this returns -2.
                Return Maximum << 1
            End Get
        End Property

        Public ReadOnly Property MaximumWordSize() As Integer
            Get
                Return Maximum
            End Get
        End Property

        Public ReadOnly Property ByteLength() As Integer
            Get
                ' As with MaximumByteSize: a Length of 10 words gives 20 bytes, and the -1
                ' sentinel gives -2.
                Return Length << 1
            End Get
        End Property

        Public ReadOnly Property WordLength() As Integer
            Get
                Return Length
            End Get
        End Property
    End Class

    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Error: {ErrorCode}, Maximum: {Maximum}, Length: {Length}, CRC16: {CRC16}")> _
    Public Class BlockBufferResult : Inherits BlockBufferInfo

        Public ReadOnly ErrorCode As UM800LErrorCode

        ''' <summary>
        ''' The CRC16 value goes only to the base class; this class adds just the error code.
        ''' </summary>
        Public Sub New(ByVal iErrorCode As UM800LErrorCode, ByVal iMaximum As Integer, ByVal iLength As Integer, ByVal iCRC16 As Integer)
            MyBase.New(iMaximum, iLength, iCRC16)
            Me.ErrorCode = iErrorCode
        End Sub

        Public Sub New(ByVal iErrorCode As UM800LErrorCode)
            ' Fills Maximum, Length and CRC16 with -1, because a failed call has no buffer figures
            ' to report.
            Me.New(iErrorCode, -1, -1, -1)
        End Sub

        Public ReadOnly Property IsSuccess() As Boolean
            Get
                Dim bHadSuccessful As Boolean = False
                ' True only for SUCCESS (0); every other code, negative or GNETPLUS, counts as
                ' failure.
                If ErrorCode = UM800LErrorCode.SUCCESS Then bHadSuccessful = True
                Return bHadSuccessful
            End Get
        End Property

    End Class

#End Region

#Region "Block Write"

    ''' <summary>
    ''' 用于BlockWriteInventoryTag 和 BlockWriteToTag 方法的参数结构，代表将要写入的数据
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}")> _
    Public Class BlockWriteBufferData : Inherits Gen2.MemBankData

        ''' <summary>
        ''' 缓冲区的word单位偏移地址
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly BufferWordOffset As Integer

        ''' <summary>
        ''' Use this when the data to write lives in the block buffer: no bytes are passed, only a
        ''' word offset into that buffer.
        ''' </summary>
        Public Sub New(ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer, ByVal iBufferWordOffset As Integer)
            MyBase.New(bMemBank, iStartWordAddress, iWordLength)
            Me.BufferWordOffset = iBufferWordOffset
        End Sub

        Public Sub New(ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal bBankDatas As Byte())
            MyBase.New(bMemBank, iStartWordAddress, bBankDatas)
            ' -1 marks "no buffer offset", which IsUseBlockBuffer tests for.
            Me.BufferWordOffset = -1
        End Sub

        Public ReadOnly Property BufferByteOffset() As Integer
            Get
                ' Converts the word offset to bytes; offset 3 gives byte 6, and the -1 sentinel
                ' gives -2.
                Return Me.BufferWordOffset << 1
            End Get
        End Property

        Public ReadOnly Property IsUseBlockBuffer() As Boolean
            Get
                ' True only when no bank bytes are held and the offset is not -1. An instance from
                ' the byte-array constructor always reports False, because that constructor sets
                ' the offset to -1.
                Return Me.BankDatas Is Nothing AndAlso Not -1 = Me.BufferWordOffset
            End Get
        End Property
    End Class

    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Error: {ErrorCode}, Index: {WriteDataIndex}, MemBank: {MemBank}, Start: {StartWordAddress}, Words: {WordLength}")> _
    Public Class BlockWriteResult

        ''' <summary>
        ''' Stays -1 when the result was built from only an error code.
        ''' </summary>
        Public ReadOnly WriteDataIndex As Integer
        Public ReadOnly MemBank As Gen2.MemBank
        Public ReadOnly StartWordAddress As Integer
        Public ReadOnly WordLength As Integer
        Public ReadOnly ErrorCode As UM800LErrorCode

        Public Sub New(ByVal iErrorCode As UM800LErrorCode, ByVal iWriteDataIndex As Integer, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer)
            Me.ErrorCode = iErrorCode
            Me.MemBank = bMemBank
            Me.WriteDataIndex = iWriteDataIndex
            Me.StartWordAddress = iStartWordAddress
            Me.WordLength = iWordLength
        End Sub

        Public Sub New(ByVal iWriteDataIndex As Integer, ByVal bMemBank As Gen2.MemBank, ByVal iStartWordAddress As Integer, ByVal iWordLength As Integer)
            ' Success shortcut: the same fields as the full constructor, with ErrorCode set to
            ' SUCCESS.
            Me.New(UM800LErrorCode.SUCCESS, iWriteDataIndex, bMemBank, iStartWordAddress, iWordLength)
        End Sub

        Public Sub New(ByVal iErrorCode As UM800LErrorCode)
            ' Error-only results have MemBank cast from 0 and -1 in every index and length field.
            Me.New(iErrorCode, -1, CType(0, Gen2.MemBank), -1, -1)
        End Sub

        Public ReadOnly Property IsSuccess() As Boolean
            Get
                Dim bHadSuccessful As Boolean = False
                ' Same rule as BlockBufferResult.IsSuccess: only SUCCESS counts.
                If ErrorCode = UM800LErrorCode.SUCCESS Then bHadSuccessful = True
                Return bHadSuccessful
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Each value n is named for n times 10 ms, so Spacing_70_ms is 7. The named range ends at 15
    ''' (150 ms).
    ''' </summary>
    Public Enum BlockWriteSpacingTimeConstants As Byte
        Immediately = 0
        Spacing_10_ms = 1
        Spacing_20_ms = 2
        Spacing_30_ms = 3
        Spacing_40_ms = 4
        Spacing_50_ms = 5
        Spacing_60_ms = 6
        Spacing_70_ms = 7
        Spacing_80_ms = 8
        Spacing_90_ms = 9
        Spacing_100_ms = 10
        Spacing_110_ms = 11
        Spacing_120_ms = 12
        Spacing_130_ms = 13
        Spacing_140_ms = 14
        Spacing_150_ms = 15
    End Enum

#End Region

#Region "Enums"

    Public Enum ActiveMode As Integer
        Auto = 0
        Command = 1
    End Enum

    Public Enum StoreInMemoryConstants As Integer
        InRegister = 0
        InEEPROM = 1
        ''' <summary>
        ''' Only InEEPROMAndRegister (2) asks for both stores; 0 and 1 each name a single store.
        ''' </summary>
        InEEPROMAndRegister = 2
        ''' <summary>
        ''' Same value as InRegister: the case that writes no EEPROM.
        ''' </summary>
        InRegisterOnly = 0
    End Enum

    Public Enum UpdateEEPRomOptions As Byte
        All = 0
        ExcludeActiveMode = 1
        ''' <summary>
        ''' Bracketed because Default is a Visual Basic keyword; it is an alias with the value 0,
        ''' the same as All.
        ''' </summary>
        [DEFAULT] = All
    End Enum

    Public Enum HoppingModeConstaints As Integer
        Normal = 0
        FixedFrequency = 1
        FixedFoundTagFrequency = 2
    End Enum

    Public Enum DirectGen2CommandCode As Byte
        ''' <summary>
        ''' The three codes differ only in their low bits, &amp;H90 through &amp;H92.
        ''' </summary>
        CommandWithCRC = &H90
        CommandWithCRCExpectingHeaderBit = &H91
        CommandWithoutCRC = &H92
    End Enum

    Public Enum ExtraCommandType As Byte
        DirectCommand = 0
    End Enum

    Public Enum ExtraIdConstants As Byte
        WiFi = 0
        BLE = 1
    End Enum

    Public Enum BuzzerControlTypeConstants As Integer
        DefaultBeeps = 0
    End Enum

    Public Enum TriggerIDConstants As Byte
        TriggerA = 0
        TriggerB = 1
    End Enum

    Public Enum TriggerSourceIDConstants As Byte
        Command = 0
        TriggerPin = 1
        CoverSensor = 2
    End Enum

    Public Enum TriggerConfigModeConstants As Byte
        SetToRegister = 0
        SetToRegisterAndEEPROM = 1
        GetFromRegister = 2
        GetFromEEPROM = 3
        ''' <summary>
        ''' The Set_ and Get names reuse existing values: Set_Async equals SetToRegister (0),
        ''' Set_Sync equals SetToRegisterAndEEPROM (1), and GetSystemDefaultConfig equals
        ''' GetFromEEPROM (3).
        ''' </summary>
        Set_Async = 0
        Set_Sync = 1
        GetSystemDefaultConfig = 3
    End Enum

    Public Enum TriggerActionConstants As Byte
        Clear = 0
        ''' <summary>
        ''' Set is a Visual Basic keyword, so the member name is bracketed.
        ''' </summary>
        [Set] = 1
    End Enum

    Public Enum DeviceDataEncryptionTypeConstants As Byte
        Unencrypted = 0
        ''' <summary>
        ''' The only two values are 0 and the top of the byte range.
        ''' </summary>
        DefaultEncryption = &HFF
    End Enum

    ''' <summary>
    ''' 加密类型
    ''' </summary>    
    ''' <remarks></remarks>
    Public Enum EncryptTypeConstants As Byte
        AES = 0
    End Enum

    Public Enum DefaultBeepActionConstants As Byte
        Success = 0
        Failure = 1
        ''' <summary>
        ''' Disable and Auto sit at &amp;HFE and &amp;HFF, above the Success and Failure codes at 0
        ''' and 1.
        ''' </summary>
        Disable = &HFE
        Auto = &HFF
        ''' <summary>
        ''' Around an EEPROM write: On keeps the buzzer sounding, Off silences it. Chosen values,
        ''' clear of the four above.
        ''' </summary>
        [On] = 2
        Off = 3
    End Enum

    Public Enum GPIODirectionConstants As Byte
        Output = 0
        Input = 1
    End Enum

    Public Enum GPIOConfigModeConstants As Byte
        SetToRegister = 0
        SetToRegisterAndEEPROM = 1
        GetFromRegister = 2
        GetFromEEPROM = 3
        ''' <summary>
        ''' A set mode plus 2 is the mode that reads the result back (UM800L.GPIOAndTagData.vb GPIOConfig).
        ''' </summary>
        Set_PinInput = 0
        ''' <summary>
        ''' These share values with the mode names above: Set_PinInput with SetToRegister (0),
        ''' Set_PinOutput with SetToRegisterAndEEPROM (1), and GetSystemDefaultConfig with
        ''' GetFromEEPROM (3).
        ''' </summary>
        Set_PinOutput = 1
        GetSystemDefaultConfig = 3
        ''' <summary>
        ''' A read, which also refreshes the pin count.
        ''' </summary>
        CONFIG_MAX_PIN_NO = GetFromRegister
    End Enum

    Public Enum GPIOActionConstants As Byte
        Low = &H0
        High = &H1
        Toggle = &H21
    End Enum

    Public Enum GPIOInputCircuitOptionConstants As Byte
        ''' <summary>
        ''' Defined from GPIOCircuitOptionConstants, so changing a value there changes it here too.
        ''' </summary>
        Floating = GPIOCircuitOptionConstants.InputFloating
        PullUp = GPIOCircuitOptionConstants.InputPullUp
    End Enum

    ''' <summary>
    ''' 输入输出电路选项
    ''' </summary>    
    ''' <remarks></remarks>
    Public Enum GPIOCircuitOptionConstants As Byte
        ''' <summary>
        ''' Input and output options both use 0 and 1, so a raw value does not say which kind it is.
        ''' The typed wrapper enums GPIOInputCircuitOptionConstants and
        ''' GPIOOutputCircuitOptionConstants keep them apart.
        ''' </summary>
        InputFloating = &H0
        InputPullUp = &H1

        OutputPushPull = &H0
        OutputOpenDrain = &H1
    End Enum

    Public Enum GPIOOutputCircuitOptionConstants As Byte
        ''' <summary>
        ''' Mirrors the output half of GPIOCircuitOptionConstants, as the input wrapper mirrors the
        ''' input half.
        ''' </summary>
        PushPull = GPIOCircuitOptionConstants.OutputPushPull
        OpenDrain = GPIOCircuitOptionConstants.OutputOpenDrain
    End Enum

    Public Enum GPIOStatusConstants As Byte
        Low = &H0
        High = &H1
    End Enum

    Public Enum GPIOFeatureConstants As Byte
        PowerLED = &H0
        AutoModeLED = &H1

        Buzzer = &H2
        PWMBuzzer = &H3

        RXLED = &H4
        TXLED = &H5

        ReadLED = &H6
        WriteLED = &H7

        ''' <summary>
        ''' Antenna select lines come in two groups of four consecutive codes: &amp;H8 to &amp;HB,
        ''' then &amp;HC to &amp;HF for the second group.
        ''' </summary>
        AntennaL0SelBit0 = &H8
        AntennaL0SelBit1 = &H9
        AntennaL0SelBit2 = &HA
        AntennaL0SelBit3 = &HB

        AntennaL1SelBit0 = &HC
        AntennaL1SelBit1 = &HD
        AntennaL1SelBit2 = &HE
        AntennaL1SelBit3 = &HF

        RS485TxEn = &H10

        IRLED = &H11
        IRSensor = &H12

        TriggerA = &H13
        TriggerB = &H14
        TriggerC = &H15
        TriggerD = &H16
        TriggerE = &H17

        GPIOOutput = &H3D
        GPIOInput = &H3E

        ''' <summary>
        ''' &amp;H3F is the highest feature code, just above the generic GPIOOutput and GPIOInput
        ''' codes.
        ''' </summary>
        Disable = &H3F
    End Enum

    Public Enum GPIOPinNoConstants As Byte
        ''' <summary>
        ''' Each member's value equals its pin number, so a pin number cast to this enum gives the
        ''' matching member.
        ''' </summary>
        GPIO0 = &H0
        GPIO1 = &H1
        GPIO2 = &H2
        GPIO3 = &H3
        GPIO4 = &H4
        GPIO5 = &H5
        GPIO6 = &H6
        GPIO7 = &H7
        GPIO8 = &H8
        GPIO9 = &H9
        GPIO10 = &HA
        GPIO11 = &HB
        GPIO12 = &HC
        GPIO13 = &HD
        GPIO14 = &HE
        GPIO15 = &HF
    End Enum

    ''' <summary>
    ''' The implicit values 0, 1 and 2 match the first three members of the private
    ''' SelectAntennaModes. The private enum adds SetAntenna (3) and SetAntennaWithAuto (4).
    ''' </summary>
    Public Enum SelectAntennaModeConstants

        Auto
        FirstAntenna
        NextAntenna

    End Enum

    ''' <summary>
    ''' 查找标签的模式
    ''' </summary>    
    ''' <remarks></remarks>
    Public Enum SearchTagMode As Byte
        ''' <summary>
        ''' The Description attributes hold display text, which can be read through reflection or
        ''' TypeDescriptor instead of the member name.
        ''' </summary>
        <ComponentModel.Description("Stop Search")> _
        StopSearch = &H0
        <ComponentModel.Description("Start Search")> _
        StartSearch = &H1
    End Enum

    ''' <summary>
    ''' SearchStatus sits at &amp;HFF, apart from the command values 0 through 3.
    ''' </summary>
    Public Enum SearchTagCommand As Byte
        <ComponentModel.Description("Stop Search")> _
        StopSearch = &H0
        <ComponentModel.Description("Start Search")> _
        StartSearch = &H1
        <ComponentModel.Description("New Search")> _
        NewSearch = &H2
        <ComponentModel.Description("Add Search")> _
        AddSearch = &H3
        <ComponentModel.Description("Search Status")> _
        SearchStatus = &HFF
        ''' <summary>
        ''' Sent alone like StartSearch and StopSearch, whose values they share (UM800L.Gen2Commands.vb).
        ''' </summary>
        Inventory_Mode = StartSearch
        Inventory_Command = StopSearch

    End Enum

    Public Enum InventoryInfoTypeConstants As Byte
        TagCount = &H0
    End Enum

    Public Enum InvetoryTagModeConstants As Byte
        ''' <summary>
        ''' The base modes are single bits (EPC 1, TID 2, DATA 4), and the combined modes are their
        ''' Or. For example, XEPC is 1 Or 2 = 3, EPC_DATA is 1 Or 4 = 5, and XEPC_DATA is 1 Or 2 or
        ''' 4 = 7.
        ''' </summary>
        EPC = 1
        TID = 2
        DATA = 4
        XEPC = 3

        EPC_DATA = 5
        TID_DATA = 6
        XEPC_DATA = 7
        ''' <summary>
        ''' QueryLast is 7, the highest mode, so a loop from EPC to QueryLast visits every mode
        ''' value from 1 to 7.
        ''' </summary>
        QueryLast = XEPC_DATA
    End Enum

    Public Enum TagDataTypeConstants As Byte
        Barcode = 0
        DataWithHeader = 1
    End Enum

    ''' <summary>
    ''' The GNetPlus event types count down from 255, and -1 marks a type with no support here.
    ''' </summary>
    Public Enum TagEventTypeConstants As Integer
        Unsupported = -1
        GNetPlus = 255
        GNetPlusWithTID = 254
        GNetPlusWithTagData = 253
        GNetPlusWithTIDAndData = 252
    End Enum

#End Region

    ''' <summary>
    ''' Implicit values 0 and 1.
    ''' </summary>
    Private Enum ReplyLengthTypeConstants As Integer
        BitLength
        ByteLength
    End Enum

    ''' <summary>
    ''' The private superset of SelectAntennaModeConstants; its first three members keep the same
    ''' values as the public enum.
    ''' </summary>
    Private Enum SelectAntennaModes As Byte
        Auto = 0
        FirstAntenna = 1
        NextAntenna = 2
        SetAntenna = 3
        SetAntennaWithAuto = 4
    End Enum

    Private Enum TestCommandConstants As Byte
        SupportDevice = &H0
        RadioRegulation = &H1
    End Enum

    Private Enum DeviceVersionIndexConstants As Byte
        Firmware = &H0
        Hardware = &H1
    End Enum

    Private Enum DeviceDataIndexConstants As Byte
        ManufacturerName = &H0
        ProductName = &H1
        ProductSerialNumber = &H2
        ''' <summary>
        ''' Key takes 3, the index after the three name and serial fields.
        ''' </summary>
        Key = &H3
        ''' <summary>
        ''' Compared with the low 7 bits of a TagDataTypeConstants: the EPC data type. Chosen value.
        ''' </summary>
        EPCData = &H4
    End Enum

    Private Enum DeviceDataCmdSubCmdConstants As Byte
        GetData = &H0
        SetData = &H1
        Unlock = &H2
    End Enum

    Private Enum XEPCExternFlagConstants As Byte
        None = &H0
        ReplyWithTID = &H1
    End Enum

    ''' <summary>
    ''' The first four operations are distinct single bits. The two hopping-parameter operations,
    ''' &amp;H10 and &amp;H11, differ only in bit 0, which separates set from get.
    ''' </summary>
    Private Enum FrequencyOperationConstants As Byte
        RSSIScan = &H1
        ReflectedPowerScan = &H2
        AddToFrequencyList = &H4
        CreateFrequencyList = &H8
        SetFrequencyHoppingParameters = &H10
        GetFrequencyHoppingParameters = &H11
    End Enum

End Class
