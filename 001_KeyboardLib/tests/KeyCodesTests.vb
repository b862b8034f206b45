''' <summary>
''' Checks that KeyCodes converts between scan code set 1, scan code set 2 and HID usages in both
''' directions, and that it names ASCII codes and keys from its own key table.
''' </summary>
Public Class KeyCodesTests

    <Fact>
    Public Sub ScanCodesAndHIDUsagesConvertBothWays()
        Assert.Equal(&H7004, KeyCodes.ScanCode1ToHID(&H1E))
        ' ScanCode1ToHID returns the usage with its page (&H7004), while HIDToScanCode1 takes the
        ' bare usage (4).
        Assert.Equal(&H1E, KeyCodes.HIDToScanCode1(4))
        Assert.Equal(&H1C, KeyCodes.ScanCode1To2(&H1E))
        Assert.Equal(&H1E, KeyCodes.ScanCode2To1(&H1C))
    End Sub

    <Fact>
    Public Sub ASCIINamesCoverControlCodesAndPrintables()
        Assert.Equal("NUL", KeyCodes.GetASCIIName(0))
        Assert.Equal("CR", KeyCodes.GetASCIIName(13))
        Assert.Equal("SPC", KeyCodes.GetASCIIName(32))
        Assert.Equal("A", KeyCodes.GetASCIIName(65))
        ' Code 200 has no name, so the result is Nothing rather than an empty string.
        Assert.Null(KeyCodes.GetASCIIName(200))
    End Sub

    <Fact>
    Public Sub KeyNamesFallBackToTheKeyTableWithoutWindows()
        Assert.Equal("A", KeyCodes.GetKeyNameEx(&H1E))
        Assert.Equal("Enter", KeyCodes.GetKeyName(&H1C, False))
    End Sub

End Class
