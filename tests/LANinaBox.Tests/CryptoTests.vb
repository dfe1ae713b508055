Imports Xunit

Public Class CryptoTests

    ''' <summary>
    ''' Each test gets its own Crypto with a non-empty pass phrase and a seed; SetKey hashes both
    ''' the same way on every call, so encrypt and decrypt share one key and IV.
    ''' </summary>
    Private Function NewCrypto() As clsEncryption.Crypto
        Dim crypto As New clsEncryption.Crypto
        crypto.PassPhrase = "pass phrase"
        crypto.SeedPhrase = "seed"
        Return crypto
    End Function

    <Fact>
    Public Sub FileRoundTrip()
        Dim crypto As clsEncryption.Crypto = NewCrypto()
        ' A new Guid-named folder keeps this test's files apart from any other run.
        Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        crypto.PlainFile = IO.Path.Combine(folder, "plain.txt")
        crypto.EncryptedFile = IO.Path.Combine(folder, "plain.enc")
        IO.File.WriteAllText(crypto.PlainFile, "ladder results")
        Assert.True(crypto.EncryptFile())
        Assert.NotEqual("ladder results", IO.File.ReadAllText(crypto.EncryptedFile))
        ' Deleting the plain file shows that DecryptFile rebuilds it from the .enc file alone.
        IO.File.Delete(crypto.PlainFile)
        Assert.True(crypto.DecryptFile())
        Assert.Equal("ladder results", IO.File.ReadAllText(crypto.PlainFile))
    End Sub

    <Fact>
    Public Sub HexRoundTripKeepsNonAsciiText()
        Dim crypto As clsEncryption.Crypto = NewCrypto()
        ' The é is not ASCII; it survives because EncryptString and DecryptString use UTF8, unlike
        ' the ASCII pair.
        crypto.PlainText = "café ladder"
        crypto.EncryptString()
        Assert.Matches("^([0-9A-F]{2})+$", crypto.EncryptedText)
        ' Clearing PlainText shows that DecryptString refills it from EncryptedText.
        crypto.PlainText = ""
        crypto.DecryptString()
        Assert.Equal("café ladder", crypto.PlainText)
    End Sub

    <Fact>
    Public Sub Base64RoundTripWithoutSeedPhrase()
        Dim crypto As clsEncryption.Crypto = NewCrypto()
        ' With an empty seed, SetKey takes the IV from the reversed pass phrase.
        crypto.SeedPhrase = ""
        crypto.PlainText = "name=bob&passwd=x&"
        Assert.True(crypto.EncryptASCII())
        ' The 18 ASCII bytes are padded up to whole 8-byte TripleDES blocks (PKCS7 by default),
        ' giving 3 blocks, or 24 bytes.
        Assert.Equal(24, Convert.FromBase64String(crypto.EncryptedText).Length)
        crypto.PlainText = ""
        Assert.True(crypto.DecryptASCII())
        Assert.Equal("name=bob&passwd=x&", crypto.PlainText)
    End Sub

    <Fact>
    Public Sub EmptyPassPhraseThrows()
        Dim crypto As clsEncryption.Crypto = NewCrypto()
        crypto.PassPhrase = ""
        crypto.PlainText = "text"
        ' SetKey throws on the empty pass phrase before any transform is made.
        Dim thrown As Exception = Assert.ThrowsAny(Of Exception)(Sub() crypto.EncryptASCII())
        Assert.Equal("You must specify a Pass Phrase.", thrown.Message)
    End Sub
End Class
