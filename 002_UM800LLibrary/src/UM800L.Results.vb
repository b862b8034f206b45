Partial Public Class UM800L
    Inherits System.ComponentModel.Component

#Region "Block Buffer"
    <DebuggerNonUserCode()> _
    Partial Public Class BlockBufferInfo

        Public ReadOnly CRC16 As Integer

        Public Sub New(ByVal iMaximum As Integer, ByVal iLength As Integer, ByVal iCRC16 As Integer)
            Me.Maximum = iMaximum
            Me.Length = iLength
            Me.CRC16 = iCRC16
        End Sub
    End Class
#End Region

#Region "Tag Data Result"
    ''' <summary>
    ''' Holds the outcome of one tag command: the device error code and, for subclasses only, the
    ''' tag's TID text. IsSuccess is computed from the stored code each time it is read, so the two
    ''' always agree.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Error: {ErrorCode}, TID: {TID}")> _
    Public Class TagDataResult : Implements IUM800LCommandResult

        Private ReadOnly m_iErrorCode As UM800LErrorCode
        ''' <summary>
        ''' TID hex, or Nothing when the reply carried none.
        ''' </summary>
        Public ReadOnly TID As String

        ''' <summary>
        ''' Public entry point for a result that carries only a code. The TID is left as Nothing, so
        ''' callers outside the subclass chain cannot attach one.
        ''' </summary>
        Public Sub New(ByVal iErrorCode As UM800LErrorCode)
            Me.New(iErrorCode, Nothing)
        End Sub

        ''' <summary>
        ''' Protected, so only derived results such as TagDataWithHeaderResult can supply a TID
        ''' alongside the code.
        ''' </summary>
        Protected Sub New(ByVal iErrorCode As UM800LErrorCode, ByVal szTID As String)
            Me.m_iErrorCode = iErrorCode
            Me.TID = szTID
        End Sub

        Public ReadOnly Property ErrorCode As UM800LErrorCode Implements IUM800LCommandResult.ErrorCode
            Get
                Return Me.m_iErrorCode
            End Get
        End Property

        Public ReadOnly Property IsSuccess As Boolean Implements IUM800LCommandResult.IsSuccess
            Get
                ' True only when the code equals SUCCESS exactly. Every other value, including
                ' codes not named in the enum, counts as failure.
                Return Me.m_iErrorCode = UM800LErrorCode.SUCCESS
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An error result holds WordCount -1 and no data.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Type: {DataType}, Error: {ErrorCode}, Words: {WordCount}, TID: {TID}")> _
    Public Class TagDataWithHeaderResult : Inherits TagDataResult

        Public ReadOnly DataType As TagDataTypeConstants
        Public ReadOnly WordCount As Integer
        Public ReadOnly Datas As Byte()
        Public ReadOnly XPCHeader As Byte()

        ''' <summary>
        ''' Failure form. The code passed in is kept, the TID stays Nothing, and Datas and XPCHeader
        ''' stay Nothing, so callers must check IsSuccess or WordCount before touching the arrays.
        ''' </summary>
        Public Sub New(ByVal bDataType As TagDataTypeConstants, ByVal iErrorCode As UM800LErrorCode)
            MyBase.New(iErrorCode, Nothing)
            Me.DataType = bDataType
            Me.WordCount = -1
        End Sub

        ''' <summary>
        ''' Success form. The base is always given SUCCESS, so IsSuccess is true whatever the
        ''' arguments are. WordCount is stored as given and is not derived from Datas.Length.
        ''' </summary>
        Public Sub New(ByVal bDataType As TagDataTypeConstants, ByVal iWordCount As Integer, ByVal bDatas As Byte(), ByVal bXPCHeader As Byte(), ByVal szTID As String)
            MyBase.New(UM800LErrorCode.SUCCESS, szTID)
            Me.DataType = bDataType
            Me.WordCount = iWordCount
            ' Arrays are reference types, so Datas and XPCHeader point at the caller's arrays.
            ' Later writes to those arrays show through this result.
            Me.Datas = bDatas
            Me.XPCHeader = bXPCHeader
        End Sub
    End Class
#End Region

#Region "Settings and Infos"
    ''' <summary>
    ''' Pairs the device's active mode with the tag event type it reports, and turns them into the
    ''' byte payload that ToBytes builds.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Mode: {ActiveMode}, TagEventType: {TagEventType}")> _
    Public Class ActiveModeSettings

        Public ReadOnly ActiveMode As ActiveMode
        Public ReadOnly TagEventType As TagEventTypeConstants

        Public Sub New(ByVal iActiveMode As ActiveMode, ByVal iTagEventType As TagEventTypeConstants)
            Me.ActiveMode = iActiveMode
            Me.TagEventType = iTagEventType
        End Sub

        ''' <summary>
        ''' [mode, tag event type], or [mode] alone when the type is Unsupported.
        ''' </summary>
        Public Function ToBytes() As Byte()
            ' CByte converts the enum's numeric value and throws OverflowException for values
            ' outside 0 to 255. For example, a mode whose value is 1 gives {1} here.
            If Me.TagEventType = TagEventTypeConstants.Unsupported Then Return New Byte() {CByte(Me.ActiveMode)}
            ' With a mode valued 1 and an event type valued 5, the payload is {1, 5}. The order is
            ' always mode first.
            Return New Byte() {CByte(Me.ActiveMode), CByte(Me.TagEventType)}
        End Function
    End Class

    ''' <summary>
    ''' One reflected-power reading. The constructor stores the four integers unchanged, with no
    ''' scaling or range check.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Frequency: {FrequencyKHz}, I: {LevelI}, Q: {LevelQ}, G: {GValue}")> _
    Public Class ReflectPowerInfo

        Public ReadOnly FrequencyKHz As Integer
        Public ReadOnly LevelI As Integer
        Public ReadOnly LevelQ As Integer
        Public ReadOnly GValue As Integer

        Public Sub New(ByVal iFrequencyKHz As Integer, ByVal iLevelI As Integer, ByVal iLevelQ As Integer, ByVal iGValue As Integer)
            Me.FrequencyKHz = iFrequencyKHz
            Me.LevelI = iLevelI
            Me.LevelQ = iLevelQ
            Me.GValue = iGValue
        End Sub
    End Class

    ''' <summary>
    ''' One entry of command 221: index, encryption type and data.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Index: {DataIndex}, Crypto: {CryptoType}")> _
    Public Class DeviceData

        Public ReadOnly DataIndex As Byte
        Public ReadOnly CryptoType As DeviceDataEncryptionTypeConstants
        Public ReadOnly Datas As Byte()

        Public Sub New(ByVal bDataIndex As Byte, ByVal bCryptoType As DeviceDataEncryptionTypeConstants, ByVal bDatas As Byte())
            Me.DataIndex = bDataIndex
            Me.CryptoType = bCryptoType
            ' Datas keeps the caller's array, or Nothing, as passed. No copy is taken.
            Me.Datas = bDatas
        End Sub

        ''' <summary>
        ''' Text goes through modByte.StringToBytes (system code page); Nothing or "" gives no data.
        ''' </summary>
        Public Sub New(ByVal bDataIndex As Byte, ByVal bCryptoType As DeviceDataEncryptionTypeConstants, ByVal szData As String)
            Me.New(bDataIndex, bCryptoType, StringToBytes(szData))
        End Sub
    End Class

    ''' <summary>
    ''' Antenna count and the currently selected antenna, stored as given. CurrentAntenna is not
    ''' checked against AntennaCount.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Antennas: {AntennaCount}, Current: {CurrentAntenna}")> _
    Public Class AntennaInfo

        Public ReadOnly AntennaCount As Integer
        Public ReadOnly CurrentAntenna As Integer

        Public Sub New(ByVal iAntennaCount As Integer, ByVal iCurrentAntenna As Integer)
            Me.AntennaCount = iAntennaCount
            Me.CurrentAntenna = iCurrentAntenna
        End Sub
    End Class
#End Region

#Region "GPIO"
    ''' <summary>
    ''' One pin's configuration. Config is the raw byte and is not decoded into fields here.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Pin: {PinNo}, Config: {Config}")> _
    Public Class GPIOConfigItem

        Public ReadOnly PinNo As GPIOPinNoConstants
        Public ReadOnly Config As Byte

        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bConfig As Byte)
            Me.PinNo = bPinNo
            Me.Config = bConfig
        End Sub
    End Class

    ''' <summary>
    ''' A plain List with no added members. Nothing stops the same pin from appearing twice.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class GPIOConfigList : Inherits List(Of GPIOConfigItem)
    End Class

    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Pin: {PinNo}, Status: {Status}")> _
    Public Class GPIOStatus

        Public ReadOnly PinNo As GPIOPinNoConstants
        Public ReadOnly Status As GPIOStatusConstants

        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bStatus As GPIOStatusConstants)
            Me.PinNo = bPinNo
            Me.Status = bStatus
        End Sub
    End Class

    ''' <summary>
    ''' A plain List of pin states with no added members and no uniqueness rule on PinNo.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class GPIOStatusList : Inherits List(Of GPIOStatus)
    End Class

    ''' <summary>
    ''' All pins GPIO0 to GPIO15 from a status word, bit n being pin n.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class GPIOStatusListV2 : Inherits GPIOStatusList

        Public Sub New(ByVal iStatus As Integer)
            ' The loop walks every integer from GPIO0's value to GPIO15's value. Each value in
            ' between yields one entry, and that same value is used as the shift count.
            For iPin As Integer = GPIOPinNoConstants.GPIO0 To GPIOPinNoConstants.GPIO15
                ' Shifting right and masking with 1 leaves 0 or 1 for that bit. For example,
                ' status &H0005 gives 1 for the entries shifted by 0 and 2 and 0 for all others.
                ' Bits above the last shift are ignored.
                Me.Add(New GPIOStatus(iPin, (iStatus >> iPin) And 1))
            Next
        End Sub
    End Class

    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Pin: {PinNo}, Action: {Action}")> _
    Public Class GPIOAction

        Public ReadOnly PinNo As GPIOPinNoConstants
        Public ReadOnly Action As GPIOActionConstants

        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bAction As GPIOActionConstants)
            Me.PinNo = bPinNo
            Me.Action = bAction
        End Sub
    End Class

    ''' <summary>
    ''' The action lasts Timeout ms, then the pin returns to NormalLevel: Low for High or Toggle,
    ''' High for Low.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Pin: {PinNo}, Action: {Action}, Timeout: {Timeout}")> _
    Public Class GPIOTimeoutAction : Inherits GPIOAction

        Public ReadOnly Timeout As Integer
        Public ReadOnly NormalLevel As GPIOStatusConstants

        Public Sub New(ByVal bPinNo As GPIOPinNoConstants, ByVal bAction As GPIOActionConstants, ByVal iTimeout As Integer)
            MyBase.New(bPinNo, bAction)
            ' Stored as given. Zero or negative timeouts are not rejected here.
            Me.Timeout = iTimeout
            Me.NormalLevel = GPIOStatusConstants.Low
            ' Only the Low action flips NormalLevel to High. High, Toggle and any other action
            ' value keep the Low default set just above.
            If bAction = GPIOActionConstants.Low Then Me.NormalLevel = GPIOStatusConstants.High
        End Sub
    End Class
#End Region

#Region "Trigger"
    ''' <summary>
    ''' Which sources feed a trigger. SourceMask is kept as the raw byte, and its bits are not
    ''' decoded here.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Trigger: {TriggerID}, Sources: {SourceMask}")> _
    Public Class TriggerSourceConfigInfo

        Public ReadOnly TriggerID As TriggerIDConstants
        Public ReadOnly SourceMask As Byte

        Public Sub New(ByVal bTriggerID As TriggerIDConstants, ByVal bSourceMask As Byte)
            Me.TriggerID = bTriggerID
            Me.SourceMask = bSourceMask
        End Sub
    End Class

    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Trigger: {TriggerID}, Action: {Action}")> _
    Public Class TriggerAction

        Public ReadOnly TriggerID As TriggerIDConstants
        Public ReadOnly Action As TriggerActionConstants

        Public Sub New(ByVal bTriggerID As TriggerIDConstants, ByVal bAction As TriggerActionConstants)
            Me.TriggerID = bTriggerID
            Me.Action = bAction
        End Sub
    End Class

    ''' <summary>
    ''' The trigger status byte exactly as received, with no decoding.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Status: {Status}")> _
    Public Class TriggerStatus

        Public ReadOnly Status As Byte

        Public Sub New(ByVal bStatus As Byte)
            Me.Status = bStatus
        End Sub
    End Class
#End Region

End Class
