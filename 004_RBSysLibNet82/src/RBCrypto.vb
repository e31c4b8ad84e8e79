''' <summary>
''' Declares a public enum that gives four cipher-named members the fixed codes 1 through 4.
''' </summary>
Public Module RBCrypto
    Public Enum RBCryptMethod
        CS_AES = 1
        CS_BLOWFISH = 2
        CS_3DES = 3
        CS_DES = 4
    End Enum
End Module
