''' <summary>
''' Converts between text, hexadecimal strings and byte arrays using Encoding.Default. TXTToBytes
''' and HexToBytes parse entered text into bytes. BytesToHex and ByteToHex render bytes for display.
''' LenX measures strings in encoded bytes rather than characters. The functions share no state, and
''' most return Nothing rather than an empty array for null or empty input.
''' </summary>
<System.Diagnostics.DebuggerNonUserCode()> _
Friend Module modByte
    'Convert text data to byte data with esc escape char
    Public Function TXTToBytes(ByVal szData As String) As Byte()
        Dim rByteOut() As Byte = Nothing
        Dim szHex As String = ""
        ' Unescaping works in place on the encoded bytes: escapes only shrink the data, so the
        ' write index iOutIndex never passes the read index iIdx.
        If LenX(szData) > 0 Then
            Dim rByteIn() As Byte = System.Text.Encoding.Default.GetBytes(szData)
            Dim bBackSlash As Boolean = False

            Dim iOutIndex As Integer = LBound(rByteIn)
            Dim iIdx As Integer
            For iIdx = LBound(rByteIn) To UBound(rByteIn)
                If Not bBackSlash Then
                    ' &H5C is the backslash, which opens an escape; nothing is written until the
                    ' escape closes.
                    If rByteIn(iIdx) = &H5C Then
                        bBackSlash = True
                    Else
                        If iIdx <> iOutIndex Then
                            rByteIn(iOutIndex) = rByteIn(iIdx)
                        End If
                        iOutIndex += 1
                    End If
                Else
                    Dim ch As Byte = rByteIn(iIdx)
                    ' Escapes are case-insensitive: \\ gives a backslash, \n gives carriage return
                    ' &H0D, \t gives tab, and any other character is kept without its backslash.
                    Dim chStr As String = Chr(ch)
                    Select Case UCase(chStr)
                        Case "\"
                            ch = &H5C
                            bBackSlash = False
                        Case "N"
                            ch = &HD
                            bBackSlash = False
                        Case "T"
                            ch = &H9
                            bBackSlash = False
                        ' Two hex digits give one byte, e.g. \41 gives &H41; the first digit only
                        ' accumulates in szHex while the escape stays open.
                        Case "0" To "9", "A" To "F"
                            szHex = szHex & chStr
                            If Len(szHex) = 2 Then
                                ch = Val("&H" & szHex)
                                szHex = vbNullString
                                bBackSlash = False
                            Else
                            End If
                        Case Else
                            bBackSlash = False
                    End Select
                    If Not bBackSlash Then
                        ' A single hex digit followed by a non-hex character is flushed first,
                        ' e.g. \4z gives &H04 then z.
                        If szHex <> vbNullString Then
                            rByteIn(iOutIndex) = Val("&H" & Right(szHex, 2))
                            iOutIndex += 1
                            szHex = vbNullString
                        End If
                        rByteIn(iOutIndex) = ch
                        iOutIndex += 1
                    End If
                End If
            Next iIdx

            ' A trailing backslash or unfinished hex digit at the end of input is dropped, because
            ' nothing is emitted while an escape is open.
            If iOutIndex > 0 Then
                ReDim rByteOut(iOutIndex + LBound(rByteIn) - 1)
                Array.Copy(rByteIn, 0, rByteOut, 0, iOutIndex)
            End If
        End If
        Return rByteOut
    End Function
    ''' <summary>
    ''' Counts bytes in the default encoding rather than characters; null gives 0.
    ''' </summary>
    Public Function LenX(ByVal szData As String) As Integer
        Dim iLen As Integer = 0
        If szData IsNot Nothing Then
            iLen = System.Text.Encoding.Default.GetByteCount(szData)
        End If
        Return iLen
    End Function
    'Convert Hexadecimal string to a byte array
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Function HexToBytes(ByVal szHex As String) As Byte()
        Dim rByteBuffer() As Byte = Nothing
        Dim iStrLen As Integer = 0
        If szHex IsNot Nothing Then iStrLen = szHex.Length
        If iStrLen > 0 Then
            ' Padding an odd count with a leading zero makes digits pair from the right, e.g.
            ' "ABC" becomes bytes 0A BC.
            If (iStrLen And 1) = 1 Then
                szHex = "0" & szHex
            End If
            ' Decoded bytes overwrite the same buffer; each output byte consumes two input digits,
            ' so iPos always trails iIdx.
            rByteBuffer = System.Text.Encoding.Default.GetBytes(szHex)
            Dim iByteLen As Integer = rByteBuffer.Length
            Dim iIdx, iPos As Integer
            For iIdx = 0 To iByteLen - 1
                ' A local declared inside a loop keeps its value across iterations, so the left
                ' shift moves the previous digit into the high nibble and the byte width drops
                ' older ones.
                Dim bVal As Byte
                bVal <<= 4
                Select Case rByteBuffer(iIdx)
                    Case &H30 To &H39            ' 0-9
                        bVal = bVal Or (rByteBuffer(iIdx) - &H30)
                    Case &H41 To &H46            ' A-F
                        bVal = bVal Or (rByteBuffer(iIdx) - &H41 + 10)
                    Case &H61 To &H66            ' a-f
                        bVal = bVal Or (rByteBuffer(iIdx) - &H61 + 10)
                    ' Any non-hex character stops parsing but keeps completed bytes, e.g. "12 345"
                    ' yields only &H12.
                    Case Else       ' Error
                        Exit For
                End Select
                ' An odd index marks the second digit of a pair, completing one byte.
                If (iIdx And 1) Then
                    rByteBuffer(iPos) = bVal
                    iPos += 1
                End If
            Next iIdx
            ' iPos is tested as a Boolean: zero completed bytes gives Nothing, otherwise the
            ' buffer is trimmed to the decoded length.
            If iPos Then
                ReDim Preserve rByteBuffer(iPos - 1)
            Else
                rByteBuffer = Nothing
            End If
        End If
        Return rByteBuffer
    End Function
    ''' <summary>
    ''' Invalid, empty or null hex gives Nothing rather than an empty string.
    ''' </summary>
    Public Function HexToString(ByVal szHex As String) As String
        Dim rStr As String = Nothing
        Dim rByteBuffer() As Byte
        rByteBuffer = HexToBytes(szHex)
        If rByteBuffer IsNot Nothing Then
            rStr = System.Text.Encoding.Default.GetString(rByteBuffer, 0, rByteBuffer.Length)
        End If
        Return rStr
    End Function

    ''' <summary>
    ''' A null array leaves the function's default return value of 0.
    ''' </summary>
    Public Function BytesSize(ByVal bData() As Byte) As Integer
        If bData IsNot Nothing Then
            BytesSize = bData.Length
        End If
    End Function
    ''' <summary>
    ''' Always uppercase and two digits, e.g. 10 gives "0A".
    ''' </summary>
    Public Function ByteToHex(ByVal bData As Byte) As String
        ' Convert a byte to a string of hexadecimal characters
        Return (bData.ToString("X")).PadLeft(2, "0"c)
    End Function
    Public Function BytesToHex(ByVal bData() As Byte, Optional ByVal Delimiter As String = Nothing) As String
        ' Convert an array of bytes to a string of hexadecimal characters
        Dim szHex As String = Nothing
        Try
            ' BitConverter separates bytes with "-", which is swapped for Delimiter; a Nothing
            ' delimiter removes them. For example, {&H0A, &HFF} gives "0AFF", or "0A FF" with " ".
            ' A null array throws inside the Try, so Nothing is returned.
            szHex = System.BitConverter.ToString(bData).Replace("-", Delimiter)
        Catch ex As Exception

        End Try
        Return szHex
    End Function
    Public Function BytesToString(ByVal bData() As Byte) As String
        Dim rStr As String = Nothing
        If bData IsNot Nothing Then
            rStr = System.Text.Encoding.Default.GetString(bData, 0, bData.Length)
        End If
        Return rStr
    End Function
    ' Converts String into array of bytes
    Public Function StringToBytes(ByVal szData As String) As Byte()

        Dim Bytes() As Byte = Nothing
        ' Null or empty text gives Nothing rather than an empty array.
        If (LenX(szData) > 0) Then
            Bytes = System.Text.Encoding.Default.GetBytes(szData)
        End If
        Return Bytes
    End Function
End Module
