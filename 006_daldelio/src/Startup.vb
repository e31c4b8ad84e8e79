Option Strict Off
Option Explicit On

''' <summary>
''' The updater's start: reads the licence (DecryptLCSFile) and the product licences named on the command line
''' (DecryptFile, the .lcs files in the common files folder) and reports their expiry dates in the system's
''' short-date form, or that there is no licence.
''' daldelio.exe [product ...]
''' </summary>
Module Startup

    Sub Main(ByVal args() As String)
        Dim msg As String
        If DecryptLCSFile() Then
            msg = "Licence expires " & ExpiryDate(LCSexpirelicense) & ", maintenance expires " & ExpiryDate(LCSexpiremaint)
        Else
            msg = "Not licensed"
        End If
        For Each prd As String In args
            If DecryptFile(prd) <> "" Then
                msg = msg & vbCrLf & prd & ": licence expires " & ExpiryDate(LocalExpLicense) & ", maintenance expires " & ExpiryDate(LocalExpMaint)
            Else
                msg = msg & vbCrLf & prd & ": not licensed"
            End If
        Next
        Console.WriteLine(msg)
    End Sub

    ''' <summary>A licence date (ddmmyyyy) in the system's short-date form.</summary>
    Private Function ExpiryDate(ByVal ddmmyyyy As String) As String
        If Len(ddmmyyyy) <> 8 Then Return ddmmyyyy
        Return FormatRegDateAPI(Mid(ddmmyyyy, 3, 2), Left(ddmmyyyy, 2), Right(ddmmyyyy, 4))
    End Function

End Module
