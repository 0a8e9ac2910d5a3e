''' <summary>
''' Provides two separate reversible text scramblers as shared functions. EnCrypt and DeCrypt swap
''' each character of a fixed alphabet for one taken from one of several row strings. The row
''' depends on the character's position and on a counter that rises at every carriage return.
''' crypt2018 and crypt2018a write a three-character numeric offset, then three hex digits per
''' character, each mixing the character's code, its position and the previous character's code;
''' decrypt2018 reverses that. The two families share no state, and neither can read the other's
''' output.
''' </summary>
Public Class Crypt
    ''' <summary>
    ''' Replaces each character found in AllePos with the character at the same position in the row
    ''' picked for that position, and copies everything else unchanged. The output is the input
    ''' length plus two markers.
    ''' </summary>
    Public Shared Function EnCrypt(inputString As String) As String

        Dim ReturnVal As String = ""
        Dim LenVal, CharCounter As Integer
        Dim TestCharAsc, NewPos As Integer
        Dim NewCode, Pointer As Integer
        Dim TestChar As String
        ''''  Coded  string

        Dim AllePos As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz.,-/@ ='<>"

        Dim Dichtbij(10) As String
        Dichtbij(1) = "K8,CD2PBOpVLJa4NWE>wRb e7.=tGYjy@9Zq<rmTFfcuI0ih5g6n-SzU/vosQlHxXA'k31Md"  'NCB/MUT-code Handbook page A-4
        Dichtbij(2) = "1Di86S Pr@zB.u/4<pW7mclFQsO'qRZoe,05hjknavxEY-Ty>bHw=AtGCN23MIfVd9gJKULX"
        Dichtbij(3) = "gJ-r,z9<xeAvXjyuKswFGn8c'aSR2WPM/iC4HtNp13IOfLVhbB7 6@dTEDq.>lmkoUQ5=0YZ"
        Dichtbij(4) = "jyu<Ksw2WPM/@FGn8c'iC4hbB7 6aSRHtNp13IOfLVdT>EDq.lmkoUQ5=0YZgJ-r,z9xeAvX"
        Dichtbij(5) = ".t94nEfUZM-6>NKu/o YP0rh@dFIHSAwWaLbjDx<X13e'8zCgJ=2cq,7lRyTOm5kGvsiQVpB"
        Dichtbij(6) = "dC-JY'1A8q3oSZjxfMFwzpmHE4,s.P5RcTLiXOtD7WeN9=nkh/@vKrgIluy260>< baQGBVU"
        Dichtbij(7) = "W.pT@KYeFw<5Itz4>i2qQ6fCo1umGSdEs0Ua=Ngn/,HrhV'Xb7lABLPM y39ZD-kxRJvOj8c"
        Dichtbij(8) = "qC3 ITN>gz26xkpvUa1oi0OsRul/tKXVmWMnJL5bZfY@'9wByA7FhDP<rQd=HEe-G.,jSc48"
        Dichtbij(9) = "D=@IhCo2zV<>Wd9GM'vPR3.XYS-rKH75E6g sLZwByklOa4,n1tme0qJu8ATQifNjcpb/FUx"
        Dichtbij(10) = "WxBjPIR-hu62'mN lyT,L.necC403dr9>UA8btp@iDS/vMEZfJGQ1aqOzkKVgXwYF=s<7Ho5"

        NewCode = 1 'reset to original
        LenVal = inputString.Length

        ''''''''''''''''''''''''''''''
        '''    Coding Matching      '
        ''''''''''''''''''''''''''''''
        For CharCounter = 1 To LenVal
            TestChar = inputString.Substring(CharCounter - 1, 1)

            TestCharAsc = Asc(TestChar)

            ' A carriage return is copied unchanged and raises NewCode, which shifts the row
            ' sequence for every later character. A line feed (10) falls outside the range below
            ' and is copied as is.
            If TestCharAsc <> 13 Then

                ' Codes in this range that AllePos lacks, such as ':' or '[', make IndexOf return
                ' -1, which leaves NewPos at 0, so they pass through.
                If (TestCharAsc >= 44 And TestCharAsc <= 122) Or
               (TestCharAsc = 32 Or TestCharAsc = 39) Then


                    ' Gives a row from 1 to 9. With NewCode 1, the first character gives (1 + 17)
                    ' Mod 9 + 1 = 1 and the second gives 2; after one carriage return, the first
                    ' character gives (1 + 34) Mod 9 + 1 = 9.
                    Pointer = (CharCounter + (NewCode * 17)) Mod 9 + 1
                    NewPos = AllePos.IndexOf(TestChar) + 1

                    If NewPos > 0 Then
                        TestChar = Dichtbij(Pointer).Substring(NewPos - 1, 1)
                    End If


                End If

                ReturnVal = ReturnVal + TestChar

            Else

                NewCode = NewCode + 1 'increse the code after a LF CR

                ReturnVal = ReturnVal + TestChar

            End If

        Next CharCounter

        ReturnVal = "^" + ReturnVal + "&"

        Return ReturnVal

    End Function

    Public Shared Function DeCrypt(inputString As String) As String
        'Function decoding
        Dim ReturnVal As String = ""
        Dim LenVal, CharCounter As Integer
        Dim TestCharAsc, NewPos As Integer
        Dim NewCode, Pointer As Integer
        Dim TestChar As String
        'Coded string
        Dim AllePos As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz.,-/@ ='<>"

        Dim Dichtbij(10) As String
        Dichtbij(1) = "K8,CD2PBOpVLJa4NWE>wRb e7.=tGYjy@9Zq<rmTFfcuI0ih5g6n-SzU/vosQlHxXA'k31Md"  'NCB/MUT-code Handbook page A-4
        Dichtbij(2) = "1Di86S Pr@zB.u/4<pW7mclFQsO'qRZoe,05hjknavxEY-Ty>bHw=AtGCN23MIfVd9gJKULX"
        Dichtbij(3) = "gJ-r,z9<xeAvXjyuKswFGn8c'aSR2WPM/iC4HtNp13IOfLVhbB7 6@dTEDq.>lmkoUQ5=0YZ"
        Dichtbij(4) = "jyu<Ksw2WPM/@FGn8c'iC4hbB7 6aSRHtNp13IOfLVdT>EDq.lmkoUQ5=0YZgJ-r,z9xeAvX"
        Dichtbij(5) = ".t94nEfUZM-6>NKu/o YP0rh@dFIHSAwWaLbjDx<X13e'8zCgJ=2cq,7lRyTOm5kGvsiQVpB"
        Dichtbij(6) = "dC-JY'1A8q3oSZjxfMFwzpmHE4,s.P5RcTLiXOtD7WeN9=nkh/@vKrgIluy260>< baQGBVU"
        Dichtbij(7) = "W.pT@KYeFw<5Itz4>i2qQ6fCo1umGSdEs0Ua=Ngn/,HrhV'Xb7lABLPM y39ZD-kxRJvOj8c"
        Dichtbij(8) = "qC3 ITN>gz26xkpvUa1oi0OsRul/tKXVmWMnJL5bZfY@'9wByA7FhDP<rQd=HEe-G.,jSc48"
        Dichtbij(9) = "D=@IhCo2zV<>Wd9GM'vPR3.XYS-rKH75E6g sLZwByklOa4,n1tme0qJu8ATQifNjcpb/FUx"
        Dichtbij(10) = "WxBjPIR-hu62'mN lyT,L.necC403dr9>UA8btp@iDS/vMEZfJGQ1aqOzkKVgXwYF=s<7Ho5"

        ' Drops the ^ and & that EnCrypt adds without checking them, so CharCounter counts the
        ' same positions EnCrypt used. Input shorter than two characters makes Substring throw.
        inputString = inputString.Substring(1, inputString.Length - 2)

        NewCode = 1 'reset to original
        LenVal = inputString.Length


        '''    Decode Matching      '
        For CharCounter = 1 To LenVal
            TestChar = inputString.Substring(CharCounter - 1, 1)

            TestCharAsc = Asc(TestChar)

            If TestCharAsc <> 13 Then

                If (TestCharAsc >= 44 And TestCharAsc <= 122) Or
                   (TestCharAsc = 32 Or TestCharAsc = 39) Then

                    Pointer = (CharCounter + (NewCode * 17)) Mod 9 + 1
                    NewPos = Dichtbij(Pointer).IndexOf(TestChar) + 1

                    If NewPos > 0 Then
                        TestChar = AllePos.Substring(NewPos - 1, 1)
                    End If


                End If

                ReturnVal = ReturnVal + TestChar

            Else

                NewCode = NewCode + 1 'increse the code after a LF CR
                ReturnVal = ReturnVal + TestChar

            End If

        Next CharCounter

        Return ReturnVal

    End Function
    ''' <summary>
    ''' Reads the first three characters as the offset, then groups of three hex digits. Each code
    ''' is recovered by subtracting the position term, the previously decoded code and the offset,
    ''' so characters must be decoded in order. Any failure, such as a short trailing group, a
    ''' non-numeric prefix or a negative code passed to Chr, returns an empty string.
    ''' </summary>
    Public Shared Function decrypt2018(inputString As String) As String
        Dim LenVal, CharCounter As Integer
        Dim ReturnVal As String = ""
        Dim Ref As Integer
        Dim CodedChar2 As String
        Dim TestCharAsc2, OldCharAsc As Integer
        Dim CharIndex As Integer
        Try
            Ref = CInt(inputString.Substring(0, 3))
            LenVal = inputString.Length
            For CharCounter = 4 To LenVal Step 3
                'create given char
                CodedChar2 = inputString.Substring(CharCounter - 1, 3)
                CharIndex = CharIndex + 1
                ' With offset 100, group 0BA at index 1 gives 186 - 21 - 0 - 100 = 65, which is
                ' 'A'. CharIndex mirrors the encoder's CharCounter, so the position term repeats
                ' every 18 characters.
                TestCharAsc2 = CInt("&H" & CodedChar2) - ((CharIndex Mod 18) * 21) - OldCharAsc - Ref
                ReturnVal = ReturnVal + Chr(TestCharAsc2)
                OldCharAsc = TestCharAsc2
            Next CharCounter
        Catch ex As Exception
            ReturnVal = ""
        End Try
        Return ReturnVal
    End Function
    Public Shared Function crypt2018(inputString As String) As String
        Dim TestCharAsc, LenVal, CharCounter As Integer
        Dim ReturnVal As String = ""
        Dim Ref As Integer
        Dim OldTestCharAsc As Integer
        Try
            ' Rnd lies in [0, 1), so the ceiling is 0 to 898 and Ref is 100 to 998, always three
            ' digits, as decrypt2018 requires.
            Ref = CInt(Math.Ceiling(Rnd() * 898)) + 100
            ReturnVal = Ref.ToString()
            LenVal = inputString.Length
            For CharCounter = 1 To LenVal
                'create given char
                TestCharAsc = Asc(inputString.Substring(CharCounter - 1, 1))
                ' For example, 'A' (65) at position 1 with offset 100 gives 65 + 21 + 0 + 100 =
                ' 186, written 0BA. For codes up to 255 the sum stays below 4096, so each group is
                ' exactly three digits.
                ReturnVal = ReturnVal + (TestCharAsc + (CharCounter Mod 18) * 21 + OldTestCharAsc + Ref).ToString("X3")
                OldTestCharAsc = TestCharAsc
            Next CharCounter
        Catch ex As Exception
            ReturnVal = ""
        End Try

        Return ReturnVal
    End Function
    ''' <summary>
    ''' Same encoding as crypt2018, but the caller supplies the offset, so equal arguments give
    ''' equal output. decrypt2018 reads exactly three leading characters, so a round trip needs an
    ''' offset that prints as three digits.
    ''' </summary>
    Public Shared Function crypt2018a(inputString As String, random As Integer) As String
        Dim TestCharAsc, LenVal, CharCounter As Integer
        Dim ReturnVal As String = ""
        Dim OldTestCharAsc As Integer
        Try
            ReturnVal = random.ToString()
            LenVal = inputString.Length
            For CharCounter = 1 To LenVal
                'create given char
                TestCharAsc = Asc(inputString.Substring(CharCounter - 1, 1))
                ReturnVal = ReturnVal + (TestCharAsc + (CharCounter Mod 18) * 21 + OldTestCharAsc + random).ToString("X3")
                OldTestCharAsc = TestCharAsc
            Next CharCounter
        Catch ex As Exception
            ReturnVal = ""
        End Try

        Return ReturnVal
    End Function
End Class
