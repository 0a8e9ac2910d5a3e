' Calls a credit-application REST service through RestSharp, using Newtonsoft.Json for bodies.
' Each method builds its own RestClient and request, adds JSON and Api-Key headers, forces TLS
' 1.2, executes synchronously and logs. It then turns the HTTP status into a result object whose
' status code is always set, so HTTP errors come back as data rather than exceptions.
' SendCreditRequest and GetUploadUrl carry identical 422 parsing and log only in Debug mode.
' GetModels and GetProducten use the second endpoint and key.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports RestSharp
Imports Newtonsoft.Json

Friend Class WelratixClient

    ''' <summary>
    ''' Holds the endpoint and key pairs from the constructor. endpoint and apiKey serve the
    ''' application and upload calls, while endpointUpdate and apiKeyUpdate serve the model and
    ''' template calls.
    ''' </summary>
    Private ACL As AccessControl
    ''' <summary>
    ''' Computed once per instance from today's date, so an instance still alive after midnight
    ''' keeps logging to the earlier day's file. The log folder under the base directory must
    ''' already exist, or AppendAllText throws.
    ''' </summary>
    Private logFile As String = String.Format(AppDomain.CurrentDomain.BaseDirectory & "\log\Log_{0}.txt", DateTime.Today.ToString("yyyy-MM-dd"))
    ''' <summary>
    ''' Stamped to the millisecond at construction, so every debug body written by one instance is
    ''' appended to the same file with no separator between them.
    ''' </summary>
    Private jsonFile As String = String.Format(AppDomain.CurrentDomain.BaseDirectory & "\log\json_{0}.json", DateTime.Now.ToString("yyyy-MM-dd HHmm-ssfff"))
    Private jsonFileResponse As String = String.Format(AppDomain.CurrentDomain.BaseDirectory & "\log\jsonResponse_{0}.json", DateTime.Now.ToString("yyyy-MM-dd HHmm-ssfff"))

    Public Sub New(Endpoint As String, apiKey As String, EndpointUpdate As String, apiKeyUpdate As String)

        ACL = New AccessControl
        ACL.endpoint = Endpoint
        ACL.apiKey = apiKey

        ACL.endpointUpdate = EndpointUpdate
        ACL.apiKeyUpdate = apiKeyUpdate

    End Sub

    Public Function SendCreditRequest(creditRequest As CR.CreditRequest) As CreditResponse

        Dim rc As RestClient = New RestClient(ACL.endpoint)

        Dim request As RestRequest = New RestRequest("/api/maex/applications")
        request.Method = Method.POST
        Dim result As CreditResponse = New CreditResponse

        Dim serializerSettings As JsonSerializerSettings
        serializerSettings = New JsonSerializerSettings
        ' Fields left as Nothing are dropped from the body, while Integer, Single and Boolean
        ' fields are always sent, as 0 or False when unset.
        serializerSettings.NullValueHandling = NullValueHandling.Ignore
        request.AddHeader("Content-Type", "application/json")
        request.AddHeader("accept", "application/json")
        request.AddHeader("Api-Key", ACL.apiKey)
        ' The body is serialized here and again for the debug file below with the same settings,
        ' so the logged JSON matches what is sent.
        request.AddParameter("application/json", Newtonsoft.Json.JsonConvert.SerializeObject(creditRequest, serializerSettings), ParameterType.RequestBody)

        If My.Settings.Debug Then IO.File.AppendAllText(jsonFile, Newtonsoft.Json.JsonConvert.SerializeObject(creditRequest, serializerSettings))

        ' This sets the protocol for the whole process, not only for this request, and must come
        ' before Execute to apply to the connection.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        ' Transport failures show up in the response rather than as an exception, with a status
        ' code that matches neither case below, so they end in Case Else.
        Dim response As IRestResponse = rc.Execute(request)

        If My.Settings.Debug Then
            IO.File.AppendAllText(logFile, DateTime.Now.ToString & " - Request: zie aparte JsonFile" & vbNewLine & vbNewLine)
            IO.File.AppendAllText(logFile, DateTime.Now.ToString & " - Response-code: " & response.StatusCode.ToString & vbNewLine & "Response-content:" & response.Content & vbNewLine & vbNewLine)
        End If

        ' Zie whitepaper, bladzijde 36
        Select Case response.StatusCode
            ' The string literals are converted to numbers and compared with the numeric value of
            ' HttpStatusCode, so "200" matches OK.
            Case "200" 'OK
                If My.Settings.Debug Then IO.File.AppendAllText(jsonFileResponse, response.Content)

                result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CreditResponse)(response.Content)
                result.statusCode = response.StatusCode
            Case "422" 'Unprocessable entity
                Dim welratixError As String = ""
                ' Takes the first quoted string inside each square-bracketed list. For
                ' {"email":["is invalid","is required"]} the single match yields is invalid, and
                ' is required is not captured.
                Dim errorRegex As New Regex("\[.*?\""(.*?)\"".*?\]", RegexOptions.Singleline)
                Dim matches = errorRegex.Matches(response.Content)
                If matches.Count > 0 Then
                    For Each errorMatch As Match In matches
                        welratixError = welratixError & errorMatch.Groups(1).Value & vbNewLine
                    Next
                Else
                    ' This is the fallback when no bracketed list exists: it skips the three
                    ' characters after message and captures up to the next quote, so
                    ' "message":"Bad input" yields Bad input.
                    errorRegex = New Regex("message...(.*?)\""", RegexOptions.Singleline)
                    matches = errorRegex.Matches(response.Content)
                    If matches.Count > 0 Then
                        For Each errorMatch As Match In matches
                            welratixError = welratixError & errorMatch.Groups(1).Value & vbNewLine
                        Next
                    End If
                End If
                ' Each extracted text ends with a newline; when neither pattern matches, message
                ' is an empty string.
                result.message = welratixError
            Case Else
                result.message = response.Content
        End Select

        ' Assigning the enum to a String gives its number, such as 200, whereas the debug log
        ' above uses ToString and writes the name, such as OK.
        result.statusCode = response.StatusCode
        Return result

    End Function

    ''' <summary>
    ''' The reference is inserted into the path unescaped, and on a GET RestSharp sends the secret
    ''' as a query-string parameter.
    ''' </summary>
    Public Function GetUploadUrl(externalReference As String, secret As String) As UploadResponse

        Dim rc As RestClient = New RestClient(ACL.endpoint)
        Dim request As RestRequest = New RestRequest("/api/maex/applications/" & externalReference & "/url")
        request.Method = Method.GET
        Dim result As UploadResponse = New UploadResponse

        request.AddHeader("Content-Type", "application/json")
        request.AddHeader("accept", "application/json")
        request.AddHeader("Api-Key", ACL.apiKey)
        request.AddParameter("secret", secret)


        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim response As IRestResponse = rc.Execute(request)

        ' Only the response is logged here, and only when Debug is on.
        If My.Settings.Debug Then IO.File.AppendAllText(logFile, DateTime.Now.ToString & " - Response-code: " & response.StatusCode.ToString & vbNewLine & "Response-content:" & response.Content & vbNewLine & vbNewLine)

        ' Zie whitepaper, bladzijde 36
        Select Case response.StatusCode
            Case "200" 'OK
                result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of UploadResponse)(response.Content)
                result.statusCode = response.StatusCode
            ' This is the same 422 parsing as in SendCreditRequest, so a change to one copy must
            ' be made in the other.
            Case "422" 'Unprocessable entity
                Dim welratixError As String = ""
                Dim errorRegex As New Regex("\[.*?\""(.*?)\"".*?\]", RegexOptions.Singleline)
                Dim matches = errorRegex.Matches(response.Content)
                If matches.Count > 0 Then
                    For Each errorMatch As Match In matches
                        welratixError = welratixError & errorMatch.Groups(1).Value & vbNewLine
                    Next
                Else
                    errorRegex = New Regex("message...(.*?)\""", RegexOptions.Singleline)
                    matches = errorRegex.Matches(response.Content)
                    If matches.Count > 0 Then
                        For Each errorMatch As Match In matches
                            welratixError = welratixError & errorMatch.Groups(1).Value & vbNewLine
                        Next
                    End If
                End If
                result.message = welratixError
            Case Else
                result.message = response.Content
        End Select

        result.statusCode = response.StatusCode
        Return result

    End Function

    ''' <summary>
    ''' Uses the update endpoint and key, and logs every response whatever the Debug setting.
    ''' </summary>
    Public Function GetModels() As ResponseModellen

        Dim rc As RestClient = New RestClient(ACL.endpointUpdate)
        Dim request As RestRequest = New RestRequest("/api/maex/models")
        request.Method = Method.GET
        Dim result As ResponseModellen = New ResponseModellen

        request.AddHeader("Content-Type", "application/json")
        request.AddHeader("accept", "application/json")
        request.AddHeader("Api-Key", ACL.apiKeyUpdate)

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim response As IRestResponse = rc.Execute(request)

        File.AppendAllText(logFile, DateTime.Now.ToString & " - Response-code: " & response.StatusCode.ToString & vbNewLine & "Response-content:" & response.Content & vbNewLine & vbNewLine)

        Select Case response.StatusCode
            Case "200" 'OK
                ' Expects the body to be a bare JSON array. On any other status Modellen stays
                ' unset and Message reads like fout code 404.
                result.Modellen = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Model))(response.Content)
                result.Statuscode = response.StatusCode
            Case Else
                result.Statuscode = response.StatusCode
                result.Message = "fout code " & response.StatusCode
        End Select

        Return result

    End Function

    Public Function GetProducten(productSoort As String) As ResponseProducten

        Dim rc As RestClient = New RestClient(ACL.endpointUpdate)
        ' productSoort becomes a path segment exactly as given, unescaped, between /api/maex/ and
        ' /quotation-templates.
        Dim request As RestRequest = New RestRequest("/api/maex/" & productSoort & "/quotation-templates")
        request.Method = Method.GET
        Dim result As ResponseProducten = New ResponseProducten

        request.AddHeader("Content-Type", "application/json")
        request.AddHeader("accept", "application/json")
        request.AddHeader("Api-Key", ACL.apiKeyUpdate)

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim response As IRestResponse = rc.Execute(request)

        File.AppendAllText(logFile, DateTime.Now.ToString & " - Response-code: " & response.StatusCode.ToString & vbNewLine & "Response-content:" & response.Content & vbNewLine & vbNewLine)

        Select Case response.StatusCode
            Case "200" 'OK
                ' Product here resolves to BeldaVan.Product, the template type, not CR.Product
                ' used in credit requests.
                result.Producten = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Product))(response.Content)
                result.Statuscode = response.StatusCode
            Case Else
                result.Statuscode = response.StatusCode
                result.Message = "fout code " & response.StatusCode
        End Select

        Return result

    End Function

End Class

Public Class WelratixCodes
    Public RrdiNumber As String
    Public EmployeeNumber As String
End Class
