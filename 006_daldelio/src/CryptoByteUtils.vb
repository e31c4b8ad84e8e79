Option Strict Off
Option Explicit On

''' <summary>
''' Byte and hex helpers of the crypto calls (modDecrypt calls it by name).
''' </summary>
Public Module CryptoByteUtils

    ''' <summary>
    ''' The text a hex string spells, two digits a character (its byte's code, as Latin-1): "414243" gives "ABC".
    ''' An odd last digit is left out.
    ''' </summary>
    Public Function bu_Hex2Str(ByVal strHex As String) As String
        Dim sb As New System.Text.StringBuilder(Len(strHex) \ 2)
        For i As Integer = 1 To Len(strHex) - 1 Step 2
            sb.Append(ChrW(CInt("&H" & Mid(strHex, i, 2))))
        Next
        Return sb.ToString()
    End Function

End Module
