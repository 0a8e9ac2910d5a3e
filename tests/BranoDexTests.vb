''' <summary>
''' Runs BranoDex for a policy and checks that it fetches the matching credit's documents from the
''' local Elements service into the policy folder. When it cannot, it must report why in both its
''' daily log and the Notification tool. Dossier writes the service's data, and NewPolicy supplies
''' the policy and folder with contract K&lt;id&gt;, so each test pairs the two by id.
''' </summary>
Public Class BranoDexTests
    ''' <summary>
    ''' Shared across tests so that each dossier file gets a new name, starting at 101; the service
    ''' uses that name as the dossier id.
    ''' </summary>
    Private Shared nextDossier As Integer = 100

    ' Puts a dossier in the Elements stand-in's data folder; each stuk is {id, product, naam}.
    Private Shared Sub Dossier(contract As String, naam As String, producten As Object(), ParamArray stukken As String()())
        nextDossier += 1
        Dim folder = Path.Combine(Data, "elements")
        Directory.CreateDirectory(Path.Combine(folder, "files"))
        Dim stukList As New JArray
        For Each stuk In stukken
            ' One file per stuk, e.g. dossier 101, stuk 1 gives 101-1.pdf; it holds a PDF header
            ' plus the stuk's naam, so downloads can be told apart by content.
            Dim bestand = nextDossier & "-" & stuk(0) & ".pdf"
            File.WriteAllText(Path.Combine(folder, "files", bestand), "%PDF-1.4 " & stuk(2))
            stukList.Add(JObject.FromObject(New With {.id = stuk(0), .product = stuk(1), .naam = stuk(2), bestand}))
        Next
        ' The birth date must equal the one NewPolicy gives the client, because the service
        ' matches contract, surname and birth date together.
        Dim dossierJson = JObject.FromObject(New With {.contractnummer = contract, .achternaam = naam, .geboortedatum = "1980-05-01", producten})
        dossierJson.Add("stukken", stukList)
        File.WriteAllText(Path.Combine(folder, "dossiers", nextDossier & ".json"), dossierJson.ToString())
    End Sub

    <Fact>
    Public Sub DownloadsTheCreditsDocumentsIntoTheSubfolder()
        Dim folder = NewPolicy(201)
        Dossier("K201", "Klant201", {New With {.id = "71", .offertenummer = "K201"}, New With {.id = "72", .offertenummer = "K999"}},
                {"1", "71", "Overeenkomst.pdf"}, {"2", "71", "Aflosschema.pdf"}, {"3", "72", "Ander product.pdf"})
        Run("BranoDex", "201")
        Assert.Equal({"Aflosschema.pdf", "Overeenkomst.pdf"},
                     Directory.GetFiles(Path.Combine(folder, "Elements")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal("%PDF-1.4 Overeenkomst.pdf", File.ReadAllText(Path.Combine(folder, "Elements", "Overeenkomst.pdf")))
    End Sub

    Private Shared Sub AssertFails(polisId As String, message As String)
        Dim watch As New Watch
        Run("BranoDex", polisId)
        ' The watch is made before the run, and the log is the program's file for today.
        Assert.True(watch.Shows(LogOf("BranoDex"), message), watch.Added(LogOf("BranoDex")))
        ' Mono drops a backslash from the tool's argument line.
        Assert.True(watch.Shows(Notifications, "E;RO;7;Lorrivel;" & message.Replace("\", "")), watch.Added(Notifications))
    End Sub

    <Fact>
    Public Sub ReportsEachFailureInTheLogAndAsNotification()
        NewPolicy(202)
        ' Each case fails at a different step: no contract number, two dossiers matching one
        ' search, no product with the contract as offertenummer, and a product without stukken.
        Sql("update polissen set polisnr = null where polis_id = 202")
        AssertFails("202", "Fout: geen contractnummer in Maex gevonden voor deze post.")

        NewPolicy(203)
        Dossier("K203", "Klant203", {New With {.id = "73", .offertenummer = "K203"}})
        Dossier("K203", "Klant203", {New With {.id = "74", .offertenummer = "K203"}})
        AssertFails("203", "Fout: Er zijn meerdere dossiers gevonden in Elements voor deze post.")

        NewPolicy(204)
        Dossier("K204", "Klant204", {New With {.id = "75", .offertenummer = "K999"}}, {"1", "75", "Overeenkomst.pdf"})
        AssertFails("204", "Fout: Geen consumptiefkrediet gevonden met contractnummer K204")

        NewPolicy(205)
        Dossier("K205", "Klant205", {New With {.id = "76", .offertenummer = "K205"}}, {"1", "99", "Ander product.pdf"})
        AssertFails("205", "Geen stukken te downloaden voor contractnummer K205")
    End Sub

    <Fact>
    Public Sub RefusesANameThatLeavesTheFolder()
        Dim folder = NewPolicy(206)
        ' The naam ..\x.pdf would land in the policy folder itself. GetFiles throws on a missing
        ' folder, so the last check also needs the Elements folder to exist.
        Dossier("K206", "Klant206", {New With {.id = "77", .offertenummer = "K206"}}, {"1", "77", "..\x.pdf"})
        AssertFails("206", "Fout: ongeldige bestandsnaam ..\x.pdf")
        Assert.False(File.Exists(Path.Combine(folder, "x.pdf")))
        Assert.Empty(Directory.GetFiles(Path.Combine(folder, "Elements")))
    End Sub

    <Fact>
    Public Sub ReportsATokenAnswerThatIsNoJson()
        NewPolicy(207)
        Dim config = Path.Combine(ProgramFolder("BranoDex"), "BranoDex.exe.config")
        Dim original = File.ReadAllText(config)
        Using listener As New Net.HttpListener
            listener.Prefixes.Add("http://127.0.0.1:18082/")
            listener.Start()
            ' Answers exactly one request with an HTML 503 page, and the program must report
            ' Json.NET's parse error on its first character.
            Dim errorPage = Threading.Tasks.Task.Run(
                Sub()
                    Dim context = listener.GetContext()
                    Dim page = Text.Encoding.ASCII.GetBytes("<html><body>503 Service Unavailable</body></html>")
                    context.Response.StatusCode = 503
                    context.Response.OutputStream.Write(page, 0, page.Length)
                    context.Response.Close()
                End Sub)
            ' Points the program's config at this listener; the Finally restores it so that later
            ' tests reach the normal service again.
            File.WriteAllText(config, original.Replace("http://127.0.0.1:18080", "http://127.0.0.1:18082"))
            Try
                AssertFails("207", "Unexpected character encountered while parsing value: <")
            Finally
                File.WriteAllText(config, original)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub LeavesAPolicyWithoutDossierFolderAlone()
        NewPolicy(208)
        ' Without a pdffolder, the run must write nothing at all to the log.
        Sql("update hoofddossiers set pdffolder = null where hoofddossier_id = 208")
        Dossier("K208", "Klant208", {New With {.id = "78", .offertenummer = "K208"}}, {"1", "78", "Overeenkomst.pdf"})
        Dim watch As New Watch
        Run("BranoDex", "208")
        Assert.Equal("", watch.Added(LogOf("BranoDex")))
    End Sub

    <Fact>
    Public Sub LogsAPolicyIdThatIsNoNumber()
        Dim watch As New Watch
        Run("BranoDex", "abc")
        ' A non-numeric argument is logged as policy 0.
        Assert.Contains("Algemene fout voor polisID 0", watch.Added(LogOf("BranoDex")))
    End Sub
End Class
