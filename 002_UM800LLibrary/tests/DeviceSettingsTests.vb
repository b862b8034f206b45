Imports UM800LLibrary.UHFFrequencyList

''' <summary>
''' UM800LDeviceSettings over an EEPROM image, as MainForm edits it, and the built-in profiles.
''' </summary>
Public Class DeviceSettingsTests

    ''' <summary>
    ''' Sizes the register buffer to ReservedLength so that every offset in the settings map, up to
    ''' TAG_EVENT_TYPE at &amp;H144, falls inside it.
    ''' </summary>
    Private Shared Function BlankImage() As DeviceDataSource
        Return New DeviceDataSource With {.RegisterBufferSize = UM800LDeviceSettings.ReservedLength}
    End Function

    <Fact>
    Public Sub ASettingLandsAtItsRegisterAndReadsBack()
        Dim oSource As DeviceDataSource = BlankImage()
        Dim oSettings As New UM800LDeviceSettings(oSource) With {.RFPower = -15, .Baudrate = 9600, .DeviceAddress = 5}
        ' -15 is stored as the two's-complement byte &HF1 (256 − 15 = 241). 9600 is stored as its
        ' baud code 6, and the address 5 is stored raw.
        Assert.Equal(New Byte() {&HF1, 6, 5}, {oSource.RegisterByte(0), oSource.RegisterByte(RegisterIDConstants.BAUDRATE), oSource.RegisterByte(RegisterIDConstants.DEVICEADDRESS)})
        ' Reading back goes through the same converters, so &HF1 returns to -15 and code 6 returns
        ' to 9600.
        Assert.Equal({-15, 9600, 5}, {oSettings.RFPower, oSettings.Baudrate, oSettings.DeviceAddress})
    End Sub

    <Fact>
    Public Sub ABlankImageReadsAs115200BaudAndNoChannels()
        Dim oSettings As New UM800LDeviceSettings(BlankImage())
        Assert.Equal(115200, oSettings.Baudrate)
        ' A blank count byte exceeds the profile's channel maximum, so the getter resets the count
        ' to zero and reads no table bytes.
        Assert.Empty(oSettings.FrequencyList)
    End Sub

    <Fact>
    Public Sub AFrequencyListIsWrittenIntoTheImageAndReadBack()
        Dim oSource As DeviceDataSource = BlankImage()
        Dim oSettings As New UM800LDeviceSettings(oSource) With {.FrequencyList = createFrequencyList(FrequencyProfileIDConstants.Brazil)}
        ' &H1E holds the profile ID and &H1F the channel count, so the Brazil list stores 65
        ' channels. At 3 bytes each, that is 195 table bytes starting at &H28.
        Assert.Equal(New Byte() {FrequencyProfileIDConstants.Brazil, 65}, oSource.RegisterBytes(&H1E, 2))
        Dim oRead As UHFFrequencyList = oSettings.FrequencyList
        Assert.Equal({1, 400, 0}, {oRead.ListeningTime, oRead.MaxAllocationTime, oRead.IdleTime})
        ' Each channel's RSSI comes back from the single register at &H27. The pairs match only
        ' because every built-in channel shares the first channel's threshold.
        Assert.Equal(createFrequencyList(FrequencyProfileIDConstants.Brazil).Select(Function(o) o.FrequencyMHz & "/" & o.RSSIThreshHold), oRead.Select(Function(o) o.FrequencyMHz & "/" & o.RSSIThreshHold))
    End Sub

    <Fact>
    Public Sub ABuiltInProfileGivesItsChannelsAndTimesInANewList()
        Dim oList As UHFFrequencyList = createFrequencyList(FrequencyProfileIDConstants.USA)
        ' 50 channels spaced 0.5 MHz apart, from 902.75 up to 902.75 + 49 × 0.5 = 927.25 MHz.
        Assert.Equal(Enumerable.Range(0, 50).Select(Function(i) 902.75 + i * 0.5), oList.Select(Function(o) o.FrequencyMHz))
        Assert.All(oList, Sub(o) Assert.Equal(-40, o.RSSIThreshHold))
        Assert.Equal({1, 400, 0}, {oList.ListeningTime, oList.MaxAllocationTime, oList.IdleTime})
        ' Each call builds a fresh list, so editing one list never changes what a later call
        ' returns.
        Assert.NotSame(oList, createFrequencyList(FrequencyProfileIDConstants.USA))
    End Sub

    <Fact>
    Public Sub ADefaultSetWithAnEarlyProfileChangedIsNotTheDefault()
        Dim oSet As FrequencyLib.FrequencyProfileSet = FrequencyLib.FrequencyProfileSet.CreateDefaultSet()
        Assert.True(FrequencyLib.FrequencyProfileSet.IsSameAsDefaultUHFFrequencyList(oSet))
        ' Raising the first profile's IdleTime by one is enough to make the comparison with the
        ' default set fail.
        oSet.Profiles(0).IdleTime += 1
        Assert.False(FrequencyLib.FrequencyProfileSet.IsSameAsDefaultUHFFrequencyList(oSet))
    End Sub

End Class
