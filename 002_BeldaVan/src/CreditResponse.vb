''' <summary>
''' Plain result holders filled by WelratixClient: statusCode is always set, and the other fields
''' come from a 200 body or from error text.
''' </summary>
Public Class CreditResponse
    Public statusCode As String
    Public id As Integer
    Public secret As String
    Public message As String
End Class

Public Class UploadResponse

    Public statusCode As String
    Public url As String
    Public message As String
End Class

Public Class CreditError
    Public welratixError As List(Of String)
End Class
