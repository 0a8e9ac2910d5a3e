' Database helpers built on one shared ODBC connection, whose DSN comes from maex.ini on the
' executable's drive. Most methods go through OpenMaexDb, which opens the connection only when it
' is not open yet, so consecutive calls reuse it. CreateDossierTekst is the only method here that
' calls CloseMaexDb. GetZoekSleutels and GetFolderDigitaalDossier read policy data, CheckFolder
' adds a subfolder taken from the settings table, and CreateDossierTekst and InsertDossierLog add
' notes to dossiers. Code2Code and GetIdentity never open the connection themselves, so an earlier
' call must have done so.
Imports System.Data.Odbc
Imports System.Diagnostics.Eventing.Reader
Imports System.IO
Imports BranoDex.FF
Public Class maex
    ''' <summary>
    ''' Shared by every query in this class; it stays open between calls until CloseMaexDb closes
    ''' and disposes it.
    ''' </summary>
    Public connection As New OdbcConnection
    ''' <summary>
    ''' Field initialisers run at construction and read Maex.ini on the executable's drive, with "1"
    ''' as the default. A non-numeric entry fails the implicit Integer conversion, and then the
    ''' constructor throws.
    ''' </summary>
    Dim statusIdIpvOms As Integer = util.ReadINI(AppDomain.CurrentDomain.BaseDirectory.Substring(0, 2) + "\Maex\Maex.ini", "ExternPakket", "statusIdIpvOms", "1")
    Dim produktIdIpvConcept As Integer = util.ReadINI(AppDomain.CurrentDomain.BaseDirectory.Substring(0, 2) + "\Maex\Maex.ini", "ExternPakket", "produktIdIpvConcept", "1")
    ''' <summary>
    ''' True only when the ini value is exactly "1"; in that case OpenMaexDb logs in with a
    ''' different user.
    ''' </summary>
    Dim postgresql As Boolean = util.ReadINI(AppDomain.CurrentDomain.BaseDirectory.Substring(0, 2) + "\maex\maex.ini", "algemeen", "postgresql", "0") = "1"

    ''' <summary>
    ''' Returns True at once when the connection is already open. Otherwise it builds a DSN
    ''' connection string and tries to open it up to nine times, without any pause between tries. If
    ''' every try fails it shows a message box and returns False, and the callers in this class then
    ''' skip their query and return their defaults.
    ''' </summary>
    Private Function OpenMaexDb() As Boolean
        Dim DsnName As String
        Dim Pwd As String = "DB_PASSWORD"
        Dim uid As String = "dba"
        Dim OpenOk As Boolean = False
        Dim attempt As Integer
        Dim ErrorLog As String = ""

        If connection.State <> ConnectionState.Open Then
            If postgresql Then
                uid = "maex"
            End If
            DsnName = util.ReadINI(AppDomain.CurrentDomain.BaseDirectory.Substring(0, 2) + "\maex\maex.ini", "algemeen", "dsn", "maex")
            connection.ConnectionString = "DSN=" & DsnName & ";UID=" & uid & ";Pwd=" & Pwd & ";"
            ' attempt starts at 0 and is tested before the increment, so the tries run with
            ' attempt set to 1 through 9.
            While attempt <= 8 And OpenOk = False
                attempt += 1
                Try
                    connection.Open()
                    OpenOk = True
                Catch ex As Exception
                    ' Overwritten on each failed try, so the message box shows only the last
                    ' error.
                    ErrorLog = vbCrLf + "OpenMaexDb(): 90-ExceptionError" & vbCrLf & ex.Message ' Soms krijgt men een fout : deadlock detected; er zijn geen prepared statements beschikba 
                    OpenOk = False
                End Try
            End While
        Else
            OpenOk = True
        End If
        If OpenOk = False Then
            MsgBox("OpenMaexDb(): 80-Connectie met de database mislukt. DSN = " & DsnName & ErrorLog)
        End If
        Return OpenOk
    End Function
    Public Sub CloseMaexDb()
        ' Only an open connection is closed and disposed; a connection that is not open is left as
        ' it is.
        If connection.State.ToString = "Open" Then
            connection.Close()
            connection.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' Rows are ordered by kontraktantnr, so the first row fills customer 1 plus the contract and
    ''' dossier number, and the second row fills customer 2; further rows are ignored. A NULL column
    ''' keeps the default: "" for text, 0 for ids and Date.MinValue for dates. If the database
    ''' cannot be opened, the empty keys are returned.
    ''' </summary>
    Public Function GetZoekSleutels(ByVal polisId As Long) As Zoeksleutels
        Dim sleutels As New FF.Zoeksleutels
        Dim SqlSelect As String
        Dim dataReader As OdbcDataReader
        If OpenMaexDb() Then
            Try
                SqlSelect = "Select naam, gebdatum, polisnr, kontraktantnr, klanten.klant_id, dossiernr_old from polissen inner join ref_kla_pol" _
                    & " on ref_kla_pol.polis_id = polissen.polis_id" _
                    & " inner join klanten on klanten.klant_id = ref_kla_pol.klant_id" _
                    & " inner join hoofddossiers on hoofddossiers.hoofddossier_id = ref_kla_pol.hoofddossier_id" _
                    & " where polissen.polis_id =  " & polisId.ToString _
                    & " order by ref_kla_pol.kontraktantnr"
                Dim commandSelect As New OdbcCommand(SqlSelect, connection)
                dataReader = commandSelect.ExecuteReader()
                If (dataReader.HasRows) Then
                    If dataReader.Read() Then
                        If Not IsDBNull(dataReader.GetValue(0)) Then
                            sleutels.naam1 = dataReader.GetValue(0)
                        End If
                        If Not IsDBNull(dataReader.GetValue(1)) Then
                            sleutels.gebdatum1 = dataReader.GetValue(1)
                        End If
                        If Not IsDBNull(dataReader.GetValue(2)) Then
                            sleutels.contractNummer = dataReader.GetValue(2)
                        End If
                        If Not IsDBNull(dataReader.GetValue(4)) Then
                            sleutels.klantId1 = dataReader.GetValue(4)
                        End If

                        If Not IsDBNull(dataReader.GetValue(5)) Then
                            sleutels.dossierNr = dataReader.GetValue(5)
                        End If

                    End If
                    ' With only one holder, this Read returns False and naam2 stays "".
                    If dataReader.Read() Then
                        If Not IsDBNull(dataReader.GetValue(0)) Then
                            sleutels.naam2 = dataReader.GetValue(0)
                        End If
                        If Not IsDBNull(dataReader.GetValue(1)) Then
                            sleutels.gebdatum2 = dataReader.GetValue(1)
                        End If
                        If Not IsDBNull(dataReader.GetValue(4)) Then
                            sleutels.klantId2 = dataReader.GetValue(4)
                        End If

                    End If
                End If
                dataReader.Close()
                commandSelect.Dispose()
            Catch ex As Exception
                Throw
            End Try
        End If
        Return sleutels
    End Function
    ''' <summary>
    ''' The policy filter sits in the join condition. Only the first row's pdffolder is used, and ""
    ''' is returned when there is no row, the value is NULL or the open fails.
    ''' </summary>
    Public Function GetFolderDigitaalDossier(ByVal polisId As Long) As String
        Dim folder As String = ""
        If OpenMaexDb() Then
            Dim dataReader As OdbcDataReader
            Dim Sql As String = "select pdffolder from hoofddossiers inner join ref_kla_pol" _
                    & " on ref_kla_pol.hoofddossier_id = hoofddossiers.hoofddossier_id and ref_kla_pol.polis_id = " _
                    & polisId.ToString
            Dim Command As New OdbcCommand(Sql, connection)
            dataReader = Command.ExecuteReader()
            If (dataReader.HasRows) Then
                dataReader.Read()
                If Not IsDBNull(dataReader.GetValue(0)) Then
                    folder = dataReader.GetValue(0)
                End If
            End If
            dataReader.Close()
            Command.Dispose()
        End If
        Return folder
    End Function
    ''' <summary>
    ''' Returns "" when the folder does not exist. When the settings table holds a non-empty
    ''' subfolder name (section elements, setting subfolder), that subfolder is created if absent
    ''' and returned. For example, X:\dos\12 with the setting post gives X:\dos\12\post.
    ''' </summary>
    Public Function CheckFolder(ByVal folder) As String
        ' Read before the existence check, so the database is queried even when the folder is
        ' missing.
        Dim element As String = GetSetting("elements", "subfolder", "")
        If Not Directory.Exists(folder) Then
            folder = ""
        Else
            If element.Length > 0 Then
                If Not Directory.Exists(folder & "\" & element) Then
                    Directory.CreateDirectory(folder & "\" & element)
                End If
                ' CreateDirectory throws rather than returning on failure, so this check only
                ' confirms the path before it replaces folder.
                If Directory.Exists(folder & "\" & element) Then
                    folder = folder & "\" & element
                End If
            End If

        End If
        Return folder
    End Function
    ''' <summary>
    ''' Finds the main dossier and gewijzigd_id of contract holder 1 and inserts a fixed note with
    ''' urgent 1, wijzigbaar 0 and type 4, dated by the client's clock. Errors are shown in a
    ''' message box instead of being thrown, and the connection is closed afterwards.
    ''' </summary>
    Public Sub CreateDossierTekst(ByVal polisId As Long)
        Dim SqlSelect As String
        Dim dataReader As OdbcDataReader
        Dim DossierTekst As String = "Post Is verzonder naar extern pakket Elements van LorriVel."
        Dim Hoofddossier_id As Long
        Dim genoteerd_id As Long = 0 ' klant_id 0 = user
        If OpenMaexDb() Then
            Try
                Dim dossierCommand As New OdbcCommand("", connection)
                SqlSelect = "select hoofddossier_id, gewijzigd_id from polissen" _
                    & " inner join ref_kla_pol on ref_kla_pol.polis_id = polissen.polis_id And ref_kla_pol.kontraktantnr = 1" _
                    & " where polissen.polis_id = " + polisId.ToString
                dossierCommand.CommandText = SqlSelect
                dataReader = dossierCommand.ExecuteReader()
                If (dataReader.HasRows) Then
                    dataReader.Read()
                    ' When there is no main dossier id, nothing is inserted.
                    If Not IsDBNull(dataReader.GetValue(0)) Then
                        Hoofddossier_id = dataReader.GetValue(0)
                        If Not IsDBNull(dataReader.GetValue(1)) Then
                            genoteerd_id = dataReader.GetValue(1)
                        End If
                        dataReader.Close()
                        SqlSelect = "insert into dossiers (hoofddossier_id, urgent, wijzigbaar, type, datum_tijd, genoteerd_id, dossier ) values (?, ?, ?, ?, ?, ?, ?)"
                        dossierCommand.CommandText = SqlSelect
                        dossierCommand.Parameters.Clear()
                        ' ODBC binds ? markers by position, not by name, so the order of the
                        ' AddWithValue calls must match the column list.
                        dossierCommand.Parameters.AddWithValue("?hoofddossier_id", Hoofddossier_id)
                        dossierCommand.Parameters.AddWithValue("?urgent", 1)
                        dossierCommand.Parameters.AddWithValue("?wijzigbaar", 0)
                        dossierCommand.Parameters.AddWithValue("?type", 4)
                        dossierCommand.Parameters.AddWithValue("?datum_tijd", Now)
                        dossierCommand.Parameters.AddWithValue("?genoteerd_id", genoteerd_id)
                        dossierCommand.Parameters.AddWithValue("?dossier", DossierTekst)
                        dossierCommand.ExecuteNonQuery()
                    End If
                End If
                dossierCommand.Dispose()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            CloseMaexDb()
        End If

    End Sub

    ''' <summary>
    ''' Reads the last identity value generated on this connection. The connection must already be
    ''' open, and the first row is read without checking that it exists.
    ''' </summary>
    Private Function GetIdentity() As Long
        Dim identity As Long
        Dim Sql As String
        Dim sqlCommand As New OdbcCommand("", connection)
        Sql = "SELECT @@identity from dummy"
        sqlCommand.CommandText = Sql
        Dim dataReader As OdbcDataReader = sqlCommand.ExecuteReader()
        dataReader.Read()
        identity = dataReader.GetValue(0)
        dataReader.Close()
        Return identity
    End Function

    ''' <summary>
    ''' Translates a code for field veld into the code used for bericht 'ff', using the code2code
    ''' table and matching the field in lower case. Without an exact match it takes the field's
    ''' 'nvt' row, and without that it returns Nothing. For example, veld Geslacht with code X and
    ''' no X row returns the code stored under nvt.
    ''' </summary>
    Public Function Code2Code(ByVal veld As String, ByVal code As Object) As Object
        Dim Sql As String = Nothing
        Dim dtrdr As OdbcDataReader
        Dim codeFF As Object = Nothing

        ' A DBNull code is looked up as the literal "?".
        If IsDBNull(code) Then
            code = "?"
        End If

        Try
            Sql = "select code from code2code where lower(bericht) = 'ff' and lower(veld) = ? and codeMaex = ?"
            Dim linkcommand As New OdbcCommand(Sql, connection)
            linkcommand.Parameters.AddWithValue("?veld", veld.ToLower)
            linkcommand.Parameters.AddWithValue("?codeMaex", Convert.ToString(code))
            dtrdr = linkcommand.ExecuteReader()
            If (dtrdr.HasRows) Then
                dtrdr.Read()
                codeFF = dtrdr.GetValue(0)
            Else
                ' The reader must be closed before the same command runs again.
                dtrdr.Close()
                Sql = "select code from code2code where lower(bericht) = 'ff' and lower(veld) = ? and codeMaex = 'nvt'"
                linkcommand.CommandText = Sql
                linkcommand.Parameters.Clear()
                linkcommand.Parameters.AddWithValue("?veld", veld.ToLower)
                dtrdr = linkcommand.ExecuteReader()
                If (dtrdr.HasRows) Then
                    dtrdr.Read()
                    codeFF = dtrdr.GetValue(0)
                Else
                    codeFF = Nothing
                End If
            End If
            dtrdr.Close()
            linkcommand.Dispose()
        Catch ex As Exception
            Throw
        End Try

        Return codeFF
    End Function

    ''' <summary>
    ''' DBNull becomes Nothing before the CType, so a value type t gets its default, for example 0
    ''' for Integer or False for Boolean.
    ''' </summary>
    Private Function ConvertDbnullToNothing(Of t)(ByVal value) As t
        If IsDBNull(value) Then
            value = Nothing
        End If
        Return CType(value, t)

    End Function
    ''' <summary>
    ''' DBNull gives standard, unless standard's text is "Nothing", in which case the result is
    ''' Nothing. An empty string also becomes Nothing. Otherwise a non-empty opmaak first formats
    ''' the value as text before the CType to t, so 7 with "000" gives "007".
    ''' </summary>
    Private Function BfcConvert(Of t)(ByVal value As Object, ByVal standard As t, ByVal opmaak As String) As t

        If IsDBNull(value) Then
            If standard.ToString = "Nothing" Then
                value = Nothing
            Else
                value = standard

            End If
        Else
            If value.GetType.ToString = "System.String" Then
                If value.ToString.Length = 0 Then
                    value = Nothing
                End If
            End If
            If opmaak.Length > 0 And value IsNot Nothing Then
                value = Format(value, opmaak)
            End If
        End If

        Return CType(value, t)
    End Function

    ''' <summary>
    ''' Matches section and setting case-insensitively by lowering both sides. defaultSetting is
    ''' returned when there is no row, the value is NULL or the open fails.
    ''' </summary>
    Private Function GetSetting(ByVal section As String, ByVal setting As String, ByVal defaultSetting As String) As String
        Dim value As String = defaultSetting
        If OpenMaexDb() Then
            Dim Sql As String = "Select value from settings where lower(section) = ?" _
                                & " and lower(setting) = ?"
            Dim dataReader As OdbcDataReader
            Dim Command As New OdbcCommand(Sql, connection)
            Command.Parameters.AddWithValue("?section", section.ToLower)
            Command.Parameters.AddWithValue("?setting", setting.ToLower)
            dataReader = Command.ExecuteReader()
            If (dataReader.HasRows) Then
                dataReader.Read()
                If Not IsDBNull(dataReader.GetValue(0)) Then
                    value = dataReader.GetValue(0)
                End If
            End If
            dataReader.Close()
        End If
        Return value
    End Function
    ''' <summary>
    ''' Looks up contract holder 1's main dossier and adds dossierLog as a note with urgent 0,
    ''' wijzigbaar 0 and type 4. When no dossier id is found, nothing is written.
    ''' </summary>
    Private Function InsertDossierLog(ByVal polisId As Long, ByVal dossierLog As String) As Boolean
        Dim success As Boolean
        If OpenMaexDb() Then
            Dim Sql As String = "Select hoofddossier_id from ref_kla_pol where ref_kla_pol.polis_id = " + polisId.ToString _
                              & " and ref_kla_pol.kontraktantnr = 1"
            Dim dataReader As OdbcDataReader
            Dim Command As New OdbcCommand(Sql, connection)
            dataReader = Command.ExecuteReader()
            Dim Hoofddossier_id As Long
            If (dataReader.HasRows) Then
                dataReader.Read()
                If Not IsDBNull(dataReader.GetValue(0)) Then
                    Hoofddossier_id = dataReader.GetValue(0)
                End If
            End If
            dataReader.Close()
            If Hoofddossier_id > 0 Then
                ' Only the id and the text are parameters. The date comes from the database's
                ' now(), whereas CreateDossierTekst uses the client's Now.
                Sql = "insert into dossiers (hoofddossier_id, urgent, wijzigbaar, type, datum_tijd, dossier) VALUES (?, 0, 0, 4, now(), ?)"
                Command.CommandText = Sql
                Command.Parameters.Clear()
                Command.Parameters.AddWithValue("?hoofddossier_id", Hoofddossier_id)
                Command.Parameters.AddWithValue("?dossier", dossierLog)
                Command.ExecuteNonQuery()
            End If
        End If
        Return success
    End Function

End Class
