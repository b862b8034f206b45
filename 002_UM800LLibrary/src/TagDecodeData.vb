''' <summary>
''' Adds a decoded item kind to BytesData. The factories repeat the base range checks and byte copy,
''' then build through a private constructor so each item carries its DataTypeConstants value.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode>
Public Class TagDecodeData
    Inherits BytesData

#Region "Initialization"
    Shared Function GetDecodeData(iDataType As TagDecodeInfo.DataTypeConstants, bIsBigEndian As Boolean, bBytes As Byte(), iByteOffset As Integer, iBitLength As Integer) As TagDecodeData
        Dim oTag As TagDecodeData = Nothing
        If bBytes IsNot Nothing AndAlso 0 < iBitLength Then
            ' 20 bits need 3 bytes; a zero bit length or a range past the array end gives Nothing.
            Dim iDataByteLength = (iBitLength + 7) >> 3
            If bBytes.Length >= iByteOffset + iDataByteLength Then
                Dim bDatas = New Byte(0 To iDataByteLength - 1) {}
                Array.Copy(bBytes, iByteOffset, bDatas, 0, iDataByteLength)
                oTag = New TagDecodeData(iDataType, bIsBigEndian, bDatas, iBitLength)
            End If
        End If
        Return oTag
    End Function
    Shared Function GetDecodeData(iDataType As TagDecodeInfo.DataTypeConstants, bIsBigEndian As Boolean, bBytes As Byte()) As TagDecodeData
        Dim oTag As TagDecodeData = Nothing
        If bBytes IsNot Nothing Then
            Dim iBytes = bBytes.Length
            oTag = GetDecodeData(iDataType, bIsBigEndian, bBytes, 0, iBytes << 3)
        End If
        Return oTag
    End Function
    Private Sub New(iDataType As Integer, bIsBigEndian As Boolean, bBytes As Byte(), iBitLength As Integer)
        MyBase.New(bIsBigEndian, bBytes, iBitLength)
        ' The Integer is cast back unchanged, so a value with no matching enum member keeps its
        ' number.
        DataType = CType(iDataType, TagDecodeInfo.DataTypeConstants)
    End Sub
#End Region

#Region "Variables"
    Public ReadOnly DataType As TagDecodeInfo.DataTypeConstants
#End Region

End Class
