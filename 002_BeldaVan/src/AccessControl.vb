''' <summary>
''' Holds two endpoint and API-key string pairs as public fields, the second pair named for updates.
''' </summary>
Public Class AccessControl
    Public endpoint As String
    Public apiKey As String
    Public endpointUpdate As String
    Public apiKeyUpdate As String
    Public Sub SetOptions(scope As String, tenant As String)
    End Sub
End Class
