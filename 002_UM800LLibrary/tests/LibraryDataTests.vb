Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports UM800LLibrary.TitleDataBindingList

''' <summary>
''' The library's own data helpers: the AES cipher, ParameterData, escaped text and bound lists.
''' </summary>
Public Class LibraryDataTests

    ''' <summary>
    ''' Checks the library's data helpers on their own: CRijndael's ECB encrypt and decrypt must
    ''' match the platform Aes in ECB mode with zero padding byte for byte. An emptied ParameterData
    ''' must enumerate nothing, and modByte.TXTToBytes must end a one-digit escape at the first
    ''' non-hex character. A ComboBox unbound from a TitleDataStringCollection must stop writing its
    ''' text into the item it showed. SystemAESECB is the reference for both directions.
    ''' </summary>
    Private Shared Function SystemAESECB(ByVal bData As Byte(), ByVal bKey As Byte(), ByVal bIsEncrypt As Boolean) As Byte()
        Using oAes As Aes = Aes.Create()
            oAes.Mode = CipherMode.ECB : oAes.Padding = PaddingMode.Zeros : oAes.Key = bKey
            Using oTransform As ICryptoTransform = If(bIsEncrypt, oAes.CreateEncryptor(), oAes.CreateDecryptor())
                Return oTransform.TransformFinalBlock(bData, 0, bData.Length)
            End Using
        End Using
    End Function

    <Theory>
    <InlineData(16)>
    <InlineData(24)>
    <InlineData(32)>
    Public Sub AESECBMatchesTheSystemCipherForEachKeyLength(ByVal iKeyLength As Integer)
        Dim bKey As Byte() = Enumerable.Range(1, iKeyLength).Select(Function(i) CByte(i)).ToArray()
        ' 40 bytes are two and a half 16-byte blocks, so zero padding makes both ciphers emit 48
        ' bytes, and the decrypted reference keeps 8 trailing zeros that CRijndael must match as
        ' well.
        Dim bPlain As Byte() = Enumerable.Range(0, 40).Select(Function(i) CByte((i * 7) And &HFF)).ToArray()
        Dim bCipher As Byte() = SystemAESECB(bPlain, bKey, True)
        Assert.Equal(bCipher, New CRijndael().EncryptECBData(bPlain, bKey))
        Assert.Equal(SystemAESECB(bCipher, bKey, False), New CRijndael().DecryptECBData(bCipher, bKey))
    End Sub

    <Fact>
    Public Sub AParameterDataWithNoBytesEnumeratesNothing()
        Dim oCleared As ParameterData = New ParameterData().AddByte(1)
        oCleared.Clear()
        Assert.Empty(New ParameterData())
        Assert.Empty(oCleared.ToArray())
    End Sub

    <Fact>
    Public Sub AnEscapeAfterALoneHexDigitDecodesOnItsOwn()
        ' In "\4z" the escape has only one hex digit, so it yields byte 4 and z stays a literal
        ' &H7A; "\41" then takes two digits as &H41, and "\n" is expected to give &HD.
        Assert.Equal(New Byte() {4, &H7A, &H41}, modByte.TXTToBytes("\4z\41"))
        Assert.Equal(New Byte() {4, &H7A, &HD}, modByte.TXTToBytes("\4z\n"))
    End Sub

    <Fact>
    Public Sub AnUnboundComboBoxNoLongerRenamesTheItemItHadSelected()
        Dim oItems As New TitleDataStringCollection()
        oItems.Add(New TitleDataStringItem("A", "a"))
        Using oCombo As New ComboBox()
            oItems.BindListControl(oCombo)
            oItems.UnbindListControl(oCombo)
            oCombo.Text = "B"
        End Using
        Assert.Equal("A", oItems(0).Title)
    End Sub

End Class
