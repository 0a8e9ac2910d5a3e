''' <summary>
''' Entry point that reads the API URL, user name and encrypted password from settings and the
''' policy id from the command line. It then passes the id to Main of a new Galrelor.FaFoClient. An
''' empty URL gets fixed values only on one named machine and user, and throws anywhere else.
''' Failures inside the Try are appended to a per-day log file together with GetExceptionInfo's
''' details.
''' </summary>
Module Module1

    Public Sub Main()
        Dim commandLine As String = Command()
        Dim ApiBaseUrl As String = My.Settings.ApiBaseUrl
        Dim UserName As String = My.Settings.Username
        Dim Password As String = Crypt.decrypt2018(My.Settings.Password)
        Dim logfilename As String = String.Format(AppDomain.CurrentDomain.BaseDirectory & "\log\Log_{0}.txt", Date.Today.ToString("yyyy-MM-dd"))

        If ApiBaseUrl.Length = 0 Then
            If Environment.MachineName = "DEV-WORKSTATION" And Environment.UserName = "ontwikkelaar" Then
                ApiBaseUrl = "https://elements.example"
                UserName = "Testgebruiker koppeling"
                Password = Crypt.decrypt2018("OWXLJkpNA’m=D3x~!3DMBcn-E4IDE6IE’" & ChrW(&H201D) & ChrW(&H201C) & "-EAA==A=" & ChrW(&H201D) & " ")
                commandLine = "2851"
            Else
                Throw New Exception("Geen ApiBaseUrl ingevoerd bij settings.")
            End If
        End If

        Dim polisId As Long
        Try
            ' This is an implicit String to Long conversion, so an empty or non-numeric command
            ' line throws here and the log then reports polis id 0.
            polisId = commandLine
            Dim fafoClient As New Galrelor.FaFoClient(ApiBaseUrl, UserName, Password)
            ' Main runs only for a positive id; for zero or less, nothing happens after the client
            ' is built.
            If polisId > 0 Then
                fafoClient.Main(polisId)
            End If

        Catch ex As Exception
            IO.File.AppendAllText(logfilename, Date.Now.ToString + " - Algemene fout voor polisID " + polisId.ToString + " :" + ex.Message & vbCrLf)
            IO.File.AppendAllText(logfilename, Date.Now.ToString + " -              :" + GetExceptionInfo(ex) & vbCrLf)
        End Try
    End Sub
    ''' <summary>
    ''' Adds the HRESULT as eight hex digits, so -2146233088 becomes 80131500. It also adds one line
    ''' per frame that has a source line number, which needs debug symbols.
    ''' </summary>
    Private Function GetExceptionInfo(ex As Exception) As String
        Dim message As String
        Dim HResult As Integer = Runtime.InteropServices.Marshal.GetHRForException(ex)
        Dim exceptionType As String = ex.GetType().ToString()
        message = exceptionType + "(0x" + HResult.ToString("X8") + "): " + ex.Message + Environment.NewLine + ex.StackTrace + Environment.NewLine
        Dim trace As New StackTrace(ex, True)
        Dim eFrame As StackFrame
        Dim Frames As StackFrame() = trace.GetFrames()
        For Each eFrame In Frames
            If eFrame.GetFileLineNumber() > 0 Then
                message += "Line:" & eFrame.GetFileLineNumber().ToString & " Filename: " & System.IO.Path.GetFileName(eFrame.GetFileName()) & Environment.NewLine
            End If
        Next
        Return message
    End Function
    ''' <summary>
    ''' Starts the notifier from \maex\tools\Notification on the executable's drive, such as "D:".
    ''' It passes type and melding joined by semicolons around fixed fields, and does not wait for
    ''' the program to exit.
    ''' </summary>
    Public Sub Notification(type As String, melding As String)
        Dim maexfolder As String = AppDomain.CurrentDomain.BaseDirectory.Substring(0, 2) + "\maex"
        Dim NotificationStartInfo As New ProcessStartInfo

        NotificationStartInfo.FileName = maexfolder & "\tools\Notification\MaexNotifications.exe"
        NotificationStartInfo.WorkingDirectory = maexfolder & "\tools\Notification"
        NotificationStartInfo.Arguments = type & ";" & "RO;7;Lorrivel;" & melding
        Process.Start(NotificationStartInfo)

    End Sub
End Module
