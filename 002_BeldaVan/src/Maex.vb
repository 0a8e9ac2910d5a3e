' Builds the credit request for one policy from the local database over ODBC, and writes the
' service's replies and its make, model and product catalogues back into that database. Every
' method shares one OdbcConnection, which OpenMaexDb opens on demand, and one DataSet whose named
' tables hold each section's query result. The section builders read row 0 of their table through
' GetMaexValue, GetMaexString and GetMaexDate, and they throw when their query finds no row.
' CreateCreditRequest calls the builders in a fixed order, adds the partner sections only when a
' second contractant exists, and then attaches the numbers from CreateRrdiNumber. Before a send,
' CreateFdnverkeer creates or updates the traffic row with a rising sequence number, and
' UpdateFdnverkeer, InsertNotification and InsertDossierLog record the outcome, while Code2Code
' maps local codes to the service's codes through lookup tables.
Imports System.Data.Odbc
Imports System.DBNull
Imports RestSharp
Imports RestSharp.Authenticators
Imports Newtonsoft.Json
Imports System.Net
Imports Newtonsoft.Json.Linq
Imports System.IO

Public Class Maex

    ''' <summary>
    ''' The single connection that every query in the class runs on. OpenMaexDb opens it on demand
    ''' and leaves it open, so a reader must be closed before the next command runs on it. That is
    ''' why most methods close their reader before they issue another statement.
    ''' </summary>
    Private connection As New OdbcConnection
    ''' <summary>
    ''' Holds one DataTable per section, named by the key each builder passes to Fill, such as
    ''' personalform1 or financialform2. The readers only look at Rows(0), so the per-contractant
    ''' suffix keeps the partner's row in a table apart from the main applicant's.
    ''' </summary>
    Private ds As New DataSet

    Private produktCode As String
    Private emailAdres As String
    ''' <summary>
    ''' Built once, when the object is created, from the base directory and the current day in
    ''' yyyy-MM-dd form. An instance that stays alive past midnight keeps the earlier file name.
    ''' </summary>
    Private logFile As String = String.Format(AppDomain.CurrentDomain.BaseDirectory & "\log\Log_{0}.txt",
                                                  Date.Today.ToString("yyyy-MM-dd"))
    ''' <summary>
    ''' Read at construction from maex.ini on the drive of the base directory. Substring(0, 2) keeps
    ''' the drive letter and colon, so a base directory on drive D gives D:\maex\maex.ini. Only the
    ''' value "1" switches on the PostgreSQL branches in OpenMaexDb, UpdateFdnverkeer and
    ''' GetIdentity, and a missing key falls back to "0".
    ''' </summary>
    Private postgresql As Boolean = util.ReadINI(AppDomain.CurrentDomain.BaseDirectory.Substring(0, 2) & "\maex\maex.ini",
                                            "algemeen", "postgresql", "0") = "1"

    ''' <summary>
    ''' Returns True at once when the connection is already open. Otherwise it builds a DSN
    ''' connection string from the dsn key of the same ini file, with "maex" as the default. Callers
    ''' treat False as "skip the query", so a failed open yields empty sections instead of an
    ''' exception, after the message box below has been shown.
    ''' </summary>
    Private Function OpenMaexDb() As Boolean
        Dim dsn As String = ""
        Dim pwd As String = "YOUR_DB_PASSWORD"
        Dim uid As String = "dba"
        Dim connected As Boolean = False
        Dim teller As Integer
        Dim error_str As String = ""

        If connection.State <> ConnectionState.Open Then
            ' The user name depends on the database flavour that the postgresql field selects.
            If postgresql Then uid = "maex"
            dsn = util.ReadINI(AppDomain.CurrentDomain.BaseDirectory.Substring(0, 2) & "\maex\maex.ini", "algemeen", "dsn", "maex")
            connection.ConnectionString = "DSN=" & dsn & ";UID=" & uid & ";Pwd=" & pwd & ";"
            ' teller starts at 0 and is raised before each try, so tries 1 to 9 run back to back
            ' with no pause before teller > 8 ends the loop. A success ends it early.
            Do While teller <= 8 And connected = False
                teller += 1
                Try
                    connection.Open()
                    connected = True
                Catch ex As Exception
                    ' Only the last failure's message is kept, and it is appended to the message
                    ' box text below.
                    error_str = vbCrLf & "OpenMaexDb(): 90-ExceptionError" & vbCrLf & ex.Message
                    connected = False
                End Try
            Loop
        Else
            connected = True
        End If
        ' MsgBox waits for the user to close it before False is returned to the caller.
        If connected = False Then
            MsgBox("OpenMaexDb(): 80-Connectie met de database mislukt. DSN = " & dsn & error_str)
        End If
        Return connected
    End Function

    ''' <summary>
    ''' Compares the state's name with "Open", so a connection in any other state is left alone.
    ''' After Dispose, the next OpenMaexDb call sets the connection string again before it opens.
    ''' </summary>
    Public Sub CloseMaexDb()
        If connection.State.ToString = "Open" Then
            connection.Close()
            connection.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' Fills the request section by section for one policy. The main applicant is contractant 1 and
    ''' the partner, when present, is contractant 2. Each builder throws when its query finds no
    ''' row, so the first missing section aborts the whole request and nothing partial is returned.
    ''' </summary>
    Public Function CreateCreditRequest(ByVal polisId As Long) As CR.CreditRequest
        Dim creditRequest As New CR.CreditRequest
        ' CreateForm must run first, because the lines below hang their sections on the form
        ' object it returns.
        creditRequest.form = CreateForm(polisId)
        creditRequest.form.personalForm = CreatePersonalform(polisId, 1)
        creditRequest.form.livingForm = CreateLivingform(polisId, 1)
        creditRequest.form.workForm = CreateWorkform(polisId, 1)
        creditRequest.form.financialForm = CreateFinancialform(polisId, 1)
        ' Partner sections are built only when ref_kla_pol holds a contractant 2 row for this
        ' policy; otherwise they stay unset.
        creditRequest.form.partner = PartnerExists(polisId)
        If creditRequest.form.partner = True Then
            creditRequest.form.partnerPersonalForm = CreatePartnerPersonalform(polisId, 2)
            creditRequest.form.partnerWorkForm = CreatePartnerWorkform(polisId, 2)
            creditRequest.form.partnerFinancialForm = CreatePartnerFinancialform(polisId, 2)
        End If
        ' CreateFinancetakeoverform returns Nothing when there is no loan to take over, so that
        ' section then stays empty.
        creditRequest.form.financeTakeOverForm = CreateFinancetakeoverform(polisId)
        creditRequest.product = CreateProduct(polisId)

        ' CreateRrdiNumber throws unless both numbers are set, so when it returns normally both
        ' checks below pass.
        Dim code As WelratixCodes = CreateRrdiNumber(polisId)
        If code IsNot Nothing Then
            If code.RrdiNumber IsNot Nothing Then
                creditRequest.rrdi = code.RrdiNumber
            End If
            If code.EmployeeNumber IsNot Nothing Then
                creditRequest.employeeNumber = code.EmployeeNumber
            End If
        End If
        Return creditRequest
    End Function

    ''' <summary>
    ''' Reads the e-mail address and contact consent of contractant 1. The consent columns hold "J"
    ''' for yes; a NULL or blank column falls back to "N" and so becomes False. A blank e-mail
    ''' address becomes an empty string rather than Nothing.
    ''' </summary>
    Private Function CreateForm(ByVal polisId As Long) As CR.Form
        Dim form As New CR.Form
        form.dealerCcEmail = Nothing
        form.requiresFinancialProductAdvice = False
        ' When the database cannot be opened, the query is skipped and the form comes back with
        ' only the two fixed fields set.
        If OpenMaexDb() Then
            Dim sql As String = "select klanten.emailadres, klanten.emailenjn, klanten.bellenjn, smsjn " &
                                " from klanten " &
                                " inner join ref_kla_pol on ref_kla_pol.klant_id = klanten.klant_id and ref_kla_pol.kontraktantnr = 1 and ref_kla_pol.polis_id = " & polisId.ToString
            Dim sqlAdapter As New OdbcDataAdapter(sql, connection)
            sqlAdapter.Fill(ds, "form")
            Dim rows As Long = ds.Tables("form").Rows.Count
            If rows > 0 Then
                form.email = GetMaexString("form", "emailadres", 0, "")
                Dim _gdpr As New CR.Gdprform
                ' Each flag is True only for the exact text "J"; any other stored value, such as
                ' "j" or "Y", gives False.
                _gdpr.email = GetMaexString("form", "emailenjn", 0, "N") = "J"
                _gdpr.phone = GetMaexString("form", "bellenjn", 0, "N") = "J"
                _gdpr.sms = GetMaexString("form", "smsjn", 0, "N") = "J"
                ' gdpr2 is sent as True whatever the stored data holds.
                _gdpr.gdpr2 = True
                form.gdprForm = _gdpr
            Else
                ' Reached when the database is open but no klanten row is linked to this policy as
                ' contractant 1.
                Throw New Exception("Geen form-data gevonden.")
            End If
        End If
        Return form
    End Function

    ''' <summary>
    ''' Reads name, birth date, address, phone and IBAN together with the product's age limits, and
    ''' rejects the request when the age falls outside those limits. The table name carries
    ''' contractantNr, which gives personalform1 for the call from CreateCreditRequest.
    ''' </summary>
    Private Function CreatePersonalform(ByVal polisId As Long, ByVal contractantNr As Integer) As CR.Personalform
        Dim personalform As New CR.Personalform
        ' A separate table name per contractant keeps this row apart from personalform2, which
        ' CreatePartnerPersonalform fills.
        Dim key As String = "personalform" & contractantNr.ToString
        If OpenMaexDb() Then
            Dim sql As String = "select klanten.mv, klanten.vv, klanten.naam, klanten.vl, klanten.voornamen, klanten.tel_mobiel, adressen.telefoonnr, klanten.nationaliteit, " &
                                " klanten.gebdatum, adressen.straat, adressen.huisnr, adressen.huisnr_tv, adressen.postkode, adressen.plaats, klanten.iban, " &
                                " produkten.min_leeftijd, produkten.max_leeftijd " &
                                " from klanten " &
                                " inner join adressen on adressen.adres_id = klanten.adres_id " &
                                " inner join ref_kla_pol on ref_kla_pol.klant_id = klanten.klant_id and ref_kla_pol.kontraktantnr = 1 and ref_kla_pol.polis_id = " & polisId.ToString &
                                " inner join polissen on polissen.polis_id = ref_kla_pol.polis_id " &
                                " inner join produkten on produkten.produkt_id = polissen.produkt_id "
            Dim sqlAdapter As New OdbcDataAdapter(sql, connection)
            sqlAdapter.Fill(ds, key)
            Dim rows As Long = ds.Tables(key).Rows.Count
            If rows > 0 Then
                personalform.gender = GetMaexString(key, "mv", 0)
                ' nationaliteit is passed raw, DBNull included. Code2Code returns Nothing for
                ' DBNull and when landen has no matching row.
                personalform.nationality = Code2Code(Of String)("nationality", ds.Tables(key).Rows(0)("nationaliteit"))
                personalform.firstName = GetMaexValue(Of String)(key, "voornamen", 0)
                ' When voornamen is NULL or blank, the initials are used as the first name as
                ' well.
                If personalform.firstName Is Nothing Then personalform.firstName = GetMaexValue(Of String)(key, "vl", 0)
                personalform.initials = GetMaexValue(Of String)(key, "vl", 0)
                personalform.lastName = GetMaexValue(Of String)(key, "naam", 0)
                ' A NULL gebdatum arrives as Date's default value. GetAge then gives a very large
                ' age, which fails any realistic max_leeftijd.
                Dim gebdatum As Date = GetMaexValue(Of Date)(key, "gebdatum", 0)
                Dim leeftijd As Integer = GetAge(gebdatum, Today)
                ' Both limits are inclusive, so an age equal to min_leeftijd or max_leeftijd
                ' passes. A NULL limit reads as 0, so a NULL max_leeftijd rejects every age above
                ' 0.
                If leeftijd < GetMaexValue(Of Integer)(key, "min_leeftijd", 0) Or
                   leeftijd > GetMaexValue(Of Integer)(key, "max_leeftijd", 0) Then
                    Throw New Exception("Leeftijd 1e contractant is niet toegestaan voor dit product.")
                End If
                personalform.dateOfBirth = GetMaexDate(key, "gebdatum", 0)
                personalform.phoneNumber = GetMaexValue(Of String)(key, "telefoonnr", 0)
                ' Falls back to the mobile number when the address has no phone number or only a
                ' blank one.
                If personalform.phoneNumber Is Nothing Then personalform.phoneNumber = GetMaexValue(Of String)(key, "tel_mobiel", 0)
                personalform.street = GetMaexValue(Of String)(key, "straat", 0)
                ' A NULL house number becomes 0, because GetMaexValue returns the type's default
                ' value.
                personalform.houseNumber = GetMaexValue(Of Integer)(key, "huisnr", 0)
                personalform.houseNumberSuffix = GetMaexValue(Of String)(key, "huisnr_tv", 0)
                personalform.postalCode = GetMaexString(key, "postkode", 0)
                ' A six-character postal code is split after its fourth character into a
                ' four-character start and a two-character end. Any other length, including a code
                ' with a space in it, leaves both parts unset.
                If personalform.postalCode IsNot Nothing AndAlso personalform.postalCode.Length = 6 Then
                    personalform.postalCodeStart = GetMaexString(key, "postkode", 0).Substring(0, 4)
                    personalform.postalCodeEnd = GetMaexString(key, "postkode", 0).Substring(4, 2)
                End If
                personalform.city = GetMaexString(key, "plaats", 0)
                personalform.lastNameInfix = GetMaexString(key, "vv", 0)
                personalform.iban = GetMaexString(key, "iban", 0)
            Else
                Throw New Exception("Geen personal-data gevonden.")
            End If
        End If
        Return personalform
    End Function

    ''' <summary>
    ''' Maps burgstaat to the marital fields and derives the household size. Only burgstaat 1 to 5
    ''' set maritalStatus; any other value leaves maritalStatus and the partnership fields unset and
    ''' partner at its default of False.
    ''' </summary>
    Private Function CreateLivingform(ByVal polisId As Long, ByVal contractantNr As Integer) As CR.Livingform
        Dim livingform As New CR.Livingform
        Dim key As String = "livingform" & contractantNr.ToString
        If OpenMaexDb() Then
            Dim sql As String =
                    "select klanten.burgstaat, klanten.huwelijksevw, klanten.gescheiden, klanten.nationaliteit, klanten.kinderen, klanten.huwelijksevw, klanten.huidigeadres, klanten.woonsituatie " &
                    "from klanten " &
                    "inner join adressen on adressen.adres_id = klanten.adres_id " &
                    "inner join ref_kla_pol on ref_kla_pol.klant_id = klanten.klant_id and ref_kla_pol.kontraktantnr = 1 and ref_kla_pol.polis_id = " & polisId.ToString
            Dim sqlAdapter As New OdbcDataAdapter(sql, connection)
            sqlAdapter.Fill(ds, key)
            Dim rows As Long = ds.Tables(key).Rows.Count
            If rows > 0 Then
                Dim status As Integer = GetMaexValue(Of Integer)(key, "burgstaat", 0)
                Select Case status
                    Case 1
                        ' For burgstaat 1, the gescheiden flag replaces the mapped status with a
                        ' fixed text.
                        If GetMaexValue(Of Integer)(key, "gescheiden", 0) = 1 Then
                            livingform.maritalStatus = "gescheiden"
                        Else
                            livingform.maritalStatus = Code2Code(Of String)("maritalStatus", ds.Tables(key).Rows(0)("burgstaat"))
                        End If
                        livingform.partner = False
                    Case 2
                        livingform.maritalStatus = Code2Code(Of String)("maritalStatus", ds.Tables(key).Rows(0)("burgstaat"))
                        ' huwelijksevw is read as an Integer first, so a NULL becomes 0 and is
                        ' looked up in code2code as code "0".
                        livingform.maritalAgreement = Code2Code(Of String)("maritalAgreement", GetMaexValue(Of Integer)(key, "huwelijksevw", 0))
                        livingform.partner = True
                    Case 3
                        livingform.maritalStatus = Code2Code(Of String)("maritalStatus", ds.Tables(key).Rows(0)("burgstaat"))
                        livingform.registeredPartnership = "geen geregistreerd partnerschap"
                        livingform.partner = True
                    Case 4
                        livingform.maritalStatus = Code2Code(Of String)("maritalStatus", ds.Tables(key).Rows(0)("burgstaat"))
                        livingform.partner = False
                    Case 5
                        livingform.maritalStatus = "samenwonend"
                        livingform.registeredPartnership = "geregistreerd partnerschap"
                        livingform.partner = True
                End Select
                ' woonsituatie and the marital codes go through the generic code2code table,
                ' because Code2Code has no case of its own for these field names.
                livingform.livingSituation = Code2Code(Of String)("livingSituation", ds.Tables(key).Rows(0)("woonsituatie"))
                livingform.livingSituationSince = GetMaexDate(key, "huidigeadres", 0)
                ' Statuses 1 and 4 count one adult and every other status counts two, plus the
                ' children. For example, burgstaat 2 with kinderen 3 gives 5, and burgstaat 4 with
                ' kinderen NULL gives 1.
                If status = 1 Or status = 4 Then
                    livingform.familySize = 1 + GetMaexValue(Of Integer)(key, "kinderen", 0)
                Else
                    livingform.familySize = 2 + GetMaexValue(Of Integer)(key, "kinderen", 0)
                End If
                livingform.expectedFamilySize = "equal"
            Else
                Throw New Exception("Geen livingform-data gevonden.")
            End If
        End If
        Return livingform
    End Function

    ''' <summary>
    ''' Builds the working situation from the first returned income row of type 1, joined to the
    ''' client's bedrijven row when one exists. The table is named workingSituation plus the
    ''' contractant number.
    ''' </summary>
    Private Function CreateWorkform(ByVal polisId As Long, ByVal contractantNr As Integer) As CR.Workform
        Dim workform As New CR.Workform
        Dim key As String = "workingSituation" & contractantNr.ToString

        If OpenMaexDb() Then
            Dim sql As String =
                    "select inkomsten_lasten.omschrijving, inkomsten_lasten.instantie, inkomsten_lasten.plaats, inkomsten_lasten.aard, inkomsten_lasten.type, inkomsten_lasten.begindatum, inkomsten_lasten.einddatum, inkomsten_lasten.telefoonnr, bedrijven.naam as bedrijf, bedrijven.kvknr, bedrijven.datumoprichting, inkomsten_lasten.beroep_id " &
                    "from inkomsten_lasten " &
                    "inner join ref_kla_pol on ref_kla_pol.klant_id = inkomsten_lasten.klant_id and ref_kla_pol.kontraktantnr = 1 and ref_kla_pol.polis_id = " & polisId.ToString &
                    " left outer join bedrijven on bedrijven.klant_id = ref_kla_pol.klant_id  " &
                    "where inkomsten_lasten.type = 1"
            Dim sqlAdapter As New OdbcDataAdapter(sql, connection)
            sqlAdapter.Fill(ds, key)
            Dim rows As Long = ds.Tables(key).Rows.Count
            If rows > 0 Then
                ' GetInkomstenBron classifies the same row; below, only a result of 2 is used, to
                ' fill socialType.
                Dim inkomstbron As Integer = GetInkomstenBron(key, 0)
                Dim aard As Integer = GetMaexValue(Of Integer)(key, "aard", 0)
                Dim beroepId As Long = GetMaexValue(Of Long)(key, "beroep_id", 0)


                ' aard is already an Integer here, so a NULL aard is looked up as code "0".
                workform.workingSituation = Code2Code(Of String)("workingSituation", aard)
                workform.workingSituationSince = GetMaexDate(key, "begindatum", 0)
                workform.profession = GetMaexString(key, "omschrijving", 0)
                workform.employer = GetMaexString(key, "instantie", 0)
                workform.employerPhoneNumber = GetMaexString(key, "telefoonnr", 0)
                workform.location = GetMaexString(key, "plaats", 0)
                ' aard 9, 10 and 11 map to tempPhase "A", "B" and "C", because Chr(aard + 56)
                ' gives Chr(65) to Chr(67).
                If aard >= 9 And aard <= 11 Then
                    workform.tempPhase = Chr(aard + 56)
                End If
                ' Any aard up to 2 counts as an indefinite contract, including the 0 that a NULL
                ' aard gives.
                workform.indefiniteContract = (aard <= 2)
                workform.employedUntil = GetMaexDate(key, "einddatum", 0)
                ' The nested cases give exact names for beroep_id 171 to 173 and for 212, 213 and
                ' 215. 214 and every other id fall into "overig"; for example, beroep_id 204 is
                ' classified as 2 by GetInkomstenBron and gets "overig".
                If inkomstbron = 2 Then
                    Select Case beroepId
                        Case 171 To 173
                            Select Case beroepId
                                Case 171
                                    workform.socialType = "bijstand"
                                Case 172
                                    workform.socialType = "ww"
                                Case 173
                                    workform.socialType = "wao"
                            End Select
                        Case 212 To 215
                            Select Case beroepId
                                Case 213
                                    workform.socialType = "wia"
                                Case 212
                                    workform.socialType = "wajong"
                                Case 215
                                    workform.socialType = "zw"
                                Case Else
                                    workform.socialType = "overig"
                            End Select
                        Case Else
                            workform.socialType = "overig"
                    End Select
                End If

                ' bedrijf and kvknr come from the left outer join, so they stay Nothing for
                ' clients without a bedrijven row.
                workform.companyName = GetMaexString(key, "bedrijf", 0)
                workform.kvkNumber = GetMaexString(key, "kvknr", 0)
            Else
                Throw New Exception("Geen workform-data gevonden.")
            End If
        End If
        Return workform
    End Function

    ''' <summary>
    ''' Combines income, alimony, childcare, student debt, other obligations, IBAN, housing costs
    ''' and rent benefit into the financial section. Sums of two columns treat a NULL as 0, because
    ''' GetMaexValue returns the default for NULL.
    ''' </summary>
    Private Function CreateFinancialform(ByVal polisId As Long, ByVal contractantNr As Integer) As CR.Financialform
        Dim financialform As New CR.Financialform
        Dim key As String = "financialform" & contractantNr.ToString

        If OpenMaexDb() Then
            Dim sql As String =
                "select inkomsten_lasten.bedrag_netto, inkomsten_lasten.bedrag_bruto, klanten.woonsituatie, klanten.woonlasten, klanten.hypotheeksaldo, klanten.alimentatie, klanten.huurtoeslag, " &
                "klanten.BrutoKinderalimentatieUitg, klanten.KinderopvangUitgave, klanten.KinderopvangToeslag, inkomsten_lasten.BrutoMaandPensPrem, inkomsten_lasten.Vaste13eMaandPerJaar, " &
                " klanten.PartneralimentatieInk, klanten.KinderalimentatieInk, " &
                "inkomsten_lasten.PensioenOpbouwViaWerkgever, klanten.PartnerAlimentatieDatum, klanten.KinderAlimentatieDatum, klanten.iban " &
                "from klanten " &
                "inner join inkomsten_lasten on inkomsten_lasten.klant_id = klanten.klant_id and inkomsten_lasten.type = 1 " &
                "inner join ref_kla_pol on ref_kla_pol.klant_id = inkomsten_lasten.klant_id and ref_kla_pol.kontraktantnr = 1 and ref_kla_pol.polis_id = " & polisId.ToString
            Dim sqlAdapter As New OdbcDataAdapter(sql, connection)
            sqlAdapter.Fill(ds, key)
            Dim rows As Long = ds.Tables(key).Rows.Count
            If rows > 0 Then
                'Brutoverdiensten 
                financialform.grossIncome = GetMaexValue(Of Decimal)(key, "bedrag_bruto", 0)
                'Nettoverdiensten 
                financialform.netIncome = GetMaexValue(Of Decimal)(key, "bedrag_netto", 0)
                'Pensioenregeling 
                financialform.pensionScheme = GetMaexString(key, "PensioenOpbouwViaWerkgever", 0, "N") = "J"

                'Wordt er alimentatie ontvangen 
                financialform.receivesAlimony = GetMaexValue(Of Decimal)(key, "PartneralimentatieInk", 0) + GetMaexValue(Of Decimal)(key, "KinderalimentatieInk", 0) > 0
                ' Partner and child alimony received are added together, and the amount is set
                ' only when that sum is above zero; for example, 300 plus NULL gives 300.
                If financialform.receivesAlimony = True Then
                    'Wat is het bedrag 
                    financialform.receivesAlimonyAmount = GetMaexValue(Of Decimal)(key, "PartneralimentatieInk", 0) + GetMaexValue(Of Decimal)(key, "KinderalimentatieInk", 0)
                    'Tot 
                    financialform.receivesAlimonyUntil = GetMaexDate(key, "PartnerAlimentatieDatum", 0)
                    ' The partner alimony end date wins, and the child alimony date is used only
                    ' when the partner date is NULL.
                    If financialform.receivesAlimonyUntil Is Nothing Then
                        financialform.receivesAlimonyUntil = GetMaexDate(key, "KinderAlimentatieDatum", 0)
                    End If
                End If
                'Wordt er alimentatie betaald 
                financialform.paysAlimony = GetMaexValue(Of Decimal)(key, "alimentatie", 0) + GetMaexValue(Of Decimal)(key, "BrutoKinderalimentatieUitg", 0) > 0
                ' The amount paid is partner alimony plus gross child alimony paid, and no end
                ' date is sent.
                If financialform.paysAlimony = True Then
                    'Wat is het bedrag 
                    financialform.paysAlimonyAmount = GetMaexValue(Of Decimal)(key, "alimentatie", 0) + GetMaexValue(Of Decimal)(key, "BrutoKinderalimentatieUitg", 0)
                    'Tot 
                    financialform.paysAlimonyUntil = Nothing
                End If

                'Kosten kinderopvang 
                financialform.childDayCare = GetMaexValue(Of Decimal)(key, "KinderopvangUitgave", 0) + GetMaexValue(Of Decimal)(key, "KinderopvangToeslag", 0) > 0
                ' The flag is set when either the childcare cost or the childcare benefit is above
                ' zero. The two amounts are then sent separately, not netted.
                If financialform.childDayCare Then
                    financialform.childDayCareAmount = GetMaexValue(Of Decimal)(key, "KinderopvangUitgave", 0)
                    financialform.childDayCareBenefits = GetMaexValue(Of Decimal)(key, "KinderopvangToeslag", 0)
                End If
                'Liquiditeiten
                Dim lening As lopendeLeningData = GetDuoLeningData(polisId, contractantNr)
                'Lopende lening 
                financialform.studentDebtOriginal = lening.bedrag
                ' GetDuoLeningData sums the contractant's running loans of kontrakttype 27 with
                ' status 1 or 2. When there are none, both values stay 0.
                financialform.studentDebtMonthly = lening.termijnbedrag

                ' The same variable is reused. GetOtherIncomeData fills only termijnbedrag and
                ' omschrijving, so the earlier bedrag is overwritten with 0.
                lening = GetOtherIncomeData(polisId, contractantNr)
                'Andere verplichtingen 
                financialform.otherFinancialObligationsMonthly = lening.termijnbedrag
                financialform.otherFinancialObligationsDescription = lening.omschrijving
                financialform.iban = GetMaexString(key, "iban", 0)
                ' The main applicant must have an IBAN; a NULL or blank value stops the whole
                ' request with this message.
                If financialform.iban Is Nothing Then
                    Throw New Exception("U dient een Ibannummer in te voeren.")
                End If

                'Woonlasten 
                Select Case GetMaexValue(Of Integer)(key, "woonsituatie", 0)
                    ' woonlasten goes to exactly one of three fields, chosen by woonsituatie: 1
                    ' for mortgage, 2 for rent, and any other value, including NULL read as 0, for
                    ' living-with costs.
                    Case 1
                        financialform.grossMortgagePayments = GetMaexValue(Of Decimal)(key, "woonlasten", 0)
                    Case 2
                        financialform.rentCosts = GetMaexValue(Of Decimal)(key, "woonlasten", 0)
                    Case Else
                        financialform.livingWithCosts = GetMaexValue(Of Decimal)(key, "woonlasten", 0)
                End Select
                'Huurtoeslag 
                financialform.rentBenefits = GetRentBenefits(polisId, contractantNr)
            Else
                ' Also thrown when the client has no inkomsten_lasten row of type 1, because that
                ' table is inner joined.
                Throw New Exception("Geen financialform-data gevonden.")
            End If

        End If
        Return financialform
    End Function

    ''' <summary>
    ''' Partner counterpart of CreatePersonalform, with the same columns apart from iban. The join
    ''' filters ref_kla_pol on the passed contractantNr, which is 2 in the call from
    ''' CreateCreditRequest.
    ''' </summary>
    Private Function CreatePartnerPersonalform(ByVal polisId As Long, ByVal contractantNr As Integer) As CR.Partnerpersonalform
        Dim partnerpersonalform As New CR.Partnerpersonalform
        ' With contractantNr 2 the table is personalform2, so it does not mix with the main
        ' applicant's personalform1.
        Dim key As String = "personalform" & contractantNr.ToString
        If OpenMaexDb() Then
            Dim sql As String =
                "select klanten.mv, klanten.vv, klanten.naam, klanten.vl, klanten.voornamen, klanten.tel_mobiel, adressen.telefoonnr, klanten.nationaliteit, " &
                " klanten.gebdatum, adressen.straat, adressen.huisnr, adressen.huisnr_tv, adressen.postkode, adressen.plaats, " &
                " produkten.min_leeftijd, produkten.max_leeftijd " &
                " from klanten " &
                " inner join adressen on adressen.adres_id = klanten.adres_id " &
                " inner join ref_kla_pol on ref_kla_pol.klant_id = klanten.klant_id and ref_kla_pol.kontraktantnr = " & contractantNr.ToString & " and ref_kla_pol.polis_id = " & polisId.ToString &
                " inner join polissen on polissen.polis_id = ref_kla_pol.polis_id " &
                " inner join produkten on produkten.produkt_id = polissen.produkt_id "
            Dim sqlAdapter As New OdbcDataAdapter(sql, connection)
            sqlAdapter.Fill(ds, key)
            Dim rows As Long = ds.Tables(key).Rows.Count
            If rows > 0 Then
                partnerpersonalform.gender = GetMaexString(key, "mv", 0)
                partnerpersonalform.nationality = Code2Code(Of String)("nationality", ds.Tables(key).Rows(0)("nationaliteit"))
                partnerpersonalform.firstName = GetMaexValue(Of String)(key, "voornamen", 0)
                If partnerpersonalform.firstName Is Nothing Then partnerpersonalform.firstName = GetMaexValue(Of String)(key, "vl", 0)
                partnerpersonalform.initials = GetMaexValue(Of String)(key, "vl", 0)
                partnerpersonalform.lastName = GetMaexValue(Of String)(key, "naam", 0)
                Dim gebdatum As Date = GetMaexValue(Of Date)(key, "gebdatum", 0)
                Dim leeftijd As Integer = GetAge(gebdatum, Today)
                ' Same rule as for the main applicant: inclusive limits from the policy's product,
                ' with a NULL limit read as 0, and only the message names the second contractant.
                If leeftijd < GetMaexValue(Of Integer)(key, "min_leeftijd", 0) Or
                   leeftijd > GetMaexValue(Of Integer)(key, "max_leeftijd", 0) Then
                    Throw New Exception("Leeftijd 2e contractant is niet toegestaan voor dit product.")
                End If
                partnerpersonalform.dateOfBirth = GetMaexDate(key, "gebdatum", 0)
                partnerpersonalform.phoneNumber = GetMaexValue(Of String)(key, "telefoonnr", 0)
                If partnerpersonalform.phoneNumber Is Nothing Then partnerpersonalform.phoneNumber = GetMaexValue(Of String)(key, "tel_mobiel", 0)
                partnerpersonalform.street = GetMaexValue(Of String)(key, "straat", 0)
                partnerpersonalform.houseNumber = GetMaexValue(Of Integer)(key, "huisnr", 0)
                partnerpersonalform.houseNumberSuffix = GetMaexValue(Of String)(key, "huisnr_tv", 0)
                partnerpersonalform.postalCode = GetMaexString(key, "postkode", 0)
                ' Same split as for the main applicant: only a six-character code is cut into 4 +
                ' 2 characters.
                If partnerpersonalform.postalCode IsNot Nothing AndAlso partnerpersonalform.postalCode.Length = 6 Then
                    partnerpersonalform.postalCodeStart = GetMaexString(key, "postkode", 0).Substring(0, 4)
                    partnerpersonalform.postalCodeEnd = GetMaexString(key, "postkode", 0).Substring(4, 2)
                End If
                partnerpersonalform.city = GetMaexString(key, "plaats", 0)
                partnerpersonalform.lastNameInfix = GetMaexString(key, "vv", 0)
            Else
                Throw New Exception("Geen Partnerpersonal-data gevonden.")
            End If
        End If
        Return partnerpersonalform
    End Function

    ''' <summary>
    ''' Partner counterpart of CreateWorkform. The SQL fixes kontraktantnr 2, and contractantNr only
    ''' names the table, workingSituation2.
    ''' </summary>
    Private Function CreatePartnerWorkform(ByVal polisId As Long, ByVal contractantNr As Integer) As CR.Partnerworkform
        Dim partnerworkform As New CR.Partnerworkform
        Dim key As String = "workingSituation" & contractantNr.ToString
        If OpenMaexDb() Then
            Dim sql As String =
                    "select inkomsten_lasten.omschrijving, inkomsten_lasten.instantie, inkomsten_lasten.plaats, inkomsten_lasten.aard, inkomsten_lasten.type, inkomsten_lasten.begindatum, inkomsten_lasten.einddatum, inkomsten_lasten.telefoonnr, bedrijven.naam as bedrijf, bedrijven.kvknr, bedrijven.datumoprichting, inkomsten_lasten.beroep_id " &
                    "from inkomsten_lasten " &
                    "inner join ref_kla_pol on ref_kla_pol.klant_id = inkomsten_lasten.klant_id and ref_kla_pol.kontraktantnr = 2 and ref_kla_pol.polis_id = " & polisId.ToString &
                    " left outer join bedrijven on bedrijven.klant_id = ref_kla_pol.klant_id  " &
                    "where inkomsten_lasten.type = 1"

            Dim sqlAdapter As New OdbcDataAdapter(sql, connection)
            sqlAdapter.Fill(ds, key)
            Dim rows As Long = ds.Tables(key).Rows.Count
            If rows > 0 Then
                ' Classification, tempPhase, the contract flag and socialType follow the same
                ' rules as in CreateWorkform.
                Dim inkomstbron As Integer = GetInkomstenBron(key, 0)
                Dim aard As Integer = GetMaexValue(Of Integer)(key, "aard", 0)
                Dim beroepId As Long = GetMaexValue(Of Long)(key, "beroep_id", 0)


                partnerworkform.workingSituation = Code2Code(Of String)("workingSituation", aard)
                partnerworkform.workingSituationSince = GetMaexDate(key, "begindatum", 0)
                partnerworkform.profession = GetMaexString(key, "omschrijving", 0)
                partnerworkform.employer = GetMaexString(key, "instantie", 0)
                partnerworkform.employerPhoneNumber = GetMaexString(key, "telefoonnr", 0)
                partnerworkform.location = GetMaexString(key, "plaats", 0)
                If aard >= 9 And aard <= 11 Then
                    partnerworkform.tempPhase = Chr(aard + 56)
                End If
                partnerworkform.indefiniteContract = (aard <= 2)
                partnerworkform.employedUntil = GetMaexDate(key, "einddatum", 0)
                If inkomstbron = 2 Then
                    Select Case beroepId
                        Case 171 To 173
                            Select Case beroepId
                                Case 171
                                    partnerworkform.socialType = "bijstand"
                                Case 172
                                    partnerworkform.socialType = "ww"
                                Case 173
                                    partnerworkform.socialType = "wao"
                            End Select
                        Case 212 To 215
                            Select Case beroepId
                                Case 213
                                    partnerworkform.socialType = "wia"
                                Case 212
                                    partnerworkform.socialType = "wajong"
                                Case 215
                                    partnerworkform.socialType = "zw"
                                Case Else
                                    partnerworkform.socialType = "overig"
                            End Select
                        Case Else
                            partnerworkform.socialType = "overig"
                    End Select
                End If

                partnerworkform.companyName = GetMaexString(key, "bedrijf", 0)
                partnerworkform.kvkNumber = GetMaexString(key, "kvknr", 0)
            Else
                Throw New Exception("Geen Partnerworkform-data gevonden.")
            End If
        End If

        Return partnerworkform
    End Function

    ''' <summary>
    ''' Partner counterpart of CreateFinancialform, reading contractant 2's rows. It fills income,
    ''' pension scheme, alimony, childcare, student debt and other obligations.
    ''' </summary>
    Private Function CreatePartnerFinancialform(ByVal polisId As Long, ByVal contractantNr As Integer) As CR.Partnerfinancialform
        Dim partnerfinancialform As New CR.Partnerfinancialform
        Dim key As String = "financialform" & contractantNr.ToString

        If OpenMaexDb() Then
            Dim sql As String =
                "select inkomsten_lasten.bedrag_netto, inkomsten_lasten.bedrag_bruto, klanten.woonsituatie, klanten.woonlasten, klanten.hypotheeksaldo, klanten.alimentatie, klanten.huurtoeslag, " &
                "klanten.BrutoKinderalimentatieUitg, klanten.KinderopvangUitgave, klanten.KinderopvangToeslag, inkomsten_lasten.BrutoMaandPensPrem, inkomsten_lasten.Vaste13eMaandPerJaar, " &
                " klanten.PartneralimentatieInk, klanten.KinderalimentatieInk, " &
                "inkomsten_lasten.PensioenOpbouwViaWerkgever, klanten.PartnerAlimentatieDatum, klanten.KinderAlimentatieDatum, klanten.iban from klanten " &
                "inner join inkomsten_lasten on inkomsten_lasten.klant_id = klanten.klant_id and inkomsten_lasten.type = 1 " &
                "inner join ref_kla_pol on ref_kla_pol.klant_id = inkomsten_lasten.klant_id and ref_kla_pol.kontraktantnr = 2 and ref_kla_pol.polis_id = " & polisId.ToString
            Dim sqlAdapter As New OdbcDataAdapter(sql, connection)
            sqlAdapter.Fill(ds, key)
            Dim rows As Long = ds.Tables(key).Rows.Count
            ' Amounts follow the same NULL-as-0 rules as for the main applicant, read from the
            ' first returned row in financialform2.
            If rows > 0 Then
                'Brutoverdiensten 
                partnerfinancialform.grossIncome = GetMaexValue(Of Decimal)(key, "bedrag_bruto", 0)
                'Nettoverdiensten 
                partnerfinancialform.netIncome = GetMaexValue(Of Decimal)(key, "bedrag_netto", 0)
                'Pensioenregeling 
                partnerfinancialform.pensionScheme = GetMaexString(key, "PensioenOpbouwViaWerkgever", 0, "N") = "J"
                'Wordt er alimentatie ontvangen 
                partnerfinancialform.receivesAlimony = GetMaexValue(Of Decimal)(key, "PartneralimentatieInk", 0) + GetMaexValue(Of Decimal)(key, "KinderalimentatieInk", 0) > 0
                If partnerfinancialform.receivesAlimony = True Then
                    'Wat is het bedrag 
                    partnerfinancialform.receivesAlimonyAmount = GetMaexValue(Of Decimal)(key, "PartneralimentatieInk", 0) + GetMaexValue(Of Decimal)(key, "KinderalimentatieInk", 0)
                    'Tot 
                    partnerfinancialform.receivesAlimonyUntil = GetMaexDate(key, "PartnerAlimentatieDatum", 0)
                    If partnerfinancialform.receivesAlimonyUntil Is Nothing Then
                        partnerfinancialform.receivesAlimonyUntil = GetMaexDate(key, "KinderAlimentatieDatum", 0)
                    End If
                End If
                'Wordt er alimentatie betaald 
                partnerfinancialform.paysAlimony = GetMaexValue(Of Decimal)(key, "alimentatie", 0) + GetMaexValue(Of Decimal)(key, "BrutoKinderalimentatieUitg", 0) > 0
                If partnerfinancialform.paysAlimony = True Then
                    'Wat is het bedrag 
                    partnerfinancialform.paysAlimonyAmount = GetMaexValue(Of Decimal)(key, "alimentatie", 0) + GetMaexValue(Of Decimal)(key, "BrutoKinderalimentatieUitg", 0)
                    'Tot 
                    partnerfinancialform.paysAlimonyUntil = Nothing
                End If
                'Kosten kinderopvang 
                partnerfinancialform.childDayCare = GetMaexValue(Of Decimal)(key, "KinderopvangUitgave", 0) + GetMaexValue(Of Decimal)(key, "KinderopvangToeslag", 0) > 0
                If partnerfinancialform.childDayCare Then
                    partnerfinancialform.childDayCareAmount = GetMaexValue(Of Decimal)(key, "KinderopvangUitgave", 0)
                    partnerfinancialform.childDayCareBenefits = GetMaexValue(Of Decimal)(key, "KinderopvangToeslag", 0)
                End If
                'Liquiditeiten
                Dim lening As lopendeLeningData = GetDuoLeningData(polisId, contractantNr)
                'Lopende lening 
                partnerfinancialform.studentDebtOriginal = lening.bedrag
                partnerfinancialform.studentDebtMonthly = lening.termijnbedrag
                ' Other obligations are gathered for contractant 2 through the contractantNr
                ' passed in.
                lening = GetOtherIncomeData(polisId, contractantNr)
                'Andere verplichtingen 
                partnerfinancialform.otherFinancialObligationsMonthly = lening.termijnbedrag
                partnerfinancialform.otherFinancialObligationsDescription = lening.omschrijving
            Else
                ' Thrown when contractant 2 has no income row of type 1, which the inner join
                ' requires.
                Throw New Exception("Geen Partnerfinancialform-data gevonden.")
            End If
        End If

        Return partnerfinancialform
    End Function

    ''' <summary>
    ''' Describes the loans to take over for contractant 1 from GetLopendeLeningData's sums and
    ''' lists. contractNumber and financingCompany carry comma lists that end in the separator; for
    ''' example, two loans named X and Y give "X, Y, ".
    ''' </summary>
    Private Function CreateFinancetakeoverform(ByVal polisId As Long) As CR.Financetakeoverform
        Dim takeoverform As New CR.Financetakeoverform
        If OpenMaexDb() Then
            Dim lening As lopendeLeningData = GetLopendeLeningData(polisId, 1)
            ' Only a positive total bedrag fills the section, so loans whose bedrag is NULL or
            ' adds up to 0 are left out.
            If lening.bedrag > 0 Then
                takeoverform.contractNumber = lening.contractNr
                takeoverform.financingCompany = lening.omschrijving
                ' The vehicle of the loan is not looked up, so a fixed text is sent as its plate.
                takeoverform.licensePlate = "onbekend"
            End If
        End If
        ' Returns Nothing rather than an empty object when no loan was found or the database could
        ' not be opened.
        If takeoverform.financingCompany Is Nothing And takeoverform.contractNumber Is Nothing Then
            takeoverform = Nothing
        End If
        Return takeoverform
    End Function

    ''' <summary>
    ''' Reads loan amount, term, remaining balance, instalment and rate for the policy, and computes
    ''' the total payable. The inner joins need a doelen row, a kredietaanvragen row and a labels
    ''' row for its label; a missing one gives the exception below.
    ''' </summary>
    Private Function CreateProduct(ByVal polisId As Long) As CR.Product
        Dim product As New CR.Product
        Dim key As String = "product"
        If OpenMaexDb() Then
            Dim sql As String =
                    "select kredietaanvragen.leenbedrag, kredietaanvragen.looptijd, kredietaanvragen.restsaldo, doelen.inruilbedrag, doelen.aanschafprijsex, kredietaanvragen.termijnbedrag, kredietaanvragen.jaarrente, " &
                    " doelen.waarde + doelen.opties + doelen.accessoires + doelen.kostenrijklaar - doelen.korting as waarde, labels.printlabel " &
                    " from doelen " &
                    " inner join ref_kla_pol on ref_kla_pol.polis_id = doelen.polis_id and ref_kla_pol.kontraktantnr  = 1 and ref_kla_pol.polis_id = " & polisId.ToString &
                    " inner join kredietaanvragen on kredietaanvragen.polis_id = ref_kla_pol.polis_id " &
                    " inner join labels on labels.label_id = kredietaanvragen.label " &
                    " where doelen.polis_id = " & polisId.ToString
            Dim sqlAdapter As New OdbcDataAdapter(sql, connection)
            sqlAdapter.Fill(ds, key)
            Dim rows As Long = ds.Tables(key).Rows.Count
            If rows > 0 Then
                ' Both sub-sections run their own queries and can throw before any of the amounts
                ' below is set.
                product.productParameters = CreateProductParameters(polisId)
                product.productDetails = CreateProductDetails(polisId)
                product.financedAmount = GetMaexValue(Of Decimal)(key, "leenbedrag", 0)
                product.monthlyAmount = GetMaexValue(Of Decimal)(key, "termijnbedrag", 0)
                product.annualPercentage = GetMaexValue(Of Decimal)(key, "jaarrente", 0)
                ' The total is the instalment times the term plus the remaining balance, so 250 ×
                ' 60 + 3000 gives 18000. NULL parts count as 0.
                product.totalAmount = GetMaexValue(Of Decimal)(key, "termijnbedrag", 0) * GetMaexValue(Of Integer)(key, "looptijd", 0) + GetMaexValue(Of Decimal)(key, "restsaldo", 0)
                product.dealerContribution = "0"
                product.commissionInterestCostType = GetMaexString(key, "printlabel", 0)
                ' Format copies T, Z and the zeros literally, so the result is local time with a
                ' fixed .000000 fraction and a Z suffix.
                product.calculationDate = Format(Now, "yyyy-MM-ddTHH:mm:ss.000000Z")
                product.vehicle = CreateVehicle(polisId)
            Else
                Throw New Exception("Geen product-data gevonden.")
            End If
        End If
        Return product
    End Function

    ''' <summary>
    ''' Sets the quotation template, investment, deposit, term, remaining payment, trade-in and
    ''' take-over amounts from the policy's doelen, kredietaanvragen, label and product rows.
    ''' </summary>
    Private Function CreateProductParameters(ByVal polisId As Long) As CR.Productparameters
        Dim productparameters As New CR.Productparameters
        Dim key As String = "productparameters"
        If OpenMaexDb() Then
            Dim sql As String =
                            "select produkten.concepttype, labels.fdnprod_id, labels.voorwaarden, kredietaanvragen.leenbedrag, kredietaanvragen.looptijd, kredietaanvragen.restsaldo, doelen.aanbetaling, doelen.inruilbedrag, doelen.aanschafprijsex, " &
                            " doelen.waarde + doelen.opties + doelen.accessoires + doelen.kostenrijklaar - doelen.korting as waarde " &
                            " from doelen " &
                            " inner join ref_kla_pol on ref_kla_pol.polis_id = doelen.polis_id and ref_kla_pol.kontraktantnr  = 1 and ref_kla_pol.polis_id = " & polisId.ToString &
                            " inner join kredietaanvragen on kredietaanvragen.polis_id = ref_kla_pol.polis_id " &
                            " inner join labels on labels.label_id = kredietaanvragen.label " &
                            " inner join polissen on polissen.polis_id = doelen.polis_id " &
                            " inner join produkten on produkten.produkt_id = polissen.produkt_id " &
                            " where doelen.polis_id = " & polisId.ToString
            Dim sqlAdapter As New OdbcDataAdapter(sql, connection)
            sqlAdapter.Fill(ds, key)
            Dim rows As Long = ds.Tables(key).Rows.Count
            If rows > 0 Then
                ' A blank or NULL fdnprod_id falls back to voorwaarden, the column in which
                ' UpdateProducten stores the service's product id.
                If GetMaexString(key, "fdnprod_id", 0, "") = "" Then
                    productparameters.quotationTemplateId = GetMaexString(key, "voorwaarden", 0)
                Else
                    productparameters.quotationTemplateId = GetMaexString(key, "fdnprod_id", 0)
                End If
                ' Concept type 12 sends aanschafprijsex. Every other type, including a NULL read
                ' as 0, sends the query's sum waarde + opties + accessoires + kostenrijklaar -
                ' korting. That sum is NULL, and so 0, as soon as any of its parts is NULL.
                If GetMaexValue(Of Integer)(key, "concepttype", 0) <> 12 Then
                    productparameters.investment = GetMaexValue(Of Decimal)(key, "waarde", 0)
                Else
                    productparameters.investment = GetMaexValue(Of Decimal)(key, "aanschafprijsex", 0)
                End If

                productparameters.deposit = GetMaexValue(Of Decimal)(key, "aanbetaling", 0)
                productparameters.duration = GetMaexValue(Of Integer)(key, "looptijd", 0)
                productparameters.remainingPayment = GetMaexValue(Of Decimal)(key, "restsaldo", 0)
                productparameters.tradeInAmount = GetMaexValue(Of Decimal)(key, "inruilbedrag", 0)
                ' takeOverAmount is the same total that CreateFinancetakeoverform tests, and both
                ' come from contractant 1's running loans.
                productparameters.takeOverAmount = GetLopendeLeningData(polisId, 1).bedrag
            Else
                Throw New Exception("Geen productparameters-data gevonden.")
            End If
        End If
        Return productparameters
    End Function

    ''' <summary>
    ''' Describes the product for the quotation. Most fields are fixed values; only the template id
    ''' and name, the product id and name, and the label's rate come from the database.
    ''' </summary>
    Private Function CreateProductDetails(ByVal polisId As Long) As CR.Productdetails
        Dim productdetails As New CR.Productdetails
        Dim key As String = "productdetails"
        If OpenMaexDb() Then
            Dim sql As String =
                    "select produkten.concepttype, produkten.omschrijving, produkten.ka_prodid, produkten.produktkode, labels.fdnprod_id, labels.voorwaarden, labels.label, produkten.min_lpt, produkten.max_lpt, labels.jaarrente " &
                    " from produkten " &
                    " inner join polissen on polissen.produkt_id = produkten.produkt_id " &
                    " inner join kredietaanvragen on kredietaanvragen.polis_id = polissen.polis_id " &
                    " inner join labels on labels.label_id = kredietaanvragen.label " &
                    " where kredietaanvragen.polis_id = " & polisId.ToString

            Dim sqlAdapter As New OdbcDataAdapter(sql, connection)
            sqlAdapter.Fill(ds, key)
            Dim rows As Long = ds.Tables(key).Rows.Count
            If rows > 0 Then
                ' Same template id rule as in CreateProductParameters, so both sections carry the
                ' same id.
                If GetMaexString(key, "fdnprod_id", 0, "") = "" Then
                    productdetails.quotationTemplateId = GetMaexString(key, "voorwaarden", 0)
                Else
                    productdetails.quotationTemplateId = GetMaexString(key, "fdnprod_id", 0)
                End If
                productdetails.quotationTemplateName = GetMaexString(key, "label", 0)
                productdetails.quotationTemplateGroup = "na"
                productdetails.portal = "vac"
                ' validFrom and validTo get the same timestamp, in the layout described in
                ' CreateProduct.
                productdetails.validFrom = Format(Now, "yyyy-MM-ddTHH:mm:ss.000000Z")
                productdetails.validTo = Format(Now, "yyyy-MM-ddTHH:mm:ss.000000Z")
                productdetails.productId = GetMaexString(key, "ka_prodid", 0)
                productdetails.productName = GetMaexString(key, "omschrijving", 0)
                productdetails.contributionDealerPercentage = "0"
                productdetails.contributionDealerAmount = "0"
                productdetails.contributionDealerMaxInvestmentAmount = "0"
                productdetails.remainingPaymentAllowed = False
                ' This is the label's rate, which UpdateProducten writes, while CreateProduct
                ' sends kredietaanvragen.jaarrente.
                productdetails.initialInterestRate = GetMaexValue(Of Decimal)(key, "jaarrente", 0)
                productdetails.durationFrom = "0"
                productdetails.durationTo = "0"
                productdetails.downPaymentMinimumPercentage = "0"
                productdetails.actionMaximum = "0"
                productdetails.isTrustAndGo = False
                productdetails.financedAmountMinimum = "0"
                productdetails.productType = "NA"

            Else
                Throw New Exception("Geen productDetails-data gevonden.")
            End If
        End If
        Return productdetails
    End Function

    ''' <summary>
    ''' Needs a doelen row joined to a credit request, a policy, a product and a label, plus a make
    ''' in merken with a welratix_id. It can also be called on its own, since it opens the database
    ''' itself.
    ''' </summary>
    Public Function CreateVehicle(ByVal polisId As Long) As CR.Vehicle
        Dim vehicle As New CR.Vehicle
        Dim key As String = "vehicle"
        If OpenMaexDb() Then
            Dim sql As String =
                    "select doelen.merk, doelen.model, doelen.merktype, doelen.nieuw, doelen.datumkentekendeel1, doelen.bouwjaar, " &
                    " doelen.tefinvzb," &
                    "doelen.waarde + doelen.opties + doelen.accessoires + doelen.kostenrijklaar - doelen.korting as waarde, kredietaanvragen.jaarrente, labels.printlabel, produkten.produktkode, doelen.opties, " &
                    "doelen.kmpj, doelen.soortbrandstof, " &
                    " kredietaanvragen.uitstel, doelen.inruilKenteken, " &
                    " doelen.inexbtw, doelen.soortbrandstof, doelen.chassisnr, doelen.DatumKentekenDeel1, doelen.kmstand, doelen.kenteken " &
                    " from doelen " &
                    " inner join kredietaanvragen on kredietaanvragen.polis_id = doelen.polis_id " &
                    " inner join polissen on polissen.polis_id = doelen.polis_id " &
                    " inner join produkten on produkten.produkt_id = polissen.produkt_id " &
                    " inner join labels on labels.label_id = kredietaanvragen.label " &
                    " where doelen.polis_id = " & polisId.ToString

            Dim sqlAdapter As New OdbcDataAdapter(sql, connection)
            sqlAdapter.Fill(ds, key)
            Dim rows As Long = ds.Tables(key).Rows.Count
            If rows > 0 Then
                ' GetVehicleData runs its own query on the same connection after this table has
                ' been filled.
                vehicle.vehicleDataType = "manual"
                Dim vehicleData As VehicleData = GetVehicleData(polisId)
                ' A make that is missing from merken or has no welratix_id gives makeId 0 and stops the
                ' request.
                If vehicleData.makeId = 0 Then Throw New Exception("Selecteer een merk welke verstuurd mag worden naar WELRATIX.")
                ' The local make, lowercased, is sent only when welratix_reference is exactly one
                ' character; otherwise "other".
                If vehicleData.reference IsNot Nothing AndAlso vehicleData.reference.Length = 1 Then
                    vehicle.make = vehicleData.make.ToLower
                Else
                    vehicle.make = "other"
                End If
                vehicle.model = GetMaexString(key, "model", 0)
                vehicle.type = GetMaexString(key, "merktype", 0)
                vehicle.price = GetMaexValue(Of Decimal)(key, "waarde", 0)
                ' fuelType and condition go through the generic code2code lookup, and an unknown
                ' code leaves them Nothing.
                vehicle.fuelType = Code2Code(Of String)("fuelType", ds.Tables(key).Rows(0)("soortbrandstof"))
                vehicle.condition = Code2Code(Of String)("condition", ds.Tables(key).Rows(0)("nieuw"))
                vehicle.makeId = vehicleData.makeId
                vehicle.makeLocal = vehicleData.make
                ' bouwjaar is read as an Integer, so a NULL gives "0". Longer values keep only
                ' their first four digits, so 123456 becomes "1234".
                Dim bouwjaar As String = GetMaexValue(Of Integer)(key, "bouwjaar", 0).ToString
                If bouwjaar.Length > 4 Then bouwjaar = bouwjaar.Substring(0, 4)
                vehicle.buildYear = bouwjaar
                vehicle.licensePlate = GetMaexString(key, "kenteken", 0)
                vehicle.lcdvCode = ""
                vehicle.VIN = GetMaexString(key, "chassisnr", 0)
                vehicle.registrationDate = GetMaexDate(key, "DatumKentekenDeel1", 0)
                vehicle.mileage = GetMaexValue(Of Integer)(key, "kmstand", 0)
            Else
                Throw New Exception("Geen vehicle-data gevonden.")
            End If
        End If

        Return vehicle
    End Function

    ''' <summary>
    ''' Looks up the policy's subagent, make and new-or-used state and passes them to
    ''' GetRrdiFromExcel to obtain the RRDI and employee numbers. It throws rather than return
    ''' without either number, which also happens when the database is closed or the subagent or
    ''' make is missing.
    ''' </summary>
    Public Function CreateRrdiNumber(ByVal polisId As Long) As WelratixCodes
        Dim dataCommand As New OdbcCommand
        Dim sql As String
        Dim res As OdbcDataReader
        Dim subAgentCode As Long
        Dim merk As String = Nothing
        Dim gebruikt As Boolean
        Dim welratixCodes As New WelratixCodes

        If OpenMaexDb() Then
            sql = "Select polissen.subagent_id, " &
                    "doelen.merk, " &
                    "doelen.nieuw as stateObject " &
                    " from polissen " &
                    " inner join doelen on doelen.polis_id = polissen.polis_id " &
                    " where polissen.polis_id = " & polisId.ToString
            dataCommand.Connection = connection
            dataCommand.CommandText = sql
            res = dataCommand.ExecuteReader
            If res.HasRows Then
                res.Read()
                If IsDBNull(res.GetValue(0)) = False Then subAgentCode = res.GetValue(0)
                If IsDBNull(res.GetValue(1)) = False Then merk = res.GetValue(1)
                ' gebruikt is True for every nieuw value except 1, and it stays False when the
                ' column is NULL.
                If IsDBNull(res.GetValue(2)) = False Then gebruikt = res.GetValue(2) <> 1         'stuurt 0 voor new. Test op >1 klopt dus niet.
            End If
            res.Close()
            dataCommand.Dispose()
            ' Both a positive subagent id and a non-empty make are needed. If(merk, "") keeps the
            ' length check working for Nothing, since And evaluates both sides.
            If subAgentCode > 0 And If(merk, "").Length > 0 Then
                Dim codes As New GetRrdiFromExcel()
                welratixCodes = codes.GetRrdiNumber(subAgentCode, merk, gebruikt)
            End If
        End If
        If welratixCodes.RrdiNumber Is Nothing Then Throw New Exception("RRDI-nummer niet gevonden adhv subagent/merk/staat object.")
        If welratixCodes.EmployeeNumber Is Nothing Then Throw New Exception("Employee-nummer/userID niet gevonden adhv subagent/merk/staat object.")
        Return welratixCodes
    End Function

    ''' <summary>
    ''' Make name, welratix_id and welratix_reference of the policy's vehicle.
    ''' </summary>
    Private Structure VehicleData
        Dim make As String
        Dim makeId As Long
        Dim reference As String
    End Structure

    ''' <summary>
    ''' Returns the summed bedrag of this policy's payouts with status_inlossing 1 that belong to
    ''' one of its clients. The count and the instalment sum are queried too, but only the third
    ''' column is read, and a NULL sum gives 0.
    ''' </summary>
    Private Function GetSaldoLeningen(ByVal polisId As Long) As Decimal
        Dim dataCommand As New OdbcCommand
        Dim sql As String
        Dim res As OdbcDataReader
        Dim terugbetaald As Decimal

        If OpenMaexDb() Then
            sql = "Select count(*), sum(termijnbedrag), sum(bedrag) from uitbetalingen " &
                    " inner join ref_kla_pol On ref_kla_pol.polis_id = uitbetalingen.polis_id " &
                    " where uitbetalingen.klant_id = ref_kla_pol.klant_id And uitbetalingen.status_inlossing = 1 And uitbetalingen.polis_id = " & polisId.ToString
            dataCommand.Connection = connection
            dataCommand.CommandText = sql
            res = dataCommand.ExecuteReader
            If res.HasRows Then
                res.Read()
                If IsDBNull(res.GetValue(2)) = False Then terugbetaald = res.GetValue(2)
            End If
            res.Close()
            dataCommand.Dispose()
        End If
        Return terugbetaald
    End Function

    ''' <summary>
    ''' Reads one cell from a filled table of ds and casts it to T. NULL gives Nothing, which means
    ''' 0, False or Date's default for value types. A string that is blank after trimming also gives
    ''' Nothing, so callers can test Is Nothing for both cases. An unknown table or column throws.
    ''' </summary>
    Private Function GetMaexValue(Of T)(ByVal table As String, ByVal column As String, ByVal row As Integer) As T
        Dim value As T
        If IsDBNull(ds.Tables(table).Rows(row)(column)) Then
            value = Nothing
        Else
            value = CType(ds.Tables(table).Rows(row)(column), T)
            ' For any T other than String the type name differs, so only strings go through the
            ' blank check.
            If value.GetType.ToString = "System.String" Then
                If value.ToString.Trim.Length = 0 Then value = Nothing
            End If
        End If
        Return value
    End Function

    ''' <summary>
    ''' Like GetMaexValue(Of String), but with a caller-chosen default for NULL and blank values;
    ''' for example, GetMaexString(key, "emailenjn", 0, "N") returns "N" for "  ".
    ''' </summary>
    Private Function GetMaexString(ByVal table As String, ByVal column As String, ByVal row As Integer, Optional ByVal _default As String = Nothing) As String
        Dim value As String
        If IsDBNull(ds.Tables(table).Rows(row)(column)) Then
            value = _default
        Else
            ' The implicit conversion turns numeric columns into their text form, so this also
            ' works for non-string columns.
            value = ds.Tables(table).Rows(row)(column)
            If value.GetType.ToString = "System.String" Then
                If value.ToString.Trim.Length = 0 Then value = _default
            End If
        End If
        Return value
    End Function

    ''' <summary>
    ''' Formats a date column as yyyy-MM-dd for the request. NULL gives the default, which is
    ''' Nothing unless another one is passed, and CDate throws for a value that is not a date.
    ''' </summary>
    Private Function GetMaexDate(ByVal table As String, ByVal column As String, ByVal row As Integer, Optional ByVal _default As String = Nothing) As String
        Dim value As String
        If IsDBNull(ds.Tables(table).Rows(row)(column)) Then
            value = _default
        Else
            value = CDate(ds.Tables(table).Rows(row)(column)).ToString("yyyy-MM-dd")
        End If
        Return value
    End Function

    ''' <summary>
    ''' Translates a local code into the service's code. DBNull, a missing row and any exception
    ''' during the lookup all end with Nothing, the default of T. It runs on the connection without
    ''' opening it, so callers must have called OpenMaexDb first, as every builder does before
    ''' calling it.
    ''' </summary>
    Public Function Code2Code(Of T)(ByVal veld As String, ByVal code As Object) As T
        Dim res As OdbcDataReader
        Dim sql As String
        If Not IsDBNull(code) Then
            Try
                Dim cmd As New OdbcCommand("", connection)
                ' The four named fields read dedicated tables: merken by id or by name, modellen
                ' for one fixed mijkode, and landen for nationality.
                Select Case veld
                    Case "xxxbrand"
                        sql = "Select bnpamCode from merken where merk_id = ?"
                        cmd.Parameters.AddWithValue("?code", code)
                    Case "xxxbrand2"
                        sql = "Select bnpamCode from merken where merk = ?"
                        cmd.Parameters.AddWithValue("?code", CStr(code))
                    Case "xxxmodel"
                        sql = "Select type_gmac from modellen where mijkode = 'WELRATIX' and model = ?"
                        cmd.Parameters.AddWithValue("?code", CStr(code))
                    Case "nationality"
                        sql = "Select codeKx from landen where land_id = ?"
                        cmd.Parameters.AddWithValue("?code", CStr(code))
                    Case Else
                        ' Fields without a table of their own are looked up in code2code. The
                        ' field name is compared in lower case and bericht must be 'welratix'.
                        sql = "Select code from code2code where lower(bericht) = 'welratix' and lower(veld) = ? and codemaex = ?"
                        ' veld is bound before code because its ? comes first in the statement.
                        ' ODBC binds by position, and the names given to AddWithValue are only
                        ' labels.
                        cmd.Parameters.AddWithValue("?veld", veld.ToLower)
                        cmd.Parameters.AddWithValue("?code", CStr(code))
                End Select
                cmd.CommandText = sql
                res = cmd.ExecuteReader
                If res.HasRows Then
                    res.Read()
                    ' Only the first column of the first row is used, and it is converted to T on
                    ' assignment.
                    Code2Code = res.GetValue(0)
                Else
                    Code2Code = Nothing
                End If
                res.Close()
                cmd.Dispose()
            Catch ex As Exception

            End Try
        Else
            Code2Code = Nothing
        End If
    End Function

    ''' <summary>
    ''' Stores the service's reply on an fdnverkeer row: a numeric status, a reformatted status text
    ''' and, when an aanvraagNr came back, also that number on the policy as polisnr. aanvraagNr
    ''' must not be Nothing, because its Length is read. It returns True whenever it does not throw,
    ''' also when the database could not be opened.
    ''' </summary>
    Public Function UpdateFdnverkeer(ByVal fdnverkeerId As Long, ByVal polisId As Long, ByVal statusId As Integer, ByVal status As String, ByVal aanvraagNr As String) As Boolean
        Dim sql As String
        Dim dataCommand As New OdbcCommand("", connection)
        If status IsNot Nothing AndAlso status.Length > 0 Then
            ' The first letter is made upper case and the rest lower case, then a line break is
            ' added, so "APPROVED" becomes "Approved" followed by CR LF.
            status = status.Substring(0, 1).ToUpper & status.Substring(1).ToLower & vbCrLf
        End If
        ' The cut to 35 characters comes after the line break is added, so a text of 34 characters
        ' or more loses part or all of that break.
        If status IsNot Nothing AndAlso status.Length > 35 Then status = status.Substring(0, 35)
        If OpenMaexDb() Then
            ' A non-empty aanvraagNr also writes polisnr on the policy, while an empty one only
            ' updates the status and the remark.
            If aanvraagNr.Length > 0 Then
                sql = "update fdnverkeer set status = ?, datum_antw = now(), opmerking = ?, aanvraagNr = ? where fdnverkeer_Id = " & fdnverkeerId.ToString
                dataCommand.CommandText = sql
                dataCommand.Parameters.Clear()
                ' Bound in the order of the ? marks: status, opmerking, aanvraagNr.
                dataCommand.Parameters.AddWithValue("?status", statusId)
                dataCommand.Parameters.AddWithValue("?opmerking", status)
                dataCommand.Parameters.AddWithValue("?aanvraagNr", aanvraagNr)
                dataCommand.ExecuteNonQuery()
                ' The same update in two SQL dialects: a joined UPDATE for the default database,
                ' and UPDATE ... FROM for PostgreSQL. Both touch the policy only when its product
                ' belongs to the maatschappij with the mijkode in the join.
                If postgresql = False Then
                    sql = "update polissen " &
                            "inner join produkten on produkten.produkt_id = polissen.produkt_id " &
                            "inner join maatschappijen on maatschappijen.maatschappij_id = produkten.maatschappij_id and maatschappijen.mijkode = 'SYG' " &
                            "set polisnr = ? " &
                            "where polissen.polis_id = " & polisId.ToString
                Else
                    sql = "update polissen " &
                          " set polisnr = ? " &
                          " from produkten  " &
                          " join maatschappijen on maatschappijen.maatschappij_id = produkten.maatschappij_id and maatschappijen.mijkode = 'SYG' " &
                          " where produkten.produkt_id = polissen.produkt_id and polissen.polis_id = " & polisId.ToString
                End If
                dataCommand.CommandText = sql
                dataCommand.Parameters.Clear()
                ' Parameters are cleared first because the command is reused, and a leftover
                ' parameter would shift the positional binding.
                dataCommand.Parameters.AddWithValue("?aanvraagNr", aanvraagNr)
                dataCommand.ExecuteNonQuery()
            Else
                sql = "update fdnverkeer set status = ?, datum_antw = now(), opmerking = ? where fdnverkeer_Id = " & fdnverkeerId.ToString
                dataCommand.CommandText = sql
                dataCommand.Parameters.Clear()
                dataCommand.Parameters.AddWithValue("?status", statusId)
                dataCommand.Parameters.AddWithValue("?opmerking", status)
                dataCommand.ExecuteNonQuery()
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sends one counting request carrying the given uuid and the highest tp_id of instellingen,
    ''' joined with an underscore, with basic credentials attached. The response is closed unread,
    ''' and network errors throw to the caller.
    ''' </summary>
    Public Sub Mtrcs(ByVal uuId As String)
        Dim url As String
        Dim sql As String
        Dim dataCommand As New OdbcCommand("", connection)
        If OpenMaexDb() Then
            sql = "Select max(tp_id) from instellingen"
            dataCommand.CommandText = sql
            Dim reader As OdbcDataReader = dataCommand.ExecuteReader
            If reader.HasRows Then
                If IsDBNull(reader.GetValue(0)) = False Then
                    url = "http://mtrcs.example?action=count&uuid=" & uuId & "_" & reader.GetValue(0)
                    Dim request As WebRequest = Nothing
                    request = WebRequest.Create(url)
                    Dim response As WebResponse
                    Dim credentials As New NetworkCredential("metrics", "YOUR_PASSWORD")
                    Dim credentialCache As New CredentialCache()
                    credentialCache.Add(New Uri(url), "Basic", credentials)
                    request.PreAuthenticate = True
                    request.Credentials = credentialCache
                    response = request.GetResponse
                    response.Close()
                End If
            End If
            reader.Close()
        End If
    End Sub

    ''' <summary>
    ''' Adds a notification for the group 'iedereen' on the policy of the given fdnverkeer row, with
    ''' the current time, a fixed sender text and the remark. It returns True only when the insert
    ''' touched a row; a missing group, a missing fdnverkeer row or a closed database give False.
    ''' </summary>
    Public Function InsertNotification(ByVal fdnverkeerId As Long, ByVal opmerking As String) As Boolean
        Dim goed As Boolean
        If OpenMaexDb() Then
            Dim sql As String = "Select gebruikersgroep_id From gebruikersgroepen Where omschrijving = 'iedereen'"
            Dim reader As OdbcDataReader
            Dim gebruikersgroepId As Long
            Dim polisId As Long
            Dim aantal As Long
            Dim dataCommand As New OdbcCommand(sql, connection)
            reader = dataCommand.ExecuteReader
            If reader.HasRows Then
                If IsDBNull(reader.GetValue(0)) = False Then
                    gebruikersgroepId = reader.GetValue(0)
                    reader.Close()
                    ' The first reader is closed before the same command is reused for the next
                    ' query.
                    sql = "select polis_id from fdnverkeer where fdnverkeer_id = " & fdnverkeerId.ToString
                    dataCommand.CommandText = sql
                    reader = dataCommand.ExecuteReader
                    If reader.HasRows Then
                        If IsDBNull(reader.GetValue(0)) = False Then
                            polisId = reader.GetValue(0)
                            reader.Close()
                            sql = "insert into notifications (datumtijd, afzender, gebruikersgroep_id, polis_id, opmerking ) values (?,?,?,?,?) "
                            dataCommand.CommandText = sql
                            dataCommand.Parameters.Clear()
                            dataCommand.Parameters.AddWithValue("?datumtijd", Now)
                            dataCommand.Parameters.AddWithValue("?afzender", "Stellantis")
                            dataCommand.Parameters.AddWithValue("?gebruikersgroep_id", gebruikersgroepId)
                            dataCommand.Parameters.AddWithValue("?polis_id", polisId)
                            dataCommand.Parameters.AddWithValue("?opmerking", opmerking)
                            aantal = dataCommand.ExecuteNonQuery
                            ' ExecuteNonQuery gives the number of rows inserted, so a result of 0
                            ' leaves goed False.
                            goed = aantal > 0
                        End If
                    End If
                End If
            End If
        End If
        Return goed
    End Function

    ''' <summary>
    ''' Computes the age in whole years from a yyyyMMdd string, counted at today. Date.ParseExact
    ''' throws for any other layout, such as one with dashes. A birth date of today or later gives
    ''' 0.
    ''' </summary>
    Private Function GetLeeftijd(ByVal gebdatumStr As String) As Integer
        Dim maanden As Integer = 0
        Dim dagen As Integer = 0
        Dim jaren As Integer = 0
        Dim maandInTotaal As Integer = 0
        Dim datum As Date = Today
        Dim gebDatum As Date = Date.ParseExact(gebdatumStr, "yyyyMMdd", Nothing)
        If IsDBNull(gebDatum) = False Then
            If gebDatum < datum Then
                jaren = datum.Year - gebDatum.Year
                maanden = datum.Month - gebDatum.Month
                dagen = datum.Day - gebDatum.Day
                ' A day of the month not yet reached takes one month off. A negative month count
                ' then takes one year off, and the else branch adds 12 back as months, so only
                ' whole years reach the result.
                If dagen < 0 Then maanden = maanden - 1
                If maanden < 0 Then jaren = jaren - 1
                If maanden >= 0 Then
                    maandInTotaal = jaren * 12 + maanden
                Else
                    maandInTotaal = jaren * 12 + 12 - Math.Abs(maanden)
                End If
            End If
        End If
        ' Int of the months divided by 12 rounds down, so 287 months gives 23.
        Return Int(maandInTotaal / 12)
    End Function

    ''' <summary>
    ''' Retourneert de waarde van een veld uit de instellingen tabel (maex database).
    ''' </summary>
    ''' <param name="section">Het register binnen de instellingen tabel</param>
    ''' <param name="setting">De naam van de in te lezen instelling</param>
    ''' <param name="defaultSetting">Default te retourneren bij lege instelling</param>
    Public Function GetSetting(ByVal section As String, ByVal setting As String, ByVal defaultSetting As String) As String
        Dim setting_wrd As String = defaultSetting
        If OpenMaexDb() Then
            ' Both sides are compared in lower case, so section and setting names match whatever
            ' their case. A missing row or a NULL value returns defaultSetting.
            Dim sql As String = "Select value from settings where lower(section) = ? and lower(setting) = ?"
            Dim cmd As New OdbcCommand(sql, connection)
            cmd.Parameters.AddWithValue("?section", section.ToLower)
            cmd.Parameters.AddWithValue("?setting", setting.ToLower)
            Dim reader As OdbcDataReader = cmd.ExecuteReader
            If reader.HasRows Then
                If IsDBNull(reader.GetValue(0)) = False Then
                    setting_wrd = reader.GetValue(0)
                End If
            End If
            reader.Close()
        End If
        Return setting_wrd
    End Function

    ''' <summary>
    ''' Runs the given statement as it stands and returns True when it changed at least one row. A
    ''' closed database gives False, and SQL errors throw.
    ''' </summary>
    Public Function ExecuteSql(ByVal sql As String) As Boolean
        Dim cmd As New OdbcCommand("", connection)
        Dim goed As Boolean
        If OpenMaexDb() Then
            cmd.CommandText = sql
            goed = cmd.ExecuteNonQuery > 0
        End If
        Return goed
    End Function

    ''' <summary>
    ''' Adds a dossier entry of type 4, stamped with the current time, to the hoofddossier of the
    ''' policy's contractant 1. Nothing is written when no hoofddossier_id above 0 is found.
    ''' </summary>
    Public Function InsertDossierLog(ByVal polisId As Long, ByVal dossierLog As String) As Boolean
        Dim dataCommand As OdbcCommand
        Dim sql As String
        Dim res As OdbcDataReader
        Dim hoofddossierId As Long

        If OpenMaexDb() Then
            sql = "Select hoofddossier_id from ref_kla_pol where ref_kla_pol.polis_id = " & polisId.ToString & " and ref_kla_pol.kontraktantnr = 1"
            dataCommand = New OdbcCommand(sql, connection)
            res = dataCommand.ExecuteReader
            If res.HasRows Then
                If IsDBNull(res.GetValue(0)) = False Then hoofddossierId = res.GetValue(0)
            End If
            res.Close()
            If hoofddossierId > 0 Then
                ' urgent and wijzigbaar are fixed at 0, and the text goes in as a parameter, so
                ' quotes in it need no escaping.
                sql = "insert into dossiers (hoofddossier_id, urgent, wijzigbaar, type, datum_tijd, dossier) VALUES (?, 0, 0, 4, now(), ?)"
                dataCommand.CommandText = sql
                dataCommand.Parameters.Clear()
                dataCommand.Parameters.AddWithValue("?hoofddossier_id", hoofddossierId)
                dataCommand.Parameters.AddWithValue("?dossier", dossierLog)
                dataCommand.ExecuteNonQuery()
            End If

        End If
    End Function

    ''' <summary>
    ''' Returns three folder paths, in pdffolder, pdffolder2, pdffolder3 order, from the main
    ''' dossiers linked to the policy. max() over all linked rows yields one value per column. Each
    ''' entry starts as an empty string and stays empty when its column is NULL or empty.
    ''' </summary>
    Public Function GetFolderDigitaalDossier(ByVal polisId As Long) As String()

        ' Dim pdfFolder(2) declares indexes 0 to 2, which makes three entries.
        Dim pdfFolder(2) As String
        pdfFolder(0) = ""
        pdfFolder(1) = ""
        pdfFolder(2) = ""

        If OpenMaexDb() Then
            Dim sql As String = "select max(pdffolder), max(pdffolder2), max(pdffolder3) from hoofddossiers" &
                " inner join ref_kla_pol on ref_kla_pol.hoofddossier_id = hoofddossiers.hoofddossier_id and ref_kla_pol.polis_id = " & polisId.ToString
            Dim cmd As New OdbcCommand(sql, connection)
            Dim reader As OdbcDataReader = cmd.ExecuteReader
            If reader.HasRows Then
                For i = 0 To 2
                    If IsDBNull(reader.GetValue(i)) = False AndAlso reader.GetValue(i).length > 0 Then pdfFolder(i) = reader.GetValue(i)
                Next
            End If
            reader.Close()
        End If
        Return pdfFolder
    End Function

    ''' <summary>
    ''' Classifies one income row of a filled work table by aard, type and beroep_id. The checks run
    ''' in a fixed order and the first match wins: aard 5 gives 4 even with type 17, and aard 7
    ''' gives 0 only when neither type nor beroep_id matched earlier. A row that matches nothing
    ''' gives -1.
    ''' </summary>
    Private Function GetInkomstenBron(ByVal table As String, ByVal row As Long) As Integer
        ' 1 = loon
        ' 2 = uitkering
        ' 3 = pensioen
        ' 4 = zelfstandige
        Dim itemType As Integer = GetMaexValue(Of Integer)(table, "aard", row)
        Dim formItemType As Integer = GetMaexValue(Of Integer)(table, "type", row)
        ' beroep_Id differs in case from the query's beroep_id. DataTable column lookup ignores
        ' case when only one column matches, so the name still resolves.
        Dim recBeroepId As ULong = GetMaexValue(Of Long)(table, "beroep_Id", row)
        If itemType = 5 Then    ' Pensioen
            GetInkomstenBron = 4
        Else
            ' type 17 or 19 give 2 before any beroep_id check is made.
            If formItemType = 17 Or formItemType = 19 Then      ' AOV, TanksurancePremie
                GetInkomstenBron = 2
            Else
                If formItemType = 15 Then                       ' Frictie (12%)
                    GetInkomstenBron = 3
                Else
                    ' The group covers beroep_id 171 to 174 and 204 to 215. 174, 208 and 210 give
                    ' 3 and every other id in the group gives 2, so 209 gives 2 and 208 gives 3.
                    If recBeroepId = 174 Or recBeroepId = 209 Or recBeroepId = 210 Or
                                    (recBeroepId >= 171 And recBeroepId <= 173) Or
                                    (recBeroepId >= 204 And recBeroepId <= 208) Or
                                    (recBeroepId >= 211 And recBeroepId <= 215) Then
                        If recBeroepId = 174 Or recBeroepId = 208 Or recBeroepId = 210 Then
                            GetInkomstenBron = 3
                        Else
                            GetInkomstenBron = 2
                        End If
                    Else
                        If itemType = 7 Then                    ' Eigen bedrijf
                            GetInkomstenBron = 0
                        Else
                            ' type 1 or 16 count as 1 only when nothing above matched; for
                            ' example, type 1 with beroep_id 172 gives 2.
                            If formItemType = 1 Or formItemType = 16 Then       ' Brutoverdiensten, Overwerkvergoeding
                                GetInkomstenBron = 1
                            Else
                                GetInkomstenBron = -1
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Result holder shared by three loan queries, each of which fills only some fields.
    ''' GetDuoLeningData fills aantal, bedrag and termijnbedrag; GetLopendeLeningData fills bedrag,
    ''' termijnbedrag, omschrijving and contractNr; GetOtherIncomeData fills termijnbedrag and
    ''' omschrijving. Fields that are not filled stay 0 or Nothing.
    ''' </summary>
    Private Structure lopendeLeningData
        Dim aantal As Integer
        Dim bedrag As Decimal
        Dim termijnbedrag As Decimal
        Dim omschrijving As String
        Dim contractNr As String
    End Structure

    ''' <summary>
    ''' Counts and sums the contractant's payouts of type 1 and kontrakttype 27 with
    ''' status_inlossing 1 or 2. Payouts without a klant_id count as well, and NULL sums leave the
    ''' fields at 0.
    ''' </summary>
    Private Function GetDuoLeningData(ByVal polisId As Long, ByVal contractantNr As Integer) As lopendeLeningData

        'Lopende financieringen (excl. FI, kenteken, metaal, hypotheken)
        'FLEX-wijziging 7-4-2015: Woonkosten huidige adres tabblad Woonsituatie
        '1. Te blokkeren lening
        '2. Te blokkeren lening eerste aanvrager
        '3. Te blokkeren lening tweede aanvrager
        '4. Nieuwe uitbetaling eerste aanvrager
        '5. Nieuwe uitbetaling tweede aanvrager
        '6. Alle aanvragers 
        Dim res As OdbcDataReader
        Dim sql As String
        Dim data As lopendeLeningData
        If OpenMaexDb() Then
            sql = "select count(*), sum(termijnbedrag), sum(bedrag) from uitbetalingen" &
                " inner join ref_kla_pol on ref_kla_pol.polis_id = ref_kla_pol.polis_id and ref_kla_pol.kontraktantnr = " & contractantNr.ToString & " and ref_kla_pol.polis_id = " & polisId.ToString &
                " where (uitbetalingen.klant_id = ref_kla_pol.klant_id or uitbetalingen.klant_id is null)" &
                " and uitbetalingen.polis_id = ref_kla_pol.polis_id" &
                " and (uitbetalingen.status_inlossing = 1 or uitbetalingen.status_inlossing = 2) " &
                " and  uitbetalingen.type = 1 and uitbetalingen.kontrakttype = 27 "
            Dim cmd As New OdbcCommand(sql, connection)
            res = cmd.ExecuteReader
            If res.HasRows Then
                If IsDBNull(res.GetValue(0)) = False Then data.aantal = res.GetValue(0)
                If IsDBNull(res.GetValue(1)) = False Then data.termijnbedrag = res.GetValue(1)
                If IsDBNull(res.GetValue(2)) = False Then data.bedrag = res.GetValue(2)
            End If
            res.Close()
        End If
        Return data
    End Function

    Private Function GetLopendeLeningData(ByVal polisId As Long, ByVal contractantNr As Integer) As lopendeLeningData
        'Andere verplichtingen (excl. FI, kenteken, metaal, hypotheken, duolening)
        'FLEX-wijziging 7-4-2015: Woonkosten huidige adres tabblad Woonsituatie
        '1. Te blokkeren lening
        '2. Te blokkeren lening eerste aanvrager
        '3. Te blokkeren lening tweede aanvrager
        '4. Nieuwe uitbetaling eerste aanvrager
        '5. Nieuwe uitbetaling tweede aanvrager
        '6. Alle aanvragers 
        Dim res As OdbcDataReader
        Dim sql As String
        Dim data As lopendeLeningData
        If OpenMaexDb() Then
            ' Returns one row per loan, and rows of kontrakttype 27 are left to GetDuoLeningData.
            sql = "select termijnbedrag, bedrag, naam, polisnr from uitbetalingen" &
            " inner join ref_kla_pol on ref_kla_pol.polis_id = ref_kla_pol.polis_id and ref_kla_pol.kontraktantnr = " & contractantNr.ToString & " and ref_kla_pol.polis_id = " & polisId.ToString &
            " where (uitbetalingen.klant_id = ref_kla_pol.klant_id or uitbetalingen.klant_id is null)" &
            " and uitbetalingen.polis_id = ref_kla_pol.polis_id" &
            " and uitbetalingen.status_inlossing = 1" &
            " and  uitbetalingen.type = 1 and uitbetalingen.kontrakttype <> 27 "
            Dim cmd As New OdbcCommand(sql, connection)
            res = cmd.ExecuteReader
            If res.HasRows Then
                ' Amounts are added up, and names and polisnr are appended per row, each followed
                ' by ", ", so loans A and B give omschrijving "A, B, ". A NULL in one column skips
                ' only that column for that row.
                Do While res.Read
                    If IsDBNull(res.GetValue(0)) = False Then data.termijnbedrag += res.GetValue(0)
                    If IsDBNull(res.GetValue(1)) = False Then data.bedrag += res.GetValue(1)
                    If IsDBNull(res.GetValue(2)) = False Then data.omschrijving &= res.GetValue(2) & ", "
                    If IsDBNull(res.GetValue(3)) = False Then data.contractNr &= res.GetValue(3) & ", "
                Loop
            End If
            res.Close()
        End If
        Return data
    End Function

    ''' <summary>
    ''' Gathers the contractant's monthly obligations from two sources: inkomsten_lasten rows with
    ''' inkomsten_lasten = 2 and a type other than 1, and payouts of type 5. The amounts are summed
    ''' into termijnbedrag and the descriptions are joined with ", ".
    ''' </summary>
    Private Function GetOtherIncomeData(ByVal polisId As Long, ByVal contractantNr As Integer) As lopendeLeningData

        'Andere verplichtingen
        Dim res As OdbcDataReader
        Dim sql As String
        Dim data As lopendeLeningData

        If OpenMaexDb() Then

            sql = "select bedrag_netto, omschrijving" &
                    " from inkomsten_lasten" &
                    " inner join ref_kla_pol on ref_kla_pol.klant_id = inkomsten_lasten.klant_id and ref_kla_pol.kontraktantnr = " & contractantNr.ToString & " and ref_kla_pol.polis_id = " & polisId.ToString &
                    " where inkomsten_lasten.inkomsten_lasten = 2 and inkomsten_lasten.type <> 1 "
            ' UNION returns each distinct pair of amount and description once, so two identical
            ' entries count only once.
            sql += " UNION Select uitbetalingen.bedrag as bedrag_netto, uitbetalingen.naam as omschrijving  FROM uitbetalingen " &
                    " inner join ref_kla_pol on ref_kla_pol.klant_id = uitbetalingen.klant_id and ref_kla_pol.kontraktantnr = " & contractantNr.ToString & " and ref_kla_pol.polis_id = " & polisId.ToString &
                    " WHERE uitbetalingen.type = 5 "
            Dim cmd As New OdbcCommand(sql, connection)
            res = cmd.ExecuteReader
            If res.HasRows Then
                Do While res.Read
                    If IsDBNull(res.GetValue(0)) = False Then data.termijnbedrag += res.GetValue(0)
                    ' Each name gets a leading ", ", which the step below removes: "a" and "b"
                    ' give ", a, b" and then "a, b".
                    If IsDBNull(res.GetValue(1)) = False Then data.omschrijving &= ", " & res.GetValue(1)
                Loop
                ' The length check keeps Substring from running when no description was added.
                If data.omschrijving IsNot Nothing AndAlso data.omschrijving.Length > 2 Then
                    data.omschrijving = data.omschrijving.Substring(2)
                End If
            End If
            res.Close()
        End If

        Return data
    End Function

    ''' <summary>
    ''' Adds the contractant's type-14 income, summed with NULL as 0.0, to the huurtoeslag column of
    ''' klanten, reading every row the UNION returns. With no row at all, the result is 0.
    ''' </summary>
    Private Function GetRentBenefits(ByVal polisId As Long, ByVal contractantNr As Integer) As Decimal
        Dim res As OdbcDataReader
        Dim bedrag As Decimal
        Dim sql As String

        If OpenMaexDb() Then
            sql = "Select sum(isnull(bedrag_netto,0.0)) from inkomsten_lasten" &
            " inner join ref_kla_pol On ref_kla_pol.klant_id = inkomsten_lasten.klant_id" &
            " And ref_kla_pol.kontraktantnr = " & contractantNr.ToString &
            " And ref_kla_pol.polis_id = " & polisId.ToString &
            " where inkomsten_lasten.inkomsten_lasten = 1" &
            " And inkomsten_lasten.type = 14" &
            " " &
            " UNION " &
            " " &
            " select isnull(huurtoeslag,0.0) " &
            " from klanten" &
            " inner join ref_kla_pol On ref_kla_pol.klant_id = klanten.klant_id" &
            " And ref_kla_pol.kontraktantnr = " & contractantNr.ToString &
            " And ref_kla_pol.polis_id = " & polisId.ToString
            Dim cmd As New OdbcCommand(sql, connection)
            res = cmd.ExecuteReader
            If res.HasRows Then
                Do While res.Read
                    If IsDBNull(res.GetValue(0)) = False Then bedrag += res.GetValue(0)
                Loop
            End If
            res.Close()
        End If
        Return bedrag
    End Function

    ''' <summary>
    ''' True when ref_kla_pol holds at least one contractant 2 row for the policy. A closed database
    ''' also gives False.
    ''' </summary>
    Private Function PartnerExists(ByVal polisId As Long) As Boolean
        Dim res As OdbcDataReader
        Dim sql As String
        Dim exists As Boolean
        If OpenMaexDb() Then
            sql = "Select count(*) from ref_kla_pol " &
             " where  ref_kla_pol.kontraktantnr = 2 And ref_kla_pol.polis_id = " & polisId.ToString
            Dim cmd As New OdbcCommand(sql, connection)
            res = cmd.ExecuteReader
            If res.HasRows Then
                If IsDBNull(res.GetValue(0)) = False AndAlso res.GetValue(0) > 0 Then
                    exists = True
                End If
            End If
            res.Close()
        End If
        Return exists
    End Function

    ''' <summary>
    ''' Looks up the make, welratix_id and welratix_reference by joining merken to the policy's
    ''' doelen on the make name. No match, or a closed database, returns the default structure, with
    ''' make and reference Nothing and makeId 0.
    ''' </summary>
    Private Function GetVehicleData(ByVal polisId As Long) As VehicleData
        Dim res As OdbcDataReader
        Dim sql As String
        If OpenMaexDb() Then
            sql = "Select doelen.merk, welratix_id, welratix_reference " &
                " from merken " &
                " inner join doelen On doelen.merk = merken.merk And doelen.polis_id = " & polisId.ToString
            Dim cmd As New OdbcCommand(sql, connection)
            res = cmd.ExecuteReader
            If res.HasRows Then
                If IsDBNull(res.GetValue(0)) = False Then GetVehicleData.make = res.GetValue(0)
                If IsDBNull(res.GetValue(1)) = False Then GetVehicleData.makeId = res.GetValue(1)
                If IsDBNull(res.GetValue(2)) = False Then GetVehicleData.reference = res.GetValue(2)
            End If
            res.Close()
        End If
    End Function

    ''' <summary>
    ''' Creates or reuses the WELRATIX traffic row of this policy. Returns its id, the new sequence
    ''' number and the stored aanvraagNr. Each send gets its own outbox file
    ''' "&lt;id&gt;_&lt;volgnr&gt;.json", e.g. row 512 on its third send gives 512_3.json.
    ''' </summary>
    Public Function CreateFdnverkeer(ByVal polisId As Long) As FdnVerkeerData
        Dim dataCommand As New OdbcCommand("", connection)
        Dim res As OdbcDataReader
        Dim sql As String
        Dim fdnVerkeerId As Long
        Dim fdnVerkeerData As New FdnVerkeerData
        Dim fdnvolgnr As Integer
        Dim aanvraagNr As String
        Dim gebruikerId As Long
        ' PadMaex in the AutoCom section is the root of the outbox path, and d:\maex is used when
        ' the setting is absent.
        Dim pad_zendbericht As String = GetSetting("AutoCom", "PadMaex", "d:\maex")


        'Controleren of de lening berekend mag worden op basis van gegevens.
        Dim kredietaanvraag As KredietAanvraagData = GetKredietaanvraagData(polisId)

        ' GetKredietaanvraagData has already run above and throws when the database cannot be
        ' opened, so a failed open never reaches the inserts below.
        If OpenMaexDb() Then
            ' isnull turns NULL columns into 0 or '', and only traffic rows whose maatschappij has
            ' the mijkode in the join are reused.
            sql = "select isnull(fdnverkeer_id, 0), isnull(fdnvolgnr, 0), isnull(pad_ontvangstbericht, ''), isnull(aanvraagNr,''), polissen.gewijzigd_id " &
                    " from fdnverkeer " &
                    " inner join polissen on polissen.polis_id = fdnverkeer.polis_id " &
                    " inner join maatschappijen on maatschappijen.maatschappij_id = fdnverkeer.maatschappij_id and maatschappijen.mijkode = 'WELRATIX' " &
                    " where fdnverkeer.polis_id = " & polisId.ToString
            dataCommand.CommandText = sql
            res = dataCommand.ExecuteReader
            If res.HasRows Then
                fdnVerkeerId = res.GetValue(0)
                ' Each resend raises the stored fdnvolgnr by one, so a stored 2 becomes 3.
                fdnvolgnr = res.GetValue(1) + 1
                aanvraagNr = res.GetValue(3)
                gebruikerId = res.GetValue(4)
                ' Closed before the update reuses the same command and connection.
                res.Close()
                ' A resend resets the status to 0 and sets pad_ontvangstbericht to NULL, so the
                ' row no longer points at an earlier reply file.
                sql = "update fdnverkeer set datum = ?, status = ?, gebruiker_id = ?, produkt_id = ?, leenbedrag = ?, looptijd = ?, dkperc = ?, restsaldo = ?, fdnvolgnr = ?, pad_ontvangstbericht = ?, pad_zendbericht = ?, label_id = ? where fdnverkeer_id = " & fdnVerkeerId.ToString
                dataCommand.CommandText = sql
                dataCommand.Parameters.Clear()
                dataCommand.Parameters.AddWithValue("?datum", Now)
                dataCommand.Parameters.AddWithValue("?status", 0)          'onderweg
                dataCommand.Parameters.AddWithValue("?gebruiker_id", gebruikerId)
                dataCommand.Parameters.AddWithValue("?produkt_id", kredietaanvraag.productId)
                dataCommand.Parameters.AddWithValue("?leenbedrag", kredietaanvraag.leenBedrag)
                dataCommand.Parameters.AddWithValue("?looptijd", kredietaanvraag.looptijd)
                dataCommand.Parameters.AddWithValue("?dkperc", kredietaanvraag.dkPerc)
                dataCommand.Parameters.AddWithValue("?restsaldo", kredietaanvraag.restSaldo)
                dataCommand.Parameters.AddWithValue("?fdnvolgnr", fdnvolgnr)
                dataCommand.Parameters.AddWithValue("?pad_ontvangstbericht", DBNull.Value)
                dataCommand.Parameters.AddWithValue("?pad_zendbericht", pad_zendbericht & "\Fdn2\Qander\Outbox\" & fdnVerkeerId.ToString & "_" & fdnvolgnr.ToString & ".json")
                dataCommand.Parameters.AddWithValue("?label_id", kredietaanvraag.labelId)
                dataCommand.ExecuteNonQuery()

            Else
                ' A first send starts at sequence 1 with no aanvraagNr.
                fdnvolgnr = 1
                aanvraagNr = ""
                gebruikerId = GetSingleValue(Of Long)("Select gewijzigd_id from polissen where polis_id = " & polisId.ToString)
                res.Close()
                Dim logTekst As String = Format(Now, "dd-MM-yyyy HH:mm") & " - Aanvraag verstuurd naar WELRATIX."
                ' The dossier gets this entry only on the first send, while resends update the row
                ' without a log entry.
                InsertDossierLog(polisId, logTekst)
                sql = "insert into fdnverkeer (polis_id, maatschappij_id, datum, status, gebruiker_id, produkt_id, leenbedrag, looptijd, dkperc, restsaldo, fdnvolgnr, label_id ) values (?,?,?,?,?,?,?,?,?,?,?,?) "
                dataCommand.CommandText = sql
                dataCommand.Parameters.Clear()
                dataCommand.Parameters.AddWithValue("?polis_id", polisId)
                dataCommand.Parameters.AddWithValue("?maatschappij_id", kredietaanvraag.maatschappijId)
                dataCommand.Parameters.AddWithValue("?datum", Now)
                dataCommand.Parameters.AddWithValue("?status", 0)          'onderweg
                dataCommand.Parameters.AddWithValue("?gebruiker_id", gebruikerId)
                dataCommand.Parameters.AddWithValue("?produkt_id", kredietaanvraag.productId)
                dataCommand.Parameters.AddWithValue("?leenbedrag", kredietaanvraag.leenBedrag)
                dataCommand.Parameters.AddWithValue("?looptijd", kredietaanvraag.looptijd)
                dataCommand.Parameters.AddWithValue("?dkperc", kredietaanvraag.dkPerc)
                dataCommand.Parameters.AddWithValue("?restsaldo", kredietaanvraag.restSaldo)
                dataCommand.Parameters.AddWithValue("?fdnvolgnr", fdnvolgnr)
                dataCommand.Parameters.AddWithValue("?label_id", kredietaanvraag.labelId)
                If dataCommand.ExecuteNonQuery > 0 Then
                    ' Read right after the insert on the same connection, because currval and
                    ' @@identity report this session's last generated id, and another insert in
                    ' between would return that row's id instead.
                    fdnVerkeerId = GetIdentity("fdnverkeer_fdnverkeer_id_seq")
                    sql = "update fdnverkeer set pad_zendbericht = ? where fdnverkeer_id = " & fdnVerkeerId.ToString
                    dataCommand.CommandText = sql
                    dataCommand.Parameters.Clear()
                    ' The outbox path contains the new id, so it can only be written by a second
                    ' update after the insert.
                    dataCommand.Parameters.AddWithValue("?pad_zendbericht", pad_zendbericht & "\Fdn2\Welratix\Outbox\" & fdnVerkeerId.ToString & "_" & fdnvolgnr.ToString & ".json")
                    dataCommand.ExecuteNonQuery()
                End If
            End If
            fdnVerkeerData.fdnVerkeerId = fdnVerkeerId
            fdnVerkeerData.fdnVolgNr = fdnvolgnr
            fdnVerkeerData.aanvraagNr = aanvraagNr
            fdnVerkeerData.gebruikerId = gebruikerId
            ' tpId is refreshed on every call from the highest tp_id in instellingen.
            fdnVerkeerData.tpId = GetSingleValue(Of String)("select max(tp_id) from instellingen")
        End If
        Return fdnVerkeerData
    End Function

#Region "Gegevens kredietaanvraag"

    ''' <summary>
    ''' Collects the company id, product code, loan amount, term or percentage, and remaining
    ''' balance for the fdnverkeer row. It throws when the database cannot be opened, instead of
    ''' returning empty data.
    ''' </summary>
    Public Function GetKredietaanvraagData(ByVal polisId As Long) As KredietAanvraagData
        Dim sql As String
        Dim data As New KredietAanvraagData
        Dim res As OdbcDataReader
        If OpenMaexDb() Then
            sql = "SELECT maatschappijen.maatschappij_id, produkten.ka_prodid, " &
                    "kredietaanvragen.leenbedrag, kredietaanvragen.looptijd, kredietaanvragen.dkperc, kredietaanvragen.restsaldo, " &
                    "labels.fdnprod_id, produkten.concepttype " &
                    " FROM polissen " &
                    " INNER JOIN kredietaanvragen on kredietaanvragen.polis_id = polissen.polis_id " &
                    " INNER JOIN produkten on produkten.produkt_id = polissen.produkt_id " &
                    " INNER JOIN maatschappijen on maatschappijen.maatschappij_id = produkten.maatschappij_id " &
                    " LEFT OUTER JOIN labels on labels.label_id = kredietaanvragen.label " &
                    " WHERE polissen.polis_id = " & polisId.ToString
            Dim cmd As New OdbcCommand(sql, connection)
            res = cmd.ExecuteReader
            If res.HasRows Then
                If IsDBNull(res.GetValue(0)) = False Then data.maatschappijId = res.GetValue(0)
                If IsDBNull(res.GetValue(1)) = False Then data.productCodeMij = res.GetValue(1)
                If IsDBNull(res.GetValue(2)) = False Then data.leenBedrag = res.GetValue(2)
                If IsDBNull(res.GetValue(7)) = False Then
                    ' concepttype 6 or lower fills dkPerc and leaves looptijd at 0, and higher
                    ' types fill looptijd and leave dkPerc at 0. A NULL concepttype fills neither.
                    If res.GetValue(7) <= 6 Then
                        If IsDBNull(res.GetValue(4)) = False Then data.dkPerc = res.GetValue(4)
                    Else
                        If IsDBNull(res.GetValue(3)) = False Then data.looptijd = res.GetValue(3)
                    End If
                End If
                If IsDBNull(res.GetValue(5)) = False Then data.restSaldo = res.GetValue(5)
            End If
            res.Close()
        Else
            Throw New Exception("Database kan niet geopend worden.")
        End If
        Return data
    End Function

    ''' <summary>
    ''' Runs a query and returns the first column as T, or Nothing when there is no row or the value
    ''' is NULL. It does not open the connection, so callers must have opened it first.
    ''' </summary>
    Public Function GetSingleValue(Of T)(sql As String) As T
        Dim res As OdbcDataReader
        GetSingleValue = Nothing

        Dim cmd As New OdbcCommand(sql, connection)
        res = cmd.ExecuteReader
        If res.HasRows Then
            If IsDBNull(res.GetValue(0)) = False Then GetSingleValue = res.GetValue(0)
        End If
        res.Close()
    End Function

    ''' <summary>
    ''' Returns the id of the last insert on this connection. seq names the PostgreSQL sequence, and
    ''' the other database ignores it.
    ''' </summary>
    Private Function GetIdentity(ByVal seq As Object) As Long
        Dim sql As String
        Dim dataCommand As New OdbcCommand("", connection)

        If postgresql Then
            sql = "select currval('" & seq & "')"
        Else
            sql = "SELECT @@identity from dummy"
        End If
        dataCommand.CommandText = sql
        Dim reader As OdbcDataReader = dataCommand.ExecuteReader
        ' An aggregate query of this kind yields one row, so Read is called without a check.
        reader.Read()
        GetIdentity = reader.GetValue(0)
        reader.Close()
    End Function

    ''' <summary>
    ''' Stores the key on the policy's WELRATIX row and inserts that row when missing. Nothing is stored
    ''' as NULL, and the function always returns True.
    ''' </summary>
    Public Function SaveSecret(ByVal polisId As Long, ByVal secret As String) As Boolean
        'Opslaan AcnBeKey
        Dim dataCommand As New OdbcCommand("", connection)
        Dim sql As String
        Dim datareader As OdbcDataReader

        If OpenMaexDb() Then

            ' The existence check decides between update and insert, so this method does not add a
            ' second row for a policy that already has one.
            sql = "Select polis_id from polis_mijen where mijkode = 'WELRATIX' and polis_id = " & polisId.ToString
            dataCommand.CommandText = sql
            datareader = dataCommand.ExecuteReader
            If datareader.HasRows Then
                ' Closed before the reused command executes the update.
                datareader.Close()
                sql = "update polis_mijen set AcnBeKey = ? where polis_id = " & polisId.ToString
                dataCommand.CommandText = sql
                dataCommand.Parameters.Clear()
                If secret IsNot Nothing Then
                    dataCommand.Parameters.AddWithValue("?AcnBeKey", secret)
                Else
                    dataCommand.Parameters.AddWithValue("?AcnBeKey", System.DBNull.Value)

                End If

                dataCommand.ExecuteNonQuery()
            Else
                datareader.Close()
                sql = "insert into polis_mijen (polis_id, mijkode, AcnBeKey) values (?,?,?)"
                dataCommand.CommandText = sql
                dataCommand.Parameters.Clear()
                dataCommand.Parameters.AddWithValue("?polis_id", polisId)
                dataCommand.Parameters.AddWithValue("?mijkode", "WELRATIX")
                If secret IsNot Nothing Then
                    dataCommand.Parameters.AddWithValue("?AcnBeKey", secret)
                Else
                    dataCommand.Parameters.AddWithValue("?AcnBeKey", System.DBNull.Value)
                End If
                dataCommand.ExecuteNonQuery()
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no WELRATIX row or the key is NULL.
    ''' </summary>
    Public Function GetSecret(ByVal polisId As Long) As String
        Dim dataCommand As New OdbcCommand("", connection)
        Dim sql As String
        Dim datareader As OdbcDataReader
        Dim secret As String = Nothing

        ' A database that cannot be opened also returns Nothing.
        If OpenMaexDb() Then
            sql = "Select AcnBeKey from polis_mijen where mijkode = 'WELRATIX' and polis_id = " & polisId.ToString
            dataCommand.CommandText = sql
            datareader = dataCommand.ExecuteReader
            If datareader.HasRows Then
                If IsDBNull(datareader.GetValue(0)) = False Then
                    secret = datareader.GetValue(0)
                End If
            End If
            datareader.Close()
        End If
        Return secret
    End Function

    ''' <summary>
    ''' Returns the highest tp_id and the policy's highest fdnverkeer_id for the mijkode in the
    ''' join, both from one aggregate over instellingen crossed with the traffic rows. With no
    ''' traffic row the aggregates are NULL, and both fields keep their defaults.
    ''' </summary>
    Public Function GetFdnverkeerData(ByVal polisId As Long) As FdnVerkeerData
        Dim dataCommand As New OdbcCommand("", connection)
        Dim sql As String
        Dim datareader As OdbcDataReader
        Dim fdnVerkeerData As New FdnVerkeerData
        If OpenMaexDb() Then
            sql = "Select max(tp_id), max(fdnverkeer_id) " &
                    " from instellingen, fdnverkeer " &
                    " inner join maatschappijen on maatschappijen.maatschappij_id = fdnverkeer.maatschappij_id and maatschappijen.mijkode = 'WELRATIX' " &
                    " where polis_id = " & polisId.ToString
            dataCommand.CommandText = sql
            datareader = dataCommand.ExecuteReader
            If datareader.HasRows Then
                If IsDBNull(datareader.GetValue(0)) = False Then fdnVerkeerData.tpId = datareader.GetValue(0)
                If IsDBNull(datareader.GetValue(1)) = False Then fdnVerkeerData.fdnVerkeerId = datareader.GetValue(1)
            End If
            datareader.Close()
        End If
        Return fdnVerkeerData
    End Function

    ''' <summary>
    ''' Age in whole years between gebDatum and datum, computed as whole months divided by 12.
    ''' gebDatum is typed Object, so its comparison and its Year, Month and Day are resolved at run
    ''' time. Born on the 20th and counted on the 19th of the same month 24 years later gives 24
    ''' years, 0 months and -1 days, so the months become -1 and the years 23, for 23 × 12 + 12 - 1
    ''' = 287 months, or 23 years.
    ''' </summary>
    Private Function GetAge(ByVal gebDatum As Object, ByVal datum As Date)
        Dim maanden As Integer = 0
        Dim dagen As Integer = 0
        Dim jaren As Integer = 0
        Dim maandInTotaal As Integer = 0
        ' Nothing, or a birth date on or after datum, skips the calculation and gives 0.
        If gebDatum Is Nothing = False Then
            If gebDatum < datum Then
                jaren = datum.Year - gebDatum.Year
                maanden = datum.Month - gebDatum.Month
                dagen = datum.Day - gebDatum.Day
                If dagen < 0 Then maanden = maanden - 1
                If maanden < 0 Then jaren = jaren - 1
                If maanden >= 0 Then
                    maandInTotaal = jaren * 12 + maanden
                Else
                    maandInTotaal = jaren * 12 + 12 - Math.Abs(maanden)
                End If
            End If
        End If
        Return Int(maandInTotaal / 12)
    End Function

    ''' <summary>
    ''' Brings makes and models in step with the service. A known make name with another welratix_id gets
    ''' the new welratix_id, and an unknown one is inserted. Models are matched on lcdv code first, then
    ''' on make, model and type.
    ''' </summary>
    Public Function UpdateModellen(ByRef responseModellen As ResponseModellen) As Boolean

        Dim dataCommand As New OdbcCommand("", connection)
        Dim sql As String
        Dim reader As OdbcDataReader


        ' Remembers which make names have already been handled in this call, so merken is queried
        ' once per make however many models share it.
        Dim dictMerken As New Dictionary(Of String, Boolean) 'en of psamerken aan elkaar hebben gekoppeld
        ' Collects every lcdv code in the response. After the loop, models whose external_id is
        ' not in this set get it cleared.
        Dim dictLcdv As New Dictionary(Of String, Boolean)
        Dim welratixMerkKnownAlready As Boolean
        Dim lcdvCodeKnownAlready As Boolean
        If OpenMaexDb() Then
            For Each model In responseModellen.Modellen
                welratixMerkKnownAlready = False
                lcdvCodeKnownAlready = False
                ' TryGetValue sets the flag only for a code seen earlier, so Add never receives a
                ' duplicate key.
                dictLcdv.TryGetValue(model.lcdv, lcdvCodeKnownAlready)
                If lcdvCodeKnownAlready = False Then
                    dictLcdv.Add(model.lcdv, True)
                End If
                dictMerken.TryGetValue(model.make, welratixMerkKnownAlready)
                If welratixMerkKnownAlready = False Then
                    dictMerken.Add(model.make, True)
                    ' A row with both this name and this welratix_id means the make is up to date,
                    ' and nothing is written for it.
                    sql = "Select merk from merken where merk = ? and welratix_id = ? "
                    dataCommand.CommandText = sql
                    dataCommand.Parameters.Clear()
                    dataCommand.Parameters.AddWithValue("?merk", model.make)
                    dataCommand.Parameters.AddWithValue("?welratix_id", model.makeId)
                    reader = dataCommand.ExecuteReader
                    If reader.HasRows = False Then
                        reader.Close()
                        sql = "Select merk from merken where merk = ?"
                        dataCommand.CommandText = sql
                        dataCommand.Parameters.Clear()
                        dataCommand.Parameters.AddWithValue("?merk", model.make)
                        reader = dataCommand.ExecuteReader
                        If reader.HasRows Then
                            reader.Close()
                            sql = "update merken set welratix_id = ? where merk = ?"
                            dataCommand.CommandText = sql
                            dataCommand.Parameters.Clear()
                            dataCommand.Parameters.AddWithValue("?welratix_id", model.makeId)
                            dataCommand.Parameters.AddWithValue("?merk", model.make)
                            dataCommand.ExecuteNonQuery()
                        Else
                            reader.Close()
                            ' New makes get bnpamcode '99' together with the id from the response.
                            sql = "insert into merken (merk, welratix_id, bnpamcode) values (?,?, '99')"
                            dataCommand.CommandText = sql
                            dataCommand.Parameters.Clear()
                            dataCommand.Parameters.AddWithValue("?merk", model.make)
                            dataCommand.Parameters.AddWithValue("?welratix_id", model.makeId)
                            dataCommand.ExecuteNonQuery()

                        End If
                    End If
                    reader.Close()
                End If

                ' Models without a local model name are not matched, but their lcdv code has
                ' already been recorded, so any row that still carries it keeps its external_id in
                ' the cleanup.
                If model.modelLocal IsNot Nothing Then
                    ' A row already linked to this lcdv code wins first. Failing that, a match on
                    ' name and type gets the lcdv code written, and with neither, a new model row
                    ' is inserted.
                    sql = "Select model from modellen where merk = ? and model = ? and external_id = ? "
                    dataCommand.CommandText = sql
                    dataCommand.Parameters.Clear()
                    dataCommand.Parameters.AddWithValue("?merk", model.make)
                    dataCommand.Parameters.AddWithValue("?model", model.modelLocal)
                    dataCommand.Parameters.AddWithValue("?external_id", model.lcdv)
                    reader = dataCommand.ExecuteReader
                    If reader.HasRows = False Then
                        reader.Close()
                        sql = "Select model from modellen where merk = ? and model = ? and type = ?"
                        dataCommand.CommandText = sql
                        dataCommand.Parameters.Clear()
                        dataCommand.Parameters.AddWithValue("?merk", model.make)
                        dataCommand.Parameters.AddWithValue("?model", model.modelLocal)
                        dataCommand.Parameters.AddWithValue("?type", model.typeLocal)
                        reader = dataCommand.ExecuteReader
                        If reader.HasRows Then
                            reader.Close()
                            sql = "update modellen set external_id = ? where merk = ? and model = ? and type = ?"
                            dataCommand.CommandText = sql
                            dataCommand.Parameters.Clear()
                            dataCommand.Parameters.AddWithValue("?external_id", model.lcdv)
                            dataCommand.Parameters.AddWithValue("?merk", model.make)
                            dataCommand.Parameters.AddWithValue("?model", model.modelLocal)
                            dataCommand.Parameters.AddWithValue("?type", model.typeLocal)
                            dataCommand.ExecuteNonQuery()
                        Else
                            reader.Close()
                            sql = "INSERT INTO modellen(MERK, MODEL, TYPE, MIJKODE, external_id, autotype) VALUES (?,?,?,?,?,?)"
                            dataCommand.CommandText = sql
                            dataCommand.Parameters.Clear()
                            dataCommand.Parameters.AddWithValue("?MERK", model.make)
                            dataCommand.Parameters.AddWithValue("?MODEL", model.modelLocal)
                            dataCommand.Parameters.AddWithValue("?TYPE", model.typeLocal)
                            dataCommand.Parameters.AddWithValue("?MIJKODE", "WELRATIX")
                            dataCommand.Parameters.AddWithValue("?external_id", model.lcdv)
                            If model.vehicleType Is Nothing Then
                                dataCommand.Parameters.AddWithValue("?autotype", System.DBNull.Value)
                            Else
                                ' Only a single vehicle type is stored, while none or several
                                ' leave autotype NULL.
                                If model.vehicleType.Count > 1 Then
                                    dataCommand.Parameters.AddWithValue("?autotype", System.DBNull.Value)
                                Else
                                    dataCommand.Parameters.AddWithValue("?autotype", model.vehicleType(0))
                                End If
                            End If
                            dataCommand.ExecuteNonQuery()

                        End If
                    End If
                    reader.Close()
                End If
            Next
            'verwijderen oude lcdv codes
            If dictLcdv.Count > 0 Then
                ' The cleanup runs only when the response held models, so an empty response clears
                ' nothing.
                Dim lcdvCode As String
                Dim modelId As Long
                ' A second command is needed because the first command's reader stays open while
                ' this loop updates rows.
                Dim newDataCommand As New OdbcCommand("", connection)


                sql = "Select model_id, external_id from modellen where mijkode = 'WELRATIX' and external_id is not null "
                dataCommand.CommandText = sql
                reader = dataCommand.ExecuteReader
                If reader.HasRows Then
                    While reader.Read
                        modelId = reader.GetValue(0)
                        lcdvCode = reader.GetValue(1)
                        lcdvCodeKnownAlready = False
                        dictLcdv.TryGetValue(lcdvCode, lcdvCodeKnownAlready)
                        If lcdvCodeKnownAlready = False Then
                            sql = "update modellen set external_id = null where model_id = " & modelId.ToString
                            newDataCommand.CommandText = sql
                            newDataCommand.ExecuteNonQuery()
                        End If
                    End While
                End If
                reader.Close()

            End If

        End If
        ' Returns True whenever it does not throw, and database errors throw.
        Return True

    End Function

#End Region

#Region "producten"

    ''' <summary>
    ''' Bijwerken labels
    ''' </summary>
    Public Function UpdateProducten(ByRef responseProducten As ResponseProducten, ByVal productCode As String) As Boolean
        Dim dataCommand As New OdbcCommand("", connection)
        Dim sql As String
        Dim reader As OdbcDataReader
        Dim label_id As Long
        Dim jaarrente As Decimal
        ' Every label inserted in this call gets volgnr 1000, and the retire step at the end sets
        ' -1 on labels left unmarked.
        Dim volgNr As Integer = 1000
        ' An empty product list leaves every label as it is, since the unmark step is never
        ' reached.
        If responseProducten.Producten.Count > 0 Then
            ' Built before the loop, so each product's make id is mapped by a dictionary lookup
            ' instead of a query.
            Dim dictMerken As Dictionary(Of Long, Long) = CreateDictMerken()
            Dim merk_id As Long
            Dim welratix_id As Long
            If OpenMaexDb() Then   ' In ondernemingsmodel wordt getest of er wel een of meer producten worden meegezonden. In geval van initiele update alles op leeg en opnieuw opbouwen.
                ' Every WELRATIX label of this product code is unmarked here (updatedatum NULL). The
                ' loop marks again each label it updates or inserts, and the closing update
                ' retires what is still unmarked. Both updates depend on this order.
                sql = "update labels set updatedatum = null where left(produktkode,5) = ?"
                dataCommand.CommandText = sql
                dataCommand.Parameters.Clear()
                dataCommand.Parameters.AddWithValue("?produktkode", productCode)
                dataCommand.ExecuteNonQuery()
                For Each Product In responseProducten.Producten
                    ' Only the first condition set is checked, with inclusive bounds. Products
                    ' outside their validity today are skipped, stay unmarked and so end with
                    ' volgnr -1.
                    If Product.conditions.anyOf(0).validFrom <= Today And Product.conditions.anyOf(0).validTo >= Today Then
                        ' Takes the last interestRate entry, swaps "." for ",", parses it with the
                        ' current culture and multiplies by 100. Under a culture with a comma
                        ' decimal separator, "0.0599" gives 5.99. The ToString in between turns
                        ' the Decimal into text, which the multiplication converts back.
                        jaarrente = Decimal.Parse(Product.interestRate.values(Product.interestRate.values.Count - 1).value.interestRate.Replace(".", ",")).ToString * 100
                        welratix_id = 0
                        merk_id = 0
                        ' Labels are matched on the product id stored in voorwaarden and on the
                        ' first five characters of produktkode, the same scope that the unmark and
                        ' retire updates use.
                        sql = "Select label_id from labels where voorwaarden = ? and left(produktkode,5) = ?"
                        dataCommand.CommandText = sql
                        dataCommand.Parameters.Clear()
                        dataCommand.Parameters.AddWithValue("?voorwaarden", Product.id)
                        dataCommand.Parameters.AddWithValue("?produktkode", productCode)
                        reader = dataCommand.ExecuteReader
                        If reader.HasRows Then
                            label_id = reader.GetValue(0)
                            reader.Close()
                            ' updatedatum=today() marks the label as seen for the retire step. The
                            ' parameters follow the order of the ? marks: produktkode, tariefkode,
                            ' label, einddatum, merk_id, min_lpt, max_lpt, min_bedrag,
                            ' staatobject, jaarrente.
                            sql = "update labels set produktkode=?, tariefkode=?,label=?, einddatum=?,merk_id=?,updatedatum=today()," &
                                  "min_lpt=?,max_lpt=?,min_bedrag=?,staatobject=?,jaarrente=?  where label_id = " & label_id.ToString
                            dataCommand.CommandText = sql
                            dataCommand.Parameters.Clear()
                            dataCommand.Parameters.AddWithValue("?PRODUKTKODE", productCode)
                            ' The length of the rate text picks the tariefkode: "0.0599" has six
                            ' characters and gives "$2", while "0.059" gives "$1".
                            If Product.interestRate.values(Product.interestRate.values.Count - 1).value.interestRate.Length = 6 Then
                                dataCommand.Parameters.AddWithValue("?TARIEFKODE", "$2")
                            Else
                                dataCommand.Parameters.AddWithValue("?TARIEFKODE", "$1")
                            End If
                            dataCommand.Parameters.AddWithValue("?LABEL", Product.name)
                            dataCommand.Parameters.AddWithValue("?EINDDATUM", Product.conditions.anyOf(0).validTo)
                            If Product.conditions.anyOf(0).makeId Is Nothing Then
                                dataCommand.Parameters.AddWithValue("?merk_id", 0)
                            Else
                                welratix_id = Product.conditions.anyOf(0).makeId(0)
                                ' TryGetValue leaves merk_id 0 when no local make has this welratix_id,
                                ' the same value a product without makeId gets. Only the first
                                ' makeId is used.
                                dictMerken.TryGetValue(welratix_id, merk_id)
                                dataCommand.Parameters.AddWithValue("?merk_id", merk_id)
                            End If
                            dataCommand.Parameters.AddWithValue("?min_lpt", Product.minimumDuration)
                            dataCommand.Parameters.AddWithValue("?max_lpt", Product.maximumDuration)
                            dataCommand.Parameters.AddWithValue("?min_bedrag", Product.minimumFinancedAmount)
                            ' A vehicleCondition with exactly one entry gives 1 for "new" and 0
                            ' for anything else, and none or several give NULL.
                            If Product.conditions.anyOf(0).vehicleCondition Is Nothing Then
                                dataCommand.Parameters.AddWithValue("?StaatObject", System.DBNull.Value)
                            Else
                                If Product.conditions.anyOf(0).vehicleCondition.Count > 1 Then
                                    dataCommand.Parameters.AddWithValue("?StaatObject", System.DBNull.Value)
                                Else
                                    If Product.conditions.anyOf(0).vehicleCondition(0) = "new" Then
                                        dataCommand.Parameters.AddWithValue("?StaatObject", 1)
                                    Else
                                        dataCommand.Parameters.AddWithValue("?StaatObject", 0)
                                    End If
                                End If
                            End If
                            dataCommand.Parameters.AddWithValue("?jaarrente", jaarrente)
                            dataCommand.ExecuteNonQuery()
                            ' The description goes to the welratix table keyed by label_id, and
                            ' this update changes nothing when that label has no welratix row yet.
                            If Product.description Is Nothing = False Then
                                sql = "update welratix set description = ? where label_id = " & label_id.ToString
                                dataCommand.CommandText = sql
                                dataCommand.Parameters.Clear()
                                dataCommand.Parameters.AddWithValue("?description", Product.description)
                                dataCommand.ExecuteNonQuery()
                            End If
                        Else
                            reader.Close()
                            ' New labels get a fixed TP_ID, volgnr 1000, max_bedrag 100000 and
                            ' NULL for min_aanb, max_aanb, min_slot and max_slot. The 18
                            ' parameters below follow the column order after TP_ID.
                            sql = "INSERT INTO labels(TP_ID, PRODUKTKODE, TARIEFKODE, LABEL, VOORWAARDEN, EINDDATUM, merk_id, volgnr, UpdateDatum," &
                              " min_lpt, max_lpt, min_bedrag, max_bedrag, StaatObject, jaarrente, min_aanb, max_aanb, min_slot, max_slot)  VALUES ('ABC1234AB', " &
                              "?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?, ?)"
                            dataCommand.CommandText = sql
                            dataCommand.Parameters.Clear()
                            dataCommand.Parameters.AddWithValue("?PRODUKTKODE", productCode)
                            If Product.interestRate.values(Product.interestRate.values.Count - 1).value.interestRate.Length = 6 Then
                                dataCommand.Parameters.AddWithValue("?TARIEFKODE", "$2")
                            Else
                                dataCommand.Parameters.AddWithValue("?TARIEFKODE", "$1")
                            End If
                            dataCommand.Parameters.AddWithValue("?LABEL", Product.name)
                            dataCommand.Parameters.AddWithValue("?VOORWAARDEN", Product.id)
                            dataCommand.Parameters.AddWithValue("?EINDDATUM", Product.conditions.anyOf(0).validTo)
                            If Product.conditions.anyOf(0).makeId Is Nothing Then
                                dataCommand.Parameters.AddWithValue("?merk_id", 0)
                            Else
                                welratix_id = Product.conditions.anyOf(0).makeId(0)
                                dictMerken.TryGetValue(welratix_id, merk_id)
                                dataCommand.Parameters.AddWithValue("?merk_id", merk_id)
                            End If
                            dataCommand.Parameters.AddWithValue("?volgnr", volgNr)
                            ' Today's date marks the new label as seen, just as today() does in
                            ' the update branch.
                            dataCommand.Parameters.AddWithValue("?UpdateDatum", Today)
                            dataCommand.Parameters.AddWithValue("?min_lpt", Product.minimumDuration)
                            dataCommand.Parameters.AddWithValue("?max_lpt", Product.maximumDuration)
                            dataCommand.Parameters.AddWithValue("?min_bedrag", Product.minimumFinancedAmount)
                            dataCommand.Parameters.AddWithValue("?max_bedrag", 100000)
                            If Product.conditions.anyOf(0).vehicleCondition Is Nothing Then
                                dataCommand.Parameters.AddWithValue("?StaatObject", System.DBNull.Value)
                            Else
                                If Product.conditions.anyOf(0).vehicleCondition.Count > 1 Then
                                    dataCommand.Parameters.AddWithValue("?StaatObject", System.DBNull.Value)
                                Else
                                    If Product.conditions.anyOf(0).vehicleCondition(0) = "new" Then
                                        dataCommand.Parameters.AddWithValue("?StaatObject", 1)
                                    Else
                                        dataCommand.Parameters.AddWithValue("?StaatObject", 0)
                                    End If
                                End If
                            End If
                            dataCommand.Parameters.AddWithValue("?jaarrente", jaarrente)
                            dataCommand.Parameters.AddWithValue("?min_aanb", System.DBNull.Value)
                            dataCommand.Parameters.AddWithValue("?max_aanb", System.DBNull.Value)
                            dataCommand.Parameters.AddWithValue("?min_slot", System.DBNull.Value)
                            dataCommand.Parameters.AddWithValue("?max_slot", System.DBNull.Value)
                            dataCommand.ExecuteNonQuery()
                            ' Read right after the label insert and before the welratix insert, so
                            ' the id belongs to this label.
                            label_id = GetIdentity("labels_label_id_seq")
                            If Product.description Is Nothing = False Then
                                sql = "insert into welratix (label_id, description) values (?, ?)"
                                dataCommand.CommandText = sql
                                dataCommand.Parameters.Clear()
                                dataCommand.Parameters.AddWithValue("?label_id", label_id)
                                dataCommand.Parameters.AddWithValue("?description", Product.description)
                                dataCommand.ExecuteNonQuery()
                            End If
                        End If
                        reader.Close()
                    End If
                Next
                ' Retires the labels of this product code that the loop did not mark and that are
                ' still active, meaning volgnr above 0; labels already at -1 or 0 stay as they
                ' are.
                sql = "update labels set volgnr =-1 where updatedatum is null and volgnr > 0 and left(produktkode,5) = ?"
                dataCommand.CommandText = sql
                dataCommand.Parameters.Clear()
                dataCommand.Parameters.AddWithValue("?produktkode", productCode)
                dataCommand.ExecuteNonQuery()
            End If

        End If
        Return True
    End Function

    ''' <summary>
    ''' Maps welratix_id to merk_id and leaves out rows with a NULL in either column. When several makes
    ''' share a welratix_id, the highest merk_id wins, because rows arrive in merk_id order and later
    ''' ones overwrite.
    ''' </summary>
    Private Function CreateDictMerken() As Dictionary(Of Long, Long)
        Dim dictMerken As New Dictionary(Of Long, Long)
        Dim merk_id As Long
        Dim welratix_id As Long
        If OpenMaexDb() Then
            Dim dataCommand As New OdbcCommand("", connection)
            Dim sql As String
            Dim reader As OdbcDataReader

            sql = "Select merk_id, welratix_id from merken order by merk_id"
            dataCommand.CommandText = sql
            reader = dataCommand.ExecuteReader
            If reader.HasRows Then
                While reader.Read
                    If IsDBNull(reader.GetValue(0)) = False And IsDBNull(reader.GetValue(1)) = False Then
                        merk_id = reader.GetValue(0)
                        welratix_id = reader.GetValue(1)
                        ' The indexer is used instead of Add, so a repeated welratix_id overwrites
                        ' the earlier entry rather than throwing.
                        dictMerken(welratix_id) = merk_id
                    End If
                End While
            End If
            reader.Close()
        End If
        Return dictMerken
    End Function

#End Region

End Class
