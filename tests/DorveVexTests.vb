''' <summary>
''' Runs the DorveVex program as a separate process against a new database and a local payment
''' service process on a free port, then checks its exit code, its log, the requests the service
''' recorded and the rows left in the database. Rig builds that setup and must run before AddSale,
''' Seed, Run, Row, ServiceSale, Received or Log, since they read the exe, db and serviceData fields
''' it sets. Seed writes the service's sales before a run, while Received and ServiceSale read back
''' what the service logged and stored after it. Dispose kills the service process so it stops
''' listening when a test ends.
''' </summary>
Public Class DorveVexTests
    Implements IDisposable

    ''' <summary>
    ''' The same key and secret go both to the service process's command line and into the settings
    ''' row; a run whose stored secret differs makes the service reject its requests, which
    ''' ServiceErrorsAreLoggedAndLeaveTheRowsUnchanged relies on.
    ''' </summary>
    Private Const ApiKey As String = "DV-KEY-7"
    Private Const Secret As String = "0123456789ABCDEF"
    ''' <summary>
    ''' Rig sets these, and every helper below reads them.
    ''' </summary>
    Private exe, db, serviceData As String
    Private service As Process

    <Fact>
    Public Sub RefusesToStartWithoutArguments()
        ' A local exe that hides the field, because Rig has not run in this test.
        Dim exe = Install("005_DorveVex/src", "DorveVex.exe")
        ' With no arguments the program ends with exit code 255 and writes its refusal to the log
        ' beside the exe.
        Assert.Equal(255, RunExe(exe, ""))
        Assert.Contains("Impossibile avviare TO.M.M.YS. Pay.", File.ReadAllText(Path.Combine(Path.GetDirectoryName(exe), "DorveVex.log")))
    End Sub

    ' A database from the schema whose settings point at a fresh ServicePay stand-in; customers C1 (with e-mail) and
    ' C2 (without); payment type 1 is integrated (2), type 2 is not.
    Private Sub Rig()
        db = NewDatabase("005_DorveVex/sql/schema.sql")
        ' A new folder for each test keeps one test's sales and received files from showing up in
        ' the next.
        serviceData = Path.Combine(Path.GetTempPath(), "suite-servicepay-" & Guid.NewGuid().ToString("N"))
        Dim port = FreePort()
        ' The service gets its port, data folder, key and secret as arguments; WaitForPort blocks
        ' until it listens, so the first run does not find it unreachable.
        service = StartExe(StandIn("ServicePay"), port & " """ & serviceData & """ " & ApiKey & " " & Secret)
        WaitForPort(port)
        ' Merchant M0 here is the one sent for a sale whose company row has no merchant, as
        ' EachStagedSaleIsSentWithItsOwnValues checks.
        Sql(db, "INSERT INTO Impostazioni_Funzionamento (APIKey_ServicePay, Merchant_ServicePay, SecretKey_ServicePay, URL_ServicePay, Codice_Operatore_Incassi) VALUES (@p0, 'M0', @p1, @p2, 'OPINC')", ApiKey, Secret, "http://127.0.0.1:" & port & "/")
        Sql(db, "INSERT INTO Anagrafica_Intestazioni_FA (Cd_Intestazione, Merchant_ServicePay) VALUES (1, 'M1')")
        Sql(db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, EMail) VALUES ('C1', 'Rossi', 'Mario', 'mario@example.it')")
        Sql(db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome) VALUES ('C2', 'Bianchi', 'Anna')")
        ' Payment type 1 is the integrated one and type 2 is not.
        Sql(db, "INSERT INTO Tabella_Pagamento (Cd_Pagamento, Tipo_Integrazione) VALUES (1, 2)")
        Sql(db, "INSERT INTO Tabella_Pagamento (Cd_Pagamento, Tipo_Integrazione) VALUES (2, 0)")
        exe = Install("005_DorveVex/src", "DorveVex.exe")
    End Sub

    ' Sale cd of 7 March 2024 with integrated instalments of 50.00 due on the 7th of April, May, ... and the service
    ' IDs given (sale first, then one per instalment; 0 = not sent yet).
    Private Sub AddSale(cd As Integer, customer As String, stato As Integer, ParamArray ids() As Long)
        ' ids(0) is the sale's own service ID. Both it and the state pass through OrNull, so a
        ' zero in either is stored as no value rather than 0.
        Sql(db, "INSERT INTO Gestione_Vendite (Cd_Transazione, Cd_Intestazione, Codice_Cliente, Data_Transazione, DesVendita, ID_ServicePay, Stato_ServicePay) VALUES (@p0, 1, @p1, @p2, @p3, @p4, @p5)",
            cd, customer, New Date(2024, 3, 7), "Corso " & cd, OrNull(ids(0)), OrNull(stato))
        ' Each extra id adds one unpaid instalment of 50 with Tipo_Scadenza 1, a month after the
        ' previous one. For example, AddSale(101, "C1", 0, 0, 0, 0) gives the sale and two
        ' instalments, none of them sent yet.
        For i = 1 To ids.Length - 1
            Sql(db, "INSERT INTO Gestione_Pagamenti (Cd_Transazione, Tipo_Scadenza, Scadenza_Pagamento, Costo_Pagamento, ID_ServicePay, Stato_ServicePay, Pagato) VALUES (@p0, 1, @p1, 50, @p2, @p3, 0)",
                cd, New Date(2024, 3 + i, 7), OrNull(ids(i)), OrNull(stato))
        Next
    End Sub

    ''' <summary>
    ''' Zero marks a sale, instalment or state with nothing set, and is passed as Nothing instead of
    ''' 0.
    ''' </summary>
    Private Function OrNull(n As Long) As Object
        Return If(n = 0, Nothing, CObj(n))
    End Function

    ' The stand-in's sales, written as JSON with ' for ".
    Private Sub Seed(json As String)
        Directory.CreateDirectory(serviceData)
        ' Every single quote becomes a double quote, so sale text seeded here cannot contain an
        ' apostrophe.
        File.WriteAllText(Path.Combine(serviceData, "sales.json"), json.Replace("'", """"))
    End Sub

    Private Function ServiceSale(id As Long) As Object
        ' JavaScriptSerializer turns each JSON object into a dictionary that callers index by key;
        ' Single throws when the id is missing or appears twice.
        Dim sales = New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of ArrayList)(File.ReadAllText(Path.Combine(serviceData, "sales.json")))
        Return sales.Cast(Of Object)().Single(Function(s) CLng(s("sale_id")) = id)
    End Function

    Private Function Received() As String()
        Dim f = Path.Combine(serviceData, "received.txt")
        ' With no file the service has received no request, and the result is an empty array
        ' instead of an exception.
        Return If(File.Exists(f), File.ReadAllLines(f), New String() {})
    End Function

    Private Function Run(args As String) As Integer
        ' The program takes the server and database first, then the operation and its own
        ' arguments. For example, "1 101" sends sale 101.
        Return RunExe(exe, SqlServer() & " " & db & " " & args)
    End Function

    Private Function Log() As String
        Return File.ReadAllText(Path.Combine(Path.GetDirectoryName(exe), "DorveVex.log"))
    End Function

    Private Function Row(where As String, ParamArray values() As Object) As DataRow
        ' Rows(0) throws when no instalment matches; values fill @p0, @p1 and so on in order.
        Return Sql(db, "SELECT * FROM Gestione_Pagamenti WHERE " & where, values).Rows(0)
    End Function

    <Fact>
    Public Sub Op1SendsTheGivenSaleAndStoresTheServiceIds()
        Rig()
        AddSale(101, "C1", 0, 0, 0, 0)
        ' An instalment with Tipo_Scadenza 2 is not sent and gets no service ID (checked at the
        ' end).
        Sql(db, "INSERT INTO Gestione_Pagamenti (Cd_Transazione, Tipo_Scadenza, Scadenza_Pagamento, Costo_Pagamento, Pagato) VALUES (101, 2, @p0, 30, 0)", New Date(2024, 4, 1))
        ' a second instalment due on 7 May, and one of 7 April already paid
        Sql(db, "INSERT INTO Gestione_Pagamenti (Cd_Transazione, Tipo_Scadenza, Scadenza_Pagamento, Costo_Pagamento, Pagato) VALUES (101, 1, @p0, 20, 0), (101, 1, @p1, 40, 1)", New Date(2024, 5, 7), New Date(2024, 4, 7))
        AddSale(102, "C1", 0, 0, 0)
        ' A staged row for a different sale; the run must still leave the staging table empty.
        Sql(db, "INSERT INTO wTmp_VenditeIncas (Cd_Transazione) VALUES (102)")

        Assert.Equal(0, Run("1 101"))

        Dim started As Date
        ' Each log line begins with a timestamp ahead of " - ".
        Assert.True(Date.TryParse(Split(Log(), " - ")(0), started), Log())
        Dim sent = Received()
        Assert.Single(sent)
        Assert.StartsWith("POST /sale {", sent(0))
        ' The sale amount 160 is 50 + 50 + 20 + 40: the paid instalment counts toward the total,
        ' while the Tipo_Scadenza 2 one of 30 does not.
        Assert.Contains("""merchant_code"":""M1"",""customer_email"":""mario@example.it"",""service"":""Corso 101 "",""sale_date"":""2024-03-07"",""sale_amount"":160,""name"":""Mario"",""surname"":""Rossi""", sent(0))
        ' Only the three unpaid integrated instalments are listed, each with an empty id for the
        ' service to assign.
        Assert.Contains("""instalments"":[{""instalment_id"":"""",""amount"":50,""expiry_date"":""2024-04-07""},{""instalment_id"":"""",""amount"":50,""expiry_date"":""2024-05-07""},{""instalment_id"":"""",""amount"":20,""expiry_date"":""2024-05-07""}]", sent(0))
        Dim id = CLng(Scalar(db, "SELECT ID_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=101"))
        Dim sale = ServiceSale(id)
        Assert.Equal(1, CInt(Scalar(db, "SELECT Stato_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=101")))
        ' Each instalment the service stored is matched to its row by due date and amount, to
        ' check that the row got the service's id and state 1.
        For Each inst In sale("instalments")
            Dim r = Row("Cd_Transazione=101 AND Scadenza_Pagamento=@p0 AND Costo_Pagamento=@p1", CDate(inst("expiry_date")), CDec(inst("amount")))
            Assert.Equal(CLng(inst("instalment_id")), CLng(r("ID_ServicePay")))
            Assert.Equal(1, CInt(r("Stato_ServicePay")))
        Next
        Assert.Equal(0, CInt(Scalar(db, "SELECT Count(*) FROM wTmp_VenditeIncas")))
        Assert.Equal(0, CInt(Scalar(db, "SELECT Count(ID_ServicePay) FROM Gestione_Pagamenti WHERE Tipo_Scadenza=2 OR Pagato=1")))
    End Sub

    <Fact>
    Public Sub Op10SendsTheSessionsStagedSalesWithASqlLogin()
        Rig()
        Seed("[{'sale_id':900,'sale_status':'ACTIVE','customer_email':'mario@example.it','instalments':[]}]")
        ' Sale 100 is already on the service as sale 900 with state 2.
        AddSale(100, "C1", 2, 900)
        AddSale(101, "C1", 0, 0, 0)
        AddSale(102, "C1", 0, 0, 0)
        ' Staged in session 7 and following sale 100, so sale 101 goes out with 900 as its
        ' previous sale.
        Sql(db, "INSERT INTO wTmp_VenditeIncas (Cd_Transazione, Cd_Intestazione, ID_Sessione) VALUES (101, 100, 7)")
        ' Session 8 is not the one selected, so this row stays staged and unsent (checked below).
        Sql(db, "INSERT INTO wTmp_VenditeIncas (Cd_Transazione, Cd_Intestazione, ID_Sessione) VALUES (102, 0, 8)")

        ' The last argument picks the staging session; "tester secret" is the SQL login the test
        ' name refers to.
        Assert.Equal(0, Run("10 0 0 OP tester secret 7"))

        Dim sent = Received()
        Assert.Single(sent)
        Assert.StartsWith("POST /sale {""previous_sale_id"":900,""replace_sale"":""N"",""replace_sale_send_doc"":""false"",""merchant_code"":""M1""", sent(0))
        Dim id = CLng(Scalar(db, "SELECT ID_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=101"))
        Assert.Equal(900L, CLng(ServiceSale(id)("previous_sale_id")))
        ' With replace_sale "N" the previous sale stays active.
        Assert.Equal("ACTIVE", ServiceSale(900)("sale_status"))
        Assert.Equal(102, CInt(Scalar(db, "SELECT Cd_Transazione FROM wTmp_VenditeIncas")))
        Assert.True(IsDBNull(Scalar(db, "SELECT ID_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=102")))
    End Sub

    <Fact>
    Public Sub Op2CancelsTheSale()
        Rig()
        Seed("[{'sale_id':900,'sale_status':'NEW','instalments':[{'instalment_id':901,'expiry_date':'2024-04-07','instalment_status':'PLANNED'}]}]")
        AddSale(101, "C1", 1, 900, 901)

        Assert.Equal(0, Run("2 101"))

        Assert.Equal({"POST /sale/cancel {""sale_id"":900,""merchant_code"":""M1""}"}, Received())
        ' After a cancel the sale's state is 5, and the service marks the sale CANCELED.
        Assert.Equal(5, CInt(Scalar(db, "SELECT Stato_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=101")))
        Assert.Equal("CANCELED", ServiceSale(900)("sale_status"))
    End Sub

    <Fact>
    Public Sub Op5ClosesTheInstalment()
        Rig()
        Seed("[{'sale_id':900,'sale_status':'NEW','instalments':[{'instalment_id':901,'expiry_date':'2024-04-07','instalment_status':'PLANNED'},{'instalment_id':902,'expiry_date':'2024-05-07','instalment_status':'PLANNED'}]}]")
        AddSale(101, "C1", 1, 900, 901, 902)
        ' The operation takes the instalment's local row ID, not its service id 902.
        Dim second = Row("ID_ServicePay=902")("ID")

        Assert.Equal(0, Run("5 101 " & second))

        Assert.Equal({"POST /instalment/close {""sale_id"":900,""instalment_id"":902,""merchant_code"":""M1""}"}, Received())
        ' Only the named instalment closes, and its row keeps state 1.
        Assert.Equal("PLANNED", ServiceSale(900)("instalments")(0)("instalment_status"))
        Assert.Equal("CLOSED", ServiceSale(900)("instalments")(1)("instalment_status"))
        Assert.Equal(1, CInt(Row("ID_ServicePay=902")("Stato_ServicePay")))
    End Sub

    <Fact>
    Public Sub Op6MarksPaidInstalmentsAndResendsTheChangedSale()
        Rig()
        Seed("[{'sale_id':900,'sale_status':'NEW','instalments':[{'instalment_id':901,'expiry_date':'2024-04-07','instalment_status':'PAID'},{'instalment_id':902,'expiry_date':'2024-05-07','instalment_status':'PLANNED'}]}]")
        AddSale(101, "C1", 1, 900, 901, 902)
        ' Set so the check below can show that the resend clears it.
        Sql(db, "UPDATE Gestione_Vendite SET Data_ServicePay=@p0", Date.Today)

        Assert.Equal(0, Run("6 101 0 OP6"))

        Dim sent = Received()
        Assert.Equal(2, sent.Length)
        ' Op 6 first fetches the sale, then replaces it with replace_sale "Y" carrying only the
        ' instalment still unpaid, so the amount is 50.
        Assert.Equal("GET /sale/900 ", sent(0))
        Assert.StartsWith("POST /sale {""previous_sale_id"":900,""replace_sale"":""Y"",""merchant_code"":""M1""", sent(1))
        Assert.Contains("""sale_amount"":50,""name"":""Mario"",""surname"":""Rossi"",""instalments"":[{""instalment_id"":"""",""amount"":50,""expiry_date"":""2024-05-07""}]}", sent(1))
        Dim paid = Row("ID_ServicePay=901")
        ' The instalment the service reports as PAID becomes paid locally, with state 3, today's
        ' date and the operator given as the run's fourth argument.
        Assert.Equal({True, 3, Date.Today, "OP6"}, {paid("Pagato"), paid("Stato_ServicePay"), CDate(paid("Data_Pagamento")).Date, paid("Codice_Operatore")})
        Dim sale = Sql(db, "SELECT * FROM Gestione_Vendite").Rows(0)
        Dim replacement = ServiceSale(CLng(sale("ID_ServicePay")))
        Assert.Equal(900L, CLng(replacement("previous_sale_id")))
        Assert.Equal(1, CInt(sale("Stato_ServicePay")))
        Assert.True(IsDBNull(sale("Data_ServicePay")))
        Assert.Equal(CLng(replacement("instalments")(0)("instalment_id")), CLng(Row("Scadenza_Pagamento=@p0", New Date(2024, 5, 7))("ID_ServicePay")))
        ' The replaced sale is cancelled on the service.
        Assert.Equal("CANCELED", ServiceSale(900)("sale_status"))
    End Sub

    <Fact>
    Public Sub Op7RefreshesEveryOpenSaleAndCopiesThePaidInstalments()
        Rig()
        Seed(("[{'sale_id':900,'sale_status':'NEW','instalments':[{'instalment_id':901,'expiry_date':'2024-04-07','instalment_status':'PAID'},{'instalment_id':902,'expiry_date':'2024-05-07','instalment_status':'PAID'}]}," &
              "{'sale_id':910,'sale_status':'ACTIVE','instalments':[{'instalment_id':911,'expiry_date':'2024-04-07','instalment_status':'PLANNED'}]}]"))
        AddSale(101, "C1", 1, 900, 901, 902)
        AddSale(102, "C1", 2, 910, 911)
        ' Sale 103 has state 5 and is not fetched, as the two GETs below show.
        AddSale(103, "C1", 5, 920, 921)

        Assert.Equal(0, Run("7"))

        ' Sorted because the order of the requests is not checked.
        Assert.Equal({"GET /sale/900 ", "GET /sale/910 "}, Received().OrderBy(Function(l) l).ToArray())
        ' Sale 101 gets state 4 once the service reports all its instalments PAID, while sale 102,
        ' with one instalment still planned, keeps state 2.
        Assert.Equal(4, CInt(Scalar(db, "SELECT Stato_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=101")))
        Assert.Equal(2, CInt(Scalar(db, "SELECT Stato_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=102")))
        Dim paid = Sql(db, "SELECT ID, Codice_Operatore FROM Gestione_Pagamenti WHERE Pagato=1 AND Stato_ServicePay=3")
        ' Both copied payments carry the collection operator from the settings row, not one given
        ' on the command line.
        Assert.Equal("OPINC OPINC", String.Join(" ", paid.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Codice_Operatore")))))
        Dim ids = Function(t As DataTable) String.Join(",", t.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).OrderBy(Function(i) i))
        Assert.Equal(ids(paid), ids(Sql(db, "SELECT ID FROM wTmp_Scadenze")))
        ' Two paid instalments of 50 give 100 in the due-dates work table.
        Assert.Equal(100D, CDec(Scalar(db, "SELECT SUM(Importo) FROM wTmp_Scadenze")))
        Assert.Equal(0, CInt(Scalar(db, "SELECT Count(*) FROM Gestione_Pagamenti WHERE Cd_Transazione<>101 AND Pagato=1")))
    End Sub

    <Fact>
    Public Sub RefusesToRunWithoutServiceSettings()
        Rig()
        ' Without a URL the run ends with code 255 before sending anything.
        Sql(db, "UPDATE Impostazioni_Funzionamento SET URL_ServicePay=NULL")
        AddSale(101, "C1", 0, 0, 0)

        Assert.Equal(255, Run("1 101"))

        Assert.Contains("Verificare le impostazioni.", Log())
        Assert.Empty(Received())
    End Sub

    ' Answers with success false: a token made with another secret (op 1), an unknown sale (ops 2 and 6); and no answer
    ' at all (op 6, the service stopped).
    <Fact>
    Public Sub ServiceErrorsAreLoggedAndLeaveTheRowsUnchanged()
        Rig()
        AddSale(101, "C1", 0, 0, 0)
        AddSale(102, "C1", 1, 777, 0)
        ' A different secret produces tokens the service rejects.
        Sql(db, "UPDATE Impostazioni_Funzionamento SET SecretKey_ServicePay='FEDCBA9876543210'")

        Assert.Equal(255, Run("1 101"))
        Assert.Contains("Errore: AUTH01 Unauthorized", Log())
        Assert.True(IsDBNull(Scalar(db, "SELECT ID_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=101")))
        Assert.True(IsDBNull(Scalar(db, "SELECT ID_ServicePay FROM Gestione_Pagamenti WHERE Cd_Transazione=101")))
        ' A failed send leaves the sale staged; a successful op 1 empties the table.
        Assert.Equal(101, CInt(Scalar(db, "SELECT Cd_Transazione FROM wTmp_VenditeIncas")))

        Sql(db, "UPDATE Impostazioni_Funzionamento SET SecretKey_ServicePay=@p0", Secret)
        Assert.Equal(255, Run("2 102"))
        Assert.Contains("Errore: SALE04 Sale not found sale 777 is unknown", Log())
        Assert.Equal(1, CInt(Scalar(db, "SELECT Stato_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=102")))
        ' The failed op 1 and this op 2 make the two requests recorded so far.
        Assert.Equal(2, Received().Length)

        Assert.Equal(255, Run("6 102"))
        ' Op 6 fails on its first fetch of sale 777, and the log names the local transaction.
        Assert.Contains("Errore: SALE04 Sale not found sale 777 is unknown - Transazione: 102", Log())
        service.Kill()
        service.WaitForExit()
        Assert.Equal(255, Run("6 102"))
        ' With the service killed, the second op 6 reaches nothing and the count stays at the
        ' three requests from before.
        Assert.Equal(3, Received().Length)
    End Sub

    <Fact>
    Public Sub SaleWithoutEmailIsSkipped()
        Rig()
        AddSale(101, "C2", 0, 0, 0)
        AddSale(102, "C1", 0, 0, 0)
        Sql(db, "INSERT INTO wTmp_VenditeIncas (Cd_Transazione) VALUES (101)")
        Sql(db, "INSERT INTO wTmp_VenditeIncas (Cd_Transazione) VALUES (102)")

        ' One failing sale makes the run end with 255, but the other staged sale is still sent.
        Assert.Equal(255, Run("1 0"))

        Assert.Contains("Indirizzo email mancante per l'utente C2 Bianchi Anna", Log())
        Assert.Single(Received())
        Assert.Contains("""customer_email"":""mario@example.it""", Received()(0))
        Assert.True(IsDBNull(Scalar(db, "SELECT ID_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=101")))
        Assert.False(IsDBNull(Scalar(db, "SELECT ID_ServicePay FROM Gestione_Vendite WHERE Cd_Transazione=102")))
        ' Only the sale that failed stays staged.
        Assert.Equal(101, CInt(Scalar(db, "SELECT Cd_Transazione FROM wTmp_VenditeIncas")))
    End Sub

    ' Sale 602's customer has no first name, its company no merchant, the sale no integrated instalment, and the sale it
    ' follows (600) no service ID: nothing of sale 601 goes with it, nor its own service ID as the previous sale's.
    <Fact>
    Public Sub EachStagedSaleIsSentWithItsOwnValues()
        Rig()
        Sql(db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, EMail) VALUES ('C3', 'Verdi', 'verdi@example.it')")
        AddSale(601, "C1", 0, 0, 0)
        AddSale(600, "C1", 0, 0)
        ' Customer C3 has no first name, and sale 602 has no instalments and a service ID of 650.
        AddSale(602, "C3", 1, 650)
        ' Sale 602 follows sale 600, which has no service ID, so no previous_sale_id is sent.
        Sql(db, "INSERT INTO wTmp_VenditeIncas (Cd_Transazione, Cd_Intestazione) VALUES (601, 0), (602, 600)")
        Sql(db, "INSERT INTO Anagrafica_Intestazioni_FA (Cd_Intestazione) VALUES (2)")
        ' Company 2 has no merchant, which moves every sale except 601 to the fallback merchant
        ' M0.
        Sql(db, "UPDATE Gestione_Vendite SET Cd_Intestazione=2 WHERE Cd_Transazione<>601")

        Assert.Equal(0, Run("1 0"))

        Dim sent = Received()
        Assert.Equal(2, sent.Length)
        ' The second request is sale 602's, sent with the settings' merchant and no
        ' previous_sale_id.
        Assert.StartsWith("POST /sale {""merchant_code"":""M0"",", sent(1))
        Assert.Contains("""sale_amount"":0,""name"":"""",""surname"":""Verdi"",""instalments"":[]", sent(1))
    End Sub

    ' In the program's own culture (it-IT, where amounts are rounded to the cent) a refund of -16.6667 goes out as -16.67.
    <Fact>
    Public Sub NegativeAmountsRoundAwayFromZero()
        Rig()
        AddSale(601, "C1", 0, 0)
        ' A single paid instalment of -16.6667, so it alone makes up the sale amount.
        Sql(db, "INSERT INTO Gestione_Pagamenti (Cd_Transazione, Tipo_Scadenza, Scadenza_Pagamento, Costo_Pagamento, Pagato) VALUES (601, 1, @p0, -16.6667, 1)", New Date(2024, 4, 7))
        Dim locale = Environment.GetEnvironmentVariable("LC_ALL")
        ' The child process inherits LC_ALL, which sets the culture the program formats amounts
        ' in.
        Environment.SetEnvironmentVariable("LC_ALL", "it_IT.UTF-8")
        Try
            Assert.Equal(0, Run("1 601"))
        Finally
            ' Restored so that later runs in the same test process keep their own locale.
            Environment.SetEnvironmentVariable("LC_ALL", locale)
        End Try
        ' The amount is rounded away from zero: -16.6667 becomes -16.67, not -16.66.
        Assert.Contains("""sale_amount"":-16.67,", Received()(0))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If service IsNot Nothing AndAlso Not service.HasExited Then service.Kill()
    End Sub

End Class
