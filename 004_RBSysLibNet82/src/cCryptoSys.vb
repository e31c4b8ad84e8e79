Imports System.IO
Imports System.Text
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Engines
Imports Org.BouncyCastle.Crypto.Modes
Imports Org.BouncyCastle.Crypto.Paddings
Imports Org.BouncyCastle.Crypto.Parameters
Imports Xceed.FileSystem
Imports Xceed.Zip

''' <summary>
''' The crypto and unzip helpers of the restore program (012) and the restore control (016).
''' </summary>
''' <remarks>
''' Keys. A key given as text is taken as the Latin-1 bytes of its characters (one byte a character, the Windows
''' ANSI byte of each: the pad character 'Û' that CheckandAddKeyLength adds is DB). A key given as hex has two hex
''' digits a byte (StringToHex gives that form). A key longer than its cipher takes is cut to that length; a shorter
''' one is refused.
'''
''' File formats. Every encrypted file is the bare ciphertext of the whole plain file: no header, no salt, PKCS#7
''' padding (the openssl enc default). The openssl commands below make each from a plain file (add -in PLAIN
''' -out FILE; -K takes the key as hex; OpenSSL 3 wants "-provider legacy -provider default" for DES and Blowfish):
'''   DecryptFile(sInFile, sOutFile, sKey, sError), the older DES, and carrickDecryptDES_Str(..., 1):
'''       DES-ECB, key 8 bytes                      openssl enc -des-ecb      -K KEY
'''   DecryptFile(iMethod, ...), method numbers 0..5 (the restore program's method 2..7 less 2):
'''     0 DES       DES-CBC, IV zero, key 8 bytes         openssl enc -des-cbc      -K KEY -iv 0000000000000000
'''     1 3DES      DES-EDE3-CBC, IV zero, key 24 bytes   openssl enc -des-ede3-cbc -K KEY -iv 0000000000000000
'''     2 Blowfish  BF-CBC, IV zero, key 4..56 bytes      openssl enc -bf-cbc       -K KEY -iv 0000000000000000
'''                 (openssl's bf-cbc takes a 16-byte key: make such files with a 16-byte key)
'''     3 AES-128   AES-128-ECB, key 16 bytes             openssl enc -aes-128-ecb  -K KEY
'''     4 AES-192   AES-192-ECB, key 24 bytes             openssl enc -aes-192-ecb  -K KEY
'''     5 AES-256   AES-256-ECB, key 32 bytes             openssl enc -aes-256-ecb  -K KEY
'''   The callers name the older DES "DES_ECB", method 0 "DES_CBC" and methods 3 and 4 "Rijndael_..._ECB"; the
'''   other 64-bit block ciphers go as DES does, AES-256 as the other AES methods.
'''   stringDecrypt: the hex of DES-ECB ciphertext, the key padded to 8 characters with 'Û' as CheckandAddKeyLength
'''   pads a DES key (so the empty key is eight 'Û').
'''   Unzip: a zip archive (traditional PKZIP encryption takes the password's Latin-1 bytes) whose entry comment
'''   holds the file's full base path.
''' Every cipher runs through BouncyCastle: the framework's triple DES refuses a key whose second and third parts
''' are alike, which the 'Û' padding of any key shorter than nine characters gives, and it has no Blowfish.
'''
''' Return codes of the Integer functions: 0 done; 1 a file could not be read or written; 2 the key does not fit
''' the cipher; 3 the file does not decrypt with this key (wrong key, wrong method or a damaged file);
''' 4 the output file exists and may not be replaced.
''' </remarks>
Public Class cCryptoSys

    Private Const ErrFile As Integer = 1
    Private Const ErrKey As Integer = 2
    Private Const ErrDecrypt As Integer = 3
    Private Const ErrExists As Integer = 4

    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    ''' <summary>The ciphers of DecryptFile's method numbers 0..5.</summary>
    Private Shared ReadOnly Methods As CipherForm() = {
        New CipherForm(RBCryptMethod.CS_DES, 8, 8, True),
        New CipherForm(RBCryptMethod.CS_3DES, 24, 24, True),
        New CipherForm(RBCryptMethod.CS_BLOWFISH, 4, 56, True),
        New CipherForm(RBCryptMethod.CS_AES, 16, 16, False),
        New CipherForm(RBCryptMethod.CS_AES, 24, 24, False),
        New CipherForm(RBCryptMethod.CS_AES, 32, 32, False)}

    ''' <summary>The older DES of DecryptFile(sInFile, ...), carrickDecryptDES_Str and stringDecrypt.</summary>
    Private Shared ReadOnly DesEcb As New CipherForm(RBCryptMethod.CS_DES, 8, 8, False)

    ''' <summary>Decrypts a file of the older DES form; the key is text. Returns 0 when done, else an error code with the reason in sError.</summary>
    Public Function DecryptFile(ByVal sInFile As String, ByVal sOutFile As String, ByVal sKey As String, ByRef sError As String) As Integer
        Return DecryptToFile(DesEcb, sInFile, sOutFile, Latin1.GetBytes(sKey), True, sError)
    End Function

    ''' <summary>
    ''' Decrypts sInFile to sOutFile with method iMethod (0..5); sKey is hex when bKeyIsHex, else text; an existing
    ''' sOutFile is replaced only when bOverwrite. Returns False when done, True on an error (no output is left then).
    ''' </summary>
    Public Function DecryptFile(ByRef iMethod As Short, ByRef sInFile As String, ByRef sOutFile As String, ByRef bOverwrite As Boolean, ByRef sKey As String, ByRef bKeyIsHex As Boolean) As Boolean
        Dim sError As String = Nothing
        If iMethod < 0 OrElse iMethod >= Methods.Length Then Return True
        Dim key As Byte()
        Try
            key = If(bKeyIsHex, HexToBytes(sKey), Latin1.GetBytes(sKey))
        Catch ex As FormatException
            Return True
        End Try
        Return DecryptToFile(Methods(iMethod), sInFile, sOutFile, key, bOverwrite, sError) <> 0
    End Function

    ''' <summary>
    ''' Decrypts a DES file into sOutput as text; the key is text. iMode 1 is the older DES form (ECB), any other
    ''' value DES-CBC with a zero IV. Returns 0 when done, else an error code.
    ''' </summary>
    Public Function carrickDecryptDES_Str(ByVal sInFile As String, ByRef sOutput As String, ByVal sKey As String, ByVal iMode As Integer) As Integer
        Dim sError As String = Nothing
        Try
            Using input As New FileStream(sInFile, FileMode.Open, FileAccess.Read), output As New MemoryStream()
                Dim code As Integer = Decrypt(If(iMode = 1, DesEcb, Methods(0)), Latin1.GetBytes(sKey), input, output, sError)
                If code = 0 Then sOutput = Latin1.GetString(output.ToArray())
                Return code
            End Using
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return ErrFile
        End Try
    End Function

    ''' <summary>Decrypts a string kept as hex (the stringDecrypt form in the class remarks); throws when it does not decrypt.</summary>
    Public Function stringDecrypt(ByVal sIn As String, ByVal sKey As String) As String
        Dim key As String = sKey.PadRight(8, ChrW(&HDB))
        Using input As New MemoryStream(HexToBytes(sIn)), output As New MemoryStream()
            DesEcb.Decrypt(Latin1.GetBytes(key), input, output)
            Return Latin1.GetString(output.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' The session cipher of the login name and password sent to the backup server: each character XOR the low five
    ''' bits of the key character at its place (the key repeated). It is its own inverse, and it keeps every character
    ''' in its block of 32, so text stays printable and holds no line break. An empty key leaves the text as it is.
    ''' </summary>
    Public Function DxxDecrypt(ByVal sText As String, ByVal sKey As String) As String
        If String.IsNullOrEmpty(sKey) Then Return sText
        Dim chars As Char() = sText.ToCharArray()
        For i As Integer = 0 To chars.Length - 1
            chars(i) = ChrW(AscW(chars(i)) Xor (AscW(sKey(i Mod sKey.Length)) And &H1F))
        Next
        Return New String(chars)
    End Function

    ''' <summary>The text whose Latin-1 bytes the hex string gives (two digits a byte); throws FormatException on other input.</summary>
    Public Function HexToString(ByRef sHex As String) As String
        Return Latin1.GetString(HexToBytes(sHex))
    End Function

    ''' <summary>The Latin-1 bytes of the text as upper-case hex, two digits a byte.</summary>
    Public Function StringToHex(ByRef sText As String) As String
        Return BitConverter.ToString(Latin1.GetBytes(sText)).Replace("-", "")
    End Function

    ''' <summary>
    ''' Unzips the zip archive strSource into the folder strDest with the password sKey. sTempUnzipFile gets the name
    ''' of the file unzipped (the last one), sFullBasePath its entry comment, sDecompressError the reason of a failure.
    ''' Returns True when done.
    ''' </summary>
    Public Function Unzip(ByVal strSource As String, ByVal strDest As String, ByVal sKey As String, ByRef sTempUnzipFile As String, ByRef sFullBasePath As String, ByRef sDecompressError As String) As Boolean
        Try
            Dim archive As New ZipArchive(New DiskFile(strSource))
            archive.DefaultDecryptionPassword = sKey
            Dim destination As New DiskFolder(strDest)
            For Each zipped As ZippedFile In archive.GetFiles(True)
                zipped.CopyTo(Nothing, Nothing, destination, True)
                sTempUnzipFile = zipped.Name
                sFullBasePath = zipped.Comment
            Next
            Return True
        Catch ex As Exception
            sDecompressError = ex.Message
            Return False
        End Try
    End Function

    Private Shared Function HexToBytes(ByVal sHex As String) As Byte()
        If sHex.Length Mod 2 <> 0 Then Throw New FormatException("A hex string has two digits a byte.")
        Dim bytes(sHex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(sHex.Substring(2 * i, 2), 16)
        Next
        Return bytes
    End Function

    ''' <summary>Decrypts one file into another; on an error the output file it made is deleted.</summary>
    Private Shared Function DecryptToFile(ByVal form As CipherForm, ByVal sInFile As String, ByVal sOutFile As String, ByVal key As Byte(), ByVal bOverwrite As Boolean, ByRef sError As String) As Integer
        If File.Exists(sOutFile) AndAlso Not bOverwrite Then
            sError = "The file " & sOutFile & " exists already."
            Return ErrExists
        End If
        Dim made As Boolean = False
        Dim code As Integer
        Try
            Using input As New FileStream(sInFile, FileMode.Open, FileAccess.Read)
                Using output As New FileStream(sOutFile, FileMode.Create, FileAccess.Write)
                    made = True
                    code = Decrypt(form, key, input, output, sError)
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            sError = ex.Message
            code = ErrFile
        End Try
        If code <> 0 AndAlso made Then File.Delete(sOutFile)
        Return code
    End Function

    Private Shared Function Decrypt(ByVal form As CipherForm, ByVal key As Byte(), ByVal input As Stream, ByVal output As Stream, ByRef sError As String) As Integer
        Try
            form.Decrypt(key, input, output)
            Return 0
        Catch ex As ArgumentException
            sError = ex.Message
            Return ErrKey
        Catch ex As CryptoException
            sError = "The file does not decrypt with this key and method: " & ex.Message
            Return ErrDecrypt
        End Try
    End Function

    ''' <summary>A cipher, the key lengths it takes, and its mode (CBC with a zero IV, or ECB), with PKCS#7 padding.</summary>
    Private NotInheritable Class CipherForm
        Private ReadOnly _family As RBCryptMethod
        Private ReadOnly _minKey As Integer
        Private ReadOnly _maxKey As Integer
        Private ReadOnly _cbc As Boolean

        Public Sub New(ByVal family As RBCryptMethod, ByVal minKey As Integer, ByVal maxKey As Integer, ByVal cbc As Boolean)
            _family = family
            _minKey = minKey
            _maxKey = maxKey
            _cbc = cbc
        End Sub

        ''' <summary>Decrypts input into output; throws ArgumentException on a short key, CryptoException when it does not decrypt.</summary>
        Public Sub Decrypt(ByVal key As Byte(), ByVal input As Stream, ByVal output As Stream)
            If key.Length < _minKey Then Throw New ArgumentException(String.Format("The key has {0} bytes; this method takes {1}.", key.Length, _minKey))
            Dim used(Math.Min(key.Length, _maxKey) - 1) As Byte
            Array.Copy(key, used, used.Length)
            Dim engine As IBlockCipher
            Select Case _family
                Case RBCryptMethod.CS_DES : engine = New DesEngine()
                Case RBCryptMethod.CS_3DES : engine = New DesEdeEngine()
                Case RBCryptMethod.CS_BLOWFISH : engine = New BlowfishEngine()
                Case Else : engine = New AesEngine() ' RBCryptMethod.CS_AES
            End Select
            Dim parameters As ICipherParameters = New KeyParameter(used)
            Dim cipher As PaddedBufferedBlockCipher
            If _cbc Then
                parameters = New ParametersWithIV(parameters, New Byte(engine.GetBlockSize() - 1) {})
                cipher = New PaddedBufferedBlockCipher(New CbcBlockCipher(engine), New Pkcs7Padding())
            Else
                cipher = New PaddedBufferedBlockCipher(engine, New Pkcs7Padding())
            End If
            cipher.Init(False, parameters)
            Dim buffer(65535) As Byte
            Dim result(cipher.GetOutputSize(buffer.Length) - 1) As Byte
            Dim read As Integer = input.Read(buffer, 0, buffer.Length)
            Do While read > 0
                output.Write(result, 0, cipher.ProcessBytes(buffer, 0, read, result, 0))
                read = input.Read(buffer, 0, buffer.Length)
            Loop
            output.Write(result, 0, cipher.DoFinal(result, 0))
        End Sub
    End Class

End Class
