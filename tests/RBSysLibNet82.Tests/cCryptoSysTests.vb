Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports ICSharpCode.SharpZipLib.Zip
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Modes
Imports Org.BouncyCastle.Crypto.Paddings
Imports Org.BouncyCastle.Crypto.Parameters
Imports Xunit

' Encrypted files are made here as the class remarks of cCryptoSys define them: with the framework's DES, triple
' DES and AES, and with BouncyCastle's Blowfish (the framework has none).
Public Class cCryptoSysTests
    Implements IDisposable

    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "rbsyslib-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _crypto As New cCryptoSys()

    Public Sub New()
        Directory.CreateDirectory(_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>A text key padded with 'Û' as the restore program's CheckandAddKeyLength pads it.</summary>
    Private Shared Function Padded(ByVal key As String, ByVal length As Integer) As String
        Return key.PadRight(length, ChrW(&HDB))
    End Function

    ''' <summary>A backup file as the server keeps it: a zip of one catalog file.</summary>
    Private Function MakeZip(ByVal password As String, ByVal comment As String) As String
        Dim zipPath As String = Path.Combine(_dir, "backup.zip")
        Using zip As New ZipOutputStream(File.Create(zipPath))
            zip.Password = password
            zip.PutNextEntry(New ZipEntry("catalog.mdb") With {.Comment = comment})
            Dim data As Byte() = Encoding.ASCII.GetBytes("catalog rows of the latest backup")
            zip.Write(data, 0, data.Length)
        End Using
        Return zipPath
    End Function

    Private Shared Function Encrypt(ByVal method As Integer, ByVal key As Byte(), ByVal plain As Byte()) As Byte()
        If method = 2 Then
            Dim blowfish As New PaddedBufferedBlockCipher(New CbcBlockCipher(New BlowfishEngine()), New Pkcs7Padding())
            blowfish.Init(True, New ParametersWithIV(New KeyParameter(key), New Byte(7) {}))
            Return blowfish.DoFinal(plain)
        End If
        Dim algorithm As SymmetricAlgorithm
        Select Case method
            Case 0, -1 : algorithm = DES.Create()
            Case 1 : algorithm = TripleDES.Create()
            Case Else : algorithm = Aes.Create()
        End Select
        algorithm.Mode = If(method = 0 OrElse method = 1, CipherMode.CBC, CipherMode.ECB)
        algorithm.Padding = PaddingMode.PKCS7
        algorithm.Key = key
        algorithm.IV = New Byte(algorithm.BlockSize \ 8 - 1) {}
        Using encryptor As ICryptoTransform = algorithm.CreateEncryptor()
            Return encryptor.TransformFinalBlock(plain, 0, plain.Length)
        End Using
    End Function

    <Theory>
    <InlineData(0, "secret", 8)>
    <InlineData(1, "abcdefghijklmnopq", 24)>
    <InlineData(2, "secret", 0)>
    <InlineData(5, "secret", 32)>
    Public Sub EachMethodDecryptsAFileMadeByAStandardCipher(ByVal method As Short, ByVal textKey As String, ByVal keyLength As Integer)
        Dim zipBytes As Byte() = File.ReadAllBytes(MakeZip(Nothing, ""))
        Dim key As String = Padded(textKey, keyLength)
        Dim encrypted As String = Path.Combine(_dir, "backup!mdb")
        File.WriteAllBytes(encrypted, Encrypt(method, Latin1.GetBytes(key), zipBytes))
        Dim decrypted As String = Path.Combine(_dir, "catalog.zip")

        Assert.False(_crypto.DecryptFile(method, encrypted, decrypted, True, _crypto.StringToHex(key), True))
        Assert.Equal(zipBytes, File.ReadAllBytes(decrypted))
    End Sub

    <Fact>
    Public Sub OlderDesDecryptsToAFileAndToText()
        Dim key As String = Padded("secret", 8)
        Dim keyFile As String = Path.Combine(_dir, "key.rbk")
        File.WriteAllBytes(keyFile, Encrypt(-1, Latin1.GetBytes(key), Encoding.ASCII.GetBytes("EncryptionKey=abc123")))
        Dim decrypted As String = Path.Combine(_dir, "key.txt")
        Dim sError As String = Nothing
        Dim text As String = Nothing

        Assert.Equal(0, _crypto.DecryptFile(keyFile, decrypted, key, sError))
        Assert.Equal("EncryptionKey=abc123", File.ReadAllText(decrypted))
        Assert.Equal(0, _crypto.carrickDecryptDES_Str(keyFile, text, key, 1))
        Assert.Equal("EncryptionKey=abc123", text)
        Assert.Equal(3, _crypto.carrickDecryptDES_Str(keyFile, text, Padded("other", 8), 1))
    End Sub

    <Fact>
    Public Sub APasswordZipUnzipsWithItsEntryComment()
        Dim password As String = Padded("secret", 8)
        Dim codePage As Integer = ZipStrings.CodePage
        Dim zipPath As String
        ZipStrings.CodePage = 28591
        Try
            zipPath = MakeZip(password, "C:\Data\Backup\catalog.mdb")
        Finally
            ZipStrings.CodePage = codePage
        End Try
        Dim unzipped As String = Nothing, basePath As String = Nothing, sError As String = Nothing

        Assert.True(_crypto.Unzip(zipPath, Path.Combine(_dir, "out"), password, unzipped, basePath, sError))
        Assert.Equal("catalog.mdb", unzipped)
        Assert.Equal("C:\Data\Backup\catalog.mdb", basePath)
        Assert.Equal("catalog rows of the latest backup", File.ReadAllText(Path.Combine(_dir, "out", "catalog.mdb")))
        Assert.False(_crypto.Unzip(zipPath, Path.Combine(_dir, "out2"), "secret", unzipped, basePath, sError))
        Assert.False(String.IsNullOrEmpty(sError))
    End Sub

    <Fact>
    Public Sub StringDecryptTakesTheEmptyKeyAsEightPadCharacters()
        Dim hex As String = BitConverter.ToString(Encrypt(-1, Latin1.GetBytes(Padded("", 8)), Encoding.ASCII.GetBytes("backupuser"))).Replace("-", "")
        Assert.Equal("backupuser", _crypto.stringDecrypt(hex, ""))
    End Sub

End Class
