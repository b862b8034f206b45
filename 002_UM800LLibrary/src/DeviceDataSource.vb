''' <summary>
''' The device's EEPROM image: buffer index = EEPROM address, &amp;HFF = not set. GetEEPROM fills
''' it, the settings classes and the program edit it, and SetEEPROM writes only the bytes that
''' differ from the snapshot. No setter here touches the snapshot; only TakeSnapshot does.
''' </summary>
<DebuggerNonUserCode()> _
Public Class DeviceDataSource

    Private m_bRegisterBuffer() As Byte = New Byte() {}
    Private m_bSnapshotBuffer() As Byte = New Byte() {}

#Region "Buffer"
    ''' <summary>
    ''' Growing keeps the bytes already there and fills the new ones with &amp;HFF.
    ''' </summary>
    Public Property RegisterBufferSize As Integer
        Get
            Return m_bRegisterBuffer.Length
        End Get
        Set(ByVal iSize As Integer)
            Dim iIndex As Integer = m_bRegisterBuffer.Length
            ReDim Preserve m_bRegisterBuffer(iSize - 1)
            For iIndex = iIndex To (iSize - 1)
                m_bRegisterBuffer(iIndex) = &HFF
            Next
        End Set
    End Property

    Public Property RegisterBuffer As Byte()
        Get
            Return m_bRegisterBuffer
        End Get
        Set(ByVal bValue As Byte())
            m_bRegisterBuffer = bValue
        End Set
    End Property

    Public ReadOnly Property SnapshotBuffer As Byte()
        Get
            Return m_bSnapshotBuffer
        End Get
    End Property

    ''' <summary>
    ''' Copies the buffer (a new array), so later edits show up as differences.
    ''' </summary>
    Public Sub TakeSnapshot()
        m_bSnapshotBuffer = CType(m_bRegisterBuffer.Clone(), Byte())
    End Sub
#End Region

#Region "Access"
    Public Property RegisterByte(ByVal iOffset As Integer) As Byte
        Get
            Return m_bRegisterBuffer(iOffset)
        End Get
        Set(ByVal bValue As Byte)
            m_bRegisterBuffer(iOffset) = bValue
        End Set
    End Property

    ''' <summary>
    ''' Get returns a new array of iLength bytes. Set writes exactly the iLength-byte field: a
    ''' longer value is cut, and the rest of the field after a shorter one is filled with &amp;HFF.
    ''' </summary>
    Public Property RegisterBytes(ByVal iOffset As Integer, ByVal iLength As Integer) As Byte()
        Get
            Dim bData(iLength - 1) As Byte
            Array.Copy(m_bRegisterBuffer, iOffset, bData, 0, iLength)
            Return bData
        End Get
        Set(ByVal bValue As Byte())
            Dim iIndex As Integer
            For iIndex = 0 To (iLength - 1)
                If (bValue IsNot Nothing) AndAlso (iIndex < bValue.Length) Then
                    m_bRegisterBuffer(iOffset + iIndex) = bValue(iIndex)
                Else
                    m_bRegisterBuffer(iOffset + iIndex) = &HFF
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' The whole image as hex digits without separators ("0AFF…"), as kept in the settings
    ''' file. Set keeps the image length: it copies as many bytes as both have and leaves the
    ''' rest of the image as it is.
    ''' </summary>
    Public Property RegisterBufferHex As String
        Get
            Return BytesToHex(m_bRegisterBuffer)
        End Get
        Set(ByVal szHex As String)
            Dim bData() As Byte = HexToBytes(szHex)
            If (bData IsNot Nothing) Then
                Array.Copy(bData, m_bRegisterBuffer, Math.Min(bData.Length, m_bRegisterBuffer.Length))
            End If
        End Set
    End Property
#End Region

End Class
