' Builds electronic invoices in the FatturaPA v1.2 XML layout from invoice records in a SQL Server
' database. A mode argument chooses the work: mode 1 only writes the files, mode 2 also validates
' and sends them through the WebTec manager, and mode 3 refreshes the delivery state of invoices
' already queued. Form1_Load parses server, database and mode from the command line, opens the
' shared connection, reads the credentials row and passes the mode to Gestione_Fatture, then maps
' its result to a label, a log line and the process exit code. Gestione_Fatture stages the
' selected invoice lines into a work table through a fixed sequence of SQL statements, then walks
' the selected headers, builds one document object per invoice and writes file name, queue ID and
' state back to Testate_FA. The remaining helpers quote values for inline SQL, pad strings, round
' and format amounts, and append to a log file kept next to the executable.
Imports System.IO
Imports System.Data.SqlClient

''' <summary>
''' The form doubles as a progress window: it holds the shared connection and settings as fields,
''' runs the whole batch from its Load handler and closes itself when done, so one process run
''' equals one batch.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Starts as a bare file name; Form1_Load later prefixes it with the executable's folder, and
    ''' until then StreamWriter resolves it against the current working directory.
    ''' </summary>
    Dim LogFile As String = "MileLor.log"
    ''' <summary>
    ''' User_FE, Pwd_FE, Licenza_FE and Path_FE are filled once from the settings row read in
    ''' Form1_Load and stay Nothing when the column is NULL; Gestione_Fatture reads them for login,
    ''' licensing and the output folder, so that query must run before Gestione_Fatture is called.
    ''' </summary>
    Dim User_FE As String
    Dim Pwd_FE As String
    Dim Licenza_FE As String
    Dim Path_FE As String
    ''' <summary>
    ''' Kept so DLookupQ and DCountQ can open their own short-lived connections to the same server
    ''' and database instead of sharing dbConnection.
    ''' </summary>
    Dim ConnString As String
    ''' <summary>
    ''' Opened once in Form1_Load and shared by both commands in Gestione_Fatture; with
    ''' MultipleActiveResultSets enabled, an outer reader can stay open on it while the auxiliary
    ''' command runs lookups and updates.
    ''' </summary>
    Dim dbConnection As New SqlConnection


    ''' <summary>
    ''' Runs the whole job at startup: validates arguments, prepares the log, loads credentials,
    ''' checks that the ones the mode needs are present, calls Gestione_Fatture and turns its result
    ''' into a label text, a log line and Environment.ExitCode. Exit codes set here are 0, 1 and -1
    ''' from Gestione_Fatture or this method, and -2 when the log cannot be prepared.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim dbCommand, dbCommandAux As SqlClient.SqlCommand
        Dim dbReader As SqlClient.SqlDataReader
        Dim dbAdapter As New SqlDataAdapter
        Dim i As Integer
        Dim StrSql As String
        Dim Server_Name As String
        Dim DB_Name As String
        Dim TipoFatt As Long
        Dim ritorno As Integer
        Dim args As String()

        dbCommand = New SqlClient.SqlCommand
        dbCommandAux = New SqlClient.SqlCommand

        ' Element 0 is the executable path, so arguments are read from index 1: for example
        ' "app.exe srv db 2" gives server srv, database db and mode 2. Arguments after the third
        ' fall through the Select below and are ignored.
        args = Environment.GetCommandLineArgs()

        For i = 1 To UBound(args)
            Select Case i
                Case 1
                    Server_Name = args(i)
                Case 2
                    DB_Name = args(i)
                Case 3
                    ' CLng throws on text that is not numeric, and this conversion sits outside
                    ' any Try in this method.
                    TipoFatt = CLng(args(i))
            End Select
        Next

        ' A missing argument leaves its variable Nothing, which Nullo_Vuoto treats as empty, or
        ' leaves TipoFatt at 0, so a call with fewer than three arguments, or with 0 as mode,
        ' always ends here with exit code -1.
        If Nullo_Vuoto(Server_Name) Or Nullo_Vuoto(DB_Name) Or TipoFatt = 0 Then
            WriteToFile(Now.ToString & " - Impossibile avviare TO.M.M.YS. Invoicer." & vbCrLf, LogFile)
            Environment.ExitCode = -1
            Me.Close()
            Exit Sub
        End If


        ' Integrated Security uses the Windows account of the process, so no user or password is
        ' placed in the string. MultipleActiveResultSets is needed because Gestione_Fatture keeps
        ' dbReader open over the selected headers while dbCommandAux executes further queries and
        ' updates on the same connection; without it the first nested command would fail.
        ConnString = "Server=" & Server_Name & ";DataBase=" & DB_Name & ";Integrated Security=SSPI;MultipleActiveResultSets=True"

        ' From here on the log lives next to the executable, whatever the working directory is.
        LogFile = Application.StartupPath & "\" & LogFile
        Try
            ' Writing an empty string opens the file in append mode, creating it when absent,
            ' without adding content.
            WriteToFile("", LogFile)
        Catch ex As IOException
            Console.WriteLine("Errore durante l'inizializzazione del file di log")
            Console.WriteLine(ex.Message)
            If ex.InnerException IsNot Nothing Then
                Console.WriteLine(ex.InnerException.Message)
            End If
            ' -2 is reserved for a log that cannot be prepared, keeping it apart from the -1 used
            ' for argument, settings and processing failures.
            ritorno = -2
            Environment.ExitCode = ritorno
            Exit Sub
        End Try

        ' Showing the form and pumping pending messages lets the window paint before the long,
        ' blocking database work starts on the UI thread.
        Me.Visible = True
        Application.DoEvents()

        dbConnection.ConnectionString = ConnString
        dbConnection.Open()

        dbCommand.Connection = dbConnection
        dbCommand.CommandType = CommandType.Text

        ' Only the first settings row is used; TOP 1 makes the While loop below run at most once,
        ' and a table with no rows leaves all four fields Nothing, which the mode checks then
        ' reject.
        StrSql = "SELECT TOP 1 User_FE, Pwd_FE, Licenza_FE, Path_FE " & _
                 " FROM Impostazioni_Funzionamento "

        dbCommand.CommandText = StrSql
        dbAdapter.SelectCommand = dbCommand
        dbReader = dbAdapter.SelectCommand.ExecuteReader
        While dbReader.Read
            ' NULL columns are skipped rather than converted, because assigning DBNull to a String
            ' would throw; the field then keeps its Nothing value and counts as empty for the
            ' checks below.
            If Not IsDBNull(dbReader(0)) Then
                User_FE = dbReader(0)
            End If
            If Not IsDBNull(dbReader(1)) Then
                Pwd_FE = dbReader(1)
            End If
            If Not IsDBNull(dbReader(2)) Then
                Licenza_FE = dbReader(2)
            End If
            If Not IsDBNull(dbReader(3)) Then
                Path_FE = dbReader(3)
            End If
        End While
        dbReader.Close()
        dbReader = Nothing

        ' Mode 1 only writes XML files and needs just the license for the FatturaPA manager; modes
        ' 2 and 3 also log in to the remote service and so need user and password as well. Any
        ' other nonzero mode passes through both checks untouched.
        Select Case TipoFatt
            Case 1
                If Nullo_Vuoto(Licenza_FE) Then
                    WriteToFile(Now.ToString & " - Impossibile avviare TO.M.M.YS. Invoicer." & vbCrLf & "Verificare le impostazioni.", LogFile)
                    Environment.ExitCode = -1
                    Me.Close()
                    Exit Sub
                End If
            Case 2, 3
                If Nullo_Vuoto(User_FE) Or Nullo_Vuoto(Pwd_FE) Or Nullo_Vuoto(Licenza_FE) Then
                    WriteToFile(Now.ToString & " - Impossibile avviare TO.M.M.YS. Invoicer." & vbCrLf & "Verificare le impostazioni.", LogFile)
                    Environment.ExitCode = -1
                    Me.Close()
                    Exit Sub
                End If
        End Select

        ' Logged only once argument, log and settings checks have passed, so a log without this
        ' line means the run stopped during startup.
        WriteToFile(Now.ToString & " - Avviato TO.M.M.YS. Invoicer " & vbCrLf, LogFile)

        Try
            ' For a mode outside 1 to 3 no case matches, ritorno keeps its default 0, and the run
            ' reports completion.
            Select Case TipoFatt
                Case 1
                    ritorno = Gestione_Fatture(1)
                Case 2
                    ritorno = Gestione_Fatture(2)
                Case 3
                    ritorno = Gestione_Fatture(3)
            End Select

            ' 0 means every selected invoice went through, which also covers the case where
            ' nothing was selected; 1 means at least one invoice failed its data checks, file
            ' creation, validation or sending; a negative value means the batch stopped early.
            If ritorno = 0 Then
                Me.LblMessaggi.Text = "Elaborazione completata"
                WriteToFile(Now.ToString & " - Elaborazione completata." & vbCrLf, LogFile)
            ElseIf ritorno = 1 Then
                WriteToFile(Now.ToString & " - Elaborazione non riuscita per alcune fatture." & vbCrLf, LogFile)
                Me.LblMessaggi.Text = "Elaborazione non riuscita per alcune fatture."
            ElseIf ritorno < 0 Then
                WriteToFile(Now.ToString & " - Elaborazione non riuscita." & vbCrLf, LogFile)
                Me.LblMessaggi.Text = "Elaborazione non riuscita."
            End If

            ' Pumping messages repaints the label before the three-second pause, giving an
            ' operator time to read the outcome before the form closes.
            Call Application.DoEvents()
            System.Threading.Thread.Sleep(3000)
            Me.Close()
            ' The exit code is what a calling script sees; it mirrors ritorno exactly, including 1
            ' for partial failures.
            Environment.ExitCode = ritorno
        Catch ex As Exception
            ' Exceptions inside Gestione_Fatture are caught there and turned into -1, so this
            ' handler receives what is thrown by the rest of the block, such as the label and form
            ' updates.
            WriteToFile(Now.ToString & " - " & ex.Message & vbCrLf, LogFile)
            WriteToFile(Now.ToString & " - Elaborazione non riuscita." & vbCrLf, LogFile)
            Call Application.DoEvents()
            System.Threading.Thread.Sleep(3000)
            Me.Close()
            Environment.ExitCode = -1
        End Try

    End Sub


    ''' <summary>
    ''' op 1 writes one XML file per selected invoice, op 2 writes, validates and sends each file
    ''' and stores the returned queue ID and state, op 3 asks for the current state of already
    ''' queued invoices and writes changes back. Returns 0 by default, 1 once any invoice fails a
    ''' check or a remote step while the loop continues, and -1 when setup fails, a payment
    ''' configuration is missing or an exception occurs, stopping at that point.
    ''' </summary>
    Function Gestione_Fatture(ByVal op As Integer) As Integer
        Dim dbCommand, dbCommandAux As SqlClient.SqlCommand
        Dim dbReader As SqlClient.SqlDataReader
        Dim dbReaderAux As SqlClient.SqlDataReader
        Dim dbAdapter As New SqlDataAdapter

        Dim BolloDes As String
        Dim ImpBollo As Decimal
        Dim ImpBolloDoc As Decimal
        Dim CAP As String
        Dim CAP_Terzi As String
        Dim Citta As String
        Dim Citta_Terzi As String
        Dim CodCliente As String
        Dim CodContatore As String
        Dim CodFisc As String
        Dim CodFisc_Terzi As String
        Dim CodFissi As String
        Dim PartitaIVA As String
        Dim PartitaIVA_Terzi As String
        Dim Cognome_Terzi As String
        Dim Nome_Terzi As String
        Dim Denominazione As String
        Dim Denominazione_Terzi As String
        Dim Tipo_Ente As String
        Dim Indirizzo As String
        Dim Indirizzo_Terzi As String
        Dim Prov As String
        Dim Prov_Terzi As String
        Dim NazCli As String
        Dim PEC_Destinatario As String
        Dim CodDestinatario As String
        Dim Reg_Fisc As String
        Dim IBAN As String
        Dim CondPag As String
        Dim CodCUP As String
        Dim CodCIG As String
        Dim NumFattura_FE As String
        Dim DataDoc_FE As Date?
        Dim DataAgg_FE As Date?
        Dim DataAgg As Date?
        Dim DataInser As Date
        Dim EnteFatt As Integer
        Dim TipoFatt As Integer
        Dim Note_Fattura As String
        Dim NomeFile As String
        Dim ImportoFat As Decimal
        Dim NumMov As Integer
        Dim Num_rec As Integer
        Dim Num_rec_pn As Integer
        Dim ContaFatture As Integer
        Dim FileName As String
        Dim FileOutput As String
        Dim Invoiced As Boolean
        Dim Resp_FE As Boolean
        Dim Validazione_OK As Boolean
        Dim Invio_OK As Boolean
        Dim MsgDati As String
        Dim strMess As String
        Dim StrSql As String
        Dim righe_Inser As Integer
        Dim ProgSql As Integer
        Dim IndiceFissi As Integer
        Dim row As Integer
        Dim ImponibileUnit As Decimal
        Dim CodiceProv As String
        Dim CodContatoreProv As String
        Dim DataRegProv As Date
        Dim TipoScad As Integer
        Dim DataScadPag As Date
        Dim ImportoUnit As Decimal
        Dim DesPagamento As String
        Dim CodiceFE As String
        Dim ID_FE As Integer
        Dim StatoCodeFE As Integer

        dbCommand = New SqlClient.SqlCommand
        dbCommandAux = New SqlClient.SqlCommand

        ' Slots 1 to 6 hold the descriptions read from Tabella_ScadenzeFisse in Tipo_Scadenza
        ' order and label line types 10, 11, 12, 21, 22 and 23 in that order; slot 0 is never
        ' filled. A table with more than six rows overruns the array and the exception handler at
        ' the end returns -1.
        Dim DatiFissi(6) As String

        ' All three objects are created in every mode even though each mode uses only some of
        ' them; their failures are detected by checking the object's Error text after construction
        ' and after each call.
        Dim WebTec As Dylog.WebTec.WebTecManager = New Dylog.WebTec.WebTecManager()
        Dim License As Dylog.WebTec.License = New Dylog.WebTec.License()
        Dim FatturaPA As Dylog.FatturaPA.FatturaPAManager = New Dylog.FatturaPA.FatturaPAManager
        Dim Errore_FE As String = Nothing

        Dim fattura As FatturaElettronica_v1_2.FatturaElettronicaType
        Dim head As FatturaElettronica_v1_2.FatturaElettronicaHeaderType
        Dim contatti As FatturaElettronica_v1_2.ContattiTrasmittenteType
        Dim cedente As FatturaElettronica_v1_2.CedentePrestatoreType
        Dim cedente_dati As FatturaElettronica_v1_2.DatiAnagraficiCedenteType
        Dim cedente_anagrafica As FatturaElettronica_v1_2.AnagraficaType
        Dim cessionario_dati As FatturaElettronica_v1_2.DatiAnagraficiCessionarioType
        Dim cessionario_anagrafica As FatturaElettronica_v1_2.AnagraficaType
        Dim cedente_sede As FatturaElettronica_v1_2.IndirizzoType
        Dim cessionario As FatturaElettronica_v1_2.CessionarioCommittenteType
        Dim cessionario_sede As FatturaElettronica_v1_2.IndirizzoType
        Dim trasmittenteFisc As FatturaElettronica_v1_2.IdFiscaleType
        Dim cedenteFisc As FatturaElettronica_v1_2.IdFiscaleType
        Dim cessionarioFisc As FatturaElettronica_v1_2.IdFiscaleType
        Dim body As FatturaElettronica_v1_2.FatturaElettronicaBodyType
        Dim riga As FatturaElettronica_v1_2.DettaglioLineeType
        Dim riga_gruppo As FatturaElettronica_v1_2.DettaglioLineeType
        Dim dati_generali As FatturaElettronica_v1_2.DatiGeneraliType
        Dim generali_doc As FatturaElettronica_v1_2.DatiGeneraliDocumentoType
        Dim trasmissione As FatturaElettronica_v1_2.DatiTrasmissioneType
        Dim doc_corr As FatturaElettronica_v1_2.DatiDocumentiCorrelatiType
        Dim doc_contr As FatturaElettronica_v1_2.DatiDocumentiCorrelatiType
        Dim bollo As FatturaElettronica_v1_2.DatiBolloType
        Dim beni_servizi As FatturaElettronica_v1_2.DatiBeniServiziType
        Dim pagameto As FatturaElettronica_v1_2.DatiPagamentoType
        Dim dett_pagamento As FatturaElettronica_v1_2.DettaglioPagamentoType

        Dim datiRie As FatturaElettronica_v1_2.DatiRiepilogoType
        Dim stato_fe As Dylog.WebTec.StatusCoda
        Dim stato_fe_pn As Dylog.WebTec.StatusCoda

        Try

            'Dati Connessione a SQL
            dbCommand.Connection = dbConnection
            ' Both commands share the single connection: dbCommand drives the outer readers and
            ' the staging statements, dbCommandAux runs every statement issued while such an outer
            ' reader is open.
            dbCommand.CommandType = CommandType.Text

            dbCommandAux.Connection = dbConnection
            dbCommandAux.CommandType = CommandType.Text

            'Se l'utente ha indicato l'invio allora devo inzializzare il client web
            'per l'accesso a PA-Digitale
            If op = 2 Or op = 3 Then
                ' A non-empty Error right after construction means the component did not start;
                ' sending and status queries cannot proceed, so the whole run returns -1 before
                ' any invoice is touched.
                If Not String.IsNullOrEmpty(WebTec.Error) Then
                    strMess = "Si è verificato un errore durante l'istanza del componente WebTec - " & WebTec.Error
                    WriteToFile(Now.ToString & " - " & strMess & vbCrLf, LogFile)
                    Return -1
                End If

                WebTec.LicenseID = Licenza_FE

                ' Login uses the credentials loaded in Form1_Load; it and the license request each
                ' get an Error check that aborts the run with -1.
                WebTec.Login(User_FE, Pwd_FE)
                If Not String.IsNullOrEmpty(WebTec.Error) Then
                    strMess = "Si è verificato un errore durante la login a PA Digitale - " & WebTec.Error
                    WriteToFile(Now.ToString & " - " & strMess & vbCrLf, LogFile)
                    Return -1
                End If

                'verifica modulo abilitato
                License = WebTec.WT_GetLicense()
                If Not String.IsNullOrEmpty(WebTec.Error) Then
                    strMess = "Si è verificato un errore durante la richiesta della licenza di PA Digitale - " & WebTec.Error
                    WriteToFile(Now.ToString & " - " & strMess & vbCrLf, LogFile)
                    Return -1
                End If

            End If

            ' Only the modes that create files need the FatturaPA manager; mode 3 reads and writes
            ' states only.
            If op = 1 Or op = 2 Then
                If Not String.IsNullOrEmpty(FatturaPA.Error) Then
                    strMess = "Si è verificato un errore durante l'istanza del componente FatturaPA - " & FatturaPA.Error
                    WriteToFile(Now.ToString & " - " & strMess & vbCrLf, LogFile)
                    Return -1
                End If
                FatturaPA.LicenseID = Licenza_FE
            End If

            ' Everything from here to the end of this block stages and exports invoices for modes
            ' 1 and 2; mode 3 is handled in its own block further down.
            If op = 1 Or op = 2 Then
                ' Filling starts at slot 1 so the slot numbers line up with the six positional
                ' description updates below.
                IndiceFissi = 1
                StrSql = "SELECT Scadenza " & _
                         " FROM Tabella_ScadenzeFisse " & _
                         " ORDER BY Tipo_Scadenza"

                dbCommand.CommandText = StrSql
                dbAdapter.SelectCommand = dbCommand
                dbReader = dbAdapter.SelectCommand.ExecuteReader

                While dbReader.Read()
                    ' The Scadenza value fills the next slot; a NULL here would fail the String
                    ' conversion and end the run with -1.
                    DatiFissi(IndiceFissi) = dbReader("Scadenza")
                    IndiceFissi = IndiceFissi + 1
                End While
                dbReader.Close()


                ' The work table is emptied first so that only lines of the currently selected
                ' headers take part; the per-invoice queries in the export loop then filter it by
                ' Codice and CodiceContatore.
                StrSql = "DELETE FROM wTmp_Esporta_Fatture "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' First of three line inserts: lines of selected headers with Sottotipo_FA 1 that
                ' are tied to a PN_Movimenti row, taking CodiceN, ID_Scadenza as ID_Prov and
                ' ID_TipoMC as Cd_Centro from that movement. In every insert the _S VAT columns
                ' replace the plain ones whenever Aliquota_IVA_S is nonzero, Qta_FE replaces Qta
                ' when nonzero, and Competenza records 1 when the _S pair was used. Later
                ' statements read and update wTmp_Esporta_Fatture, the table cleared above.
                StrSql = "INSERT INTO wTmp_Esporta_Fatture_SQL " & _
                         " (Codice, " & _
                         "CodiceContatore, " & _
                         "Codice_Prodotto, " & _
                         "Tipologia, " & _
                         "Cd_Iva, " & _
                         "Aliquota_Iva, " & _
                         "Prezzo_Unitario, " & _
                         "Sconto, " & _
                         "Qta, " & _
                         "Imponibile, " & _
                         "IVA, " & _
                         "CodiceN, " & _
                         "Codice_Prov, " & _
                         "CodiceContatore_Prov, " & _
                         "ID_Prov, " & _
                         "Cd_Centro, " & _
                         "DesProdotto, " & _
                         "IdPag, " & _
                         "Competenza, " & _
                         "IDRiga, " & _
                         "ID_Pagamento) " & _
                         " SELECT " & _
                         "Testate_FA.Codice, " & _
                         "Testate_FA.CodiceContatore, " & _
                         "Codice_Prodotto, " & _
                         "Righe_FA.Tipologia, " & _
                         "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.Cd_IVA ELSE Righe_FA.Cd_IVA_S END, " & _
                         "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.Aliquota_IVA ELSE Righe_FA.Aliquota_IVA_S END, " & _
                         "Righe_FA.Prezzo_Unitario, " & _
                         "Sconto, " & _
                         "CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, " & _
                         "Imponibile, " & _
                         "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.IVA ELSE Righe_FA.IVA_S END, " & _
                         "PN_Movimenti.CodiceN, " & _
                         "Codice_Prov, " & _
                         "CodiceContatore_Prov, " & _
                         "PN_Movimenti.ID_Scadenza, " & _
                         "PN_Movimenti.ID_TipoMC, " & _
                         "Righe_FA.DesManuale, " & _
                         "Righe_FA.ID_Pacchetto, " & _
                         "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN 0 ELSE 1 END, " & _
                         "Righe_FA.Cd_Transazione, " & _
                         "Righe_FA.ID_Pagamento " & _
                         " FROM Testate_FA " & _
                         "INNER JOIN Righe_FA ON Testate_FA.Codice = dbo.Righe_FA.Codice AND Testate_FA.CodiceContatore = Righe_FA.CodiceContatore " & _
                         "INNER JOIN PN_Movimenti ON Righe_FA.ID_Movimento = PN_Movimenti.ID " & _
                         " INNER JOIN wTmp_MovimentiPN ON Testate_FA.Codice=wTmp_MovimentiPN.Codice AND Testate_FA.CodiceContatore=wTmp_MovimentiPN.Codice_Struttura " & _
                         " WHERE Testate_FA.Sottotipo_FA=1 AND wTmp_MovimentiPN.Selezionato<>0"
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Second insert: Sottotipo_FA 1 lines whose ID_Movimento is 0 or NULL, so the
                ' movement-derived columns CodiceN, ID_Prov and Cd_Centro are not filled here.
                StrSql = "INSERT INTO wTmp_Esporta_Fatture_SQL " & _
                         " (Codice, " & _
                         "CodiceContatore, " & _
                         "Codice_Prodotto, " & _
                         "Tipologia, " & _
                         "Cd_Iva, " & _
                         "Aliquota_Iva, " & _
                         "Prezzo_Unitario, " & _
                         "Sconto, " & _
                         "Qta, " & _
                         "Imponibile, " & _
                         "IVA, " & _
                         "Codice_Prov, " & _
                         "CodiceContatore_Prov, " & _
                         "DesProdotto, " & _
                         "IDPag, " & _
                         "Competenza, " & _
                         "IDRiga, " & _
                         "ID_Pagamento) " & _
                         " SELECT " & _
                         "Testate_FA.Codice, " & _
                         "Testate_FA.CodiceContatore, " & _
                         "Codice_Prodotto, " & _
                         "Righe_FA.Tipologia, " & _
                         "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.Cd_IVA ELSE Righe_FA.Cd_IVA_S END, " & _
                         "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.Aliquota_IVA ELSE Righe_FA.Aliquota_IVA_S END, " & _
                         "Righe_FA.Prezzo_Unitario, " & _
                         "Sconto, " & _
                         "CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, " & _
                         "Imponibile, " & _
                         "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.IVA ELSE Righe_FA.IVA_S END, " & _
                         "Codice_Prov, " & _
                         "CodiceContatore_Prov, " & _
                         "Righe_FA.DesManuale, " & _
                         "Righe_FA.ID_Pacchetto, " & _
                         "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN 0 ELSE 1 END, " & _
                         "Righe_FA.Cd_Transazione, " & _
                         "Righe_FA.ID_Pagamento " & _
                         " FROM Testate_FA " & _
                         "INNER JOIN Righe_FA ON Testate_FA.Codice = dbo.Righe_FA.Codice AND Testate_FA.CodiceContatore = Righe_FA.CodiceContatore " & _
                         " INNER JOIN wTmp_MovimentiPN ON Testate_FA.Codice=wTmp_MovimentiPN.Codice AND Testate_FA.CodiceContatore=wTmp_MovimentiPN.Codice_Struttura " & _
                         " WHERE Testate_FA.Sottotipo_FA=1 AND wTmp_MovimentiPN.Selezionato<>0 AND (Righe_FA.ID_Movimento=0 OR Righe_FA.ID_Movimento Is Null)"
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Third insert: Sottotipo_FA 2 lines. CodiceN takes Righe_FA.ID_Prov, which the
                ' next update uses as a Righe_FA.ID, and Codice_Prov with CodiceContatore_Prov
                ' identify the referenced invoice header; the two updates that follow use these
                ' keys to copy the referenced line's and header's data. IDPag, IDRiga and
                ' ID_Pagamento are not filled by this insert.
                StrSql = "INSERT INTO wTmp_Esporta_Fatture_SQL " & _
                         " (Codice, " & _
                         "CodiceContatore, " & _
                         "Codice_Prodotto, " & _
                         "Tipologia, " & _
                         "Cd_Iva, " & _
                         "Aliquota_Iva, " & _
                         "Prezzo_Unitario, " & _
                         "Sconto, " & _
                         "Qta, " & _
                         "Imponibile, " & _
                         "IVA, " & _
                         "CodiceN, " & _
                         "Codice_Prov, " & _
                         "CodiceContatore_Prov, " & _
                         "DesProdotto, " & _
                         "Competenza) " & _
                         " SELECT " & _
                         "Testate_FA.Codice, " & _
                         "Testate_FA.CodiceContatore, " & _
                         "Codice_Prodotto, " & _
                         "Righe_FA.Tipologia, " & _
                         "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.Cd_IVA ELSE Righe_FA.Cd_IVA_S END, " & _
                         "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.Aliquota_IVA ELSE Righe_FA.Aliquota_IVA_S END, " & _
                         "Righe_FA.Prezzo_Unitario, " & _
                         "Sconto, " & _
                         "CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, " & _
                         "Imponibile, " & _
                         "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN Righe_FA.IVA ELSE Righe_FA.IVA_S END, " & _
                         "Righe_FA.ID_Prov, " & _
                         "Codice_Prov, " & _
                         "CodiceContatore_Prov, " & _
                         "Righe_FA.DesManuale, " & _
                         "CASE WHEN Righe_FA.Aliquota_IVA_S=0 THEN 0 ELSE 1 END " & _
                         " FROM Testate_FA " & _
                         "INNER JOIN Righe_FA ON Testate_FA.Codice = dbo.Righe_FA.Codice AND Testate_FA.CodiceContatore = Righe_FA.CodiceContatore " & _
                         "LEFT OUTER JOIN PN_Movimenti ON Righe_FA.ID_Movimento = PN_Movimenti.ID " & _
                         " INNER JOIN wTmp_MovimentiPN ON Testate_FA.Codice=wTmp_MovimentiPN.Codice AND Testate_FA.CodiceContatore=wTmp_MovimentiPN.Codice_Struttura " & _
                         " WHERE Testate_FA.Sottotipo_FA=2 AND wTmp_MovimentiPN.Selezionato<>0"
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' For staged rows that reference another invoice (Codice_Prov set), product, type,
                ' movement keys, description and IDPag are overwritten with the values of the
                ' Righe_FA row whose ID equals CodiceN and of its movement. Rows whose referenced
                ' line has no matching movement are left unchanged by the inner joins.
                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.Codice_Prodotto=Righe_FA.Codice_Prodotto, wTmp_Esporta_Fatture.Tipologia=Righe_FA.Tipologia, " & _
                         "wTmp_Esporta_Fatture.CodiceN=PN_Movimenti.CodiceN, wTmp_Esporta_Fatture.ID_Prov=PN_Movimenti.ID_Scadenza, " & _
                         "wTmp_Esporta_Fatture.Cd_Centro=PN_Movimenti.ID_TipoMC,  wTmp_Esporta_Fatture.DesProdotto=Righe_FA.DesManuale, " & _
                         "wTmp_Esporta_Fatture.IDPag=Righe_FA.ID_Pacchetto " & _
                         " FROM wTmp_Esporta_Fatture INNER JOIN  " & _
                         "Righe_FA ON wTmp_Esporta_Fatture.CodiceN=Righe_FA.ID INNER JOIN  " & _
                         "PN_Movimenti ON Righe_FA.ID_Movimento=PN_Movimenti.ID " & _
                         " WHERE Not wTmp_Esporta_Fatture.Codice_Prov Is Null "

                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Copies from the referenced invoice header its registration date into
                ' Data_Acquisto, plus its document number, document date, CUP and CIG; the export
                ' loop uses these for linked-invoice and contract references on the TD04 path.
                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.Data_Acquisto=Testate_FA.Data_Reg, wTmp_Esporta_Fatture.Num_Doc_FE=Testate_FA.Num_Doc_FE, wTmp_Esporta_Fatture.Data_Doc_FE=Testate_FA.Data_Doc_FE, " & _
                         "wTmp_Esporta_Fatture.Codice_CUP_FE=Testate_FA.Codice_CUP_FE, wTmp_Esporta_Fatture.Codice_CIG_FE=Testate_FA.Codice_CIG_FE " & _
                         " FROM wTmp_Esporta_Fatture INNER JOIN  " & _
                         "Testate_FA ON wTmp_Esporta_Fatture.Codice_Prov=Testate_FA.Codice AND wTmp_Esporta_Fatture.CodiceContatore_Prov=Testate_FA.CodiceContatore " & _
                         " WHERE Not wTmp_Esporta_Fatture.Codice_Prov Is Null "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                'Carico le descrizioni dei prodotti dalle tabelle anagrafiche
                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Pacchetti.Descrizione " & _
                         " FROM wTmp_Esporta_Fatture " & _
                         "INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID " & _
                         "INNER Join Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto = Anagrafica_Pacchetti.Codice_Pacchetto " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia IN (1,2,3) AND (DesProdotto Is Null OR DesProdotto='') "
                ' This and every following DesProdotto update only touch rows whose description is
                ' still NULL or empty, so their order sets the priority: a manual description from
                ' Righe_FA wins, then catalogue lookups by Tipologia, then fixed texts, and
                ' finally the generic movement-type name. Moving a statement changes which
                ' description ends up on the invoice. This first one names package lines of types
                ' 1 to 3 through the Gestione_Aggiunte row that CodiceN points to.
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Type 0 lines with CodiceN 0 are looked up directly by product code as packages.
                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Pacchetti.Descrizione " & _
                         " FROM wTmp_Esporta_Fatture " & _
                         "INNER JOIN Anagrafica_Pacchetti ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Pacchetti.Codice_Pacchetto " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=0 AND wTmp_Esporta_Fatture.CodiceN=0 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Same route through Gestione_Aggiunte as the package lookup, but for
                ' multi-packages keyed by Codice_PacchettoM; it fills only what the plain package
                ' lookup left empty.
                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Pacchetti_Multipli.Descrizione" & _
                         " FROM wTmp_Esporta_Fatture " & _
                         "INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID " & _
                         "INNER Join Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM = Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia IN (1,2,3) AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Direct multi-package lookup by product code for type 0 lines with CodiceN 0.
                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Pacchetti_Multipli.Descrizione" & _
                         " FROM wTmp_Esporta_Fatture " & _
                         "INNER JOIN Anagrafica_Pacchetti_Multipli ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=0 AND wTmp_Esporta_Fatture.CodiceN=0 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Type 1 lines get the structure name through Gestione_Aggiunte; the next
                ' statement does the same directly by product code when CodiceN is 0.
                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Strutture.Descrizione " & _
                         " FROM wTmp_Esporta_Fatture " & _
                         "INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID" & _
                         " INNER Join Anagrafica_Strutture ON Gestione_Aggiunte.Codice_Struttura = Anagrafica_Strutture.Codice_Struttura " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=1 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Strutture.Descrizione " & _
                         " FROM wTmp_Esporta_Fatture" & _
                         " INNER JOIN Anagrafica_Strutture ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Strutture.Codice_Struttura" & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=1 AND wTmp_Esporta_Fatture.CodiceN=0 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Types 2 and 3 repeat the same two-step pattern against courses and services; in
                ' both Gestione_Aggiunte routes the key column used is Codice_Struttura.
                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Corsi.Descrizione " & _
                         " FROM wTmp_Esporta_Fatture" & _
                         " INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID" & _
                         " INNER Join Anagrafica_Corsi ON Gestione_Aggiunte.Codice_Struttura  = Anagrafica_Corsi.Codice_Corso " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=2 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Corsi.Descrizione " & _
                         " FROM wTmp_Esporta_Fatture" & _
                         " INNER JOIN Anagrafica_Corsi ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Corsi.Codice_Corso " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=2 AND wTmp_Esporta_Fatture.CodiceN=0 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Servizi.Descrizione " & _
                         " FROM wTmp_Esporta_Fatture" & _
                         " INNER JOIN Gestione_Aggiunte ON wTmp_Esporta_Fatture.CodiceN = Gestione_Aggiunte.ID " & _
                         "INNER Join Anagrafica_Servizi ON Gestione_Aggiunte.Codice_Struttura  = Anagrafica_Servizi.Codice_Servizio " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=3 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Servizi.Descrizione " & _
                         " FROM wTmp_Esporta_Fatture" & _
                         " INNER JOIN Anagrafica_Servizi ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Servizi.Codice_Servizio " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=3 AND wTmp_Esporta_Fatture.CodiceN=0 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Type 4 first takes the description of the Gestione_Iscrizioni row that CodiceN
                ' identifies, then, for rows with CodiceN 0, the subscription named by the product
                ' code.
                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Gestione_Iscrizioni.Descrizione" & _
                         " FROM wTmp_Esporta_Fatture" & _
                         " INNER JOIN Gestione_Iscrizioni ON wTmp_Esporta_Fatture.CodiceN = Gestione_Iscrizioni.Cd_Iscrizione " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=4 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Abbonamenti.Descrizione" & _
                         " FROM wTmp_Esporta_Fatture" & _
                         " INNER JOIN Anagrafica_Abbonamenti ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Abbonamenti.Codice_Abbonamento " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=4 AND wTmp_Esporta_Fatture.CodiceN=0 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Type 5 lines are looked up only by product code in Anagrafica_Articoli, with no
                ' condition on CodiceN.
                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Anagrafica_Articoli.Descrizione" & _
                         " FROM wTmp_Esporta_Fatture" & _
                         " INNER JOIN Anagrafica_Articoli ON wTmp_Esporta_Fatture.Codice_Prodotto = Anagrafica_Articoli.Codice_Articolo " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=5 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Type 9 lines use the card type held in Cd_Centro, copied from
                ' PN_Movimenti.ID_TipoMC by the first insert; the next statement gives any still
                ' empty a fixed text.
                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=Tabella_MoneyCard.Descrizi " & _
                         " FROM wTmp_Esporta_Fatture" & _
                         " INNER JOIN Tabella_MoneyCard ON wTmp_Esporta_Fatture.Cd_Centro=Tabella_MoneyCard.ID_TipoMC  " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=9 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto='RICARICA MONEY CARD' " & _
                         " FROM wTmp_Esporta_Fatture " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=9 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Fixed-deadline types without a specific deadline (ID_Prov 0) get the generic
                ' description from DatiFissi, quoted by CChrQ for inline SQL. The mapping is
                ' positional: slot 1 to type 10, 2 to 11, 3 to 12, 4 to 21, 5 to 22, 6 to 23.
                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=" & CChrQ(DatiFissi(1)) & " FROM wTmp_Esporta_Fatture " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=10 AND ID_Prov=0 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=" & CChrQ(DatiFissi(2)) & " FROM wTmp_Esporta_Fatture " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=11 AND ID_Prov=0 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=" & CChrQ(DatiFissi(3)) & " FROM wTmp_Esporta_Fatture " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=12 AND ID_Prov=0 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=" & CChrQ(DatiFissi(4)) & " FROM wTmp_Esporta_Fatture " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=21 AND ID_Prov=0 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=" & CChrQ(DatiFissi(5)) & " FROM wTmp_Esporta_Fatture " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=22 AND ID_Prov=0 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=" & CChrQ(DatiFissi(6)) & " FROM wTmp_Esporta_Fatture " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia=23 AND ID_Prov=0 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' When ID_Prov points to a specific deadline, its own text from
                ' ScadenzeFisse_Dettaglio is used; the six positional updates above skipped these
                ' rows because they require ID_Prov 0.
                StrSql = " UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=ScadenzeFisse_Dettaglio.Scadenza " & _
                         " FROM wTmp_Esporta_Fatture INNER JOIN ScadenzeFisse_Dettaglio ON wTmp_Esporta_Fatture.ID_Prov=ScadenzeFisse_Dettaglio.ID_Scadenza " & _
                         " WHERE wTmp_Esporta_Fatture.Tipologia IN (10,11,12,21,22,23) AND wTmp_Esporta_Fatture.ID_Prov>0 AND (DesProdotto Is Null OR DesProdotto='') "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Last resort for any type: the movement-type description matched on Tipologia. A
                ' row still NULL after this reaches the line export without a description.
                StrSql = "UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.DesProdotto=wCab_TipiMovimenti.Descrizione" & _
                         " FROM wTmp_Esporta_Fatture" & _
                         " INNER JOIN wCab_TipiMovimenti ON wTmp_Esporta_Fatture.Tipologia=wCab_TipiMovimenti.Codice_Tipo " & _
                         " WHERE wTmp_Esporta_Fatture.DesProdotto Is Null OR wTmp_Esporta_Fatture.DesProdotto='' "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Maps each staged line's VAT code to the nature code stored in Tabella_IVA; the
                ' export reads it back as Natura and writes it only for zero-rate lines and
                ' summaries.
                StrSql = " UPDATE wTmp_Esporta_Fatture " & _
                         " SET wTmp_Esporta_Fatture.Codice_Contabile=Tabella_IVA.Natura_FE " & _
                         " FROM wTmp_Esporta_Fatture" & _
                         " INNER JOIN Tabella_IVA ON wTmp_Esporta_Fatture.Cd_IVA=Tabella_IVA.Cd_IVA "
                dbCommand.CommandText = StrSql
                righe_Inser = dbCommand.ExecuteNonQuery

                ' Counts selected headers for the progress bar and the early exit. This count has
                ' no join, while the export query joins Anagrafica_Intestazioni_FA, so a header
                ' without a matching issuer row is counted but not processed.
                StrSql = "SELECT Count(*) " & _
                         " FROM wTmp_MovimentiPN" & _
                         " WHERE wTmp_MovimentiPN.Selezionato<>0"
                dbCommand.CommandText = StrSql
                dbAdapter.SelectCommand = dbCommand
                dbReader = dbAdapter.SelectCommand.ExecuteReader
                While dbReader.Read
                    Num_rec_pn = dbReader(0)
                End While
                dbReader.Close()
                dbReader = Nothing

                ' With nothing selected the function returns its default 0 and Form1_Load reports
                ' completion.
                If Num_rec_pn = 0 Then
                    strMess = "Nessuna fattura da elaborare " & WebTec.Error
                    WriteToFile(Now.ToString & " - " & strMess & vbCrLf, LogFile)
                    Exit Function
                End If

                ' ProgSql runs from 1 and is assigned to Value before each invoice, so the bar is
                ' full while the last invoice is processed when the export query returns exactly
                ' Num_rec_pn rows.
                ProgressBar1.Maximum = Num_rec_pn
                ProgressBar1.Minimum = 0
                ProgressBar1.Value = 0

                LblMessaggi.Text = ""

                ProgSql = 1

                ' One row per selected header. wTmp_MovimentiPN columns are reused under aliases
                ' (Cd_Transazione as Numero, DareAvere as Sottotipo_FA, Automatico as EnteFatt,
                ' DesVendita as Nome_File_FE and so on), and the loop reads them only by alias, so
                ' changing an alias means changing the matching reader access. Importo_Fattura
                ' adds the absolute values of four amount columns: 100, -20, 2 and 0 give 122.
                ' Issuer data come from Anagrafica_Intestazioni_FA.
                StrSql = "SELECT Codice_Cliente, Codice_Struttura AS CodiceContatore, Cd_Transazione AS Numero, Codice, " & _
                         "Data_Mov AS Data_Reg, DareAvere AS Sottotipo_FA, Automatico AS EnteFatt, " & _
                         "Causale AS Note_Fattura, ABS(Importo)+ABS(Importo_Provv)+ABS(Fatturato)+ABS(ImportoProvv_Sconto) AS Importo_Fattura, " & _
                         "Fatturato AS Bollo_Importo, wTmp_MovimentiPN.Nome AS Bollo_Des, " & _
                         "Anagrafica_Intestazioni_FA.Cd_Intestazione, Anagrafica_Intestazioni_FA.Nome, " & _
                         "Anagrafica_Intestazioni_FA.Indirizzo, Anagrafica_Intestazioni_FA.CAP, " & _
                         "Anagrafica_Intestazioni_FA.Comune, Anagrafica_Intestazioni_FA.Provincia, " & _
                         "Anagrafica_Intestazioni_FA.Partita_IVA, Anagrafica_Intestazioni_FA.Codice_Fisc, " & _
                         "Anagrafica_Intestazioni_FA.Regime_Fiscale, " & _
                         "DesVendita AS Nome_File_FE, Data_Pagamento AS Data_Agg_FE, " & _
                         "Codice_Abbonamento AS Num_Doc_FE, Ora_Mov AS Data_Doc_FE, " & _
                         "Codice_Consulente AS Codice_CUP_FE, Codice_Operatore AS Codice_CIG_FE, " & _
                         "Cd_Iva_S AS Cond_Pag_FE, Anagrafica_Intestazioni_FA.IBAN " & _
                         " FROM wTmp_MovimentiPN" & _
                         " INNER JOIN Anagrafica_Intestazioni_FA ON wTmp_MovimentiPN.Cd_Intestazione = Anagrafica_Intestazioni_FA.Cd_Intestazione " & _
                         " WHERE wTmp_MovimentiPN.Selezionato<>0"
                dbCommand.CommandText = StrSql
                dbAdapter.SelectCommand = dbCommand
                dbReader = dbAdapter.SelectCommand.ExecuteReader
                ' For each header the loop reads its fields, loads the customer, checks mandatory
                ' data and, when the checks pass, builds, saves and optionally sends the document;
                ' a failing invoice only flags the result, except for payment-configuration
                ' errors, which stop the batch.
                While dbReader.Read
                    ProgressBar1.Value = ProgSql
                    ProgressBar1.Refresh()

                    LblMessaggi.Text = "Elaborate fatture: " & CStr(ProgSql) & " di " & CStr(Num_rec_pn)


                    ' Pumps messages so the label and bar repaint and the window stays responsive
                    ' between invoices.
                    Call Application.DoEvents()
                    ' Fields read with a bare If, such as these six, are not reset when the column
                    ' is empty and keep the value from the previous header; the fields with an
                    ' Else branch start fresh for each header.
                    If (Not Nullo_Vuoto(dbReader("Codice_Cliente"))) Then CodCliente = dbReader("Codice_Cliente")
                    If (Not Nullo_Vuoto(dbReader("Codice"))) Then CodFissi = dbReader("Codice")
                    If (Not Nullo_Vuoto(dbReader("Numero"))) Then NumMov = dbReader("Numero")
                    If (Not Nullo_Vuoto(dbReader("CodiceContatore"))) Then CodContatore = dbReader("CodiceContatore")
                    If (Not Nullo_Vuoto(dbReader("Data_Reg"))) Then DataInser = dbReader("Data_Reg")
                    If (Not Nullo_Vuoto(dbReader("EnteFatt"))) Then EnteFatt = dbReader("EnteFatt")

                    ' CDec makes the total a Decimal whatever numeric type the query returns.
                    If (Not Nullo_Vuoto(dbReader("Importo_Fattura"))) Then
                        ImportoFat = CDec(dbReader("Importo_Fattura"))
                    Else
                        ImportoFat = 0
                    End If
                    If (Not Nullo_Vuoto(dbReader("Bollo_Importo"))) Then
                        ImpBollo = dbReader("Bollo_Importo")
                    Else
                        ImpBollo = 0
                    End If
                    If (Not Nullo_Vuoto(dbReader("Bollo_Des"))) Then
                        BolloDes = dbReader("Bollo_Des")
                    Else
                        BolloDes = ""
                    End If

                    If (Not Nullo_Vuoto(dbReader("Nome"))) Then
                        Denominazione = dbReader("Nome")
                    Else
                        Denominazione = ""
                    End If
                    If (Not Nullo_Vuoto(dbReader("Indirizzo"))) Then
                        Indirizzo = dbReader("Indirizzo")
                    Else
                        Indirizzo = ""
                    End If
                    If (Not Nullo_Vuoto(dbReader("Comune"))) Then
                        Citta = dbReader("Comune")
                    Else
                        Citta = ""
                    End If
                    If (Not Nullo_Vuoto(dbReader("CAP"))) Then
                        CAP = dbReader("CAP")
                    Else
                        CAP = ""
                    End If
                    If (Not Nullo_Vuoto(dbReader("Provincia"))) Then
                        Prov = dbReader("Provincia")
                    Else
                        Prov = ""
                    End If
                    If (Not Nullo_Vuoto(dbReader("Partita_IVA"))) Then
                        PartitaIVA = dbReader("Partita_IVA")
                    Else
                        PartitaIVA = ""
                    End If
                    If (Not Nullo_Vuoto(dbReader("Codice_Fisc"))) Then
                        CodFisc = dbReader("Codice_Fisc")
                    Else
                        CodFisc = ""
                    End If
                    ' Reg_Fisc is another bare-If field; the issuer check below rejects the
                    ' invoice only when it is empty.
                    If (Not Nullo_Vuoto(dbReader("Regime_Fiscale"))) Then Reg_Fisc = dbReader("Regime_Fiscale")
                    ' TipoFatt here is the header's document kind, 1 for an ordinary invoice and
                    ' anything else for the TD04 path, unrelated to the mode argument of the same
                    ' name in Form1_Load.
                    If (Not Nullo_Vuoto(dbReader("Sottotipo_FA"))) Then
                        TipoFatt = dbReader("Sottotipo_FA")
                    Else
                        TipoFatt = 0
                    End If
                    If (Not Nullo_Vuoto(dbReader("Note_Fattura"))) Then
                        Note_Fattura = dbReader("Note_Fattura")
                    Else
                        Note_Fattura = ""
                    End If

                    If (Not Nullo_Vuoto(dbReader("Nome_File_FE"))) Then
                        NomeFile = dbReader("Nome_File_FE")
                    Else
                        NomeFile = ""
                    End If
                    ' Nothing in the nullable date keeps "no stored send date" apart from a real
                    ' date; together with Nome_File_FE it decides the file-name attempt digit
                    ' below.
                    If (Not Nullo_Vuoto(dbReader("Data_Agg_FE"))) Then
                        DataAgg_FE = dbReader("Data_Agg_FE")
                    Else
                        DataAgg_FE = Nothing
                    End If

                    If (Not Nullo_Vuoto(dbReader("Num_Doc_FE"))) Then
                        NumFattura_FE = dbReader("Num_Doc_FE")
                    Else
                        NumFattura_FE = ""
                    End If
                    If (Not Nullo_Vuoto(dbReader("Data_Doc_FE"))) Then
                        DataDoc_FE = dbReader("Data_Doc_FE")
                    Else
                        DataDoc_FE = Nothing
                    End If
                    If (Not Nullo_Vuoto(dbReader("Codice_CUP_FE"))) Then
                        CodCUP = dbReader("Codice_CUP_FE")
                    Else
                        CodCUP = ""
                    End If
                    If (Not Nullo_Vuoto(dbReader("Codice_CIG_FE"))) Then
                        CodCIG = dbReader("Codice_CIG_FE")
                    Else
                        CodCIG = ""
                    End If
                    If (Not Nullo_Vuoto(dbReader("Cond_Pag_FE"))) Then
                        CondPag = dbReader("Cond_Pag_FE")
                    Else
                        CondPag = ""
                    End If
                    If (Not Nullo_Vuoto(dbReader("IBAN"))) Then
                        IBAN = dbReader("IBAN")
                    Else
                        IBAN = ""
                    End If
                    ' EnteFatt 0 means the customer is a person from Anagrafica_Clienti; any other
                    ' value means an entity from Anagrafica_Enti_Fattura, looked up by the same
                    ' CodCliente.
                    If EnteFatt = 0 Then
                        'se è una fattura a persona fisica
                        StrSql = "SELECT Cognome, Nome, Indirizzo, Anagrafica_Clienti.Cap, Anagrafica_Clienti.Provincia, Anagrafica_Citta.Descrizione AS Citta, " & _
                                 "Codice_Fisc, Partita_IVA, Tabella_Nazionalita.Codice AS Nazionalita, EMailPEC_FE, Codice_Destinatario_FE " & _
                                 " FROM Anagrafica_Clienti " & _
                                 "LEFT JOIN Anagrafica_Citta ON Anagrafica_Clienti.Codice_Citta = Anagrafica_Citta.Codice_Citta " & _
                                 "LEFT JOIN Tabella_Nazionalita ON Anagrafica_Clienti.Nazionalita = Tabella_Nazionalita.Nazionalita " & _
                                 " WHERE Codice_Cliente=" & CChrQ(CodCliente)
                        ' Runs on dbCommandAux while dbReader is still open, which relies on
                        ' MultipleActiveResultSets in the connection string.
                        dbCommandAux.CommandText = StrSql
                        dbAdapter.SelectCommand = dbCommandAux
                        dbReaderAux = dbAdapter.SelectCommand.ExecuteReader
                        ' With several matching rows the last one read wins; with none, the _Terzi
                        ' variables keep the values left by the previous invoice.
                        While dbReaderAux.Read
                            If (Not Nullo_Vuoto(dbReaderAux("Cognome"))) Then
                                Cognome_Terzi = dbReaderAux("Cognome")
                            Else
                                Cognome_Terzi = ""
                            End If

                            If (Not Nullo_Vuoto(dbReaderAux("Nome"))) Then
                                Nome_Terzi = dbReaderAux("Nome")
                            Else
                                Nome_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Indirizzo"))) Then
                                Indirizzo_Terzi = dbReaderAux("Indirizzo")
                            Else
                                Indirizzo_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("CAP"))) Then
                                CAP_Terzi = dbReaderAux("CAP")
                            Else
                                CAP_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Provincia"))) Then
                                Prov_Terzi = dbReaderAux("Provincia")
                            Else
                                Prov_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Citta"))) Then
                                Citta_Terzi = dbReaderAux("Citta")
                            Else
                                Citta_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Codice_Fisc"))) Then
                                CodFisc_Terzi = dbReaderAux("Codice_Fisc")
                            Else
                                CodFisc_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Partita_IVA"))) Then
                                PartitaIVA_Terzi = dbReaderAux("Partita_IVA")
                            Else
                                PartitaIVA_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Nazionalita"))) Then
                                NazCli = dbReaderAux("Nazionalita")
                            Else
                                NazCli = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("EMailPEC_FE"))) Then
                                PEC_Destinatario = dbReaderAux("EMailPEC_FE")
                            Else
                                PEC_Destinatario = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Codice_Destinatario_FE"))) Then
                                CodDestinatario = dbReaderAux("Codice_Destinatario_FE")
                            Else
                                CodDestinatario = ""
                            End If
                        End While
                        dbReaderAux.Close()
                        dbReaderAux = Nothing
                    Else
                        'se è una fattura ad un ente
                        StrSql = "SELECT Rag_Soc, Indirizzo, Anagrafica_Enti_Fattura.Cap, Anagrafica_Enti_Fattura.Provincia, Anagrafica_Citta.Descrizione AS Citta, " & _
                                 "Codice_Fisc, Partita_IVA, Tipo_Ente, EMailPEC_FE, Codice_Destinatario_FE, Tabella_Nazionalita.Codice AS Nazionalita " & _
                                 " FROM Anagrafica_Enti_Fattura" & _
                                 " LEFT JOIN Anagrafica_Citta ON Anagrafica_Enti_Fattura.Codice_Citta = Anagrafica_Citta.Codice_Citta" & _
                                 " LEFT JOIN Tabella_Nazionalita ON Anagrafica_Enti_Fattura.Nazionalita = Tabella_Nazionalita.Nazionalita" & _
                                 " WHERE Codice_Ente=" & CChrQ(CodCliente)
                        ' The entity query fills Denominazione_Terzi in place of first and last
                        ' name, plus Tipo_Ente; PEC address, recipient code and nationality are
                        ' read exactly as in the person branch.
                        dbCommandAux.CommandText = StrSql
                        dbAdapter.SelectCommand = dbCommandAux
                        dbReaderAux = dbAdapter.SelectCommand.ExecuteReader
                        While dbReaderAux.Read
                            If (Not Nullo_Vuoto(dbReaderAux("Rag_Soc"))) Then
                                Denominazione_Terzi = dbReaderAux("Rag_Soc")
                            Else
                                Denominazione_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Indirizzo"))) Then
                                Indirizzo_Terzi = dbReaderAux("Indirizzo")
                            Else
                                Indirizzo_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("CAP"))) Then
                                CAP_Terzi = dbReaderAux("CAP")
                            Else
                                CAP_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Provincia"))) Then
                                Prov_Terzi = dbReaderAux("Provincia")
                            Else
                                Prov_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Citta"))) Then
                                Citta_Terzi = dbReaderAux("Citta")
                            Else
                                Citta_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Codice_Fisc"))) Then
                                CodFisc_Terzi = dbReaderAux("Codice_Fisc")
                            Else
                                CodFisc_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Partita_IVA"))) Then
                                PartitaIVA_Terzi = dbReaderAux("Partita_IVA")
                            Else
                                PartitaIVA_Terzi = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Tipo_Ente"))) Then
                                Tipo_Ente = dbReaderAux("Tipo_Ente")
                            Else
                                Tipo_Ente = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("EMailPEC_FE"))) Then
                                PEC_Destinatario = dbReaderAux("EMailPEC_FE")
                            Else
                                PEC_Destinatario = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Codice_Destinatario_FE"))) Then
                                CodDestinatario = dbReaderAux("Codice_Destinatario_FE")
                            Else
                                CodDestinatario = ""
                            End If
                            If (Not Nullo_Vuoto(dbReaderAux("Nazionalita"))) Then
                                NazCli = dbReaderAux("Nazionalita")
                            Else
                                NazCli = ""
                            End If
                        End While
                        dbReaderAux.Close()
                        dbReaderAux = Nothing
                    End If

                    ' The per-invoice flags start True and turn False on failure.
                    Invoiced = True
                    ' Resp_FE tracks file creation, Validazione_OK the remote check and Invio_OK
                    ' the send; they are reset for each header together with the send results, so
                    ' no outcome carries over from the previous invoice.
                    Resp_FE = True
                    Validazione_OK = True
                    Invio_OK = True
                    Errore_FE = Nothing
                    DataAgg = Nothing
                    ID_FE = 0
                    StatoCodeFE = 0
                    MsgDati = ""

                    ' Issuer checks: VAT number and tax code, address, postcode, city and tax
                    ' regime must all be present. A failure is logged with the missing fields and
                    ' clears Invoiced, which skips the XML for this invoice and makes the function
                    ' return 1.
                    If Nullo_Vuoto(PartitaIVA) Or Nullo_Vuoto(CodFisc) Or Nullo_Vuoto(Indirizzo) Or Nullo_Vuoto(CAP) Or Nullo_Vuoto(Citta) Or Nullo_Vuoto(Reg_Fisc) Then
                        ' MsgDati collects one " - field" fragment per missing item: a missing
                        ' address and postcode give " - indirizzo - CAP".
                        If Nullo_Vuoto(PartitaIVA) Or Nullo_Vuoto(CodFisc) Then MsgDati = MsgDati & " - codice fiscale o partita IVA"
                        If Nullo_Vuoto(Indirizzo) Then MsgDati = MsgDati & " - indirizzo"
                        If Nullo_Vuoto(Citta) Then MsgDati = MsgDati & " - comune"
                        If Nullo_Vuoto(CAP) Then MsgDati = MsgDati & " - CAP"
                        If Nullo_Vuoto(Reg_Fisc) Then MsgDati = MsgDati & " - regime fiscale"
                        WriteToFile(Now.ToString & " - Dati anagrafici della ragione sociale mancanti per la fattura " & CodContatore & " " & CodFissi & " del " & DataInser & " : " & MsgDati & vbCrLf, LogFile)
                        Invoiced = False
                    End If

                    MsgDati = ""
                    ' And binds tighter than Or, so this fires when both the customer's tax code
                    ' and VAT number are empty, or when any of address, postcode, city or province
                    ' is empty; one of the two identifiers is enough. The message line lists the
                    ' identifiers when either one is empty.
                    If Nullo_Vuoto(CodFisc_Terzi) And Nullo_Vuoto(PartitaIVA_Terzi) Or Nullo_Vuoto(Indirizzo_Terzi) Or Nullo_Vuoto(CAP_Terzi) Or Nullo_Vuoto(Citta_Terzi) Or Nullo_Vuoto(Prov_Terzi) Then
                        If Nullo_Vuoto(PartitaIVA_Terzi) Or Nullo_Vuoto(CodFisc_Terzi) Then MsgDati = MsgDati & " - codice fiscale o partita IVA"
                        If Nullo_Vuoto(Indirizzo_Terzi) Then MsgDati = MsgDati & " - indirizzo"
                        If Nullo_Vuoto(CAP_Terzi) Then MsgDati = MsgDati & " - CAP"
                        If Nullo_Vuoto(Citta_Terzi) Then MsgDati = MsgDati & " - comune"
                        If Nullo_Vuoto(Prov_Terzi) Then MsgDati = MsgDati & " - provincia"
                        WriteToFile(Now.ToString & " - Dati anagrafici dell'utente mancanti per la fattura " & CodContatore & " " & CodFissi & " del " & DataInser & " : " & MsgDati & vbCrLf, LogFile)
                        Invoiced = False
                    End If

                    ' The province must be a code of at most two characters; a longer value, such
                    ' as a full province name, fails the invoice.
                    If Not Nullo_Vuoto(Prov_Terzi) Then
                        If Len(Prov_Terzi) > 2 Then
                            WriteToFile(Now.ToString & " - Provincia dell'utente non valida per la fattura " & CodContatore & " " & CodFissi & " del " & DataInser & vbCrLf, LogFile)
                            Invoiced = False
                        End If
                    End If

                    ' Only invoices that passed every check produce a file; the others are skipped
                    ' but still advance the progress bar.
                    If Invoiced Then
                        ' The counter row's ID for this numbering series becomes a two-digit part
                        ' of the file name. DLookupQ opens its own connection and returns Nothing
                        ' when no row matches, which converts to 0 here.
                        ContaFatture = DLookupQ("ID", "Contatori_Fatture_Testate", "CodiceContatore=" & CChrQ(CodContatore), Nothing)
                        ' A stored file name together with a stored update date marks an invoice
                        ' produced before; the digit at position 14 of that name is read as the
                        ' previous attempt number and incremented so the new file gets a different
                        ' name. Otherwise the attempt number is 0.
                        If (Not Nullo_Vuoto(NomeFile)) And (Not Nullo_Vuoto(DataAgg_FE)) Then
                            ' Position 14 is where the attempt digit lands when the issuer tax
                            ' code has 11 characters: "IT" plus 11 characters fill positions 1 to
                            ' 13. A previous digit 0 gives 1 here, and 9 gives 10, which adds two
                            ' characters to the name.
                            Num_rec = CInt(Mid(NomeFile, 14, 1))
                            Num_rec = Num_rec + 1
                        Else
                            Num_rec = 0
                        End If

                        ' Name layout: "IT", issuer tax code, attempt number, two-digit year of
                        ' the registration date, counter ID padded or cut to 2 digits, underscore,
                        ' movement number padded or cut to 5 digits. Counter ID 7 and movement 42
                        ' end the name in "07_00042.xml"; movement 123456 becomes "23456", because
                        ' RiempiTronca keeps the rightmost digits.
                        FileName = "IT" & CodFisc & _
                                    CStr(Num_rec) & _
                                    Format(DataInser, "yy") & _
                                    RiempiTronca(CStr(ContaFatture), 2, "0", "s") & "_" & _
                                    RiempiTronca(CStr(NumMov), 5, "0", "s") & ".xml"


                        'Creazione della fattura elettronica
                        fattura = New FatturaElettronica_v1_2.FatturaElettronicaType
                        ' The document is assembled top-down: header parts (transmission, issuer,
                        ' customer) first, then one body with general data, lines, VAT summaries
                        ' and optional payment data; nothing reaches disk until
                        ' SaveFatturaPA_v1_2.
                        head = New FatturaElettronica_v1_2.FatturaElettronicaHeaderType

                        ' Creazione oggetto DatiTrasmissione 
                        trasmissione = New FatturaElettronica_v1_2.DatiTrasmissioneType
                        ' The transmitter is identified by the issuer's tax code, the same code
                        ' that starts the file name.
                        trasmittenteFisc = New FatturaElettronica_v1_2.IdFiscaleType
                        trasmittenteFisc.IdPaese = "IT"
                        trasmittenteFisc.IdCodice = CodFisc
                        trasmissione.IdTrasmittente = trasmittenteFisc
                        ' Transmission progressive: series code plus document code with
                        ' underscores removed, cut to ten characters; "B2" and "12_345" give
                        ' "B212345".
                        trasmissione.ProgressivoInvio = Microsoft.VisualBasic.Left(CodContatore & Replace(CodFissi, "_", ""), 10)
                        ' Without a recipient code the fixed seven-zero code is sent; a PEC
                        ' address, when stored, is added in either case.
                        If Not Nullo_Vuoto(CodDestinatario) Then
                            trasmissione.CodiceDestinatario = CodDestinatario
                        Else
                            trasmissione.CodiceDestinatario = "0000000"
                        End If
                        If Not Nullo_Vuoto(PEC_Destinatario) Then trasmissione.PECDestinatario = PEC_Destinatario

                        ' An empty contacts object is attached with none of its fields set.
                        contatti = New FatturaElettronica_v1_2.ContattiTrasmittenteType
                        trasmissione.ContattiTrasmittente = contatti

                        head.DatiTrasmissione = trasmissione

                        ' Creazione oggetto CedentePrestatore
                        cedente = New FatturaElettronica_v1_2.CedentePrestatoreType

                        cedente_dati = New FatturaElettronica_v1_2.DatiAnagraficiCedenteType
                        cedenteFisc = New FatturaElettronica_v1_2.IdFiscaleType
                        cedente_anagrafica = New FatturaElettronica_v1_2.AnagraficaType
                        cedente_sede = New FatturaElettronica_v1_2.IndirizzoType

                        ' The issuer's fiscal ID uses its VAT number, and both its fiscal country
                        ' and its address country are fixed to IT.
                        cedenteFisc.IdPaese = "IT"
                        cedenteFisc.IdCodice = PartitaIVA
                        cedente_dati.IdFiscaleIVA = cedenteFisc

                        cedente_anagrafica.Denominazione = Denominazione
                        cedente_dati.Anagrafica = cedente_anagrafica
                        cedente_dati.RegimeFiscale = Reg_Fisc

                        cedente_sede.Indirizzo = Indirizzo
                        cedente_sede.CAP = CAP
                        cedente_sede.Comune = Citta
                        cedente_sede.Nazione = "IT"

                        cedente.DatiAnagrafici = cedente_dati
                        cedente.Sede = cedente_sede

                        head.CedentePrestatore = cedente

                        ' Creazione oggetto Cessionario
                        cessionario = New FatturaElettronica_v1_2.CessionarioCommittenteType

                        cessionario_dati = New FatturaElettronica_v1_2.DatiAnagraficiCessionarioType

                        cessionario_anagrafica = New FatturaElettronica_v1_2.AnagraficaType

                        cessionario_sede = New FatturaElettronica_v1_2.IndirizzoType

                        ' With a VAT number the customer gets a fiscal ID in its nationality code
                        ' (IT when none) plus the tax code when present; without one only the tax
                        ' code is set, and the customer check above guarantees it is not empty in
                        ' that case.
                        If Not Nullo_Vuoto(PartitaIVA_Terzi) Then
                            cessionarioFisc = New FatturaElettronica_v1_2.IdFiscaleType

                            If Nullo_Vuoto(NazCli) Then
                                cessionarioFisc.IdPaese = "IT"
                            Else
                                cessionarioFisc.IdPaese = NazCli
                            End If
                            cessionarioFisc.IdCodice = PartitaIVA_Terzi

                            cessionario_dati.IdFiscaleIVA = cessionarioFisc

                            If Not Nullo_Vuoto(CodFisc_Terzi) Then cessionario_dati.CodiceFiscale = CodFisc_Terzi

                        Else
                            cessionario_dati.CodiceFiscale = CodFisc_Terzi
                        End If

                        ' A person gets last and first name, an entity its company name; each
                        ' lookup above fills only the variables of its own kind.
                        If EnteFatt = 0 Then
                            cessionario_anagrafica.Cognome = Cognome_Terzi
                            cessionario_anagrafica.Nome = Nome_Terzi
                        Else
                            cessionario_anagrafica.Denominazione = Denominazione_Terzi
                        End If

                        cessionario_dati.Anagrafica = cessionario_anagrafica

                        cessionario_sede.Indirizzo = Indirizzo_Terzi
                        cessionario_sede.CAP = CAP_Terzi
                        cessionario_sede.Comune = Citta_Terzi
                        cessionario_sede.Provincia = Prov_Terzi

                        ' The address country follows the same rule as the fiscal ID: the stored
                        ' nationality code, or IT when empty.
                        If Nullo_Vuoto(NazCli) Then
                            cessionario_sede.Nazione = "IT"
                        Else
                            cessionario_sede.Nazione = NazCli
                        End If

                        cessionario.Sede = cessionario_sede

                        cessionario.DatiAnagrafici = cessionario_dati

                        head.CessionarioCommittente = cessionario

                        fattura.FatturaElettronicaHeader = head

                        body = New FatturaElettronica_v1_2.FatturaElettronicaBodyType

                        dati_generali = New FatturaElettronica_v1_2.DatiGeneraliType
                        generali_doc = New FatturaElettronica_v1_2.DatiGeneraliDocumentoType
                        ' Header kind 1 produces TD01; every other value produces TD04 and links
                        ' each distinct referenced invoice recorded on the staged lines.
                        If TipoFatt = 1 Then
                            generali_doc.TipoDocumento = "TD01"
                        Else
                            generali_doc.TipoDocumento = "TD04"

                            ' Grouping collapses the many lines that point to the same referenced
                            ' invoice into one reference.
                            StrSql = "SELECT Codice_Prov, CodiceContatore_Prov, Data_Acquisto AS Data_Reg_Prov " & _
                                     " FROM wTmp_Esporta_Fatture" & _
                                     " WHERE Codice=" & CChrQ(CodFissi) & " AND CodiceContatore=" & CChrQ(CodContatore) & " AND Not Codice_Prov Is Null" & _
                                     " GROUP BY Codice_Prov, CodiceContatore_Prov, Data_Acquisto"
                            dbCommandAux.CommandText = StrSql
                            dbAdapter.SelectCommand = dbCommandAux
                            dbReaderAux = dbAdapter.SelectCommand.ExecuteReader
                            While dbReaderAux.Read
                                ' A reference is added only when code, series and date are all
                                ' present; incomplete references are skipped without a log entry.
                                If Not Nullo_Vuoto(dbReaderAux("Codice_Prov")) And Not Nullo_Vuoto(dbReaderAux("CodiceContatore_Prov")) And (Not Nullo_Vuoto(dbReaderAux("Data_Reg_Prov"))) Then
                                    CodiceProv = dbReaderAux("Codice_Prov")
                                    CodContatoreProv = dbReaderAux("CodiceContatore_Prov")
                                    DataRegProv = dbReaderAux("Data_Reg_Prov")
                                    doc_corr = New FatturaElettronica_v1_2.DatiDocumentiCorrelatiType
                                    ' The referenced ID uses the same series_code layout as the
                                    ' Numero set below for each exported document; series "B2" and
                                    ' code "00015" give "B2_00015".
                                    doc_corr.IdDocumento = CodContatoreProv & "_" & CodiceProv
                                    doc_corr.Data = Format(DataRegProv, "yyyy-MM-dd")

                                    dati_generali.AddDatoFattureCollegate(doc_corr)
                                End If
                            End While
                            dbReaderAux.Close()
                            dbReaderAux = Nothing
                        End If

                        generali_doc.Divisa = "EUR"
                        generali_doc.Data = Format(DataInser, "yyyy-MM-dd")
                        ' Document number as series_code, for example "B2_00015".
                        generali_doc.Numero = CodContatore & "_" & CodFissi
                        If Not Nullo_Vuoto(Note_Fattura) Then
                            ' The reason text is cut to 200 characters before it is added.
                            Note_Fattura = Microsoft.VisualBasic.Left(Note_Fattura, 200)
                            generali_doc.AddCausale(Note_Fattura)
                        End If
                        ' A zero total is left out of the document; any other total is written as
                        ' a positive two-decimal amount, so 122 becomes "122.00".
                        If ImportoFat <> 0 Then
                            ImportoFat = Math.Abs(ImportoFat)
                            generali_doc.ImportoTotaleDocumento = FormattaNumero(ImportoFat)
                        End If

                        If TipoFatt = 1 Then

                            ' For ordinary invoices the contract reference comes from the header's
                            ' own CUP and CIG and is added only when a CIG exists; a missing
                            ' contract number is written as "0" and a missing date is left out.
                            If Not Nullo_Vuoto(CodCIG) Then
                                doc_contr = New FatturaElettronica_v1_2.DatiDocumentiCorrelatiType
                                If Nullo_Vuoto(NumFattura_FE) Then NumFattura_FE = "0"
                                doc_contr.IdDocumento = NumFattura_FE
                                If Not Nullo_Vuoto(DataDoc_FE) Then doc_contr.Data = Format(DataDoc_FE, "yyyy-MM-dd")
                                If Not Nullo_Vuoto(CodCUP) Then doc_contr.CodiceCUP = CodCUP
                                doc_contr.CodiceCIG = CodCIG
                                dati_generali.AddDatoContratto(doc_contr)
                            End If
                        Else
                            ' On the TD04 path the contract data come from the referenced invoices
                            ' copied onto the staged lines, and each distinct combination with a
                            ' CIG adds one contract reference. After the loop CodCIG holds the
                            ' last row's value, which decides the transmission format below.
                            StrSql = "SELECT DISTINCT Num_Doc_FE, Data_Doc_FE, Codice_CUP_FE, Codice_CIG_FE " & _
                                     " FROM wTmp_Esporta_Fatture" & _
                                     " WHERE Codice=" & CChrQ(CodFissi) & " AND CodiceContatore=" & CChrQ(CodContatore)
                            dbCommandAux.CommandText = StrSql
                            dbAdapter.SelectCommand = dbCommandAux
                            dbReaderAux = dbAdapter.SelectCommand.ExecuteReader
                            While dbReaderAux.Read
                                If Not Nullo_Vuoto(dbReaderAux("Num_Doc_FE")) Then
                                    NumFattura_FE = dbReaderAux("Num_Doc_FE")
                                Else
                                    NumFattura_FE = ""
                                End If

                                If Not Nullo_Vuoto(dbReaderAux("Data_Doc_FE")) Then
                                    DataDoc_FE = dbReaderAux("Data_Doc_FE")
                                Else
                                    DataDoc_FE = Nothing
                                End If

                                If Not Nullo_Vuoto(dbReaderAux("Codice_CUP_FE")) Then
                                    CodCUP = dbReaderAux("Codice_CUP_FE")
                                Else
                                    CodCUP = ""
                                End If

                                If Not Nullo_Vuoto(dbReaderAux("Codice_CIG_FE")) Then
                                    CodCIG = dbReaderAux("Codice_CIG_FE")
                                Else
                                    CodCIG = ""
                                End If

                                If Not Nullo_Vuoto(CodCIG) Then
                                    doc_contr = New FatturaElettronica_v1_2.DatiDocumentiCorrelatiType
                                    If Nullo_Vuoto(NumFattura_FE) Then NumFattura_FE = "0"
                                    doc_contr.IdDocumento = NumFattura_FE
                                    If Not Nullo_Vuoto(DataDoc_FE) Then doc_contr.Data = Format(DataDoc_FE, "yyyy-MM-dd")
                                    If Not Nullo_Vuoto(CodCUP) Then doc_contr.CodiceCUP = CodCUP
                                    doc_contr.CodiceCIG = CodCIG

                                    dati_generali.AddDatoContratto(doc_contr)
                                End If
                            End While
                            dbReaderAux.Close()
                            dbReaderAux = Nothing

                        End If

                        ' A CIG selects the public-administration format FPA12, otherwise the
                        ' private format FPR12; the version attribute set after the body follows
                        ' the same rule and the two must agree.
                        If Not Nullo_Vuoto(CodCIG) Then
                            trasmissione.FormatoTrasmissione = "FPA12"
                        Else
                            trasmissione.FormatoTrasmissione = "FPR12"
                        End If

                        dati_generali.DatiGeneraliDocumento = generali_doc

                        body.DatiGenerali = dati_generali

                        'Dati Bollo
                        If Not Nullo_Vuoto(BolloDes) Then
                            ' A non-empty stamp description marks the document as carrying the
                            ' virtual stamp; the stamp amount defaults to 2 when the header stores
                            ' 0, giving "2.00".
                            bollo = New FatturaElettronica_v1_2.DatiBolloType
                            bollo.BolloVirtuale = "SI"
                            If ImpBollo = 0 Then
                                ImpBolloDoc = 2
                            Else
                                ImpBolloDoc = ImpBollo
                            End If
                            bollo.ImportoBollo = FormattaNumero(ImpBolloDoc)
                            generali_doc.DatiBollo = bollo
                        End If

                        beni_servizi = New FatturaElettronica_v1_2.DatiBeniServiziType

                        ' A positive stamp amount is also billed as its own line, inserted into
                        ' the work table for this invoice so the line and summary queries below
                        ' include it; with amount 0 only the stamp block above is written.
                        If ImpBollo > 0 Then
                            StrSql = "INSERT INTO wTmp_Esporta_Fatture " & _
                                     "(Codice, CodiceContatore, DesProdotto, Qta, Prezzo_Unitario, Imponibile, Codice_Contabile) " & _
                                     " VALUES (" & CChrQ(CodFissi) & ", " & CChrQ(CodContatore) & ", 'Bollo in fattura', 1, " & _
                                     Num_SqlQ(ImpBollo) & ", " & Num_SqlQ(ImpBollo) & ", 'N1')"
                            dbCommandAux.CommandText = StrSql
                            righe_Inser = dbCommandAux.ExecuteNonQuery
                        End If

                        ' Line numbers start at 1 and continue across the ungrouped and the
                        ' grouped line queries.
                        row = 1
                        ' Lines with IDPag 0 are exported one per staged row.
                        StrSql = "SELECT DesProdotto, Qta, Prezzo_Unitario, Imponibile, Imponibile+IVA AS Totale, Aliquota_IVA, Codice_Contabile AS Natura " & _
                                 " FROM wTmp_Esporta_Fatture" & _
                                 " WHERE Codice=" & CChrQ(CodFissi) & " AND CodiceContatore=" & CChrQ(CodContatore) & " AND IDPag=0"

                        dbCommandAux.CommandText = StrSql
                        dbAdapter.SelectCommand = dbCommandAux
                        dbReaderAux = dbAdapter.SelectCommand.ExecuteReader

                        While dbReaderAux.Read
                            riga = New FatturaElettronica_v1_2.DettaglioLineeType
                            riga.NumeroLinea = row
                            ' The description is assigned straight from the reader, so a NULL
                            ' DesProdotto fails the String conversion here and ends the run with
                            ' -1.
                            riga.Descrizione = dbReaderAux("DesProdotto")
                            riga.Quantita = FormattaNumero(dbReaderAux("Qta"))
                            ' The unit price is derived from the taxable amount rather than read
                            ' from Prezzo_Unitario: Imponibile 30 with Qta 3 gives 10.00. A
                            ' quantity of 0 raises a division error that ends the run with -1.
                            ImponibileUnit = CDec(dbReaderAux("Imponibile") / dbReaderAux("Qta"))
                            riga.PrezzoUnitario = FormattaNumero(ImponibileUnit)
                            riga.PrezzoTotale = FormattaNumero(dbReaderAux("Imponibile"))

                            riga.AliquotaIVA = FormattaNumero(dbReaderAux("Aliquota_IVA"))

                            ' The nature code is written only for zero-rate lines; the nature
                            ' staged from Tabella_IVA is used when present, N1 otherwise.
                            If dbReaderAux("Aliquota_IVA") = 0 Then
                                'Quando ho il rigo e non il bollo devo inserire la natura indicata nel rigo
                                If Not Nullo_Vuoto(dbReaderAux("Natura")) Then
                                    riga.Natura = dbReaderAux("Natura")
                                Else
                                    riga.Natura = "N1"
                                End If
                            End If

                            beni_servizi.AddDettaglioLinee(riga)
                            row = row + 1
                        End While

                        dbReaderAux.Close()
                        dbReaderAux = Nothing

                        ' Lines with a nonzero IDPag are merged per IDPag, description, quantity,
                        ' rate and nature into one line whose total is the sum of their taxable
                        ' amounts.
                        StrSql = "SELECT DesProdotto, Qta, SUM(Imponibile) AS TotImponibile, SUM(Imponibile+IVA) AS Totale, Aliquota_IVA, Codice_Contabile AS Natura " & _
                                 " FROM wTmp_Esporta_Fatture" & _
                                 " WHERE Codice=" & CChrQ(CodFissi) & " AND CodiceContatore=" & CChrQ(CodContatore) & " AND IDPag<>0 " & _
                                 " GROUP BY IDPag, DesProdotto, Qta, Aliquota_IVA, Codice_Contabile"

                        dbCommandAux.CommandText = StrSql
                        dbAdapter.SelectCommand = dbCommandAux
                        dbReaderAux = dbAdapter.SelectCommand.ExecuteReader

                        While dbReaderAux.Read
                            riga_gruppo = New FatturaElettronica_v1_2.DettaglioLineeType

                            riga_gruppo.NumeroLinea = row
                            riga_gruppo.Descrizione = dbReaderAux("DesProdotto")
                            riga_gruppo.Quantita = FormattaNumero(dbReaderAux("Qta"))
                            ' The unit price divides the summed taxable amount by the shared
                            ' quantity: two rows of 15 with Qta 2 give a total of 30 and a unit
                            ' price of 15.00.
                            ImponibileUnit = CDec(dbReaderAux("TotImponibile") / dbReaderAux("Qta"))
                            riga_gruppo.PrezzoUnitario = FormattaNumero(ImponibileUnit)
                            riga_gruppo.PrezzoTotale = FormattaNumero(dbReaderAux("TotImponibile"))
                            riga_gruppo.AliquotaIVA = FormattaNumero(dbReaderAux("Aliquota_IVA"))
                            If dbReaderAux("Aliquota_IVA") = 0 Then
                                'Quando ho il rigo gruppo devo inserire la natura indicata nel rigo gruppo
                                If Not Nullo_Vuoto(dbReaderAux("Natura")) Then
                                    riga_gruppo.Natura = dbReaderAux("Natura")
                                Else
                                    riga_gruppo.Natura = "N1"
                                End If
                            End If

                            beni_servizi.AddDettaglioLinee(riga_gruppo)
                            row = row + 1
                        End While

                        dbReaderAux.Close()
                        dbReaderAux = Nothing

                        Dim row_Sc2 As Object = 1

                        ' VAT summary: one block per rate, nature and split-payment flag, summing
                        ' taxable amount and tax over every staged line of this invoice, including
                        ' the stamp line and both line kinds above.
                        StrSql = "SELECT Aliquota_IVA, SUM(Imponibile) AS TotImponibile, SUM(IVA) AS TotIVA, Codice_Contabile AS Natura, Competenza AS SplitPay " & _
                                 " FROM wTmp_Esporta_Fatture" & _
                                 " WHERE Codice=" & CChrQ(CodFissi) & " AND CodiceContatore=" & CChrQ(CodContatore) & _
                                 " GROUP BY Aliquota_IVA, Codice_Contabile, Competenza "

                        dbCommandAux.CommandText = StrSql
                        dbAdapter.SelectCommand = dbCommandAux
                        dbReaderAux = dbAdapter.SelectCommand.ExecuteReader

                        While dbReaderAux.Read
                            datiRie = New FatturaElettronica_v1_2.DatiRiepilogoType

                            datiRie.AliquotaIVA = FormattaNumero(dbReaderAux("Aliquota_IVA"))
                            If dbReaderAux("Aliquota_IVA") = 0 Then
                                'Quando il dato riepilogo IVA e a zero indico la natura.
                                If Not Nullo_Vuoto(dbReaderAux("Natura")) Then
                                    datiRie.Natura = dbReaderAux("Natura")
                                Else
                                    datiRie.Natura = "N1"
                                End If
                            End If
                            ' SplitPay is the Competenza flag staged when the alternate _S VAT
                            ' pair was used; such blocks get eligibility "S" and a fixed reference
                            ' text.
                            If dbReaderAux("SplitPay") <> 0 Then
                                datiRie.EsigibilitaIVA = "S"
                                datiRie.RiferimentoNormativo = "IVA scissione dei pagamenti - Art. 17-ter del D.P.R. n. 633/1972"

                            End If
                            datiRie.ImponibileImporto = FormattaNumero(dbReaderAux("TotImponibile"))
                            datiRie.Imposta = FormattaNumero(dbReaderAux("TotIVA"))
                            beni_servizi.AddDatiRiepilogo(datiRie)
                            row_Sc2 = row_Sc2 + 1
                        End While

                        dbReaderAux.Close()
                        dbReaderAux = Nothing

                        body.DatiBeniServizi = beni_servizi

                        ' Payment data are optional and built only when the header carries payment
                        ' conditions.
                        If Not Nullo_Vuoto(CondPag) Then

                            ' A missing IBAN stops the whole batch: the function returns -1 at
                            ' once and later headers are not processed.
                            If Nullo_Vuoto(IBAN) Then
                                Gestione_Fatture = -1
                                strMess = "IBAN mancante per la ragione sociale"
                                WriteToFile(Now.ToString & " - " & strMess & vbCrLf, LogFile)
                                Exit Function
                            End If

                            pagameto = New FatturaElettronica_v1_2.DatiPagamentoType

                            pagameto.CondizioniPagamento = CondPag

                            ' wTmp_VenditeTrans serves as a scratch list of instalments for this
                            ' one invoice, so it is emptied first; rows are written through the
                            ' _SQL name and read back under aliases below.
                            StrSql = "DELETE FROM wTmp_VenditeTrans "
                            dbCommandAux.CommandText = StrSql
                            righe_Inser = dbCommandAux.ExecuteNonQuery

                            ' Instalments linked to lines through ID_Pagamento, reached via the
                            ' movement's CodiceN in Gestione_Pagamenti; DISTINCT keeps one copy
                            ' when several lines point to the same instalment.
                            StrSql = "INSERT INTO wTmp_VenditeTrans_SQL (Cd_Intestazione, Data_Transazione, Importo) " & _
                                     " SELECT DISTINCT Gestione_Pagamenti.Tipo_Scadenza, Gestione_Pagamenti.Scadenza_Pagamento, Gestione_Pagamenti.Costo_Pagamento " & _
                                     " FROM wTmp_Esporta_Fatture INNER JOIN PN_Movimenti ON wTmp_Esporta_Fatture.ID_Pagamento = PN_Movimenti.ID " & _
                                     "INNER JOIN Gestione_Pagamenti ON PN_Movimenti.CodiceN = Gestione_Pagamenti.ID " & _
                                     " WHERE wTmp_Esporta_Fatture.Codice=" & CChrQ(CodFissi) & " AND wTmp_Esporta_Fatture.CodiceContatore=" & CChrQ(CodContatore) & _
                                     " AND wTmp_Esporta_Fatture.ID_Pagamento<>0 "

                            dbCommandAux.CommandText = StrSql
                            righe_Inser = dbCommandAux.ExecuteNonQuery

                            ' Instalments for lines with ID_Pagamento 0 are found by matching
                            ' Gestione_Pagamenti.Cd_Transazione against those lines' IDRiga.
                            StrSql = "INSERT INTO wTmp_VenditeTrans_SQL (Cd_Intestazione, Data_Transazione, Importo) " & _
                                     " SELECT DISTINCT Gestione_Pagamenti.Tipo_Scadenza, Gestione_Pagamenti.Scadenza_Pagamento, Gestione_Pagamenti.Costo_Pagamento " & _
                                     " FROM Gestione_Pagamenti " & _
                                     " WHERE Cd_Transazione IN (SELECT IDRiga FROM wTmp_Esporta_Fatture WHERE Codice=" & CChrQ(CodFissi) & " AND CodiceContatore=" & CChrQ(CodContatore) & _
                                     " AND wTmp_Esporta_Fatture.ID_Pagamento=0) "
                            dbCommandAux.CommandText = StrSql
                            righe_Inser = dbCommandAux.ExecuteNonQuery

                            ' The inner join with Tabella_Pagamento drops instalments whose
                            ' payment type has no row there, so they never reach the document.
                            StrSql = "SELECT Cd_Intestazione AS Tipo_Scadenza, Data_Transazione AS Scadenza_Pagamento, Importo AS Costo_Pagamento, Tabella_Pagamento.Pagamento, Tabella_Pagamento.Codice_FE " & _
                                     " FROM wTmp_VenditeTrans INNER JOIN Tabella_Pagamento ON wTmp_VenditeTrans.Cd_Intestazione=Tabella_Pagamento.Cd_Pagamento "

                            dbCommandAux.CommandText = StrSql
                            dbAdapter.SelectCommand = dbCommandAux
                            dbReaderAux = dbAdapter.SelectCommand.ExecuteReader
                            While dbReaderAux.Read
                                dett_pagamento = New FatturaElettronica_v1_2.DettaglioPagamentoType
                                TipoScad = dbReaderAux("Tipo_Scadenza")
                                DataScadPag = dbReaderAux("Scadenza_Pagamento")
                                ImportoUnit = dbReaderAux("Costo_Pagamento")
                                DesPagamento = dbReaderAux("Pagamento")

                                If (Not Nullo_Vuoto(dbReaderAux("Codice_FE"))) Then
                                    CodiceFE = dbReaderAux("Codice_FE")
                                Else
                                    CodiceFE = ""
                                End If

                                ' Each instalment needs an electronic-invoice payment code; one
                                ' without it stops the whole batch with -1, like a missing IBAN.
                                ' Amount and due date come from the instalment, the IBAN from the
                                ' issuer.
                                If Not Nullo_Vuoto(CodiceFE) Then
                                    dett_pagamento.ModalitaPagamento = CodiceFE
                                    dett_pagamento.DataScadenzaPagamento = Format(DataScadPag, "yyyy-MM-dd")
                                    dett_pagamento.ImportoPagamento = FormattaNumero(ImportoUnit)
                                    dett_pagamento.IBAN = IBAN
                                    pagameto.AddDettaglioPagamento(dett_pagamento)
                                Else
                                    Gestione_Fatture = -1
                                    strMess = "Codice per fatturazione elettronica non definito per la modalità di pagamento: " & DesPagamento
                                    WriteToFile(Now.ToString & " - " & strMess & vbCrLf, LogFile)
                                    Exit Function
                                End If
                            End While
                            dbReaderAux.Close()
                            dbReaderAux = Nothing

                            body.AddDatoPagamento(pagameto)

                        End If

                        ' One body is added per document object, so each XML file holds a single
                        ' invoice.
                        fattura.AddFatturaElettronicaBody(body)
                        If Not Nullo_Vuoto(CodCIG) Then
                            fattura.versione = "FPA12"
                        Else
                            fattura.versione = "FPR12"
                        End If

                        ' Path_FE may be stored with or without a trailing backslash; both give
                        ' exactly one separator before the file name.
                        If Microsoft.VisualBasic.Right(Path_FE, 1) = "\" Then
                            FileOutput = Path_FE & FileName
                        Else
                            FileOutput = Path_FE & "\" & FileName
                        End If


                        'Salvataggio della fattura elettronica
                        FatturaPA.SaveFatturaPA_v1_2(fattura, FileOutput)

                        'Verifichiamo la corretta creazione del file xml della fattura
                        If String.IsNullOrEmpty(Dir(FileOutput, vbNormal)) Then
                            ' Dir returns an empty string when the file does not exist, which is
                            ' how a failed save is detected; Resp_FE false then skips validation,
                            ' sending and the status update in mode 2 and makes the function
                            ' return 1, while mode 1 still records the file name below.
                            Resp_FE = False
                            strMess = "Si è verificato un errore durante la creazione del file XML per la fattura: " & CodContatore & " " & CodFissi
                            WriteToFile(Now.ToString & " - " & strMess & vbCrLf, LogFile)
                        End If

                        'Se l'utente ha selezionato la fatturazione elettronica si eseguono le relative azioni
                        If op = 2 Then
                            If Resp_FE Then
                                ' Remote validation of the saved file; a non-empty Error marks it
                                ' invalid, keeps the message for Log_FE, and the file is not sent.
                                WebTec.FAE_Verify(FileOutput, "")
                                If Not Nullo_Vuoto(WebTec.Error) Then
                                    Validazione_OK = False
                                    Errore_FE = WebTec.Error
                                    strMess = "Errore durante la validazione del file XML per la fattura: " & CodContatore & " " & CodFissi & " - " & Errore_FE
                                    WriteToFile(Now.ToString & " - " & strMess & vbCrLf, LogFile)
                                End If

                                If Validazione_OK Then
                                    'Se è andato a buon fine invio della fattura al sistema di sdi
                                    ID_FE = WebTec.FAE_Send(FileOutput, False, "EC01")
                                    ' A positive return is the queue ID of the sent invoice; zero
                                    ' or less means the send failed, which has already cleared
                                    ' Invio_OK in the Else branch and keeps any error text for
                                    ' Log_FE.
                                    If ID_FE > 0 Then
                                        DataAgg = Now.Date
                                        stato_fe = New Dylog.WebTec.StatusCoda
                                        ' The state is requested right after sending; if that
                                        ' request fails, the send still counts as successful and
                                        ' StatoCodeFE stays 0 in the stored record.
                                        stato_fe = WebTec.FAE_GetStatus(ID_FE)
                                        If Not String.IsNullOrEmpty(WebTec.Error) Then
                                            Errore_FE = WebTec.Error
                                            strMess = "Si è verificato un errore durante la richiesta dello stato fattura a PA Digitale: " & CodContatore & " " & CodFissi & " - Errore: " & Errore_FE
                                            WriteToFile(Now.ToString & " - " & strMess & vbCrLf, LogFile)
                                        Else
                                            StatoCodeFE = stato_fe.Code
                                        End If
                                    Else
                                        Invio_OK = False
                                        If Not String.IsNullOrEmpty(WebTec.Error) Then
                                            Errore_FE = WebTec.Error
                                            strMess = "Si è verificato un errore durante l’invio della fattura a PA Digitale: " & CodContatore & " " & CodFissi & " - Errore: " & Errore_FE
                                            WriteToFile(Now.ToString & " - " & strMess & vbCrLf, LogFile)
                                        End If
                                    End If
                                End If

                                If Resp_FE = True Then
                                    If ID_FE > 0 Then
                                        ' Stores file name, queue ID, state, send date and any
                                        ' error text cut to 1000 characters.
                                        StrSql = "UPDATE Testate_FA " & _
                                                 " SET Nome_File_FE=" & CChrQ(FileName) & ", ID_Coda_FE=" & CStr(ID_FE) & _
                                                 ", Stato_FE=" & CStr(StatoCodeFE) & ", Data_Agg_FE=" & Data_SqlQ(DataAgg) & _
                                                 ", Log_FE=" & CChrQ(Microsoft.VisualBasic.Left(Errore_FE, 1000)) & _
                                                 " WHERE Codice=" & CChrQ(CodFissi) & " AND CodiceContatore=" & CChrQ(CodContatore)
                                        dbCommandAux.CommandText = StrSql
                                        righe_Inser = dbCommandAux.ExecuteNonQuery
                                    Else
                                        ' A failed validation or send stores only the error text,
                                        ' leaving file name and queue ID as they were.
                                        If Not Nullo_Vuoto(Errore_FE) Then
                                            StrSql = "UPDATE Testate_FA " & _
                                                     " SET Log_FE=" & CChrQ(Microsoft.VisualBasic.Left(Errore_FE, 1000)) & _
                                                     " WHERE Codice=" & CChrQ(CodFissi) & " AND CodiceContatore=" & CChrQ(CodContatore)
                                            dbCommandAux.CommandText = StrSql
                                            righe_Inser = dbCommandAux.ExecuteNonQuery
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        ' In mode 1 Errore_FE stays Nothing from its per-invoice reset, so Log_FE
                        ' is written as an empty string alongside the file name.
                        If op = 1 Then
                            StrSql = "UPDATE Testate_FA " & _
                                     " SET Nome_File_FE=" & CChrQ(FileName)
                            StrSql = StrSql & ", Log_FE=" & CChrQ(Microsoft.VisualBasic.Left(Errore_FE, 1000))
                            StrSql = StrSql & " WHERE Codice=" & CChrQ(CodFissi) & " AND CodiceContatore=" & CChrQ(CodContatore)
                            dbCommandAux.CommandText = StrSql
                            righe_Inser = dbCommandAux.ExecuteNonQuery
                        End If
                    End If

                    ' Any cleared flag sets the return value to 1; the loop still continues with
                    ' the next header, so a later -1 overrides it.
                    If Not (Invoiced) Or Not (Resp_FE) Or Not (Validazione_OK) Or Not (Invio_OK) Then
                        Gestione_Fatture = 1
                    End If
                    ProgSql = ProgSql + 1
                End While
                dbReader.Close()
                dbReader = Nothing

            End If

            ' Mode 3 refreshes states only: each selected header with a queue ID in Codice2N and a
            ' stored state outside the listed codes is queried again.
            If op = 3 Then
                StrSql = "SELECT Count(*) " & _
                         " FROM wTmp_MovimentiPN" & _
                         " WHERE Selezionato<>0 AND Codice2N<>0 AND Tipologia Not In (3,4,6,7,8,9,11)"
                dbCommand.CommandText = StrSql
                dbAdapter.SelectCommand = dbCommand
                dbReader = dbAdapter.SelectCommand.ExecuteReader
                While dbReader.Read
                    Num_rec_pn = dbReader(0)
                End While
                dbReader.Close()
                dbReader = Nothing

                ' As in the export, an empty selection returns the default 0.
                If Num_rec_pn = 0 Then
                    strMess = "Nessuna fattura da elaborare " & WebTec.Error
                    WriteToFile(Now.ToString & " - " & strMess & vbCrLf, LogFile)
                    Exit Function
                End If

                ProgressBar1.Maximum = Num_rec_pn
                ProgressBar1.Minimum = 0
                ProgressBar1.Value = 0

                LblMessaggi.Text = ""

                ProgSql = 1

                ' Codice2N carries the queue ID and Tipologia the stored state; both are read back
                ' under these aliases.
                StrSql = "SELECT Codice2N AS ID_Coda, Tipologia AS Stato, Codice_Struttura AS CodiceContatore, Codice " & _
                         " FROM wTmp_MovimentiPN " & _
                         "  WHERE Selezionato<>0 AND Codice2N<>0 AND Tipologia Not In (3,4,6,7,8,9,11)"
                dbCommand.CommandText = StrSql
                dbAdapter.SelectCommand = dbCommand
                dbReader = dbAdapter.SelectCommand.ExecuteReader
                While dbReader.Read

                    ProgressBar1.Value = ProgSql
                    ProgressBar1.Refresh()

                    LblMessaggi.Text = "Elaborate fatture " & CStr(ProgSql) & " di " & CStr(Num_rec_pn)

                    Call Application.DoEvents()
                    If Not Nullo_Vuoto(dbReader("Codice")) Then CodFissi = dbReader("Codice")
                    If Not Nullo_Vuoto(dbReader("CodiceContatore")) Then CodContatore = dbReader("CodiceContatore")
                    ' ID_FE is overwritten only when the column has a value; the Codice2N<>0
                    ' filter makes that the normal case.
                    If Not Nullo_Vuoto(dbReader("ID_Coda")) Then ID_FE = dbReader("ID_Coda")
                    stato_fe_pn = New Dylog.WebTec.StatusCoda
                    stato_fe_pn = WebTec.FAE_GetStatus(ID_FE)
                    If Not String.IsNullOrEmpty(WebTec.Error) Then
                        ' Error code -4 zeroes ID_FE, which routes this header to the reset branch
                        ' below that clears its queue ID, state, date and log. Any other error is
                        ' logged and the stored state is kept, so the comparison below finds no
                        ' change.
                        If WebTec.ErrorCode = -4 Then
                            ID_FE = 0
                        Else
                            Errore_FE = WebTec.Error
                            strMess = "Si è verificato un errore durante la richiesta dello stato fattura a PA Digitale: " & CodContatore & " " & CodFissi & " - Errore: " & Errore_FE
                            WriteToFile(Now.ToString & " - " & strMess & vbCrLf, LogFile)
                            StatoCodeFE = dbReader("Stato")
                        End If
                    Else
                        StatoCodeFE = stato_fe_pn.Code
                    End If

                    If ID_FE > 0 Then
                        ' Only a changed state is written, together with today's date.
                        If dbReader("Stato") <> StatoCodeFE Then
                            StrSql = "UPDATE Testate_FA " & _
                                     " SET Stato_FE=" & CStr(StatoCodeFE) & ", Data_Agg_FE=" & Data_SqlQ(Now.Date) & _
                                     " WHERE Codice=" & CChrQ(CodFissi) & " AND CodiceContatore=" & CChrQ(CodContatore)
                            dbCommandAux.CommandText = StrSql
                            righe_Inser = dbCommandAux.ExecuteNonQuery
                        End If
                    Else
                        StrSql = "UPDATE Testate_FA " & _
                                 " SET Stato_FE=0, Data_Agg_FE=Null, ID_Coda_FE=0, Log_FE=Null " & _
                                 " WHERE Codice=" & CChrQ(CodFissi) & " AND CodiceContatore=" & CChrQ(CodContatore)
                        dbCommandAux.CommandText = StrSql
                        righe_Inser = dbCommandAux.ExecuteNonQuery
                    End If
                    ProgSql = ProgSql + 1
                End While
            End If
        Catch ex As Exception
            ' Any exception in setup, staging, the export loop or the status loop ends the
            ' function here with -1, abandoning the remaining headers; updates already executed
            ' stay in the database, as no transaction wraps them.
            WriteToFile(Now.ToString & " - Funzione Gestione_Fatture - Errore: " & ex.Message & vbCrLf, LogFile)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Appends content to the file at path, creating it when absent. Errors are written to the
    ''' console and not passed to the caller, so a failed log write does not interrupt processing.
    ''' </summary>
    Private Sub WriteToFile(ByVal content As String, ByVal path As String)
        Dim sw As StreamWriter = Nothing
        Try
            ' True selects append mode, so each call adds to the existing log rather than
            ' overwriting it.
            sw = New StreamWriter(path, True)
            sw.Write(content)
        Catch e As IOException
            Console.WriteLine(e.Message)
            Console.Write(e.StackTrace)
            If e.InnerException IsNot Nothing Then
                Console.WriteLine("")
                Console.WriteLine(e.InnerException.Message)
                Console.Write(e.StackTrace)
            End If
        Catch e As Exception
            Console.WriteLine(e.Message)
            Console.Write(e.StackTrace)
            If e.InnerException IsNot Nothing Then
                Console.WriteLine("")
                Console.WriteLine(e.InnerException.Message)
                Console.Write(e.StackTrace)
            End If
        Finally
            ' Closing in Finally flushes the text and releases the file even when Write failed.
            If sw IsNot Nothing Then
                sw.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' True for DBNull, Nothing, an empty string or a string of spaces. Other values are compared
    ''' through their string form, so 0 or a date counts as present. An exception while checking is
    ''' logged and yields False.
    ''' </summary>
    Public Function Nullo_Vuoto(ByVal NomeVar As Object) As Boolean
        Try
            Nullo_Vuoto = False
            If IsDBNull(NomeVar) Then
                Nullo_Vuoto = True
            Else
                If Trim(NomeVar) = "" Then Nullo_Vuoto = True
            End If
        Catch ex As Exception
            WriteToFile(Now.ToString & " - Funzione Nullo_Vuoto - Errore: " & ex.Message & vbCrLf, LogFile)
        End Try
    End Function

    ''' <summary>
    ''' Wraps a value in single quotes for inline SQL, doubling any quote inside: l'ente becomes
    ''' 'l''ente'.
    ''' </summary>
    Public Function CChrQ(ByVal c As String) As String
        CChrQ = "'" & Replace(c, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Formats a date as an ODBC date escape of the form {d 'yyyy-MM-dd'} for inline SQL; Nothing,
    ''' including an empty nullable date, becomes the literal Null.
    ''' </summary>
    Public Function Data_SqlQ(ByVal Dat) As Object
        If IsNothing(Dat) Then
            Data_SqlQ = "Null"
        Else
            Data_SqlQ = "{d '" & Format(Dat, "yyyy") & "-" & Format(Dat, "MM") & "-" & Format(Dat, "dd") & "'}"
        End If
    End Function

    ''' <summary>
    ''' Turns a number into SQL text that converts to float: 12.5 gives "Convert(Float,  12.5)". Str
    ''' writes a period and a leading space for non-negative values; the comma replacement handles
    ''' any comma that still appears. Nothing yields the number 0.
    ''' </summary>
    Public Function Num_SqlQ(ByVal Numero) As Object
        Dim Appo As String
        Dim Pos As Short

        If IsNothing(Numero) Then
            Num_SqlQ = 0
        Else
            Appo = Str(Numero)
            Pos = InStr(Appo, ",")
            If Pos > 0 Then Mid(Appo, Pos, 1) = "."

            Num_SqlQ = "Convert(Float, " & Appo & ")"
        End If
    End Function

    ''' <summary>
    ''' Returns the first column of the first row matching Condizione, or Nothing when there is no
    ''' row, the value is NULL or the query fails, which is logged. NomeTabella may be a table name
    ''' or a full SELECT; for a SELECT its select list and any ORDER BY are discarded and only the
    ''' FROM part is kept.
    ''' </summary>
    Public Function DLookupQ(ByVal NomeCampo, ByVal NomeTabella, Optional ByVal Condizione = Nothing, Optional ByVal ReturnNull = Nothing) As Object
        Dim dbReaderQ As SqlClient.SqlDataReader
        Dim dbCommandQ As New SqlClient.SqlCommand
        Dim c As Integer
        Dim d As Integer
        Dim dbAdapterQ As New SqlDataAdapter
        Dim StrSql As String
        Dim StrOrder As String

        ' Each call opens and disposes its own connection from ConnString, independent of
        ' dbConnection and of any reader open on it.
        Dim dbConnectionQ As New SqlClient.SqlConnection(ConnString)

        Try
            dbConnectionQ.Open()

            'Dati Connessione a SQL
            dbCommandQ.Connection = dbConnectionQ
            dbCommandQ.CommandType = CommandType.Text

            If Microsoft.VisualBasic.Left(Trim(NomeTabella), 6) = "SELECT" Then
                ' Example: "SELECT a, b FROM T ORDER BY a" keeps "FROM T ", which becomes "SELECT
                ' TOP 1 NomeCampo FROM T ".
                c = InStr(1, NomeTabella, "FROM", CompareMethod.Text)
                StrOrder = Microsoft.VisualBasic.Right(NomeTabella, Len(NomeTabella) - c + 1)
                d = InStr(1, StrOrder, "ORDER BY", CompareMethod.Text)
                If d <> 0 Then StrOrder = Microsoft.VisualBasic.Left(StrOrder, d - 1)
                StrSql = "SELECT TOP 1 " & NomeCampo & " "
                StrSql = StrSql & StrOrder
            Else
                StrSql = "SELECT TOP 1 " & NomeCampo
                StrSql = StrSql & " FROM " & NomeTabella
            End If

            If Not Nullo_Vuoto(Condizione) Then
                If Not Nullo_Vuoto(Condizione) Then
                    StrSql = StrSql & " WHERE " & Condizione
                End If
            End If

            dbCommandQ.CommandText = StrSql
            dbAdapterQ.SelectCommand = dbCommandQ
            dbReaderQ = dbAdapterQ.SelectCommand.ExecuteReader
            ' TOP 1 means the loop reads at most one row.
            If dbReaderQ.HasRows Then
                While dbReaderQ.Read
                    If Not IsDBNull(dbReaderQ(0)) Then
                        DLookupQ = dbReaderQ(0)
                    Else
                        DLookupQ = Nothing
                    End If
                End While
            Else
                DLookupQ = Nothing
            End If
            dbReaderQ.Close()
            dbReaderQ = Nothing
        Catch ex As Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & ex.Message & vbCrLf, LogFile)
        Finally
            If Not dbConnectionQ Is Nothing Then dbConnectionQ.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts rows, non-null values of NomeCampo, or distinct values when op is nonzero, over a
    ''' table or the FROM part of a SELECT; returns 0 for no rows, a NULL result or a failed query,
    ''' which is logged.
    ''' </summary>
    Public Function DCountQ(ByVal NomeCampo, ByVal NomeTabella, Optional ByVal Condizione = Nothing, Optional ByVal op = 0) As Integer
        Dim dbReaderQ As SqlClient.SqlDataReader
        Dim dbCommandQ As New SqlClient.SqlCommand
        Dim c As Integer
        Dim h As Integer
        Dim d As Integer
        Dim e As Integer
        Dim dbAdapterQ As New SqlDataAdapter
        Dim StrSql As String
        Dim StrOrder As String

        Dim dbConnectionQ As New SqlClient.SqlConnection(ConnString)

        Try
            dbConnectionQ.Open()

            'Dati Connessione a SQL
            dbCommandQ.Connection = dbConnectionQ
            dbCommandQ.CommandType = CommandType.Text

            ' Any ORDER BY is cut before counting; when the text is a subquery aliased "AS Vista",
            ' the closing ") AS Vista" is put back after the cut, so "(SELECT x FROM T ORDER BY x)
            ' AS Vista" becomes "(SELECT x FROM T ) AS Vista".
            h = InStr(1, NomeTabella, "AS Vista", CompareMethod.Binary)
            c = InStr(1, NomeTabella, "ORDER BY", CompareMethod.Binary)
            If c > 0 Then
                If h > 0 Then
                    NomeTabella = Microsoft.VisualBasic.Left(NomeTabella, c - 1) & ") AS Vista"
                Else
                    NomeTabella = Microsoft.VisualBasic.Left(NomeTabella, c - 1)
                End If
            End If

            If Microsoft.VisualBasic.Left(Trim(NomeTabella), 6) = "SELECT" Then
                d = InStr(1, NomeTabella, "FROM", CompareMethod.Text)
                StrOrder = Microsoft.VisualBasic.Right(NomeTabella, Len(NomeTabella) - d + 1)
                e = InStr(1, StrOrder, "ORDER BY", CompareMethod.Text)
                If e <> 0 Then StrOrder = Microsoft.VisualBasic.Left(StrOrder, e - 1)

                ' "*" counts rows; a field name is wrapped in brackets so names with spaces work,
                ' and a nonzero op switches to Count(Distinct ...).
                If NomeCampo = "*" Then
                    StrSql = "SELECT Count(*) AS E1 "
                Else
                    If op = 0 Then
                        StrSql = "SELECT Count([" & NomeCampo & "]) AS E1 "
                    Else
                        StrSql = "SELECT Count(Distinct [" & NomeCampo & "]) AS E1 "
                    End If
                End If

                StrSql = StrSql & StrOrder
            Else
                If NomeCampo = "*" Then
                    StrSql = "SELECT Count(*) AS E1 "
                Else
                    If op = 0 Then
                        StrSql = "SELECT Count([" & NomeCampo & "]) AS E1 "
                    Else
                        StrSql = "SELECT Count(Distinct [" & NomeCampo & "]) AS E1 "
                    End If
                End If

                StrSql = StrSql & " FROM " & NomeTabella
            End If

            If Not Nullo_Vuoto(Condizione) Then
                StrSql = StrSql & " WHERE " & Condizione
            End If

            dbCommandQ.CommandText = StrSql
            dbAdapterQ.SelectCommand = dbCommandQ
            dbReaderQ = dbAdapterQ.SelectCommand.ExecuteReader
            If dbReaderQ.HasRows Then
                While dbReaderQ.Read
                    If Not IsDBNull(dbReaderQ(0)) Then
                        DCountQ = dbReaderQ(0)
                    Else
                        DCountQ = 0
                    End If
                End While
            Else
                DCountQ = 0
            End If
            dbReaderQ.Close()
            dbReaderQ = Nothing
        Catch ex As Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & ex.Message & vbCrLf, LogFile)
        Finally
            If Not dbConnectionQ Is Nothing Then dbConnectionQ.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Pads or truncates POggetto to exactly PLunghezza characters. When too long, "d" keeps the
    ''' leftmost characters and any other direction the rightmost; when too short, "s" pads on the
    ''' left with PCarattere and any other direction on the right. ("7", 2, "0", "s") gives "07",
    ''' ("123", 2, "0", "s") gives "23". Empty or null input is treated as an empty string and
    ''' becomes all padding.
    ''' </summary>
    Public Function RiempiTronca(ByVal POggetto As Object, ByVal PLunghezza As Object, ByVal PCarattere As Object, ByVal PVerso As Object) As String
        Dim Appo As String
        Dim TMPoggetto As Object

        Try
            If Nullo_Vuoto(POggetto) Then
                TMPoggetto = ""
            Else
                TMPoggetto = POggetto
            End If
            If Len(TMPoggetto) >= PLunghezza Then
                If PVerso = "d" Then
                    RiempiTronca = Microsoft.VisualBasic.Left(TMPoggetto, PLunghezza)
                Else
                    RiempiTronca = Microsoft.VisualBasic.Right(TMPoggetto, PLunghezza)
                End If
                Exit Function
            End If
            If PVerso = "s" Then
                Appo = New String(PCarattere, PLunghezza - Len(TMPoggetto))
                RiempiTronca = Appo & TMPoggetto
            Else
                Appo = New String(PCarattere, PLunghezza - Len(TMPoggetto))
                RiempiTronca = TMPoggetto & Appo
            End If
        Catch ex As Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & ex.Message & vbCrLf, LogFile)
        End Try
    End Function

    ''' <summary>
    ''' Renders an amount as text with exactly two decimals and a period: 1234.5 gives "1234.50",
    ''' and 12.345 gives "12.35" after rounding in Conversione_Euro_Dett. Zero and negative values
    ''' both give "0.00".
    ''' </summary>
    Public Function FormattaNumero(ByVal Valore As Object) As String
        If Valore > 0 Then

            Valore = Conversione_Euro_Dett(Valore, 0)

            FormattaNumero = Format(Valore, "#0.00")
            ' Format follows the current culture, which may write a comma; replacing it yields the
            ' period used for numbers in the XML.
            FormattaNumero = Replace(FormattaNumero, ",", ".")
        Else
            FormattaNumero = "0.00"
        End If
    End Function

    ''' <summary>
    ''' Rounds an amount to cents when ArrDex is 0, or to whole or half units when ArrDex is 1, by
    ''' inspecting the digits of its culture-formatted string. Only a comma is recognised as decimal
    ''' separator, so a value without one is returned unchanged as a Double. NULL or empty input
    ''' returns 0; an exception is logged and returns Nothing.
    ''' </summary>
    Function Conversione_Euro_Dett(ByVal Valore, Optional ByVal ArrDex = 0)
        Dim Lungh As Integer
        Dim Pos As Integer
        Dim ValResto As Integer
        Dim PrimaCifra As Integer
        Dim StrValore As String

        Try

            If Nullo_Vuoto(Valore) Then
                Conversione_Euro_Dett = 0
                Exit Function
            End If

            ' Rounding to 10 places first removes binary tails such as 0.30000000000000004, so the
            ' digit test below sees 0,3 and no spurious third decimal.
            Valore = Math.Round(Valore, 10)
            StrValore = Valore
            Pos = InStr(1, StrValore, ",", CompareMethod.Binary)

            If Pos = 0 Then
                Conversione_Euro_Dett = CDbl(StrValore)
                Exit Function
            End If
            Lungh = Len(StrValore) - Pos
            ' Two decimals or fewer need no cent rounding; with ArrDex 1, CLng rounds to the
            ' nearest whole number with halves going to the even one, so 2,5 gives 2 and 3,5 gives
            ' 4.
            If Lungh <= 2 Then
                If ArrDex = 1 Then
                    Conversione_Euro_Dett = CLng(StrValore)
                Else
                    Conversione_Euro_Dett = CDbl(StrValore)
                End If
            Else
                If ArrDex = 0 Then
                    ' Only the third decimal decides: 12,345 has 5 and gives 12,34 + 0.01 = 12.35,
                    ' while 12,3449 has 4 and is cut to 12.34.
                    ValResto = Mid(StrValore, Pos + 3, 1)
                    If ValResto < 5 Then
                        Conversione_Euro_Dett = CDbl(Microsoft.VisualBasic.Left(StrValore, Pos + 2))
                    Else
                        Conversione_Euro_Dett = CDbl(Microsoft.VisualBasic.Left(StrValore, Pos + 2)) + 0.01
                    End If
                Else
                    ' The first two decimals choose the step: below 10 drops the fraction (3,055
                    ' gives 3), 10 to 59 adds a half (3,255 gives 3.5), 60 and above rounds up
                    ' (3,755 gives 4).
                    PrimaCifra = Mid(StrValore, Pos + 1, 2)
                    If PrimaCifra < 10 Then
                        Conversione_Euro_Dett = CDbl(Microsoft.VisualBasic.Left(StrValore, Pos - 1))
                    ElseIf PrimaCifra >= 10 And PrimaCifra < 60 Then
                        Conversione_Euro_Dett = CDbl(Microsoft.VisualBasic.Left(StrValore, Pos - 1)) + 0.5
                    Else
                        Conversione_Euro_Dett = CDbl(Microsoft.VisualBasic.Left(StrValore, Pos - 1)) + 1
                    End If
                End If
            End If
        Catch ex As Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & ex.Message & vbCrLf, LogFile)
        End Try
    End Function
End Class
