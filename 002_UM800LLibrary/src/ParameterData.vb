' Builds a packet's parameter bytes by appending integers, words, strings and raw arrays into a
' growable buffer, then hands them out as a copy. The buffer can hold more capacity than content,
' and m_iLength marks where the content ends. Every append goes through Datas_RequestCapacity,
' which grows the buffer and cuts the request to what Maximum still allows, raising the overflow
' flag when bytes are dropped. Public members lock on the instance, so appends and reads from
' several threads do not interleave.
Option Strict On
Option Explicit On
Imports System.BitConverter
Imports System.Collections
Imports System.Text

''' <summary>
''' packet parameter data provider
''' </summary>
''' <remarks></remarks>
<DebuggerNonUserCode(), _
 DebuggerDisplay("Maximum: {Maximum}, Length: {Length}")> _
Partial Public Class ParameterData : Implements IEnumerable(Of Byte)

    ''' <summary>
    ''' Slack added on each growth, so a run of small appends does not reallocate every time; the
    ''' slack is still capped by Maximum.
    ''' </summary>
    Private Const DATAS_PRE_ALLOCATE_LENGTH As Integer = 32

    ''' <summary>
    ''' Zero means unbounded; the constructor turns a negative value into zero.
    ''' </summary>
    Public Readonly Maximum As Integer

    ''' <summary>
    ''' Its length is capacity and may exceed m_iLength; only the first m_iLength bytes are content.
    ''' </summary>
    Private m_bDatas() As Byte
    Private m_iLength As Integer
    ''' <summary>
    ''' Set when any append was cut short by Maximum; only Clear resets it.
    ''' </summary>
    Private m_bHasBufferOverflowed As Boolean

    ''' <summary>
    ''' Nothing makes AddString(String) fall back to Encoding.Default; the constructors leave it
    ''' Nothing.
    ''' </summary>
    Protected m_oEncoding As Encoding

    Public Sub New()
        Me.New(0, Nothing)
    End Sub

    Public Sub New(ByVal iMaximum As Integer)
        Me.New(iMaximum, Nothing)
    End Sub

    Public Sub New(ByVal iMaximum As Integer, ByVal ParamArray bParameterDatas() As Byte)

        If (0 > iMaximum) Then iMaximum = 0
        Me.Maximum = iMaximum
        m_iLength = 0
        m_bDatas = Nothing
        m_oEncoding = Nothing
        m_bHasBufferOverflowed = False
        ' Runs after Maximum is set, so initial data is capped too: New(4, 1, 2, 3, 4, 5, 6) keeps
        ' 1 to 4 and marks overflow.
        If (Not bParameterDatas Is Nothing) Then Me.AddBytes(bParameterDatas)

    End Sub

    Public Sub New(ByVal ParamArray bParameterDatas() As Byte)
        Me.New(0, bParameterDatas)
    End Sub
    ''' <summary>
    ''' Enumerates a fresh copy from ToBytes, so bytes added later are not seen by a running
    ''' enumeration. With no bytes it enumerates an empty array, as ToBytes gives Nothing.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Byte) Implements System.Collections.Generic.IEnumerable(Of Byte).GetEnumerator
        Return CType(If(Me.ToBytes, New Byte() {}), IEnumerable(Of Byte)).GetEnumerator
    End Function
    Private Function GetIEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return CType(If(Me.ToBytes, New Byte() {}), IEnumerable(Of Byte)).GetEnumerator
    End Function

    Public Overridable ReadOnly Property HasBufferOverflowed() As Boolean
        Get
            Return m_bHasBufferOverflowed
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes only inside the current content: an offset out of range reads 0, and a
    ''' write to it is ignored, so the indexer never grows the buffer.
    ''' </summary>
    Default Public Overridable Property Bytes(ByVal iOffset As Integer) As Byte
        Get
            Dim nReturns As Byte

            nReturns = 0
            If (0 <= iOffset) Then
                SyncLock Me
                    If (Not m_bDatas Is Nothing) Then
                        Dim iLength As Integer

                        iLength = m_bDatas.Length
                        ' Capacity can exceed the content because of pre-allocation, so the bound
                        ' is the smaller of the two.
                        If (iLength > m_iLength) Then iLength = m_iLength
                        If (iOffset < iLength) Then
                            nReturns = m_bDatas(iOffset)
                        End If
                    End If
                End SyncLock
            End If
            Return nReturns
        End Get
        Set(ByVal Value As Byte)
            If (0 <= iOffset) Then
                SyncLock Me
                    If (Not m_bDatas Is Nothing) Then
                        Dim iLength As Integer

                        iLength = m_bDatas.Length
                        If (iLength > m_iLength) Then iLength = m_iLength
                        If (iOffset < iLength) Then
                            m_bDatas(iOffset) = Value
                        End If
                    End If
                End SyncLock
            End If
        End Set
    End Property

    Public Overridable ReadOnly Property Length() As Integer
        Get
            Dim iReturns As Integer

            iReturns = 0
            SyncLock Me
                If (Not m_bDatas Is Nothing) Then
                    iReturns = m_bDatas.Length
                    If (iReturns > m_iLength) Then iReturns = m_iLength
                End If
            End SyncLock
            Return iReturns
        End Get
    End Property

    Public Overridable Function ToBytes() As Byte()
        Return Me.ToBytes(0, 0, 0)
    End Function
    ''' <summary>
    ''' Returns a new array with iHeaderLength zero bytes, then the body, then iFooterLength zero
    ''' bytes. A positive iBodyMaximumLength truncates the body. Example: 3 content bytes with
    ''' header 2 and footer 1 give a 6-byte array whose body fills indexes 2 to 4. The result is
    ''' Nothing when the total is zero.
    ''' </summary>
    Public Overridable Function ToBytes(ByVal iHeaderLength As Integer, ByVal iBodyMaximumLength As Integer, ByVal iFooterLength As Integer) As Byte()
        Dim iBodyLength, iTotalLength As Integer
        Dim bReturns() As Byte

        bReturns = Nothing

        If (0 > iHeaderLength) Then iHeaderLength = 0
        If (0 > iFooterLength) Then iFooterLength = 0
        SyncLock Me
            iBodyLength = 0
            If (0 < m_iLength) AndAlso (Not m_bDatas Is Nothing) Then
                iBodyLength = m_iLength
                If (m_bDatas.Length < iBodyLength) Then iBodyLength = m_bDatas.Length
            End If
            If (0 < iBodyMaximumLength) AndAlso (iBodyLength > iBodyMaximumLength) Then iBodyLength = iBodyMaximumLength
            iTotalLength = iHeaderLength + iBodyLength + iFooterLength

            If (0 < iTotalLength) Then
                ReDim bReturns(iTotalLength - 1)
                If (Not m_bDatas Is Nothing) AndAlso (0 < iBodyLength) Then
                    Array.Copy(m_bDatas, 0, bReturns, iHeaderLength, iBodyLength)
                End If
            End If
        End SyncLock
        Return bReturns

    End Function

    ''' <summary>
    ''' Copies content from its start into bDatas at iOffset. The count is bounded by a positive
    ''' iMaximumLength and by the room left in bDatas, and that count is returned. Example: 10
    ''' bytes, a destination of 8 and offset 5 copy 3 bytes.
    ''' </summary>
    Public Overridable Function CopyTo(ByVal bDatas() As Byte, ByVal iOffset As Integer, ByVal iMaximumLength As Integer) As Integer

        Dim iLength As Integer

        iLength = 0
        If (Not bDatas Is Nothing) AndAlso (Not m_bDatas Is Nothing) Then
            SyncLock Me
                Dim iDataLength As Integer

                iDataLength = m_iLength
                If (0 < iMaximumLength) AndAlso (iDataLength > iMaximumLength) Then
                    iDataLength = iMaximumLength
                End If

                iLength = iDataLength
                If (iOffset + iDataLength > bDatas.Length) Then
                    iLength = bDatas.Length - iOffset
                    If (0 > iLength) Then iLength = 0
                End If
                If (iLength > m_iLength) Then iLength = m_iLength
                If (0 < iLength) Then
                    Array.Copy(m_bDatas, 0, bDatas, iOffset, iLength)
                End If
            End SyncLock
        End If
        Return iLength

    End Function

    ''' <summary>
    ''' The buffer is zeroed but keeps its capacity for reuse.
    ''' </summary>
    Public Overridable Sub Clear()
        SyncLock Me
            m_iLength = 0
            m_bHasBufferOverflowed = False
            If (Not m_bDatas Is Nothing) Then
                Array.Clear(m_bDatas, 0, m_bDatas.Length)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Caller must hold the lock. It returns how many of iLength bytes may be written and ensures
    ''' capacity for them, growing to the needed size plus the 32 bytes of slack, capped at Maximum.
    ''' Example: Maximum 10, content 8, request 5 gives size 13, cut to 10, overflow set, and 2 is
    ''' returned. Without a maximum, an empty buffer asked for 4 grows to 36.
    ''' </summary>
    Private Function Datas_RequestCapacity(ByVal iLength As Integer) As Integer

        Dim iSize As Integer

        iSize = m_iLength + iLength
        If (0 < Me.Maximum) AndAlso (Me.Maximum < iSize) Then
            iSize = Me.Maximum
            If (0 < iLength) Then
                m_bHasBufferOverflowed = True ' buffer over flowed
                Dim iAvailable As Integer = iSize - m_iLength
                ' Already full, so nothing more fits, though the flag is still raised.
                If (0 >= iAvailable) Then
                    iLength = 0
                ElseIf (iAvailable < iLength) Then
                    iLength = iAvailable
                End If
            End If
        End If

        If (m_bDatas Is Nothing) OrElse (m_bDatas.Length < iSize) Then
            iSize = iSize + DATAS_PRE_ALLOCATE_LENGTH
            If (0 < Me.Maximum) AndAlso (Me.Maximum < iSize) Then iSize = Me.Maximum

            If (m_bDatas Is Nothing) OrElse (m_bDatas.Length < iSize) Then
                ReDim Preserve m_bDatas(iSize - 1)
            End If
        End If

        Return iLength

    End Function

    ''' <summary>
    ''' Writes bData iRepeatLength times, or fewer if capped; a count of zero or less writes
    ''' nothing.
    ''' </summary>
    Public Overridable Function AddBytes(ByVal bData As Byte, ByVal iRepeatLength As Integer) As ParameterData
        SyncLock Me
            Dim iLength As Integer

            iLength = Datas_RequestCapacity(iRepeatLength)
            Do Until (0 >= iLength)
                m_bDatas(m_iLength) = bData
                m_iLength += 1
                iLength -= 1
            Loop
        End SyncLock
        Return Me
    End Function

    ''' <summary>
    ''' Adds the whole array; Nothing adds nothing.
    ''' </summary>
    Public Overridable Function AddBytes(ByVal bDatas() As Byte) As ParameterData
        Return Me.AddBytes(bDatas, 0, 0)
    End Function

    ''' <summary>
    ''' Normalises the range: a negative offset becomes 0, an offset past the end adds nothing, and
    ''' a length of 0 or one that runs past the end takes the rest of the array. Example: a 5-byte
    ''' array at offset 2 with length 10 adds 3 bytes. A negative length adds nothing.
    ''' </summary>
    Public Overridable Function AddBytes(ByVal bDatas() As Byte, ByVal iOffset As Integer, ByVal iLength As Integer) As ParameterData
        If (Not bDatas Is Nothing) Then
            If (0 > iOffset) Then iOffset = 0
            If (bDatas.Length < iOffset) Then
                iOffset = 0
                iLength = 0
            ElseIf ((0 = iLength) OrElse (iOffset + iLength > bDatas.Length)) Then
                iLength = bDatas.Length - iOffset
                If (0 > iLength) Then
                    iOffset = 0
                    iLength = 0
                End If
            End If

            If (0 < iLength) Then
                SyncLock Me
                    iLength = Datas_RequestCapacity(iLength)
                    If (1 = iLength) Then
                        m_bDatas(m_iLength) = bDatas(iOffset)
                        m_iLength += 1
                    ElseIf (1 < iLength) Then
                        Array.Copy(bDatas, iOffset, m_bDatas, m_iLength, iLength)
                        m_iLength += iLength
                    End If
                End SyncLock
            End If
        End If
        Return Me
    End Function

    ''' <summary>
    ''' When the buffer is full the byte is dropped, and only HasBufferOverflowed shows it.
    ''' </summary>
    Public Overridable Function AddByte(ByVal bData As Byte) As ParameterData
        SyncLock Me
            If (1 <= Datas_RequestCapacity(1)) Then
                m_bDatas(m_iLength) = bData
                m_iLength += 1
            End If
        End SyncLock
        Return Me
    End Function

    ''' <summary>
    ''' Appends the low 16 bits of iData, low byte first. Big-endian swaps them: &amp;H1234 becomes
    ''' &amp;H123412, so the loop writes 12 then 34. Under Maximum only the granted bytes are
    ''' written, which may be one or none.
    ''' </summary>
    Public Overridable Function AddWord(ByVal iData As Integer, ByVal bIsBigEndian As Boolean) As ParameterData
        SyncLock Me
            Dim iLength As Integer

            iLength = Datas_RequestCapacity(2)

            If (bIsBigEndian) Then iData = (iData << 8) Or ((iData >> 8) And &HFFI)
            Do Until (0 >= iLength)
                m_bDatas(m_iLength) = CByte(iData And &HFFI)
                m_iLength += 1
                iLength -= 1
                iData = iData >> 8
            Loop
        End SyncLock

        Return Me

    End Function

    Public Overridable Function AddShort(ByVal nData As Short) As ParameterData

        Dim bData() As Byte

        ' BitConverter emits the host's byte order, so these single-argument overloads follow
        ' BitConverter.IsLittleEndian.
        bData = BitConverter.GetBytes(nData)
        Return Me.AddBytes(bData)

    End Function

    Public Overridable Function AddShort(ByVal nData As Short, ByVal bIsBigEndian As Boolean) As ParameterData

        Dim bData() As Byte

        bData = BitConverter.GetBytes(nData)
        ' Reversing flips the host order, which gives big-endian on a little-endian host.
        If (bIsBigEndian) Then Array.Reverse(bData)
        Return Me.AddBytes(bData)

    End Function

    Public Overridable Function AddInteger(ByVal iData As Integer) As ParameterData

        Dim bData() As Byte

        bData = BitConverter.GetBytes(iData)
        Return Me.AddBytes(bData)

    End Function

    Public Overridable Function AddInteger(ByVal iData As Integer, ByVal bIsBigEndian As Boolean) As ParameterData

        Dim bData() As Byte

        bData = BitConverter.GetBytes(iData)
        If (bIsBigEndian) Then Array.Reverse(bData)
        Return Me.AddBytes(bData)

    End Function

    Public Overridable Function AddLong(ByVal lData As Long) As ParameterData

        Dim bData() As Byte

        bData = BitConverter.GetBytes(lData)
        Return Me.AddBytes(bData)

    End Function

    Public Overridable Function AddLong(ByVal lData As Long, ByVal bIsBigEndian As Boolean) As ParameterData

        Dim bData() As Byte

        bData = BitConverter.GetBytes(lData)
        If (bIsBigEndian) Then Array.Reverse(bData)
        Return Me.AddBytes(bData)

    End Function

    Public Overridable Function AddString(ByVal szData As String) As ParameterData
        Return Me.AddString(szData, Me.m_oEncoding)
    End Function
    Public Overridable Function AddString(ByVal szData As String, ByVal oEncoding As Encoding) As ParameterData

        Dim bData() As Byte

        bData = Nothing
        ' A Nothing string adds nothing, since AddBytes ignores Nothing; an empty string encodes
        ' to an empty array and also adds nothing.
        If (Not szData Is Nothing) Then
            If (oEncoding Is Nothing) Then
                oEncoding = Encoding.Default
            End If
            bData = oEncoding.GetBytes(szData)
        End If
        Return Me.AddBytes(bData)

    End Function

End Class
