Imports System.Text

Public Class util
    ''' <summary>
    ''' Passes an empty default to the API and substitutes sDefault afterwards, so a key that exists
    ''' with an empty value also yields sDefault. The buffer holds 500 characters, so longer values
    ''' are cut off.
    ''' </summary>
    Public Shared Function ReadINI(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
        Dim sTemp = New StringBuilder(500)
        WinApi.GetPrivateProfileString(sSection, sKey, "", sTemp, sTemp.Capacity, sFile)
        ReadINI = sTemp.ToString()
        If Len(ReadINI) = 0 Then
            ReadINI = sDefault
        End If
    End Function
    ''' <summary>
    ''' True only means the call did not throw; the Boolean that the API returns is not checked.
    ''' </summary>
    Public Shared Function WriteIni(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As Boolean
        Try
            WinApi.WritePrivateProfileString(sSection, sKey, sDefault, sFile)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Codes below 128 gain 128 and codes above 128 lose 128, so 'A' (65) becomes 193 and back.
    ''' Applying the function twice restores text that contains no code 128.
    ''' </summary>
    Public Shared Function SimpleCrypt(ByVal Text As String) As String
        'Function to crypt or decrypt a given string
        Dim crypted As String = ""
        Dim i As Integer

        For i = 1 To Len(Text)
'de crypted<128 / decrypted>128
            If Asc(Mid(Text, i, 1)) < 128 Then
                crypted = Asc(Mid(Text, i, 1)) + 128
            ElseIf Asc(Mid(Text, i, 1)) > 128 Then
                crypted = Asc(Mid(Text, i, 1)) - 128
            End If
'substitute the character with the change value
            Mid(Text, i, 1) = Chr(crypted)
        Next

        'Ruturn the crypted/decrypted value
        SimpleCrypt = Text
    End Function
End Class

''' <summary>
''' VB Declare marshals these strings as ANSI by default; GetPrivateProfileString fills the
''' StringBuilder up to nSize characters.
''' </summary>
Class WinApi
    Public Declare Function GetPrivateProfileString Lib "kernel32.dll" (ByVal lpAppName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As StringBuilder, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer


    Public Declare Function WritePrivateProfileString Lib "kernel32.dll" ( _
ByVal lpAppName As String, _
ByVal lpKeyName As String, _
ByVal lpString As String, _
ByVal lpFileName As String _
) As Boolean

End Class
