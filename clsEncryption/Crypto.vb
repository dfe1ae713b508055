Option Explicit On 
Imports System
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Security.Cryptography

Public Class Crypto

#Region "Module Constants and Variables"

    Private Const MEGABYTES As Long = 1048576
    Private Const MAXBUFFERSIZE As Long = (5 * MEGABYTES)
    Private Enum BitCount
        bits40 = 5
        bits64 = 8
        bits96 = 12
        bits128 = 16
        bits160 = 20
        bits192 = 24
        bits256 = 32
    End Enum
    Private Enum Mode
        Encrypt
        Decrypt
    End Enum
    Private strPlainFile As String
    Private strCryptoFile As String
    Private strPassPhrase As String
    Private strSeedPhrase As String
    Private strPlain As String
    Private strEncrypted As String
    Private cryProvider As New System.Security.Cryptography.TripleDESCryptoServiceProvider

#End Region

#Region "Module Routines"

#Region "Public Properties"

    Public Property PlainFile() As String
        Get
            Return strPlainFile
        End Get
        Set(ByVal Value As String)
            strPlainFile = Value
        End Set
    End Property

    Public Property EncryptedFile() As String
        Get
            Return strCryptoFile
        End Get
        Set(ByVal Value As String)
            strCryptoFile = Value
        End Set
    End Property

    Public Property PassPhrase() As String
        Get
            Return strPassPhrase
        End Get
        Set(ByVal Value As String)
            strPassPhrase = Value
        End Set
    End Property

    Public Property SeedPhrase() As String
        Get
            Return strSeedPhrase
        End Get
        Set(ByVal Value As String)
            strSeedPhrase = Value
        End Set
    End Property

    Public Property PlainText() As String
        Get
            Return strPlain
        End Get
        Set(ByVal Value As String)
            strPlain = Value
        End Set
    End Property

    Public Property EncryptedText() As String
        Get
            Return strEncrypted
        End Get
        Set(ByVal Value As String)
            strEncrypted = Value
        End Set
    End Property

#End Region

#Region "Encryption / Decryption Functions"

    ' returns True if successful
    Public Function EncryptFile() As Boolean
        Return ProcessFile(Mode.Encrypt)
    End Function

    ' returns True if successful
    Public Function DecryptFile() As Boolean
        Return ProcessFile(Mode.Decrypt)
    End Function


    ' returns True if successful
    Public Function EncryptASCII() As Boolean
        Return ASCIIString(Mode.Encrypt)
    End Function

    ' returns True if successful
    Public Function DecryptASCII() As Boolean
        Return ASCIIString(Mode.Decrypt)
    End Function

    Public Sub EncryptString()
        'encrypts the plain text in strPlain and stores in strEncrypted
        Dim BytIn() As Byte = System.Text.Encoding.UTF8.GetBytes(strPlain)
        SetKey(strPassPhrase, strSeedPhrase)
        Dim MsStream As New System.IO.MemoryStream
        Dim CsStream As New CryptoStream(MsStream, cryProvider.CreateEncryptor, CryptoStreamMode.Write)
        CsStream.Write(BytIn, 0, BytIn.Length)
        CsStream.FlushFinalBlock()
        Dim bytOut() As Byte = MsStream.ToArray
        Dim sbOut As New StringBuilder
        Dim iCount As Integer
        For iCount = 0 To UBound(bytOut)
            sbOut.AppendFormat("{0:X2}", bytOut(iCount))
        Next
        strEncrypted = sbOut.ToString
    End Sub

    Public Sub DecryptString()
        'decrypts the encrypted text in strEncrypted and stores in strPlain
        SetKey(strPassPhrase, strSeedPhrase)
        Dim bytin(CInt((strEncrypted.Length / 2) - 1)) As Byte
        Dim iPtr As Integer
        For iPtr = 0 To CInt((strEncrypted.Length / 2) - 1)
            Dim iBase As Integer = Convert.ToInt32(strEncrypted.Substring(iPtr * 2, 2), 16)
            Dim obj As New ComponentModel.ByteConverter
            bytin(iPtr) = CByte(obj.ConvertTo(iBase, GetType(Byte)))
        Next
        Dim MsStream As New System.IO.MemoryStream
        Dim CsStream As New CryptoStream(MsStream, cryProvider.CreateDecryptor, CryptoStreamMode.Write)
        CsStream.Write(bytin, 0, bytin.Length)
        CsStream.FlushFinalBlock()
        Dim bytOut() As Byte = MsStream.ToArray
        strPlain = System.Text.Encoding.UTF8.GetString(bytOut)
    End Sub

    Private Function ProcessFile(ByVal moOperation As Mode) As Boolean

        Dim iInt As Integer
        Dim fsInputStream As FileStream
        Dim fsOutputStream As FileStream
        Dim csTextStream As CryptoStream

        'set key values 
        SetKey(strPassPhrase, strSeedPhrase)

        ' declare I/O Streams based on the requested
        '  operation ( Encrypt or Decrypt ) 
        Try
        If moOperation = Mode.Encrypt Then

            ' define Encryption Operations 
            Dim enEncryptor As ICryptoTransform = cryProvider.CreateEncryptor

            ' define Input Stream as a Plain Text File 
            fsInputStream = New FileStream(strPlainFile,
                                           FileMode.Open,
                                           FileAccess.Read)

            ' define Output Stream as a Crypto Text File 
            fsOutputStream = New FileStream(strCryptoFile,
                                            FileMode.Create,
                                            FileAccess.Write)
            ' define Output Stream as Crypto Transformer
            '  to write to CryptoText FileStream Object
            csTextStream = New CryptoStream(fsOutputStream,
                                            enEncryptor,
                                            CryptoStreamMode.Write)
            ' ==============
        ElseIf moOperation = Mode.Decrypt Then

            ' define Decryption Operations 
            Dim deDecryptor As ICryptoTransform = cryProvider.CreateDecryptor

            ' define input Stream as a Crypto - Text File 
            fsInputStream = New FileStream(strCryptoFile,
                                           FileMode.Open,
                                           FileAccess.Read)

            ' define Output Stream as a Plain - Text File 
            fsOutputStream = New FileStream(strPlainFile,
                                            FileMode.Create,
                                            FileAccess.Write)

            ' define Output Stream as Crypto Transformer
            '   to write to PlainText FileStream Object
            csTextStream = New CryptoStream(fsOutputStream,
                                            deDecryptor,
                                            CryptoStreamMode.Write)

        Else
            Throw New System.Exception(
                "Unable to determine appropriate Crypto Operation.")

        End If

        '**Input Stream Has been defined**                                 
        ' Algorthm for determining the best way to send the text through 
        ' the Crypto Provider is as follows: 
        '  If the FileStream is > 5 Mb send it one character at a time
        '   Because we are not holding a large buffer of data in memory.
        '  If the file is < 5 Mb define a byte array based on the length 
        '   of the stream and read this data into the Crypto Provider all
        '   at once.
        ' 
        '  NOTE: By reading the data all in one shot there
        '  may be substantial performance increase if you use a byte 
        '  array to hold the characters, and all of your memory is
        '  contiguous (un-fragmented). It also could be the other way 
        '  around. So, if you have any sensitivity to performance issues 
        '  in regards to this routine, you should test the best method on
        '  your installed hardware.
        '
        If fsInputStream.Length > MAXBUFFERSIZE Then
            'File Size is greater than MAXBUFFERSIZE, 
            '  Send Text through Crypto Buffer 1 char at a time.
            '
            ' If 5 megabytes of memory is available, you can change this code
            '  to send bigger chunks through the buffer, 1 mb up to 5 mb 
            '  through the buffer at a time.
            Do
                iInt = fsInputStream.ReadByte
                If iInt = -1 Then Exit Do
                csTextStream.WriteByte(CByte(iInt))
            Loop
        Else 'File is not > MAXBUFFERSIZE.
            Dim fileSeg(CInt(fsInputStream.Length - 1)) As Byte
            fsInputStream.Read(fileSeg, 0, fileSeg.Length)
            csTextStream.Write(fileSeg, 0, fileSeg.Length)
        End If

        Finally
            'CleanUp open I/O Streams, also when opening, reading or writing fails
            If Not fsInputStream Is Nothing Then fsInputStream.Close()
            If Not csTextStream Is Nothing Then csTextStream.Close()
            If Not fsOutputStream Is Nothing Then fsOutputStream.Close()
        End Try
        Return True

    End Function

    Private Function ASCIIString(ByVal moOperation As Mode) As Boolean

        'set key values 
        SetKey(strPassPhrase, strSeedPhrase)

        ' declare I/O Streams based on the requested
        '  operation ( Encrypt or Decrypt ) 
        If moOperation = Mode.Encrypt Then

            ' define Encryption Operations 
            Dim enEncryptor As ICryptoTransform = cryProvider.CreateEncryptor

            ' declare byte base array to use as a holding method for CryptoText

            ' define ASCIIEncoding Object
            Dim AE As New ASCIIEncoding
            Dim bytIn() As Byte
            bytIn = System.Text.Encoding.ASCII.GetBytes(strPlain)
            strEncrypted = Convert.ToBase64String(
                enEncryptor.TransformFinalBlock(
                bytIn, 0, bytIn.Length))
            Return True
            ' ==============
        ElseIf moOperation = Mode.Decrypt Then

            ' define Decryption Operations 
            Dim deDecryptor As ICryptoTransform = cryProvider.CreateDecryptor

            ' declare byte base array to use as a holding method for CryptoText
            Dim bytTemp() As Byte
            bytTemp = Convert.FromBase64String(strEncrypted)
            ' Probably only need to have the Decryptor.TransformFinalBlock()
            '  when the data is not appended, this being the last chunk
            '  of data to have been encrypted may have to be encrypted
            '  as a block.
            strPlain = System.Text.Encoding.ASCII.GetString(
                deDecryptor.TransformFinalBlock(
                bytTemp, 0, bytTemp.Length))
            Return True
        Else
            Throw New System.Exception(
                "Unable to determine appropriate Crypto Operation.")
        End If
    End Function
    Private Sub WaitForExclusiveAccess(ByVal fullPath As String)

        ' This subroutine loops until it can obtain an exclusive
        ' lock on the file.

        Do
            Try
                Dim f As New FileStream(fullPath,
                                        FileMode.Append,
                                        FileAccess.Write,
                                        FileShare.None)
                f.Close()
                Exit Do
            Catch e As Exception
                Thread.Sleep(100) ' Wait for a moment to see if the file gets unlocked.
                ' The file is still locked, so go around the loop and try again.
            End Try
        Loop

    End Sub

    Private Function BitString(ByVal strArray As String,
                               ByVal iBits As BitCount) As Byte()

        Dim byItem() As Byte
        Dim md5Hash As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim bytTemp() As Byte
        ReDim byItem(CInt(iBits - 1))
        bytTemp = md5Hash.ComputeHash(System.Text.Encoding.ASCII.GetBytes(strArray))
        For Idx As Integer = 0 To CInt(iBits - 1)
            byItem(Idx) = bytTemp(Idx)
        Next Idx
        Return byItem

    End Function

    Private Function SetKey(ByVal strKey As String, ByVal strIV As String) As Boolean

        'strKey will serve as Password
        ' -------------------------------------------------------------- 
        ' Determine if the developer set the pass phrase property
        '  if they did not throw an exception indicating that they must
        '  set the PassPhrase property before using the DES algorithm
        If Len(strKey) = 0 Then

            Throw New System.Exception("You must specify a Pass Phrase.")

        ElseIf Len(strIV) = 0 Then

            strIV = ReverseString(strKey)

        End If
        cryProvider.Key = BitString(strKey, BitCount.bits128)
        cryProvider.IV = BitString(strIV, BitCount.bits64)
        cryProvider.Mode = CipherMode.CBC

    End Function

    Private Function ReverseString(ByVal sText As String) As String

        Dim iCount As Integer
        Dim sReverse As String
        Dim iPos As Integer

        If Len(sText) Then
            iPos = Len(sText)
            sReverse = Space(iPos)
            For iCount = iPos To 1 Step -1
                Mid(sReverse, (iPos - iCount) + 1, 1) = Mid(sText, iCount, 1)
            Next
        End If
        Return sReverse

    End Function

#End Region

#End Region

End Class
