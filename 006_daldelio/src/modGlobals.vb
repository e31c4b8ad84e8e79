' Holds definitions shared across the program: registry key paths, declarations of native
' cryptographic functions, public fields that any code can read or change, and a helper that trims
' strings at a null character. Nothing here initializes the fields, so the arrays and strings
' start as Nothing and the Booleans as False until other code assigns them.
Option Strict Off
Option Explicit On

Module modGlobals

    Public Const REG_MAIN As String = "Software\FennoVik, Inc."
    Public Const REG_VERSION As String = "Software\FennoVik, Inc.\Versions"
    Public Const REG_CLIENT_PATH As String = "Software\FennoVik, Inc.\Remote Backup\Settings"
    Public Const REG_RBS_SETTINGS As String = "Software\FennoVik, Inc.\RBSServer\Settings"
    ''' <summary>
    ''' RBS_INSTALL and REG_PRODUCT_KEY differ only in the case of their first segment. Registry key
    ''' names are case-insensitive, so both open the same Uninstall subkey.
    ''' </summary>
    Public Const RBS_INSTALL As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{948CE7CB-9D25-11D4-9C95-000039A6B115}"
    Public Const REG_PRODUCT_KEY As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\{948CE7CB-9D25-11D4-9C95-000039A6B115}"
    ''' <summary>
    ''' REG_ALT_KEY and REG_UNINSTALL hold the same text, ending in a backslash so a subkey name can
    ''' be appended. REG_ALT_KEY1 uses the same identifier as above but without braces.
    ''' </summary>
    Public Const REG_ALT_KEY As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\"
    Public Const REG_ALT_KEY1 As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\948CE7CB-9D25-11D4-9C95-000039A6B115"
    Public Const REG_UNINSTALL As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\"
    Public Const REG_COMMON As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\"
    Public Const REG_DALDELIO As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion"
    ''' <summary>
    ''' These Declares bind to native entry points by name, and their ByVal String arguments are
    ''' marshaled as ANSI text by default.
    ''' </summary>
    Public Declare Function BLF_Hex Lib "diCryptoSys.dll" (ByVal sOutput As String, ByVal sInput As String, ByVal sKey As String, ByVal bEncrypt As Boolean) As Integer
    Public Declare Function BLF_File Lib "diCryptoSys.dll" (ByVal sFileOut As String, ByVal sFileIn As String, ByRef aKey As Byte, ByVal lngKeyLen As Integer, ByVal bEncrypt As Boolean, ByVal sMode As String, ByRef aInitV As Byte) As Integer
    Public Declare Function CNV_BytesFromHexStr Lib "diCryptoSys.dll" (ByRef abData As Byte, ByVal nDataLen As Integer, ByVal strHex As String) As Integer

    ''' <summary>
    ''' Module-level Public fields live for the whole process, and one shared copy is seen by every
    ''' caller, so an assignment anywhere is visible everywhere.
    ''' </summary>
    Public veryoldversion As Boolean
    Public strUpdate() As String
    Public strVersions As String
    Public strV() As String
    Public strVnumber() As String
    Public strVmaint() As String
    Public strDates As String
    Public strD() As String
    Public strR() As String
    Public strText As String
    Public strT() As String
    Public strLinks As String
    Public silentmode As Boolean
    Public specialmode As Boolean
    Public strL() As String
    Public strGoTo() As String
    Public strRun() As String
    Public strMessages As String
    Public strM() As String
    Public InstVersions() As String
    Public showlink() As String
    Public GetVerStr() As String
    Public strExpText() As String
    Public strExpLink() As String
    Public strhtml() As String
    ''' <summary>
    ''' Declared as Short, like total, so it holds only values from -32768 to 32767.
    ''' </summary>
    Public upperlimit As Short

    Public LCSexpireafter As String
    Public LCSexpiremaint As String
    Public LCSexpirelicense As String
    Public strLCS() As String
    Public glboverride As Boolean
    Public glboverride1 As Boolean
    Public glbExpText As String
    Public glbExpLink As String
    Public glbText As String
    Public glbLink As String
    Public LocalExpMaint As String
    Public LocalExpLicense As String
    Public LocalAuth As String
    Public errtxt As String
    Public total As Short
    Public noupdates As String
    Public veryoldversionindex() As String


    Public oldversion As String

    Public clientmode As Boolean
    Public clientsilentmode As Boolean
    Public isDevLog As String


    ''' <summary>
    ''' Cuts the text at the first Chr(0). For example, "abc" &amp; Chr(0) &amp; "xyz" yields "abc",
    ''' and text with no Chr(0) comes back unchanged. Because the argument is ByRef, the caller's
    ''' variable is shortened as well.
    ''' </summary>
    Public Function StripNulls(ByRef OriginalStr As String) As String

        ' Any runtime error in the truncation is skipped, so the argument is returned as it stands
        ' at that point.
        On Error Resume Next

        If InStr(OriginalStr, Chr(0)) > 0 Then OriginalStr = Left(OriginalStr, InStr(OriginalStr, Chr(0)) - 1)

        StripNulls = OriginalStr

    End Function

End Module
