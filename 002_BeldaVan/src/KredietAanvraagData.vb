''' <summary>
''' Plain record with public fields only: product, label and company identifiers, Decimal amounts
''' and percentage, integer term and concept type.
''' </summary>
Public Class KredietAanvraagData
    Public productCodeMij As String
    Public labelId As Long
    Public leenBedrag As Decimal
    Public looptijd As Integer
    Public dkPerc As Decimal
    Public restSaldo As Decimal
    Public aanbetaling As Decimal
    Public productId As Long
    Public productCode As String
    Public maatschappijId As Long
    Public conceptType As Integer
End Class
