''' <summary>
''' Tag privacy, direct Gen2 commands and extra commands against the stand-in reader. Tags as in
''' UM800LTests: EPC1 (access password 0, user bank 00 11 22 … FF), EPC2 (access 87654321).
''' </summary>
<Collection("Device")>
Public Class TagPrivacyTests

    ''' <summary>
    ''' Runs tag privacy, direct Gen2 and extra commands. Tests that change a tag open their own
    ''' StandIn, while the direct read and the extra command reuse the shared fixture passed in
    ''' through the constructor. An ImpinjQT built with no arguments is used to read the tag's QT
    ''' configuration back, so each write can be checked by a read that follows it.
    ''' </summary>
    Private ReadOnly F As SharedStandIn

    Public Sub New(ByVal oFixture As SharedStandIn)
        F = oFixture
    End Sub

    <Fact>
    Public Sub TheShortRangeOptionIsKeptByTheTag()
        Using s As New StandIn(), u As UM800L = s.Connect()
            Dim oResult As ProtectTagPrivacy.ProtectTagResult = u.ProtectTagPrivacy("00000000", UM800LTests.EPC1, ProtectTagPrivacy.ProtectTagOptionConstants.ShortRange)
            Assert.Equal(ProtectTagPrivacy.ProtectMethodConstants.Impinj_ShortRange, oResult.ProtectMethod)
            Assert.Equal(UM800LTests.EPC1, oResult.ProtectTag.EPCHex)
            Dim oQT = Assert.IsType(Of ProtectTagPrivacy.ProtectTagWithQTConfigResult)(u.ProtectTagPrivacy("00000000", UM800LTests.EPC1, New ProtectTagPrivacy.ImpinjQT()))
            Assert.Equal(ProtectTagPrivacy.ImpinjRangeOptionConstants.ShortRange, oQT.QTConfig.Range)
            Dim oWrite As New ProtectTagPrivacy.ImpinjQT(0, New ProtectTagPrivacy.ImpinjQTConfig(ProtectTagPrivacy.ImpinjRangeOptionConstants.NormalRange, ProtectTagPrivacy.ImpinjMemoryProfileConstants.PublicMemory))
            Assert.NotNull(u.ProtectTagPrivacy("00000000", UM800LTests.EPC1, oWrite))
            ' The read after the write reports PublicMemory, the profile oWrite carried, so the
            ' tag kept it.
            oQT = u.ProtectTagPrivacy("00000000", UM800LTests.EPC1, New ProtectTagPrivacy.ImpinjQT())
            Assert.Equal(ProtectTagPrivacy.ImpinjMemoryProfileConstants.PublicMemory, oQT.QTConfig.MemoryProfile)
        End Using
    End Sub

    <Fact>
    Public Sub UntraceableTagNeedsTheAccessPasswordAndInventoryShowsTheShorterEPC()
        Using s As New StandIn(), u As UM800L = s.Connect()
            Dim oHide As New Gen2.UntraceableInfo(False, True, 4, Gen2.UntraceableHideTIDConstants.All, False, Gen2.UntraceableRangeConstants.Normal)
            Assert.False(u.UntraceableTag("11111111", UM800LTests.EPC2, oHide))
            Assert.Equal(UM800L.UM800LErrorCode.GEN2_ACCESS, u.LastErrorCode)
            Assert.True(u.UntraceableTag("87654321", UM800LTests.EPC2, oHide))
            ' With 4 as the third UntraceableInfo argument, EPC2's PC word 3000 (6 EPC words)
            ' shows as 2000 with only its first 4 words, 300833B2DDD90140.
            Assert.Equal({UM800LTests.EPC1, "2000300833B2DDD90140"}, u.InventoryTags().Select(Function(t) t.EPCHex))
            ' With the TID hidden through UntraceableHideTIDConstants.All, a two-word TID read of
            ' the shortened tag is expected to fail with GEN2_MEMOORY_OVERRUN.
            Assert.Equal(UM800L.UM800LErrorCode.GEN2_MEMOORY_OVERRUN, u.MultiReadTag(Nothing, "2000300833B2DDD90140", New Gen2.MemBankData(Gen2.MemBank.TID, 0, 2)).Single().ErrorCode)
        End Using
    End Sub

    <Fact>
    Public Sub ADirectGen2ReadReturnsTheTagsWords()
        Using u As UM800L = F.Connect()
            ' Gen2 Read, 26 bits: C2, bank 3 (User), word pointer 1 (EBV), 2 words.
            Dim bWords(3) As Byte
            Assert.True(u.DirectGen2Command("00000000", UM800LTests.EPC1, UM800L.DirectGen2CommandCode.CommandWithCRC, 32, 26, {&HC2, &HC0, &H40, &H80}, bWords, 0, 4))
            ' The four reply bytes are two words starting at word pointer 1, which hold 22 33 and
            ' 44 55 of EPC1's user bank.
            Assert.Equal(New Byte() {&H22, &H33, &H44, &H55}, bWords)
        End Using
    End Sub

    <Fact>
    Public Sub AnExtraCommandIsAcknowledgedForWiFiAndRefusedForAnUnknownModule()
        Using u As UM800L = F.Connect()
            Assert.True(u.ExtraCommand(UM800L.ExtraIdConstants.WiFi, "AT+CWMODE?"))
            ' An id cast from 7 is refused: the call returns False and sets LastErrorCode to
            ' PARAMETER.
            Assert.False(u.ExtraCommand(CType(7, UM800L.ExtraIdConstants), "AT"))
            Assert.Equal(UM800L.UM800LErrorCode.PARAMETER, u.LastErrorCode)
        End Using
    End Sub

End Class
