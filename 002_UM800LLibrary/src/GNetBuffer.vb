Option Strict On
''' <summary>
''' One received frame as GNetPlus stores it, without the SOH: [ADDR, FUNC, LEN, DATA…, CRC_H,
''' CRC_L], or the text of a GNet frame. The ByteBuffer members work on all stored bytes; the
''' GNetCopyTo overloads that read values work on the DATA part only.
''' </summary>
<DebuggerNonUserCode()> _
Public Class GNetBuffer
    Inherits ByteBuffer

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Stores bare data as an ACK reply frame with address 0, so the reply-list readers take it
    ''' as a reply (GetRegister keeps its result this way). LEN keeps the low byte of the length.
    ''' </summary>
    Public Sub New(ByVal bData() As Byte)
        Append(New Byte() {0, GNetPlus.GNET_ACK, CByte(bData.Length And &HFF)})
        Append(bData)
        Dim iCRC As Integer = GNetPlus.GNetPlusCRC16(Buffer, 0, GetSize)
        Append(New Byte() {CByte(iCRC >> 8), CByte(iCRC And &HFF)})
    End Sub
    ''' <summary>
    ''' Copies a stored frame.
    ''' </summary>
    Public Sub New(ByVal bData() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer)
        Append(bData, iOffset, iLength)
    End Sub

    ''' <summary>
    ''' The number of DATA bytes: all stored bytes but the header and the CRC.
    ''' </summary>
    Public Function GetDataSize() As Integer
        Return GetSize() - GNetPlus.GNETPACKAGE_HEADER_SIZE
    End Function
    ''' <summary>
    ''' True when fewer bytes are stored than the LEN byte announces.
    ''' </summary>
    Public ReadOnly Property IsLostByte() As Boolean
        Get
            Return GetSize() <= GNetPlus.GNETPACKAGE_LENGTH OrElse GetDataSize() < Buffer(GNetPlus.GNETPACKAGE_LENGTH)
        End Get
    End Property

#Region "GNetCopyTo"
    Private Function GetData() As ByteBuffer
        Dim oData As New ByteBuffer
        If GetDataSize() > 0 Then
            oData.Append(Buffer, GNetPlus.GNETPACKAGE_DATA, GetDataSize())
        End If
        Return oData
    End Function
    Public Function GNetCopyTo(ByRef Value As Byte) As Integer
        Return GetData.CopyTo(Value)
    End Function
    Public Function GNetCopyTo(ByRef Value() As Byte) As Integer
        Return GetData.CopyTo(Value)
    End Function
    ''' <summary>
    ''' The one form that copies every stored byte, not only DATA: GNetPlus uses it to report a
    ''' broken frame or text with its SOH or STX put back in front, at Value(0).
    ''' </summary>
    Public Function GNetCopyTo(ByVal Value() As Byte, ByVal iDestOffset As Integer) As Integer
        Return CopyTo(Value, iDestOffset)
    End Function
    Public Function GNetCopyTo(ByVal Value() As Byte, ByVal iDestOffset As Integer, ByVal iLength As Integer) As Integer
        Return GetData.CopyTo(Value, iDestOffset, iLength)
    End Function
    Public Function GNetCopyTo(ByRef Value As Short) As Integer
        Return GetData.CopyTo(Value)
    End Function
    Public Function GNetCopyTo(ByRef Value As Integer) As Integer
        Return GetData.CopyTo(Value)
    End Function
    Public Function GNetCopyTo(ByRef Value As String) As Integer
        Return GetData.CopyTo(Value)
    End Function
#End Region
End Class
