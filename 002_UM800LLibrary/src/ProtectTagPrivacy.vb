Imports System.ComponentModel
Imports System.Reflection

''' <summary>
''' Groups the enums, argument builders and result holders for protect commands. Each argument
''' builder returns a byte array that starts with the header from MakeProtectCommandArgumentHeader.
''' </summary>
<DebuggerNonUserCode()> _
Public Class ProtectTagPrivacy

#Region "ProtectTagOptionConstants"

    Public Enum ProtectTagOptionConstants As Byte
        <Description("Normal Range")> _
        NormalRange = &H0
        <Description("Short Range")> _
        ShortRange = &H1
    End Enum
#End Region

#Region "Protect Methods"
    ''' <summary>
    ''' Designer codes form the high byte of ProtectMethodConstants, and
    ''' ProtectTagResult.ProtectType recovers them by shifting right 8.
    ''' </summary>
    Public Enum ProtectDesignerConstants As Integer
        Gen2 = &H0
        Impinj = &H1
    End Enum

    ''' <summary>
    ''' Each value is designer &lt;&lt; 8 Or a sub-code: Gen2_Untraceable = &amp;H000, Impinj_QT =
    ''' &amp;H100, Impinj_ShortRange = &amp;H101. In VB a shift binds tighter than Or.
    ''' </summary>
    Public Enum ProtectMethodConstants As Integer
        <Description("Gen2 Untraceable")> _
        Gen2_Untraceable = ProtectDesignerConstants.Gen2 << 8
        <Description("Impinj QT")> _
        Impinj_QT = ProtectDesignerConstants.Impinj << 8 Or &H0
        <Description("Impinj Short Range")> _
        Impinj_ShortRange = ProtectDesignerConstants.Impinj << 8 Or &H1
    End Enum

#End Region

#Region "Enum method's result interpretation and common classes"

    ''' <summary>
    ''' Returns the DescriptionAttribute text of the member equal to Value. It falls back to
    ''' Value.ToString() when no named member matches or the member has no attribute; for example,
    ''' an undefined value 5 gives "5".
    ''' </summary>
    Protected Shared Function GetEnumDescription(ByVal oEnumType As Type, _
                                                 ByVal Value As Object) As String

        Dim sDesc As String = Nothing
        Dim sSymbol As String = [Enum].GetName(oEnumType, Value)


        If sSymbol IsNot Nothing Then

            Dim oSymbol As FieldInfo = oEnumType.GetField(sSymbol)
            If oSymbol IsNot Nothing Then

                Dim oAttribute As Object = Attribute.GetCustomAttribute(oSymbol, GetType(DescriptionAttribute))
                If oAttribute IsNot Nothing Then

                    sDesc = CType(oAttribute, DescriptionAttribute).Description

                End If
            End If

        End If

        If sDesc Is Nothing Then
            sDesc = Value.ToString()
        End If

        Return sDesc

    End Function

    ''' <summary>
    ''' Implemented by each argument class. The returned bytes begin with the 3-byte header.
    ''' </summary>
    Public Interface IProtectCommandArgs
        Function GetArgumentBytes() As Byte()
    End Interface

    ''' <summary>
    ''' Builds a zeroed array of iArgumentLength bytes, clamped to 3 to 255 so the length fits in
    ''' byte 0. Bytes 1 and 2 hold the method's high and low byte, and the caller fills the rest.
    ''' Example: Impinj_QT with 6 gives 6, 1, 0, 0, 0, 0.
    ''' </summary>
    Public Shared Function MakeProtectCommandArgumentHeader(ByVal iProtectMethod As ProtectTagPrivacy.ProtectMethodConstants, _
                                                            ByVal iArgumentLength As Integer) As Byte()

        Dim bHeader() As Byte

        If iArgumentLength < 3 Then
            iArgumentLength = 3
        ElseIf iArgumentLength > &HFF Then
            iArgumentLength = &HFF
        End If

        ReDim bHeader(iArgumentLength - 1)
        bHeader(0) = CByte(bHeader.Length())
        bHeader(1) = CByte(CInt(iProtectMethod) >> &H8)
        bHeader(2) = CByte(CInt(iProtectMethod) And &HFF)

        Return bHeader

    End Function

#End Region

#Region "Impinj QT"

    ''' <summary>
    ''' Argument builder for Impinj QT. With a config it encodes a write; without one it encodes a
    ''' read.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class ImpinjQT
        Implements IProtectCommandArgs

        Public Enum WritePersistenceConstants As Byte
            VolatileMemory = &H0
            NonVolatileMemory = &H1
        End Enum

        ''' <summary>
        ''' Bit index inside the option byte: a non-volatile write sets 1 &lt;&lt; 2 = &amp;H04.
        ''' </summary>
        Private Const OPTION_PERSISTENCE_BIT As Integer = &H2

        Public ReadOnly WritePersistence As WritePersistenceConstants
        Public ReadOnly WriteQTConfig As ImpinjQTConfig

        ''' <summary>
        ''' Any persistence other than VolatileMemory is stored as NonVolatileMemory, so only 0 or 1
        ''' is kept.
        ''' </summary>
        Public Sub New(ByVal bWritePersistence As WritePersistenceConstants, _
                       ByVal oWriteQTConfig As ImpinjQTConfig)

            If bWritePersistence <> WritePersistenceConstants.VolatileMemory Then
                bWritePersistence = WritePersistenceConstants.NonVolatileMemory
            End If

            WritePersistence = bWritePersistence
            WriteQTConfig = oWriteQTConfig

        End Sub

        ''' <summary>
        ''' Read form: no config, volatile.
        ''' </summary>
        Public Sub New()
            Me.New(WritePersistenceConstants.VolatileMemory, Nothing)
        End Sub

        Public Function GetArgumentBytes() As Byte() Implements IProtectCommandArgs.GetArgumentBytes

            Dim bArgs() As Byte

            ' Write layout of 6 bytes: the header, the option byte, then the low 16 bits of
            ' QTConfig, high byte first. Example: a non-volatile write of &HC000 gives 6, 1, 0, 4,
            ' &HC0, 0. The read form is the 3-byte header alone.
            If WriteQTConfig IsNot Nothing Then
                'QT Write:
                bArgs = MakeProtectCommandArgumentHeader(ProtectTagPrivacy.ProtectMethodConstants.Impinj_QT, 6)
                Dim bOption As Byte = &H0

                If WritePersistence <> WritePersistenceConstants.VolatileMemory Then
                    bOption = CByte(bOption Or (1 << OPTION_PERSISTENCE_BIT))
                End If

                Dim iQTConfig As Integer = WriteQTConfig.QTConfig

                bArgs(3) = bOption
                bArgs(4) = CByte((iQTConfig >> 8) And &HFF)
                bArgs(5) = CByte(iQTConfig And &HFF)

            Else
                'QT Read;
                bArgs = MakeProtectCommandArgumentHeader(ProtectTagPrivacy.ProtectMethodConstants.Impinj_QT, 3)
            End If

            Return bArgs

        End Function
    End Class

#End Region

#Region "ImpinjQTConfig"

    ''' <summary>
    ''' ImpinjQTConfig shifts these values into bit 15.
    ''' </summary>
    Public Enum ImpinjRangeOptionConstants
        <Description("Normal Range")> _
        NormalRange = &H0
        <Description("Short Range")> _
        ShortRange = &H1
    End Enum

    ''' <summary>
    ''' ImpinjQTConfig shifts these values into bit 14.
    ''' </summary>
    Public Enum ImpinjMemoryProfileConstants

        <Description("Private Memory")> _
        PrivateMemory = 0
        <Description("Public Memory")> _
        PublicMemory = 1
    End Enum

    ''' <summary>
    ''' Wraps a raw QT configuration word. Range and MemoryProfile decode bits 15 and 14, and any
    ''' other bits are kept as given.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class ImpinjQTConfig


#Region "Reserved Bit Masks"

        Private Const RANGE_BIT As Integer = 15
        Private Const MEMORY_BIT As Integer = 14

#End Region

        Public ReadOnly QTConfig As Integer

        Public Sub New(ByVal iQTConfig As Integer)
            QTConfig = iQTConfig
        End Sub

        Public Sub New(ByVal iRange As ImpinjRangeOptionConstants, _
                       ByVal iMemoryProfile As ImpinjMemoryProfileConstants)

            ' Example: ShortRange with PublicMemory gives 1 << 15 Or 1 << 14 = &HC000, and
            ' NormalRange with PrivateMemory gives 0.
            Me.New(CInt(iRange) << ProtectTagPrivacy.ImpinjQTConfig.RANGE_BIT Or (CInt(iMemoryProfile) << ProtectTagPrivacy.ImpinjQTConfig.MEMORY_BIT))
        End Sub

        Public ReadOnly Property Range() As ImpinjRangeOptionConstants
            Get

                Dim iOption As ImpinjRangeOptionConstants = ImpinjRangeOptionConstants.NormalRange
                ' &H8000 is 1 << RANGE_BIT. A word with that bit clear reads as NormalRange.
                If (Me.QTConfig And &H8000) <> 0 Then
                    iOption = ImpinjRangeOptionConstants.ShortRange
                End If

                Return iOption
            End Get

        End Property

        Public ReadOnly Property RangeName() As String
            Get

                Return GetEnumDescription(GetType(ImpinjRangeOptionConstants), Me.Range)

            End Get

        End Property

        Public ReadOnly Property MemoryProfile() As ImpinjMemoryProfileConstants
            Get

                Dim iMemory As ImpinjMemoryProfileConstants = ImpinjMemoryProfileConstants.PrivateMemory
                ' &H4000 is 1 << MEMORY_BIT. A word with that bit clear reads as PrivateMemory.
                If (Me.QTConfig And &H4000) <> 0 Then
                    iMemory = ImpinjMemoryProfileConstants.PublicMemory
                End If
                Return iMemory

            End Get

        End Property

        Public ReadOnly Property MemoryProfileName() As String
            Get

                Return GetEnumDescription(GetType(ImpinjMemoryProfileConstants), Me.MemoryProfile)

            End Get

        End Property
    End Class

#End Region

#Region "Impinj Short Range"
    ''' <summary>
    ''' Argument builder for Impinj short range: 4 bytes, the header followed by the range option.
    ''' </summary>
    <DebuggerNonUserCode()> _
    Public Class ImpinjShortRange
        Implements ProtectTagPrivacy.IProtectCommandArgs

        Public ReadOnly Range As ImpinjRangeOptionConstants

        Public Sub New(ByVal iRange As ImpinjRangeOptionConstants)

            ' Any range other than ShortRange is stored as NormalRange, so byte 3 is 0 or 1.
            ' Example: ShortRange gives 4, 1, 1, 1.
            If iRange <> ImpinjRangeOptionConstants.ShortRange Then
                iRange = ImpinjRangeOptionConstants.NormalRange
            End If

            Me.Range = iRange
        End Sub

        Public ReadOnly Property RangeName() As String
            Get
                Return GetEnumDescription(GetType(ImpinjRangeOptionConstants), _
                                          Me.Range)
            End Get
        End Property

        Public Function GetArgumentBytes() As Byte() Implements IProtectCommandArgs.GetArgumentBytes

            Dim bArgs() As Byte

            bArgs = ProtectTagPrivacy.MakeProtectCommandArgumentHeader(ProtectMethodConstants.Impinj_ShortRange, _
                                                               4)

            bArgs(3) = CByte(Me.Range)

            Return bArgs

        End Function
    End Class

#End Region

#Region "Protect Result Class"

    ''' <summary>
    ''' Result of a protect command, holding the tag and the method used.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Method: {ProtectMethod}, Tag: {ProtectTag}")> _
    Public Class ProtectTagResult

        Public ReadOnly ProtectTag As TagInfo
        Public ReadOnly ProtectMethod As ProtectTagPrivacy.ProtectMethodConstants

        Public Sub New(ByVal oTag As TagInfo, _
                       ByVal iMethod As ProtectTagPrivacy.ProtectMethodConstants)
            Me.ProtectMethod = iMethod
            Me.ProtectTag = oTag
        End Sub

        Public ReadOnly Property ProtectType() As ProtectTagPrivacy.ProtectDesignerConstants

            Get

                ' Example: Impinj_ShortRange &H101 >> 8 = 1, which is Impinj.
                Return CType(CInt(Me.ProtectMethod) >> &H8, _
                             ProtectTagPrivacy.ProtectDesignerConstants)

            End Get

        End Property

        Public ReadOnly Property ProtectMethodName() As String

            Get

                Return ProtectTagPrivacy.GetEnumDescription(GetType(ProtectTagPrivacy.ProtectMethodConstants), _
                                                            Me.ProtectMethod)
            End Get

        End Property

    End Class

    ''' <summary>
    ''' Result that also carries the QT configuration alongside the tag and method.
    ''' </summary>
    <DebuggerNonUserCode()> _
    <DebuggerDisplay("Method: {ProtectMethod}, Tag: {ProtectTag}")> _
    Public Class ProtectTagWithQTConfigResult
        Inherits ProtectTagPrivacy.ProtectTagResult

        Public ReadOnly QTConfig As ImpinjQTConfig

        Public Sub New(ByVal oTag As TagInfo, _
                       ByVal iMethod As ProtectTagPrivacy.ProtectMethodConstants, _
                       ByVal oQTConfig As ImpinjQTConfig)

            MyBase.New(oTag, iMethod)
            Me.QTConfig = oQTConfig

        End Sub

    End Class
#End Region

End Class
