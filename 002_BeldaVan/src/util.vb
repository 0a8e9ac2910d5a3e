' Shared helpers: ReadINI and WriteIni wrap the WinApi INI calls, falling back to a default on
' empty reads and to False on exceptions. SimpleCrypt shifts each character code by 128.
Imports System.Text

Public Class util

    Public Shared Function ReadINI(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As String
        Dim sTemp As New StringBuilder(500)
        Dim sString As String

        WinApi.GetPrivateProfileString(sSection, sKey, "", sTemp, sTemp.Capacity, sFile)
        sString = sTemp.ToString
        ' A missing key and a key with an empty value look the same here; both return sDefault.
        If Len(sString) = 0 Then
            sString = sDefault
        End If
        Return sString
    End Function

    Public Shared Function WriteIni(ByVal sFile As String, ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String) As Boolean
        Try
            Return WinApi.WritePrivateProfileString(sSection, sKey, sDefault, sFile)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function SimpleCrypt(ByVal Text As String) As String
        Dim i As Integer
        Dim Crypt As String = ""

        For i = 1 To Len(Text)
            ' Codes below 128 gain 128 and codes above 128 lose 128, so A (65) becomes Chr(193),
            ' and a second call turns it back into A.
            If Asc(Mid$(Text, i, 1)) < 128 Then
                Crypt = Asc(Mid$(Text, i, 1)) + 128
            ElseIf Asc(Mid$(Text, i, 1)) > 128 Then
                Crypt = Asc(Mid$(Text, i, 1)) - 128
            End If
            Mid$(Text, i, 1) = Chr(CInt(Crypt))
        Next i
        Return Text
    End Function

End Class
