' Command-line tool that takes an argument string "action;policyId" and runs one of three actions
' against a remote credit and vehicle API. "S" builds a credit request from the database, saves a
' JSON copy, sends it, and records the outcome and returned secret. "U" uses that stored secret to
' fetch an upload URL and opens it. "I" refreshes vehicle models and, when a setting allows,
' product tables. The module-level maexDb object is shared by every path and closed at the end of
' Main, user feedback goes through two external executables, and failures are appended to a daily
' log file.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO

''' <summary>
''' Result of the model fetch in the "I" path; the whole object is handed to UpdateModellen.
''' </summary>
Public Class ResponseModellen
    Public Statuscode As String
    Public Message As String
    Public Modellen As List(Of Model)
End Class
Public Class Model
    Public make As String
    Public makeId As Long
    Public vehicleType As String
    Public modelLocal As String
    Public trimLocal As String
    Public typeLocal As String
    Public lcdv As String
    Public fuelType As String
End Class

Module Module1
    Dim maexDb As Maex = New Maex
    ''' <summary>
    ''' Built once at module start, so a run that crosses midnight keeps writing to the starting
    ''' day's file; the log folder must already exist because AppendAllText does not create
    ''' directories.
    ''' </summary>
    Private logFile As String = String.Format(System.AppDomain.CurrentDomain.BaseDirectory & "\log\Log_{0}.txt", Date.Today.ToString("yyyy-MM-dd"))

    Sub Main()
        Dim client As WelratixClient
        Dim request As CR.CreditRequest

        ' Command() returns everything after the executable name as one unsplit string, which is
        ' why it is split on ';' below.
        Dim args = Command()
        Dim apiBaseUrl = My.Settings.Endpoint
        ' Both API keys are kept encrypted in the settings and decrypted with Crypt.decrypt2018
        ' before use.
        Dim apiKey As String = Crypt.decrypt2018(My.Settings.ApiKey)
        Dim apiBaseUrlUpdate = My.Settings.EndpointUpdate
        Dim apiKeyUpdate As String = Crypt.decrypt2018(My.Settings.ApiKeyUpdate)

        ' With no arguments, only one specific machine and user pair gets the default "I;0";
        ' anywhere else a warning is shown and End stops the process at once, before the database
        ' is closed.
        If args.Length <= 0 Then
            If (Environment.MachineName = "DESKTOP-DEV01") And (Environment.UserName = "Mibemex") Then
                apiKey = "YOUR_API_KEY"
                args = "I;0"
                apiBaseUrlUpdate = "https://api.test.example"
                apiKeyUpdate = Crypt.decrypt2018("")

                apiBaseUrlUpdate = "https://api.stellantis-financialservices.nl"
                apiKeyUpdate = Crypt.decrypt2018("")
            Else
                Notification("W", "Geen parameters ingevuld.")
                End
            End If
        End If
        ' Banner lines separate runs inside the shared daily log and record the raw argument
        ' string and both endpoints.
        File.AppendAllText(logFile, DateTime.Now.ToString() & " - ===================================== " & vbNewLine)
        File.AppendAllText(logFile, DateTime.Now.ToString() & " - " & args & vbNewLine)
        File.AppendAllText(logFile, DateTime.Now.ToString() & " - ===================================== " & vbNewLine)
        File.AppendAllText(logFile, DateTime.Now.ToString() & " - apiBaseUrl: " & apiBaseUrl & vbNewLine)
        File.AppendAllText(logFile, DateTime.Now.ToString() & " - apiBaseUrlUpdate: " & apiBaseUrlUpdate & vbNewLine)

        ' Expects a form like "S;12345", giving arguments(0) = "S" and PolisId = 12345. A missing
        ' second part or a non-numeric id throws here, outside any Try block.
        Dim arguments = Split(args, ";")
        Dim PolisId As Long = CType(arguments(1), Long)

        ' Matching is case-sensitive, and an unknown action letter matches no case, so the run
        ' only closes the database.
        Select Case arguments(0)
            Case "S"
                Notification("I", "Aanvraag wordt gecontroleerd...")
                ' Created up front so the Catch block can read fdnVerkeerId even if the failure
                ' happens before CreateFdnverkeer replaces it.
                Dim verkeerData As FdnVerkeerData = New FdnVerkeerData

                Try
                    'client requests
                    client = New WelratixClient(apiBaseUrl, apiKey, apiBaseUrlUpdate, apiKeyUpdate)
                    request = maexDb.CreateCreditRequest(PolisId)
                    'pad naar Maex
                    Dim padMaex As String = maexDb.GetSetting("AutoCom", "PadMaex", "")

                    ' An empty PadMaex setting stops the run before any traffic record is created
                    ' or anything is sent.
                    If padMaex.Length > 0 Then
                        If request IsNot Nothing Then
                            verkeerData = maexDb.CreateFdnverkeer(PolisId)
                            ' The application id is tpId followed by the traffic id; for example,
                            ' "AB" and 42 give "AB42". The "U" path rebuilds the same value to
                            ' identify the upload.
                            request.applicationId = verkeerData.tpId & verkeerData.fdnVerkeerId.ToString()
                            'save request
                            writeRequest(request, PolisId.ToString, maexDb.GetSetting("berichtenverkeer", "crypt", "1"))
                            Dim creditResp As CreditResponse = client.SendCreditRequest(request)
                            ' The status code is compared as the string "200", not as a number.
                            If creditResp.statusCode = "200" Then
                                ' Status 2 marks the request as sent and stores the returned id;
                                ' the secret is saved for a later "U" run.
                                maexDb.UpdateFdnverkeer(verkeerData.fdnVerkeerId, PolisId, 2, "Verzonden", creditResp.id.ToString())
                                maexDb.SaveSecret(PolisId, creditResp.secret)
                                maexDb.Mtrcs("WELRATIX")
                                Notification("I", "Aanvraag is verstuurd naar WELRATIX.")
                            Else
                                ' Status 9 stores the error message, and the secret is cleared, so
                                ' a later "U" run reports that no link exists.
                                maexDb.UpdateFdnverkeer(verkeerData.fdnVerkeerId, PolisId, 9, creditResp.message, "")
                                maexDb.SaveSecret(PolisId, Nothing)
                                Notification("E", "Aanvraag is niet verstuurd naar WELRATIX.")
                                MaexMessages("WELRATIX Foutmeldingen", creditResp.message)
                            End If
                        Else
                            Notification("E", "Aanvraag niet compleet.")
                        End If
                    Else
                        Notification("E", "Pad Maex niet gevonden in settingtabel" & vbCrLf & "Aanvraag is niet verstuurd naar WELRATIX.")
                    End If
                Catch ex As Exception
                    File.AppendAllText(logFile, DateTime.Now.ToString() + " - Algemene fout voor polisId " & PolisId.ToString & " : " & ex.Message & vbNewLine)
                    File.AppendAllText(logFile, DateTime.Now.ToString() + " -              :" & GetExceptionInfo(ex) & vbNewLine)
                    'updating fdnverkeer 
                    maexDb.UpdateFdnverkeer(verkeerData.fdnVerkeerId, PolisId, 9, ex.Message, "")
                    ' Messages containing this Escape prompt are shown in the MaexMessages window;
                    ' all others go out as a short notification.
                    If ex.Message.Contains("Druk op Escape om af te sluiten.") Then
                        MaexMessages("WELRATIX Foutmeldingen", ex.Message)
                    Else
                        Notification("E", ex.Message)
                    End If
                End Try

            Case "U"
                Dim uploadResp As UploadResponse
                Dim upload As String
                Dim secret As String
                Dim verkeerData As FdnVerkeerData

                Try
                    'client requests
                    client = New WelratixClient(apiBaseUrl, apiKey, apiBaseUrlUpdate, apiKeyUpdate)
                    secret = maexDb.GetSecret(PolisId)
                    ' Uploading depends on a secret saved by an earlier successful "S" run.
                    If secret IsNot Nothing Then
                        verkeerData = maexDb.GetFdnverkeerData(PolisId)

                        upload = verkeerData.tpId & verkeerData.fdnVerkeerId.ToString()

                        uploadResp = client.GetUploadUrl(upload, secret)
                        If uploadResp.statusCode = "200" Then
                            If uploadResp.url IsNot Nothing AndAlso uploadResp.url.Length > 0 Then
                                ' Passing a URL to Process.Start opens it with the system's
                                ' default handler, normally the browser.
                                Process.Start(uploadResp.url)
                            Else
                                Notification("E", "geen link ontvangen.")
                            End If
                        Else
                            Notification("E", uploadResp.message)
                        End If
                    Else
                        Notification("E", "U heeft nog (geen) link ontvangen van Stellantis.")
                    End If
                Catch ex As Exception
                    File.AppendAllText(logFile, DateTime.Now.ToString() + " - Algemene fout voor polisId " & PolisId.ToString & " : " & ex.Message & vbNewLine)
                    File.AppendAllText(logFile, DateTime.Now.ToString() + " -              :" & GetExceptionInfo(ex) & vbNewLine)
                    If ex.Message.Contains("Druk op Escape om af te sluiten.") Then
                        MaexMessages("WELRATIX Foutmeldingen", ex.Message)
                    Else
                        Notification("E", ex.Message)
                    End If
                End Try

            Case "I"
                Dim welratix As WelratixClient = New WelratixClient(apiBaseUrl, apiKey, apiBaseUrlUpdate, apiKeyUpdate)
                ' The tariff switch is read once, before either update runs.
                Dim welratixAutoTarief As String = maexDb.GetSetting("WELRATIX", "autoTarievenUpdate", "0")

                ' Models and products are updated in separate Try blocks, so a failed model update
                ' still lets the product update run.
                Try
                    Dim responseModellen As ResponseModellen = welratix.GetModels()
                    maexDb.UpdateModellen(responseModellen)
                Catch ex As Exception
                    File.AppendAllText(logFile, DateTime.Now.ToString() + " - Algemene fout bij UpdateModellen: " & ex.Message & vbNewLine)
                    File.AppendAllText(logFile, DateTime.Now.ToString() + " -              :" & GetExceptionInfo(ex) & vbNewLine)
                End Try

                Try
                    If welratixAutoTarief = "1" Then
                        ' "vac" products are stored under PSAHK and "fl" products under PSAFL. If
                        ' the first fetch or update throws, the second is skipped.
                        Dim responseProducten As ResponseProducten = welratix.GetProducten("vac")
                        maexDb.UpdateProducten(responseProducten, "PSAHK")
                        responseProducten = welratix.GetProducten("fl")
                        maexDb.UpdateProducten(responseProducten, "PSAFL")
                    End If
                Catch ex As Exception
                    File.AppendAllText(logFile, DateTime.Now.ToString() + " - Algemene fout bij UpdateProducten: " & ex.Message & vbNewLine)
                    File.AppendAllText(logFile, DateTime.Now.ToString() + " -              :" & GetExceptionInfo(ex) & vbNewLine)
                End Try
        End Select
        'close database connection
        maexDb.CloseMaexDb()
    End Sub

    ''' <summary>
    ''' Builds log text from the exception type, the HRESULT as eight hex digits, the message and
    ''' the stack trace, then adds one line per frame that has file line information.
    ''' </summary>
    Private Function GetExceptionInfo(ex As Exception) As String
        Dim hr As Integer = Marshal.GetHRForException(ex)
        Dim exceptionInfo As String = ex.GetType().ToString() + "(0x" + hr.ToString("X8") + ") Then :" & vbCrLf & "                     " + ex.Message + Environment.NewLine + ex.StackTrace + Environment.NewLine

        Dim stackTrace = New StackTrace(ex, True)
        For Each sf As StackFrame In stackTrace.GetFrames()
            If sf.GetFileLineNumber() > 0 Then
                exceptionInfo = exceptionInfo & "Line:" & sf.GetFileLineNumber() & " Filename: " + Path.GetFileName(sf.GetFileName()) + Environment.NewLine
            End If
        Next

        Return exceptionInfo
    End Function

    Public Sub MaexMessages(title As String, message As String)
        ' Takes only the drive of the program folder; for example, "D:\app\" gives "D:", so the
        ' tool is looked for under "D:\maex\tools".
        Dim pad As String = System.AppDomain.CurrentDomain.BaseDirectory.Substring(0, 2)
        pad = pad & "\maex"
        Dim myProcess As New ProcessStartInfo()
        myProcess.FileName = pad & "\tools\MaexMessages\MaexMessages.exe"
        myProcess.WorkingDirectory = pad & "\tools\MaexMessages"
        ' Title and message are joined with ';' into one argument string with no quoting.
        myProcess.Arguments = title & ";" & message
        Process.Start(myProcess)
    End Sub

    Public Sub Notification(type As String, melding As String)
        Dim pad As String = System.AppDomain.CurrentDomain.BaseDirectory.Substring(0, 2)
        pad = pad & "\maex"
        Dim myProcess As New ProcessStartInfo()
        myProcess.FileName = pad & "\tools\Notification\MaexNotifications.exe"
        myProcess.WorkingDirectory = pad & "\tools\Notification"
        ' The fixed fields "RO", "7" and "WELRATIX" go between the message type and the text.
        myProcess.Arguments = type & ";RO;7;WELRATIX;" & melding
        Process.Start(myProcess)
    End Sub

    ''' <summary>
    ''' Serialises the request without null members, reparses it with JToken to indent it, and
    ''' writes it to the outbox under a second-resolution timestamp plus the extension. Two writes
    ''' in the same second with the same extension overwrite each other. It always returns True;
    ''' write errors propagate to the caller's Try.
    ''' </summary>
    Private Function writeRequest(Of T)(ByRef request As T, ByVal extension As String, ByVal cryptMessage As String) As Boolean
        Dim path As String = System.AppDomain.CurrentDomain.BaseDirectory & "\outbox\json_" & Now.ToString("yyyy-MM-dd HHmmss") & "_" & extension & ".json"
        Dim settings As JsonSerializerSettings = New JsonSerializerSettings() With {.NullValueHandling = NullValueHandling.Ignore}
        If cryptMessage = "1" Then
            IO.File.WriteAllText(path, Crypt.Crypt2026(JToken.Parse(JsonConvert.SerializeObject(request, settings)).ToString(Formatting.Indented)))
        Else
            IO.File.WriteAllText(path, JToken.Parse(JsonConvert.SerializeObject(request, settings)).ToString(Formatting.Indented))
        End If
        Return True
    End Function

End Module
