''' <summary>
''' Plain record with public fields only: numeric identifiers, a sequence number, a request number
''' and a text id.
''' </summary>
Public Class FdnVerkeerData
    Public fdnVerkeerId As Long
    Public fdnVolgNr As Integer
    Public aanvraagNr As String
    Public gebruikerId As Long
    Public tpId As String
End Class
