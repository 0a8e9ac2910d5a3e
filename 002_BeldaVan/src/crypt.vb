Imports System

''' <summary>
''' Holds three encode/decode pairs of character-substitution routines. In each pair, the two
''' methods must use identical tables and position rules, so editing a table or formula in one
''' method and not its partner breaks round trips.
''' </summary>
Public Class Crypt
    ''' <summary>
    ''' Replaces each ASCII letter or digit with the character at the same index in one of nine
    ''' rows. The row comes from the 1-based position: (p Mod 9) + 1, so positions 1 to 8 use rows 2
    ''' to 9, position 9 uses row 1, and the cycle repeats. Other characters are copied as they are,
    ''' so the output is as long as the input. A Nothing input throws on .Length.
    ''' </summary>
    Public Shared Function Crypt2026(ByVal inputString As String) As String
        Dim outputString As String = ""
        Dim c As String
        Dim p, o, cp As Integer

        Dim tabO As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"

        Dim tab(10) As String
        tab(1) = "K8CD2PBOpVLJa4NWEwRbe7tGYjy9ZqrmTFfcuI0ih5g6nSzUvosQlHxXAk31Md"
        tab(2) = "1Di86SPrzBu4pW7mclFQsOqRZoe05hjknavxEYTybHwAtGCN23MIfVd9gJKULX"
        tab(3) = "gJrz9xeAvXjyuKswFGn8caSR2WPMiC4HtNp13IOfLVhbB76dTEDqlmkoUQ50YZ"
        tab(4) = "jyuKsw2WPMFGn8ciC4hbB76aSRHtNp13IOfLVdTEDqlmkoUQ50YZgJrz9xeAvX"
        tab(5) = "t94nEfUZM6NKuoYP0rhdFIHSAwWaLbjDxX13e8zCgJ2cq7lRyTOm5kGvsiQVpB"
        tab(6) = "dCJY1A8q3oSZjxfMFwzpmHE4sP5RcTLiXOtD7WeN9nkhvKrgIluy260baQGBVU"
        tab(7) = "WpTKYeFw5Itz4i2qQ6fCo1umGSdEs0UaNgnHrhVXb7lABLPMy39ZDkxRJvOj8c"
        tab(8) = "qC3ITNgz26xkpvUa1oi0OsRultKXVmWMnJL5bZfY9wByA7FhDPrQdHEeGjSc48"
        tab(9) = "DIhCo2zVWd9GMvPR3XYSrKH75E6gsLZwByklOa4n1tme0qJu8ATQifNjcpbFUx"

        Dim lentekst As Integer = inputString.Length

        For p = 1 To lentekst
            c = inputString.Substring(p - 1, 1)
            ' ToLower lets uppercase letters pass the same range test, and anything that is not a
            ' letter or digit skips substitution.
            If (c.ToLower() >= "a" And c.ToLower() <= "z") Or (c.ToLower() >= "0" And c.ToLower() <= "9") Then
                o = (p Mod 9) + 1
                cp = tabO.IndexOf(c) + 1
                ' A character that passes the test but is absent from tabO gives IndexOf -1 and
                ' therefore cp 0, and it is kept unchanged.
                If cp > 0 Then
                    c = tab(o).Substring(cp - 1, 1)
                End If
            End If
            outputString = outputString + c
        Next
        Return outputString

    End Function


    ''' <summary>
    ''' Inverse of Crypt2026: it chooses the same row for each position, finds the character's index
    ''' in that row, and emits the tabO character at that index. Round trips hold only while these
    ''' rows match Crypt2026's copies index for index.
    ''' </summary>
    Public Shared Function DeCrypt2026(ByVal inputString As String) As String
        Dim outputString As String = ""
        Dim c As String
        Dim p, o, cppo As Integer

        Dim tabO As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"

        Dim tab(10) As String
        tab(1) = "K8CD2PBOpVLJa4NWEwRbe7tGYjy9ZqrmTFfcuI0ih5g6nSzUvosQlHxXAk31Md"
        tab(2) = "1Di86SPrzBu4pW7mclFQsOqRZoe05hjknavxEYTybHwAtGCN23MIfVd9gJKULX"
        tab(3) = "gJrz9xeAvXjyuKswFGn8caSR2WPMiC4HtNp13IOfLVhbB76dTEDqlmkoUQ50YZ"
        tab(4) = "jyuKsw2WPMFGn8ciC4hbB76aSRHtNp13IOfLVdTEDqlmkoUQ50YZgJrz9xeAvX"
        tab(5) = "t94nEfUZM6NKuoYP0rhdFIHSAwWaLbjDxX13e8zCgJ2cq7lRyTOm5kGvsiQVpB"
        tab(6) = "dCJY1A8q3oSZjxfMFwzpmHE4sP5RcTLiXOtD7WeN9nkhvKrgIluy260baQGBVU"
        tab(7) = "WpTKYeFw5Itz4i2qQ6fCo1umGSdEs0UaNgnHrhVXb7lABLPMy39ZDkxRJvOj8c"
        tab(8) = "qC3ITNgz26xkpvUa1oi0OsRultKXVmWMnJL5bZfY9wByA7FhDPrQdHEeGjSc48"
        tab(9) = "DIhCo2zVWd9GMvPR3XYSrKH75E6gsLZwByklOa4n1tme0qJu8ATQifNjcpbFUx"
        tab(10) = "WxBjPIRhu62mNlyTLnecC403dr9UA8btpiDSvMEZfJGQ1aqOzkKVgXwYFs7Ho5"

        Dim lentekst As Integer = inputString.Length

        For p = 1 To lentekst
            c = inputString.Substring(p - 1, 1)
            If (c.ToLower() >= "a" And c.ToLower() <= "z") Or (c.ToLower() >= "0" And c.ToLower() <= "9") Then
                o = (p Mod 9) + 1
                ' A character missing from the row gives cppo 0 and passes through unchanged.
                cppo = tab(o).IndexOf(c) + 1
                If cppo > 0 Then
                    c = tabO.Substring(cppo - 1, 1)
                End If
            End If
            outputString = outputString + c
        Next
        Return outputString
    End Function

    ''' <summary>
    ''' Substitutes over a wider alphabet that adds punctuation and space, choosing the row from
    ''' both the character position and a line counter. Carriage returns (code 13) are copied and
    ''' advance the counter. The result is wrapped in a leading "^" and a trailing "&amp;", which
    ''' DeCrypt removes.
    ''' </summary>
    Public Shared Function EnCrypt(ByVal inputString As String) As String
        Dim o, ch As String
        Dim lentekst, i, p, q, cp, cca As Integer
        o = ""

        Dim tabO As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz.,-/@ =" & "'" & "<>"

        Dim tab(10) As String
        tab(1) = "K8,CD2PBOpVLJa4NWE>wRb e7.=tGYjy@9Zq<rmTFfcuI0ih5g6n-SzU/vosQlHxXA'k31Md"
        tab(2) = "1Di86S Pr@zB.u/4<pW7mclFQsO'qRZoe,05hjknavxEY-Ty>bHw=AtGCN23MIfVd9gJKULX"
        tab(3) = "gJ-r,z9<xeAvXjyuKswFGn8c'aSR2WPM/iC4HtNp13IOfLVhbB7 6@dTEDq.>lmkoUQ5=0YZ"
        tab(4) = "jyu<Ksw2WPM/@FGn8c'iC4hbB7 6aSRHtNp13IOfLVdT>EDq.lmkoUQ5=0YZgJ-r,z9xeAvX"
        tab(5) = ".t94nEfUZM-6>NKu/o YP0rh@dFIHSAwWaLbjDx<X13e'8zCgJ=2cq,7lRyTOm5kGvsiQVpB"
        tab(6) = "dC-JY'1A8q3oSZjxfMFwzpmHE4,s.P5RcTLiXOtD7WeN9=nkh/@vKrgIluy260>< baQGBVU"
        tab(7) = "W.pT@KYeFw<5Itz4>i2qQ6fCo1umGSdEs0Ua=Ngn/,HrhV'Xb7lABLPM y39ZD-kxRJvOj8c"
        tab(8) = "qC3 ITN>gz26xkpvUa1oi0OsRul/tKXVmWMnJL5bZfY@'9wByA7FhDP<rQd=HEe-G.,jSc48"
        tab(9) = "D=@IhCo2zV<>Wd9GM'vPR3.XYS-rKH75E6g sLZwByklOa4,n1tme0qJu8ATQifNjcpb/FUx"
        tab(10) = "WxBjPIR-hu62'mN lyT,L.necC403dr9>UA8btp@iDS/vMEZfJGQ1aqOzkKVgXwYF=s<7Ho5"

        ' i counts lines starting at 1, while p counts every character, CRs included.
        i = 1
        lentekst = inputString.Length

        For p = 1 To lentekst
            ch = inputString.Substring(p - 1, 1)
            cp = Asc(ch)
            If cp = 13 Then
                i = i + 1
                o = o + ch
            Else
                ' Codes 44 (",") to 122 ("z") plus space and apostrophe are candidates. Characters
                ' in that range that are missing from tabO, such as ":" or "?", fail the cca check
                ' and stay unchanged.
                If (cp >= Asc(",") And cp <= Asc("z")) Or (cp = Asc(" ") Or cp = Asc("'")) Then
                    ' Example: with p = 1 on the first line, (1 + 17) Mod 9 = 0 gives row 1, and p
                    ' = 2 gives row 2. After one CR, i = 2 adds 34 instead, so the same text on a
                    ' later line maps differently.
                    q = ((p + (i * 17)) Mod 9) + 1
                    cca = tabO.IndexOf(ch) + 1
                    If cca > 0 Then
                        ch = tab(q).Substring(cca - 1, 1)
                    End If
                End If
                o = o + ch
            End If
        Next
        ' DeCrypt strips exactly one character from each end, so these markers must stay single
        ' characters.
        o = "^" & o & "&"
        Return o
    End Function

    ''' <summary>
    ''' Inverse of EnCrypt: it mirrors EnCrypt's row choice and line counting, and maps each
    ''' character from its row index back to tabO. Because p is counted after the markers are
    ''' removed, it lines up with EnCrypt's p.
    ''' </summary>
    Public Shared Function DeCrypt(ByVal inputString As String) As String
        Dim outputString As String = ""
        Dim c As String
        Dim lenTekst, i, p, cppo, mcode As Integer

        Dim tabO As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz.,-/@ ='<>"

        Dim tab(10) As String

        tab(1) = "K8,CD2PBOpVLJa4NWE>wRb e7.=tGYjy@9Zq<rmTFfcuI0ih5g6n-SzU/vosQlHxXA'k31Md"
        tab(2) = "1Di86S Pr@zB.u/4<pW7mclFQsO'qRZoe,05hjknavxEY-Ty>bHw=AtGCN23MIfVd9gJKULX"
        tab(3) = "gJ-r,z9<xeAvXjyuKswFGn8c'aSR2WPM/iC4HtNp13IOfLVhbB7 6@dTEDq.>lmkoUQ5=0YZ"
        tab(4) = "jyu<Ksw2WPM/@FGn8c'iC4hbB7 6aSRHtNp13IOfLVdT>EDq.lmkoUQ5=0YZgJ-r,z9xeAvX"
        tab(5) = ".t94nEfUZM-6>NKu/o YP0rh@dFIHSAwWaLbjDx<X13e'8zCgJ=2cq,7lRyTOm5kGvsiQVpB"
        tab(6) = "dC-JY'1A8q3oSZjxfMFwzpmHE4,s.P5RcTLiXOtD7WeN9=nkh/@vKrgIluy260>< baQGBVU"
        tab(7) = "W.pT@KYeFw<5Itz4>i2qQ6fCo1umGSdEs0Ua=Ngn/,HrhV'Xb7lABLPM y39ZD-kxRJvOj8c"
        tab(8) = "qC3 ITN>gz26xkpvUa1oi0OsRul/tKXVmWMnJL5bZfY@'9wByA7FhDP<rQd=HEe-G.,jSc48"
        tab(9) = "D=@IhCo2zV<>Wd9GM'vPR3.XYS-rKH75E6g sLZwByklOa4,n1tme0qJu8ATQifNjcpb/FUx"
        tab(10) = "WxBjPIR-hu62'mN lyT,L.necC403dr9>UA8btp@iDS/vMEZfJGQ1aqOzkKVgXwYF=s<7Ho5"

        ' Drops the first and last characters without checking them; input shorter than two
        ' characters makes Substring throw.
        inputString = inputString.Substring(1, inputString.Length - 2)
        i = 1
        lenTekst = inputString.Length

        For p = 1 To lenTekst
            c = inputString.Substring(p - 1, 1)
            Dim cppc As Integer = Asc(c)
            ' A CR advances the line counter exactly as in EnCrypt, which keeps mcode in step with
            ' the row used for encoding.
            If cppc <> 13 Then
                If (cppc >= 44 And cppc <= 122) Or (cppc = 32 Or cppc = 39) Then
                    mcode = ((p + i * 17) Mod 9) + 1
                    cppo = tab(mcode).IndexOf(c) + 1
                    If cppo > 0 Then
                        c = tabO.Substring(cppo - 1, 1)
                    End If
                End If
                outputString = outputString + c
            Else
                i = i + 1
                outputString = outputString + c
            End If
        Next
        Return outputString
    End Function

    ''' <summary>
    ''' Decodes crypt2018 output. The first three characters are a decimal salt, and each following
    ''' group of three hex digits yields one character. Each character is the group value minus (n
    ''' Mod 18) * 21, minus the previous decoded code, minus the salt, with n counting from 1.
    ''' Example: "1470E9" gives salt 147 and 0xE9 = 233, so 233 - 21 - 0 - 147 = 65, which is "A".
    ''' </summary>
    Public Shared Function decrypt2018(ByVal inputString As String) As String
        Dim ok As String = ""
        Dim code As String
        Dim teller As Integer
        Dim prev As Integer
        Dim len As Integer
        Dim [char] As Integer
        Dim nieuw_code As Integer
        Dim plt As Integer

        Try
            plt = CInt(inputString.Substring(0, 3))
            len = inputString.Length
            ' Groups start at positions 4, 7, 10 and so on; a trailing group shorter than three
            ' characters makes Substring throw.
            For teller = 4 To len Step 3
                code = inputString.Substring(teller - 1, 3)
                [char] = [char] + 1
                nieuw_code = CInt("&H" & code) - ([char] Mod 18) * 21 - prev - plt
                ok = ok & Chr(nieuw_code)
                prev = nieuw_code
            Next
        Catch ex As Exception
            ' Any failure, such as non-digit salt, a non-hex group, a short group or a value Chr
            ' rejects, discards all decoded text and returns an empty string.
            ok = ""
        End Try
        Return ok
    End Function


    ''' <summary>
    ''' Writes the salt as a decimal prefix, then encodes each character as hex of its code plus
    ''' (position Mod 18) * 21, plus the previous character's code, plus the salt. Example with salt
    ''' 147: "A" (65) at position 1 gives 65 + 21 + 0 + 147 = 233, written "0E9", so the output is
    ''' "1470E9".
    ''' </summary>
    Public Shared Function crypt2018(ByVal inputString As String) As String
        Dim ok As String = ""
        Dim code As Integer
        Dim teller As Integer
        Dim prev As Integer
        Dim len As Integer
        Dim plt As Integer

        Try
            plt = CInt(Math.Ceiling(Rnd() * 898)) + 100
            plt = 147
            ' decrypt2018 reads exactly three characters for the salt, so the salt must stay
            ' within 100 to 999.
            ok = plt.ToString
            len = inputString.Length
            For teller = 1 To len
                code = Asc(inputString.Substring(teller - 1, 1))
                ' X3 pads to at least three digits, but the decoder reads exactly three, so each
                ' sum must stay at or below 0xFFF.
                ok = ok & ((code + (teller Mod 18) * 21) + prev + plt).ToString("X3")
                ' prev keeps the raw character code, not the encoded value, which is what
                ' decrypt2018 subtracts.
                prev = code
            Next
        Catch ex As Exception
            ' Any exception while encoding yields an empty string rather than a partial result.
            ok = ""
        End Try
        Return ok
    End Function
End Class
