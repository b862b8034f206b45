Option Strict On

''' <summary>
''' tag serial number block was graph by application
''' </summary>
''' <remarks></remarks>
<DebuggerNonUserCode()> _
Public Class TagSerialNumber : Inherits BytesData

    ''' <summary>
    ''' read as string, Or number is recommending in 12 digigs 
    ''' </summary>
    ''' <remarks></remarks>
    Public Readonly IsString As Boolean

    ''' <summary>
    ''' Copies endianness, bytes and bit length from oData, which must not be Nothing;
    ''' GetSerialNumber checks that.
    ''' </summary>
    Private Sub New(ByVal bIsString As Boolean, ByVal oData As BytesData)
        MyBase.New(oData.IsBigEndian, oData.Bytes, oData.BitLength)
        Me.IsString = bIsString
    End Sub

    ''' <summary>
    ''' In string mode the text is parsed as a decimal integer. Text that does not parse, or
    ''' overflows Long, yields 0.
    ''' </summary>
    Public Overrides Function ToLong() As Long
        Dim lReturns As Long
        If (Me.IsString) Then
            lReturns = 0L
            Dim szSerialNumber As String = MyBase.ToString()
            If (Not Long.TryParse(szSerialNumber, lReturns)) Then
                lReturns = 0L
            End If
        Else
            lReturns = MyBase.ToLong()
        End If
        Return lReturns
    End Function

    ''' <summary>
    ''' In number mode the value is shown as a decimal integer, not hex.
    ''' </summary>
    Public Overrides Function ToString() As String
        If (Me.IsString) Then
            Return MyBase.ToString
        Else
            Return MyBase.ToLong.ToString
        End If
    End Function

    ''' <summary>
    ''' resolve the serial number data
    ''' </summary>
    ''' <param name="bIsString">identity read as string or number</param>
    ''' <param name="bBytes">raw data</param>
    ''' <param name="iByteOffset">start reading offset</param>
    ''' <param name="iBitLength">reading length in bits</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSerialNumber(ByVal bIsString As Boolean, ByVal bBytes() As Byte, ByVal iByteOffset As Integer, ByVal iBitLength As Integer) As TagSerialNumber

        ' Always reads big-endian.
        Return TagSerialNumber.GetSerialNumber(bIsString, BytesData.GetBytesData(True, bBytes, iByteOffset, iBitLength))

    End Function

    ''' <summary>
    ''' Returns Nothing when oData is Nothing.
    ''' </summary>
    Public Shared Function GetSerialNumber(ByVal bIsString As Boolean, ByVal oData As BytesData) As TagSerialNumber

        Dim oReturns As TagSerialNumber
        oReturns = Nothing
        If (Not oData Is Nothing) Then
            oReturns = New TagSerialNumber(bIsString, oData)
        End If
        Return oReturns

    End Function

End Class
