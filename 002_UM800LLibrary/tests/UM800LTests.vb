Imports UM800LLibrary.UM800L

''' <summary>
''' The library's public jobs against the stand-in reader, as a caller uses them. Tags of the
''' stand-in: EPC1 (access password 0, user bank 00 11 22 … FF) and EPC2 (kill 12345678, access
''' 87654321, EPC bank and both passwords locked).
''' </summary>
<Collection("Device")>
Public Class UM800LTests

    ''' <summary>
    ''' Drives the public UM800L API end to end over TCP against StandIn processes. Most tests that
    ''' change the reader's EEPROM, tags or radio settings start their own StandIn. The others reuse
    ''' the shared fixture of the "Device" collection through F, whose image and tags stay as
    ''' SharedStandIn sets them up. ReadImage and AutoModeTags are shared helpers, and AutoModeTags
    ''' leaves the reader in Command mode whatever happens. A few tests build a GNetPlus link
    ''' directly or call a non-public parser by reflection.
    ''' </summary>
    Friend Const EPC1 As String = "3000E2E3E4E5E6E7E8E9EAEBECED"
    Friend Const EPC2 As String = "3000300833B2DDD9014000000002"
    Private ReadOnly F As SharedStandIn

    Public Sub New(ByVal oFixture As SharedStandIn)
        F = oFixture
    End Sub

    ''' <summary>
    ''' Sizes the buffer to UM800LDeviceSettings.ReservedLength, the length SharedStandIn.Image is
    ''' built with, so the whole image is fetched and can be compared byte for byte.
    ''' </summary>
    Private Shared Function ReadImage(ByVal oReader As UM800L) As DeviceDataSource
        Dim oSource As New DeviceDataSource With {.RegisterBufferSize = UM800LDeviceSettings.ReservedLength}
        Assert.True(oReader.GetEEPROM(oSource))
        Return oSource
    End Function

#Region "Ports, device check, device info"
    <Fact>
    Public Sub PortsListTheSettingsTCPPortAndConnectPassesTheDeviceCheck()
        Using u As New UM800L("HID")
            ' Builds the name list by index, as a caller would, from NumberOfCommPorts and
            ' EnumCommPort(i).
            Dim szPorts As String() = Enumerable.Range(0, u.NumberOfCommPorts()).Select(Function(i) u.EnumCommPort(i)).ToArray()
            ' The expected order lists the serial ports first, then the TCP port that
            ' SharedStandIn put into UM800L_TCP_PORTS.
            Assert.Equal(IO.Ports.SerialPort.GetPortNames().Concat({F.Port}), szPorts)
            u.Timeout = 3000
            Assert.True(u.Connect(F.Port, "AUTO"))
            Assert.True(u.PortOpen)
        End Using
    End Sub

    <Fact>
    Public Sub ThePortInfoListRightAfterCountingIsTheCountedOne()
        Using u As New UM800L("HID")
            Dim szPorts As String() = Enumerable.Range(0, u.NumberOfCommPorts()).Select(Function(i) u.EnumCommPort(i)).ToArray()
            ' Called right after NumberOfCommPorts, the no-argument EnumCommPort must list the
            ' same names, in the same order, as the indexed calls.
            Assert.Equal(szPorts, u.EnumCommPort().Select(Function(o) o.PortName))
        End Using
    End Sub

    <Fact>
    Public Sub AReaderThatAnswersTheChallengeWronglyIsRefused()
        ' A StandIn started with a different key answers the connect-time challenge wrongly, so
        ' Connect must return False and leave PortOpen False.
        Using s As New StandIn("--key", "ROM-X0000"), u As New UM800L("HID")
            u.Timeout = 3000
            Assert.False(u.Connect(s.Port, "AUTO"))
            Assert.False(u.PortOpen)
        End Using
    End Sub

    <Fact>
    Public Sub DeviceInfoHoldsTheReadersTexts()
        Using u As UM800L = F.Connect()
            Dim oInfo As DeviceInfo = u.GetDeviceInfo()
            ' ROMNumber is the leading part of the firmware version text checked next.
            Assert.Equal("ROM-T0800", oInfo.ROMNumber)
            Assert.Equal("ROM-T0800 V1.00", u.GetFirmwareVersion())
            Assert.Equal("NR800 stand-in HW1.0", u.GetHardwareVersion())
        End Using
    End Sub
#End Region

#Region "GNetPlus link: addressed commands, text commands, raw input"
    <Fact>
    Public Sub ACommandObjectGoesOutWithItsAddress()
        Using u As UM800L = F.Connect()
            Dim bSent As Byte() = Nothing
            ' The monitor handler keeps the last outgoing frame, and byte 1 of that frame is where
            ' the test expects the command object's address, 5.
            AddHandler u.GNetPlus.OnMonitor, Sub(sender, iType, iEvent, bBuffer) If iEvent = GNetPlus.CommMonitorEventConstants.comEvOutput Then bSent = bBuffer
            Assert.True(u.GNetPlus.QueryEx(New GNetPlus.GNetPlusCommand(5, &H10, 0)))
            Assert.Equal(CByte(5), bSent(1))
        End Using
    End Sub

    <Fact>
    Public Sub ATextCommandGetsItsReplyWithTextEventsOff()
        ' A loopback peer: the text command comes back as its reply.
        Dim oListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' Port 0 lets the system pick a free port, and the background task echoes every received
        ' byte straight back, so the text reply equals the text command.
        oListener.Start()
        Threading.Tasks.Task.Run(Sub()
                                     Using c As Net.Sockets.TcpClient = oListener.AcceptTcpClient()
                                         c.GetStream().CopyTo(c.GetStream())
                                     End Using
                                 End Sub)
        Using g As New GNetPlus(New TCPClientComm)
            g.PortName = "127.0.0.1:" & CType(oListener.LocalEndpoint, Net.IPEndPoint).Port
            g.PortOpen = True
            g.GNetEvent = GNetPlus.GNetEventConstants.GNetEvent_GNetPlus
            Assert.Equal("VER", g.SendGNetCMD("VER"))
        End Using
        oListener.Stop()
    End Sub

    <Fact>
    Public Sub ReceivedRawBytesRaiseOnCommReceive()
        Using u As UM800L = F.Connect()
            Dim oEvents As New List(Of IMSComm.CommEventConstants)
            ' The handler records CommEvent each time OnComm fires, so the loop below can wait for
            ' comEvReceive among any other events.
            AddHandler u.GNetPlus.OnComm, Sub(sender) oEvents.Add(u.GNetPlus.CommEvent)
            ' With events off every received byte is also kept for Read and Input.
            u.GNetPlus.GNetEvent = GNetPlus.GNetEventConstants.GNetEvent_None
            Assert.True(u.GNetPlus.Query(CByte(&H10), CByte(0)))
            Dim oWatch As Stopwatch = Stopwatch.StartNew()
            ' Polls every 10 ms for at most 3 s and calls DoEvents, so events queued on the
            ' message loop can run before the assert.
            While Not oEvents.Contains(IMSComm.CommEventConstants.comEvReceive) AndAlso oWatch.ElapsedMilliseconds < 3000
                Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
            Assert.Contains(IMSComm.CommEventConstants.comEvReceive, oEvents)
        End Using
    End Sub

    <Fact>
    Public Sub TextInputWithNothingBufferedIsEmpty()
        Using g As New GNetPlus()
            g.InputMode = IMSComm.InputModeConstants.comInputModeText
            ' With nothing received, text-mode Input must give an empty string; Assert.Equal with
            ' "" fails on Nothing.
            Assert.Equal("", g.Input)
        End Using
    End Sub
#End Region

#Region "Active mode, EEPROM, registers"
    <Fact>
    Public Sub ActiveModeIsSetAndRead()
        Using u As UM800L = F.Connect()
            Try
                Assert.True(u.SetActiveMode(ActiveMode.Auto))
                Assert.Equal(ActiveMode.Auto, u.GetActiveMode().ActiveMode)
                Assert.Equal(ActiveMode.Command, u.SetActiveMode(ActiveMode.Command, TagEventTypeConstants.GNetPlusWithTID).ActiveMode)
                Assert.Equal(TagEventTypeConstants.GNetPlusWithTID, u.GetActiveMode().TagEventType)
                Assert.True(u.IsTagEventTypeSupported)
            Finally
                ' Puts the shared reader back in Command mode with plain GNetPlus tag events even
                ' if an assert fails, so later tests on the fixture are not left in Auto mode or
                ' with TID events.
                u.SetActiveMode(ActiveMode.Command, TagEventTypeConstants.GNetPlus)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub EEPROMImageAndSingleBytesAreRead()
        Using u As UM800L = F.Connect()
            Assert.Equal(SharedStandIn.Image, ReadImage(u).RegisterBuffer)
            Dim b As Byte
            ' The single-byte overload fills b through its ByRef argument; the expected value is
            ' Image(&H123), which is &H123 * 7 And &HFF = &HF5.
            Assert.True(u.GetEEPROM(&H123, b))
            Assert.Equal(SharedStandIn.Image(&H123), b)
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedReadLengthIsHalvedUntilItIsAccepted()
        Using s As New StandIn("--eeprom", SharedStandIn.ImageFile, "--max-read", "20"), u As UM800L = s.Connect()
            ' This StandIn refuses reads longer than 20 bytes, so the 100-byte request can succeed
            ' only after halving past 50 and 25 to a length under 20, and the result must still be
            ' the full 100 bytes from &H30.
            Assert.Equal(SharedStandIn.Image.Skip(&H30).Take(100), u.GetEEPROM(&H30, 100))
        End Using
    End Sub

    <Fact>
    Public Sub SetEEPROMWritesTheChangedRunsAndCommits()
        Using s As New StandIn(), u As UM800L = s.Connect()
            Dim oSource As DeviceDataSource = ReadImage(u)
            ' Written behind the image's back: 102 sits between two changes, 110 changes nowhere.
            Assert.True(u.SetEEPROM(&H102, CByte(&H5A)) AndAlso u.SetEEPROM(&H110, CByte(&H5A)))
            ' Only &H100, &H101 and &H103 change in the source, each to its own low byte (0, 1,
            ' 3); &H102 keeps its image value, and &H110 is not changed in the source at all.
            For Each i As Integer In {&H100, &H101, &H103}
                oSource.RegisterByte(i) = CByte(i And &HFF)
            Next
            ' Writes the source back; the later read of &H110 must still give &H5A, so bytes
            ' outside the changed runs are not rewritten from the stale image.
            Assert.True(u.SetEEPROM(oSource, True))
            Assert.Equal(New Byte() {0, 1, &HFF, 3}, u.GetEEPROM(True, &H100, 4))
            Assert.Equal(New Byte() {&H5A}, u.GetEEPROM(&H110, 1))
            Assert.True(u.SetEEPROM(&H111, CByte(&H5B)) AndAlso u.UpdateEEPRomToRegister())
            Assert.Equal(New Byte() {&H5B}, u.GetEEPROM(True, &H111, 1))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutLengthSupportTheEEPROMIsWrittenAndReadByteByByte()
        Using s As New StandIn(), u As UM800L = s.Connect()
            ' With IsEEPRomSupportLength False the three-byte write and read must still round-trip
            ' at &H100; this StandIn is a fresh one, so the shared image is untouched.
            u.IsEEPRomSupportLength = False
            Assert.True(u.SetEEPROM(&H100, New Byte() {1, 2, 3}))
            Assert.Equal(New Byte() {1, 2, 3}, u.GetEEPROM(&H100, 3))
        End Using
    End Sub

    <Fact>
    Public Sub ABaudRateAndAddressChangeMovesTheLink()
        Using s As New StandIn(), u As UM800L = s.Connect()
            Dim oSource As DeviceDataSource = ReadImage(u)
            ' Register value 6 for BAUDRATE is expected to show as Settings "9600", and
            ' DEVICEADDRESS 5 as CurrentAddress 5.
            oSource.RegisterByte(RegisterIDConstants.BAUDRATE) = 6
            oSource.RegisterByte(RegisterIDConstants.DEVICEADDRESS) = 5
            Assert.True(u.SetEEPROM(oSource, True))
            Assert.Equal(5, u.CurrentAddress)
            Assert.Equal("9600", u.Settings)
            ' A non-Nothing GetDeviceInfo afterwards means commands still reach the reader at the
            ' new rate and address.
            Assert.NotNull(u.GetDeviceInfo())
        End Using
    End Sub

    <Fact>
    Public Sub LanguageTableAndIDGoThroughTheRegisters()
        Using u As UM800L = F.Connect()
            Dim bTable As Byte() = Enumerable.Range(0, 512).Select(Function(i) CByte(i * 3 And &HFF)).ToArray()
            Assert.True(u.GNetPlus.SetRegister(&H8000, bTable.Length, bTable, 0))
            ' The 512-byte table at &H8000 ends at &H81FF, so the 4-byte ID at &H8200 sits right
            ' after it without overlap; the Integer read must return the value that BitConverter
            ' split into bytes.
            Assert.True(u.GNetPlus.SetRegister(&H8200, 4, BitConverter.GetBytes(&H4090411), 0))
            Dim iID As Integer, bRead As Byte() = Nothing
            Assert.True(u.GNetPlus.GetRegister(&H8200, iID))
            Assert.Equal(&H4090411, iID)
            Assert.True(u.GNetPlus.GetRegister(&H8000, 512, bRead, 0))
            Assert.Equal(bTable, bRead)
        End Using
    End Sub
#End Region

#Region "Tags"
    <Fact>
    Public Sub InventoryReturnsTheTagsWithTIDWhenAskedAndRaisesOnNewTag()
        Using u As UM800L = F.Connect()
            Dim oRaised As New List(Of TagInfo)
            AddHandler u.OnNewTag, Sub(sender, oTag) oRaised.Add(oTag)
            Dim oTags As List(Of TagInfo) = u.InventoryTags()
            ' Tags come back EPC1 before EPC2, and TIDs stays Nothing unless InventoryTags(True)
            ' is called.
            Assert.Equal({EPC1, EPC2}, oTags.Select(Function(t) t.EPCHex))
            Assert.All(oTags, Sub(t) Assert.Null(t.TIDs))
            ' OnNewTag must fire once for each inventoried tag, in the same order and with TagInfo
            ' values equal to the returned list.
            Assert.Equal(oTags, oRaised)
            oTags = u.InventoryTags(True)
            Assert.Equal({EPC1, EPC2}, oTags.Select(Function(t) t.EPCHex))
            Assert.Equal("E28011052000A1B2C3D4E5F6", oTags(0).TIDHex)
        End Using
    End Sub

    ''' <summary>
    ''' The first two tags OnNewTag raises in Auto mode (at most 3 s), then back to Command mode.
    ''' </summary>
    Private Shared Function AutoModeTags(ByVal u As UM800L) As IEnumerable(Of TagInfo)
        Dim oRaised As New List(Of TagInfo)
        AddHandler u.OnNewTag, Sub(sender, oTag) oRaised.Add(oTag)
        Try
            Assert.True(u.SetActiveMode(ActiveMode.Auto))
            Dim oWatch As Stopwatch = Stopwatch.StartNew()
            ' Polls every 10 ms, pumping messages with DoEvents, until two tags arrive or 3 s
            ' pass; with fewer than two tags the caller's assert reports the shortfall.
            While oRaised.Count < 2 AndAlso oWatch.ElapsedMilliseconds < 3000
                Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
        Finally
            ' The Finally returns to Command mode even when an assert throws, so a shared reader
            ' is not left in Auto mode for later tests.
            u.SetActiveMode(ActiveMode.Command)
        End Try
        ' Take(2) drops any further events that arrived before Command mode took effect.
        Return oRaised.Take(2)
    End Function

    <Fact>
    Public Sub InAutoModeTagEventsRaiseOnNewTag()
        Using u As UM800L = F.Connect()
            Assert.Equal({EPC1, EPC2}, AutoModeTags(u).Select(Function(t) t.EPCHex))
        End Using
    End Sub

    <Fact>
    Public Sub TextTagEventsKeepTheirFrequencyAndPhase()
        Using s As New StandIn("--text-events"), u As UM800L = s.Connect()
            ' A text event's frequency takes the Antenna slot and its phase the RSSI slot. The
            ' stand-in's phase at 915250 kHz is 130.
            Assert.Equal({EPC1 & " 915250 130", EPC2 & " 915250 130"}, AutoModeTags(u).Select(Function(t) $"{t.EPCHex} {t.Antenna} {t.RSSI}"))
        End Using
    End Sub

    <Fact>
    Public Sub ATagRecordWhoseOptionLengthIsTooLargeKeepsAllItsBytes()
        ' 'I', antenna 1, RSSI -56, 915250 kHz, L 14, PC+EPC, then 4 bytes led by FF, which is no
        ' option length below 4: all 18 bytes after L are EPC and ANC bytes.
        Dim bRecord As Byte() = New Byte() {&H49, 1, &HC8, &HD, &HF7, &H32, 14}.Concat(TagInfo.Parse(EPC1).EPCs).Concat(New Byte() {&HFF, &HAA, &HBB, &HCC}).ToArray()
        Using u As New UM800L("HID")
            ' BytesToTagInfo is non-public, so it is reached by reflection on an unconnected
            ' UM800L; if it is renamed, GetMethod returns Nothing and this test fails at run time.
            Dim oParse As Reflection.MethodInfo = GetType(UM800L).GetMethod("BytesToTagInfo", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Dim oTag As TagInfo = CType(oParse.Invoke(u, New Object() {0, bRecord, 1}), TagInfo)
            ' Skip(7) drops the 'I', antenna, RSSI, the three frequency bytes and L; no byte after
            ' that may be lost between EPCs and TIDs.
            Assert.Equal(bRecord.Skip(7), oTag.EPCs.Concat(oTag.TIDs))
        End Using
    End Sub

    <Fact>
    Public Sub TagMemoryIsWrittenAndReadBackAndFailedAccessesCarryTheirErrorCode()
        Using s As New StandIn(), u As UM800L = s.Connect()
            ' Writes words 2 and 3 of the 8-word user bank, so reading words 0 to 3 gives the
            ' untouched 00 11 22 33 followed by 1 2 3 4.
            Assert.True(u.MultiWriteTag(False, Nothing, EPC1, New Gen2.MemBankData(Gen2.MemBank.User, 2, {1, 2, 3, 4})).IsSuccess)
            Dim oRead As MultiResultList = u.MultiReadTag(Nothing, EPC1, New Gen2.MemBankData(Gen2.MemBank.User, 0, 4))
            Assert.Equal(EPC1, oRead.TagInfo.EPCHex)
            Assert.Equal(New Byte() {0, &H11, &H22, &H33, 1, 2, 3, 4}, oRead.Single().BankDatas)
            ' EPC2's EPC bank is locked, so this write's single result carries GEN2_MEMORY_LOCK.
            Assert.Equal(UM800LErrorCode.GEN2_MEMORY_LOCK, u.MultiWriteTag(False, Nothing, EPC2, New Gen2.MemBankData(Gen2.MemBank.EPC, 2, {1, 2})).Single().ErrorCode)
            ' Words 14 to 17 lie past the user bank's last word, 7, so the read reports the
            ' overrun code.
            Assert.Equal(UM800LErrorCode.GEN2_MEMOORY_OVERRUN, u.MultiReadTag(Nothing, EPC1, New Gen2.MemBankData(Gen2.MemBank.User, 14, 4)).Single().ErrorCode)
        End Using
    End Sub

    <Fact>
    Public Sub AnOddByteLengthIsWrittenAsItsWholeWords()
        Using s As New StandIn(), u As UM800L = s.Connect()
            ' Runs on a task with a 5 s limit, so a write that never returns fails the test
            ' instead of hanging it.
            Dim oWrite As Threading.Tasks.Task(Of MultiResultList) = Threading.Tasks.Task.Run(Function() u.MultiWriteTag(False, Nothing, EPC1, New Gen2.MemBankData(Of Gen2.MemBank)(Gen2.MemBank.User, 6, 1, {9, 8, 7}, False, False)))
            Assert.True(oWrite.Wait(5000), "MultiWriteTag did not return")
            Assert.True(oWrite.Result.IsSuccess)
            ' Word 6 takes 9 8 and word 7 keeps its EE FF, so the trailing odd byte 7 is not
            ' written.
            Assert.Equal(New Byte() {9, 8, &HEE, &HFF}, u.MultiReadTag(Nothing, EPC1, New Gen2.MemBankData(Gen2.MemBank.User, 6, 2)).Single().BankDatas)
        End Using
    End Sub

    <Fact>
    Public Sub LockTagNeedsTheAccessPasswordAndLocksTheBank()
        Using s As New StandIn(), u As UM800L = s.Connect()
            Dim oLock As New Gen2.LockTagInfo(Gen2.LockMemBank.User, Gen2.LockAction.Lock)
            ' Without the access password the lock is refused with GEN2_PRIVILEGES; with EPC2's
            ' password 87654321 it succeeds and CurrentTag names EPC2.
            Assert.False(u.LockTag(Nothing, EPC2, oLock))
            Assert.Equal(UM800LErrorCode.GEN2_PRIVILEGES, u.LastErrorCode)
            Assert.True(u.LockTag("87654321", EPC2, oLock))
            Assert.Equal(EPC2, u.CurrentTag.EPCHex)
            ' After the lock, writing EPC2's user bank without the password fails with
            ' GEN2_MEMORY_LOCK.
            Assert.Equal(UM800LErrorCode.GEN2_MEMORY_LOCK, u.MultiWriteTag(False, Nothing, EPC2, New Gen2.MemBankData(Gen2.MemBank.User, 0, {1, 2})).Single().ErrorCode)
        End Using
    End Sub

    <Fact>
    Public Sub KillTagNeedsTheKillPassword()
        Using s As New StandIn(), u As UM800L = s.Connect()
            ' A wrong kill password is refused with GEN2_ACCESS even with the right access
            ' password; after the kill with 12345678, inventory finds only EPC1.
            Assert.False(u.KillTag("87654321", EPC2, "11111111"))
            Assert.Equal(UM800LErrorCode.GEN2_ACCESS, u.LastErrorCode)
            Assert.True(u.KillTag("87654321", EPC2, "12345678"))
            Assert.Equal({EPC1}, u.InventoryTags().Select(Function(t) t.EPCHex))
        End Using
    End Sub
#End Region

#Region "Frequency, GPIO, buzzer, error codes"
    <Fact>
    Public Sub AProfilesFrequencyListRoundTripsThroughTheEEPROM()
        Using s As New StandIn(), u As UM800L = s.Connect()
            Dim oList As UHFFrequencyList = UHFFrequencyList.createFrequencyList(UHFFrequencyList.FrequencyProfileIDConstants.Europe)
            Assert.True(u.SetFrequency(StoreInMemoryConstants.InEEPROMAndRegister, oList.ProfileID, oList))
            Dim oRead As UHFFrequencyList = u.GetFrequency()
            Assert.Equal(oList.ProfileID, oRead.ProfileID)
            ' Entries are compared as "MHz/threshold" strings, so both their order and their
            ' values must survive the round trip through EEPROM and register.
            Assert.Equal(oList.Select(Function(o) o.FrequencyMHz & "/" & o.RSSIThreshHold), oRead.Select(Function(o) o.FrequencyMHz & "/" & o.RSSIThreshHold))
        End Using
    End Sub

    <Fact>
    Public Sub ARegisterFrequencyListWithAChannelTheReaderRefusesIsNotReportedAsSet()
        Using s As New StandIn(), u As UM800L = s.Connect()
            ' The channels go out in random order, so the refused one is sent first in some tries.
            For i As Integer = 1 To 8
                ' 700 MHz is the channel the reader refuses; because the send order is random,
                ' eight tries make it likely that the refusal comes after 866.3 was accepted in
                ' some of them, and each try must still return False.
                Assert.False(u.SetFrequency(StoreInMemoryConstants.InRegisterOnly, UHFFrequencyList.FrequencyProfileIDConstants.Europe, New UHFFrequency(700, -70), New UHFFrequency(866.3, -70)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub GPIOAndTriggersAreConfiguredSetAndRead()
        Using u As UM800L = F.Connect()
            Dim oConfig As GPIOConfigItem() = u.GPIOConfig(GPIOConfigModeConstants.Set_PinOutput, New GPIOConfigItem(GPIOPinNoConstants.GPIO4, 1))
            ' The configuration comes back as 16 items, and item 4 must hold GPIO4's new config of
            ' 1.
            Assert.Equal(16, oConfig.Length)
            Assert.Equal(1, oConfig(4).Config)
            Assert.True(u.GPIOSetStatus(GPIOPinNoConstants.GPIO5, GPIOStatusConstants.High))
            Assert.Equal(GPIOStatusConstants.High, u.GPIOGetStatus(GPIOPinNoConstants.GPIO5).Single().Status)
            Dim oTriggers As TriggerSourceConfigInfo() = u.TriggerSourceConfig(TriggerConfigModeConstants.Set_Async, New TriggerSourceConfigInfo(TriggerIDConstants.TriggerB, 3))
            ' Item 1 of the trigger list is TriggerB's, and after Trigger(TriggerB, Set) bit 2 of
            ' the status must be set.
            Assert.Equal(3, oTriggers(1).SourceMask)
            Assert.True(u.Trigger(TriggerIDConstants.TriggerB, TriggerActionConstants.Set))
            Assert.Equal(2, u.Trigger().Status And 2)
        End Using
    End Sub

    <Fact>
    Public Sub BuzzerControlIsAcknowledged()
        Using u As UM800L = F.Connect()
            Assert.True(u.BuzzerControl(DefaultBeepActionConstants.On))
        End Using
    End Sub

    <Fact>
    Public Sub NakCodesMapToUM800LErrorCodes()
        Using u As UM800L = F.Connect()
            ' Command &H77 is expected to be refused, and the refusal maps to REQUEST in
            ' LastErrorCode.
            Assert.False(u.Query(CByte(&H77)))
            Assert.Equal(UM800LErrorCode.REQUEST, u.LastErrorCode)
        End Using
        ' A mapped code, &H84, gives GEN2_MEMORY_LOCK, while a code with no mapping, &H70, falls
        ' back to UNKNOWN.
        Assert.Equal(UM800LErrorCode.GEN2_MEMORY_LOCK, ToUM800LErrorCode(CByte(&H84)))
        Assert.Equal(UM800LErrorCode.UNKNOWN, ToUM800LErrorCode(CByte(&H70)))
    End Sub
#End Region

#Region "Select, search, polling"
    <Fact>
    Public Sub SelectTagSelectsATagInTheFieldAndNamesOneThatIsNot()
        Using u As UM800L = F.Connect()
            Assert.True(u.SelectTag(EPC1))
            Assert.Equal(EPC1, u.CurrentTag.EPCHex)
            ' An EPC of 3000 followed by 24 zero digits is not in the field, so SelectTag returns
            ' False and sets GEN2_CANNOT_ACCESS_TAG.
            Assert.False(u.SelectTag("3000" & New String("0"c, 24)))
            Assert.Equal(UM800LErrorCode.GEN2_CANNOT_ACCESS_TAG, u.LastErrorCode)
        End Using
    End Sub

    <Fact>
    Public Sub SearchTagIsStartedReadAndStoppedAndMultiPollingCountsTheTags()
        Using u As UM800L = F.Connect()
            Dim iMode As SearchTagMode
            Try
                Assert.True(u.SearchTag(SearchTagMode.StartSearch))
                Assert.True(u.GetSearchTagMode(iMode))
                Assert.Equal(SearchTagMode.StartSearch, iMode)
            Finally
                ' Stops the search even if an assert fails, so the shared reader is not left
                ' searching for later tests.
                Assert.True(u.SearchTag(SearchTagMode.StopSearch))
            End Try
            Assert.True(u.GetSearchTagMode(iMode))
            Assert.Equal(SearchTagMode.StopSearch, iMode)
            ' MultiPolling must count both tags of the shared reader, EPC1 and EPC2.
            Assert.Equal(2, u.MultiPolling(0, ActiveMode.Command))
        End Using
    End Sub
#End Region

#Region "Sensitivity, antenna, radio"
    <Fact>
    Public Sub SensitivityIsSetAndReadBackAndItsStepsAreListed()
        Using s As New StandIn(), u As UM800L = s.Connect()
            Dim iValue As Integer, bGen2 As Byte() = Nothing
            Assert.True(u.SetSensitivity(-9, True, iValue))
            ' The list has eleven steps of 3 from -30 up to 0, and -9 is step 7.
            Assert.Equal(Enumerable.Range(0, 11).Select(Function(i) 3 * i - 30), u.GetSensitivityList())
            Assert.True(u.GetSensitivity(False, iValue))
            Assert.Equal(-9, iValue)
            Assert.True(u.GetSensitivity(True, iValue))
            Assert.Equal(-9, iValue)
            Assert.True(u.GetConfigGen2Settings(bGen2))
            ' Byte 11 of the Gen2 settings holds the sensitivity as a two's-complement byte: 256 -
            ' 9 = 247, which is &HF7.
            Assert.Equal(CByte(256 - 9), bGen2(11))
        End Using
    End Sub

    <Fact>
    Public Sub TheSelectedAntennaBecomesTheCurrentOne()
        Using s As New StandIn(), u As UM800L = s.Connect()
            Assert.Equal(2, u.SetSelectAntenna(2))
            Assert.Equal(2, u.GetCurrentAntenna())
            Assert.Equal(2, u.GetAntennaInfo().AntennaCount)
        End Using
    End Sub

    <Fact>
    Public Sub RadioTestsAndHoppingModeAreAcknowledgedAndReflectedPowerIsMeasured()
        Using s As New StandIn(), u As UM800L = s.Connect()
            Assert.True(u.RadioTestContinuousWave(915250))
            Assert.True(u.RadioTestModulation(915250))
            Assert.True(u.RadioTestStop())
            Assert.True(u.SetHoppingMode(HoppingModeConstaints.FixedFrequency))
            ' The stand-in's I/Q at 915250 kHz on antenna 1; G 26 from its RF registers.
            Dim oPower As ReflectPowerInfo = u.GetReflectPower(915250)
            ' Compared as one Integer array, so the order frequency, I, Q, G matters.
            Assert.Equal({915250, -37, -7, 26}, {oPower.FrequencyKHz, oPower.LevelI, oPower.LevelQ, oPower.GValue})
        End Using
    End Sub
#End Region

#Region "Device data, voice, security code"
    <Fact>
    Public Sub DeviceDataIsWrittenReadBackAndUnlocked()
        Using s As New StandIn(), u As UM800L = s.Connect()
            Assert.True(u.SetDeviceData(3, "Dock 7"))
            ' GetDeviceData returns raw bytes, which are decoded with Encoding.Default to compare
            ' them with the text that was written.
            Assert.Equal("Dock 7", Text.Encoding.Default.GetString(u.GetDeviceData(3).Datas))
            Assert.True(u.UnlockDeviceData(3, "1234"))
        End Using
    End Sub

    <Fact>
    Public Sub VoicePlayIsAcknowledgedAndTheSecurityCodeIsReadFromTheEEPROM()
        Using u As UM800L = F.Connect()
            Assert.True(u.VoicePlay(300))
            Dim szCode As String = Nothing
            Assert.True(u.GetSecurityCode(szCode))
            ' The expected code is the six image bytes from &HA decoded with Encoding.Default, so
            ' the shared fixture's image defines it.
            Assert.Equal(Text.Encoding.Default.GetString(SharedStandIn.Image, &HA, 6), szCode)
        End Using
    End Sub
#End Region

End Class
