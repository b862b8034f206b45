' Wraps a GNetPlus protocol object as a designer component for a UHF RFID reader, and holds the
' frame flags, memory-bank masks, frequency bounds and command codes used to talk to the device.
' The constructors choose the transports GNetPlus gets: the comm objects passed in, or an HID comm
' built from a prefix, or a default HID comm, in the last two cases alongside a serial comm and a
' TCP client comm. Whichever GNetPlus ends up used, including one passed in ready-made, is then
' set to a one-byte error code length, event code 17 and both event directions. Raw reader error
' numbers go through ToUM800LErrorCode into the UM800LErrorCode enum, and UM800LErrorCodeToName
' turns them into display text. Capability checks are cached in pairs of checked/result fields,
' and Dispose disconnects before releasing the container and the base component.
<System.Diagnostics.DebuggerNonUserCode()> _
Partial Public Class UM800L
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' These are instance fields rather than constants, so each reader object can hold its own
    ''' reply waits for multi-tag reads and writes, both starting at 1000.
    ''' </summary>
    Private MULTI_READ_TAG_REPLY_TIMEOUT As Integer = 1000
    Private MULTI_WRITE_TAG_REPLY_TIMEOUT As Integer = 1000

#Region "Const Definition"
    ''' <summary>
    ''' These are public sentinel values for EPC and password arguments: PREVIOUS_EPC is a distinct
    ''' non-null string, while ANY_EPC and PREVIOUS_PASSWORD are both Nothing and so equal by value.
    ''' </summary>
    Public Const PREVIOUS_EPC As String = "PREVIOUS EPC"
    Public Const ANY_EPC As String = Nothing
    Public Const PREVIOUS_PASSWORD As String = Nothing

    Public Const READ_TO_END_OF_MEM_LENGTH As Integer = 0
    ''' <summary>
    ''' The EPC length byte packs a 7-bit length under EPCLEN_LENGTH_MASK and a password flag in bit
    ''' 7; the length values 126, 127 and 0 are reserved as markers, so real lengths run from 1 to
    ''' 125. For example, 0x85 (133) has the password flag set and a length of 133 And 127 = 5.
    ''' </summary>
    Private Const EPCLEN_EXTERN_HEADER As Byte = 126 'Extern EPC header flag=0111 1110
    Private Const EPCLEN_PREVIOUS_EPC As Byte = 127 'Previous EPC(file name) flag=0111 1111
    Private Const EPCLEN_ANY_EPC As Byte = 0 'Any EPC(file name) flag = 0
    Private Const EPCLEN_LENGTH_MASK As Byte = 127 'Length is 7 bits, therefore the maximum length is 127 bytes.
    Private Const EPCLEN_PASSWORD_FLAG As Byte = 128
    ''' <summary>
    ''' These are the ASCII ACK (0x06) and NAK (0x15) control characters.
    ''' </summary>
    Private Const GNET_NAK As Byte = &H15, GNET_ACK As Byte = &H6

    ''' <summary>
    ''' The memory bank byte keeps three flag bits in its top bits (0x80, 0x40 and 0x20, which OR
    ''' together to MEM_BANK_FLAGS_MASK 0xE0) and a 5-bit bank number in its low bits. For example,
    ''' 0x83 means the query-EPC flag with bank 3.
    ''' </summary>
    Private Const MEM_BANK_QUERY_EPC_FLAG As Byte = &H80
    Private Const MEM_BANK_END_OF_DATA_FLAG As Byte = &H40
    Private Const MEM_BANK_LOCK_FLAG As Byte = &H20
    Private Const MEM_BANK_FLAGS_MASK As Byte = &HE0
    Private Const MEM_BANK_BANKS_MASK As Byte = &H1F


    ''' <summary>
    ''' This is the largest EEPROM chunk per transfer; m_iMaxEEPRomReadWriteLen starts at this
    ''' value.
    ''' </summary>
    Private Const MAX_EEPROM_READ_WRITE_LEN As Integer = 128

    ''' <summary>
    ''' The allowed carrier range is given in kHz, 840000 to 960000, that is 840 MHz to 960 MHz.
    ''' </summary>
    Public Const UHF_FREQUENCY_MIN_KHZ As Integer = 840000
    Public Const UHF_FREQUENCY_MAX_KHZ As Integer = 960000

    ''' <summary>
    ''' A 2-byte PC word plus an EPC of up to 62 bytes gives a combined maximum of 64 bytes.
    ''' </summary>
    Public Const UHF_PC_BYTE_LENGTH As Integer = 2
    Public Const UHF_EPC_MAX_BYTE_LENGTH As Integer = 62
    Public Const UHF_PC_EPC_MAX_BYTE_LENGTH As Integer = UHF_PC_BYTE_LENGTH + UHF_EPC_MAX_BYTE_LENGTH

    Private Shared ReadOnly m_iUHFMainRTable As Integer() = {500, 250, 125, 0, 200, 100, 50, 25}

#End Region

#Region "Error Code"

    ''' <summary>
    ''' Each named enum member maps to fixed text. Any value with no case falls through to Case Else
    ''' and returns "Unknown", the same text as UNKNOWN, so the returned text cannot tell those two
    ''' apart.
    ''' </summary>
    Public Shared Function UM800LErrorCodeToName(ByVal iErrorCode As UM800LErrorCode) As String
        Select Case iErrorCode
            Case UM800LErrorCode.SUCCESS
                UM800LErrorCodeToName = "Success"
            Case UM800LErrorCode.UNKNOWN
                UM800LErrorCodeToName = "Unknown"
            Case UM800LErrorCode.NO_MEMORY
                UM800LErrorCodeToName = "No Memory"
            Case UM800LErrorCode.BUSY
                UM800LErrorCodeToName = "Busy"
            Case UM800LErrorCode.IO_ERROR
                UM800LErrorCodeToName = "I/O error"
            Case UM800LErrorCode.TIMEOUT
                UM800LErrorCodeToName = "Timeout"
            Case UM800LErrorCode.REQUEST
                UM800LErrorCodeToName = "Invalid request"
            Case UM800LErrorCode.NO_MESSAGE
                UM800LErrorCodeToName = "No message"
            Case UM800LErrorCode.PARAMETER
                UM800LErrorCodeToName = "Protocol Parameter"
            Case UM800LErrorCode.PROTOCOL
                UM800LErrorCodeToName = "Protocol"
            Case UM800LErrorCode.PROTOCOL_CRC
                UM800LErrorCodeToName = "Protocol CRC"
            Case UM800LErrorCode.CHIP_NO_RESPONSE
                UM800LErrorCodeToName = "No response"
            Case UM800LErrorCode.CHIP_HEADER
                UM800LErrorCodeToName = "Header bit"
            Case UM800LErrorCode.CHIP_PREAMBLE
                UM800LErrorCodeToName = "Preamble"
            Case UM800LErrorCode.CHIP_RX_COUNT
                UM800LErrorCodeToName = "Rx Count"
            Case UM800LErrorCode.CHIP_CRC
                UM800LErrorCodeToName = "Response CRC"
            Case UM800LErrorCode.CHIP_FIFO
                UM800LErrorCodeToName = "FIFO overflow"
            Case UM800LErrorCode.CHIP_REFLECTED_POWER
                UM800LErrorCodeToName = "Reflected power"
            Case UM800LErrorCode.CHIP_BUS_PINS
                UM800LErrorCodeToName = "Bus pins"
            Case UM800LErrorCode.CHIP_ENABLE_PIN
                UM800LErrorCodeToName = "Enable Pin"
            Case UM800LErrorCode.CHIP_CRYSTAL
                UM800LErrorCodeToName = "Crystal"
            Case UM800LErrorCode.CHIP_LOCK_PLL
                UM800LErrorCodeToName = "PLL can not lock"
            Case UM800LErrorCode.CHIP_RF_POWER_OFF
                UM800LErrorCodeToName = "RF Power off"
            Case UM800LErrorCode.GEN2_SELECT
                UM800LErrorCodeToName = "Select tag"
            Case UM800LErrorCode.GEN2_ACCESS
                UM800LErrorCodeToName = "Access Tag"
            Case UM800LErrorCode.GEN2_REQRN
                UM800LErrorCodeToName = "Requst RN16"
            Case UM800LErrorCode.GEN2_CHANNEL_TIMEOUT
                UM800LErrorCodeToName = "Channel timeout"
            Case UM800LErrorCode.GEN2_PC_LENGTH_ERROR
                UM800LErrorCodeToName = "PC Length"
            Case UM800LErrorCode.GEN2_WRITE_CHECK_ERROR
                UM800LErrorCodeToName = "Read back data check error after write tag"
            Case UM800LErrorCode.GEN2_HANDLE_ERROR
                UM800LErrorCodeToName = "Handle"
            Case UM800LErrorCode.GEN2_ACK_NO_EPC
                UM800LErrorCodeToName = "Ack no reply EPC"
            Case UM800LErrorCode.GEN2_CANNOT_ACCESS_TAG
                UM800LErrorCodeToName = "Can not access tag after reply EPC"
            Case UM800LErrorCode.GEN2_NOT_COVERED
                UM800LErrorCodeToName = "Not covered"
            Case UM800LErrorCode.GEN2_NO_SUPPORTED
                UM800LErrorCodeToName = "No supported"
            Case UM800LErrorCode.GEN2_PRIVILEGES
                UM800LErrorCodeToName = "Insufficient privileges"
            Case UM800LErrorCode.GEN2_MEMOORY_OVERRUN
                UM800LErrorCodeToName = "Memory overrun"
            Case UM800LErrorCode.GEN2_MEMORY_LOCK
                UM800LErrorCodeToName = "Memory Locked"
            Case UM800LErrorCode.GEN2_CRYPTO
                UM800LErrorCodeToName = "Crypto suite"
            Case UM800LErrorCode.GEN2_NOT_ENCAPSULATED
                UM800LErrorCodeToName = "Not encapsulated"
            Case UM800LErrorCode.GEN2_BUFFER_OVERFLOW
                UM800LErrorCodeToName = "Response buffer overflow"
            Case UM800LErrorCode.GEN2_SECUREITY_TIMEOUT
                UM800LErrorCodeToName = "Security timeout"
            Case UM800LErrorCode.GEN2_ERROR_NO_POWER
                UM800LErrorCodeToName = "Insufficient power"
            Case UM800LErrorCode.GEN2_ERROR_UNKNOWN
                UM800LErrorCodeToName = "Non-specific error"
            Case UM800LErrorCode.SLR900_INVALID_PASSWORD
                UM800LErrorCodeToName = "Invalid password"
            Case UM800LErrorCode.SLR900_BATTERY
                UM800LErrorCodeToName = "Battery"
            Case UM800LErrorCode.SLR900_INVALID_COMMAND
                UM800LErrorCodeToName = "Invalid command"
            Case UM800LErrorCode.SLR900_EEPROM_BUSY
                UM800LErrorCodeToName = "EEPROM Busy"
            Case UM800LErrorCode.GNETPLUS_UNKNOWN
                UM800LErrorCodeToName = "GNetPlus Unknown"
            Case UM800LErrorCode.GNETPLUS_PORTCLOSE
                UM800LErrorCodeToName = "Port is closed"
            Case UM800LErrorCode.GNETPLUS_TIMEOUT
                UM800LErrorCodeToName = "Command is timeout"
            Case UM800LErrorCode.GNETPLUS_LOSTBYTE
                UM800LErrorCodeToName = "Losing bytes on receive data"
            Case UM800LErrorCode.GNETPLUS_OUTOFSIZE
                UM800LErrorCodeToName = "Buffer is out of memory"
            Case UM800LErrorCode.GNETPLUS_GNETCHKERR
                UM800LErrorCodeToName = "GNetPlus CRC16 error"
            Case UM800LErrorCode.GNETPLUS_WAITCMDDONE
                UM800LErrorCodeToName = "Other GNetPlus command is running"
            Case UM800LErrorCode.GNETPLUS_USERCANCEL
                UM800LErrorCodeToName = "User cancel"
            Case Else
                UM800LErrorCodeToName = "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' When forcing is on, a value from 0 to 255 is read as a signed byte before the enum lookup.
    ''' Values outside that range, and all values when forcing is off, are looked up unchanged. A
    ''' number that is not an enum member, or any exception raised during the check, yields UNKNOWN.
    ''' </summary>
    Public Shared Function ToUM800LErrorCode(ByVal iErrorCode As Integer, ByVal bIsForceToUM800LErrorCode As Boolean) As UM800LErrorCode
        Try
            If bIsForceToUM800LErrorCode Then
                Select Case iErrorCode
                    ' Values from 128 to 255 are shifted down by 256 to become -128 to -1. For
                    ' example, 254 becomes -2, and 100 stays 100.
                    Case 0 To 255
                        If iErrorCode > 127 Then
                            iErrorCode -= 256
                        End If
                End Select
            End If

            If [Enum].IsDefined(GetType(UM800LErrorCode), iErrorCode) Then
                ToUM800LErrorCode = CType(iErrorCode, UM800LErrorCode)
            Else
                ToUM800LErrorCode = UM800LErrorCode.UNKNOWN
            End If
        Catch ex As Exception
            ToUM800LErrorCode = UM800LErrorCode.UNKNOWN
        End Try
    End Function

    ''' <summary>
    ''' A byte always takes the forced signed path, so byte 0xFF is looked up as -1.
    ''' </summary>
    Public Shared Function ToUM800LErrorCode(ByVal bErrorCode As Byte) As UM800LErrorCode
        ToUM800LErrorCode = ToUM800LErrorCode(bErrorCode, True)
    End Function

#End Region

#Region "Event Definition"

    ''' <summary>
    ''' These event declarations reuse delegate types from IMSComm and GNetPlus for port, port-open
    ''' and monitor notifications, and use their own delegate types for tag, inventory, device and
    ''' sensor notifications.
    ''' </summary>
    Public Event OnPort As IMSComm.OnPortEventHandler

    Public Event OnPortOpen As GNetPlus.OnPortOpenHandler

    Public Event OnMonitor As GNetPlus.OnMonitorEventHandler

    Public Event OnNewTag As OnNewTagHandler

    Public Event OnRemoveTag As OnRemoveTagHandler

    Public Event OnInventoryInfo As OnInventoryInfoHandler

    Public Event OnDeviceEvent As OnDeviceEventHandler

    Public Event OnSensorEvent As OnSensorEventHandler

#End Region

#Region "Variables definition"

    ''' <summary>
    ''' The field is declared WithEvents, so any method with a Handles clause on it is wired up when
    ''' the field is assigned; the only assignment here is in the private constructor.
    ''' </summary>
    Protected WithEvents m_oGNetPlus As GNetPlus
    Private m_iBusy As Integer
    ''' <summary>
    ''' The EEPROM transfer length starts at the 128-byte maximum, and the flag beside it records
    ''' whether the supported length has been checked yet.
    ''' </summary>
    Private m_iMaxEEPRomReadWriteLen As Integer = MAX_EEPROM_READ_WRITE_LEN
    Private m_bIsSupportEEPRomReadLenChecked As Boolean = False
    ''' <summary>
    ''' This is a checked/result pair: the result field is only meaningful once the checked flag is
    ''' True.
    ''' </summary>
    Private m_bIsTagEventTypeChecked As Boolean
    Private m_bIsTagEventTypeSupported As Boolean

#End Region

#Region "Initializes the component"
    ''' <summary>
    ''' Chains to the parameterless constructor, so the default HID, serial and TCP transports are
    ''' used, and then registers with the container if one is given, so the container's disposal
    ''' also disposes this component.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        If Not (container Is Nothing) Then
            container.Add(Me)
        End If
    End Sub

    ''' <summary>
    ''' Errors from Disconnect are swallowed so that disposal always goes on. The Finally block
    ''' makes MyBase.Dispose run even if disposing components throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            Disconnect()
        Catch ex As Exception

        End Try

        Try
            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    ''' <summary>
    ''' Any comm objects passed here become the GNetPlus transports; an empty or missing array falls
    ''' back to the default transport set.
    ''' </summary>
    Public Sub New(ByVal ParamArray oMSComm As IMSComm())
        Me.New(Nothing, Nothing, oMSComm)
    End Sub

    ''' <summary>
    ''' With nothing supplied, the transports are a default GHIDComm, an MSComm and a TCPClientComm.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The prefix is used only if it is non-empty and not numeric. "3" or "" falls back to the
    ''' default GHIDComm.
    ''' </summary>
    Public Sub New(ByVal szHIDCommPortPrefix As String)
        Me.New(szHIDCommPortPrefix, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The given GNetPlus is used as is, but its error code length, event code and event mode are
    ''' overwritten by the private constructor.
    ''' </summary>
    Public Sub New(ByVal oGNetPlus As GNetPlus)
        Me.New(Nothing, oGNetPlus, Nothing)
    End Sub

    Private Sub New(ByVal szHIDCommPortPrefix As String, ByVal oGNetPlus As GNetPlus, ByVal ParamArray oMSComms As IMSComm())
        If oGNetPlus Is Nothing Then
            ' A non-empty comm array takes precedence, so the HID prefix is ignored whenever comm
            ' objects are supplied.
            If Not (oMSComms Is Nothing) AndAlso (oMSComms.Length > 0) Then 'Create GNetPlus and initializes the MSComms
                oGNetPlus = New GNetPlus(oMSComms)
            ElseIf Not (szHIDCommPortPrefix Is Nothing) _
                   AndAlso (szHIDCommPortPrefix.Length > 0) _
                   AndAlso Not (IsNumeric(szHIDCommPortPrefix)) Then ' Using Given HID Comm
                oGNetPlus = New GNetPlus(New IMSComm() {New GHIDComm(szHIDCommPortPrefix), New MSComm, New TCPClientComm})
            Else
                oGNetPlus = New GNetPlus(New IMSComm() {New GHIDComm(), New MSComm, New TCPClientComm})
            End If
        End If

        ' These settings are applied to every GNetPlus, whether it was built here or passed in.
        oGNetPlus.ErrorCodeLength = 1
        oGNetPlus.GNetPlusEventCode = 17
        oGNetPlus.GNetEvent = GNetPlus.GNetEventConstants.GNetEvent_Both

        m_oGNetPlus = oGNetPlus
    End Sub

    ''' <summary>
    ''' The comm object goes to the wrapped GNetPlus, which is shared by every call on this
    ''' component.
    ''' </summary>
    Public Sub AddMSComm(ByVal oMSComm As IMSComm)
        Call Me.m_oGNetPlus.AddMSComm(oMSComm)
    End Sub

#End Region

#Region "Event Handler"

    Private m_oNewTagType As System.Type
    ''' <summary>
    ''' Only a strict subclass of TagInfo is kept. Setting TagInfo itself, an unrelated type or
    ''' Nothing clears the property, and tags are then built as plain TagInfo.
    ''' </summary>
    Public Property NewTagType As System.Type
        Get
            NewTagType = m_oNewTagType
        End Get
        Set(ByVal value As System.Type)
            m_oNewTagType = Nothing
            If value IsNot Nothing AndAlso value.IsSubclassOf(GetType(TagInfo)) Then m_oNewTagType = value
        End Set
    End Property

    ''' <summary>
    ''' If a custom tag type is set, an instance is built by reflection with these nine arguments in
    ''' this order, so the subclass needs a matching public constructor. Any failure, whether no
    ''' such constructor exists or the constructor throws, is swallowed and a base TagInfo is built
    ''' instead, so the result is never Nothing.
    ''' </summary>
    Private Function NewTagInfo(ByVal iDeviceID As Integer, ByVal iIndex As Integer, ByVal iRSSI As Integer, ByVal iFrequencyKHz As Integer, ByVal bIsXEPCWithTID As Boolean,
                                ByVal bEPCs As Byte(), ByVal bTIDs As Byte(), ByVal oData As TagData, ByVal iAntenna As Integer) As TagInfo
        NewTagInfo = Nothing

        If m_oNewTagType IsNot Nothing Then
            Try
                NewTagInfo = DirectCast(Activator.CreateInstance(m_oNewTagType, iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, oData, iAntenna), TagInfo)
            Catch ex As Exception
            End Try
        End If

        If NewTagInfo Is Nothing Then
            NewTagInfo = New TagInfo(iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, oData, iAntenna)
        End If
    End Function
    ''' <summary>
    ''' This overload is for tags without TagData; it passes Nothing in that position.
    ''' </summary>
    Private Function NewTagInfo(ByVal iDeviceID As Integer, ByVal iIndex As Integer, ByVal iRSSI As Integer, ByVal iFrequencyKHz As Integer, ByVal bIsXEPCWithTID As Boolean,
                                ByVal bEPCs As Byte(), ByVal bTIDs As Byte(), ByVal iAntenna As Integer) As TagInfo
        NewTagInfo = NewTagInfo(iDeviceID, iIndex, iRSSI, iFrequencyKHz, bIsXEPCWithTID, bEPCs, bTIDs, Nothing, iAntenna)
    End Function
#End Region

#Region "Read Tag"
    Private Const INVENTORY_TAG_RAISE_NEW_TAG_EVENT As Boolean = True
    ''' <summary>
    ''' The 500 value is also the length of the reflect-power cache timeout below.
    ''' </summary>
    Private Const INVENTORY_TAG_TIMEOUT As Integer = 500
    Private m_bXEPCExternFlag As XEPCExternFlagConstants = XEPCExternFlagConstants.None
#End Region

#Region "Write Tag Data"
    ''' <summary>
    ''' This uses the same 0x80 bit as MEM_BANK_QUERY_EPC_FLAG, but in the multi-write bank byte.
    ''' </summary>
    Private Const MULTI_WRITE_MEM_BANK_WRITE_CHECK_FLAG As Byte = &H80

#End Region

    ''' <summary>
    ''' This is a checked/result pair, with the result defaulting to False until the check is made.
    ''' </summary>
    Private m_bIsCYTERENDevice As Boolean = False
    Private m_bIsCYTERENDeviceChecked As Boolean

#Region "Get ReplyTagInfo from GNetPlus"

    Private m_oGNetPlusBitsReplyWithoutEPC As New ByteBuffer()
    Private m_oGNetPlusBytesReplyWithoutEPC As New ByteBuffer()
    Private m_oCurrentTag As TagInfo
    ''' <summary>
    ''' The untraceable command value 0xE200 does not fit in one byte, so it is held as an Integer,
    ''' unlike the single-byte extra command code 105.
    ''' </summary>
    Private Const GEN2_EXTRA_COMMAND_CODE As Byte = 105
    Private Const GEN2_UNTRACEABLE_COMMAND_CODE As Integer = &HE200
    Private Const GEN2_UNTRACEABLE_COMMAND_BYTE_LENGTH As Integer = 9
#End Region

#Region "Set Extern Read Control Command"

    Private m_iWaitForActiveMode As Integer = 0
    Private m_iSetActiveMode As Integer
#End Region

#Region "Get Device info"

    Private m_bIsNewSetFrequencySupported As Boolean = False
    Private m_oGetDeviceInfoTimeout As New Timeout(200)
    Private m_oDeviceInfo As DeviceInfo = Nothing
    Private m_iDeviceInfoOfAddress As Integer = -1
#End Region

#Region "Get/Set Sensitivity"
    Private m_szLastSensitivityDeviceInfo As String
    Private m_iLastSensitivitys() As Integer = Nothing
#End Region

#Region "Get reflect power"

    ''' <summary>
    ''' The value starts at -1, and its Timeout reuses INVENTORY_TAG_TIMEOUT (500).
    ''' </summary>
    Private m_iReflectPowerGValue As Integer = -1
    Private m_oReflectPowerGValueTimeout As New Timeout(INVENTORY_TAG_TIMEOUT)
#End Region

#Region "Set Work mode"
    ''' <summary>
    ''' These are public fields, so callers can set the security-code support flag and code
    ''' directly.
    ''' </summary>
    Public m_bIsSupportSecurityCode As Boolean = False
    Public m_szSecurityCode As String

    ''' <summary>
    ''' Command byte 0xF0 is paired with radio test modes 0 to 3: stop, continuous wave, modulation
    ''' and hopping.
    ''' </summary>
    Private Const UE600_CMD_TEST As Byte = &HF0
    Private Const RADIO_TEST_MODE_STOP As Byte = 0
    Private Const RADIO_TEST_MODE_CONTINUOUS_WAVE As Byte = 1
    Private Const RADIO_TEST_MODE_MODULATION As Byte = 2
    Private Const RADIO_TEST_MODE_HOPPING As Byte = 3
#End Region

#Region "Set/Get GPIO"
    ''' <summary>
    ''' The toggle flag is bit 0x20 of a GPIO action byte. The pin limit defaults to 14 and is
    ''' otherwise cached through the check flag and the two fields below it.
    ''' </summary>
    Public Const GPIO_ACTION_TOGGLE_FLAG As Byte = &H20
    Private Const GPIO_DEFAULT_MAX_PINS As Integer = 14
    Private m_bIsCheckGPIOMaxPins As Boolean = False
    Private m_bGPIOMaxPinNo As GPIOPinNoConstants = GPIOPinNoConstants.GPIO0
    Private m_iGPIOMaxPins As Integer = 0
#End Region

#Region "Get/Set Trigger"
    ''' <summary>
    ''' The trigger source count defaults to 2 and is cached after its first check, following the
    ''' same checked-flag pattern as the GPIO limit.
    ''' </summary>
    Private Const TRIGGER_MAX_SOURCE_COUNT As Integer = 2
    Private m_bIsCheckTriggerMaxSourceCount As Boolean = False
    Private m_iTriggerMaxSourceCount As Integer = 0
#End Region


#Region "Barcode Scanner Control"

    ''' <summary>
    ''' This is the single command byte used for buzzer control.
    ''' </summary>
    Private Const UM800L_BUZZER_CONTROL As Byte = &HB0
#End Region

#Region "Select Antenna Mode Command"

    Private Const UM800L_SELECT_ANTENNA_MODE As Byte = &H1E
#End Region

#Region "Read/Write TAG Data"
    ''' <summary>
    ''' The read and write tag data codes differ only in their low bit: 0x81 reads and 0x80 writes.
    ''' </summary>
    Private Const UM800L_READ_TAG_DATA As Byte = &H81
    Private Const UM800L_WRITE_TAG_DATA As Byte = &H80

    Private Const REPLY_TAG_DATA_WITH_TID As Byte = &H80
#End Region

#Region "Get/Set Read/Write Tag Data Control Command"

    ''' <summary>
    ''' A get frame is the command code, then a sub-command byte, then data from offset 2. A set
    ''' frame inserts a length byte, so its data starts at offset 3. The unlock key offset of 2 is
    ''' the position just after the two header bytes.
    ''' </summary>
    Private Const DEVICE_DATA_CMD_CODE As Byte = &HDD 'GNetPlus Command code = 221

    Private Const DEVICE_DATA_HEADER_LENGTH As Integer = 2 '1byte Command code + 1 Byte Command
    Private Const DEVICE_DATA_CMD_DATA_OFFSET As Integer = DEVICE_DATA_HEADER_LENGTH

    Private Const DEVICE_DATA_SET_HEADER_LENGTH As Integer = 3 '1byte Command code + 1 Byte Command + 1 Byte Length of data
    Private Const DEVICE_DATA_CMD_SET_DATA_OFFSET As Integer = DEVICE_DATA_SET_HEADER_LENGTH
    Private Const DEVICE_DATA_CMD_UNLOCK_KEY_OFFSET As Integer = 2

#End Region

#Region "Extra Command"
    Private Const UM800L_EXTRA_CMD As Byte = &HEA
#End Region

#Region "Select Tag Privacy"
    Private Const UM800L_PROTECT_TAG_PRIVACY As Byte = &H71
#End Region

#Region "Block Command"
    ''' <summary>
    ''' The sub-functions 0 (buffer) and 1 (write) use the low bits, leaving the 0x80 no-reply bit
    ''' clear of both.
    ''' </summary>
    Private Const BLOCK_COMMAND_CODE As Byte = &H73 'Command code = 115
    Private Const BLOCK_COMMAND_SUB_FUNCTION_BLOCK_BUFFER As Byte = 0
    Private Const BLOCK_COMMAND_SUB_FUNCTION_NO_REPLY_FLAG As Byte = &H80
    Private Const BLOCK_COMMAND_SUB_FUNCTION_BLOCK_WRITE As Byte = 1
#End Region

End Class
