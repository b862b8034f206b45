''' <summary>
''' Holds one UHF channel as a frequency in MHz plus a signed RSSI threshold, and converts it to and
''' from the device's byte layout. The frequency travels as a three-byte kHz integer: register
''' layout is little-endian, other buffers big-endian. A fourth two's-complement byte carries the
''' threshold, and a fifth carries the profile ID for register output with an ID of 0..255.
''' CreateFromBytes decodes either layout. The constructor truncates the frequency to six decimals
''' and clamps the threshold to -128..127. The public ToBytes overloads all route through one
''' private builder.
''' </summary>
<System.Diagnostics.DebuggerDisplay("FrequencyMHz: {FrequencyMHz}, RSSI: {RSSIThreshHold}")> _
<System.Diagnostics.DebuggerNonUserCode()> _
Public Class UHFFrequency
    Public Const MinimumMHz As Double = 840.0
    Public Const MaximumMHz As Double = 960.0

    Public ReadOnly FrequencyMHz As Double
    Public ReadOnly RSSIThreshHold As Integer

    ''' <summary>
    ''' Reinterprets a raw byte as two's complement: values above 127 get the upper bits set, e.g.
    ''' &amp;HF6 (246) becomes -10.
    ''' </summary>
    Private Shared Function SByteToInteger(ByVal bValue As Byte) As Integer ' Change from -128~127 to 0~255
        Dim rValue As Integer = bValue
        If rValue > 127 Then rValue = rValue Or &HFFFFFF80
        Return rValue
    End Function
    ''' <summary>
    ''' Reverses SByteToInteger by adding 256 to negatives, e.g. -10 becomes 246.
    ''' </summary>
    Private Shared Function IntegerToSByte(ByVal iValue As Integer) As Byte     ' Change from 0~255 to -128~127
        If iValue < 0 Then
            iValue += 256
        End If
        Dim rValue As Byte
        Try
            rValue = iValue
        Catch ex As Exception

        End Try
        Return rValue
    End Function
    Public Sub New(ByVal dblFrequencyMHz As Double, ByVal iRSSIThreshHold As Integer)
        ' Int floors, so the value is cut to 1 Hz resolution, e.g. 915.2500009 becomes 915.25.
        dblFrequencyMHz = Int(dblFrequencyMHz * 1000000) / 1000000
        Me.FrequencyMHz = dblFrequencyMHz
        ' Clamping to the signed-byte range keeps RSSIThreshHoldToByte within one byte.
        If iRSSIThreshHold > 127 Then
            iRSSIThreshHold = 127
        ElseIf iRSSIThreshHold < -128 Then
            iRSSIThreshHold = -128
        End If
        Me.RSSIThreshHold = iRSSIThreshHold
    End Sub
    Public Function RSSIThreshHoldToByte() As Byte
        Return IntegerToSByte(RSSIThreshHold)
    End Function
    Public Shared Function CreateFromBytes(ByVal bIsFromRegister As Boolean, ByVal iRSSIThreshHold As Integer, ByVal bBuffer() As Byte, ByVal iOffset As Integer) As UHFFrequency
        Dim dblFrequencyMHz As Double
        ' Read frequency as integer KHz
        Dim iFrequencyKHz As Integer = 0
        Dim I As Integer
        ' Register bytes hold the kHz value low byte first, so reading starts at the highest
        ' offset; e.g. bytes 50 F6 0D give &H0DF650 = 915024 kHz.
        If bIsFromRegister Then
            For I = 2 To 0 Step -1
                iFrequencyKHz = (iFrequencyKHz << 8) Or bBuffer(iOffset + I)
            Next I
        Else
            For I = 0 To 2
                iFrequencyKHz = (iFrequencyKHz << 8) Or bBuffer(iOffset + I)
            Next I
        End If
        ' The / operator is floating-point division, so 915024 kHz becomes exactly 915.024 MHz.
        dblFrequencyMHz = iFrequencyKHz / 1000

        ' Get RSSIThreshHold above FrequencyMHz
        Return New UHFFrequency(dblFrequencyMHz, iRSSIThreshHold)
    End Function
    Public Shared Function CreateFromBytes(ByVal bIsFromRegister As Boolean, ByVal bBuffer() As Byte, ByVal iOffset As Integer) As UHFFrequency
        ' The threshold is the signed byte right after the three frequency bytes, so the buffer
        ' must reach iOffset + 3.
        Dim iRSSIThreshHold As Integer = SByteToInteger(bBuffer(iOffset + 3))
        Return CreateFromBytes(bIsFromRegister, iRSSIThreshHold, bBuffer, iOffset)
    End Function
    ''' <summary>
    ''' The result has five bytes for register output with a profile ID, four when the threshold is
    ''' included, otherwise three; bytes 0..2 always hold the frequency.
    ''' </summary>
    Private Function ToBytes(ByVal bIsBigEndian As Boolean, ByVal bIsForRegister As Boolean, ByVal bIsWithRSSIThreshHold As Boolean, ByVal iProfileID As Integer) As Byte()
        Dim bProfileID As UHFFrequencyList.FrequencyProfileIDConstants
        Dim rByteBuffer() As Byte = Nothing
        Try
            Dim bIsWithProfileID As Boolean = False
            ' Any ID outside 0..255, such as the -1 passed by the boolean overloads, means no
            ' profile byte.
            Select Case iProfileID
                Case 0 To 255   ' 有 ProfileID
                    bProfileID = iProfileID
                    bIsWithProfileID = True
            End Select
            ' The profile byte sits after the threshold, so writing it forces the threshold in as
            ' well.
            If (bIsForRegister) And (bIsWithProfileID <> False) Then
                ReDim rByteBuffer(4)
                bIsWithRSSIThreshHold = True
                rByteBuffer(4) = bProfileID             ' Profile ID (Only when bIsForRegister)
                rByteBuffer(3) = IntegerToSByte(RSSIThreshHold)
            ElseIf bIsWithRSSIThreshHold Then
                ReDim rByteBuffer(3)
                rByteBuffer(3) = IntegerToSByte(RSSIThreshHold)
            Else
                ReDim rByteBuffer(2)
            End If

            ' 主板中频率采用KHz为单位
            Dim iFrequencyKHz As Integer = Me.FrequencyMHz * 1000   ' Sortware Param (In MHz)
            Dim I As Integer
            ' Little-endian register output for 915.25 MHz is 32 F7 0D; every other case writes 0D
            ' F7 32.
            If (bIsForRegister) And (bIsBigEndian = False) Then
                For I = 0 To 2
                    rByteBuffer(I) = iFrequencyKHz And &HFF         ' Frequency LByte (Small-Endian)
                    iFrequencyKHz >>= 8
                Next I
            Else
                For I = 2 To 0 Step -1
                    rByteBuffer(I) = iFrequencyKHz And &HFF         ' Frequency LByte (Big-Endian)
                    iFrequencyKHz >>= 8
                Next I
            End If
        Catch ex As Exception

        End Try
        Return rByteBuffer
    End Function
    Private Function ToBytes(ByVal bIsForRegister As Boolean, ByVal bIsWithRSSIThreshHold As Boolean, ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As Byte()
        Return Me.ToBytes(Not bIsForRegister, bIsForRegister, bIsWithRSSIThreshHold, bProfileID)
    End Function
    ''' <summary>
    ''' Always register layout with threshold, little-endian, plus the profile byte when the ID is
    ''' 0..255.
    ''' </summary>
    Public Function ToBytes(ByVal bProfileID As UHFFrequencyList.FrequencyProfileIDConstants) As Byte()
        Return Me.ToBytes(False, True, True, bProfileID)
    End Function
    ''' <summary>
    ''' Register output becomes little-endian and other output big-endian; the threshold is always
    ''' included and no profile byte is written.
    ''' </summary>
    Public Function ToBytes(ByVal bIsForRegister As Boolean) As Byte()
        Return Me.ToBytes(Not bIsForRegister, bIsForRegister, True, -1)
    End Function
    Public Function ToBytes(ByVal bIsForRegister As Boolean, ByVal bIsWithRSSIThreshHold As Boolean) As Byte()
        Return Me.ToBytes(Not bIsForRegister, bIsForRegister, bIsWithRSSIThreshHold, -1)
    End Function

End Class
