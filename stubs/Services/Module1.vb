' Stand-in for the web services the programs call, on loopback only:
' - the Elements dossier service (token, klantdossiers, producten, stukken, downloads) for BranoDex;
' - the WELRATIX finance service (applications, upload links, models, quotation templates) for BeldaVan;
' - the usage counter that Maex.Mtrcs reaches through http_proxy, on a second port.
' It serves what the data folder holds, as compact JSON like a web service, and writes what it receives there (see README).
' Start: Services.exe <port> <counterPort> <dataFolder> <elementsUser> <elementsPassword> <apiKey> <apiKeyUpdate>
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Serves loopback HTTP from the files under the data folder given on the command line, one request
''' at a time: Main passes each request to Handle and turns any exception into a 500 reply with the
''' exception message. A background thread answers every connection on the second port with an empty
''' 200 and appends its request line to counter.txt. Handle routes /oauth/access_token to
''' IssueToken, checks /api/data/ requests against the tokens that IssueToken has issued, and reads
''' dossiers and their files under elements. Those tokens are kept only in memory, so a restart
''' drops them. Welratix checks the Api-Key header: apiKey for applications and apiKeyUpdate for
''' models and quotation templates. It stores posted applications under welratix/applications, named
''' by applicationId, and appends every upload link it gives out to links.txt. All replies go
''' through ReplyBytes, which sets the status, type and length and then closes the response.
''' </summary>
Module Module1
    Private data, elementsUser, elementsPassword, apiKey, apiKeyUpdate As String
    Private baseUrl As String
    Private ReadOnly tokens As New HashSet(Of String)

    Sub Main(args As String())
        baseUrl = "http://127.0.0.1:" & args(0)
        data = Path.GetFullPath(args(2))
        elementsUser = args(3) : elementsPassword = args(4) : apiKey = args(5) : apiKeyUpdate = args(6)
        Dim counter As New Sockets.TcpListener(IPAddress.Loopback, CInt(args(1)))
        counter.Start()
        Dim counterThread As New Threading.Thread(Sub() Count(counter))
        counterThread.IsBackground = True
        counterThread.Start()
        Dim listener As New HttpListener
        listener.Prefixes.Add(baseUrl & "/")
        listener.Start()
        Console.WriteLine("Listening on " & baseUrl & ", counter on 127.0.0.1:" & args(1) & ", data " & data)
        While True
            Dim context = listener.GetContext()
            Try
                Handle(context)
            Catch ex As Exception
                Reply(context, 500, New JObject(New JProperty("message", ex.Message)))
            End Try
        End While
    End Sub

    ' The usage counter: each request it gets through the proxy is one line in counter.txt.
    Private Sub Count(counter As Sockets.TcpListener)
        While True
            Using client = counter.AcceptTcpClient(), stream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                Dim requestLine = reader.ReadLine()
                While Not String.IsNullOrEmpty(reader.ReadLine())
                End While
                File.AppendAllText(Path.Combine(data, "counter.txt"), requestLine & Environment.NewLine)
                Dim answer = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(answer, 0, answer.Length)
            End Using
        End While
    End Sub

    Private Sub Handle(context As HttpListenerContext)
        Dim request = context.Request
        Dim route = request.Url.AbsolutePath.TrimEnd("/"c)
        Dim m As Match
        If route = "/oauth/access_token" AndAlso request.HttpMethod = "POST" Then
            IssueToken(context)
        ElseIf route.StartsWith("/api/data/") Then
            If Not tokens.Contains(If(request.QueryString("access_token"), "")) Then
                Reply(context, 401, New JObject(New JProperty("message", "Ongeldig access_token.")))
            ElseIf route = "/api/data/klantdossiers" Then
                Dim found As New JArray
                For Each dossierFile In Directory.GetFiles(Path.Combine(data, "elements", "dossiers"), "*.json")
                    Dim dossier = ReadJson(dossierFile)
                    If CStr(dossier("contractnummer")) = request.QueryString("contractnummer") AndAlso
                       CStr(dossier("achternaam")) = request.QueryString("achternaam") AndAlso
                       CStr(dossier("geboortedatum")) = request.QueryString("geboortedatum") Then
                        found.Add(New JObject(New JProperty("id", CInt(Path.GetFileNameWithoutExtension(dossierFile))),
                                              New JProperty("omschrijving", dossier("omschrijving"))))
                    End If
                Next
                Reply(context, 200, Embedded("klantdossiers", found))
            Else
                m = Regex.Match(route, "^/api/data/klantdossiers/(\d+)(/producten|/stukken(?:/([^/]+)/(bestand|download))?)$")
                Dim dossierFile = If(m.Success, Path.Combine(data, "elements", "dossiers", m.Groups(1).Value & ".json"), "")
                If Not File.Exists(dossierFile) Then
                    Reply(context, 404, New JObject(New JProperty("message", "Niet gevonden.")))
                    Return
                End If
                Dim dossier = ReadJson(dossierFile)
                Dim dossierUrl = "/api/data/klantdossiers/" & m.Groups(1).Value
                If m.Groups(2).Value = "/producten" Then
                    Reply(context, 200, Embedded("producten", If(dossier("producten"), New JArray)))
                ElseIf Not m.Groups(3).Success Then
                    Dim stukken As New JArray
                    For Each stuk In If(dossier("stukken"), New JArray)
                        stukken.Add(JObject.FromObject(New With {stuk!id, ._links = New With {
                            .bestand = New With {.href = dossierUrl & "/stukken/" & CStr(stuk!id) & "/bestand"},
                            .product = New With {.href = "/api/data/consumptiefkredieten/" & CStr(stuk!product)}}}))
                    Next
                    Reply(context, 200, Embedded("stukken", stukken))
                Else
                    Dim stuk = If(dossier("stukken"), New JArray).FirstOrDefault(Function(s) CStr(s!id) = m.Groups(3).Value)
                    If stuk Is Nothing Then
                        Reply(context, 404, New JObject(New JProperty("message", "Stuk niet gevonden.")))
                    ElseIf m.Groups(4).Value = "bestand" Then
                        Reply(context, 200, JObject.FromObject(New With {.Naam = CStr(stuk!naam), ._links = New With {
                            .download = New With {.href = dossierUrl & "/stukken/" & CStr(stuk!id) & "/download"}}}))
                    Else
                        ReplyBytes(context, 200, File.ReadAllBytes(Path.Combine(data, "elements", "files", CStr(stuk!bestand))), "application/pdf")
                    End If
                End If
            End If
        ElseIf route.StartsWith("/api/maex/") Then
            Welratix(context, route)
        Else
            Reply(context, 404, New JObject(New JProperty("message", "Niet gevonden.")))
        End If
    End Sub

    ' Elements: a token for the configured user and password, sent with Basic authentication.
    Private Sub IssueToken(context As HttpListenerContext)
        Dim form = Web.HttpUtility.ParseQueryString(New StreamReader(context.Request.InputStream).ReadToEnd())
        Dim expected = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(elementsUser & ":" & elementsPassword))
        If context.Request.Headers("Authorization") <> expected OrElse form("grant_type") Is Nothing OrElse
           form("scope") Is Nothing OrElse form("webservice") Is Nothing OrElse form("organisation") Is Nothing Then
            Reply(context, 401, New JObject(New JProperty("error", "invalid_client")))
            Return
        End If
        Dim token = Guid.NewGuid().ToString("N")
        tokens.Add(token)
        Reply(context, 200, JObject.FromObject(New With {.access_token = token, .token_type = "bearer", .expires_in = "3600", .scope = form("scope")}))
    End Sub

    Private Sub Welratix(context As HttpListenerContext, route As String)
        Dim request = context.Request
        Dim key = request.Headers("Api-Key")
        Dim folder = Path.Combine(data, "welratix")
        Dim m = Regex.Match(route, "^/api/maex/applications(?:/([^/]+)/url)?$")
        If m.Success Then
            If key <> apiKey Then
                Reply(context, 401, New JObject(New JProperty("message", "Ongeldige Api-Key.")))
            ElseIf Not m.Groups(1).Success AndAlso request.HttpMethod = "POST" Then
                Dim application = JObject.Parse(New StreamReader(request.InputStream).ReadToEnd())
                Dim errors As New JObject
                For Each field In {"applicationId", "form.email", "form.personalForm.lastName", "form.financialForm.iban",
                                   "rrdi", "employeeNumber", "product.productParameters.quotationTemplateId"}
                    If String.IsNullOrEmpty(CStr(application.SelectToken(field))) Then
                        errors.Add(field, New JArray(field & " ontbreekt.", field & " is verplicht."))
                    End If
                Next
                If errors.Count > 0 Then
                    Reply(context, 422, New JObject(New JProperty("errors", errors)))
                    Return
                End If
                Directory.CreateDirectory(Path.Combine(folder, "applications"))
                Dim id = Directory.GetFiles(Path.Combine(folder, "applications")).Length + 1
                Dim secret = Guid.NewGuid().ToString("N")
                Dim stored = JObject.FromObject(New With {id, secret})
                stored.Add("application", application)
                File.WriteAllText(ApplicationFile(CStr(application!applicationId)), stored.ToString())
                Reply(context, 200, JObject.FromObject(New With {id, secret}))
            Else
                Dim reference = m.Groups(1).Value
                Dim stored = If(File.Exists(ApplicationFile(reference)), ReadJson(ApplicationFile(reference)), Nothing)
                If stored Is Nothing OrElse CStr(stored!secret) <> request.QueryString("secret") Then
                    Reply(context, 422, New JObject(New JProperty("message", "Onbekende aanvraag of secret.")))
                    Return
                End If
                Dim url = baseUrl & "/upload/" & reference
                File.AppendAllText(Path.Combine(folder, "links.txt"), reference & " " & CStr(stored!secret) & " " & url & Environment.NewLine)
                Reply(context, 200, New JObject(New JProperty("url", url)))
            End If
            Return
        End If
        m = Regex.Match(route, "^/api/maex/(models|(\w+)/quotation-templates)$")
        If Not m.Success Then
            Reply(context, 404, New JObject(New JProperty("message", "Niet gevonden.")))
        ElseIf key <> apiKeyUpdate Then
            Reply(context, 401, New JObject(New JProperty("message", "Ongeldige Api-Key.")))
        Else
            Dim source = Path.Combine(folder, If(m.Groups(2).Success, "quotation-templates-" & m.Groups(2).Value, "models") & ".json")
            If File.Exists(source) Then
                Reply(context, 200, JsonConvert.DeserializeObject(Of JToken)(File.ReadAllText(source), New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None}))
            Else
                Reply(context, 404, New JObject(New JProperty("message", "Niet gevonden.")))
            End If
        End If
    End Sub

    Private Function ApplicationFile(reference As String) As String
        Return Path.Combine(data, "welratix", "applications", Path.GetFileName(reference) & ".json")
    End Function

    Private Function ReadJson(file As String) As JObject
        Return JObject.Parse(IO.File.ReadAllText(file))
    End Function

    Private Function Embedded(name As String, items As JToken) As JObject
        Return New JObject(New JProperty("_embedded", New JObject(New JProperty(name, items))))
    End Function

    Private Sub Reply(context As HttpListenerContext, status As Integer, body As JToken)
        ReplyBytes(context, status, Encoding.UTF8.GetBytes(body.ToString(Formatting.None)), "application/json")
    End Sub

    Private Sub ReplyBytes(context As HttpListenerContext, status As Integer, body As Byte(), contentType As String)
        context.Response.StatusCode = status
        context.Response.ContentType = contentType
        context.Response.ContentLength64 = body.Length
        context.Response.OutputStream.Write(body, 0, body.Length)
        context.Response.Close()
    End Sub
End Module
