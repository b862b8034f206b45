''' <summary>
''' Tag data (commands 128/129) and the block buffer with block write (&amp;H73) against the stand-in,
''' whose first tag is EPC1 (TID E28011052000A1B2C3D4E5F6, user bank 00 11 22 … FF).
''' </summary>
Public Class TagDataTests

    ''' <summary>
    ''' Runs tag data commands and block writes against a fresh StandIn in each test, so no write
    ''' reaches the shared fixture. Data with a header is written and read back together with the
    ''' tag's TID, and a reader whose tag file is empty reports GEN2_CANNOT_ACCESS_TAG. A 48-word
    ''' user bank is read without a TID, and BlockBuffer with BlockWrite merges direct and buffered
    ''' words into user memory.
    ''' </summary>
    Private Const TID1 As String = "E28011052000A1B2C3D4E5F6"

    <Fact>
    Public Sub TagDataIsWrittenAndReadBackWithTheTIDAndANoTagReadCarriesItsErrorCode()
        Using s As New StandIn(), u As UM800L = s.Connect()
            Dim bData As Byte() = {1, 2, 3, 4, 5}
            Assert.Equal(TID1, u.WriteTagData(UM800L.TagDataTypeConstants.DataWithHeader, bData).TID)
            Dim oRead As UM800L.TagDataWithHeaderResult = DirectCast(u.ReadTagData(UM800L.TagDataTypeConstants.DataWithHeader), UM800L.TagDataWithHeaderResult)
            Assert.Equal(bData, oRead.Datas)
            ' Five bytes need three 16-bit words, so WordCount rounds the odd byte up.
            Assert.Equal(3, oRead.WordCount)
            Assert.Equal(TID1, oRead.TID)
        End Using
        Dim szNoTags As String = IO.Path.GetTempFileName()
        Using s As New StandIn("--tags", szNoTags), u As UM800L = s.Connect()
            Assert.Equal(UM800L.UM800LErrorCode.GEN2_CANNOT_ACCESS_TAG, u.ReadTagData(UM800L.TagDataTypeConstants.Barcode).ErrorCode)
        End Using
        IO.File.Delete(szNoTags)
    End Sub

    <Fact>
    Public Sub DataWithHeaderOf48WordsIsReadWithItsXPCHeaderAndNoTID()
        Dim bData As Byte() = Enumerable.Range(1, 96).Select(Function(i) CByte(i)).ToArray()
        Dim szTags As String = IO.Path.GetTempFileName()
        ' The user bank starts with the two bytes 01 60 ahead of the 96 data bytes, and the read
        ' must return only those 96 bytes as 48 words.
        IO.File.WriteAllText(szTags, $"epc={UM800LTests.EPC1} tid={TID1} user=0160{BitConverter.ToString(bData).Replace("-", "")}")
        Using s As New StandIn("--tags", szTags), u As UM800L = s.Connect()
            Dim oRead As UM800L.TagDataWithHeaderResult = DirectCast(u.ReadTagDataEx(UM800L.TagDataTypeConstants.DataWithHeader), UM800L.TagDataWithHeaderResult)
            Assert.Equal(UM800L.UM800LErrorCode.SUCCESS, oRead.ErrorCode)
            Assert.Equal(bData, oRead.Datas)
            Assert.Equal(48, oRead.WordCount)
            Assert.Equal(New Byte(2) {}, oRead.XPCHeader)
            Assert.Null(oRead.TID)
        End Using
        IO.File.Delete(szTags)
    End Sub

    <Fact>
    Public Sub BlockWriteWritesItsOwnAndBufferedWordsThatReadBackAndARefusedBlockCarriesItsErrorCode()
        Using s As New StandIn(), u As UM800L = s.Connect()
            Assert.True(u.BlockBuffer({1, 2, 3, 4, 5, 6, 7, 8}).IsSuccess)
            Dim oWrite As UM800L.BlockWriteResult = u.BlockWrite(Nothing, UM800LTests.EPC1, 0, New UM800L.BlockWriteBufferData(Gen2.MemBank.User, 0, {9, 9}), New UM800L.BlockWriteBufferData(Gen2.MemBank.User, 4, 3, 1))
            Assert.True(oWrite.IsSuccess)
            Assert.Equal(4, oWrite.StartWordAddress)
            ' Traced: word 0 takes 9 9, words 1 to 3 keep 22 33 44 55 66 77, and words 4 to 6 take
            ' buffer words 1 to 3 (bytes 3 to 8), so the first buffer word, 1 2, is not written.
            Assert.Equal(New Byte() {9, 9, &H22, &H33, &H44, &H55, &H66, &H77, 3, 4, 5, 6, 7, 8}, u.MultiReadTag(Nothing, UM800LTests.EPC1, New Gen2.MemBankData(Gen2.MemBank.User, 0, 7)).Single().BankDatas)
            Assert.Equal(UM800L.UM800LErrorCode.GEN2_MEMORY_LOCK, u.BlockWrite(Gen2.MemBank.TID, 0, {1, 2}).ErrorCode)
        End Using
    End Sub

End Class
