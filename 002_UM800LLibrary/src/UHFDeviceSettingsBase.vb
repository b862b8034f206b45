''' <summary>
''' Base of the device settings classes. A settings enum names every setting by its EEPROM
''' address, and attributes on its members tell how the setting is stored. SettingValue reads and
''' writes a setting through the data source on every access, big-endian; it honours the size of
''' SettingValueInfo, SByteConverter and PairedValueConverter. The other attributes and arguments
''' only let UM910DeviceSettings' map compile: nothing reads them.
''' </summary>
<DebuggerNonUserCode()> _
Public MustInherit Class UHFDeviceSettingsBase

#Region "Attributes"
    ''' <summary>
    ''' Size in bytes (1 when absent).
    ''' </summary>
    Public Class SettingValueInfo : Inherits Attribute
        Public ReadOnly Size As Integer

        Public Sub New(ByVal iSize As Integer)
            Size = iSize
        End Sub

        Public Sub New(ByVal iSize As Integer, ByVal bIsBigEndian As Boolean)
            Size = iSize
        End Sub

        Public Sub New(ByVal iSize As Integer, ByVal lDefault As Long, ByVal lMinimum As Long, ByVal lMaximum As Long)
            Size = iSize
        End Sub

        Public Sub New(ByVal iSize As Integer, ByVal lDefault As Long, ByVal lMinimum As Long, ByVal lMaximum As Long, ByVal bIsBigEndian As Boolean, ByVal bIsSigned As Boolean)
            Size = iSize
        End Sub
    End Class

    ''' <summary>
    ''' The stored byte is signed (two's complement).
    ''' </summary>
    Public Class SByteConverter : Inherits Attribute
    End Class

    Public Class SettingBitValueInfo : Inherits Attribute
        Public Sub New(ByVal iBitOffset As Integer, ByVal iBitLength As Integer)
        End Sub
    End Class

    ''' <summary>
    ''' Maps stored codes to values, written "code=value, code=value, …". The first pair is the
    ''' default: an unlisted code reads as its value. A value with no pair is not written.
    ''' </summary>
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

    Public Class StepValueConverter : Inherits Attribute
        Public Sub New(ByVal iStep As Integer)
        End Sub
    End Class

    Public Class SettingMergeInfo : Inherits Attribute
        Public Sub New(ByVal iAddresses As Integer())
        End Sub
    End Class

    Public Class SettingArrayInfo : Inherits Attribute
        Public Sub New(ByVal iCount As Integer, ByVal iItemSize As Integer)
        End Sub
    End Class
#End Region

    Protected ReadOnly DataSource As DeviceDataSource

    ''' <summary>
    ''' SettingValue finds the attributes through the setting's own enum type.
    ''' </summary>
    Protected Sub New(ByVal oDataSource As DeviceDataSource, ByVal oSettingsEnumType As Type)
        DataSource = oDataSource
    End Sub

    Protected Property SettingValue(ByVal oSetting As [Enum]) As Integer
        Get
            Dim oField As Reflection.FieldInfo = oSetting.GetType().GetField(oSetting.ToString())
            Dim lValue As Long = 0

            For Each bData As Byte In DataSource.RegisterBytes(Convert.ToInt32(oSetting), GetSize(oField))
                lValue = (lValue << 8) Or bData
            Next
            If oField.IsDefined(GetType(SByteConverter), False) AndAlso (lValue > &H7F) Then lValue -= &H100

            Dim oPaired As PairedValueConverter = CType(Attribute.GetCustomAttribute(oField, GetType(PairedValueConverter)), PairedValueConverter)
            If (oPaired IsNot Nothing) Then lValue = oPaired.ToValue(lValue)
            Return CInt(lValue)
        End Get
        Set(ByVal iValue As Integer)
            Dim oField As Reflection.FieldInfo = oSetting.GetType().GetField(oSetting.ToString())
            Dim bData(GetSize(oField) - 1) As Byte
            Dim lValue As Long = iValue
            Dim iIndex As Integer

            Dim oPaired As PairedValueConverter = CType(Attribute.GetCustomAttribute(oField, GetType(PairedValueConverter)), PairedValueConverter)
            If (oPaired IsNot Nothing) AndAlso Not oPaired.TryToCode(iValue, lValue) Then Return

            For iIndex = (bData.Length - 1) To 0 Step -1
                bData(iIndex) = CByte(lValue And &HFF)
                lValue >>= 8
            Next
            DataSource.RegisterBytes(Convert.ToInt32(oSetting), bData.Length) = bData
        End Set
    End Property

    Private Shared Function GetSize(ByVal oField As Reflection.FieldInfo) As Integer
        Dim oInfo As SettingValueInfo = CType(Attribute.GetCustomAttribute(oField, GetType(SettingValueInfo)), SettingValueInfo)
        If (oInfo Is Nothing) Then Return 1
        Return oInfo.Size
    End Function

End Class
