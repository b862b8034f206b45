Option Strict On
''' <summary>
''' A growing byte queue: bytes are appended at the end and taken from the front. The stored
''' bytes always begin at Buffer(LBound), and LBound is 0. CopyTo reads without removing; Take
''' removes what it returns. Each returns the number of bytes, 0 when the buffer is empty.
''' Short and Integer values are read little-endian, zero-filled when fewer bytes are stored.
''' </summary>
<DebuggerNonUserCode()> _
Public Class ByteBuffer
    Private m_bBuffer(15) As Byte
    Private m_iSize As Integer

#Region "Size and storage"
    ''' <summary>
    ''' The storage itself; it can be longer than Size.
    ''' </summary>
    Public ReadOnly Property Buffer() As Byte()
        Get
            Return m_bBuffer
        End Get
    End Property
    Public ReadOnly Property LBound() As Integer
        Get
            Return 0
        End Get
    End Property
    Public ReadOnly Property Size() As Integer
        Get
            Return m_iSize
        End Get
    End Property
    Public Function GetSize() As Integer
        Return m_iSize
    End Function
    Public Sub Clear()
        m_iSize = 0
    End Sub
    ''' <summary>
    ''' Replaces the content with iSize zero bytes, for the caller to fill through Buffer from
    ''' LBound.
    ''' </summary>
    Public Sub AllocMem(ByVal iSize As Integer)
        m_iSize = 0
        Append(New Byte(iSize - 1) {})
    End Sub
#End Region

#Region "Append"
    Public Sub Append(ByVal bData As Byte)
        Reserve(1)
        m_bBuffer(m_iSize) = bData
        m_iSize += 1
    End Sub
    Public Sub Append(ByVal bData() As Byte)
        Append(bData, 0, bData.Length)
    End Sub
    Public Sub Append(ByVal bData() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer)
        Reserve(iLength)
        Array.Copy(bData, iOffset, m_bBuffer, m_iSize, iLength)
        m_iSize += iLength
    End Sub
    Private Sub Reserve(ByVal iLength As Integer)
        If m_iSize + iLength > m_bBuffer.Length Then
            ReDim Preserve m_bBuffer(Math.Max(m_bBuffer.Length * 2, m_iSize + iLength) - 1)
        End If
    End Sub
#End Region

#Region "Take"
    ''' <summary>
    ''' Removes up to iLength bytes from the front into bData at iOffset.
    ''' </summary>
    Public Function Take(ByVal bData() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As Integer
        Return Remove(CopyTo(bData, iOffset, iLength))
    End Function
    Public Function Take(ByRef bData As Byte) As Integer
        Return Remove(CopyTo(bData))
    End Function
    ''' <summary>
    ''' Removes everything into a new array; bData is Nothing when the buffer was empty.
    ''' </summary>
    Public Function Take(ByRef bData() As Byte) As Integer
        bData = Nothing
        Return Remove(CopyTo(bData))
    End Function
    Private Function Remove(ByVal iCount As Integer) As Integer
        m_iSize -= iCount
        Array.Copy(m_bBuffer, iCount, m_bBuffer, 0, m_iSize)
        Return iCount
    End Function
#End Region

#Region "CopyTo"
    Public Function CopyTo(ByRef Value As Byte) As Integer
        If m_iSize > 0 Then
            Value = m_bBuffer(0)
            Return 1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Copies iLength bytes (-1 or more than stored: all) into Value from iDestOffset. A Value of
    ''' Nothing is allocated to iDestOffset plus the count, and stays Nothing when nothing is
    ''' stored.
    ''' </summary>
    Public Function CopyTo(ByRef Value() As Byte, Optional ByVal iDestOffset As Integer = 0, Optional ByVal iLength As Integer = -1) As Integer
        Dim iCount As Integer = m_iSize
        If iLength >= 0 AndAlso iLength < iCount Then
            iCount = iLength
        End If
        If iCount > 0 Then
            If Value Is Nothing Then
                ReDim Value(iDestOffset + iCount - 1)
            End If
            Array.Copy(m_bBuffer, 0, Value, iDestOffset, iCount)
        End If
        Return iCount
    End Function
    Public Function CopyTo(ByRef Value As Short) As Integer
        Dim bData(1) As Byte
        Dim iCount As Integer = CopyTo(bData, 0, bData.Length)
        If iCount > 0 Then
            Value = BitConverter.ToInt16(bData, 0)
        End If
        Return iCount
    End Function
    Public Function CopyTo(ByRef Value As Integer) As Integer
        Dim bData(3) As Byte
        Dim iCount As Integer = CopyTo(bData, 0, bData.Length)
        If iCount > 0 Then
            Value = BitConverter.ToInt32(bData, 0)
        End If
        Return iCount
    End Function
    ''' <summary>
    ''' Decodes every stored byte with the default encoding, as GNetPlus does for its strings.
    ''' </summary>
    Public Function CopyTo(ByRef Value As String) As Integer
        Dim bData() As Byte = Nothing
        Dim iCount As Integer = CopyTo(bData)
        If iCount > 0 Then
            Value = BytesToString(bData)
        End If
        Return iCount
    End Function
#End Region
End Class
