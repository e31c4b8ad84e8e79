Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
''' <summary>
''' Finds the program's license files through registry values, decrypts each with BLF_Hex using a
''' pass phrase built from one decoded byte, and splits the plain text on "^" into key=value records
''' whose values are copied into fields such as LCSexpirelicense or LocalAuth.
''' </summary>
Module modDecrypt
	
	Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
	''' <summary>
	''' The two RegQueryValueEx declarations differ only in the type of lpData (Integer or String
	''' buffer), so the argument type passed picks which one is called.
	''' </summary>
	Private Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As Integer, ByRef lpcbData As Integer) As Integer
	
	Private Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer
	Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
	
	Private Declare Function RegCreateKeyEx Lib "advapi32.dll" Alias "RegCreateKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal Reserved As Integer, ByVal lpClass As String, ByVal dwOptions As Integer, ByVal samDesired As Integer, ByRef lpSecurityAttributes As LocalRegistry.SECURITY_ATTRIBUTES, ByRef phkResult As Integer, ByRef lpdwDisposition As Integer) As Integer
	Private Declare Function RegSetValueEx Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpData As String, ByVal cbData As Integer) As Integer
	Private Declare Function RegOpenKey Lib "advapi32.dll" Alias "RegOpenKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer

    ''' <summary>
    ''' lpcbName is ByRef, so each call writes the length of the returned name back into the
    ''' caller's variable; AltProductID relies on that.
    ''' </summary>
    Private Declare Function RegEnumKeyEx Lib "advapi32.dll" Alias "RegEnumKeyExA" (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpName As String, ByRef lpcbName As Integer, ByVal lpReserved As Integer, ByVal lpClass As String, ByRef lpcbClass As Int32, ByRef lpftLastWriteTime As IntPtr) As Integer

    Private Declare Function DxXCrypted Lib "Stamin32" (ByVal txt As String, ByVal key As String, ByVal Offset As Integer) As String
	
	''' <summary>
	''' Calls CNV_BytesFromHexStr twice: first with a count of zero, taking its return as the number
	''' of bytes, then again with a buffer of that size. When the first return is zero or less, the
	''' result is the array set below.
	''' </summary>
	Public Function cnvBytesFromHexStr(ByRef strHex As String) As Object
		Dim bytCtr, bytHex() As Byte
		Dim lngBytes, lngD As Integer
		Dim bytTemp As Byte

        ' Set before any work, so the early exit below still returns the array held at that point.
        cnvBytesFromHexStr = VB6.CopyArray(bytHex)


        lngBytes = CNV_BytesFromHexStr(bytTemp, 0, strHex)
		
		If lngBytes <= 0 Then Exit Function
		
		ReDim bytHex(0 To lngBytes - 1)
		lngBytes = CNV_BytesFromHexStr(bytHex(0), lngBytes, strHex)
		
		' Shrinks the array to the count reported by the second call.
		ReDim Preserve bytHex(0 To lngBytes - 1)
		
        cnvBytesFromHexStr = VB6.CopyArray(bytHex)
	End Function
	
	
	'EXP Maint Is Stored In lcs/expiremaint = ddmmyyyy
	'                       lcs/expirelicense = ddmmyyyy
	
	Public Function DecryptLCSFile() As Boolean
        ' On Error Resume Next means a failing step, such as a missing file or a short Split
        ' result, leaves variables at their defaults and the function carries on.
        On Error Resume Next
		Dim lngR As Integer
		Dim newlcs As String
		Dim strPR As String
		Dim bytHexPR() As Byte
		Dim PassPhrase As String
		Dim LUP As Short
		Dim lngCT As Integer
		Dim FoldLoc As String
		Dim i As Short
		Dim HaveDir As Boolean
		Dim strXPR As String
		
		FoldLoc = LocalRegistry.GetLocalMachineRegSetting("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\{948CE7CB-9D25-11D4-9C95-000039A6B115}", "InstallLocation", "")
		FoldLoc = FoldLoc & "\rbspuid0.rma"
		' When FoldLoc is not found as a directory, the function returns False only if rbspuid.rma
		' in the application folder has zero length; otherwise it goes on to read FoldLoc.
		If Not System.IO.Directory.Exists(FoldLoc) Then
			If FileLen((AppendBS(My.Application.Info.DirectoryPath) & "rbspuid.rma")) = 0 Then
				DecryptLCSFile = False
				Exit Function
			End If
		End If
		
		strXPR = AltProductID()
		If strXPR = "" Then
			DecryptLCSFile = False
			Exit Function
		End If
		
		
        bytHexPR = cnvBytesFromHexStr(strXPR)

        ' The pass phrase is the decimal text of the first byte decoded from the product ID plus
        ' "8706"; for example, a product ID starting "1F" gives byte 31 and phrase "318706".
        PassPhrase = CStr(bytHexPR(0))
        PassPhrase = PassPhrase & "8706"
        ' File number 1 is fixed, and DecryptFile uses the same number, so the two must not run at
        ' the same time. LineInput drops line ends, so all lines join into one hex string.
        FileOpen(1, FoldLoc, OpenMode.Input)
		
		Do While Not EOF(1)
			Dim tmp As String
			
			tmp = LineInput(1)
			strPR = strPR & tmp
		Loop 
		
		FileClose(1)
		
		newlcs = strPR
		
		' Removes a single trailing LF or CR if one is left.
		If InStr(VB.Right(newlcs, 1), Chr(10), CompareMethod.Binary) Then
			newlcs = VB.Left(newlcs, Len(newlcs) - 1)
		ElseIf InStr(VB.Right(newlcs, 1), Chr(13), CompareMethod.Binary) Then 
			newlcs = VB.Left(newlcs, Len(newlcs) - 1)
		End If
		
		' Pads with "0" characters to a multiple of 32; for example, length 70 gives 70 Mod 32 =
		' 6, so 26 zeros are added to reach 96.
		If (Len(newlcs) Mod 32) <> 0 Then
			Dim Cnt As Short
			Cnt = (Len(newlcs) Mod 32)
			Cnt = 32 - Cnt
			newlcs = newlcs & New String("0", Cnt)
		End If
		
		' The output buffer is pre-sized with spaces to the input length, and the result is read
		' back from it.
		strPR = New String(" ", Len(newlcs))
		lngR = BLF_Hex(strPR, newlcs, PassPhrase, False)
		
		' True is set here, before parsing, so a file that decrypts and contains "[root]" returns
		' True even if no expiry record is found.
		If lngR = 0 Then
			DecryptLCSFile = True
		Else
			DecryptLCSFile = False
			Exit Function
		End If
		
		strPR = CryptoByteUtils.bu_Hex2Str(strPR)
		strLCS = Split(strPR, "^")
		
		Dim HaveRoot As Boolean
		
		' A record containing "[root]" anywhere must be present, or the result is False.
		For i = 0 To UBound(strLCS)
			If InStr(strLCS(i), "[root]") Then
				HaveRoot = True
				Exit For
			End If
		Next 
		
		If Not HaveRoot Then
			DecryptLCSFile = False
			Exit Function
		End If
		
        ' Each record containing a key name as a substring is split at "=", and element 1 is cut
        ' at the first LF and trimmed; "expiremaint=31122030" gives "31122030". A later matching
        ' record overwrites an earlier one.
        For LUP = 0 To UBound(strLCS)
            If InStr(strLCS(LUP), "expirelicense") Then
                Dim strA() As String
                strA = Split(strLCS(LUP), "=")
                LCSexpirelicense = Trim(StripFeed(strA(1)))
            End If
            If InStr(strLCS(LUP), "expiremaint") Then
                Dim strB() As String
                strB = Split(strLCS(LUP), "=")
                LCSexpiremaint = Trim(StripFeed(strB(1)))
            End If
            If InStr(strLCS(LUP), "expireafter") Then
                Dim strC() As String
                strC = Split(strLCS(LUP), "=")
                LCSexpireafter = Trim(StripFeed(strC(1)))
            End If

        Next LUP
		
	End Function
	
	''' <summary>
	''' Tries the ProductID value under the braced uninstall key, then the unbraced key, then the
	''' Uninstall key itself, and finally enumerates the Uninstall subkeys for a name containing the
	''' identifier. The first non-empty value stops the search; "" means none was found.
	''' </summary>
	Public Function AltProductID() As String
        On Error Resume Next
		Dim prodid As Object
		Dim DavidCount As Integer
		Dim DavidSAM As Object
		Dim NameSize As Integer = 255
		Dim hKey As Integer
		Dim HKEY_LOCAL_MACHINE As Object = &H80000002
		
		Dim tmpKeyBuf As String
		
		prodid = LocalRegistry.GetLocalMachineRegSetting("Software\Microsoft\Windows\CurrentVersion\Uninstall\{948CE7CB-9D25-11D4-9C95-000039A6B115}", "ProductID", "")
		If prodid = "" Then
            prodid = LocalRegistry.GetLocalMachineRegSetting("Software\Microsoft\Windows\CurrentVersion\Uninstall\948CE7CB-9D25-11D4-9C95-000039A6B115", "ProductID", "")
			If prodid <> "" Then
				AltProductID = prodid
				Exit Function
			End If
		End If
		
		If prodid = "" Then
            prodid = LocalRegistry.GetLocalMachineRegSetting("Software\Microsoft\Windows\CurrentVersion\Uninstall\", "ProductID", "")
			If prodid <> "" And prodid <> "extendit" Then
				AltProductID = prodid
				Exit Function
			End If
		End If
		
		If prodid = "" Then
			If RegOpenKey(HKEY_LOCAL_MACHINE, "Software\Microsoft\Windows\CurrentVersion\Uninstall\", hKey) = 0 Then
				tmpKeyBuf = Space(255)
				' DavidSAM is never assigned, so the comparison is against zero, the success code.
				' Any other return, such as the end of the subkeys, stops the loop.
				Do While RegEnumKeyEx(hKey, DavidCount, tmpKeyBuf, NameSize, 0, vbNullString, 0, 0) = DavidSAM
					If Err.Number <> 0 Then Exit Do ' the call raised an error: Resume Next would go on here for ever
					' NameSize now holds the length written by the call, so Left cuts off the
					' padding; a substring match also accepts braced or otherwise decorated names.
					If InStr(StripNulls(VB.Left(tmpKeyBuf, NameSize)), "948CE7CB-9D25-11D4-9C95-000039A6B115") Then
						prodid = LocalRegistry.GetLocalMachineRegSetting("Software\Microsoft\Windows\CurrentVersion\Uninstall\" & VB.Left(tmpKeyBuf, NameSize), "ProductID", "")
						AltProductID = prodid
						Exit Function
					Else
						DavidCount = DavidCount + 1
						' Both are reset because the call shrinks NameSize to the last name's
						' length; without this, a longer next name would not fit.
						tmpKeyBuf = Space(255)
						NameSize = 255
					End If
				Loop 
				RegCloseKey(hKey)
			End If
		End If
		AltProductID = prodid
	End Function
	
	''' <summary>
	''' Ensures a trailing "\" and, when strSub is given, appends it with "/" turned into "\", one
	''' leading "\" dropped and a trailing "\" ensured; AppendBS("C:\A", "/b/c") gives "C:\A\b\c\".
	''' </summary>
	Public Function AppendBS(ByVal strA As String, Optional ByVal strSub As String = "") As String
        On Error Resume Next
		If VB.Right(strA, 1) <> "\" Then
			AppendBS = strA & "\"
		Else
			AppendBS = strA
		End If
		If strSub <> "" Then
			Dim tstrSub As String
			If InStr(strSub, "/", CompareMethod.Binary) <> 0 Then
				tstrSub = Replace(strSub, "/", "\")
			Else
				tstrSub = strSub
			End If
			If VB.Left(tstrSub, 1) = "\" Then
				tstrSub = VB.Right(tstrSub, Len(tstrSub) - 1)
			End If
			If VB.Right(tstrSub, 1) = "\" Then
				AppendBS = AppendBS & tstrSub
			Else
				AppendBS = AppendBS & tstrSub & "\"
			End If
		End If
	End Function
	
	''' <summary>
	''' Keeps only the text before the first LF; because OriginalStr is ByRef, the caller's variable
	''' is cut as well.
	''' </summary>
	Public Function StripFeed(ByRef OriginalStr As String) As String
        On Error Resume Next
		If InStr(OriginalStr, Chr(10)) > 0 Then
			OriginalStr = VB.Left(OriginalStr, InStr(OriginalStr, Chr(10)) - 1)
		End If
        StripFeed = OriginalStr
	End Function
	
	''' <summary>
	''' Same as StripFeed, but cuts at the first CR.
	''' </summary>
	Public Function StripNewLine(ByRef OriginalStr As String) As String
        On Error Resume Next
		If InStr(OriginalStr, Chr(13)) > 0 Then
			OriginalStr = VB.Left(OriginalStr, InStr(OriginalStr, Chr(13)) - 1)
		End If
        StripNewLine = OriginalStr
		
		
	End Function
	
	
	''' <summary>
	''' Reads prd &amp; ".lcs" from the common files folder, derives the pass phrase from the first
	''' byte of the file's own base name read as hex, and returns the auth value. It returns "" when
	''' the file is missing and Nothing when no auth value is found.
	''' </summary>
	Public Function DecryptFile(ByRef prd As String) As String
        On Error Resume Next
        Dim newfl As String
        Dim i As Short
        Dim lngR As Integer
        Dim newlcs As String
        Dim strPR As String
        Dim bytHexPR() As Byte

        Dim PassPhrase As String
        Dim LUP As Short
        Dim lngCT As Integer
        Dim FoldLoc As String
        FoldLoc = LocalRegistry.GetLocalMachineRegSetting("SOFTWARE\Microsoft\Windows\CurrentVersion\", "CommonFilesDir", "")
        FoldLoc = AppendBS(FoldLoc) & prd & ".lcs"
        If Not System.IO.File.Exists(FoldLoc) Then
            DecryptFile = ""
            Exit Function
        End If

        newfl = FileNameOnly(FoldLoc)

        ' The base name must be hex text; "A1B2" yields byte 161 and phrase "1618706".
        bytHexPR = cnvBytesFromHexStr(newfl)

        PassPhrase = CStr(bytHexPR(0))
        PassPhrase = PassPhrase & "8706"
        FileOpen(1, FoldLoc, OpenMode.Input)

        Do While Not EOF(1)
            Dim tmp As String

            tmp = LineInput(1)
            strPR = strPR & tmp
        Loop

        FileClose(1)

        newlcs = strPR

        ' Uses the same padding as DecryptLCSFile, but with no trailing line-end trim first.
        If (Len(newlcs) Mod 32) <> 0 Then
            Dim Cnt As Short
            Cnt = (Len(newlcs) Mod 32)
            Cnt = 32 - Cnt
            newlcs = newlcs & New String("0", Cnt)
        End If

        strPR = New String(" ", Len(newlcs))
        lngR = BLF_Hex(strPR, newlcs, PassPhrase, False)

        strPR = CryptoByteUtils.bu_Hex2Str(strPR)
        Dim LCSstr() As String
        LCSstr = Split(strPR, "^")

        For LUP = 0 To UBound(LCSstr)
            If InStr(LCSstr(LUP), "expiremaint") Then
                Dim strA() As String
                strA = Split(LCSstr(LUP), "=")
                LocalExpMaint = Trim(StripFeed(strA(1)))
            End If
            If InStr(LCSstr(LUP), "expirelicense") Then
                Dim strB() As String
                strB = Split(LCSstr(LUP), "=")
                LocalExpLicense = Trim(StripFeed(strB(1)))
            End If
            ' Any record containing "auth" as a substring sets LocalAuth, so the last such record
            ' wins.
            If InStr(LCSstr(LUP), "auth") Then
                Dim strC() As String
                strC = Split(LCSstr(LUP), "=")
                LocalAuth = Trim(StripFeed(strC(1)))
            End If
        Next LUP


        If LocalAuth <> "" Then
            DecryptFile = LocalAuth
        End If


    End Function

    ''' <summary>
    ''' Finds the position just after the last "\", then cuts at the last "."; "C:\x\AB12.lcs" gives
    ''' "AB12", and a name with no dot is returned whole.
    ''' </summary>
    Public Function FileNameOnly(ByRef sIn As String) As String
        On Error Resume Next
        Dim nLoc As Short
        Dim nLast As Short
        Dim fn As String
        Dim DirLen As Short
        nLoc = 1 : nLast = 0

        While nLoc
            nLoc = InStr(CInt(nLoc), sIn, "\")
            ' In a single-line If, both statements after Then run only when a "\" was found; nLoc
            ' then points past it for the next search.
            If nLoc > 0 Then nLoc = nLoc + 1 : nLast = nLoc
        End While

        If nLast Then
            fn = Mid(sIn, nLast, Len(sIn) - nLast + 1) 'value after last '\'
        Else
            fn = sIn
        End If
        For DirLen = Len(fn) To 1 Step -1
            If Mid(fn, DirLen, 1) = "." Then
                fn = VB.Left(fn, DirLen - 1)
                Exit For
            End If
        Next DirLen

        FileNameOnly = fn
    End Function
End Module
