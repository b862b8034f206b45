''' <summary>
''' Base of the device settings classes. A settings enum names every setting by its EEPROM
''' address, and the attributes below, put on its members, tell how the setting is stored.
''' SettingValue reads and writes a setting through the data source on every access; it honours
''' SettingValueInfo (size, byte order, sign), SByteConverter and PairedValueConverter. The
''' other attributes only describe the map.
''' </summary>
<DebuggerNonUserCode()> _
Public MustInherit Class UHFDeviceSettingsBase

#Region "Attributes"
    ''' <summary>
    ''' Size in bytes (1 when absent), default, minimum and maximum value, byte order (big-endian
    ''' when not given) and sign.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field)> _
    Public Class SettingValueInfo : Inherits Attribute
        Public ReadOnly Size As Integer
        Public ReadOnly DefaultValue As Long, Minimum As Long, Maximum As Long
        Public ReadOnly IsBigEndian As Boolean = True
        Public ReadOnly IsSigned As Boolean

        Public Sub New(ByVal iSize As Integer)
            Size = iSize
        End Sub

        Public Sub New(ByVal iSize As Integer, ByVal bIsBigEndian As Boolean)
            Size = iSize : IsBigEndian = bIsBigEndian
        End Sub

        Public Sub New(ByVal iSize As Integer, ByVal lDefault As Long, ByVal lMinimum As Long, ByVal lMaximum As Long)
            Size = iSize : DefaultValue = lDefault : Minimum = lMinimum : Maximum = lMaximum
        End Sub

        Public Sub New(ByVal iSize As Integer, ByVal lDefault As Long, ByVal lMinimum As Long, ByVal lMaximum As Long, ByVal bIsBigEndian As Boolean, ByVal bIsSigned As Boolean)
            MyClass.New(iSize, lDefault, lMinimum, lMaximum)
            IsBigEndian = bIsBigEndian : IsSigned = bIsSigned
        End Sub
    End Class

    ''' <summary>
    ''' The stored bytes are a signed number (two's complement).
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field)> _
    Public Class SByteConverter : Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Field)> _
    Public Class SettingBitValueInfo : Inherits Attribute
        Public ReadOnly BitOffset As Integer, BitLength As Integer

        Public Sub New(ByVal iBitOffset As Integer, ByVal iBitLength As Integer)
            BitOffset = iBitOffset : BitLength = iBitLength
        End Sub
    End Class

    ''' <summary>
    ''' Maps stored codes to values, written "code=value, code=value, …". The first pair is the
    ''' default: an unlisted code reads as its value. A value with no pair is not written.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field)> _
    Public Class PairedValueConverter : Inherits Attribute
        Public ReadOnly Pairs As String

        Public Sub New(ByVal szPairs As String)
            Pairs = szPairs
        End Sub

        Public Function ToValue(ByVal lCode As Long) As Long
            Dim szPairs() As String = Pairs.Split(","c)
            For Each szPair As String In szPairs
                Dim szItem() As String = szPair.Split("="c)
                If CLng(szItem(0).Trim()) = lCode Then Return CLng(szItem(1).Trim())
            Next
            Return CLng(szPairs(0).Split("="c)(1).Trim())
        End Function

        Public Function TryToCode(ByVal lValue As Long, ByRef lCode As Long) As Boolean
            For Each szPair As String In Pairs.Split(","c)
                Dim szItem() As String = szPair.Split("="c)
                If CLng(szItem(1).Trim()) = lValue Then
                    lCode = CLng(szItem(0).Trim())
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

    <AttributeUsage(AttributeTargets.Field)> _
    Public Class StepValueConverter : Inherits Attribute
        Public ReadOnly StepValue As Integer

        Public Sub New(ByVal iStep As Integer)
            StepValue = iStep
        End Sub
    End Class

    ''' <summary>
    ''' Further addresses that hold the rest of the value.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field)> _
    Public Class SettingMergeInfo : Inherits Attribute
        Public ReadOnly Addresses As Integer()

        Public Sub New(ByVal iAddresses As Integer())
            Addresses = iAddresses
        End Sub
    End Class

    ''' <summary>
    ''' A table of Count items of ItemSize bytes each, e.g. (&amp;H46, 3) for 70 channels.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field)> _
    Public Class SettingArrayInfo : Inherits Attribute
        Public ReadOnly Count As Integer, ItemSize As Integer

        Public Sub New(ByVal iCount As Integer, ByVal iItemSize As Integer)
            Count = iCount : ItemSize = iItemSize
        End Sub
    End Class
#End Region

    Private ReadOnly m_oDataSource As DeviceDataSource
    Private ReadOnly m_oSettingsEnumType As Type

    Protected Sub New(ByVal oDataSource As DeviceDataSource, ByVal oSettingsEnumType As Type)
        m_oDataSource = oDataSource
        m_oSettingsEnumType = oSettingsEnumType
    End Sub

    Protected ReadOnly Property DataSource As DeviceDataSource
        Get
            Return m_oDataSource
        End Get
    End Property

    ''' <summary>
    ''' The setting's value at its address. The attributes are found by the member's name, so
    ''' members that share an address (UM910's TRIGGER_A/B_SOURCE) cannot be told apart here.
    ''' </summary>
    Protected Property SettingValue(ByVal oSetting As [Enum]) As Integer
        Get
            Dim oField As Reflection.FieldInfo = m_oSettingsEnumType.GetField(oSetting.ToString())
            Dim oInfo As SettingValueInfo = GetInfo(oField)
            Dim bData() As Byte = m_oDataSource.RegisterBytes(Convert.ToInt32(oSetting), oInfo.Size)
            Dim lValue As Long = 0
            Dim iIndex As Integer

            If Not oInfo.IsBigEndian Then Array.Reverse(bData)
            For iIndex = 0 To (oInfo.Size - 1)
                lValue = (lValue << 8) Or bData(iIndex)
            Next
            If (oInfo.IsSigned OrElse oField.IsDefined(GetType(SByteConverter), False)) AndAlso (lValue >= (1L << (8 * oInfo.Size - 1))) Then
                lValue -= (1L << (8 * oInfo.Size))
            End If

            Dim oPaired As PairedValueConverter = CType(Attribute.GetCustomAttribute(oField, GetType(PairedValueConverter)), PairedValueConverter)
            If (oPaired IsNot Nothing) Then lValue = oPaired.ToValue(lValue)
            Return CInt(lValue)
        End Get
        Set(ByVal iValue As Integer)
            Dim oField As Reflection.FieldInfo = m_oSettingsEnumType.GetField(oSetting.ToString())
            Dim oInfo As SettingValueInfo = GetInfo(oField)
            Dim bData(oInfo.Size - 1) As Byte
            Dim lValue As Long = iValue
            Dim iIndex As Integer

            Dim oPaired As PairedValueConverter = CType(Attribute.GetCustomAttribute(oField, GetType(PairedValueConverter)), PairedValueConverter)
            If (oPaired IsNot Nothing) AndAlso Not oPaired.TryToCode(iValue, lValue) Then Return

            For iIndex = (oInfo.Size - 1) To 0 Step -1
                bData(iIndex) = CByte(lValue And &HFF)
                lValue >>= 8
            Next
            If Not oInfo.IsBigEndian Then Array.Reverse(bData)
            m_oDataSource.RegisterBytes(Convert.ToInt32(oSetting), oInfo.Size) = bData
        End Set
    End Property

    Private Shared Function GetInfo(ByVal oField As Reflection.FieldInfo) As SettingValueInfo
        Dim oInfo As SettingValueInfo = CType(Attribute.GetCustomAttribute(oField, GetType(SettingValueInfo)), SettingValueInfo)
        If (oInfo Is Nothing) Then oInfo = New SettingValueInfo(1)
        Return oInfo
    End Function

End Class
