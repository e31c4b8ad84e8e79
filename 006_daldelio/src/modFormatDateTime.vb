Option Strict Off
Option Explicit On
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Module modFormatDateTime
	
	
	' Declarations used for doing Regional Date String
	Public RegionalDateString As String
	''' <summary>
	''' RegionalDateString caches the system short-date pattern after the first lookup, so later
	''' calls skip GetLocaleInfo.
	''' </summary>
	Public RegionalTimeString As String
    Public Const LOCALE_SYSTEM_DEFAULT As Integer = 1024
    ' For TIME Format
	Public Const LOCALE_STIMEFORMAT As Integer = &H1003S
	' For SHORT DATE Format  i.e. 2/10/97
	Public Const LOCALE_SSHORTDATE As Integer = &H1F
    Public Declare Function GetLocaleInfo Lib "kernel32" Alias "GetLocaleInfoA" (ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As String, ByVal cchData As Integer) As Integer
    Public Declare Function GetTimeFormat Lib "kernel32" Alias "GetTimeFormatA" (ByVal Locale As Integer, ByVal dwFlags As Integer, ByRef lpTime As SYSTEMTIME, ByVal lpFormat As String, ByVal lpTimeStr As String, ByVal cchTime As Integer) As Integer
    Public Declare Function GetDateFormat Lib "kernel32" Alias "GetDateFormatA" (ByVal Locale As Integer, ByVal dwFlags As Integer, ByRef lpDate As SYSTEMTIME, ByVal lpFormat As String, ByVal lpDateStr As String, ByVal cchDate As Integer) As Integer
    Public Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Integer
    End Structure

    ''' <summary>
    ''' Only year, month and day are filled, so the time fields stay zero. GetDateFormat writes into
    ''' a 255-character buffer and returns a count that includes the terminating null, hence lLen -
    ''' 1. On failure the count is 0 and astr stays unset.
    ''' </summary>
    Public Function FormatDateAPI(ByRef MyDate As Date) As String
        Dim astr As String
        Dim lLen As Integer
        Dim msDate As SYSTEMTIME
        Dim fsTemp As New VB6.FixedLengthString(255)

        msDate.wYear = Year(MyDate)
        msDate.wMonth = Month(MyDate)
        msDate.wDay = Day(MyDate)
        If RegionalDateString = "" Then
            lLen = GetLocaleInfo(LOCALE_SYSTEM_DEFAULT, LOCALE_SSHORTDATE, fsTemp.Value, 255)
            If lLen > 1 Then RegionalDateString = Left(fsTemp.Value, lLen - 1)
        End If
        lLen = GetDateFormat(LOCALE_SYSTEM_DEFAULT, 0, msDate, RegionalDateString, fsTemp.Value, Len(fsTemp.Value))
        If lLen > 1 Then astr = Left(fsTemp.Value, lLen - 1)
        FormatDateAPI = astr

    End Function

    ''' <summary>
    ''' Same as FormatDateAPI, but the strings are converted to numbers implicitly under Option
    ''' Strict Off, so non-numeric text raises an error. With a "M/d/yyyy" pattern, ("2", "10",
    ''' "1997") gives "2/10/1997".
    ''' </summary>
    Public Function FormatRegDateAPI(ByRef strMonth As String, ByRef strDay As String, ByRef strYear As String) As String
        Dim astr As String
        Dim lLen As Integer
        Dim msDate As SYSTEMTIME
        Dim fsTemp As New VB6.FixedLengthString(255)

        msDate.wYear = strYear
        msDate.wMonth = strMonth
        msDate.wDay = strDay

        If RegionalDateString = "" Then
            lLen = GetLocaleInfo(LOCALE_SYSTEM_DEFAULT, LOCALE_SSHORTDATE, fsTemp.Value, 255)
            If lLen > 1 Then RegionalDateString = Left(fsTemp.Value, lLen - 1)
        End If
        lLen = GetDateFormat(LOCALE_SYSTEM_DEFAULT, 0, msDate, RegionalDateString, fsTemp.Value, Len(fsTemp.Value))
        If lLen > 1 Then astr = Left(fsTemp.Value, lLen - 1)
        FormatRegDateAPI = astr

    End Function

End Module
