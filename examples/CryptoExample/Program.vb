' Example of clsEncryption.Crypto: CryptoExample FILE PASSPHRASE SEEDPHRASE TEXT
' Encrypts FILE to FILE.enc and decrypts it to FILE.dec, then encrypts TEXT to hex and to Base64
' and back, printing each result.
Module Program

    Sub Main(ByVal args() As String)
        Dim crypto As New clsEncryption.Crypto
        crypto.PassPhrase = args(1)
        crypto.SeedPhrase = args(2)

        crypto.PlainFile = args(0)
        crypto.EncryptedFile = args(0) & ".enc"
        crypto.EncryptFile()
        crypto.PlainFile = args(0) & ".dec"
        crypto.DecryptFile()
        Console.WriteLine("File: " & crypto.EncryptedFile & " decrypted to " & crypto.PlainFile & ": " & IO.File.ReadAllText(crypto.PlainFile))

        crypto.PlainText = args(3)
        crypto.EncryptString()
        Console.WriteLine("Hex: " & crypto.EncryptedText)
        crypto.DecryptString()
        Console.WriteLine("Hex decrypted: " & crypto.PlainText)

        crypto.EncryptASCII()
        Console.WriteLine("Base64: " & crypto.EncryptedText)
        crypto.DecryptASCII()
        Console.WriteLine("Base64 decrypted: " & crypto.PlainText)
    End Sub

End Module
