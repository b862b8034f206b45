''' <summary>
''' Pairs a byte array with one of the DataTypeConstants kinds and renders it as hex or text. The
''' string constructor encodes with the system default code page before storing.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode>
<System.Diagnostics.DebuggerDisplay("Type: {DataType}, Data: {ToString()}")>
Public Class TagData

#Region "Initialization"
    Public Sub New(iDataType As DataTypeConstants, bDatas As Byte())
        Me.DataType = iDataType
        Me.Datas = bDatas
    End Sub
    Public Sub New(iDataType As DataTypeConstants, szText As String)
        Me.New(iDataType, GetBytes(szText))
        Return
    End Sub
    Private Shared Function GetBytes(szText As String) As Byte()
        Dim bDatas As Byte() = Nothing
        If szText IsNot Nothing Then
            ' A Nothing string leaves Datas as Nothing, which Length, Hex and Text report as 0 or
            ' Nothing.
            bDatas = System.Text.Encoding.Default.GetBytes(szText)
        End If
        Return bDatas
    End Function
#End Region

#Region "Variables"
    Public ReadOnly DataType As DataTypeConstants
    Public ReadOnly Datas As Byte()
#End Region

#Region "ToString"
    Public Enum DataTypeConstants As Integer
        Reserved = 0
        EPC = 1
        TID = 2
        User = 3
    End Enum

    Public ReadOnly Property Length As Integer
        Get
            Dim iLength As Integer = 0
            Dim bBuffer = Datas
            If bBuffer IsNot Nothing Then iLength = bBuffer.Length
            Return iLength
        End Get
    End Property

    Public ReadOnly Property Hex(szDelimiter As String) As String
        Get
            Dim szHex As String = Nothing
            Dim bDatas = Datas
            If bDatas IsNot Nothing Then
                ' BitConverter joins upper-case pairs with "-", replaced here by the delimiter, so
                ' {0x30,0x41} with ":" gives "30:41".
                szHex = BitConverter.ToString(bDatas).Replace("-", szDelimiter)
            End If
            Return szHex
        End Get
    End Property
    Public ReadOnly Property Hex As String
        Get
            Return Me.Hex("")
        End Get
    End Property
    Public ReadOnly Property Text(oEncoding As System.Text.Encoding) As String
        Get
            Dim szText As String = Nothing
            Dim bDatas = Datas
            If bDatas IsNot Nothing Then
                ' oEncoding is only used when Datas is set.
                szText = oEncoding.GetString(bDatas)
            End If
            Return szText
        End Get
    End Property
    Public ReadOnly Property Text As String
        Get
            Return Me.Text(System.Text.Encoding.Default)
        End Get
    End Property
    Public Overrides Function ToString() As String
        Dim szText As String

        ' Keeps the type name from Object.ToString when Datas is Nothing.
        szText = MyBase.ToString
        Dim bDatas = Me.Datas
        If bDatas IsNot Nothing Then
            Dim iDataLength = bDatas.Length
            Dim bIsText As Boolean = False
            For iIndex = 0 To iDataLength - 1
                Dim bData = bDatas(iIndex)
                ' Only bytes 0x20 to 0x7F count as text, and the first other byte stops the scan.
                ' So {0x41,0x42} shows "AB" and {0x41,0x00} shows "4100". An empty array skips the
                ' loop and yields an empty hex string.
                If &H20 <= bData AndAlso &H7F >= bData Then
                    bIsText = True
                Else
                    bIsText = False
                    Exit For
                End If
            Next
            If bIsText Then
                szText = Me.Text
            Else
                szText = Me.Hex
            End If
        End If

        Return szText
    End Function
#End Region

End Class
