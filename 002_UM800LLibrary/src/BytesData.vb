''' <summary>
''' Holds a copied run of bytes with a bit length and a byte-order flag, and turns it into hex, text
''' or a 64-bit integer. The shared factories check the range and copy just enough bytes to cover
''' the bits. They then call the protected constructor, which subclasses reuse.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode>
Public Class BytesData

#Region "Initialization"
    Shared Function GetBytesData(bIsBitEndian As Boolean, bBytes As Byte(), iByteOffset As Integer, iBitLength As Integer) As BytesData
        Dim oBytesData As BytesData = Nothing
        If bBytes IsNot Nothing AndAlso 0 < iBitLength Then
            ' Bits round up to whole bytes, so 12 bits need (12+7)>>3 = 2 bytes; a range running
            ' past the array end gives Nothing.
            Dim iDataByteLength = (iBitLength + 7) >> 3
            If bBytes.Length >= iByteOffset + iDataByteLength Then
                Dim bDatas = New Byte(0 To iDataByteLength - 1) {}
                Array.Copy(bBytes, iByteOffset, bDatas, 0, iDataByteLength)
                oBytesData = New BytesData(bIsBitEndian, bDatas, iBitLength)
            End If
        End If
        Return oBytesData
    End Function
    Shared Function GetBytesData(bIsBitEndian As Boolean, bBytes As Byte()) As BytesData
        Dim oBytesData As BytesData = Nothing
        If bBytes IsNot Nothing Then
            ' Covers the whole array; an empty array gives bit length 0 and so Nothing.
            oBytesData = GetBytesData(bIsBitEndian, bBytes, 0, bBytes.Length << 3)
        End If
        Return oBytesData
    End Function
    Protected Sub New(bIsBigEndian As Boolean, bBytes As Byte(), iBitLength As Integer)
        Dim iByteLength As Integer = 0
        If bBytes IsNot Nothing Then iByteLength = bBytes.Length
        If 0 < iBitLength Then
            Dim iMaxBitLength = iByteLength << 3
            ' A positive bit length is capped at the bytes held, so 20 bits over 2 bytes become
            ' 16; zero or negative lengths are kept as given.
            If 0 >= iBitLength OrElse iMaxBitLength < iBitLength Then
                iBitLength = iMaxBitLength
            End If
        End If
        Bytes = bBytes
        BitLength = iBitLength
        IsBigEndian = bIsBigEndian
    End Sub
#End Region

#Region "Variables"
    Public ReadOnly Bytes As Byte()
    Public ReadOnly BitLength As Integer
    Public ReadOnly IsBigEndian As Boolean
#End Region

#Region "Additional Info"
    Public ReadOnly Property ByteLength As Integer
        Get
            Dim iBytes As Integer = 0
            Dim bBuffer = Bytes
            If bBuffer IsNot Nothing Then
                iBytes = bBuffer.Length
            End If
            Return iBytes
        End Get
    End Property
#End Region

#Region "ToString"
    Public Function ToHexString() As String
        ' Upper-case pairs with no separators, so {0x0A,0xFF} gives "0AFF"; Bytes must be set.
        Return BitConverter.ToString(Bytes).Replace("-", "")
    End Function
    Public Overridable Function ToLong() As Long
        Dim iValue As Long

        Dim bBuffer = Bytes
        If bBuffer IsNot Nothing Then
            ' Works on a clone so Bytes keeps its order after the reverse below.
            bBuffer = DirectCast(bBuffer.Clone, Byte())
            If IsBigEndian Then
                'Big Endian
                Array.Reverse(bBuffer)
            End If
            ' Pads with zeros or cuts to 8 bytes. BitLength is ignored and whole bytes count, so
            ' big-endian {01,02} becomes {02,01,0,...} and reads as 258 on a little-endian
            ' platform.
            ReDim Preserve bBuffer(0 To 7)
            iValue = BitConverter.ToInt64(bBuffer, 0)
        End If

        Return iValue
    End Function
    Public Overrides Function ToString() As String
        Return System.Text.Encoding.Default.GetString(Bytes)
    End Function
#End Region

End Class
