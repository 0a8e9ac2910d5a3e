Imports OfficeOpenXml
Imports System.IO

''' <summary>
''' Looks up codes for a subagent in a two-sheet Excel workbook whose path comes from the
''' LocatieExcelBestand setting.
''' </summary>
Public Class GetRrdiFromExcel
    ''' <summary>
    ''' Path to a per-day log file under the application's log folder, stamped with today's date as
    ''' yyyy-MM-dd.
    ''' </summary>
    Dim logFile As String = String.Format(AppDomain.CurrentDomain.BaseDirectory + "\log\Log_{0}.txt", Date.Today.ToString("yyyy-MM-dd"))

    ''' <summary>
    ''' Finds the subagent's row by matching its id in column A of the first worksheet. When
    ''' occasion is set it reads the code from column G; otherwise it reads from the column whose
    ''' row-1 header equals merk. That code is then matched in column A of the second worksheet, and
    ''' column B of that row gives the employee number. A missing or ambiguous match leaves the
    ''' field Nothing, and only a missing file throws.
    ''' </summary>
    Public Function GetRrdiNumber(ByVal subagentId As Long, ByVal merk As String, ByVal occasion As Boolean) As WelratixCodes
        Dim codes As New WelratixCodes
        Dim currentRange As IEnumerable(Of ExcelRangeBase) = Nothing
        Dim currentRange2 As IEnumerable(Of ExcelRangeBase) = Nothing

        Dim fileLocation As String = My.Settings.LocatieExcelBestand
        If Not IO.File.Exists(fileLocation) Then
            Throw New Exception("Excel Bestand, met RRDI-nummers, niet gevonden.")
        End If
        Using xlPackage As New ExcelPackage(New FileInfo(fileLocation))

            Dim worksheet1 = xlPackage.Workbook.Worksheets(1)
            ' Non-numeric or empty cells convert to 0, so a subagentId of 0 matches each of them
            ' and then usually fails the single-match test below.
            currentRange = worksheet1.Cells("a:a").Where(Function(cell) convertToLong(cell.GetValue(Of String), 0) = subagentId).Select(Function(cell) cell.First)

            ' Exactly one match is required, so duplicate ids are treated the same as no match.
            If Not currentRange Is Nothing AndAlso currentRange.Count = 1 Then
                If occasion Then
                    codes.RrdiNumber = currentRange(0).Offset(0, 6).GetValue(Of String)
                Else
                    Dim currentRangeMerk = worksheet1.Cells("1:1").Where(Function(cell) cell.GetValue(Of String) = merk).Select(Function(cell) cell.First)
                    If Not currentRangeMerk Is Nothing AndAlso currentRangeMerk.Count = 1 Then
                        ' Example: a merk header in D1 gives colNr 4, so Offset(0, 3) from column
                        ' A reads column D of the subagent row.
                        Dim colNr As Integer = GetColumNr(currentRangeMerk(0).Address)
                        codes.RrdiNumber = currentRange(0).Offset(0, colNr - 1).GetValue(Of String)
                    End If
                End If
            End If

            ' The second sheet is only consulted once a code has been found.
            If Not codes.RrdiNumber Is Nothing Then
                Dim worksheet2 = xlPackage.Workbook.Worksheets(2)
                currentRange2 = worksheet2.Cells("a:a").Where(Function(cell) cell.GetValue(Of String) = codes.RrdiNumber).Select(Function(cell) cell.First)
                If Not currentRange2 Is Nothing AndAlso currentRange2.Count = 1 Then
                    codes.EmployeeNumber = currentRange2(0).Offset(0, 1).GetValue(Of String)
                End If
            End If
        End Using

        Return codes
    End Function

    ''' <summary>
    ''' Returns _default for Nothing or unparsable text, such as "12a", because a failed TryParse
    ''' leaves result at zero.
    ''' </summary>
    Private Function convertToLong(value As String, _default As Long) As Long
        Dim result As Long = _default
        If value IsNot Nothing Then
            If Not Long.TryParse(value, result) Then
                result = _default
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Turns an A1-style address into a 1-based column number: "D1" gives 68 - 64 = 4, and "AB12"
    ''' gives 1 * 26 + 2 = 28. An address with three or more letters returns 0.
    ''' </summary>
    Private Function GetColumNr(address As String) As Integer
        Dim onlyColumnsAlpha As String = Text.RegularExpressions.Regex.Replace(address, "[\d]", "")
        Dim colnr As Integer = 0
        Dim chars As Char() = onlyColumnsAlpha.ToCharArray()
        If onlyColumnsAlpha.Length = 1 Then
            colnr = colnr + Asc(onlyColumnsAlpha) - 64
        ElseIf onlyColumnsAlpha.Length = 2 Then
            colnr = (Asc(chars(0)) - 64) * 26 + Asc(chars(1)) - 64
        End If
        Return colnr
    End Function

End Class
