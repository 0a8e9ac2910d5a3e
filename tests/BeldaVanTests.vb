''' <summary>
''' Runs BeldaVan against the database and the local WELRATIX service, then checks what it leaves
''' behind. That covers rows in fdnverkeer, polis_mijen, dossiers, merken, modellen and labels, the
''' application file the service stores, and the lines the Maex tools and the usage counter receive.
''' Most tests build their own policy with NewPolicy under a distinct id and change a column to
''' provoke one case. They then run the program with a letter, a semicolon and the policy id. A
''' Watch made before a run limits checks on shared files to what that run adds.
''' </summary>
Public Class BeldaVanTests
    ' The application as the WELRATIX stand-in stored it, under tp_id followed by fdnverkeer_id.
    Private Shared Function StoredApplication(polisId As Integer) As JObject
        ' The service names the file after the applicationId it received, so this rebuilds that id
        ' from TP0042 and the policy's newest traffic row; for example, row 7 gives TP00427.json.
        ' With no row, max yields DBNull, whose ToString is empty, so the read of TP0042.json
        ' fails.
        Dim reference = "TP0042" & Sql("select max(fdnverkeer_id) from fdnverkeer where polis_id = ?", polisId).ToString()
        Return JObject.Parse(File.ReadAllText(Path.Combine(Data, "welratix", "applications", reference & ".json")))
    End Function

    Private Shared Function Send(polisId As Integer) As JToken
        ' Returns only the application part of the stored file, which is the JSON the program
        ' posted; the id and secret the service added stay out.
        Run("BeldaVan", "S;" & polisId)
        Return StoredApplication(polisId)!application
    End Function

    <Fact>
    Public Sub WarnsWithoutParameters()
        ' Made before the run, so Added reports only this run's lines and not those of earlier
        ' tests.
        Dim watch As New Watch
        Run("BeldaVan", "")
        ' Added serves as the failure message, so a failing test shows what the tool did receive.
        Assert.True(watch.Shows(Notifications, "W;RO;7;WELRATIX;Geen parameters ingevuld."), watch.Added(Notifications))
    End Sub

    <Fact>
    Public Sub SendsTheApplicationAndRecordsTheAnswer()
        NewPolicy(101)
        Dim watch As New Watch
        Run("BeldaVan", "S;101")
        Dim stored = StoredApplication(101)
        ' The traffic row ends at status 2 after an accepted send, whereas a refusal gives 9 (see
        ' RecordsTheServicesRefusal); aanvraagnr holds the numeric id the service returned.
        Assert.Equal("2", Sql("select status from fdnverkeer where polis_id = 101").ToString())
        Assert.Equal(stored!id.ToString(), Sql("select aanvraagnr from fdnverkeer where polis_id = 101"))
        ' The link request in HandsOutTheUploadLinkForTheStoredSecret depends on this stored
        ' secret.
        Assert.Equal(CStr(stored!secret), Sql("select acnbekey from polis_mijen where mijkode = 'WELRATIX' and polis_id = 101"))
        ' Exactly one counter line, for this successful send only, because the watch began right
        ' before the run.
        Assert.Equal("GET http://mtrcs.example/?action=count&uuid=WELRATIX_TP0042 HTTP/1.1" & Environment.NewLine, watch.Added(Counter))
        Assert.True(watch.Shows(Notifications, "I;RO;7;WELRATIX;Aanvraag is verstuurd naar WELRATIX."), watch.Added(Notifications))
        ' Max takes the greatest matching name; with no match it gives Nothing, and the read that
        ' follows throws.
        Dim outbox = Directory.GetFiles(Path.Combine(ProgramFolder("BeldaVan"), "outbox"), "json_*_101.json").Max()
        ' The program's own copy of the request must carry the same applicationId as the one the
        ' service stored.
        Assert.Equal(CStr(stored!application!applicationId), CStr(JObject.Parse(File.ReadAllText(outbox))!applicationId))
        Dim application = stored!application
        Assert.Equal("Klant101", CStr(application!form!personalForm!lastName))
        ' The expected rrdi combines the 501 and the make that NewPolicy stores for the policy.
        Assert.Equal("R501-PEUGEOT", CStr(application!rrdi))
        Assert.Equal("QT-VAC-1", CStr(application!product!productParameters!quotationTemplateId))
        ' A policy with one client and no old loans leaves these forms out entirely, and the
        ' indexer gives Nothing for an absent key.
        Assert.Null(application!form!partnerPersonalForm)
        Assert.Null(application!form!financeTakeOverForm)
        ' The send also files exactly one dossier row under the policy's hoofddossier.
        Assert.Equal(1, CInt(Sql("select count(*) from dossiers where hoofddossier_id = 101")))
    End Sub

    <Fact>
    Public Sub ASecondSendReusesTheTrafficRow()
        NewPolicy(102)
        Run("BeldaVan", "S;102")
        Run("BeldaVan", "S;102")
        Assert.Equal(1, CInt(Sql("select count(*) from fdnverkeer where polis_id = 102")))
        ' Two sends of one policy share a single traffic row, and fdnvolgnr counts them: 1, then
        ' 2.
        Assert.Equal(2, CInt(Sql("select fdnvolgnr from fdnverkeer where polis_id = 102")))
        Assert.Equal("2", Sql("select status from fdnverkeer where polis_id = 102").ToString())
    End Sub

    <Fact>
    Public Sub RefusesAnApplicationTheRulesDoNotAllow()
        NewPolicy(103)
        ' A birth date 80 years back puts the client's age outside the product's rule.
        Sql("update klanten set gebdatum = ? where klant_id = 103", Date.Today.AddYears(-80))
        ' One watch covers both runs; the two expected messages differ, so each check still
        ' belongs to its own run.
        Dim watch As New Watch
        Run("BeldaVan", "S;103")
        Assert.True(watch.Shows(Notifications, "E;RO;7;WELRATIX;Leeftijd 1e contractant is niet toegestaan voor dit product."), watch.Added(Notifications))

        NewPolicy(104)
        Sql("update klanten set iban = null where klant_id = 104")
        Run("BeldaVan", "S;104")
        Assert.True(watch.Shows(Notifications, "E;RO;7;WELRATIX;U dient een Ibannummer in te voeren."), watch.Added(Notifications))
        ' A refused application must leave fdnverkeer untouched.
        Assert.Equal(0, CInt(Sql("select count(*) from fdnverkeer where polis_id in (103, 104)")))
    End Sub

    <Fact>
    Public Sub SplitsOnlyASixCharacterPostalCode()
        NewPolicy(105)
        ' NewPolicy stores the six-character 1234AB, which splits into 1234 and AB.
        Dim personal = Send(105)!form!personalForm
        Assert.Equal(1234, CInt(personal!postalCodeStart))
        Assert.Equal("AB", CStr(personal!postalCodeEnd))

        NewPolicy(106)
        ' With a space the code is seven characters long and is not split, so the start falls to 0
        ' and the end is left out.
        Sql("update adressen set postkode = '1234 AB' where adres_id = 106")
        personal = Send(106)!form!personalForm
        Assert.Equal(0, CInt(personal!postalCodeStart))
        Assert.Null(personal!postalCodeEnd)
    End Sub

    <Fact>
    Public Sub CountsTheFamilyByMaritalStatus()
        NewPolicy(107)
        ' burgstaat 2 with huwelijksevw 1 must read as married under community of goods; the
        ' expected family size is the three children plus two, so 5.
        Sql("update klanten set burgstaat = 2, huwelijksevw = 1, kinderen = 3 where klant_id = 107")
        Dim living = Send(107)!form!livingForm
        Assert.Equal("gehuwd", CStr(living!maritalStatus))
        Assert.Equal("gemeenschap van goederen", CStr(living!maritalAgreement))
        Assert.Equal(5, CInt(living!familySize))

        NewPolicy(108)
        ' A divorced single client (burgstaat 1) counts one plus two children, so 3.
        Sql("update klanten set burgstaat = 1, gescheiden = 1, kinderen = 2 where klant_id = 108")
        living = Send(108)!form!livingForm
        Assert.Equal("gescheiden", CStr(living!maritalStatus))
        Assert.Equal(3, CInt(living!familySize))
    End Sub

    <Fact>
    Public Sub GivesBenefitsTheirSocialType()
        NewPolicy(109)
        ' Occupation 172 must map to ww, while 214 falls back to overig.
        Sql("update inkomsten_lasten set beroep_id = 172 where klant_id = 109")
        Assert.Equal("ww", CStr(Send(109)!form!workForm!socialType))

        NewPolicy(110)
        Sql("update inkomsten_lasten set beroep_id = 214 where klant_id = 110")
        Assert.Equal("overig", CStr(Send(110)!form!workForm!socialType))
    End Sub

    <Fact>
    Public Sub AddsPartnerAndTakeOverFormsOnlyWhenThereIsCause()
        NewPolicy(111)
        ' The partner gets its own client row (1111) at the same address, with a net income of
        ' 1500.
        Sql("insert into klanten (klant_id, adres_id, naam, vl, gebdatum, iban) values (1111, 111, 'Partner111', 'P.', '1982-02-02', 'NL02RABO0123456789')")
        Sql("insert into inkomsten_lasten (klant_id, inkomsten_lasten, type, aard, beroep_id, bedrag_netto, bedrag_bruto) values (1111, 1, 1, 1, 100, 1500, 2000)")
        ' Role 2 links the partner to the policy, whereas NewPolicy links the main client with
        ' role 1.
        Sql("insert into ref_kla_pol values (111, 1111, 111, 2)")
        ' An old loan of 5000 to be taken over gives cause for the takeover form.
        Sql("insert into uitbetalingen (polis_id, klant_id, type, kontrakttype, status_inlossing, naam, polisnr, bedrag, termijnbedrag)" &
            " values (111, 111, 1, 5, 1, 'Oude Bank', 'OB-1', 5000, 150)")
        Dim application = Send(111)
        Assert.True(CBool(application!form!partner))
        Assert.Equal("Partner111", CStr(application!form!partnerPersonalForm!lastName))
        Assert.NotNull(application!form!partnerWorkForm)
        Assert.Equal(1500, CInt(application!form!partnerFinancialForm!netIncome))
        ' Contract number and lender each end in a comma and space even for a single loan, so the
        ' expected texts keep that trailing ", ".
        Assert.Equal("OB-1, ", CStr(application!form!financeTakeOverForm!contractNumber))
        Assert.Equal("Oude Bank, ", CStr(application!form!financeTakeOverForm!financingCompany))
        ' The amount to take over comes from the loan's bedrag, 5000.
        Assert.Equal(5000, CInt(application!product!productParameters!takeOverAmount))
    End Sub

    <Fact>
    Public Sub RecordsTheServicesRefusal()
        NewPolicy(112)
        ' Without an email address the program still sends, and the service answers 422 with
        ' form.email ontbreekt. and form.email is verplicht.
        Sql("update klanten set emailadres = null where klant_id = 112")
        Dim watch As New Watch
        Run("BeldaVan", "S;112")
        Assert.Equal("9", Sql("select status from fdnverkeer where polis_id = 112").ToString())
        ' The remark starts with the service's first message, with its first letter raised to a
        ' capital.
        Assert.StartsWith("Form.email ontbreekt.", CStr(Sql("select opmerking from fdnverkeer where polis_id = 112")))
        ' The messages tool gets the errors with the field name as the service wrote it.
        Assert.True(watch.Shows(Messages, "WELRATIX Foutmeldingen;form.email ontbreekt."), watch.Added(Messages))
        Assert.True(watch.Shows(Notifications, "E;RO;7;WELRATIX;Aanvraag is niet verstuurd naar WELRATIX."), watch.Added(Notifications))
        ' No usage count is sent for a refused application.
        Assert.Equal("", watch.Added(Counter))
    End Sub

    <Fact>
    Public Sub HandsOutTheUploadLinkForTheStoredSecret()
        NewPolicy(113)
        Run("BeldaVan", "S;113")
        Dim stored = StoredApplication(113)
        ' The service appends reference, secret and URL to links.txt for each link it hands out.
        Dim links = Path.Combine(Data, "welratix", "links.txt")
        Run("BeldaVan", "U;113")
        ' links.txt grows across tests, so the check looks for this application's id and secret
        ' side by side rather than for the whole file.
        Assert.Contains(CStr(stored!application!applicationId) & " " & CStr(stored!secret) & " ", File.ReadAllText(links))
    End Sub

    <Fact>
    Public Sub PassesOnTheServicesRefusalOfTheLink()
        NewPolicy(115)
        Run("BeldaVan", "S;115")
        ' A stored secret that no longer matches makes the service answer 422, and its message
        ' must reach the notification unchanged.
        Sql("update polis_mijen set acnbekey = 'onbekend' where mijkode = 'WELRATIX' and polis_id = 115")
        Dim watch As New Watch
        Run("BeldaVan", "U;115")
        Assert.True(watch.Shows(Notifications, "E;RO;7;WELRATIX;Onbekende aanvraag of secret."), watch.Added(Notifications))
    End Sub

    <Fact>
    Public Sub SaysThereIsNoLinkWithoutASecret()
        NewPolicy(114)
        Dim watch As New Watch
        ' Policy 114 was never sent, so it has no secret to ask with.
        Run("BeldaVan", "U;114")
        Assert.True(watch.Shows(Notifications, "E;RO;7;WELRATIX;U heeft nog (geen) link ontvangen van Stellantis."), watch.Added(Notifications))
    End Sub

    <Fact>
    Public Sub UpdatesMakesModelsAndLabels()
        ' The make starts with an old welratix_id, and one model is listed in the feed below while
        ' Astra is not.
        Sql("insert into merken (merk, welratix_id) values ('Opel', 50)")
        Sql("insert into modellen (merk, model, type, mijkode) values ('Opel', 'Corsa', 'Edition', 'WELRATIX')")
        Sql("insert into modellen (merk, model, type, mijkode, external_id) values ('Opel', 'Astra', 'Oud', 'WELRATIX', 'LCDV-OUD')")
        ' QT-WEG under PSAHK is absent from every feed, and QT-FL under PSAFL sits beside an empty
        ' fl feed.
        Sql("insert into labels (produktkode, voorwaarden, volgnr, updatedatum) values ('PSAHK', 'QT-WEG', 1000, '2024-01-01')," &
            " ('PSAFL', 'QT-FL', 1000, '2024-01-01')")
        ' The models feed gives the existing make makeId 5 and adds a second make with makeId 6.
        File.WriteAllText(Path.Combine(Data, "welratix", "models.json"), New JArray(
            JObject.FromObject(New With {.make = "Opel", .makeId = 5, .modelLocal = "Corsa", .typeLocal = "Edition", .lcdv = "LCDV-CORSA"}),
            JObject.FromObject(New With {.make = "Fiat", .makeId = 6, .modelLocal = "500", .typeLocal = "Dolce", .lcdv = "LCDV-500"})).ToString())
        ' Builds a quotation template in Json.NET's lenient syntax (single quotes, bare names);
        ' its only condition ties it to makeId 6 until validTo, and rate is the yearly interest as
        ' a fraction.
        Dim template = Function(id As String, validTo As String, rate As String) JObject.Parse(
            "{id:'" & id & "', name:'Label " & id & "', description:'Omschrijving " & id & "', minimumFinancedAmount:'2500.00'," &
            " minimumDuration:12, maximumDuration:84, conditions:{anyOf:[{validFrom:'2020-01-01', validTo:'" & validTo & "', makeId:[6]}]}," &
            " interestRate:{values:[{value:{interestRate:'" & rate & "'}}]}}")
        ' QT-NU is still valid, whereas QT-OUD has already expired.
        File.WriteAllText(Path.Combine(Data, "welratix", "quotation-templates-vac.json"),
                          New JArray(template("QT-NU", "2099-12-31", "0.0499"), template("QT-OUD", "2021-12-31", "0.0399")).ToString())
        File.WriteAllText(Path.Combine(Data, "welratix", "quotation-templates-fl.json"), "[]")
        Run("BeldaVan", "I;0")

        ' The make's welratix_id follows the feed, so 50 becomes 5; the make found only in the
        ' feed is added with bnpamcode 99.
        Assert.Equal(5, CInt(Sql("select welratix_id from merken where merk = 'Opel'")))
        Assert.Equal("99", Sql("select bnpamcode from merken where merk = 'Fiat' and welratix_id = 6"))
        ' Models in the feed get their lcdv as external_id, and a new one is inserted, while the
        ' model no longer listed has its external_id cleared to NULL.
        Assert.Equal("LCDV-CORSA", Sql("select external_id from modellen where merk = 'Opel' and model = 'Corsa'"))
        Assert.Equal("LCDV-500", Sql("select external_id from modellen where merk = 'Fiat' and model = '500' and type = 'Dolce'"))
        Assert.IsType(Of DBNull)(Sql("select external_id from modellen where model = 'Astra'"))
        Dim labelId = Sql("select label_id from labels where voorwaarden = 'QT-NU' and produktkode = 'PSAHK'")
        ' The rate is stored as a percentage: 0.0499 × 100 = 4.99.
        Assert.Equal(4.99D, CDec(Sql("select jaarrente from labels where label_id = ?", labelId)))
        Assert.Equal("$2", Sql("select tariefkode from labels where label_id = ?", labelId))
        ' The label's make comes from the template's makeId 6, which now belongs to the added
        ' make.
        Assert.Equal(CInt(Sql("select merk_id from merken where merk = 'Fiat'")), CInt(Sql("select merk_id from labels where label_id = ?", labelId)))
        ' The description goes to the welratix table under the same label_id.
        Assert.Equal("Omschrijving QT-NU", Sql("select description from welratix where label_id = ?", labelId))
        ' An expired template gets no label.
        Assert.Equal(0, CInt(Sql("select count(*) from labels where voorwaarden = 'QT-OUD'")))
        ' A label whose template is missing from its feed is kept, but with volgnr -1.
        Assert.Equal(-1, CInt(Sql("select volgnr from labels where voorwaarden = 'QT-WEG'")))
        ' The PSAFL label stays at 1000 even though its feed is empty.
        Assert.Equal(1000, CInt(Sql("select volgnr from labels where voorwaarden = 'QT-FL'")))
    End Sub
End Class
