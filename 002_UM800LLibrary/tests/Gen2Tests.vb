''' <summary>
''' Decoding of the PC word (Gen2.EPCInfo) and of the XTID segments of a class E2 TID
''' (Gen2.TIDInfo). The TIDs start as the stand-in's first tag, E2801105 with XTID header
''' 2000 (a 6-byte serial number), with more header bits and segments added.
''' </summary>
Public Class Gen2Tests

    Private Const EPC_WORDS As String = "300833B2DDD9014000000000"
    Private Const TID_SERIAL As String = "A1B2C3D4E5F6"

    <Fact>
    Public Sub AClearToggleBitMeansGS1AndASetOneCarriesTheAFI()
        Dim oGS1 As New Gen2.EPCInfo("3000" & EPC_WORDS)
        Assert.True(oGS1.IsGS1EPCglobalApplication)
        Assert.Equal(0, oGS1.AFI)
        Dim oISO As New Gen2.EPCInfo("31A2" & EPC_WORDS)
        Assert.False(oISO.IsGS1EPCglobalApplication)
        Assert.Equal(&HA2, oISO.AFI)
    End Sub

    <Fact>
    Public Sub OnlyHeaderBit12AnnouncesTheOptionalCommandWord()
        ' Bit 11: the 8-byte block-write/block-erase segment follows the serial number.
        Dim oBlock As Gen2.TIDInfo = CType("E28011052800" & TID_SERIAL & "0000000200000004", Gen2.TIDInfo)
        Assert.True(oBlock.IsValidTID)
        Assert.Null(oBlock.OptionalCommands)
        Assert.Equal(4, oBlock.BlcokWriteInfo.MaxBlockSize)
        Assert.Equal(2, oBlock.BlcokEraseInfo.MaxBlockSize)
        ' Bit 10: the user-memory word follows the serial number.
        Dim oUser As Gen2.TIDInfo = CType("E28011052400" & TID_SERIAL & "0020", Gen2.TIDInfo)
        Assert.True(oUser.IsValidTID)
        Assert.Null(oUser.OptionalCommands)
        Assert.Equal(&H20, oUser.UserMemoryWordSize)
    End Sub

    <Fact>
    Public Sub TheUserMemoryWordGivesBothTheUserMemoryAndThePermaLockBlockSize()
        ' Bit 12 and bit 10: optional-command word 101F, then user-memory word 0420.
        Dim oTID As Gen2.TIDInfo = CType("E28011053400" & TID_SERIAL & "101F0420", Gen2.TIDInfo)
        Assert.True(oTID.IsValidTID)
        Assert.True(oTID.OptionalCommands.IsBlockPermaLockSupport)
        Assert.Equal(&H20, oTID.UserMemoryWordSize)
        Assert.Equal(4, oTID.BlockPermaLockBlockWordSize)
    End Sub

End Class
