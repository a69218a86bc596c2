' Syncs sales and their instalments between Gestione_Vendite/Gestione_Pagamenti and a remote JSON
' service at BaseUrl, with the work chosen by op. Ops 1 and 10 post new sales. Op 2 posts a sale
' cancel and op 5 an instalment close. Ops 6 and 7 pull remote statuses, then repost flagged sales
' as replacements. Batch cases walk the staging table wTmp_VenditeIncas with one reader while
' other commands on the same dbConnection read and write, and the token built once per call goes
' with every request. Failures are logged to LogFile and make the result -1; otherwise it stays 0.
Imports System.Web.Script.Serialization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    '*** 0 - INIZIO - GESTIONE VENDITE CON ServicePay ***
    Public Function Gestione_ServicePay(ByVal op As Integer, ByVal IDRifTrans As Long, ByVal IDRifRata As Long, ByVal Codice_Operatore As String) As Integer

        '*** Inizializzazione Variabili ***
        Dim cmd As SqlClient.SqlCommand, cmd_ric As SqlClient.SqlCommand, cmd2 As SqlClient.SqlCommand
        Dim ToUnixEpochDate As DateTime, ToDate As DateTime

        Dim adp As SqlClient.SqlDataAdapter
        Dim drT As SqlClient.SqlDataReader, drR As SqlClient.SqlDataReader
        Dim IDRif As Long, IDRifIntr As Long, IDRifR As Long
        Dim Codice_Cliente As String
        Dim Data_Transazione As Date, DesVendita As String, ImportoRata As Decimal, ImportoSaldo As Decimal, Data_Scadenza As Date
        Dim Cognome As String, Nome As String, EMail As String, Cognome_G As String, Nome_G As String
        Dim ID_ServicePay As Long, Stato_ServiceP As Integer, idrataPay As Long
        ' Integrazione gates the send for each sale: it is set True at the start of every staging
        ' row and cleared when the client has no email, which skips building and posting that
        ' sale.
        Dim Integrazione As Boolean
        Dim Timestamp As Long, UrlRichiesta As String
        Dim count As Integer, Totale_Elaborare As Integer, NumRec As Integer
        Dim outcome As String, codice_errore As String, errMsg As String, descrizione_errore As String
        Dim saleid As Long, salestatus As String, risultato_stato As Integer
        Dim instalmentId As Long, instalmentdate_stato As Date, instalment_stato As String
        Dim stato_rata As Integer
        ' Copied before any case runs, so it still holds the entry value of the form-level
        ' Merchant_ServicePay after cases 1, 10, 6 and 7 have overwritten that field with earlier
        ' sales' merchants.
        Dim Merchant_Impostazioni As String = Merchant_ServicePay

        ' Everything runs inside one Try. Any exception stops the whole call, logs the message and
        ' returns -1, such as a cast error from a NULL read without an IsDBNull check or a missing
        ' key in a service reply. Statements already executed are not undone by this handler, so a
        ' batch can stop with some sales updated and the rest still queued.
        Try

            '*** Inizializzazione Comandi ***
            adp = New SqlClient.SqlDataAdapter

            ' Three commands share dbConnection. cmd_ric carries the outer staging-table reader,
            ' cmd runs the per-sale reads and some writes, and cmd2 runs the writes made while a
            ' reader on cmd is open. Running a command while another reader is still open on the
            ' same SqlConnection needs the connection to allow multiple active result sets.
            cmd = New SqlClient.SqlCommand
            cmd_ric = New SqlClient.SqlCommand
            cmd2 = New SqlClient.SqlCommand

            cmd.Connection = dbConnection
            cmd.CommandType = CommandType.Text

            cmd_ric.Connection = dbConnection
            cmd_ric.CommandType = CommandType.Text

            cmd2.Connection = dbConnection
            cmd2.CommandType = CommandType.Text

            '*** Inizializzazione Data Epoch ***
            ToUnixEpochDate = New Date(1970, 1, 1)
            ' Besides feeding the timestamp, ToDate is the time printed at the head of every log
            ' line of this call, so all entries of one call carry the same time however long it
            ' runs; only the Catch handler uses the current time.
            ToDate = Date.Now
            Dim ts As TimeSpan = ToDate.ToUniversalTime - ToUnixEpochDate
            ' This is the number of milliseconds since 1970-01-01 UTC, measured from Date.Now in
            ' UTC; a span of 90 seconds gives 90000. The token built from it is computed once and
            ' reused for every request of this call, so a long batch sends all its requests with
            ' the same timestamp.
            Timestamp = CULng(Math.Round(ts.TotalMilliseconds))

            '*** Calcolo Token di Sicurezza ***
            Token = AES_Encrypt(APIKey_ServicePay & "?" & Timestamp, SecretKey_ServicePay)

            ' Ops 1 and 10, 2 and 5, and 6 and 7 share branches and tell themselves apart by
            ' re-testing op inside. Ops 3, 4, 8 and 9 match empty branches and any other value
            ' matches none, so all of those return 0 after only the setup above.
            Select Case op

                '*** Inserimento di una nuova vendita
                Case 1, 10  '*** 0.3 - Gestione Vendite ***

                    ' Op 1 and op 10 post to the same "sale" endpoint; they differ only in which
                    ' staging rows the loop below reads.
                    UrlRichiesta = BaseUrl & "sale"

                    ' With a non-zero IDRifTrans, every row of wTmp_VenditeIncas is deleted, since
                    ' the DELETE has no WHERE, and the sale number is inserted into
                    ' wTmp_VenditeIncas_SQL. With 0 nothing is cleared, and the loop below works
                    ' on whatever rows wTmp_VenditeIncas already holds. Inside the loop IDRifTrans
                    ' is reassigned from each row, so from there on it names the row being
                    ' processed.
                    If Not Nullo_Vuoto(IDRifTrans) And IDRifTrans <> 0 Then
                        '*** Azzeramento wTmp_VenditeIncas ***
                        strSQL = "DELETE FROM wTmp_VenditeIncas "
                        cmd.CommandText = strSQL
                        NumRec = cmd.ExecuteNonQuery()

                        '*** Inserimento Vendita Interessata da wTmp_VenditeIncas_SQL su wTmp_VenditeIncas ***
                        strSQL = "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione)  SELECT " & Num_SqlQ(IDRifTrans)
                        cmd2.CommandText = strSQL
                        NumRec = cmd2.ExecuteNonQuery()
                    End If

                    ' filtro_common starts as Nothing, which concatenates as an empty string, so
                    ' op 1, or op 10 without a session, reads every staging row; op 10 with
                    ' ID_Sessione 42 appends " WHERE ID_Sessione=42" and reads only that session's
                    ' rows.
                    Dim filtro_common As String
                    If op = 10 And Not Nullo_Vuoto(ID_Sessione) And ID_Sessione <> 0 Then
                        filtro_common = " WHERE ID_Sessione=" & ID_Sessione
                    End If

                    strSQL = "SELECT Cd_Transazione, Cd_Intestazione " &
                            " FROM wTmp_VenditeIncas " & filtro_common
                    cmd_ric.CommandText = strSQL
                    adp.SelectCommand = cmd_ric
                    ' drR stays open for the whole loop while cmd reads and cmd2 writes on the
                    ' same connection, so that connection must allow multiple active result sets.
                    drR = adp.SelectCommand.ExecuteReader
                    ' Each sale starts from the settings' merchant, which a NULL column leaves.
                    Do While drR.Read
                        ' These two columns are read without an IsDBNull check: a NULL in either
                        ' fails the conversion to Long, and the Catch then ends the whole batch
                        ' with -1.
                        IDRifTrans = drR("Cd_Transazione")
                        IDRifIntr = drR("Cd_Intestazione")
                        ' Every per-sale value is reset here so that a sale whose queries return
                        ' no row, or NULL columns, does not inherit the previous sale's name,
                        ' email, amount or service ID; Stato_ServiceP is not reset and keeps the
                        ' last value read.
                        Integrazione = True
                        DesVendita = ""
                        EMail = ""
                        Cognome_G = ""
                        Nome_G = ""
                        Codice_Cliente = ""
                        Data_Transazione = Nothing
                        ID_ServicePay = 0
                        ImportoSaldo = 0
                        Cognome = ""
                        Nome = ""
                        Merchant_ServicePay = Merchant_Impostazioni

                        '*** Lettura Dati della Vendita da Gestione_Vendite ***
                        strSQL = "SELECT Codice_Cliente, Data_Transazione, DesVendita, ID_ServicePay, Stato_ServicePay, Anagrafica_Intestazioni_FA.Merchant_ServicePay " &
                                " FROM Gestione_Vendite INNER JOIN Anagrafica_Intestazioni_FA ON Gestione_Vendite.Cd_Intestazione=Anagrafica_Intestazioni_FA.Cd_Intestazione " &
                                " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                        cmd.CommandText = strSQL
                        adp.SelectCommand = cmd
                        ' The join with Anagrafica_Intestazioni_FA can return several rows. Scalar
                        ' columns then take the last row's value, while DesVendita appends every
                        ' row's text followed by a space, so a single row "Corso A" gives the
                        ' service field "Corso A " with a trailing space.
                        drT = adp.SelectCommand.ExecuteReader
                        Do While drT.Read
                            If Not IsDBNull(drT("Codice_Cliente")) Then
                                Codice_Cliente = drT("Codice_Cliente")
                            End If
                            If Not IsDBNull(drT("Data_Transazione")) Then
                                Data_Transazione = drT("Data_Transazione")
                            End If
                            If Not IsDBNull(drT("DesVendita")) Then
                                DesVendita = DesVendita & drT("DesVendita") & " "
                            End If
                            If Not IsDBNull(drT("ID_ServicePay")) Then
                                ID_ServicePay = drT("ID_ServicePay")
                            End If
                            If Not IsDBNull(drT("Stato_ServicePay")) Then
                                Stato_ServiceP = drT("Stato_ServicePay")
                            End If
                            If Not IsDBNull(drT("Merchant_ServicePay")) Then
                                Merchant_ServicePay = drT("Merchant_ServicePay")
                            End If
                        Loop
                        drT.Close()
                        drT = Nothing

                        '*** Lettura Importo Rata Interessata ***
                        strSQL = " SELECT SUM(Costo_Pagamento) AS Importo" &
                                " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) &
                                " AND Tipo_Integrazione=2"
                        ' Sums Costo_Pagamento over the sale's payment rows whose payment type has
                        ' Tipo_Integrazione 2, paid or not; rows of 100.00 and 50.50 give 150.50.
                        ' With no matching row SUM returns NULL, and ImportoSaldo keeps the 0 set
                        ' above, so sale_amount goes out as the conversion of 0.
                        cmd.CommandText = strSQL
                        adp.SelectCommand = cmd
                        drT = adp.SelectCommand.ExecuteReader
                        Do While drT.Read
                            If Not IsDBNull(drT("Importo")) Then
                                ImportoSaldo = drT("Importo")
                            End If
                        Loop
                        drT.Close()
                        drT = Nothing

                        '*** Lettura Dati dell'Anagrafica Clienti ***
                        strSQL = "SELECT Cognome, Nome, EMail, Cognome_G, Nome_G " &
                                " FROM Anagrafica_Clienti " &
                                " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)
                        ' The client is looked up by the code read from the sale; the email found
                        ' here is what lets the sale be posted, and an empty one stops it just
                        ' below.
                        cmd.CommandText = strSQL
                        adp.SelectCommand = cmd
                        drT = adp.SelectCommand.ExecuteReader
                        Do While drT.Read
                            If Not IsDBNull(drT("Cognome")) Then
                                Cognome = drT("Cognome")
                            End If
                            If Not IsDBNull(drT("Nome")) Then
                                Nome = drT("Nome")
                            End If
                            If Not IsDBNull(drT("EMail")) Then
                                EMail = drT("EMail")
                            End If
                            If Not IsDBNull(drT("Cognome_G")) Then
                                Cognome_G = drT("Cognome_G")
                            End If
                            If Not IsDBNull(drT("Nome_G")) Then
                                Nome_G = drT("Nome_G")
                            End If
                        Loop
                        drT.Close()
                        drT = Nothing

                        ' A missing email is logged, marks the result -1 and clears Integrazione,
                        ' so this sale is skipped but the loop goes on; its staging row is not
                        ' deleted and stays in wTmp_VenditeIncas.
                        If Nullo_Vuoto(EMail) Then
                            WriteToFile(ToDate.ToString & " - Indirizzo email mancante per l'utente " & Codice_Cliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)

                            Gestione_ServicePay = -1
                            Integrazione = False
                        End If

                        ' Cognome_G and Nome_G replace the sent surname and name only when both
                        ' are filled; with just one of them set the Cognome/Nome pair is kept. The
                        ' missing-email log line above is written before this swap, the
                        ' service-error log below after it.
                        If Not Nullo_Vuoto(Cognome_G) And Not Nullo_Vuoto(Nome_G) Then
                            Cognome = Cognome_G
                            Nome = Nome_G
                        End If

                        If Integrazione Then
                            Dim parameters As New JavaScriptSerializer
                            Dim jsonList = New List(Of Dictionary(Of String, Object))
                            Dim jsonDict As Dictionary(Of String, Object) = Nothing

                            jsonDict = New Dictionary(Of String, Object)

                            ' IDRifIntr, taken from the Cd_Intestazione column of the staging row,
                            ' is looked up here as the Cd_Transazione of another sale; with 0 or a
                            ' negative value this block is skipped and no previous_sale_id or
                            ' replace flags are sent.
                            If IDRifIntr > 0 Then
                                ' Resetting ID_ServicePay first keeps the current sale's own
                                ' service ID, read above, from being sent as previous_sale_id when
                                ' this lookup finds no row or a NULL ID.
                                ID_ServicePay = 0
                                strSQL = "SELECT ID_ServicePay, Anagrafica_Intestazioni_FA.Merchant_ServicePay " &
                                        " FROM Gestione_Vendite INNER JOIN Anagrafica_Intestazioni_FA ON Gestione_Vendite.Cd_Intestazione=Anagrafica_Intestazioni_FA.Cd_Intestazione " &
                                        " WHERE Cd_Transazione=" & Num_SqlQ(IDRifIntr)
                                cmd.CommandText = strSQL
                                adp.SelectCommand = cmd
                                drT = adp.SelectCommand.ExecuteReader
                                Do While drT.Read
                                    If Not IsDBNull(drT("ID_ServicePay")) Then
                                        ID_ServicePay = drT("ID_ServicePay")
                                    End If
                                    If Not IsDBNull(drT("Merchant_ServicePay")) Then
                                        Merchant_ServicePay = drT("Merchant_ServicePay")
                                    End If
                                Loop
                                drT.Close()
                                drT = Nothing

                                ' previous_sale_id is sent only when sale IDRifIntr has a service
                                ' ID. Merchant_ServicePay is replaced by the merchant of sale
                                ' IDRifIntr when one is found.
                                If Not Nullo_Vuoto(ID_ServicePay) And ID_ServicePay <> 0 Then
                                    jsonDict.Add("previous_sale_id", ID_ServicePay)
                                    jsonDict.Add("replace_sale", "N")
                                    jsonDict.Add("replace_sale_send_doc", "false")
                                End If
                            End If

                            jsonDict.Add("merchant_code", Merchant_ServicePay)   ' codice univoco di merchant che riflette la specifica posizione commerciale dell'esercente all'interno del progetto
                            jsonDict.Add("customer_email", EMail)    ' email cliente come testo
                            jsonDict.Add("service", DesVendita)
                            ' A sale with no row or a NULL Data_Transazione keeps the Nothing set
                            ' above, which is Date.MinValue, so sale_date goes out as
                            ' "0001-01-01".
                            jsonDict.Add("sale_date", Format(Data_Transazione, "yyyy-MM-dd")) ' data vendita nel formato AAAA-MM-GG
                            jsonDict.Add("sale_amount", Conversione_Euro_Dett(ImportoSaldo, 0))  ' importo vendita rappresentato in centesimi di Euro come Integer
                            jsonDict.Add("name", Nome) ' nome cliente come testo 
                            jsonDict.Add("surname", Cognome) ' cognome cliente come testo   

                            Dim subjsonList = New List(Of Dictionary(Of String, Object))
                            Dim subjsonDict As Dictionary(Of String, Object) = Nothing
                            ' rateInviate maps each sent Gestione_Pagamenti ID to its expiry date.
                            ' The instalments are sent with an empty instalment_id, so the
                            ' returned ones carry no local ID, and this map is the only link back
                            ' to the local rows to update.
                            Dim rateInviate As New Dictionary(Of Long, Date)

                            '*** Riepilogo Pagamenti ***
                            strSQL = " SELECT ID, Scadenza_Pagamento, Costo_Pagamento, ID_ServicePay, Stato_ServicePay " &
                                    " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                    " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) &
                                    " AND Tipo_Integrazione=2" &
                                    " AND Pagato=0" &
                                    " AND Costo_Pagamento>0"
                            ' Only unpaid rows of integration type 2 with a positive cost are
                            ' listed. In this branch the instalments can therefore sum to less
                            ' than sale_amount, which also counts paid rows; in the resend branch
                            ' of ops 6 and 7 both use Pagato=0.
                            cmd.CommandText = strSQL
                            adp.SelectCommand = cmd
                            drT = adp.SelectCommand.ExecuteReader
                            Do While drT.Read

                                ' A NULL column keeps the previous row's value; a NULL ID in
                                ' particular repeats the last IDRif.
                                If Not IsDBNull(drT("ID")) Then
                                    IDRif = drT("ID")
                                End If
                                If Not IsDBNull(drT("Scadenza_Pagamento")) Then
                                    Data_Scadenza = drT("Scadenza_Pagamento")
                                End If
                                If Not IsDBNull(drT("Costo_Pagamento")) Then
                                    ImportoRata = drT("Costo_Pagamento")
                                End If

                                ' These overwrite the sale-level ID_ServicePay and Stato_ServiceP
                                ' with each instalment's values.
                                If Not IsDBNull(drT("ID_ServicePay")) Then
                                    ID_ServicePay = drT("ID_ServicePay")
                                End If

                                If Not IsDBNull(drT("Stato_ServicePay")) Then
                                    Stato_ServiceP = drT("Stato_ServicePay")
                                End If

                                subjsonDict = New Dictionary(Of String, Object)
                                subjsonDict.Add("instalment_id", "")                          ' ID della rata sul Merchant non viene utilizzato
                                subjsonDict.Add("amount", Conversione_Euro_Dett(ImportoRata, 0))   ' importo della rata rappresentato in centesimi di Euro
                                subjsonDict.Add("expiry_date", Format(Data_Scadenza, "yyyy-MM-dd"))  ' data scadenza della rata nel formato AAAA-MM-GG
                                subjsonList.Add(subjsonDict)
                                ' Dictionary.Add throws on a repeated key, so a repeated IDRif
                                ' ends the call in the Catch; equal dates under different IDs are
                                ' allowed.
                                rateInviate.Add(IDRif, Data_Scadenza)

                            Loop
                            drT.Close()
                            drT = Nothing

                            ' The instalments key is always present; with no qualifying rows it is
                            ' serialized as an empty array.
                            jsonDict.Add("instalments", subjsonList) ' la chiave 'instalments' è prevista, nel caso in, cui sia disponibile il piano rate contrattuale dell'operazione   
                            jsonList.Add(jsonDict)

                            ' The serializer is given a one-element list, so it yields "[{...}]";
                            ' the two checks below strip the outer brackets to send a single
                            ' object, e.g. [{"a":1}] becomes {"a":1}. Mid with a length past the
                            ' end just returns the rest of the string.
                            Dim serialized = parameters.Serialize(jsonList)

                            If Microsoft.VisualBasic.Left(serialized, 1) = "[" Then
                                serialized = Mid(serialized, 2, Len(serialized))
                            End If
                            If Microsoft.VisualBasic.Right(serialized, 1) = "]" Then
                                serialized = Mid(serialized, 1, Len(serialized) - 1)
                            End If

                            ' The body is encoded as UTF-8, the default encoding for the
                            ' "application/json" content type passed to SendRequest.
                            Dim byteArray As [Byte]() = System.Text.Encoding.UTF8.GetBytes(serialized)

                            Dim SendRVal As String
                            ' The token computed at the top goes with the request, and the
                            ' returned text is the only result used; a reply that Nullo_Vuoto
                            ' judges empty takes the Else branch, which sets -1 without a log line
                            ' and leaves the staging row.
                            SendRVal = SendRequest(UrlRichiesta, byteArray, "application/json", "POST", Token)

                            If Not Nullo_Vuoto(SendRVal) Then

                                Dim jsonResp = New JavaScriptSerializer
                                ' jsonDecodeList is typed Object, so every chained lookup such as
                                ' ("outcome")("success") is resolved at run time; a reply missing
                                ' a key, or shaped differently, raises and ends the batch in the
                                ' Catch.
                                Dim jsonDecodeList As Object = jsonResp.Deserialize(Of Dictionary(Of String, Object))(SendRVal)

                                ' A JSON boolean becomes "True" or "False" when stored in the
                                ' String outcome. The two Ifs below test it separately, so any
                                ' value other than exactly "False" is handled as success.
                                outcome = jsonDecodeList("outcome")("success")
                                If outcome = "False" Then
                                    codice_errore = jsonDecodeList("outcome")("code")
                                    errMsg = jsonDecodeList("outcome")("message")
                                    descrizione_errore = jsonDecodeList("outcome")("description")

                                    WriteToFile(ToDate.ToString & " - Errore: " & codice_errore & " " & errMsg & " " & descrizione_errore & vbCrLf, LogFile)
                                    WriteToFile(ToDate.ToString & " - Errore sulla vendita " & IDRifTrans & " dell'utente " & Codice_Cliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)
                                    ' The result becomes -1, but the loop moves on to the next
                                    ' sale, and this sale's staging row stays in
                                    ' wTmp_VenditeIncas.
                                    Gestione_ServicePay = -1
                                End If

                                If outcome <> "False" Then
                                    saleid = jsonDecodeList("data")("sale_id")
                                    salestatus = jsonDecodeList("data")("sale_status").ToString
                                    ' Get_Stato_ServicePay is called with 1 for a sale status and
                                    ' with 2 for an instalment status; its numeric result is what
                                    ' gets stored in Stato_ServicePay.
                                    risultato_stato = Get_Stato_ServicePay(1, salestatus)

                                    strSQL = "UPDATE Gestione_Vendite " &
                                            " SET ID_ServicePay=" & Num_SqlQ(saleid) &
                                            ", Stato_ServicePay=" & Num_SqlQ(risultato_stato) &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                    ' The returned sale_id and mapped status are written before
                                    ' the instalments are matched, so if a later instalment update
                                    ' raises, the sale row already holds its new service ID.
                                    cmd2.CommandText = strSQL
                                    NumRec = cmd2.ExecuteNonQuery()

                                    ' An empty instalments array runs this loop zero times; the
                                    ' upper bound is evaluated once, through late binding, before
                                    ' the first pass.
                                    For idxI As Integer = 0 To jsonDecodeList("data")("instalments").Count - 1

                                        instalmentId = jsonDecodeList("data")("instalments")(idxI)("instalment_id")
                                        ' The expiry_date text is converted to Date implicitly and
                                        ' then compared in full with the dates read from the
                                        ' database, so a match needs Scadenza_Pagamento values
                                        ' with no time of day.
                                        instalmentdate_stato = jsonDecodeList("data")("instalments")(idxI)("expiry_date")
                                        instalment_stato = jsonDecodeList("data")("instalments")(idxI)("instalment_status")

                                        stato_rata = Get_Stato_ServicePay(2, instalment_stato)

                                        ' Each returned instalment goes to the first row sent with
                                        ' its expiry date that has none yet, so rows sharing a date
                                        ' get their own IDs and rows not sent keep theirs.
                                        IDRif = rateInviate.FirstOrDefault(Function(r) r.Value = instalmentdate_stato).Key
                                        ' When no sent row has the date, FirstOrDefault returns an
                                        ' empty pair whose Key is 0, so the Remove changes nothing
                                        ' and the UPDATE below looks for ID 0. The UPDATE also
                                        ' checks sale, date and type, so an ID taken from this
                                        ' sale's map can only hit the row it was read from.
                                        rateInviate.Remove(IDRif)
                                        strSQL = "UPDATE Gestione_Pagamenti " &
                                                " SET ID_ServicePay=" & Num_SqlQ(instalmentId) &
                                                ", Stato_ServicePay=" & Num_SqlQ(stato_rata) &
                                                " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                                " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) &
                                                " AND Scadenza_Pagamento=" & Data_SqlQ(instalmentdate_stato) &
                                                " AND Tipo_Integrazione=2 AND ID=" & Num_SqlQ(IDRif)
                                        cmd2.CommandText = strSQL
                                        NumRec = cmd2.ExecuteNonQuery()

                                    Next

                                    ' The staging row is deleted only after a successful reply, so
                                    ' sales that failed on email, a service error or an empty
                                    ' reply remain in wTmp_VenditeIncas.
                                    strSQL = "DELETE FROM wTmp_VenditeIncas " &
                                             " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                    cmd.CommandText = strSQL
                                    NumRec = cmd.ExecuteNonQuery()
                                End If

                            Else
                                Gestione_ServicePay = -1
                            End If

                        End If

                    Loop
                    drR.Close()
                    drR = Nothing


                ' Ops 2 and 5 act on the single sale IDRifTrans and make at most one request.
                ' ID_ServicePay is not reset in this branch and starts at 0 from its declaration,
                ' so a sale with no row or a NULL ID sends sale_id 0.
                Case 2, 5   '*** 0.1 - Cancellazione ID_ServicePay da Gestione_Vendite

                    '*** Lettura ID_ServicePay ***
                    strSQL = "SELECT ID_ServicePay, Anagrafica_Intestazioni_FA.Merchant_ServicePay " &
                            " FROM Gestione_Vendite INNER JOIN Anagrafica_Intestazioni_FA ON Gestione_Vendite.Cd_Intestazione=Anagrafica_Intestazioni_FA.Cd_Intestazione " &
                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                    ' Merchant_ServicePay is overwritten only when the joined merchant is not
                    ' NULL; otherwise the request uses whatever the field held on entry. After
                    ' this branch the field keeps the sale's merchant, as nothing here restores
                    ' Merchant_Impostazioni.
                    cmd.CommandText = strSQL
                    adp.SelectCommand = cmd
                    drT = adp.SelectCommand.ExecuteReader
                    Do While drT.Read
                        If Not IsDBNull(drT("ID_ServicePay")) Then
                            ID_ServicePay = drT("ID_ServicePay")
                        End If
                        If Not IsDBNull(drT("Merchant_ServicePay")) Then
                            Merchant_ServicePay = drT("Merchant_ServicePay")
                        End If
                    Loop
                    drT.Close()
                    drT = Nothing

                    If op = 2 Then
                        '*** Formattazione URL ****
                        UrlRichiesta = BaseUrl & "sale/cancel"
                    ElseIf op = 5 Then
                        ' Only op 5 looks up an instalment's service ID, through the local payment
                        ' row IDRifRata; op 2 sends no instalment field.
                        idrataPay = DLookupQ("ID_ServicePay", "Gestione_Pagamenti", "ID=" & Num_SqlQ(IDRifRata), vbNullString)
                        UrlRichiesta = BaseUrl & "instalment/close"
                    End If

                    '*** Invio Comando ***
                    Dim parameters As New JavaScriptSerializer
                    Dim jsonList = New List(Of Dictionary(Of String, Object))
                    Dim jsonDict As Dictionary(Of String, Object) = Nothing

                    jsonDict = New Dictionary(Of String, Object)
                    If op = 2 Then
                        jsonDict.Add("sale_id", ID_ServicePay)
                        jsonDict.Add("merchant_code", Merchant_ServicePay)
                    ElseIf op = 5 Then
                        jsonDict.Add("sale_id", ID_ServicePay)
                        jsonDict.Add("instalment_id", idrataPay)
                        jsonDict.Add("merchant_code", Merchant_ServicePay)
                    End If
                    jsonList.Add(jsonDict)

                    Dim serialized = parameters.Serialize(jsonList)

                    ' Same bracket stripping as in the sale branch: the one-element list
                    ' serializes as an array, and the body is sent as the single object inside it.
                    If Microsoft.VisualBasic.Left(serialized, 1) = "[" Then
                        serialized = Mid(serialized, 2, Len(serialized))
                    End If
                    If Microsoft.VisualBasic.Right(serialized, 1) = "]" Then
                        serialized = Mid(serialized, 1, Len(serialized) - 1)
                    End If

                    Dim byteArray As [Byte]() = System.Text.Encoding.UTF8.GetBytes(serialized)

                    '*** Invio Richiesta ***
                    Dim SendRVal As String
                    SendRVal = SendRequest(UrlRichiesta, byteArray, "application/json", "POST", Token)

                    If Not Nullo_Vuoto(SendRVal) Then

                        Dim jsonResp = New JavaScriptSerializer
                        Dim jsonDecodeList As Object = jsonResp.Deserialize(Of Dictionary(Of String, Object))(SendRVal)

                        outcome = jsonDecodeList("outcome")("success")
                        If outcome = "False" Then
                            codice_errore = jsonDecodeList("outcome")("code")
                            errMsg = jsonDecodeList("outcome")("message")
                            descrizione_errore = jsonDecodeList("outcome")("description")

                            WriteToFile(ToDate.ToString & " - Errore: " & codice_errore & " " & errMsg & " " & descrizione_errore & vbCrLf, LogFile)

                            If op = 2 Then
                                WriteToFile(ToDate.ToString & " - Errore nell'eliminazione della vendita " & vbCrLf, LogFile)
                            ElseIf op = 5 Then
                                WriteToFile(ToDate.ToString & " - Errore nell'eliminazione della rata " & vbCrLf, LogFile)
                            End If
                            Gestione_ServicePay = -1

                        Else
                            ' Only a successful cancel (op 2) changes local data. Stato_ServicePay
                            ' gets the fixed value 5, not a status from the reply, and since ops 6
                            ' and 7 pick only statuses 1, 2 or 3, a cancelled sale drops out of
                            ' later status runs. A successful instalment close (op 5) writes
                            ' nothing locally.
                            If op = 2 Then
                                risultato_stato = 5

                                strSQL = "UPDATE Gestione_Vendite " &
                                        " SET Stato_ServicePay=" & Num_SqlQ(risultato_stato) &
                                        " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                cmd2.CommandText = strSQL
                                NumRec = cmd2.ExecuteNonQuery()
                            End If

                        End If

                    Else
                        Gestione_ServicePay = -1
                    End If


                Case 4


                ' Ops 6 and 7 run two phases on the staging table. First they read each sale's
                ' status from the service, copy it to Gestione_Vendite and Gestione_Pagamenti and
                ' mark instalments paid. Then they repost, as replacements, the sales whose
                ' Data_ServicePay is set. Op 6 limits both phases to IDRifTrans; op 7 takes every
                ' qualifying sale.
                Case 6, 7 '*** Aggiornamento Stato ***

                    '*** Setting Operatore ***
                    If op = 7 Then
                        ' For op 7 the operator written on paid instalments comes from
                        ' Impostazioni_Funzionamento and overrides the caller's Codice_Operatore;
                        ' op 6 keeps the caller's value.
                        Codice_Operatore = DLookupQ("Codice_Operatore_Incassi", "Impostazioni_Funzionamento", Nothing, Nothing)
                    End If

                    '*** Azzeramento wTmp_VenditeIncas ***
                    strSQL = "DELETE FROM wTmp_VenditeIncas "
                    cmd.CommandText = strSQL
                    NumRec = cmd.ExecuteNonQuery()

                    '*** Inserimento Vendita Interessata da wTmp_VenditeIncas_SQL su wTmp_VenditeIncas ***
                    strSQL = "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione, IDRif, Tipologia) " &
                            " SELECT Cd_Transazione, ID_ServicePay, Stato_ServicePay " &
                            " FROM Gestione_Vendite "
                    ' The copied rows carry the service ID in IDRif and the current local status
                    ' in Tipologia. Only sales already sent (ID_ServicePay not 0) with status 1, 2
                    ' or 3 qualify.
                    If op = 6 Then
                        strSQL = strSQL & " WHERE ID_ServicePay<>0 AND Stato_ServicePay IN (1,2,3) AND Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                    ElseIf op = 7 Then
                        strSQL = strSQL & " WHERE ID_ServicePay<>0 AND Stato_ServicePay IN (1,2,3)"
                    End If
                    cmd.CommandText = strSQL
                    NumRec = cmd.ExecuteNonQuery()

                    '*** Verifica Elementi Totali da Elaborare ***
                    strSQL = "SELECT Count(*) " &
                        " FROM wTmp_VenditeIncas "
                    ' The count drives the progress bar and label; zero is logged, but the method
                    ' still runs both phases.
                    cmd.CommandText = strSQL
                    adp.SelectCommand = cmd
                    drT = adp.SelectCommand.ExecuteReader
                    Do While drT.Read
                        Totale_Elaborare = drT(0)
                    Loop
                    drT.Close()
                    drT = Nothing
                    If Totale_Elaborare = 0 Then
                        WriteToFile(ToDate.ToString & " - Aggiornamento stato: nessuna vendita da elaborare" & vbCrLf, LogFile)
                    End If

                    '*** Inizializzazione ProgressBar ***
                    ProgressBar1.Maximum = Totale_Elaborare
                    ' Maximum is set first, so the range stays valid when Totale_Elaborare is 0.
                    ' Value then goes 1, 2, ... up to the count; with 3 sales the label reads
                    ' "Elaborate vendite: 2 di 3" on the second.
                    ProgressBar1.Minimum = 0
                    ProgressBar1.Value = 0
                    LblMessaggi.Text = ""

                    '*** Verifica Vendite da Elaborare ***
                    count = 1
                    ' Aliasing IDRif and Tipologia back to ID_ServicePay and Stato_ServicePay lets
                    ' the reads below use the sale-table column names.
                    strSQL = " SELECT Cd_Transazione, IDRif AS ID_ServicePay, Tipologia AS Stato_ServicePay " &
                            " FROM wTmp_VenditeIncas "
                    cmd.CommandText = strSQL
                    adp.SelectCommand = cmd
                    drT = adp.SelectCommand.ExecuteReader
                    ' drT on cmd stays open for the whole loop, so every write inside it goes
                    ' through cmd2, and the connection must allow multiple active result sets.
                    Do While drT.Read

                        '*** Visualizzazione Barra di Caricamento ***
                        ProgressBar1.Value = count
                        ProgressBar1.Refresh()
                        LblMessaggi.Text = "Elaborate vendite: " & count & " di " & Totale_Elaborare
                        ' DoEvents repaints the bar and label, and it also runs any other queued
                        ' UI events while this loop is still in progress.
                        Application.DoEvents()

                        ' NULL columns keep the previous sale's values, as in the other loops.
                        If Not IsDBNull(drT("Cd_Transazione")) Then
                            IDRifR = drT("Cd_Transazione")
                        End If

                        If Not IsDBNull(drT("ID_ServicePay")) Then
                            ID_ServicePay = drT("ID_ServicePay")
                        End If
                        If Not IsDBNull(drT("Stato_ServicePay")) Then
                            Stato_ServiceP = drT("Stato_ServicePay")
                        End If
                        Integrazione = False

                        ' The sale is fetched by the service ID in the path: ID 12345 gives
                        ' BaseUrl & "sale/12345", with an empty body since this is a GET.
                        UrlRichiesta = BaseUrl & "sale/" & ID_ServicePay

                        '*** Invio Richiesta ***
                        Dim BodyBytes As [Byte]() = System.Text.Encoding.UTF8.GetBytes("")
                        Dim SendRVal As String
                        SendRVal = SendRequest(UrlRichiesta, BodyBytes, "application/json", "GET", Token)

                        If Not Nullo_Vuoto(SendRVal) Then

                            Dim jsonResp = New JavaScriptSerializer
                            Dim jsonDecodeList As Object = jsonResp.Deserialize(Of Dictionary(Of String, Object))(SendRVal)

                            outcome = jsonDecodeList("outcome")("success")

                            If outcome = "False" Then
                                codice_errore = jsonDecodeList("outcome")("code")
                                errMsg = jsonDecodeList("outcome")("message")
                                descrizione_errore = jsonDecodeList("outcome")("description")

                                ' A failed status read is logged and sets -1, and the loop moves
                                ' on to the next sale.
                                WriteToFile(ToDate.ToString & " - Errore: " & codice_errore & " " & errMsg & " " & descrizione_errore & " - Transazione: " & IDRifR & vbCrLf, LogFile)
                                Gestione_ServicePay = -1
                            Else
                                salestatus = jsonDecodeList("data")("sale_status").ToString
                                risultato_stato = Get_Stato_ServicePay(1, salestatus)

                                '*** Aggiornamento Stato ***
                                If risultato_stato <> Stato_ServiceP Then
                                    '*** Cambiamento Stato ***
                                    strSQL = "UPDATE Gestione_Vendite " &
                                            " SET Stato_ServicePay=" & Num_SqlQ(risultato_stato) &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifR)
                                    ' The sale row is written only when the mapped status differs
                                    ' from the one copied into the staging table, so unchanged
                                    ' sales get no update.
                                    cmd2.CommandText = strSQL
                                    NumRec = cmd2.ExecuteNonQuery()
                                End If

                                ' Returned instalments update local rows by their service ID, not
                                ' by date, because the first send stored each instalment's ID on
                                ' its row.
                                For idxI As Integer = 0 To jsonDecodeList("data")("instalments").Count - 1

                                    instalmentId = jsonDecodeList("data")("instalments")(idxI)("instalment_id")
                                    instalmentdate_stato = jsonDecodeList("data")("instalments")(idxI)("expiry_date")
                                    instalment_stato = jsonDecodeList("data")("instalments")(idxI)("instalment_status")

                                    stato_rata = Get_Stato_ServicePay(2, instalment_stato)

                                    ' Only op 7 collects newly paid rows: an instalment mapped to
                                    ' 3 copies its unpaid rows not yet in status 3 into
                                    ' wTmp_Scadenze. This has to run before the status UPDATE
                                    ' below, which sets those rows to 3 and would leave this
                                    ' filter nothing to find. This method never clears
                                    ' wTmp_Scadenze.
                                    If op = 7 And stato_rata = 3 Then
                                        strSQL = "INSERT INTO wTmp_Scadenze (ID, Importo) " &
                                                " SELECT ID, Costo_Pagamento " &
                                                " FROM Gestione_Pagamenti " &
                                                " WHERE Cd_Transazione=" & Num_SqlQ(IDRifR) &
                                                " AND ID_ServicePay=" & Num_SqlQ(instalmentId) &
                                                " AND Stato_ServicePay<>3" &
                                                " AND Pagato=0"
                                        cmd2.CommandText = strSQL
                                        NumRec = cmd2.ExecuteNonQuery()
                                    End If

                                    '*** Cambiamento Stato ***
                                    strSQL = "UPDATE Gestione_Pagamenti " &
                                            " SET Stato_ServicePay=" & Num_SqlQ(stato_rata) &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifR) &
                                            " AND ID_ServicePay=" & Num_SqlQ(instalmentId) &
                                            " AND Stato_ServicePay<>" & Num_SqlQ(stato_rata)
                                    ' The Stato_ServicePay<> filter leaves rows already in the
                                    ' returned state untouched.
                                    cmd2.CommandText = strSQL
                                    NumRec = cmd2.ExecuteNonQuery()

                                    ' Runs for every returned instalment but only marks rows in
                                    ' status 3 that are still unpaid. The date and time stamped
                                    ' are read now, not the ToDate of the call; an already-paid
                                    ' row is left as it is.
                                    strSQL = "UPDATE Gestione_Pagamenti " &
                                            " SET Pagato=1, Data_Pagamento=" & Data_SqlQ(Date.Now) & ", Ora_Pagamento=" & Ora_SqlG(Date.Now)
                                    ' Without an operator code the Codice_Operatore column keeps
                                    ' its earlier value.
                                    If Not Nullo_Vuoto(Codice_Operatore) Then
                                        strSQL = strSQL & ", Codice_Operatore=" & CChrQ(Codice_Operatore)
                                    End If
                                    strSQL = strSQL & " WHERE Cd_Transazione=" & Num_SqlQ(IDRifR) &
                                            " AND ID_ServicePay=" & Num_SqlQ(instalmentId) &
                                            " AND Stato_ServicePay=3" &
                                            " AND Pagato=0"
                                    cmd2.CommandText = strSQL
                                    NumRec = cmd2.ExecuteNonQuery()

                                Next
                            End If

                        Else
                            Gestione_ServicePay = -1
                        End If
                        ' count also grows for failed sales, so the bar and label stay in step
                        ' with the rows read.
                        count += 1

                    Loop
                    drT.Close()
                    drT = Nothing

                    '*** Azzeramento wTmp_VenditeIncas ***
                    strSQL = "DELETE FROM wTmp_VenditeIncas "
                    ' Phase two starts from an empty staging table, refilled just below.
                    cmd.CommandText = strSQL
                    NumRec = cmd.ExecuteNonQuery()


                    '*** Inserimento Vendita Interessata da wTmp_VenditeIncas_SQL su wTmp_VenditeIncas ***
                    strSQL = "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione, IDRif, Tipologia) " &
                            " SELECT Cd_Transazione, ID_ServicePay, Stato_ServicePay " &
                            " FROM Gestione_Vendite "
                    ' Only sales with Data_ServicePay set are resent. The flag is cleared after a
                    ' successful resend, so each flag causes one replacement; after a failed one
                    ' the sale stays flagged for the next op 6 or 7.
                    If op = 6 Then
                        strSQL = strSQL & " WHERE Stato_ServicePay IN (1,2,3) AND ID_ServicePay<>0 AND Not Data_ServicePay Is Null AND Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                    ElseIf op = 7 Then
                        strSQL = strSQL & " WHERE Stato_ServicePay IN (1,2,3) AND ID_ServicePay<>0 AND Not Data_ServicePay Is Null"
                    End If
                    cmd.CommandText = strSQL
                    NumRec = cmd.ExecuteNonQuery()

                    '*** Verifica Vendite da Elaborare ***
                    strSQL = "SELECT Cd_Transazione " &
                        " FROM wTmp_VenditeIncas "
                    cmd_ric.CommandText = strSQL
                    adp.SelectCommand = cmd_ric
                    drR = adp.SelectCommand.ExecuteReader
                    ' This loop repeats the sale build of ops 1 and 10 with these differences:
                    ' there is no IDRifIntr lookup, the total counts only unpaid rows, and
                    ' previous_sale_id is always the sale's own service ID with replace_sale "Y".
                    ' Cd_Transazione is read without a NULL check here too.
                    Do While drR.Read
                        IDRifTrans = drR("Cd_Transazione")
                        Integrazione = True
                        DesVendita = ""
                        EMail = ""
                        Cognome_G = ""
                        Nome_G = ""
                        Codice_Cliente = ""
                        Data_Transazione = Nothing
                        ID_ServicePay = 0
                        ImportoSaldo = 0
                        Cognome = ""
                        Nome = ""
                        Merchant_ServicePay = Merchant_Impostazioni

                        '*** Lettura Dati della Vendita da Gestione_Vendite ***
                        strSQL = "SELECT Codice_Cliente, Data_Transazione, DesVendita, ID_ServicePay, Stato_ServicePay, Anagrafica_Intestazioni_FA.Merchant_ServicePay " &
                                " FROM Gestione_Vendite INNER JOIN Anagrafica_Intestazioni_FA ON Gestione_Vendite.Cd_Intestazione=Anagrafica_Intestazioni_FA.Cd_Intestazione " &
                                " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                        cmd.CommandText = strSQL
                        adp.SelectCommand = cmd
                        drT = adp.SelectCommand.ExecuteReader
                        Do While drT.Read
                            If Not IsDBNull(drT("Codice_Cliente")) Then
                                Codice_Cliente = drT("Codice_Cliente")
                            End If
                            If Not IsDBNull(drT("Data_Transazione")) Then
                                Data_Transazione = drT("Data_Transazione")
                            End If
                            If Not IsDBNull(drT("DesVendita")) Then
                                DesVendita = DesVendita & drT("DesVendita") & " "
                            End If
                            If Not IsDBNull(drT("ID_ServicePay")) Then
                                ID_ServicePay = drT("ID_ServicePay")
                            End If
                            If Not IsDBNull(drT("Stato_ServicePay")) Then
                                Stato_ServiceP = drT("Stato_ServicePay")
                            End If
                            If Not IsDBNull(drT("Merchant_ServicePay")) Then
                                Merchant_ServicePay = drT("Merchant_ServicePay")
                            End If
                        Loop
                        drT.Close()
                        drT = Nothing

                        '*** Lettura Importo Rata Interessata ***
                        strSQL = " SELECT SUM(Costo_Pagamento) AS Importo" &
                                " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) &
                                " AND Tipo_Integrazione=2" &
                                " AND Pagato=0"
                        ' Summing only unpaid rows makes the replacement sale carry the remaining
                        ' balance: rows of 100.00 paid and 50.00 unpaid give 50.00.
                        cmd.CommandText = strSQL
                        adp.SelectCommand = cmd
                        drT = adp.SelectCommand.ExecuteReader
                        Do While drT.Read
                            If Not IsDBNull(drT("Importo")) Then
                                ImportoSaldo = drT("Importo")
                            End If
                        Loop
                        drT.Close()
                        drT = Nothing

                        '*** Lettura Dati dell'Anagrafica Clienti ***
                        strSQL = "SELECT Cognome, Nome, EMail, Cognome_G, Nome_G " &
                                " FROM Anagrafica_Clienti " &
                                " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)
                        cmd.CommandText = strSQL
                        adp.SelectCommand = cmd
                        drT = adp.SelectCommand.ExecuteReader
                        Do While drT.Read
                            If Not IsDBNull(drT("Cognome")) Then
                                Cognome = drT("Cognome")
                            End If
                            If Not IsDBNull(drT("Nome")) Then
                                Nome = drT("Nome")
                            End If
                            If Not IsDBNull(drT("EMail")) Then
                                EMail = drT("EMail")
                            End If
                            If Not IsDBNull(drT("Cognome_G")) Then
                                Cognome_G = drT("Cognome_G")
                            End If
                            If Not IsDBNull(drT("Nome_G")) Then
                                Nome_G = drT("Nome_G")
                            End If
                        Loop
                        drT.Close()
                        drT = Nothing

                        If Nullo_Vuoto(EMail) Then
                            WriteToFile(ToDate.ToString & " - Indirizzo email mancante per l'utente " & Codice_Cliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)

                            Gestione_ServicePay = -1
                            Integrazione = False
                        End If

                        If Not Nullo_Vuoto(Cognome_G) And Not Nullo_Vuoto(Nome_G) Then
                            Cognome = Cognome_G
                            Nome = Nome_G
                        End If

                        If Integrazione Then
                            Dim parameters As New JavaScriptSerializer
                            Dim jsonList = New List(Of Dictionary(Of String, Object))
                            Dim jsonDict As Dictionary(Of String, Object) = Nothing

                            jsonDict = New Dictionary(Of String, Object)

                            ' ID_ServicePay here is the sale-level value read above; the
                            ' instalment loop below overwrites it only after this Add, so
                            ' previous_sale_id names the service sale being replaced.
                            jsonDict.Add("previous_sale_id", ID_ServicePay)
                            jsonDict.Add("replace_sale", "Y")

                            jsonDict.Add("merchant_code", Merchant_ServicePay)   ' codice univoco di merchant che riflette la specifica posizione commerciale dell'esercente all'interno del progetto
                            jsonDict.Add("customer_email", EMail)    ' email cliente come testo
                            jsonDict.Add("service", DesVendita)
                            jsonDict.Add("sale_date", Format(Data_Transazione, "yyyy-MM-dd")) ' data vendita nel formato AAAA-MM-GG
                            jsonDict.Add("sale_amount", Conversione_Euro_Dett(ImportoSaldo, 0))  ' importo vendita rappresentato in centesimi di Euro come Integer
                            jsonDict.Add("name", Nome) ' nome cliente come testo 
                            jsonDict.Add("surname", Cognome) ' cognome cliente come testo   

                            Dim subjsonList = New List(Of Dictionary(Of String, Object))
                            Dim subjsonDict As Dictionary(Of String, Object) = Nothing
                            Dim rateInviate As New Dictionary(Of Long, Date)

                            '*** Riepilogo Pagamenti ***
                            strSQL = " SELECT ID, Scadenza_Pagamento, Costo_Pagamento, ID_ServicePay, Stato_ServicePay " &
                                    " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                    " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) &
                                    " AND Tipo_Integrazione=2" &
                                    " AND Pagato=0" &
                                    " AND Costo_Pagamento>0"
                            cmd.CommandText = strSQL
                            adp.SelectCommand = cmd
                            drT = adp.SelectCommand.ExecuteReader
                            Do While drT.Read

                                If Not IsDBNull(drT("ID")) Then
                                    IDRif = drT("ID")
                                End If
                                If Not IsDBNull(drT("Scadenza_Pagamento")) Then
                                    Data_Scadenza = drT("Scadenza_Pagamento")
                                End If
                                If Not IsDBNull(drT("Costo_Pagamento")) Then
                                    ImportoRata = drT("Costo_Pagamento")
                                End If

                                If Not IsDBNull(drT("ID_ServicePay")) Then
                                    ID_ServicePay = drT("ID_ServicePay")
                                End If

                                If Not IsDBNull(drT("Stato_ServicePay")) Then
                                    Stato_ServiceP = drT("Stato_ServicePay")
                                End If

                                subjsonDict = New Dictionary(Of String, Object)
                                subjsonDict.Add("instalment_id", "")                          ' ID della rata sul Merchant non viene utilizzato
                                subjsonDict.Add("amount", Conversione_Euro_Dett(ImportoRata, 0))   ' importo della rata rappresentato in centesimi di Euro
                                subjsonDict.Add("expiry_date", Format(Data_Scadenza, "yyyy-MM-dd"))  ' data scadenza della rata nel formato AAAA-MM-GG
                                subjsonList.Add(subjsonDict)
                                rateInviate.Add(IDRif, Data_Scadenza)

                            Loop
                            drT.Close()
                            drT = Nothing

                            jsonDict.Add("instalments", subjsonList) ' la chiave 'instalments' è prevista, nel caso in, cui sia disponibile il piano rate contrattuale dell'operazione   
                            jsonList.Add(jsonDict)

                            Dim serialized = parameters.Serialize(jsonList)

                            If Microsoft.VisualBasic.Left(serialized, 1) = "[" Then
                                serialized = Mid(serialized, 2, Len(serialized))
                            End If
                            If Microsoft.VisualBasic.Right(serialized, 1) = "]" Then
                                serialized = Mid(serialized, 1, Len(serialized) - 1)
                            End If

                            ' The URL is set again here because the status phase left UrlRichiesta
                            ' pointing at "sale/" plus the last service ID fetched.
                            UrlRichiesta = BaseUrl & "sale"

                            Dim byteArray As [Byte]() = System.Text.Encoding.UTF8.GetBytes(serialized)

                            Dim SendRVal As String
                            SendRVal = SendRequest(UrlRichiesta, byteArray, "application/json", "POST", Token)

                            If Not Nullo_Vuoto(SendRVal) Then

                                Dim jsonResp = New JavaScriptSerializer
                                Dim jsonDecodeList As Object = jsonResp.Deserialize(Of Dictionary(Of String, Object))(SendRVal)

                                outcome = jsonDecodeList("outcome")("success")
                                If outcome = "False" Then
                                    codice_errore = jsonDecodeList("outcome")("code")
                                    errMsg = jsonDecodeList("outcome")("message")
                                    descrizione_errore = jsonDecodeList("outcome")("description")

                                    WriteToFile(ToDate.ToString & " - Errore: " & codice_errore & " " & errMsg & " " & descrizione_errore & vbCrLf, LogFile)
                                    WriteToFile(ToDate.ToString & " - Errore sulla vendita " & IDRifTrans & " dell'utente " & Codice_Cliente & " " & Cognome & " " & Nome & vbCrLf, LogFile)
                                    Gestione_ServicePay = -1
                                End If

                                If outcome <> "False" Then
                                    saleid = jsonDecodeList("data")("sale_id")
                                    salestatus = jsonDecodeList("data")("sale_status").ToString
                                    risultato_stato = Get_Stato_ServicePay(1, salestatus)

                                    strSQL = "UPDATE Gestione_Vendite " &
                                            " SET ID_ServicePay=" & Num_SqlQ(saleid) &
                                            ", Stato_ServicePay=" & Num_SqlQ(risultato_stato) &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                    cmd2.CommandText = strSQL
                                    NumRec = cmd2.ExecuteNonQuery()

                                    For idxI As Integer = 0 To jsonDecodeList("data")("instalments").Count - 1

                                        instalmentId = jsonDecodeList("data")("instalments")(idxI)("instalment_id")
                                        instalmentdate_stato = jsonDecodeList("data")("instalments")(idxI)("expiry_date")
                                        instalment_stato = jsonDecodeList("data")("instalments")(idxI)("instalment_status")

                                        stato_rata = Get_Stato_ServicePay(2, instalment_stato)

                                        ' Each returned instalment goes to a row sent with its
                                        ' expiry date, as in the first send.
                                        IDRif = rateInviate.FirstOrDefault(Function(r) r.Value = instalmentdate_stato).Key
                                        rateInviate.Remove(IDRif)
                                        strSQL = "UPDATE Gestione_Pagamenti " &
                                                " SET ID_ServicePay=" & Num_SqlQ(instalmentId) &
                                                ", Stato_ServicePay=" & Num_SqlQ(stato_rata) &
                                                " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                                " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) &
                                                " AND Scadenza_Pagamento=" & Data_SqlQ(instalmentdate_stato) &
                                                " AND Tipo_Integrazione=2 AND ID=" & Num_SqlQ(IDRif)
                                        cmd2.CommandText = strSQL
                                        NumRec = cmd2.ExecuteNonQuery()

                                    Next

                                    strSQL = "DELETE FROM wTmp_VenditeIncas " &
                                             " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                    cmd.CommandText = strSQL
                                    NumRec = cmd.ExecuteNonQuery()

                                    ' Clearing Data_ServicePay ends the sale's eligibility for
                                    ' this phase; it runs only after a successful reply whose
                                    ' sale_id has been stored.
                                    strSQL = "UPDATE Gestione_Vendite " &
                                            " SET Data_ServicePay=Null " &
                                            " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                    ' cmd is free here because the outer reader drR runs on
                                    ' cmd_ric and drT has been closed.
                                    cmd.CommandText = strSQL
                                    NumRec = cmd.ExecuteNonQuery()
                                End If

                            Else
                                Gestione_ServicePay = -1
                            End If

                        End If

                    Loop
                    drR.Close()
                    drR = Nothing

                Case 3, 8, 9

            End Select

        Catch ex As Exception
            ' The log line names the method through reflection and uses the current time rather
            ' than ToDate.
            WriteToFile(DateAndTime.Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod.ToString & ": " & ex.Message & vbCrLf, LogFile)
            Gestione_ServicePay = -1
        End Try

    End Function
    '*** 0 - FINE - GESTIONE VENDITE CON ServicePay ***

End Class
