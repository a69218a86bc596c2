' Synchronises sales and their instalment plans between the local database and a remote payment
' service, and the op code passed to Gestione_ServicePay_old1 picks the job. Op 1 creates new
' sales on the service from the wTmp_VenditeIncas staging table and writes the returned sale and
' instalment ids back. Ops 2, 3 and 5 fetch one sale with GET, change its status or instalment
' list and send the whole sale back with PUT. Ops 6 and 7 poll tracked sales and copy the
' service's states into Gestione_Vendite and Gestione_Pagamenti. Every request in one call carries
' the same Token built at the start, and all SQL runs through three commands on the shared
' dbConnection.
Imports System.Web.Script.Serialization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Ops map as follows: 1 sends new sales, 2 cancels a sale, 3 adds instalment IDRifRata, 5
    ''' cancels one or all open instalments, 6 polls one sale, 7 polls all tracked sales, and 4 does
    ''' nothing. IDRifTrans is the local Cd_Transazione and IDRifRata is a Gestione_Pagamenti ID
    ''' used only by ops 3 and 5. The result is only ever assigned -1, so the function returns 0
    ''' unless some step fails. A -1 set for one sale stays even when later sales succeed.
    ''' </summary>
    Public Function Gestione_ServicePay_old1(ByVal op As Integer, ByVal IDRifTrans As Long, ByVal IDRifRata As Long) As Integer
        Dim flag_new, flag_OK As Boolean
        Dim d1, d2 As Date
        Dim cmd1, cmd2, cmd3 As SqlClient.SqlCommand
        Dim rec0, rec1 As SqlClient.SqlDataReader
        Dim Da As SqlClient.SqlDataAdapter
        Dim Codice_Cliente, CodOP_Incassi, Stato_Pagamento, Stato_Transazione As String
        Dim Cognome_Cliente, Nome_Cliente, EMail_Cliente, DesVendita As String
        Dim Importo, ImportoVendita As Decimal
        Dim DataScad, DataScad_SP, Data_Transazione As Date
        Dim ID_ServicePay, IDRata, IDTrans, response_instalment_id As Long
        Dim NumRec, stt_sp, stt_tras, IDx_trans As Integer
        Dim tot_righe, riga As Integer

        Try
            ' All three commands share dbConnection. cmd1 serves reads, staging and deletes, cmd2
            ' serves the updates, and cmd3 serves only op 1's outer staging read, whose reader
            ' rec0 stays open while cmd1 and cmd2 run.
            Da = New SqlClient.SqlDataAdapter()
            cmd1 = New SqlClient.SqlCommand
            cmd2 = New SqlClient.SqlCommand
            cmd3 = New SqlClient.SqlCommand

            cmd1.Connection = dbConnection
            cmd1.CommandType = CommandType.Text
            cmd2.Connection = dbConnection
            cmd2.CommandType = CommandType.Text
            cmd3.Connection = dbConnection
            cmd3.CommandType = CommandType.Text

            ' d2 is the single clock reading for the whole call. It feeds the token timestamp and
            ' prefixes every log line except the one in the exception handler, so all entries from
            ' one call show the same time.
            d1 = New Date(1970, 1, 1)
            d2 = Date.Now
            Dim intervallo As TimeSpan
            Dim url As String
            intervallo = d2.ToUniversalTime - d1
            Dim Timestamp As Long
            ' Whole milliseconds since 1970-01-01 UTC, counted from Date.Now in UTC. For example,
            ' 2.5 s after that instant gives 2500, so the token is built from "key?2500".
            Timestamp = CULng(Math.Round(intervallo.TotalMilliseconds))
            ' The token is built once per call and passed to every SendRequest below, so a long op
            ' 7 run reuses the timestamp taken at its start.
            Token = AES_Encrypt(APIKey_ServicePay & "?" & Timestamp, SecretKey_ServicePay)

            Select Case op
                Case 1 'incasso
                    ' New sales are created with a POST to BaseUrl plus "sale".
                    url = BaseUrl & "sale"
                    ' When Nullo_Vuoto does not flag IDRifTrans, wTmp_VenditeIncas is emptied and
                    ' that id is written into wTmp_VenditeIncas_SQL. Otherwise the rows already in
                    ' wTmp_VenditeIncas are processed as they stand.
                    If Not Nullo_Vuoto(IDRifTrans) Then
                        'svuotamento tabella di appoggio
                        strSQL = "DELETE FROM wTmp_VenditeIncas "
                        cmd1.CommandText = strSQL
                        NumRec = cmd1.ExecuteNonQuery()
                        strSQL = "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione) " & _
                                 " SELECT " & Num_SqlQ(IDRifTrans)
                        cmd2.CommandText = strSQL
                        NumRec = cmd2.ExecuteNonQuery
                    End If
                    strSQL = "SELECT Cd_Transazione " & _
                            " FROM wTmp_VenditeIncas "
                    cmd3.CommandText = strSQL
                    Da.SelectCommand = cmd3
                    ' rec0 walks the staging rows, one sale per row. A row is deleted only after
                    ' the service accepts its sale, so a skipped or failed sale stays queued for
                    ' the next op 1 run.
                    rec0 = Da.SelectCommand.ExecuteReader
                    Do While rec0.Read
                        IDRifTrans = rec0("Cd_Transazione")
                        ' These fields are reset for each staging row so the previous sale's
                        ' values do not leak into this request. flag_OK drops to False when the
                        ' sale must be skipped.
                        flag_OK = True
                        Codice_Cliente = ""
                        Data_Transazione = Nothing
                        DesVendita = ""
                        ImportoVendita = 0
                        Cognome_Cliente = ""
                        Nome_Cliente = ""
                        EMail_Cliente = ""
                        ' If several rows match, each field keeps the last non-null value, while
                        ' descriptions are joined with a trailing space: "A" and "B" give "A B ".
                        ' If no row matches, Data_Transazione stays at the Date default and
                        ' sale_date is sent in its yyyy-MM-dd form.
                        strSQL = "SELECT Codice_Cliente, Data_Transazione, DesVendita, ID_ServicePay, Stato_ServicePay " &
                                 " FROM Gestione_Vendite " &
                                 " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                        'registro detail 1
                        cmd1.CommandText = strSQL
                        Da.SelectCommand = cmd1
                        rec1 = Da.SelectCommand.ExecuteReader
                        Do While rec1.Read
                            If Not IsDBNull(rec1("Codice_Cliente")) Then
                                Codice_Cliente = rec1("Codice_Cliente")
                            End If
                            If Not IsDBNull(rec1("Data_Transazione")) Then
                                Data_Transazione = rec1("Data_Transazione")
                            End If
                            If Not IsDBNull(rec1("DesVendita")) Then
                                DesVendita &= rec1("DesVendita") & " "
                            End If
                            If Not IsDBNull(rec1("ID_ServicePay")) Then
                                ID_ServicePay = rec1("ID_ServicePay")
                            End If
                            If Not IsDBNull(rec1("Stato_ServicePay")) Then
                                stt_sp = rec1("Stato_ServicePay")
                            End If
                        Loop
                        rec1.Close()
                        rec1 = Nothing
                        ' The sale amount is the sum of all integrated instalments, paid or not,
                        ' while only unpaid ones with a positive cost are sent below. For example,
                        ' 100 paid plus 50 and 50 open gives sale_amount 200 and two instalments
                        ' of 50. If nothing matches, SUM is NULL and ImportoVendita stays 0.
                        strSQL = " SELECT SUM(Costo_Pagamento) AS Importo" &
                                 " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                 " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) &
                                 " AND Tipo_Integrazione=2"
                        cmd1.CommandText = strSQL
                        Da.SelectCommand = cmd1
                        rec1 = Da.SelectCommand.ExecuteReader
                        Do While rec1.Read
                            If Not IsDBNull(rec1("Importo")) Then
                                ImportoVendita = rec1("Importo")
                            End If
                        Loop
                        rec1.Close()
                        rec1 = Nothing
                        'estraggo i dati dell'utente
                        strSQL = "SELECT Cognome, Nome, EMail " & _
                                 " FROM Anagrafica_Clienti " & _
                                 " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)
                        ' When no customer row matches, the names and email stay empty, and the
                        ' email check below then skips the sale.
                        cmd1.CommandText = strSQL
                        Da.SelectCommand = cmd1
                        rec1 = Da.SelectCommand.ExecuteReader
                        Do While rec1.Read
                            If Not IsDBNull(rec1("Cognome")) Then
                                Cognome_Cliente = rec1("Cognome")
                            End If
                            If Not IsDBNull(rec1("Nome")) Then
                                Nome_Cliente = rec1("Nome")
                            End If
                            If Not IsDBNull(rec1("EMail")) Then
                                EMail_Cliente = rec1("EMail")
                            End If
                        Loop
                        rec1.Close()
                        rec1 = Nothing
                        ' A sale without a customer email is logged and marks the call -1. It is
                        ' not sent, and its staging row is left in place.
                        If Nullo_Vuoto(EMail_Cliente) Then
                            'l'utente non ha indirizzo email
                            WriteToFile(d2.ToString & " - Indirizzo email mancante per l'utente " & Codice_Cliente & " " & Cognome_Cliente & " " & Nome_Cliente & ControlChars.NewLine, LogFile)
                            Gestione_ServicePay_old1 = -1
                            flag_OK = False
                        End If
                        If flag_OK Then
                            'la vendita non esiste su Servicepay
                            Dim jsonSerialiser As New JavaScriptSerializer()
                            Dim jsonArray As New List(Of Dictionary(Of String, Object))()
                            Dim objRecord As Dictionary(Of String, Object)
                            objRecord = New Dictionary(Of String, Object)()
                            objRecord.Add("sale_id", "")
                            objRecord.Add("merchant_code", Merchant_ServicePay)
                            objRecord.Add("customer_email", EMail_Cliente)
                            objRecord.Add("service", DesVendita)
                            objRecord.Add("sale_date", Format(Data_Transazione, "yyyy-MM-dd"))
                            objRecord.Add("sale_amount", Conversione_Euro_Dett(ImportoVendita, 0))
                            objRecord.Add("currency", "EUR")
                            objRecord.Add("name", Nome_Cliente)
                            objRecord.Add("surname", Cognome_Cliente)
                            objRecord.Add("sale_status", "NEW")
                            objRecord.Add("payment_type", "RATEIZZATO")
                            'Create an array object 
                            Dim jsonArraySA As New List(Of Dictionary(Of String, Object))()
                            Dim objRecordSA As Dictionary(Of String, Object) = Nothing
                            ' rateInviate maps each sent instalment's local ID to its expiry date,
                            ' so the instalment ids in the reply can be matched back to local rows
                            ' by date.
                            Dim rateInviate As New Dictionary(Of Long, Date)
                            'lista delle scadenze non ancora pagate di questa vendita
                            strSQL = " SELECT ID, Scadenza_Pagamento, Costo_Pagamento, ID_ServicePay, Stato_ServicePay " &
                                     " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                     " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) &
                                     " AND Tipo_Integrazione=2 AND Pagato=0 AND Costo_Pagamento>0"
                            ' Inside the loop the variables are not reset, so a NULL column
                            ' repeats the previous row's value. A repeated ID would make
                            ' rateInviate.Add throw, which ends the call through the handler with
                            ' -1.
                            cmd1.CommandText = strSQL
                            Da.SelectCommand = cmd1
                            rec1 = Da.SelectCommand.ExecuteReader
                            Do While rec1.Read
                                If Not IsDBNull(rec1("ID")) Then
                                    IDRata = rec1("ID")
                                End If
                                If Not IsDBNull(rec1("Scadenza_Pagamento")) Then
                                    DataScad = rec1("Scadenza_Pagamento")
                                End If
                                If Not IsDBNull(rec1("Costo_Pagamento")) Then
                                    Importo = rec1("Costo_Pagamento")
                                End If
                                If Not IsDBNull(rec1("ID_ServicePay")) Then
                                    ID_ServicePay = rec1("ID_ServicePay")
                                End If
                                If Not IsDBNull(rec1("Stato_ServicePay")) Then
                                    stt_sp = rec1("Stato_ServicePay")
                                End If
                                ' Each instalment is sent with an empty instalment_id and status
                                ' PLANNED. Its amount goes through Conversione_Euro_Dett and its
                                ' expiry is formatted as yyyy-MM-dd.
                                objRecordSA = New Dictionary(Of String, Object)()
                                objRecordSA.Add("instalment_id", "")
                                objRecordSA.Add("amount", Conversione_Euro_Dett(Importo, 0))
                                objRecordSA.Add("expiry_date", Format(DataScad, "yyyy-MM-dd"))
                                objRecordSA.Add("instalment_status", "PLANNED")
                                'Save the JSON array  
                                jsonArraySA.Add(objRecordSA)
                                rateInviate.Add(IDRata, DataScad)
                            Loop
                            rec1.Close()
                            rec1 = Nothing
                            'rateizzazione
                            objRecord.Add("instalments", jsonArraySA)
                            'Save the JSON array  
                            jsonArray.Add(objRecord)
                            ' The serializer returns a one-element array, and the first and last
                            ' characters are cut so that one object is posted: [{...}] becomes
                            ' {...}. Mid from position 2 with length Len simply runs to the end of
                            ' the string.
                            Dim json_body2 As String = jsonSerialiser.Serialize(jsonArray)
                            If Strings.Left(json_body2, 1) = "[" Then
                                json_body2 = Mid(json_body2, 2, Len(json_body2))
                            End If
                            If Strings.Right(json_body2, 1) = "]" Then
                                json_body2 = Mid(json_body2, 1, Len(json_body2) - 1)
                            End If
                            ' The JSON text is encoded as UTF-8 bytes and sent with content type
                            ' application/json.
                            Dim _body As Byte() = System.Text.Encoding.UTF8.GetBytes(json_body2)
                            Dim _resp As String = SendRequest(url, _body, "application/json", "POST", Token)
                            ' An empty reply marks -1 and leaves the staging row for a later run.
                            If Not Nullo_Vuoto(_resp) Then
                                Dim ser = New JavaScriptSerializer()
                                Dim dynObj As Object = ser.Deserialize(Of Dictionary(Of String, Object))(_resp)
                                ' JavaScriptSerializer turns a JSON false into a Boolean, and CStr
                                ' of that gives "False". Any other value counts as acceptance. A
                                ' reply with no outcome key throws and reaches the handler.
                                Dim risultato As String = CStr(dynObj("outcome")("success"))
                                If risultato = "False" Then
                                    Dim response_code As String = CStr(dynObj("outcome")("code"))
                                    Dim response_message As String = CStr(dynObj("outcome")("message"))
                                    Dim response_description As String = CStr(dynObj("outcome")("description"))
                                    WriteToFile(d2.ToString & " - Errore: " & response_code & " " & response_message & " " & response_description & ControlChars.NewLine, LogFile)
                                    WriteToFile(d2.ToString & " - Errore sulla vendita " & IDRifTrans & " dell'utente " & Codice_Cliente & " " & Cognome_Cliente & " " & Nome_Cliente & ControlChars.NewLine, LogFile)
                                    Gestione_ServicePay_old1 = -1
                                End If
                                If risultato <> "False" Then
                                    ' On acceptance, the service's sale id and the local state
                                    ' code from Get_Stato_ServicePay(1, ...) are stored on the
                                    ' sale. Ops 2 to 7 later address the sale through this
                                    ' ID_ServicePay.
                                    Dim response_sale_id As Long = CLng(dynObj("data")("sale_id"))
                                    Dim response_sale_status As String = dynObj("data")("sale_status").ToString()
                                    stt_tras = Get_Stato_ServicePay(1, response_sale_status)
                                    strSQL = "UPDATE Gestione_Vendite " & _
                                             " SET ID_ServicePay=" & Num_SqlQ(response_sale_id) & _
                                             ", Stato_ServicePay=" & Num_SqlQ(stt_tras) & _
                                             " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                    cmd2.CommandText = strSQL
                                    NumRec = cmd2.ExecuteNonQuery()
                                    ' Each returned instalment goes to the first row sent with its
                                    ' expiry date that has none yet, so rows sharing a date get
                                    ' their own ids and rows not sent keep theirs.
                                    For IDx_trans = 0 To dynObj("data")("instalments").count - 1
                                        response_instalment_id = CLng(dynObj("data")("instalments")(IDx_trans)("instalment_id"))
                                        DataScad_SP = CDate(dynObj("data")("instalments")(IDx_trans)("expiry_date"))
                                        Stato_Pagamento = dynObj("data")("instalments")(IDx_trans)("instalment_status")
                                        stt_tras = Get_Stato_ServicePay(2, Stato_Pagamento)
                                        ' If no sent row has this date, FirstOrDefault yields a
                                        ' default pair whose Key is 0. Remove(0) then does nothing
                                        ' and the UPDATE below looks for ID 0.
                                        IDRata = rateInviate.FirstOrDefault(Function(r) r.Value = DataScad_SP).Key
                                        rateInviate.Remove(IDRata)
                                        ' The UPDATE requires the transaction, the date, the
                                        ' integration type and the chosen ID together, so a
                                        ' returned instalment can only land on a row just sent for
                                        ' this sale.
                                        strSQL = "UPDATE Gestione_Pagamenti " & _
                                                 " SET ID_ServicePay=" & Num_SqlQ(response_instalment_id) & _
                                                 ", Stato_ServicePay=" & Num_SqlQ(stt_tras) & _
                                                 " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " &
                                                 " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) &
                                                 " AND Scadenza_Pagamento=" & Data_SqlQ(DataScad_SP) &
                                                 " AND Tipo_Integrazione=2 AND ID=" & Num_SqlQ(IDRata)
                                        cmd2.CommandText = strSQL
                                        NumRec = cmd2.ExecuteNonQuery()
                                    Next
                                    ' The sale leaves the staging queue only here, after its sale
                                    ' and instalment ids have been written back.
                                    strSQL = "DELETE FROM wTmp_VenditeIncas " & _
                                             " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                                    cmd1.CommandText = strSQL
                                    NumRec = cmd1.ExecuteNonQuery()
                                End If
                            Else
                                Gestione_ServicePay_old1 = -1
                            End If
                        End If
                    Loop
                    rec0.Close()
                    rec0 = Nothing

                ' Ops 2, 3 and 5 read the current sale from the service and rebuild the full body
                ' from that reply. They change only the sale status or the instalment list, then
                ' send the whole sale back with PUT.
                Case 2, 3, 5 'cancellazione vendita, nuova scadenza, cancellazione scadenza
                    'recupero id vendita su Servicepay
                    ID_ServicePay = DLookupQ("ID_ServicePay", "Gestione_Vendite", "Cd_Transazione=" & Num_SqlQ(IDRifTrans), Nothing)
                    url = BaseUrl & "sale/" & ID_ServicePay
                    Dim _body As Byte() = System.Text.Encoding.UTF8.GetBytes("")
                    Dim _resp As String = SendRequest(url, _body, "application/json", "GET", Token)
                    If Not Nullo_Vuoto(_resp) Then
                        Dim ser = New JavaScriptSerializer()
                        Dim dynObj As Object = ser.Deserialize(Of Dictionary(Of String, Object))(_resp)
                        Dim risultato As String = CStr(dynObj("outcome")("success"))
                        If risultato = "False" Then
                            Dim response_code As String = CStr(dynObj("outcome")("code"))
                            Dim response_message As String = CStr(dynObj("outcome")("message"))
                            Dim response_description As String = CStr(dynObj("outcome")("description"))
                            WriteToFile(d2.ToString & " - Errore: " & response_code & " " & response_message & " " & response_description & " - Transazione: " & IDRifTrans & ControlChars.NewLine, LogFile)
                            Gestione_ServicePay_old1 = -1
                        Else
                            'cambio stato
                            Dim jsonSerialiser As New JavaScriptSerializer()
                            Dim jsonArray As New List(Of Dictionary(Of String, Object))()
                            Dim objRecord As Dictionary(Of String, Object)
                            objRecord = New Dictionary(Of String, Object)()
                            ' Header fields are copied unchanged from the GET reply, so the PUT
                            ' restates the sale as the service holds it and differs only in
                            ' sale_status or instalments.
                            objRecord.Add("sale_id", dynObj("data")("sale_id"))
                            objRecord.Add("merchant_code", Merchant_ServicePay)
                            objRecord.Add("customer_email", dynObj("data")("customer_email"))
                            objRecord.Add("service", dynObj("data")("service"))
                            objRecord.Add("sale_date", dynObj("data")("sale_date"))
                            objRecord.Add("sale_amount", dynObj("data")("sale_amount"))
                            objRecord.Add("currency", dynObj("data")("currency"))
                            objRecord.Add("name", dynObj("data")("name"))
                            objRecord.Add("surname", dynObj("data")("surname"))
                            ' Op 2 cancels the whole sale, while ops 3 and 5 keep its current
                            ' status.
                            If op = 2 Then
                                objRecord.Add("sale_status", "CANCELED")
                            Else
                                objRecord.Add("sale_status", dynObj("data")("sale_status"))
                            End If
                            ' A null payment_type in the reply is replaced by RATEIZZATO. A reply
                            ' missing that key entirely throws instead.
                            If IsNothing(dynObj("data")("payment_type")) Then
                                objRecord.Add("payment_type", "RATEIZZATO")
                            Else
                                objRecord.Add("payment_type", dynObj("data")("payment_type"))
                            End If
                            'Create an array object 
                            Dim jsonArraySA As New List(Of Dictionary(Of String, Object))()
                            Dim objRecordSA As Dictionary(Of String, Object) = Nothing
                            ' Every instalment the service holds is resent with its own id, amount
                            ' and expiry, so the PUT keeps the full plan and only the statuses
                            ' chosen below can change.
                            For IDx_trans = 0 To dynObj("data")("instalments").count - 1
                                objRecordSA = New Dictionary(Of String, Object)()
                                objRecordSA.Add("instalment_id", dynObj("data")("instalments")(IDx_trans)("instalment_id"))
                                objRecordSA.Add("amount", dynObj("data")("instalments")(IDx_trans)("amount"))
                                objRecordSA.Add("expiry_date", dynObj("data")("instalments")(IDx_trans)("expiry_date"))
                                'imposto lo stato
                                'lo stato delle scadenze a banca deve essere CANCELED
                                If op = 5 Then
                                    'il ServicePay ID della scadenza da cancellare deve corrispondere
                                    'a quello memorizzato sul DB
                                    If IDRifRata Then
                                        'id servicepay scadenza su DB
                                        ID_ServicePay = DLookupQ("ID_ServicePay", "Gestione_Pagamenti", "ID=" & Num_SqlQ(IDRifRata), Nothing)
                                        If ID_ServicePay = CLng(dynObj("data")("instalments")(IDx_trans)("instalment_id")) Then
                                            objRecordSA.Add("instalment_status", "CANCELED")
                                        Else
                                            objRecordSA.Add("instalment_status", dynObj("data")("instalments")(IDx_trans)("instalment_status"))
                                        End If
                                    Else
                                        ' With IDRifRata at 0, every instalment still open is
                                        ' cancelled. For example, PLANNED, PAID and CLOSED are
                                        ' sent as CANCELED, PAID and CLOSED.
                                        Stato_Pagamento = dynObj("data")("instalments")(IDx_trans)("instalment_status").ToString()
                                        'lo stato della scadenza deve essere pagata oppure inviata a banca
                                        If Stato_Pagamento <> "PAID" And Stato_Pagamento <> "CLOSED" And Stato_Pagamento <> "CANCELED" Then
                                            objRecordSA.Add("instalment_status", "CANCELED")
                                        Else
                                            objRecordSA.Add("instalment_status", Stato_Pagamento)
                                        End If
                                    End If
                                Else
                                    ' Ops 2 and 3 resend each instalment's status unchanged.
                                    objRecordSA.Add("instalment_status", dynObj("data")("instalments")(IDx_trans)("instalment_status"))
                                End If
                                'Save the JSON array  
                                jsonArraySA.Add(objRecordSA)
                            Next
                            ' Op 3 appends the local row IDRifRata after all existing instalments,
                            ' as a new PLANNED instalment with an empty id for the service to
                            ' assign.
                            If op = 3 Then
                                'aggiungo la nuova scadenza
                                'estraggo i dati della scadenza da inviare
                                strSQL = "SELECT Scadenza_Pagamento, Costo_Pagamento " & _
                                         " FROM Gestione_Pagamenti " & _
                                         " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) & _
                                         " AND ID=" & Num_SqlQ(IDRifRata)
                                ' If no row matches, DataScad and Importo keep their declared
                                ' defaults, so the appended instalment carries amount 0 and the
                                ' Date default as its expiry.
                                cmd1.CommandText = strSQL
                                Da.SelectCommand = cmd1
                                rec1 = Da.SelectCommand.ExecuteReader
                                Do While rec1.Read
                                    If Not IsDBNull(rec1("Scadenza_Pagamento")) Then
                                        DataScad = rec1("Scadenza_Pagamento")
                                    End If
                                    If Not IsDBNull(rec1("Costo_Pagamento")) Then
                                        Importo = rec1("Costo_Pagamento")
                                    End If
                                Loop
                                rec1.Close()
                                rec1 = Nothing
                                objRecordSA = New Dictionary(Of String, Object)()
                                objRecordSA.Add("instalment_id", "")
                                objRecordSA.Add("amount", Conversione_Euro_Dett(Importo, 0))
                                objRecordSA.Add("expiry_date", Format(DataScad, "yyyy-MM-dd"))
                                objRecordSA.Add("instalment_status", "PLANNED")
                                'Save the JSON array  
                                jsonArraySA.Add(objRecordSA)
                            End If
                            'rateizzazione
                            objRecord.Add("instalments", jsonArraySA)
                            'Save the JSON array  
                            jsonArray.Add(objRecord)
                            ' The same bracket trimming as in op 1 makes the PUT carry a single
                            ' sale object.
                            Dim json_body2 As String = jsonSerialiser.Serialize(jsonArray)
                            If Strings.Left(json_body2, 1) = "[" Then
                                json_body2 = Mid(json_body2, 2, Len(json_body2))
                            End If
                            If Strings.Right(json_body2, 1) = "]" Then
                                json_body2 = Mid(json_body2, 1, Len(json_body2) - 1)
                            End If
                            _body = System.Text.Encoding.UTF8.GetBytes(json_body2)
                            url = BaseUrl & "sale"
                            ' The PUT goes to BaseUrl plus "sale"; the sale itself is identified
                            ' by the sale_id copied into the body.
                            _resp = SendRequest(url, _body, "application/json", "PUT", Token)
                            If Not Nullo_Vuoto(_resp) Then
                                dynObj = ser.Deserialize(Of Dictionary(Of String, Object))(_resp)
                                risultato = CStr(dynObj("outcome")("success"))
                                If risultato = "False" Then
                                    Dim response_code As String = CStr(dynObj("outcome")("code"))
                                    Dim response_message As String = CStr(dynObj("outcome")("message"))
                                    Dim response_description As String = CStr(dynObj("outcome")("description"))
                                    WriteToFile(d2.ToString & " - Errore: " & response_code & " " & response_message & " " & response_description & ControlChars.NewLine, LogFile)
                                    Gestione_ServicePay_old1 = -1
                                Else
                                    ' The Stato_ServicePay<> condition means the sale's state is
                                    ' rewritten only when the new code differs from the stored
                                    ' one.
                                    Dim response_sale_id As Long = CLng(dynObj("data")("sale_id"))
                                    Dim response_sale_status As String = dynObj("data")("sale_status").ToString()
                                    stt_tras = Get_Stato_ServicePay(1, response_sale_status)
                                    strSQL = "UPDATE Gestione_Vendite " & _
                                             " SET Stato_ServicePay=" & Num_SqlQ(stt_tras) & _
                                             " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) & _
                                             " AND Stato_ServicePay<>" & Num_SqlQ(stt_tras)
                                    cmd2.CommandText = strSQL
                                    NumRec = cmd2.ExecuteNonQuery()
                                    ' After an instalment is added, its remote id is found by
                                    ' matching the local row's expiry date against PLANNED
                                    ' instalments in the reply. If several PLANNED instalments
                                    ' share that date, each UPDATE overwrites the last, so the row
                                    ' ends with the id of the last one listed.
                                    If op = 3 Then
                                        'ricerco la data della scadenza
                                        DataScad = DLookupQ("Scadenza_Pagamento", "Gestione_Pagamenti", "ID=" & Num_SqlQ(IDRifRata), Nothing)
                                        For IDx_trans = 0 To dynObj("data")("instalments").count - 1
                                            response_instalment_id = CLng(dynObj("data")("instalments")(IDx_trans)("instalment_id"))
                                            DataScad_SP = CDate(dynObj("data")("instalments")(IDx_trans)("expiry_date"))
                                            Stato_Pagamento = dynObj("data")("instalments")(IDx_trans)("instalment_status")
                                            If Stato_Pagamento = "PLANNED" Then
                                                stt_tras = Get_Stato_ServicePay(2, Stato_Pagamento)
                                                ' The reply's expiry is parsed with CDate before it
                                                ' is compared with the stored Scadenza_Pagamento, so
                                                ' only an equal parsed date updates the row
                                                ' IDRifRata.
                                                If DataScad = CDate(dynObj("data")("instalments")(IDx_trans)("expiry_date")) Then
                                                    strSQL = "UPDATE Gestione_Pagamenti " & _
                                                             " SET ID_ServicePay=" & Num_SqlQ(response_instalment_id) & _
                                                             ", Stato_ServicePay=" & Num_SqlQ(stt_tras) & _
                                                             " WHERE Cd_Transazione=" & Num_SqlQ(IDRifTrans) & _
                                                             " AND ID=" & Num_SqlQ(IDRifRata)
                                                    cmd2.CommandText = strSQL
                                                    NumRec = cmd2.ExecuteNonQuery()
                                                End If
                                            End If
                                        Next

                                    End If
                                End If
                            Else
                                Gestione_ServicePay_old1 = -1
                            End If
                        End If
                    Else
                        Gestione_ServicePay_old1 = -1
                    End If

                ' Op 4 neither calls the service nor assigns a result, so it returns 0.
                Case 4 'aggiornamento stato transazione

                Case 6, 7 'stato transazioni/rateizzazioni

                    ' When an operator code is configured, it is later written on instalments that
                    ' this poll marks as paid.
                    CodOP_Incassi = DLookupQ("Codice_Operatore_Incassi", "Impostazioni_Funzionamento", Nothing, Nothing)
                    'svuotamento tabella di appoggio
                    strSQL = "DELETE FROM wTmp_VenditeIncas "
                    ' The staging table is rebuilt for every poll, so rows left in
                    ' wTmp_VenditeIncas by an earlier op 1 run are discarded here.
                    cmd1.CommandText = strSQL
                    NumRec = cmd1.ExecuteNonQuery
                    'in tabella di appoggio metto tutte le vendite 
                    'che possono cambiare stato con stato invariato
                    strSQL = "INSERT INTO wTmp_VenditeIncas_SQL (Cd_Transazione, IDRif, Tipologia) " & _
                             " SELECT Cd_Transazione, ID_ServicePay, Stato_ServicePay " & _
                             " FROM Gestione_Vendite "
                    ' Only sales that already have a remote id and a state code of 1, 2 or 3 are
                    ' polled: op 6 narrows this to IDRifTrans, and op 7 takes them all. IDRif
                    ' holds the remote id and Tipologia holds the state code.
                    If op = 6 Then
                        'singola transazione
                        strSQL &= " WHERE ID_ServicePay<>0 AND Stato_ServicePay IN (1,2,3) AND Cd_Transazione=" & Num_SqlQ(IDRifTrans)
                    ElseIf op = 7 Then
                        strSQL &= " WHERE ID_ServicePay<>0 AND Stato_ServicePay IN (1,2,3)"
                    End If
                    cmd1.CommandText = strSQL
                    NumRec = cmd1.ExecuteNonQuery
                    'estrazione dei record elaborabili
                    strSQL = "SELECT Count(*) " & _
                             " FROM wTmp_VenditeIncas "
                    ' The count sizes the progress bar. With no rows, the call logs that fact and
                    ' returns 0 before the bar is touched.
                    cmd1.CommandText = strSQL
                    Da.SelectCommand = cmd1
                    rec1 = Da.SelectCommand.ExecuteReader
                    Do While rec1.Read
                        tot_righe = rec1(0)
                    Loop
                    rec1.Close()
                    rec1 = Nothing

                    If tot_righe = 0 Then
                        WriteToFile(d2.ToString & " - Nessuna vendita da elaborare" & ControlChars.NewLine, LogFile)
                        Exit Function
                    End If
                    ' The bar runs from 0 to the row count and riga starts at 1, so after the last
                    ' sale Value equals Maximum.
                    ProgressBar1.Maximum = tot_righe
                    ProgressBar1.Minimum = 0
                    ProgressBar1.Value = 0
                    LblMessaggi.Text = ""
                    riga = 1

                    ' The aliases give the staged columns back their Gestione_Vendite names for
                    ' the reads in the loop.
                    strSQL = " SELECT Cd_Transazione, IDRif AS ID_ServicePay, Tipologia AS Stato_ServicePay " & _
                             " FROM wTmp_VenditeIncas "
                    cmd1.CommandText = strSQL
                    Da.SelectCommand = cmd1
                    rec1 = Da.SelectCommand.ExecuteReader
                    ' Each sale updates the bar and the label, then calls Application.DoEvents so
                    ' the form repaints between the blocking requests.
                    Do While rec1.Read
                        ProgressBar1.Value = riga
                        Me.ProgressBar1.Refresh()
                        LblMessaggi.Text = "Elaborate vendite: " & riga & " di " & tot_righe
                        Application.DoEvents()

                        If Not IsDBNull(rec1("Cd_Transazione")) Then
                            IDTrans = rec1("Cd_Transazione")
                        End If
                        If Not IsDBNull(rec1("ID_ServicePay")) Then
                            ID_ServicePay = rec1("ID_ServicePay")
                        End If
                        If Not IsDBNull(rec1("Stato_ServicePay")) Then
                            stt_sp = rec1("Stato_ServicePay")
                        End If
                        ' flag_new records whether any instalment in this sale's reply lacks a
                        ' local row. Only then is the sale sent back with PUT.
                        flag_new = False
                        url = BaseUrl & "sale/" & ID_ServicePay
                        Dim _body As Byte() = System.Text.Encoding.UTF8.GetBytes("")
                        Dim _resp As String = SendRequest(url, _body, "application/json", "GET", Token)
                        ' An empty reply or a failed outcome marks -1 and moves on to the next
                        ' sale; the loop never stops early.
                        If Not Nullo_Vuoto(_resp) Then
                            Dim ser = New JavaScriptSerializer()
                            Dim dynObj As Object = ser.Deserialize(Of Dictionary(Of String, Object))(_resp)
                            Dim risultato As String = CStr(dynObj("outcome")("success"))
                            If risultato = "False" Then
                                Dim response_code As String = CStr(dynObj("outcome")("code"))
                                Dim response_message As String = CStr(dynObj("outcome")("message"))
                                Dim response_description As String = CStr(dynObj("outcome")("description"))
                                WriteToFile(d2.ToString & " - Errore: " & response_code & " " & response_message & " " & response_description & " - Transazione: " & IDTrans & ControlChars.NewLine, LogFile)
                                Gestione_ServicePay_old1 = -1
                            Else
                                ' The body starts as a copy of the sale as the service holds it,
                                ' so a later PUT changes only instalment states.
                                Dim jsonSerialiser As New JavaScriptSerializer()
                                Dim jsonArray As New List(Of Dictionary(Of String, Object))()
                                Dim objRecord As Dictionary(Of String, Object)
                                objRecord = New Dictionary(Of String, Object)()
                                objRecord.Add("sale_id", dynObj("data")("sale_id"))
                                objRecord.Add("merchant_code", Merchant_ServicePay)
                                objRecord.Add("customer_email", dynObj("data")("customer_email"))
                                objRecord.Add("service", dynObj("data")("service"))
                                objRecord.Add("sale_date", dynObj("data")("sale_date"))
                                objRecord.Add("sale_amount", dynObj("data")("sale_amount"))
                                objRecord.Add("currency", dynObj("data")("currency"))
                                objRecord.Add("name", dynObj("data")("name"))
                                objRecord.Add("surname", dynObj("data")("surname"))
                                objRecord.Add("sale_status", dynObj("data")("sale_status"))
                                objRecord.Add("payment_type", dynObj("data")("payment_type"))
                                ' Get_Stato_ServicePay(1, ...) maps the sale status to a local
                                ' code. The row is rewritten only when that code differs from the
                                ' one staged before the poll.
                                Stato_Transazione = dynObj("data")("sale_status").ToString()
                                'lo stato della transazione e' fissato a 1
                                stt_tras = Get_Stato_ServicePay(1, Stato_Transazione)
                                If stt_tras <> stt_sp Then
                                    strSQL = "UPDATE Gestione_Vendite " & _
                                             " SET Stato_ServicePay=" & Num_SqlQ(stt_tras) & _
                                             " WHERE Cd_Transazione=" & Num_SqlQ(IDTrans)
                                    cmd2.CommandText = strSQL
                                    NumRec = cmd2.ExecuteNonQuery()
                                End If
                                'Create an array object 
                                Dim jsonArraySA As New List(Of Dictionary(Of String, Object))()
                                Dim objRecordSA As Dictionary(Of String, Object) = Nothing
                                ' Each instalment in the reply is both copied into the PUT body
                                ' and used to update its local row, matched by Cd_Transazione and
                                ' ID_ServicePay.
                                For IDx_trans = 0 To dynObj("data")("instalments").count - 1
                                    response_instalment_id = CLng(dynObj("data")("instalments")(IDx_trans)("instalment_id"))
                                    DataScad_SP = CDate(dynObj("data")("instalments")(IDx_trans)("expiry_date"))
                                    Stato_Pagamento = dynObj("data")("instalments")(IDx_trans)("instalment_status")
                                    objRecordSA = New Dictionary(Of String, Object)()
                                    objRecordSA.Add("instalment_id", dynObj("data")("instalments")(IDx_trans)("instalment_id"))
                                    objRecordSA.Add("amount", dynObj("data")("instalments")(IDx_trans)("amount"))
                                    objRecordSA.Add("expiry_date", dynObj("data")("instalments")(IDx_trans)("expiry_date"))
                                    'imposto lo stato
                                    'lo stato delle scadenze a banca deve essere CANCELED
                                    If Stato_Pagamento <> "CANCELED" Then
                                        ' A non-cancelled instalment for which DLookupQ on
                                        ' Gestione_Pagamenti returns 0, for this transaction and
                                        ' remote id, has no local counterpart. It is sent back as
                                        ' CANCELED and marks the sale for resending.
                                        If DLookupQ("*", "Gestione_Pagamenti", "Cd_Transazione=" & Num_SqlQ(IDTrans) &
                                                    " AND ID_ServicePay=" & Num_SqlQ(response_instalment_id), Nothing) = 0 Then
                                            flag_new = True
                                            objRecordSA.Add("instalment_status", "CANCELED")
                                        Else
                                            objRecordSA.Add("instalment_status", Stato_Pagamento)
                                        End If
                                    Else
                                        objRecordSA.Add("instalment_status", Stato_Pagamento)
                                    End If
                                    'Save the JSON array  
                                    jsonArraySA.Add(objRecordSA)
                                    ' The local code comes from the status the service reported,
                                    ' not from the CANCELED written into the body, so a local row,
                                    ' if any, follows the service.
                                    stt_tras = Get_Stato_ServicePay(2, Stato_Pagamento)
                                    ' For op 7, an instalment that maps to code 3 is first copied
                                    ' into wTmp_Scadenze. This must come before the status UPDATE,
                                    ' which sets the code to 3, because the INSERT only takes rows
                                    ' not yet at 3 with Pagato 0. Each instalment is therefore
                                    ' copied once, on the poll that first sees it at 3.
                                    If (op = 7) And (stt_tras = 3) Then
                                        strSQL = "INSERT INTO wTmp_Scadenze (ID, Importo) " & _
                                                 " SELECT ID, Costo_Pagamento " & _
                                                 " FROM Gestione_Pagamenti " & _
                                                 " WHERE Cd_Transazione=" & Num_SqlQ(IDTrans) & _
                                                 " AND ID_ServicePay=" & Num_SqlQ(response_instalment_id) & _
                                                 " AND Stato_ServicePay<>3 AND Pagato=0"
                                        cmd2.CommandText = strSQL
                                        NumRec = cmd2.ExecuteNonQuery
                                    End If
                                    ' The WHERE skips rows that already hold the code, so an
                                    ' unchanged instalment is not rewritten.
                                    strSQL = "UPDATE Gestione_Pagamenti " & _
                                             " SET Stato_ServicePay=" & Num_SqlQ(stt_tras) & _
                                             " WHERE Cd_Transazione=" & Num_SqlQ(IDTrans) & _
                                             " AND ID_ServicePay=" & Num_SqlQ(response_instalment_id) & _
                                             " AND Stato_ServicePay<>" & Num_SqlQ(stt_tras)
                                    cmd2.CommandText = strSQL
                                    NumRec = cmd2.ExecuteNonQuery()
                                    'in alcuni casi vengono pagati offline degli incassi anticipati
                                    'inserisco la data di pagamento se questo e' il caso
                                    strSQL = "UPDATE Gestione_Pagamenti " &
                                             " SET Pagato=1, Data_Pagamento=" & Data_SqlQ(Date.Now) &
                                             ", Ora_Pagamento=" & Ora_SqlG(Date.Now)
                                    ' Codice_Operatore is set only when an operator code is
                                    ' configured; otherwise that column is left as it is.
                                    If Not Nullo_Vuoto(CodOP_Incassi) Then
                                        'inserisco il codice operatore di ServicePay
                                        strSQL &= ", Codice_Operatore=" & CChrQ(CodOP_Incassi)
                                    End If
                                    ' This runs after the status UPDATE, so a row that just
                                    ' reached code 3 is marked paid with the current date and time
                                    ' in the same poll. For example, a row moving from code 2 to 3
                                    ' with Pagato 0 becomes Pagato 1. On later polls Pagato=0 no
                                    ' longer matches, so the first payment date is kept.
                                    strSQL &= " WHERE Cd_Transazione=" & Num_SqlQ(IDTrans) &
                                              " AND ID_ServicePay=" & Num_SqlQ(response_instalment_id) &
                                              " AND Stato_ServicePay=3 AND Pagato=0"
                                    cmd2.CommandText = strSQL
                                    NumRec = cmd2.ExecuteNonQuery()
                                Next
                                ' Only sales with an unknown instalment are resent. The PUT reply
                                ' is checked only for failure, and no local row changes from it.
                                If flag_new Then
                                    'rateizzazione
                                    objRecord.Add("instalments", jsonArraySA)
                                    'Save the JSON array  
                                    jsonArray.Add(objRecord)
                                    Dim json_body2 As String = jsonSerialiser.Serialize(jsonArray)
                                    If Strings.Left(json_body2, 1) = "[" Then
                                        json_body2 = Mid(json_body2, 2, Len(json_body2))
                                    End If
                                    If Strings.Right(json_body2, 1) = "]" Then
                                        json_body2 = Mid(json_body2, 1, Len(json_body2) - 1)
                                    End If
                                    _body = System.Text.Encoding.UTF8.GetBytes(json_body2)
                                    url = BaseUrl & "sale"
                                    ' The PUT goes to BaseUrl plus "sale" and identifies the sale
                                    ' by the sale_id copied from the GET reply.
                                    _resp = SendRequest(url, _body, "application/json", "PUT", Token)
                                    If Not Nullo_Vuoto(_resp) Then
                                        dynObj = ser.Deserialize(Of Dictionary(Of String, Object))(_resp)
                                        risultato = CStr(dynObj("outcome")("success"))
                                        If risultato = "False" Then
                                            Dim response_code As String = CStr(dynObj("outcome")("code"))
                                            Dim response_message As String = CStr(dynObj("outcome")("message"))
                                            Dim response_description As String = CStr(dynObj("outcome")("description"))
                                            WriteToFile(d2.ToString & " - Errore: " & response_code & " " & response_message & " " & response_description & ControlChars.NewLine, LogFile)
                                            Gestione_ServicePay_old1 = -1
                                        End If
                                    Else
                                        Gestione_ServicePay_old1 = -1
                                    End If
                                End If
                            End If 'ok lista della transazione
                        Else
                            Gestione_ServicePay_old1 = -1
                        End If
                        ' riga advances for every staging row, failed ones included, so the
                        ' label's count matches the rows read.
                        riga += 1 'incremento riga tabella
                    Loop 'transazione da elaborare
                    rec1.Close()
                    rec1 = Nothing

            End Select

        Catch ex As Exception
            ' Any exception, such as a missing key in a reply or a duplicate key in rateInviate,
            ' is logged with the method signature and message, and the result becomes -1. No
            ' transaction is opened here, so SQL already executed stays applied.
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod.ToString & ": " & ex.Message & ControlChars.NewLine, LogFile)
            Gestione_ServicePay_old1 = -1
        End Try
    End Function
End Class
