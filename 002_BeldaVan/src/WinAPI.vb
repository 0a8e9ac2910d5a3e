' Declares two kernel32 INI-file functions used by util: GetPrivateProfileString copies a key's
' value into a caller-sized StringBuilder, and WritePrivateProfileString writes a value under a
' section and key.
Imports System.Text
Imports System.Runtime.InteropServices

Friend Class WinApi
    Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias _
            "GetPrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As _
            String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, _
            ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function WritePrivateProfileString(lpAppName As String, lpKeyName As String, lpString As String, lpFileName As String) As Boolean
    End Function

End Class
