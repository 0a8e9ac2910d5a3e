Imports System.Data.Odbc

' Runs the programs as Maex starts them and reads what they leave: the database, the stand-ins'
' files (calls.txt of the Maex tools, the service data folder) and the programs' logs.
Public Module Harness
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public ReadOnly Data As String = Environment.GetEnvironmentVariable("SERVICES_DATA")
    Public ReadOnly Notifications As String = AppDomain.CurrentDomain.BaseDirectory.Substring(0, 2) & "/maex/tools/Notification/calls.txt"
    Public ReadOnly Messages As String = AppDomain.CurrentDomain.BaseDirectory.Substring(0, 2) & "/maex/tools/MaexMessages/calls.txt"
    Public ReadOnly Counter As String = Path.Combine(Data, "counter.txt")

    Public Function ProgramFolder(program As String) As String
        Return Path.Combine(Root, If(program = "BranoDex", "001_BranoDex", "002_BeldaVan"), "src", "bin", "Debug", "net48")
    End Function

    Public Function LogOf(program As String) As String
        Return Path.Combine(ProgramFolder(program), "log", "Log_" & Date.Today.ToString("yyyy-MM-dd") & ".txt")
    End Function

    Public Sub Run(program As String, arguments As String)
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(ProgramFolder(program), program & ".exe") & """ " & arguments)
        start.UseShellExecute = False
        start.WorkingDirectory = ProgramFolder(program)
        Using process = Diagnostics.Process.Start(start)
            If Not process.WaitForExit(120000) Then process.Kill()
        End Using
    End Sub

    Public Function Sql(text As String, ParamArray values As Object()) As Object
        Using connection As New OdbcConnection("DSN=maex;UID=maex;"), command As New OdbcCommand(text, connection)
            connection.Open()
            For Each value In values
                command.Parameters.AddWithValue("?", value)
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

    ' A complete policy of one client, a new Peugeot on label 1, that BeldaVan can send and BranoDex
    ' can look up by contract number K<id>, surname Klant<id> and birth date 1980-05-01.
    Public Function NewPolicy(id As Integer) As String
        Dim folder = Path.Combine(Root, "tests", "run", "dossiers", id.ToString())
        Directory.CreateDirectory(folder)
        Sql("insert into adressen values (?, 'Dorpsstraat', 12, 'a', '1234AB', 'Utrecht', '0301234567')", id)
        Sql("insert into klanten (klant_id, adres_id, naam, vl, voornamen, mv, gebdatum, nationaliteit, iban, emailadres, emailenjn," &
            " burgstaat, kinderen, huidigeadres, woonsituatie, woonlasten) values (?, ?, ?, 'J.', 'Jan', 'M', '1980-05-01', 1," &
            " 'NL91ABNA0417164300', 'jan@example.org', 'J', 1, 0, '2015-01-01', 2, 850)", id, id, "Klant" & id)
        Sql("insert into inkomsten_lasten (klant_id, inkomsten_lasten, type, aard, beroep_id, omschrijving, bedrag_netto, bedrag_bruto)" &
            " values (?, 1, 1, 1, 100, 'Monteur', 2800, 3900)", id)
        Sql("insert into hoofddossiers values (?, ?, ?)", id, "D" & id, folder)
        Sql("insert into polissen values (?, 10, 501, ?, 1)", id, "K" & id)
        Sql("insert into ref_kla_pol values (?, ?, ?, 1)", id, id, id)
        Sql("insert into doelen (polis_id, merk, model, merktype, nieuw, bouwjaar, soortbrandstof, waarde, opties, accessoires," &
            " kostenrijklaar, korting, aanbetaling, inruilbedrag) values (?, 'Peugeot', '208', 'Allure', 1, 2025, 1, 24000, 0, 0, 0, 0, 3000, 0)", id)
        Sql("insert into kredietaanvragen values (?, 1, 22000, 60, 0, 414.50, 4.99, 0, 0)", id)
        Return folder
    End Function

    ' Remembers how long the files are, to read what a run adds to them.
    Public Class Watch
        Private ReadOnly lengths As New Dictionary(Of String, Integer)

        Public Sub New()
            For Each file In {Notifications, Messages, Counter, LogOf("BranoDex"), LogOf("BeldaVan")}
                lengths(file) = Added(file).Length
            Next
        End Sub

        Public Function Added(file As String) As String
            Dim text = If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
            Return text.Substring(If(lengths.ContainsKey(file), lengths(file), 0))
        End Function

        ' The Maex tools run apart from the program, so their lines may come a little later.
        Public Function Shows(file As String, expected As String) As Boolean
            For attempt = 1 To 100
                If Added(file).Contains(expected) Then Return True
                Threading.Thread.Sleep(100)
            Next
            Return False
        End Function
    End Class
End Module
