Imports System.IO

Namespace Galrelor
Class FaFoClient
    ''' <summary>
    ''' Built once per instance from the current date, so a long-lived instance keeps writing to the
    ''' file for the day it was created.
    ''' </summary>
    Dim logFile As String = String.Format(AppDomain.CurrentDomain.BaseDirectory & "\log\Log_{0}.txt", DateTime.Today.ToString("yyyy-MM-dd"))
    ''' <summary>
    ''' Holds the endpoint, credentials and OAuth form fields. The constructor fills it, and every
    ''' request method reads it.
    ''' </summary>
    Dim ACL As New FFAccessControl
    ''' <summary>
    ''' Runs the whole chain for one policy. It gets a token, reads the search keys, finds exactly
    ''' one customer dossier, finds the product whose offer number equals the contract number,
    ''' collects download metadata for that product's documents, then writes each file into the
    ''' policy's digital folder. Every failure raises an Exception with a message, which the Catch
    ''' below logs and reports. The token from the first step goes with every later request.
    ''' </summary>
    Sub Main(polisId As Long)
        Dim AccessToken As AccessTokenResponse
        Dim dossierId As Long
        Dim zoeksleutels As New FF.Zoeksleutels
        Dim maex As New maex
        Try
            AccessToken = GetAccessToken()
            zoeksleutels = maex.GetZoekSleutels(polisId)
            If zoeksleutels.contractNummer.Length > 0 Then
                Dim KlantDossiers As KlantDossiersResponse = GetKlantDossiers(AccessToken.access_token, zoeksleutels)
                ' Pauses about one second between service calls; the same pause follows each
                ' metadata and file request below.
                wait(1)

                If Not KlantDossiers Is Nothing Then
                    If Not KlantDossiers._embedded Is Nothing Then
                        ' Any count other than exactly one, including zero, goes to the same Else
                        ' branch.
                        If KlantDossiers._embedded.klantdossiers.Count = 1 Then
                            dossierId = KlantDossiers._embedded.klantdossiers.Item(0).id
                            Dim productId As String = ""
                            Dim producten As FFStukken.Producten = GetProducten(AccessToken.access_token, dossierId)
                            If Not producten Is Nothing Then
                                If Not producten._embedded Is Nothing Then
                                    ' The loop does not stop at a match, so if several products
                                    ' match, the last one wins.
                                    For Each product As FFStukken.Product In producten._embedded.producten
                                        If product.offertenummer = zoeksleutels.contractNummer Then
                                            productId = product.id
                                        End If
                                    Next
                                End If
                            End If

                            If productId.Length > 0 Then
                                Dim stukken As New FFStukken.Rootobject
                                stukken = GetStukken(AccessToken.access_token, dossierId)
                                Dim downloads As New List(Of FFStukken.Download)

                                For Each stuk As FFStukken.Stuk In stukken._embedded.stukken
                                    ' Only documents with both a file link and a product link are
                                    ' considered; the product link must point at the chosen
                                    ' product.
                                    If Not stuk._links.bestand Is Nothing And Not stuk._links.product Is Nothing Then
                                        If stuk._links.product.href.Contains("consumptiefkredieten/" & productId) Then
                                            Dim download As FFStukken.Download = GetDownloads(AccessToken.access_token, stuk._links.bestand.href)
                                            If Not download Is Nothing Then
                                                downloads.Add(download)
                                            End If
                                            wait(1)
                                        End If
                                    End If
                                Next
                                If downloads.Count > 0 Then
                                    ' download
                                    Dim directory As String = maex.GetFolderDigitaalDossier(polisId)
                                    ' An empty folder from either call skips writing entirely
                                    ' without raising an exception, so nothing is logged.
                                    If directory.Length > 0 Then
                                        directory = maex.CheckFolder(directory)
                                    End If

                                    If directory.Length > 0 Then
                                        For Each download As FFStukken.Download In downloads
                                            ' A failed file request returns Nothing, so that one
                                            ' file is skipped while the loop continues.
                                            Dim stuk As Byte() = DownloadStuk(AccessToken.access_token, download._links.download.href)

                                            If Not stuk Is Nothing Then
                                                Dim doelBestand As String = directory & "\" & download.Naam
                                                ' The file name comes from the service; a name that
                                                ' resolves outside the folder, for example through
                                                ' "..\", aborts the loop, and files already written
                                                ' stay on disk.
                                                If Not IsInsideFolder(directory, doelBestand) Then
                                                    Throw New Exception("Fout: ongeldige bestandsnaam " & download.Naam)
                                                End If
                                                ' An existing file with the same name is
                                                ' overwritten.
                                                IO.File.WriteAllBytes(doelBestand, stuk)
                                            End If
                                            wait(1)
                                        Next
                                    End If


                                Else
                                    Throw New Exception("Geen stukken te downloaden voor contractnummer " & zoeksleutels.contractNummer)
                                End If
                            Else
                                Throw New Exception("Fout: Geen consumptiefkrediet gevonden met contractnummer " & zoeksleutels.contractNummer)
                            End If
                        Else
                            Throw New Exception("Fout: Er zijn meerdere dossiers gevonden in Elements voor deze post.")
                        End If
                    Else
                        Throw New Exception("Fout: Probleem met opzoeken data in Elements o.b.v. naam, gebdatum en contractnummer.")
                    End If
                Else
                    Throw New Exception("Fout: Probleem met opzoeken data in Elements (2).")
                End If

            Else
                Throw New Exception("Fout: geen contractnummer in Maex gevonden voor deze post.")

            End If
        Catch ex As Exception
            ' The same message goes to the dated log and to the notification tool with type "E".
            IO.File.AppendAllText(logFile, Date.Now.ToString() & " - " & ex.Message & vbCrLf)
            Notification("E", ex.Message)
        End Try
        ' Runs after both success and a caught error.
        maex.CloseMaexDb()
    End Sub

    ''' <summary>
    ''' SetOptions fixes the four form fields that GetAccessToken posts, so a token request uses
    ''' whatever this constructor set.
    ''' </summary>
    Public Sub New(Endpoint As String, Username As String, Password As String)
        ACL.username = Username
        ACL.password = Password
        ACL.endpoint = Endpoint
        ACL.SetOptions("klantdossier.read", "data", "*", "organisation")
    End Sub

    ''' <summary>
    ''' Unlike the other request methods, this one deserializes the body without checking the status
    ''' code.
    ''' </summary>
    Function GetKlantDossierByID(AccessToken As String, DossierId As Integer) As KlantDossier
        Dim client As New RestSharp.RestClient(ACL.endpoint)
        Dim request As New RestSharp.RestRequest("/api/data/klantdossiers/" & DossierId.ToString, RestSharp.Method.GET)
        ' SecurityProtocol is process-wide, and each request method sets it again before
        ' executing.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        request.AddQueryParameter("access_token", AccessToken)

        Dim response As RestSharp.IRestResponse = client.Execute(request)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of KlantDossier)(response.Content)

    End Function

    ''' <summary>
    ''' Searches dossiers by contract number, last name and birth date formatted as yyyy-MM-dd. A
    ''' non-OK reply logs the status and body and returns Nothing, which Main turns into an
    ''' exception.
    ''' </summary>
    Function GetKlantDossiers(AccessToken As String, zoeksleutels As FF.Zoeksleutels) As KlantDossiersResponse
        Dim client As New RestSharp.RestClient(ACL.endpoint)
        Dim request As New RestSharp.RestRequest("/api/data/klantdossiers/", RestSharp.Method.GET)
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        request.AddQueryParameter("access_token", AccessToken)
        request.AddQueryParameter("contractnummer", zoeksleutels.contractNummer)
        request.AddQueryParameter("achternaam", zoeksleutels.naam1)
        request.AddQueryParameter("geboortedatum", Format(zoeksleutels.gebdatum1, "yyyy-MM-dd"))

        Dim response As RestSharp.IRestResponse = client.Execute(request)
        Select Case response.StatusCode
            Case Net.HttpStatusCode.OK
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of KlantDossiersResponse)(response.Content)
            Case Else
                IO.File.AppendAllText(logFile, Date.Now.ToString() & " - Response-code: " & response.StatusCode.ToString() & vbCrLf & "Response-content:" & response.Content & vbCrLf & vbCrLf)
        End Select
        Return Nothing
    End Function

    Function GetProducten(AccessToken As String, dossierId As String) As FFStukken.Producten
        Dim client As New RestSharp.RestClient(ACL.endpoint)
        Dim request As New RestSharp.RestRequest("/api/data/klantdossiers/" & dossierId & "/producten", RestSharp.Method.GET)
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        request.AddQueryParameter("access_token", AccessToken)

        Dim response As RestSharp.IRestResponse = client.Execute(request)
        Select Case response.StatusCode
            Case Net.HttpStatusCode.OK
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of FFStukken.Producten)(response.Content)
            Case Else
                IO.File.AppendAllText(logFile, Date.Now.ToString() & " - Response-code: " & response.StatusCode.ToString() & vbCrLf & "Response-content:" & response.Content & vbCrLf & vbCrLf)
        End Select
        Return Nothing
    End Function

    Function GetStukken(AccessToken As String, dossierId As String) As FFStukken.Rootobject
        Dim client As New RestSharp.RestClient(ACL.endpoint)
        Dim request As New RestSharp.RestRequest("/api/data/klantdossiers/" & dossierId & "/stukken", RestSharp.Method.GET)
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        request.AddQueryParameter("access_token", AccessToken)

        Dim response As RestSharp.IRestResponse = client.Execute(request)
        Select Case response.StatusCode
            Case Net.HttpStatusCode.OK
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of FFStukken.Rootobject)(response.Content)
            Case Else
                IO.File.AppendAllText(logFile, Date.Now.ToString() & " - Response-code: " & response.StatusCode.ToString() & vbCrLf & "Response-content:" & response.Content & vbCrLf & vbCrLf)
        End Select
        Return Nothing
    End Function

    Function GetDownloads(AccessToken As String, link As String) As FFStukken.Download
        Dim client As New RestSharp.RestClient(ACL.endpoint)
        Dim request As New RestSharp.RestRequest(link, RestSharp.Method.GET)
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        request.AddQueryParameter("access_token", AccessToken)

        Dim response As RestSharp.IRestResponse = client.Execute(request)
        Select Case response.StatusCode
            Case Net.HttpStatusCode.OK
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of FFStukken.Download)(response.Content)
            Case Else
                IO.File.AppendAllText(logFile, Date.Now.ToString() & " - Response-code: " & response.StatusCode.ToString() & vbCrLf & "Response-content:" & response.Content & vbCrLf & vbCrLf)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the raw response body so that binary files are written unchanged. A non-OK reply is
    ''' logged and yields Nothing.
    ''' </summary>
    Function DownloadStuk(AccessToken As String, link As String) As Byte()
        Dim client As New RestSharp.RestClient(ACL.endpoint)
        Dim request As New RestSharp.RestRequest(link, RestSharp.Method.GET)
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        request.AddQueryParameter("access_token", AccessToken)

        Dim response As RestSharp.IRestResponse = client.Execute(request)
        Select Case response.StatusCode
            Case Net.HttpStatusCode.OK
                Return response.RawBytes
            Case Else
                IO.File.AppendAllText(logFile, Date.Now.ToString() & " - Response-code: " & response.StatusCode.ToString() & vbCrLf & "Response-content:" & response.Content & vbCrLf & vbCrLf)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Installs the certificate callback and protocol settings, then posts the form fields with
    ''' basic authentication. The status code is not checked; the body is deserialized directly.
    ''' </summary>
    Function GetAccessToken() As AccessTokenResponse
        SetCertificateValidation()
        System.Net.ServicePointManager.Expect100Continue = True
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Dim client As New RestSharp.RestClient(ACL.endpoint)
        client.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(ACL.username, ACL.password)

        Dim request As New RestSharp.RestRequest("/oauth/access_token", RestSharp.Method.POST)
        request.AddParameter("webservice", ACL.webservice)
        request.AddParameter("scope", ACL.scope)
        request.AddParameter("organisation", ACL.organisation)
        request.AddParameter("grant_type", ACL.grantType)

        Dim response As RestSharp.IRestResponse = client.Execute(request)
        Dim accessTokenResponse As AccessTokenResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of AccessTokenResponse)(response.Content)

        Return accessTokenResponse
    End Function
    Private Function IsInsideFolder(folder As String, target As String) As Boolean
        ' Normalises the folder to end in exactly one separator, so "C:\dos" does not accept
        ' "C:\dossier2\a.pdf", whose full path does not start with "C:\dos\". The comparison
        ' ignores case.
        Dim baseFull As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(target).StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub wait(seconds As Integer)
        Dim sec = seconds * 100
        ' Runs seconds * 100 + 1 iterations of 10 ms; for example, wait(1) takes about 1.01
        ' seconds. DoEvents keeps the Windows Forms message loop responsive during the pause.
        For i As Integer = 0 To sec
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        Next
    End Sub


    Sub SetCertificateValidation()
        ' The callback applies to every later HTTPS request in the process, not only to this
        ' client.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(AddressOf customCertValidation)
    End Sub

    Private Function customCertValidation(sender As Object, cert As Security.Cryptography.X509Certificates.X509Certificate, chain As Security.Cryptography.X509Certificates.X509Chain, errors As Net.Security.SslPolicyErrors) As Boolean
        ' Accepts a certificate only when the framework reported no policy errors.
        Return errors = Net.Security.SslPolicyErrors.None
    End Function
    Public Sub Notification(type As String, melding As String)
        ' Takes the first two characters of the base directory, the drive such as "C:", so the
        ' tool is expected under \maex on the same drive.
        Dim maexFolder = AppDomain.CurrentDomain.BaseDirectory.Substring(0, 2) & "\maex"
        Dim start As New ProcessStartInfo
        start.FileName = maexFolder & "\tools\Notification\MaexNotifications.exe"
        start.WorkingDirectory = maexFolder & "\tools\Notification"
        ' The message is the last semicolon-separated field. Double quotes are turned into single
        ' quotes so they cannot break the quoted argument string; the process is started without
        ' waiting for it.
        start.Arguments = type & ";RO;7;Lorrivel;" & Replace(melding, """", "'")
        Process.Start(start)
    End Sub

End Class

''' <summary>
''' Plain holder filled by FaFoClient; username and password feed basic authentication, and the
''' other four fields go into the token form.
''' </summary>
Public Class FFAccessControl
    Public username, password, scope, webservice, organisation, grantType, endpoint As String

    Sub SetOptions(scope As String, webservice As String, organisation As String, grantType As String)
        Me.scope = scope
        Me.webservice = webservice
        Me.organisation = organisation
        Me.grantType = grantType
    End Sub
End Class
End Namespace
