Public Class KeyCodeBoxTests

    <Fact>
    Public Sub ValueKeepsTheEntriesUpToTheFirstFFAndEndsThemWithFF()
        Dim oBox As New KeyCodeBox()
        Assert.Equal(New Byte() {&HFF}, CType(oBox.Value, Byte()))

        oBox.Value = New Byte() {&H2, &H4, &HFE, &HA, &HFF, &H1, &H5}
        Assert.Equal(New Byte() {&H2, &H4, &HFE, &HA, &HFF}, CType(oBox.Value, Byte()))

        ' A half entry left by truncation is dropped, and an all-&HFF slice is empty.
        oBox.Value = New Byte() {&H0, &H28, &H1}
        Assert.Equal(New Byte() {&H0, &H28, &HFF}, CType(oBox.Value, Byte()))
        oBox.Value = New Byte() {&HFF, &HFF, &HFF, &HFF}
        Assert.Equal(New Byte() {&HFF}, CType(oBox.Value, Byte()))
    End Sub

End Class
