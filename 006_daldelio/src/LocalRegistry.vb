Option Strict Off
Option Explicit On
Imports Microsoft.Win32

''' <summary>
''' Reads the machine's settings for the updater (the module modDecrypt calls it by name).
''' </summary>
Public Module LocalRegistry

    ''' <summary>The SECURITY_ATTRIBUTES record of advapi32's RegCreateKeyEx.</summary>
    Public Structure SECURITY_ATTRIBUTES
        Dim nLength As Integer
        Dim lpSecurityDescriptor As Integer
        Dim bInheritHandle As Integer
    End Structure

    ''' <summary>
    ''' The value sValueName of HKEY_LOCAL_MACHINE\sKey as text; sDefault when the key or the value is not there.
    ''' </summary>
    Public Function GetLocalMachineRegSetting(ByVal sKey As String, ByVal sValueName As String, ByVal sDefault As String) As String
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(sKey.TrimEnd("\"c))
            If key Is Nothing Then Return sDefault
            Dim value As Object = key.GetValue(sValueName)
            If value Is Nothing Then Return sDefault
            Return CStr(value)
        End Using
    End Function

End Module
