' Pushes clients, staff, memberships and attendance from a SQL Server database to a remote
' facility service through ServiceCaller, driven by command-line arguments and reporting through
' the log file, the form label and the process exit code. Form1_Load reads the arguments and
' settings, logs in, and dispatches on the operation code to Gestione_Clienti, Gestione_Staff or
' in-line batch loops. When Tabella_Centri_MyWellness lists facility URLs the run is in chain
' mode, and login plus each operation repeat once per facility. Login results (token,
' facilityIdNew) and the BaseUrl* strings are shared variables that every helper reads, so each
' helper call must follow the AccessIntegration call for the facility it targets. Gestione_Clienti
' calls Gestione_Membership after each profile update, and ResizeImage and ValidateEmail prepare
' profile fields.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.IO
Imports System.Drawing.Image
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' The form only shows progress: its Load handler does all the work and then closes the form,
''' leaving the outcome in Environment.ExitCode and in the log file.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Login token read by every service call after AccessIntegration has run; Gestione_Clienti
    ''' returns -1 at once while it is empty.
    ''' </summary>
    Dim token As String
    Dim BaseUrl As String
    ''' <summary>
    ''' Form-level URL used only by the attendance operation; Gestione_Clienti declares its own
    ''' local BaseUrl1, which hides this one.
    ''' </summary>
    Dim BaseUrl1 As String
    Dim Username As String
    Dim Password As String
    Dim FacilityUrl As String
    Dim APIKey As String
    ''' <summary>
    ''' Inserted between '/application/' and the final slash of BaseUrlApplication, the URL every
    ''' login call receives.
    ''' </summary>
    Dim sProfessionalAppID = "YOUR-PROFESSIONAL-APP-ID"
    Dim facilityId As Guid
    ''' <summary>
    ''' Facility identifier read after each login and appended to BaseUrlCoreFacility to build the
    ''' facility-scoped URLs for user lookups, user creation and the staff list.
    ''' </summary>
    Dim facilityIdNew As String
    ''' <summary>
    ''' Zero-based list of facility URLs, one per non-null FacilityURL row. It stays Nothing while
    ''' Chain is False, except that op 6 puts the single settings FacilityUrl in slot 0 so that one
    ''' loop serves both modes.
    ''' </summary>
    Dim FacilityUrlChain() As String
    ''' <summary>
    ''' Becomes True as soon as one FacilityURL is read. It changes the settings check, the login
    ''' pattern (one login per facility instead of one at start) and the SQL that looks up
    ''' per-facility staff IDs.
    ''' </summary>
    Dim Chain As Boolean

    ''' <summary>
    ''' Three connections to the same database so reads and writes can overlap. dbConnection serves
    ''' settings, the op 4 and op 7 readers, Gestione_Staff and Gestione_Membership; dbConnection1
    ''' serves Gestione_Clienti and the op 6 reader; dbConnection2 serves op 6 deletions and op 7
    ''' updates.
    ''' </summary>
    Dim dbConnection As New SqlClient.SqlConnection
    Dim dbConnection1 As New SqlClient.SqlConnection
    Dim dbConnection2 As New SqlClient.SqlConnection


    ''' <summary>
    ''' Runs the whole job: parse arguments, probe the log, open connections, load settings, log in,
    ''' run the operation chosen by Op, then report. Exit codes: -2 when the log cannot be written;
    ''' -1 for missing arguments or settings, a failed login or any exception inside the Try; 0 for
    ''' ops 4 and 6 once they finish; esito, the last helper result, for the other ops.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim Server, DataBase, DataBaseConnectionString As String
        Dim Op As Long

        Dim CommandLineArguments As String() = Environment.GetCommandLineArgs()
        Dim cod_Cliente As String
        Dim dataadapter = New SqlDataAdapter
        Dim dataReader As SqlDataReader
        Dim dataCommand = New SqlCommand
        Dim dataCommand1 = New SqlCommand
        Dim ret As String
        Dim esito As Integer
        Dim righe As Integer
        Dim I As Integer

        CommandLineArguments = Environment.GetCommandLineArgs()
        ' Argument 0 is the executable path, so the loop starts at 1. The order is 1 server, 2
        ' database, 3 operation code, 4 record code. With fewer arguments the later variables stay
        ' unset. Only ops 1, 2, 3 and 5 read the record code.
        For I = 1 To UBound(CommandLineArguments)
            Select Case I
                Case 1
                    Server = CommandLineArguments(I)
                Case 2
                    DataBase = CommandLineArguments(I)
                Case 3
                    ' The argument text is converted to Long implicitly. A non-numeric value
                    ' throws here, outside the Try block further down.
                    Op = CommandLineArguments(I)
                Case 4
                    cod_Cliente = CommandLineArguments(I)
            End Select
        Next
        ' Server, database and operation are required. Without them the run stops with exit code
        ' -1 before any connection is opened.
        If Nullo_Vuoto(Server) Or Nullo_Vuoto(DataBase) Or Nullo_Vuoto(Op) Then
            WriteToFile(Now.ToString & " - Impossibile avviare TO.M.M.YS. MyWellness." & vbCrLf, LogFile)
            Environment.ExitCode = -1
            Me.Close()
            Exit Sub
        End If

        ' Integrated Security uses the process account's Windows identity.
        ' MultipleActiveResultSets lets a helper run commands on dbConnection while a batch loop
        ' still holds an open reader on it. Op 4 relies on this when it calls Gestione_Staff and
        ' Gestione_Membership from inside its reader loops.
        DataBaseConnectionString = "Server=" & Server & ";DataBase=" & DataBase &
                                   ";Integrated Security=SSPI;" &
                                   "MultipleActiveResultSets=True"

        ' The log file sits in the executable's folder.
        LogFile = Application.StartupPath & "\SoldeRel.log"
        'Aprire file di log per prove di scrittura
        Try
            ' Writing an empty string tests that the log can be written. An IOException here, such
            ' as a locked file, ends the run with exit code -2 before any database work.
            WriteToFile("", LogFile)
        Catch ex As IOException
            Console.WriteLine("Errore durante l'inizializzazione del file di log")
            Console.WriteLine(ex.Message)
            If ex.InnerException IsNot Nothing Then
                Console.WriteLine(ex.InnerException.Message)
            End If
            Environment.ExitCode = -2
            Exit Sub
        End Try

        ' Shows the window and pumps messages once so it paints before the blocking database and
        ' network work starts. Later DoEvents calls after label and progress updates do the same.
        Me.Visible = True
        Application.DoEvents()

        dbConnection.ConnectionString = DataBaseConnectionString
        ' Connection failures are not caught here because they happen before the Try block.
        dbConnection.Open()
        dbConnection1.ConnectionString = DataBaseConnectionString
        dbConnection1.Open()
        dbConnection2.ConnectionString = DataBaseConnectionString
        dbConnection2.Open()

        'verifico impostazioni funzionamento
        dataCommand.Connection = dbConnection
        dataCommand.CommandType = CommandType.Text
        I = 0
        ' Any row in Tabella_Centri_MyWellness with a FacilityURL switches the run to chain mode.
        ' Each non-null FacilityURL becomes one facility to process.
        Dim SQLQuery As String = "SELECT FacilityURL " &
                                    " FROM Tabella_Centri_MyWellness "
        dataCommand.CommandText = SQLQuery
        dataadapter.SelectCommand = dataCommand
        dataReader = dataadapter.SelectCommand.ExecuteReader()
        If dataReader.HasRows Then
            While dataReader.Read
                If Not IsDBNull(dataReader.Item(0)) Then
                    Chain = True
                    ReDim Preserve FacilityUrlChain(I)
                    FacilityUrlChain(I) = dataReader.Item(0)
                    I += 1
                End If
            End While
        End If
        dataReader.Close() : dataReader = Nothing
        ' Only the first settings row is read. A null column leaves its field unset, and the
        ' checks below treat that as a missing setting.
        SQLQuery = "SELECT TOP 1 BaseURL_MyWellness, UserName_MyWellness, Pwd_MyWellness, FacilityURL_MyWellness, APIKey_MyWellness " &
                                    " FROM Impostazioni_Funzionamento "
        dataCommand.CommandText = SQLQuery
        dataadapter.SelectCommand = dataCommand
        dataReader = dataadapter.SelectCommand.ExecuteReader()
        While dataReader.Read
            If Not IsDBNull(dataReader.Item(0)) Then BaseUrl = dataReader.Item(0)
            If Not IsDBNull(dataReader.Item(1)) Then Username = dataReader.Item(1)
            If Not IsDBNull(dataReader.Item(2)) Then Password = dataReader.Item(2)
            If Not IsDBNull(dataReader.Item(3)) Then FacilityUrl = dataReader.Item(3)
            If Not IsDBNull(dataReader.Item(4)) Then APIKey = dataReader.Item(4)
        End While
        dataReader.Close() : dataReader = Nothing

        ' Single-center mode needs the settings FacilityUrl because every URL is built from it.
        ' Chain mode takes its facility URLs from FacilityUrlChain, so it does not require this
        ' one.
        If Chain = False Then
            If Nullo_Vuoto(BaseUrl) Or Nullo_Vuoto(Username) Or Nullo_Vuoto(Password) Or Nullo_Vuoto(FacilityUrl) Or Nullo_Vuoto(APIKey) Then
                WriteToFile(Now.ToString & " - Impossibile avviare TO.M.M.YS. MyWellness." & vbCrLf &
                            "Verificare le impostazioni.", LogFile)
                Environment.ExitCode = -1
                Me.Close()
                Exit Sub
            End If
        Else
            If Nullo_Vuoto(BaseUrl) Or Nullo_Vuoto(Username) Or Nullo_Vuoto(Password) Or Nullo_Vuoto(APIKey) Then
                WriteToFile(Now.ToString & " - Impossibile avviare TO.M.M.YS. MyWellness." & vbCrLf &
                            "Verificare le impostazioni.", LogFile)
                Environment.ExitCode = -1
                Me.Close()
                Exit Sub
            End If
        End If

        WriteToFile(Now.ToString & " - Avviato TO.M.M.YS. MyWellness " & vbCrLf, LogFile)
        Try
            ' The URLs are built from the settings FacilityUrl. With BaseUrl 'B' and FacilityUrl
            ' 'f', BaseUrlCoreUser becomes 'B/f/core/user/' and BaseUrlCoreFacility becomes
            ' 'B/f/core/facility/'. Chain loops rebuild all of them for each facility before each
            ' login.
            BaseUrlApplication = BaseUrl & "/" & FacilityUrl & "/application/" & sProfessionalAppID & "/"
            BaseUrlCoreFacility = BaseUrl & "/" & FacilityUrl & "/core/facility/"
            BaseUrlCoreFacilityUser = BaseUrl & "/" & FacilityUrl & "/core/facilityuser/"
            BaseUrlCoreStaff = BaseUrl & "/" & FacilityUrl & "/core/staff/"
            BaseUrlCoreUser = BaseUrl & "/" & FacilityUrl & "/core/user/"

            ' One ServiceCaller handles every login in this run. The helpers create their own
            ' instances but read the shared token and facilityIdNew that these logins produce.
            Dim serviceCaller As New ServiceCaller
            If Chain = False Then 'centro singolo
                ' Single-center mode logs in once, here. Chain mode skips this call, so ret has
                ' not been assigned by a login when it is tested below; each chain loop logs in
                ' per facility instead.
                serviceCaller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ret)
                ' A non-empty ret is the login error text. The window shows the failure for three
                ' seconds, and the run exits with -1.
                If Not Nullo_Vuoto(ret) Then
                    LblMessaggi.Text = "Sincronizzazione non riuscita."
                    Application.DoEvents()
                    Threading.Thread.Sleep(3000)
                    Me.Close()
                    Environment.ExitCode = -1
                    Exit Sub
                End If
            End If
            ' The Else branch at the end handles a non-empty ret: it logs a connection failure and
            ' exits with -1.
            If Nullo_Vuoto(ret) Then
#Region "Esecuzione sql"
                ' Op values: 1, 2 and 5 act on one record chosen by code prefix; 3 deletes one
                ' platform user; 4 batch-syncs changed staff and clients; 6 sends attendance; 7
                ' removes deleted clients. Any other value runs nothing, leaves esito at 0 and
                ' ends as a success.
                Select Case Op
                    Case 1, 2, 5
                        If Chain = False Then 'centro singolo
                            ' The first two characters of the record code choose the handler: 'CL'
                            ' for clients, 'IS' or 'CO' for staff. Example: code 'IS0042' with op
                            ' 2 calls Gestione_Staff(2, 'IS0042'). Any other prefix runs nothing
                            ' and leaves esito at 0.
                            Select Case Strings.Left(cod_Cliente, 2)
                                Case "CL"
                                    esito = Gestione_Clienti(Op, cod_Cliente)
                                Case "IS", "CO"
                                    esito = Gestione_Staff(Op, cod_Cliente)
                            End Select
                        Else 'chain
                            ' In chain mode only ops 1 and 2 repeat per facility. Op 5 runs
                            ' nothing in chain mode.
                            If Op = 1 Or Op = 2 Then
                                ' For each facility the base URLs are rebuilt and a new login is
                                ' made before the helper runs, because the helpers read the shared
                                ' URLs, token and facilityIdNew. esito keeps only the last
                                ' facility's result, so an earlier facility's failure shows only
                                ' in the log.
                                For I = 0 To UBound(FacilityUrlChain)
                                    FacilityUrl = FacilityUrlChain(I)
                                    BaseUrlApplication = BaseUrl & "/" & FacilityUrl & "/application/" & sProfessionalAppID & "/"
                                    BaseUrlCoreFacility = BaseUrl & "/" & FacilityUrl & "/core/facility/"
                                    BaseUrlCoreFacilityUser = BaseUrl & "/" & FacilityUrl & "/core/facilityuser/"
                                    BaseUrlCoreStaff = BaseUrl & "/" & FacilityUrl & "/core/staff/"
                                    BaseUrlCoreUser = BaseUrl & "/" & FacilityUrl & "/core/user/"

                                    ' A login failure for any facility ends the whole run, and the
                                    ' remaining facilities are not processed.
                                    serviceCaller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ret)
                                    If Not Nullo_Vuoto(ret) Then
                                        LblMessaggi.Text = "Sincronizzazione non riuscita."
                                        Application.DoEvents()
                                        Threading.Thread.Sleep(3000)
                                        Me.Close()
                                        Environment.ExitCode = -1
                                        Exit Sub
                                    End If

                                    Select Case Strings.Left(cod_Cliente, 2)
                                        Case "CL"
                                            esito = Gestione_Clienti(Op, cod_Cliente)
                                        Case "IS", "CO"
                                            esito = Gestione_Staff(Op, cod_Cliente)
                                    End Select
                                Next
                            End If
                        End If

                    ' Op 3 passes the fourth argument straight to Gestione_Clienti op 3, which
                    ' treats it as the stored permanent token and not as a client code.
                    Case 3
                        If Chain = False Then 'centro singolo
                            esito = Gestione_Clienti(Op, cod_Cliente)
                        Else 'chain
                            For I = 0 To UBound(FacilityUrlChain)
                                FacilityUrl = FacilityUrlChain(I)
                                BaseUrlApplication = BaseUrl & "/" & FacilityUrl & "/application/" & sProfessionalAppID & "/"
                                BaseUrlCoreFacility = BaseUrl & "/" & FacilityUrl & "/core/facility/"
                                BaseUrlCoreFacilityUser = BaseUrl & "/" & FacilityUrl & "/core/facilityuser/"
                                BaseUrlCoreStaff = BaseUrl & "/" & FacilityUrl & "/core/staff/"
                                BaseUrlCoreUser = BaseUrl & "/" & FacilityUrl & "/core/user/"

                                serviceCaller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ret)
                                If Not Nullo_Vuoto(ret) Then
                                    LblMessaggi.Text = "Sincronizzazione non riuscita."
                                    Application.DoEvents()
                                    Threading.Thread.Sleep(3000)
                                    Me.Close()
                                    Environment.ExitCode = -1
                                    Exit Sub
                                End If

                                esito = Gestione_Clienti(Op, cod_Cliente)
                            Next
                        End If
                    ' Op 4 runs in two phases, staff first and then clients. The order matters
                    ' because Gestione_Clienti rejects a client whose instructor or consultant has
                    ' a code but no platform ID, and the staff phase stores those IDs.
                    Case 4
                        'allineamento anagrafiche staff solo giorno precedente
                        SQLQuery = "DELETE FROM wTmp_Abbonati_Ieri"
                        dataCommand.CommandText = SQLQuery
                        righe = dataCommand.ExecuteNonQuery

                        ' Selects active instructors and consultants that have no platform ID, or
                        ' have one together with a change date. Only those referenced by at least
                        ' one client that already has a platform ID are included. Both kinds share
                        ' one code column; Gestione_Staff tells them apart by the IS or CO prefix.
                        SQLQuery = "INSERT INTO wTmp_Abbonati_Ieri_SQL (Codice_Cliente, Descrizi, DataRif) " &
                                    " SELECT Codice_Istruttore AS Codice_Personale, ID_MyWellness, Data_MyWellness " &
                                    " FROM Anagrafica_Istruttori " &
                                    " WHERE ((ID_MyWellness Is Null) OR (Not ID_MyWellness Is Null AND Not Data_MyWellness Is Null)) AND Anagrafica_Istruttori.Attivo<>0 " &
                                    " AND Codice_Istruttore IN (SELECT DISTINCT Codice_Istruttore FROM Anagrafica_Clienti WHERE Not ID_MyWellness Is Null) " &
                                    " UNION SELECT Codice_Consulente AS Codice_Personale, ID_MyWellness, Data_MyWellness " &
                                    " FROM Anagrafica_Consulenti " &
                                    " WHERE ((ID_MyWellness Is Null) OR (Not ID_MyWellness Is Null AND Not Data_MyWellness Is Null)) AND Anagrafica_Consulenti.Attivo<>0 " &
                                    " AND Codice_Consulente IN (SELECT DISTINCT Codice_Consulente FROM Anagrafica_Clienti WHERE Not ID_MyWellness Is Null) "
                        dataCommand.CommandText = SQLQuery
                        righe = dataCommand.ExecuteNonQuery

                        ' Columns are read by position: 0 is the code, 1 the stored ID and 2 the
                        ' change date.
                        SQLQuery = "SELECT Codice_Cliente, Descrizi AS ID_MyWellness, DataRif AS Data_MyWellness " &
                                    " FROM wTmp_Abbonati_Ieri "
                        dataCommand.CommandText = SQLQuery
                        dataadapter.SelectCommand = dataCommand
                        dataReader = dataadapter.SelectCommand.ExecuteReader()
                        While dataReader.Read
                            ' Reset for every row so that a null column gives an empty string and
                            ' not the previous row's value.
                            Dim ID_MyWellness As String = ""
                            Dim Data_MyWellness As String = ""
                            ' ID_MyWellness receives the stored platform ID and
                            ' Data_MyWellness receives the change date. No ID means
                            ' create (op 1), an ID with a change date means update (op 2), and any
                            ' other row is skipped.
                            If Not IsDBNull(dataReader.Item(0)) Then cod_Cliente = dataReader.Item(0)
                            If Not IsDBNull(dataReader.Item(1)) Then ID_MyWellness = dataReader.Item(1)
                            If Not IsDBNull(dataReader.Item(2)) Then Data_MyWellness = dataReader.Item(2)

                            ' Gestione_Staff reads the person again by code, so only the op number
                            ' chosen here comes from the work table.
                            If Chain = False Then 'centro singolo
                                If Nullo_Vuoto(ID_MyWellness) Then
                                    esito = Gestione_Staff(1, cod_Cliente)
                                Else
                                    If Nullo_Vuoto(Data_MyWellness) = False Then
                                        esito = Gestione_Staff(2, cod_Cliente)
                                    End If
                                End If
                            Else 'chain
                                ' Chain mode logs in again and calls Gestione_Staff for every
                                ' facility on every row. Example: 3 facilities and 10 staff rows
                                ' make 30 logins and 30 staff calls.
                                For I = 0 To UBound(FacilityUrlChain)
                                    FacilityUrl = FacilityUrlChain(I)
                                    BaseUrlApplication = BaseUrl & "/" & FacilityUrl & "/application/" & sProfessionalAppID & "/"
                                    BaseUrlCoreFacility = BaseUrl & "/" & FacilityUrl & "/core/facility/"
                                    BaseUrlCoreFacilityUser = BaseUrl & "/" & FacilityUrl & "/core/facilityuser/"
                                    BaseUrlCoreStaff = BaseUrl & "/" & FacilityUrl & "/core/staff/"
                                    BaseUrlCoreUser = BaseUrl & "/" & FacilityUrl & "/core/user/"

                                    serviceCaller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ret)
                                    If Not Nullo_Vuoto(ret) Then
                                        LblMessaggi.Text = "Sincronizzazione non riuscita."
                                        Application.DoEvents()
                                        Threading.Thread.Sleep(3000)
                                        Me.Close()
                                        Environment.ExitCode = -1
                                        Exit Sub
                                    End If

                                    If Nullo_Vuoto(ID_MyWellness) Then
                                        esito = Gestione_Staff(1, cod_Cliente)
                                    Else
                                        If Nullo_Vuoto(Data_MyWellness) = False Then
                                            esito = Gestione_Staff(2, cod_Cliente)
                                        End If
                                    End If
                                Next
                            End If
                        End While
                        dataReader.Close() : dataReader = Nothing

                        'allineamento anagrafiche e stato membership clienti giorno precedente
                        SQLQuery = "DELETE FROM wTmp_Abbonati_Ieri"
                        dataCommand.CommandText = SQLQuery
                        righe = dataCommand.ExecuteNonQuery

                        ' These three inserts pick clients with no platform ID who hold a live
                        ' (Scaduta=0) subscription, package or multi-package whose catalogue entry
                        ' has its MyWellness flag set. A client with several such items can be
                        ' selected by more than one insert; the later DISTINCT reads merge them.
                        SQLQuery = "INSERT INTO wTmp_Abbonati_Ieri_SQL (Codice_Cliente, Descrizi, DataRif) " &
                                    " SELECT DISTINCT Anagrafica_Clienti.Codice_Cliente, ID_MyWellness, Data_MyWellness " &
                                    " FROM Anagrafica_Clienti INNER JOIN Gestione_Iscrizioni ON Anagrafica_Clienti.Codice_Cliente=Gestione_Iscrizioni.Codice_Cliente " &
                                    "INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " &
                                    " WHERE Anagrafica_Clienti.ID_MyWellness Is Null AND Gestione_Iscrizioni.Scaduta=0 AND Anagrafica_Abbonamenti.MyWellness<>0 "
                        dataCommand.CommandText = SQLQuery
                        righe = dataCommand.ExecuteNonQuery
                        SQLQuery = "INSERT INTO wTmp_Abbonati_Ieri_SQL (Codice_Cliente, Descrizi, DataRif) " &
                                    " SELECT DISTINCT Anagrafica_Clienti.Codice_Cliente, ID_MyWellness, Data_MyWellness " &
                                    " FROM Anagrafica_Clienti INNER JOIN Gestione_Aggiunte ON Anagrafica_Clienti.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente " &
                                    "INNER JOIN Anagrafica_Pacchetti ON Gestione_Aggiunte.Codice_Pacchetto=Anagrafica_Pacchetti.Codice_Pacchetto " &
                                    " WHERE Anagrafica_Clienti.ID_MyWellness Is Null AND Gestione_Aggiunte.Scaduta=0 AND Not Gestione_Aggiunte.Codice_Pacchetto Is Null AND Anagrafica_Pacchetti.MyWellness<>0 "
                        dataCommand.CommandText = SQLQuery
                        righe = dataCommand.ExecuteNonQuery
                        SQLQuery = "INSERT INTO wTmp_Abbonati_Ieri_SQL (Codice_Cliente, Descrizi, DataRif) " &
                                    " SELECT DISTINCT Anagrafica_Clienti.Codice_Cliente, ID_MyWellness, Data_MyWellness " &
                                    " FROM Anagrafica_Clienti INNER JOIN Gestione_Aggiunte ON Anagrafica_Clienti.Codice_Cliente=Gestione_Aggiunte.Codice_Cliente " &
                                    "INNER JOIN Anagrafica_Pacchetti_Multipli ON Gestione_Aggiunte.Codice_PacchettoM=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " &
                                    " WHERE Anagrafica_Clienti.ID_MyWellness Is Null AND Gestione_Aggiunte.Scaduta=0 AND Not Gestione_Aggiunte.Codice_PacchettoM Is Null AND Anagrafica_Pacchetti_Multipli.MyWellness<>0 "

                        dataCommand.CommandText = SQLQuery
                        righe = dataCommand.ExecuteNonQuery

                        ' Clients that are already linked are sent again only while
                        ' Data_MyWellness is set. A successful Gestione_Clienti create or update
                        ' clears that date.
                        SQLQuery = "INSERT INTO wTmp_Abbonati_Ieri_SQL (Codice_Cliente, Descrizi, DataRif) " &
                                    " SELECT DISTINCT Anagrafica_Clienti.Codice_Cliente, ID_MyWellness, Data_MyWellness " &
                                    " FROM Anagrafica_Clienti " &
                                    " WHERE Not ID_MyWellness Is Null AND Not Data_MyWellness Is Null "
                        dataCommand.CommandText = SQLQuery
                        righe = dataCommand.ExecuteNonQuery

                        'conteggio record per progress bar
                        SQLQuery = "SELECT Count(DISTINCT Codice_Cliente) " &
                                    " FROM wTmp_Abbonati_Ieri "
                        dataCommand.CommandText = SQLQuery
                        dataadapter.SelectCommand = dataCommand
                        dataReader = dataadapter.SelectCommand.ExecuteReader()
                        Dim conta_record As Integer
                        While dataReader.Read
                            ' An aggregate query without grouping always returns exactly one row,
                            ' so this loop reads once.
                            conta_record = dataReader.Item(0)
                        End While
                        dataReader.Close() : dataReader = Nothing
                        ProgressBar1.Maximum = conta_record
                        ProgressBar1.Minimum = 0
                        ProgressBar1.Value = 0
                        LblMessaggi.Text = ""

                        SQLQuery = "SELECT DISTINCT Codice_Cliente, Descrizi AS ID_MyWellness, DataRif AS Data_MyWellness " &
                                    " FROM wTmp_Abbonati_Ieri "
                        dataCommand.CommandText = SQLQuery
                        dataadapter.SelectCommand = dataCommand
                        I = 1
                        dataReader = dataadapter.SelectCommand.ExecuteReader()
                        While dataReader.Read
                            Dim ID_MyWellness As String = ""
                            Dim Data_MyWellness As String = ""
                            If Not IsDBNull(dataReader.Item(0)) Then cod_Cliente = dataReader.Item(0)
                            If Not IsDBNull(dataReader.Item(1)) Then ID_MyWellness = dataReader.Item(1)
                            If Not IsDBNull(dataReader.Item(2)) Then Data_MyWellness = dataReader.Item(2)

                            ' Gestione_Clienti op 1 and op 2 also set the client's staff
                            ' assignments and sync the membership, so each row needs only this one
                            ' call.
                            If Chain = False Then 'centro singolo
                                If Nullo_Vuoto(ID_MyWellness) Then
                                    esito = Gestione_Clienti(1, cod_Cliente)
                                Else
                                    If Nullo_Vuoto(Data_MyWellness) = False Then
                                        esito = Gestione_Clienti(2, cod_Cliente)
                                    End If
                                End If
                            Else 'chain
                                For X = 0 To UBound(FacilityUrlChain)
                                    FacilityUrl = FacilityUrlChain(X)
                                    BaseUrlApplication = BaseUrl & "/" & FacilityUrl & "/application/" & sProfessionalAppID & "/"
                                    BaseUrlCoreFacility = BaseUrl & "/" & FacilityUrl & "/core/facility/"
                                    BaseUrlCoreFacilityUser = BaseUrl & "/" & FacilityUrl & "/core/facilityuser/"
                                    BaseUrlCoreStaff = BaseUrl & "/" & FacilityUrl & "/core/staff/"
                                    BaseUrlCoreUser = BaseUrl & "/" & FacilityUrl & "/core/user/"

                                    serviceCaller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ret)
                                    If Not Nullo_Vuoto(ret) Then
                                        LblMessaggi.Text = "Sincronizzazione non riuscita."
                                        Application.DoEvents()
                                        Threading.Thread.Sleep(3000)
                                        Me.Close()
                                        Environment.ExitCode = -1
                                        Exit Sub
                                    End If

                                    If Nullo_Vuoto(ID_MyWellness) Then
                                        esito = Gestione_Clienti(1, cod_Cliente)
                                    Else
                                        If Nullo_Vuoto(Data_MyWellness) = False Then
                                            esito = Gestione_Clienti(2, cod_Cliente)
                                        End If
                                    End If
                                Next
                            End If

                            ' The bar and label move forward after every row, including rows with
                            ' nothing to send. Example: on the third of 12 rows the label reads
                            ' 'Sincronizzati 3 di 12'.
                            ProgressBar1.Value = I
                            LblMessaggi.Text = "Sincronizzati " & I & " di " & conta_record
                            Application.DoEvents()
                            I = I + 1
                        End While
                        dataReader.Close() : dataReader = Nothing

                    Case 6 'allineamento presenze
                        WriteToFile(Now.ToString & " - Allineamento presenze " & vbCrLf, LogFile)
                        ' Single-center mode gets a one-element array holding the settings
                        ' FacilityUrl, so the per-facility loop below serves both modes.
                        If Chain = False Then 'centro singolo
                            ReDim Preserve FacilityUrlChain(0)
                            FacilityUrlChain(0) = FacilityUrl
                        End If

                        ' The reader moves to dbConnection1, and deletions go through dataCommand1
                        ' on dbConnection2. This lets rows be deleted while the reader over the
                        ' same table is still open.
                        dataCommand.Connection = dbConnection1
                        dataCommand.CommandType = CommandType.Text
                        dataCommand1.Connection = dbConnection2
                        dataCommand1.CommandType = CommandType.Text

                        ' Every pending attendance row is flagged before any is read, and only
                        ' flagged rows are selected. Each row is deleted after its visit is
                        ' accepted. A row whose visit fails stays in the table and is flagged and
                        ' tried again on the next run.
                        SQLQuery = "UPDATE wTmp_MyWellness " &
                                " SET Selezionato=1"
                        dataCommand.CommandText = SQLQuery
                        righe = dataCommand.ExecuteNonQuery()

                        ' One login per facility. In chain mode each pass reads only the rows
                        ' whose Cd_Centro maps to that facility's FacilityURL. In single-center
                        ' mode the single pass reads all flagged rows of linked clients.
                        For I = 0 To UBound(FacilityUrlChain)
                            FacilityUrl = FacilityUrlChain(I)
                            BaseUrlApplication = BaseUrl & "/" & FacilityUrl & "/application/" & sProfessionalAppID & "/"
                            BaseUrlCoreFacility = BaseUrl & "/" & FacilityUrl & "/core/facility/"
                            BaseUrlCoreFacilityUser = BaseUrl & "/" & FacilityUrl & "/core/facilityuser/"
                            BaseUrlCoreUser = BaseUrl & "/" & FacilityUrl & "/core/user/"

                            serviceCaller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ret)
                            If Not Nullo_Vuoto(ret) Then
                                LblMessaggi.Text = "Sincronizzazione non riuscita."
                                Application.DoEvents()
                                Threading.Thread.Sleep(3000)
                                Me.Close()
                                Environment.ExitCode = -1
                                Exit Sub
                            End If

                            If Chain = False Then 'centro singolo
                                SQLQuery = "SELECT wTmp_MyWellness.IDK, wTmp_MyWellness.Codice_Cliente, wTmp_MyWellness.Ora_Presenza, Anagrafica_Clienti.ID_MyWellness " &
                                                " FROM wTmp_MyWellness INNER JOIN Anagrafica_Clienti ON wTmp_MyWellness.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " &
                                                " WHERE Selezionato=1 AND Not Anagrafica_Clienti.ID_MyWellness Is Null"
                            Else 'chain
                                SQLQuery = "SELECT wTmp_MyWellness.IDK, wTmp_MyWellness.Codice_Cliente, wTmp_MyWellness.Ora_Presenza, Anagrafica_Clienti.ID_MyWellness " &
                                                " FROM wTmp_MyWellness INNER JOIN Anagrafica_Clienti ON wTmp_MyWellness.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " &
                                                "INNER JOIN Tabella_Centri_MyWellness ON wTmp_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro " &
                                                " WHERE Selezionato=1 AND Not Anagrafica_Clienti.ID_MyWellness Is Null AND Tabella_Centri_MyWellness.FacilityURL=@FacilityUrl"
                            End If

                            dataCommand.CommandText = SQLQuery
                            ' Parameters are cleared on every pass because the same command is
                            ' reused for each facility. @FacilityUrl is bound in both modes,
                            ' although only the chain query uses it.
                            dataCommand.Parameters.Clear()
                            dataCommand.Parameters.AddWithValue("@FacilityUrl", If(FacilityUrl, ""))
                            dataadapter.SelectCommand = dataCommand
                            dataReader = dataadapter.SelectCommand.ExecuteReader()
                            Dim record_IDK As Integer
                            Dim Ora_Presenza As Date
                            While dataReader.Read
                                ' IDK identifies the work row; the deletion below targets this
                                ' value.
                                record_IDK = dataReader.Item(0)

                                If Not Nullo_Vuoto(dataReader.Item(1)) Then cod_Cliente = dataReader.Item(1)
                                If Not Nullo_Vuoto(dataReader.Item(2)) Then Ora_Presenza = dataReader.Item(2)
                                Dim ID_MyWellness As String
                                ' The query excludes clients without a platform ID, so this column
                                ' always has a value here.
                                If Not Nullo_Vuoto(dataReader.Item(3)) Then ID_MyWellness = dataReader.Item(3)

                                Dim VisitTimestamp As String
                                ' Only the time of day comes from Ora_Presenza. The date is always
                                ' the current one. The offset is the last six characters of the
                                ' "K" format, for example "+01:00", giving "yyyy-MM-dd HH:mm:ss
                                ' +01:00".
                                VisitTimestamp = Format(DateTime.Now, "yyyy-MM-dd") & " " &
                                                     Format(Ora_Presenza, "HH:mm:ss") & " " &
                                                     Strings.Right(Format(DateTime.Now, "yyyy-MM-dd K"), 6)

                                ' The client's permanent token, stored as ID_MyWellness, is
                                ' exchanged for the facility user. Its UserID then forms the visit
                                ' URL: BaseUrlCoreUser + UserID + '/visit'.
                                BaseUrl1 = BaseUrlCoreFacility & facilityIdNew & "/"
                                Dim facilityUser As TypeFacilityUser = serviceCaller.GetFacilityUserFromPermanentToken(BaseUrl1, APIKey, token, ID_MyWellness, ret)
                                If Not IsNothing(facilityUser) Then
                                    Dim userID As String = facilityUser.UserID
                                    If Not Nullo_Vuoto(userID) Then
                                        Dim url As String = BaseUrlCoreUser & userID & "/visit"
                                        Dim Risultato As Boolean = serviceCaller.Visit(url, FacilityUrl, APIKey, token, VisitTimestamp, ret)
                                        ' Only an accepted visit deletes the work row, so failed
                                        ' visits are kept for the next run.
                                        If Risultato Then
                                            SQLQuery = "DELETE FROM wTmp_MyWellness " &
                                                       " WHERE IDK=" & record_IDK
                                            dataCommand1.CommandText = SQLQuery
                                            righe = dataCommand1.ExecuteNonQuery

                                            WriteToFile(Now.ToString & " - Inserimento presenza delle ore " & Ora_Presenza & " del cliente " & cod_Cliente & ". - " & ret & vbCrLf, LogFile)
                                        Else
                                            WriteToFile(Now.ToString & " - Inserimento presenza delle ore " & Ora_Presenza & " del cliente " & cod_Cliente & " non riuscita. - " & ret & vbCrLf, LogFile)
                                            ' ret is cleared after the failure is logged so that
                                            ' its error text is not left for later tests of ret in
                                            ' this loop, such as the login check for the next
                                            ' facility.
                                            ret = ""
                                        End If
                                    End If
                                Else
                                    WriteToFile(Now.ToString & " - Inserimento presenza delle ore " & Ora_Presenza & " del cliente " & cod_Cliente & " non riuscita. - " & ret & vbCrLf, LogFile)
                                    ret = ""
                                End If
                            End While
                            dataReader.Close() : dataReader = Nothing
                        Next

                    ' Op 7 removes from the platform the users recorded in table MyWellness with
                    ' an ID and Eliminato=0. Each one that is removed is marked Eliminato=1 so it
                    ' is not tried again.
                    Case 7 'allineamento clienti eliminati
                        dataCommand1.Connection = dbConnection2
                        dataCommand1.CommandType = CommandType.Text

                        ' Counted first for the progress bar. The reading query below uses the
                        ' same WHERE clause, so the totals match.
                        SQLQuery = "SELECT Count(*) " &
                                    " FROM MyWellness " &
                                    " WHERE Not ID_MyWellness Is Null AND Eliminato=0"
                        dataCommand.CommandText = SQLQuery
                        dataadapter.SelectCommand = dataCommand
                        dataReader = dataadapter.SelectCommand.ExecuteReader()
                        Dim conta_record As Integer
                        While dataReader.Read
                            conta_record = dataReader.Item(0)
                        End While
                        dataReader.Close() : dataReader = Nothing
                        ProgressBar1.Maximum = conta_record
                        ProgressBar1.Minimum = 0
                        ProgressBar1.Value = 0
                        LblMessaggi.Text = ""

                        I = 1
                        SQLQuery = "SELECT ID_MyWellness " &
                                    " FROM MyWellness " &
                                    " WHERE Not ID_MyWellness Is Null AND Eliminato=0"
                        dataCommand.CommandText = SQLQuery
                        dataadapter.SelectCommand = dataCommand
                        dataReader = dataadapter.SelectCommand.ExecuteReader()
                        While dataReader.Read
                            Dim ID_MyWellness As String = ""
                            ' The stored ID, not a client code, is passed to Gestione_Clienti op
                            ' 3, which looks the user up by it.
                            If Nullo_Vuoto(dataReader.Item("ID_MyWellness")) = False Then ID_MyWellness = dataReader.Item("ID_MyWellness")
                            If Nullo_Vuoto(ID_MyWellness) = False Then
                                If Chain = False Then 'centro singolo
                                    esito = Gestione_Clienti(3, ID_MyWellness)
                                Else 'chain
                                    ' As in op 3, the user is deleted in every facility, each after
                                    ' its own login; esito is the last facility's.
                                    For X = 0 To UBound(FacilityUrlChain)
                                        FacilityUrl = FacilityUrlChain(X)
                                        BaseUrlApplication = BaseUrl & "/" & FacilityUrl & "/application/" & sProfessionalAppID & "/"
                                        BaseUrlCoreFacility = BaseUrl & "/" & FacilityUrl & "/core/facility/"
                                        BaseUrlCoreFacilityUser = BaseUrl & "/" & FacilityUrl & "/core/facilityuser/"
                                        BaseUrlCoreStaff = BaseUrl & "/" & FacilityUrl & "/core/staff/"
                                        BaseUrlCoreUser = BaseUrl & "/" & FacilityUrl & "/core/user/"

                                        serviceCaller.AccessIntegration(BaseUrlApplication, Username, Password, APIKey, token, facilityIdNew, ret)
                                        If Not Nullo_Vuoto(ret) Then
                                            LblMessaggi.Text = "Sincronizzazione non riuscita."
                                            Application.DoEvents()
                                            Threading.Thread.Sleep(3000)
                                            Me.Close()
                                            Environment.ExitCode = -1
                                            Exit Sub
                                        End If

                                        esito = Gestione_Clienti(3, ID_MyWellness)
                                    Next
                                End If
                                ' The row is marked only when esito is 0. In chain mode esito
                                ' comes from the last facility, so that result alone decides the
                                ' mark.
                                If esito = 0 Then
                                    SQLQuery = "UPDATE MyWellness " &
                                               " SET Eliminato=1 " &
                                               " WHERE ID_MyWellness=@ID_MyWellness"
                                    dataCommand1.CommandText = SQLQuery
                                    ' The update command is reused for every row, so its
                                    ' parameters are cleared before the new ID is bound.
                                    dataCommand1.Parameters.Clear()
                                    dataCommand1.Parameters.AddWithValue("@ID_MyWellness", ID_MyWellness)
                                    righe = dataCommand1.ExecuteNonQuery
                                End If
                            End If


                            ProgressBar1.Value = I
                            LblMessaggi.Text = "Sincronizzati " & I & " di " & conta_record
                            Application.DoEvents()
                            I = I + 1
                        End While
                        dataReader.Close() : dataReader = Nothing

                End Select
#End Region
                ' Ops 4 and 6 report success however individual records went, because per-record
                ' failures are only logged. The other ops report from esito.
                If Op = 4 Or Op = 6 Then
                    LblMessaggi.Text = "Sincronizzazione completata"
                    WriteToFile(Now.ToString & " - Sincronizzazione completata." & vbCrLf, LogFile)
                Else
                    If esito = 0 Then
                        LblMessaggi.Text = "Sincronizzazione completata"
                        WriteToFile(Now.ToString & " - Sincronizzazione completata." & vbCrLf, LogFile)
                    Else
                        WriteToFile(Now.ToString & " - Sincronizzazione non riuscita." & vbCrLf, LogFile)
                        LblMessaggi.Text = "Sincronizzazione non riuscita."
                    End If
                End If

                Application.DoEvents()
                ' The three-second pause keeps the final message on screen before the form closes.
                Threading.Thread.Sleep(3000)
                Me.Close()
                ' Ops 4 and 6 always exit with 0 here. The other ops exit with esito, which is 0
                ' or -1 as the helpers return it.
                If Op = 4 Or Op = 6 Then
                    Environment.ExitCode = 0
                Else
                    Environment.ExitCode = esito
                End If
            Else
                ' Reached when ret is not empty at the dispatch test. The text is logged, and the
                ' run exits with -1.
                WriteToFile(Now.ToString & " - Impossibile connettersi al server MyWellness. - " & ret & vbCrLf, LogFile)
                LblMessaggi.Text = "Errore di accesso all'integrazione."
                Application.DoEvents()
                Threading.Thread.Sleep(3000)
                Me.Close()
                Environment.ExitCode = -1
            End If
        Catch ex As Exception
            ' Any exception in the run lands here, including SQL errors and errors in the batch
            ' loops outside the helpers' own Try blocks. The message is logged and the exit code
            ' becomes -1. Records processed before the exception stay processed.
            WriteToFile(Now.ToString & " - " & ex.Message & vbCrLf, LogFile)
            WriteToFile(Now.ToString & " - Sincronizzazione non riuscita." & vbCrLf, LogFile)
            LblMessaggi.Text = "Sincronizzazione non riuscita."
            Application.DoEvents()
            Threading.Thread.Sleep(3000)
            Me.Close()
            Environment.ExitCode = -1
        End Try
    End Sub

    ''' <summary>
    ''' Creates (op 1), updates (op 2) or deletes (op 3) one client for the facility of the last
    ''' login, using the shared token, facilityIdNew and BaseUrl* values. For op 3, Codice_Cliente
    ''' must hold the stored permanent token. Every early exit returns -1. Otherwise the result is
    ''' 0, the Integer default, unless a step assigned -1 without returning; those steps still let
    ''' the membership sync run.
    ''' </summary>
    Function Gestione_Clienti(ByVal op As Integer, ByVal Codice_Cliente As String) As Integer
        Try
            WriteToFile(Now.ToString & " - Gestione_Clienti - cliente: " & Codice_Cliente & " op: " & op & vbCrLf, LogFile)
            Dim dataadapter = New SqlDataAdapter
            Dim dataReader As SqlDataReader
            Dim dataCommand = New SqlCommand
            Dim dataCommand1 = New SqlCommand
            Dim SQLQuery As String
            Dim ret As String
            Dim righe As Integer
            Dim BaseUrl1 As String
            'campi rubrica MyWellness
            Dim permanentToken As String

            'campi anagrafici
            Dim Nome, Cognome As String
            Dim Sesso As Integer
            Dim Data_Nascita As DateTime
            Dim email, Indirizzo, CAP, Citta, Provincia, Telefono, Cellulare, file_foto, Note_I As String
            'Istruttore
            Dim Codice_Istruttore, Cognome_Istruttore, Nome_Istruttore, ID_MyWellness_Istruttore As String
            'Consulente
            Dim Codice_Consulente, Cognome_Consulente, Nome_Consulente, ID_MyWellness_Consulente As String

            Dim serviceCaller As New ServiceCaller

            ' Without a token no service call can succeed, so the client is skipped with -1.
            If token <> "" Then
            Else
                WriteToFile(Now.ToString & " - Impossibile connettersi al server MyWellness." & vbCrLf, LogFile)
                Return -1
            End If

            ' Each assigned-staff entry's roleId is compared with these two strings to find the
            ' client's current instructor and consultant entries.
            Dim roleIdIstruttore = "a4e71fa1-dbd3-415e-a95d-368b52750f49"
            Dim roleIdConsulente = "af2cbea8-388e-4eac-a12a-1ae6fd43f8c0"

            ' Facility-scoped URL for the create call and for lookups by external ID or permanent
            ' token. The update and delete calls build their URLs from BaseUrlCoreFacilityUser.
            BaseUrl1 = BaseUrlCoreFacility & facilityIdNew & "/"

            Select Case op
                Case 1 'inserimento cliente
                    WriteToFile(Now.ToString & " - Inserimento cliente: " & Codice_Cliente & vbCrLf, LogFile)
                    dataCommand.Connection = dbConnection1
                    dataCommand.CommandType = CommandType.Text

                    ' The single-center query takes staff platform IDs from the staff tables. The
                    ' chain query takes them from Gestione_MyWellness for this facility, Tipologia
                    ' 1 for the instructor and 2 for the consultant, which are the rows
                    ' Gestione_Staff writes when it creates staff in chain mode.
                    If Chain = False Then 'centro singolo
                        SQLQuery = "SELECT TOP 1 a.Nome, a.Cognome, a.Sesso, a.Data_Nascita, a.EMail, a.Indirizzo, a.CAP, b.Descrizione AS Citta, a.Provincia, a.Telefono, a.Cellulare, a.Foto, a.Note_I, a.Codice_Istruttore, a.Codice_Consulente, " &
                                " c.Cognome AS Cognome_Istruttore, c.Nome AS Nome_Istruttore, c.ID_MyWellness AS ID_MyWellness_Istruttore, d.Cognome AS Cognome_Consulente, d.Nome AS Nome_Consulente, d.ID_MyWellness AS ID_MyWellness_Consulente " &
                            " FROM Anagrafica_Clienti a LEFT JOIN Anagrafica_Citta b ON a.Codice_Citta=b.Codice_Citta " &
                                "LEFT JOIN Anagrafica_Istruttori c ON a.Codice_Istruttore=c.Codice_Istruttore " &
                                "LEFT JOIN Anagrafica_Consulenti d ON a.Codice_Consulente=d.Codice_Consulente " &
                            " WHERE a.Codice_Cliente=@Codice_Cliente"
                        dataCommand.CommandText = SQLQuery
                    Else 'chain
                        SQLQuery = "SELECT TOP 1 a.Nome, a.Cognome, a.Sesso, a.Data_Nascita, a.EMail, a.Indirizzo, a.CAP, b.Descrizione AS Citta, a.Provincia, a.Telefono, a.Cellulare, a.Foto, a.Note_I, a.Codice_Istruttore, a.Codice_Consulente, " &
                                " c.Cognome AS Cognome_Istruttore, c.Nome AS Nome_Istruttore, d.Cognome AS Cognome_Consulente, d.Nome AS Nome_Consulente, " &
                                " (SELECT ID_MyWellness FROM Gestione_MyWellness INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro WHERE Tipologia=1 AND Gestione_MyWellness.Codice=a.Codice_Istruttore AND FacilityURL=@FacilityUrl) AS ID_MyWellness_Istruttore, " &
                                " (SELECT ID_MyWellness FROM Gestione_MyWellness INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro WHERE Tipologia=2 AND Gestione_MyWellness.Codice=a.Codice_Consulente AND FacilityURL=@FacilityUrl) AS ID_MyWellness_Consulente " &
                            " FROM Anagrafica_Clienti a LEFT JOIN Anagrafica_Citta b ON a.Codice_Citta=b.Codice_Citta " &
                                "LEFT JOIN Anagrafica_Istruttori c ON a.Codice_Istruttore=c.Codice_Istruttore " &
                                "LEFT JOIN Anagrafica_Consulenti d ON a.Codice_Consulente=d.Codice_Consulente " &
                            " WHERE a.Codice_Cliente=@Codice_Cliente"
                        dataCommand.CommandText = SQLQuery
                    End If
                    ' Both parameters are bound whatever the mode. They stay on the command, and
                    ' the UPDATE later in this branch reuses @Codice_Cliente.
                    dataCommand.Parameters.AddWithValue("@Codice_Cliente", If(Codice_Cliente, ""))
                    dataCommand.Parameters.AddWithValue("@FacilityUrl", If(FacilityUrl, ""))


                    dataadapter.SelectCommand = dataCommand
                    dataReader = dataadapter.SelectCommand.ExecuteReader()
                    ' Because of TOP 1 this loop runs at most once. An unknown client code leaves
                    ' every field unset.
                    While dataReader.Read
                        If Nullo_Vuoto(dataReader.Item("Nome")) = False Then Nome = dataReader.Item("Nome")
                        If Nullo_Vuoto(dataReader.Item("Cognome")) = False Then Cognome = dataReader.Item("Cognome")
                        If Nullo_Vuoto(dataReader.Item("Sesso")) = False Then Sesso = dataReader.Item("Sesso")
                        If Nullo_Vuoto(dataReader.Item("Data_Nascita")) = False Then Data_Nascita = dataReader.Item("Data_Nascita")
                        If Nullo_Vuoto(dataReader.Item("EMail")) = False Then email = dataReader.Item("EMail")
                        If Nullo_Vuoto(dataReader.Item("Indirizzo")) = False Then Indirizzo = dataReader.Item("Indirizzo")
                        If Nullo_Vuoto(dataReader.Item("CAP")) = False Then CAP = dataReader.Item("CAP")
                        If Nullo_Vuoto(dataReader.Item("Citta")) = False Then Citta = dataReader.Item("Citta")
                        If Nullo_Vuoto(dataReader.Item("Provincia")) = False Then Provincia = dataReader.Item("Provincia")
                        If Nullo_Vuoto(dataReader.Item("Telefono")) = False Then Telefono = dataReader.Item("Telefono")
                        If Nullo_Vuoto(dataReader.Item("Cellulare")) = False Then Cellulare = dataReader.Item("Cellulare")
                        If Nullo_Vuoto(dataReader.Item("Foto")) = False Then file_foto = dataReader.Item("Foto")
                        If Nullo_Vuoto(dataReader.Item("Note_I")) = False Then Note_I = dataReader.Item("Note_I")
                        If Nullo_Vuoto(dataReader.Item("Codice_Istruttore")) = False Then Codice_Istruttore = dataReader.Item("Codice_Istruttore")
                        If Nullo_Vuoto(dataReader.Item("Cognome_Istruttore")) = False Then Cognome_Istruttore = dataReader.Item("Cognome_Istruttore")
                        If Nullo_Vuoto(dataReader.Item("Nome_Istruttore")) = False Then Nome_Istruttore = dataReader.Item("Nome_Istruttore")
                        If Nullo_Vuoto(dataReader.Item("ID_MyWellness_Istruttore")) = False Then ID_MyWellness_Istruttore = dataReader.Item("ID_MyWellness_Istruttore")

                        If Nullo_Vuoto(dataReader.Item("Codice_Consulente")) = False Then Codice_Consulente = dataReader.Item("Codice_Consulente")
                        If Nullo_Vuoto(dataReader.Item("Cognome_Consulente")) = False Then Cognome_Consulente = dataReader.Item("Cognome_Consulente")
                        If Nullo_Vuoto(dataReader.Item("Nome_Consulente")) = False Then Nome_Consulente = dataReader.Item("Nome_Consulente")
                        If Nullo_Vuoto(dataReader.Item("ID_MyWellness_Consulente")) = False Then ID_MyWellness_Consulente = dataReader.Item("ID_MyWellness_Consulente")
                    End While
                    dataReader.Close() : dataReader = Nothing

                    ' A client whose instructor code has no platform ID for this facility could
                    ' not be linked to that staff member, so creation stops with -1. Op 4 runs its
                    ' staff phase before the client phase for this reason.
                    If Nullo_Vuoto(Codice_Istruttore) = False And Nullo_Vuoto(ID_MyWellness_Istruttore) Then
                        WriteToFile(Now.ToString & " - Sincronizzazione cliente " & Codice_Cliente & " " & Cognome & " " & Nome & " non riuscita. Istruttore non trovato - " & ret & vbCrLf, LogFile)
                        Return -1
                    End If

                    ' The same rule applies to the consultant; the log message calls this role the
                    ' seller.
                    If Nullo_Vuoto(Codice_Consulente) = False And Nullo_Vuoto(ID_MyWellness_Consulente) Then
                        WriteToFile(Now.ToString & " - Sincronizzazione cliente " & Codice_Cliente & " " & Cognome & " " & Nome & " non riuscita. Venditore non trovato - " & ret & vbCrLf, LogFile)
                        Return -1
                    End If

                    'aggiornamento staff
                    Dim updStaff As Boolean = False
                    ' updStaff and updSeller are true only when both the code and its platform ID
                    ' are present. A client without an instructor or consultant leaves that role
                    ' in the platform's assignment list untouched.
                    If Nullo_Vuoto(Codice_Istruttore) = False And Nullo_Vuoto(ID_MyWellness_Istruttore) = False Then updStaff = True
                    Dim updSeller As Boolean = False
                    If Nullo_Vuoto(Codice_Consulente) = False And Nullo_Vuoto(ID_MyWellness_Consulente) = False Then updSeller = True

                    ' The create call gets only external ID, names, gender and birth date. Contact
                    ' data, notes, photo and staff go in the update call further down.
                    Dim userInfo As New TypeFacilityUser
                    userInfo.externalId = Codice_Cliente
                    userInfo.firstName = Nome
                    userInfo.lastName = Cognome
                    ' Sesso 1 maps to 'M' and 2 to 'F'. Any other value leaves Gender unset.
                    If Sesso <> 0 Then
                        Select Case Sesso
                            Case 1
                                userInfo.Gender = "M"
                            Case 2
                                userInfo.Gender = "F"
                        End Select
                    End If
                    If Not Nullo_Vuoto(Data_Nascita) Then
                        userInfo.BirthDate = Format(Data_Nascita, "yyyy-MM-dd")
                    End If
                    ' ret carries the platform's error text. 'ExternalIdAlreadyUsed' means a user
                    ' with this client code already exists in the facility.
                    Dim facilityUser As CreateFacilityUserFromThirdPartyResult = serviceCaller.CreateFacilityUserFromThirdParty(BaseUrl1, APIKey, token, userInfo, ret)
                    ' In that case the existing user is fetched only to log its name. The local
                    ' row is not linked to that user, and the function returns -1.
                    If Not IsNothing(facilityUser) And ret = "ExternalIdAlreadyUsed" Then
                        ret = ""
                        Dim facilityUser1 As TypeFacilityUser = serviceCaller.GetFacilityUserFromExternalId(BaseUrl1, APIKey, token, Codice_Cliente, ret)
                        If Nullo_Vuoto(ret) Then
                            WriteToFile(Now.ToString & " - Un cliente con lo stesso codice è già presente: " & Codice_Cliente & " " & facilityUser1.lastName & " " & facilityUser1.firstName & vbCrLf, LogFile)
                        Else
                            WriteToFile(Now.ToString & " - Inserimento cliente " & Codice_Cliente & " " & Cognome & " " & Nome & " non riuscita. - " & ret & vbCrLf, LogFile)
                        End If
                        Return -1
                    End If

                    If Not IsNothing(facilityUser) And facilityUser.result = "UserEMailAndDataMatchFound" Then

                    End If
                    ' On success the permanent token is saved as ID_MyWellness and Data_MyWellness
                    ' is cleared. Op 4 then neither creates this client again nor updates it until
                    ' a new change date is set.
                    If Nullo_Vuoto(ret) Then
                        If Not Nullo_Vuoto(facilityUser.permanentToken.ToString) Then
                            permanentToken = facilityUser.permanentToken.ToString
                            'permanentToken permette di aggiornare facilityUser."token"
                            'non è c'è bisogno di ConnectThirdParty
                            SQLQuery = "UPDATE Anagrafica_Clienti " &
                                " SET ID_MyWellness=@permanentToken, Data_MyWellness=Null " &
                                " WHERE Codice_Cliente=@Codice_Cliente"
                            dataCommand.CommandText = SQLQuery
                            ' @permanentToken is added to the parameters left from the SELECT; the
                            ' @Codice_Cliente bound there supplies the WHERE.
                            dataCommand.Parameters.AddWithValue("@permanentToken", If(permanentToken, ""))
                            righe = dataCommand.ExecuteNonQuery
                        Else
                            WriteToFile(Now.ToString & " - Inserimento cliente " & Codice_Cliente & " " & Cognome & " " & Nome & " non riuscita. - " & ret & vbCrLf, LogFile)
                            Return -1
                        End If
                    Else
                        WriteToFile(Now.ToString & " - Inserimento cliente " & Codice_Cliente & " " & Cognome & " " & Nome & " non riuscita. - " & ret & vbCrLf, LogFile)
                        Return -1
                    End If

                    'modifica elle info dell'utente

                    Dim facilityUserFromEmail As TypeFacilityUser = serviceCaller.GetFacilityUserFromPermanentToken(BaseUrl1, APIKey, token, permanentToken, ret)
                    ' The user is read again by permanent token to get facilityUserID, the current
                    ' assigned staff and the Membership flag, which the update and
                    ' Gestione_Membership need.
                    If Not IsNothing(facilityUserFromEmail) Then
                        'aggiorna staff
                        Dim facilityStaffArray As New List(Of TypeStaffList)
                        Dim facilityUserID As String
                        facilityUserID = facilityUserFromEmail.facilityUserID
                        ' For each role being set: an assigned entry with that role and the same
                        ' staffId is kept; an entry with that role and a different staffId is
                        ' removed (when several differ, only the last one); a new entry is added
                        ' when no match was found. Example: assigned {instructor S1, consultant
                        ' C1}, new instructor S2, consultant still C1: S1 is removed, C1 kept and
                        ' S2 added.
                        If updStaff Or updSeller Then
                            'memorizzo array staff
                            facilityStaffArray = facilityUserFromEmail.AssignedStaffs
                            Dim staff, seller As Boolean
                            staff = False : seller = False
                            Dim temp_facilityStaff_istruttore, temp_facilityStaff_consulente As TypeStaffList
                            If Not IsNothing(facilityStaffArray) Then
                                Dim j As Integer
                                Dim rimuoviStaff, rimuoviSeller As Boolean
                                For j = 0 To facilityStaffArray.Count - 1
                                    Dim facilityStaff As TypeStaffList = facilityStaffArray.Item(j)
                                    If updStaff Then
                                        If facilityStaffArray.Item(j).roleId = roleIdIstruttore Then
                                            If ID_MyWellness_Istruttore = facilityStaff.staffId.ToString Then
                                                staff = True
                                            Else
                                                rimuoviStaff = True
                                                temp_facilityStaff_istruttore = facilityStaffArray.Item(j)
                                            End If
                                        End If
                                    End If

                                    If updSeller Then
                                        If facilityStaff.roleId = roleIdConsulente Then
                                            If ID_MyWellness_Consulente = facilityStaff.staffId.ToString Then
                                                seller = True
                                            Else
                                                rimuoviSeller = True
                                                temp_facilityStaff_consulente = facilityStaffArray.Item(j)
                                            End If
                                        End If
                                    End If
                                    facilityStaff = Nothing
                                Next
                                If rimuoviStaff Then
                                    facilityStaffArray.Remove(temp_facilityStaff_istruttore)
                                End If
                                If rimuoviSeller Then
                                    facilityStaffArray.Remove(temp_facilityStaff_consulente)
                                End If
                            End If

                            ' The same variable that held the removed entry, if any, gets the new
                            ' roleId and staffId and is added to the list.
                            If updStaff And Not staff Then
                                Dim staffId As String = ID_MyWellness_Istruttore
                                temp_facilityStaff_istruttore.roleId = roleIdIstruttore
                                temp_facilityStaff_istruttore.staffId = staffId
                                facilityStaffArray.Add(temp_facilityStaff_istruttore)
                            End If
                            If updSeller And Not seller Then
                                Dim staffId As String = ID_MyWellness_Consulente
                                temp_facilityStaff_consulente.roleId = roleIdConsulente
                                temp_facilityStaff_consulente.staffId = staffId
                                facilityStaffArray.Add(temp_facilityStaff_consulente)
                            End If
                        End If

                        'modifica utente
                        Dim facilityUserInfo As New TypeFacilityUser
                        ' Profile fields are filled only when facilityUserID is known.
                        If Not Nullo_Vuoto(facilityUserID) Then
                            facilityUserInfo.firstName = Nome
                            facilityUserInfo.lastName = Cognome
                            If Sesso <> 0 Then
                                Select Case Sesso
                                    Case 1
                                        facilityUserInfo.Gender = "M"
                                    Case 2
                                        facilityUserInfo.Gender = "F"
                                End Select
                            End If
                            If Not Nullo_Vuoto(Data_Nascita) Then
                                facilityUserInfo.BirthDate = Data_Nascita.ToString("yyyy-MM-dd")
                            End If
                            ' An email that the MailAddress check rejects is left out of the
                            ' update rather than sent.
                            If Not Nullo_Vuoto(email) Then
                                If ValidateEmail(email) = True Then
                                    facilityUserInfo.email = email
                                End If
                            End If
                            ' Address and phone fields are copied as read, so columns that were
                            ' null stay unset in the update object.
                            facilityUserInfo.address1 = Indirizzo
                            facilityUserInfo.zipCode = CAP
                            facilityUserInfo.city = Citta
                            facilityUserInfo.stateProvince = Provincia
                            facilityUserInfo.phoneNumber = Telefono
                            facilityUserInfo.mobilePhoneNumber = Cellulare
                            If Not Nullo_Vuoto(Note_I) Then
                                facilityUserInfo.notes = Note_I
                            End If
                            ' Foto holds a file path. Dir returns an empty name when the file is
                            ' missing, and then the photo is skipped. Otherwise the image is
                            ' fitted inside 200×200 with its aspect ratio kept, saved as JPEG and
                            ' sent as Base64 text.
                            If Not Nullo_Vuoto(file_foto) Then
                                If Not Nullo_Vuoto(Dir(file_foto, FileAttribute.Normal)) Then
                                    Dim immagine As MemoryStream = New MemoryStream
                                    Dim immagine_new As Drawing.Image = ResizeImage(Drawing.Image.FromFile(file_foto), New Size(200, 200), True)
                                    immagine_new.Save(immagine, ImageFormat.Jpeg)
                                    facilityUserInfo.PictureContent = Convert.ToBase64String(immagine.ToArray())
                                    immagine_new.Dispose() : immagine.Dispose()
                                End If
                            End If
                            facilityUserInfo.AssignedStaffs = facilityStaffArray
                        End If

                        ' A failed update sets the result to -1 but does not return, so the
                        ' membership sync still runs.
                        BaseUrl1 = BaseUrlCoreFacilityUser & facilityUserID & "/update"
                        serviceCaller.FacilityUserUpdate(BaseUrl1, APIKey, token, facilityUserInfo, ret)
                        If Not Nullo_Vuoto(ret) Then
                            WriteToFile(Now.ToString & " - Modifica cliente " & Codice_Cliente & " " & Cognome & " " & Nome & " non riuscita. - " & ret & vbCrLf, LogFile)
                            Gestione_Clienti = -1
                        End If


                        ' The membership sync gets the Membership flag read before the update.
                        ' Gestione_Membership uses that flag to choose between subscribing and
                        ' updating.
                        Gestione_Membership(Codice_Cliente, facilityUserID, facilityUserFromEmail.Membership)
                    Else
                        WriteToFile(Now.ToString & " - Modifica cliente " & Codice_Cliente & " " & Cognome & " " & Nome & " non riuscita. - " & ret & vbCrLf, LogFile)
                        Return -1
                    End If

                ' Same flow as op 1 but without creation. The stored ID_MyWellness serves as the
                ' permanent token, the user is read, staff are merged the same way and the profile
                ' is updated. On success Data_MyWellness is cleared so op 4 stops sending the
                ' client again.
                Case 2 'aggiornamento cliente 
                    WriteToFile(Now.ToString & " - Modifica cliente: " & Codice_Cliente & vbCrLf, LogFile)
                    dataCommand.Connection = dbConnection1
                    dataCommand.CommandType = CommandType.Text

                    If Chain = False Then
                        SQLQuery = "SELECT TOP 1 a.ID_MyWellness, a.Nome, a.Cognome, a.Sesso, a.Data_Nascita, a.EMail, a.Indirizzo, a.CAP, b.Descrizione AS Citta, a.Provincia, a.Telefono, a.Cellulare, a.Foto, a.Note_I, a.Codice_Istruttore, a.Codice_Consulente, " &
                                " c.Cognome AS Cognome_Istruttore, c.Nome AS Nome_Istruttore, c.ID_MyWellness AS ID_MyWellness_Istruttore, d.Cognome AS Cognome_Consulente, d.Nome AS Nome_Consulente, d.ID_MyWellness AS ID_MyWellness_Consulente " &
                            " FROM Anagrafica_Clienti a LEFT JOIN Anagrafica_Citta b ON a.Codice_Citta=b.Codice_Citta " &
                                "LEFT JOIN Anagrafica_Istruttori c ON a.Codice_Istruttore=c.Codice_Istruttore " &
                                "LEFT JOIN Anagrafica_Consulenti d ON a.Codice_Consulente=d.Codice_Consulente " &
                            " WHERE a.Codice_Cliente=@Codice_Cliente"
                        dataCommand.CommandText = SQLQuery
                    Else
                        SQLQuery = "SELECT TOP 1 a.ID_MyWellness, a.Nome, a.Cognome, a.Sesso, a.Data_Nascita, a.EMail, a.Indirizzo, a.CAP, b.Descrizione AS Citta, a.Provincia, a.Telefono, a.Cellulare, a.Foto, a.Note_I, a.Codice_Istruttore, a.Codice_Consulente, " &
                        " c.Cognome AS Cognome_Istruttore, c.Nome AS Nome_Istruttore, d.Cognome AS Cognome_Consulente, d.Nome AS Nome_Consulente, " &
                        " (SELECT ID_MyWellness FROM Gestione_MyWellness INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro WHERE Tipologia=1 AND Gestione_MyWellness.Codice=a.Codice_Istruttore AND FacilityURL=@FacilityUrl) AS ID_MyWellness_Istruttore, " &
                        " (SELECT ID_MyWellness FROM Gestione_MyWellness INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro WHERE Tipologia=2 AND Gestione_MyWellness.Codice=a.Codice_Consulente AND FacilityURL=@FacilityUrl) AS ID_MyWellness_Consulente " &
                        " FROM Anagrafica_Clienti a LEFT JOIN Anagrafica_Citta b ON a.Codice_Citta=b.Codice_Citta " &
                            "LEFT JOIN Anagrafica_Istruttori c ON a.Codice_Istruttore=c.Codice_Istruttore " &
                            "LEFT JOIN Anagrafica_Consulenti d ON a.Codice_Consulente=d.Codice_Consulente " &
                        " WHERE a.Codice_Cliente=@Codice_Cliente"
                        dataCommand.CommandText = SQLQuery
                    End If
                    dataCommand.Parameters.AddWithValue("@Codice_Cliente", If(Codice_Cliente, ""))
                    dataCommand.Parameters.AddWithValue("@FacilityUrl", If(FacilityUrl, ""))

                    dataadapter.SelectCommand = dataCommand
                    dataReader = dataadapter.SelectCommand.ExecuteReader()
                    While dataReader.Read
                        ' The permanent token comes from the client row. A client without one ends
                        ' in the final Else with -1.
                        If Nullo_Vuoto(dataReader.Item("ID_MyWellness")) = False Then permanentToken = dataReader.Item("ID_MyWellness")
                        If Nullo_Vuoto(dataReader.Item("Nome")) = False Then Nome = dataReader.Item("Nome")
                        If Nullo_Vuoto(dataReader.Item("Cognome")) = False Then Cognome = dataReader.Item("Cognome")
                        If Nullo_Vuoto(dataReader.Item("Sesso")) = False Then Sesso = dataReader.Item("Sesso")
                        If Nullo_Vuoto(dataReader.Item("Data_Nascita")) = False Then Data_Nascita = dataReader.Item("Data_Nascita")
                        If Nullo_Vuoto(dataReader.Item("EMail")) = False Then email = dataReader.Item("EMail")
                        If Nullo_Vuoto(dataReader.Item("Indirizzo")) = False Then Indirizzo = dataReader.Item("Indirizzo")
                        If Nullo_Vuoto(dataReader.Item("CAP")) = False Then CAP = dataReader.Item("CAP")
                        If Nullo_Vuoto(dataReader.Item("Citta")) = False Then Citta = dataReader.Item("Citta")
                        If Nullo_Vuoto(dataReader.Item("Provincia")) = False Then Provincia = dataReader.Item("Provincia")
                        If Nullo_Vuoto(dataReader.Item("Telefono")) = False Then Telefono = dataReader.Item("Telefono")
                        If Nullo_Vuoto(dataReader.Item("Cellulare")) = False Then Cellulare = dataReader.Item("Cellulare")
                        If Nullo_Vuoto(dataReader.Item("Foto")) = False Then file_foto = dataReader.Item("Foto")
                        If Nullo_Vuoto(dataReader.Item("Note_I")) = False Then Note_I = dataReader.Item("Note_I")

                        If Nullo_Vuoto(dataReader.Item("Codice_Istruttore")) = False Then Codice_Istruttore = dataReader.Item("Codice_Istruttore")
                        If Nullo_Vuoto(dataReader.Item("Cognome_Istruttore")) = False Then Cognome_Istruttore = dataReader.Item("Cognome_Istruttore")
                        If Nullo_Vuoto(dataReader.Item("Nome_Istruttore")) = False Then Nome_Istruttore = dataReader.Item("Nome_Istruttore")
                        If Nullo_Vuoto(dataReader.Item("ID_MyWellness_Istruttore")) = False Then ID_MyWellness_Istruttore = dataReader.Item("ID_MyWellness_Istruttore")

                        If Nullo_Vuoto(dataReader.Item("Codice_Consulente")) = False Then Codice_Consulente = dataReader.Item("Codice_Consulente")
                        If Nullo_Vuoto(dataReader.Item("Cognome_Consulente")) = False Then Cognome_Consulente = dataReader.Item("Cognome_Consulente")
                        If Nullo_Vuoto(dataReader.Item("Nome_Consulente")) = False Then Nome_Consulente = dataReader.Item("Nome_Consulente")
                        If Nullo_Vuoto(dataReader.Item("ID_MyWellness_Consulente")) = False Then ID_MyWellness_Consulente = dataReader.Item("ID_MyWellness_Consulente")
                    End While
                    dataReader.Close() : dataReader = Nothing

                    ' Same staff checks as in op 1: a code without a platform ID for this facility
                    ' stops the update with -1.
                    If Nullo_Vuoto(Codice_Istruttore) = False And Nullo_Vuoto(ID_MyWellness_Istruttore) Then
                        WriteToFile(Now.ToString & " - Sincronizzazione cliente " & Codice_Cliente & " " & Cognome & " " & Nome & " non riuscita. Istruttore non trovato - " & ret & vbCrLf, LogFile)
                        Return -1
                    End If

                    If Nullo_Vuoto(Codice_Consulente) = False And Nullo_Vuoto(ID_MyWellness_Consulente) Then
                        WriteToFile(Now.ToString & " - Sincronizzazione cliente " & Codice_Cliente & " " & Cognome & " " & Nome & " non riuscita. Venditore non trovato - " & ret & vbCrLf, LogFile)
                        Return -1
                    End If


                    'aggiornamento staff
                    Dim updStaff As Boolean = False
                    If Nullo_Vuoto(Codice_Istruttore) = False And Nullo_Vuoto(ID_MyWellness_Istruttore) = False Then updStaff = True
                    Dim updSeller As Boolean = False
                    If Nullo_Vuoto(Codice_Consulente) = False And Nullo_Vuoto(ID_MyWellness_Consulente) = False Then updSeller = True

                    'aggiorna dati cliente
                    If Not Nullo_Vuoto(permanentToken) Then
                        'connessione con le info anagrafiche
                        Dim facilityUserFromEmail As TypeFacilityUser = serviceCaller.GetFacilityUserFromPermanentToken(BaseUrl1, APIKey, token, permanentToken, ret)
                        If Not IsNothing(facilityUserFromEmail) Then
                            'aggiorno staff
                            Dim facilityStaffArray As New List(Of TypeStaffList)
                            Dim facilityUserID As String
                            facilityUserID = facilityUserFromEmail.facilityUserID
                            ' Same staff merge as in op 1: keep a matching entry, remove the last
                            ' different one for the role, add the new entry when none matched.
                            If updStaff Or updSeller Then
                                'memorizzo array staff
                                facilityStaffArray = facilityUserFromEmail.AssignedStaffs
                                Dim staff, seller As Boolean
                                staff = False : seller = False
                                Dim temp_facilityStaff_istruttore, temp_facilityStaff_consulente As TypeStaffList
                                If Not IsNothing(facilityStaffArray) Then
                                    Dim j As Integer
                                    Dim rimuoviStaff, rimuoviSeller As Boolean
                                    For j = 0 To facilityStaffArray.Count - 1
                                        Dim facilityStaff As TypeStaffList = facilityStaffArray.Item(j)
                                        If updStaff Then
                                            If facilityStaffArray.Item(j).roleId = roleIdIstruttore Then
                                                If ID_MyWellness_Istruttore = facilityStaff.staffId.ToString Then
                                                    staff = True
                                                Else
                                                    rimuoviStaff = True
                                                    temp_facilityStaff_istruttore = facilityStaffArray.Item(j)
                                                End If
                                            End If
                                        End If

                                        If updSeller Then
                                            If facilityStaff.roleId = roleIdConsulente Then
                                                If ID_MyWellness_Consulente = facilityStaff.staffId.ToString Then
                                                    seller = True
                                                Else
                                                    rimuoviSeller = True
                                                    temp_facilityStaff_consulente = facilityStaffArray.Item(j)
                                                End If
                                            End If
                                        End If
                                        facilityStaff = Nothing
                                    Next
                                    If rimuoviStaff Then
                                        facilityStaffArray.Remove(temp_facilityStaff_istruttore)
                                    End If
                                    If rimuoviSeller Then
                                        facilityStaffArray.Remove(temp_facilityStaff_consulente)
                                    End If
                                End If

                                If updStaff And Not staff Then
                                    Dim staffId As String = ID_MyWellness_Istruttore
                                    temp_facilityStaff_istruttore.roleId = roleIdIstruttore
                                    temp_facilityStaff_istruttore.staffId = staffId
                                    facilityStaffArray.Add(temp_facilityStaff_istruttore)
                                End If
                                If updSeller And Not seller Then
                                    Dim staffId As String = ID_MyWellness_Consulente
                                    temp_facilityStaff_consulente.roleId = roleIdConsulente
                                    temp_facilityStaff_consulente.staffId = staffId
                                    facilityStaffArray.Add(temp_facilityStaff_consulente)
                                End If
                            End If
                            'modifica utente
                            Dim facilityUserInfo As New TypeFacilityUser
                            facilityUserInfo.firstName = Nome
                            facilityUserInfo.lastName = Cognome
                            If Sesso <> 0 Then
                                Select Case Sesso
                                    Case 1
                                        facilityUserInfo.Gender = "M"
                                    Case 2
                                        facilityUserInfo.Gender = "F"
                                End Select
                            End If
                            If Not Nullo_Vuoto(Data_Nascita) Then
                                facilityUserInfo.BirthDate = Data_Nascita.ToString("yyyy-MM-dd")
                            End If
                            If Not Nullo_Vuoto(email) Then
                                If ValidateEmail(email) = True Then
                                    facilityUserInfo.email = email
                                End If
                            End If
                            facilityUserInfo.address1 = Indirizzo
                            facilityUserInfo.zipCode = CAP
                            facilityUserInfo.city = Citta
                            facilityUserInfo.stateProvince = Provincia
                            facilityUserInfo.phoneNumber = Telefono
                            facilityUserInfo.mobilePhoneNumber = Cellulare
                            If Not Nullo_Vuoto(Note_I) Then
                                facilityUserInfo.notes = Note_I
                            End If
                            If Not Nullo_Vuoto(file_foto) Then
                                If Not Nullo_Vuoto(Dir(file_foto, FileAttribute.Normal)) Then
                                    Dim immagine As MemoryStream = New MemoryStream
                                    Dim immagine_new As Drawing.Image = ResizeImage(Drawing.Image.FromFile(file_foto), New Size(200, 200), True)
                                    immagine_new.Save(immagine, ImageFormat.Jpeg)
                                    facilityUserInfo.PictureContent = Convert.ToBase64String(immagine.ToArray())
                                    immagine_new.Dispose() : immagine.Dispose()
                                End If
                            End If

                            'modifica lo staff e lt permanentToken
                            facilityUserInfo.AssignedStaffs = facilityStaffArray
                            BaseUrl1 = BaseUrlCoreFacilityUser & facilityUserID & "/update"
                            serviceCaller.FacilityUserUpdate(BaseUrl1, APIKey, token, facilityUserInfo, ret)
                            ' Only a successful update clears the change date. After a failure the
                            ' date stays, and op 4 sends the client again on its next run.
                            If Nullo_Vuoto(ret) Then
                                SQLQuery = "UPDATE Anagrafica_Clienti " &
                                    " SET Data_MyWellness=Null " &
                                    " WHERE Codice_Cliente=@Codice_Cliente"
                                dataCommand.CommandText = SQLQuery
                                righe = dataCommand.ExecuteNonQuery
                            Else
                                WriteToFile(Now.ToString & " - Modifica cliente " & Codice_Cliente & " " & Cognome & " " & Nome & " non riuscita. - " & ret & vbCrLf, LogFile)
                                Gestione_Clienti = -1
                            End If

                            ' The membership is synced even after a failed profile update.
                            Gestione_Membership(Codice_Cliente, facilityUserID, facilityUserFromEmail.Membership)
                        Else
                            WriteToFile(Now.ToString & " - Modifica cliente " & Codice_Cliente & " " & Cognome & " " & Nome & " non riuscita. - " & ret & vbCrLf, LogFile)
                            Gestione_Clienti = -1
                        End If
                        ' ret holds the text of the last service call. 'UserNotFound' means the
                        ' stored token no longer resolves to a user, so both columns are cleared.
                        ' A later op 4 run can then create the client again if it has a live item
                        ' with its flag set.
                        If ret = "UserNotFound" Then
                            'cliente non più presente, lo dissocio
                            SQLQuery = "UPDATE Anagrafica_Clienti " &
                                    " SET ID_MyWellness=Null, Data_MyWellness=Null " &
                                    " WHERE Codice_Cliente=@Codice_Cliente"
                            dataCommand.CommandText = SQLQuery
                            righe = dataCommand.ExecuteNonQuery
                        End If
                    Else
                        WriteToFile(Now.ToString & " - Modifica cliente " & Codice_Cliente & " " & Cognome & " " & Nome & " non riuscita. - " & ret & vbCrLf, LogFile)
                        Return -1
                    End If
                ' Op 3 resolves the permanent token passed in Codice_Cliente to a facilityUserID
                ' and deletes that user through BaseUrlCoreFacilityUser + id + '/delete'. Every
                ' failure path returns -1. Success leaves the default 0, which op 7 needs before
                ' it marks the row as deleted.
                Case 3 'eliminazione utente
                    permanentToken = Codice_Cliente
                    If Nullo_Vuoto(permanentToken) = False Then
                        Dim facilityUser As TypeFacilityUser = serviceCaller.GetFacilityUserFromPermanentToken(BaseUrl1, APIKey, token, permanentToken, ret)
                        If Nullo_Vuoto(ret) Then
                            If Not IsNothing(facilityUser) Then
                                Dim facilityUserID As String = facilityUser.facilityUserID
                                If Nullo_Vuoto(facilityUserID.ToString) = False Then
                                    BaseUrl1 = BaseUrlCoreFacilityUser & facilityUserID & "/delete"
                                    serviceCaller.FacilityUserDelete(BaseUrl1, FacilityUrl, APIKey, token, ret)
                                    If Not Nullo_Vuoto(ret) Then
                                        WriteToFile(Now.ToString & " - Eliminazione cliente non riuscita. - " & ret & vbCrLf, LogFile)
                                        Return -1
                                    End If
                                Else
                                    WriteToFile(Now.ToString & " - Eliminazione cliente non riuscita." & vbCrLf, LogFile)
                                    Return -1
                                End If
                            Else
                                WriteToFile(Now.ToString & " - Eliminazione cliente non riuscita." & vbCrLf, LogFile)
                                Return -1
                            End If
                        Else
                            WriteToFile(Now.ToString & " - Eliminazione cliente non riuscita. - " & ret & vbCrLf, LogFile)
                            Return -1
                        End If
                    Else
                        WriteToFile(Now.ToString & " - Eliminazione cliente  non riuscita. - " & ret & vbCrLf, LogFile)
                        Return -1
                    End If
                Case 5
                Case 6
            End Select
        Catch ex As Exception
            ' Exceptions such as SQL errors or a photo that cannot be read are logged and returned
            ' as -1, so one bad client does not stop a batch loop.
            WriteToFile(Now.ToString & " - Funzione Gestione_Clienti - Errore: " & ex.Message & vbCrLf, LogFile)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Scales the image to fit inside size with its aspect ratio kept, using the smaller of the
    ''' width and height ratios. Example: 800×400 into 200×200 gives ratios 0.25 and 0.5, picks 0.25
    ''' and returns 200×100. Smaller images are enlarged: 100×50 gives ratio 2 and 200×100. If a
    ''' scaled side rounds to 0, as with 2000×1 giving 200×0, the source image is returned
    ''' unchanged.
    ''' </summary>
    Function ResizeImage(ByVal imgToResize As Drawing.Image, ByVal size As Size, ByVal Antialias As Boolean) As Drawing.Image
        Dim sourceWidth As Integer = imgToResize.Width
        Dim sourceHeight As Integer = imgToResize.Height

        Dim rescaling As Double = 0
        Dim nPercentW As Double = 0
        Dim nPercentH As Double = 0

        nPercentW = (CDbl(size.Width) / CDbl(sourceWidth))
        nPercentH = (CDbl(size.Height) / CDbl(sourceHeight))

        If nPercentH < nPercentW Then
            rescaling = nPercentH
        Else
            rescaling = nPercentW
        End If

        Dim destWidth As Integer = CInt(sourceWidth * rescaling)
        Dim destHeight As Integer = CInt(sourceHeight * rescaling)

        If destWidth > 0 And destHeight > 0 Then
            'riscalo se dimensioni superiori a 0
            Dim bitMap As New Bitmap(destWidth, destHeight)
            Dim g As Graphics = Graphics.FromImage(bitMap)

            g.SmoothingMode = SmoothingMode.HighQuality
            g.InterpolationMode = InterpolationMode.HighQualityBicubic

            ' The destination rectangle starts one pixel before the bitmap's origin and is one
            ' pixel larger, so it covers the whole bitmap while its first row and column fall just
            ' outside it.
            g.DrawImage(imgToResize, -1, -1, destWidth + 1, destHeight + 1)
            g.Dispose()

            ' Callers pass Image.FromFile straight in, so disposing the source here releases its
            ' file. The caller disposes the returned bitmap.
            imgToResize.Dispose()
            Return bitMap
        Else
            Return imgToResize
        End If
    End Function

    ''' <summary>
    ''' Uses the MailAddress constructor as the format check. Any exception it throws, for example
    ''' for a malformed or empty address, gives False.
    ''' </summary>
    Private Function ValidateEmail(ByVal strCheck As String) As Boolean
        Try
            Dim ResultDummy As New MailAddress(strCheck)
        Catch ex As Exception
            'if MailAddress dnt accept d email wch means it is d strCheck does nt hv a valid email format
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Builds an ODBC date escape literal, {d 'yyyy-MM-dd'}, from the argument's year, month and
    ''' day for direct use in SQL text, dropping any time part. Nothing gives the SQL keyword Null.
    ''' </summary>
    Function Data_SqlQ(ByVal Dat) As Object
        If IsNothing(Dat) Then
            Return "Null"
        Else
            Return "{d '" & Format(Dat, "yyyy") & "-" & Format(Dat, "MM") & "-" & Format(Dat, "dd") & "'}"
        End If
    End Function

    ''' <summary>
    ''' Sets one facility user's membership from the client's subscriptions. It subscribes or
    ''' updates when the client has a started, unexpired subscription, and unsubscribes when there
    ''' is none but the Membership flag from the caller says one exists. Failures are only logged.
    ''' The function never assigns its result, so it returns 0.
    ''' </summary>
    Function Gestione_Membership(ByVal Codice_Cliente As String, ByVal facilityUserID As String, ByVal Membership As Boolean) As Integer
        Dim dataadapter = New SqlDataAdapter
        Dim dataReader As SqlDataReader
        Dim dataCommand = New SqlCommand
        Dim SQLQuery As String
        Dim Data_Inizio, Data_Fine, Data_Scadenza As DateTime
        Dim ret As String
        Dim Iscrizioni_Attive As Boolean
        Try
            Dim Esistono_Scadute As Boolean
            Dim ID_MyWellness As String

            Dim serviceCaller As New ServiceCaller
            ' This local BaseUrl hides the form field of the same name. It is the SaveMembership
            ' endpoint for this user.
            Dim BaseUrl As String = BaseUrlCoreFacilityUser & facilityUserID & "/SaveMembership"


            dataCommand.Connection = dbConnection
            dataCommand.CommandType = CommandType.Text
            ' The command is reused without clearing, so this one parameter serves every query
            ' below.
            dataCommand.Parameters.AddWithValue("@Codice_Cliente", If(Codice_Cliente, ""))

            '****************** verifico se il cliente ha iscrizioni/aggiunte attive
            SQLQuery = "SELECT DISTINCT Min(Data_Inizio) AS Data_Inizio, Max(Data_Fine) AS Data_Fine, Min(Codice_Iscrizione) " &
                    " FROM Gestione_Iscrizioni " &
                    " WHERE Codice_Cliente=@Codice_Cliente AND Scaduta=0 AND Data_Inizio<=Getdate()"
            ' Aggregates without GROUP BY return one row even when nothing matches, with every
            ' column NULL, so a NULL Min(Codice_Iscrizione) means no active subscription.
            ' Otherwise the row gives the earliest start and latest end among subscriptions with
            ' Scaduta=0 that have already started.
            dataCommand.CommandText = SQLQuery
            dataadapter.SelectCommand = dataCommand
            dataReader = dataadapter.SelectCommand.ExecuteReader()
            While dataReader.Read
                If Nullo_Vuoto(dataReader.Item(2)) = False Then
                    If Nullo_Vuoto(dataReader.Item(0)) = False Then Data_Inizio = dataReader.Item(0)
                    If Nullo_Vuoto(dataReader.Item(1)) = False Then Data_Fine = dataReader.Item(1)
                    Iscrizioni_Attive = True
                Else
                    Iscrizioni_Attive = False
                End If
            End While
            dataReader.Close() : dataReader = Nothing
            If Iscrizioni_Attive Then
                ' Looks for the earliest expired subscription (Scaduta<>0) that started before the
                ' active period. If one exists, Data_Scadenza is its start date; if not, it is the
                ' active period's start. Data_Inizio is placed in the SQL as a date literal
                ' through Data_SqlQ, so only the date part is compared.
                SQLQuery = "SELECT TOP 1 Codice_Iscrizione, Data_Inizio " &
                                " FROM Gestione_Iscrizioni " &
                                " WHERE Codice_Cliente=@Codice_Cliente AND Scaduta<>0 AND Data_Inizio<" & Data_SqlQ(Data_Inizio) &
                            " ORDER BY Data_Inizio"
                dataCommand.CommandText = SQLQuery
                dataadapter.SelectCommand = dataCommand
                dataReader = dataadapter.SelectCommand.ExecuteReader()
                If dataReader.HasRows Then
                    Esistono_Scadute = False
                    While dataReader.Read
                        ' TOP 1 with ORDER BY Data_Inizio returns only the earliest match, so this
                        ' loop reads once.
                        Data_Scadenza = dataReader.Item(1)
                    End While
                Else
                    Esistono_Scadute = True
                    Data_Scadenza = Data_Inizio
                End If
                dataReader.Close() : dataReader = Nothing
            End If

            Dim hashtag_Gruppi As String = ""
            ' Hashtags come from group descriptions (Tipologia 4) linked to the client's active
            ' subscription types. Each one is lowercased, its spaces become underscores and '#' is
            ' put in front, and the tags are joined with a trailing space. Example: 'Corso Base'
            ' and 'Sala' give '#corso_base #sala '.
            SQLQuery = "SELECT Tabella_Gruppi_MyWellness.DesGruppo " &
                                " FROM Gestione_Gruppi_MyWellness INNER JOIN Tabella_Gruppi_MyWellness ON Gestione_Gruppi_MyWellness.Cd_Gruppo=Tabella_Gruppi_MyWellness.Cd_Gruppo " &
                                " WHERE Gestione_Gruppi_MyWellness.Tipologia = 4 And Gestione_Gruppi_MyWellness.Codice In (Select Codice_Abbonamento FROM Gestione_Iscrizioni WHERE Codice_Cliente=@Codice_Cliente AND Scaduta=0 AND Data_Inizio<=Getdate())"
            dataCommand.CommandText = SQLQuery
            dataadapter.SelectCommand = dataCommand
            dataReader = dataadapter.SelectCommand.ExecuteReader()
            Dim temp_gruppo As String
            While dataReader.Read
                If Nullo_Vuoto(dataReader.Item(0)) = False Then
                    temp_gruppo = dataReader.Item(0)
                    temp_gruppo = LCase(temp_gruppo)
                    temp_gruppo = Replace(temp_gruppo, " ", "_")
                    temp_gruppo = "#" & temp_gruppo
                    hashtag_Gruppi = hashtag_Gruppi & temp_gruppo & " "
                End If
            End While
            dataReader.Close() : dataReader = Nothing
            ' A True Membership flag means a membership already exists on the platform, so
            ' 'Update' is sent; otherwise 'Subscribe' is sent. Both send Data_Scadenza, the active
            ' start and end dates, and the hashtags.
            If Iscrizioni_Attive Then
                'creazione o aggiornamento membership
                If Membership Then
                    If serviceCaller.SaveMembership("Update", BaseUrl, APIKey, token, facilityUserID, Data_Scadenza, Data_Inizio, Data_Fine, hashtag_Gruppi, ret) Then
                    Else
                        WriteToFile(Now.ToString & " - Aggiornamento stato membership del cliente " & Codice_Cliente & " non riuscito. - " & ret & vbCrLf, LogFile)
                    End If
                Else
                    If serviceCaller.SaveMembership("Subscribe", BaseUrl, APIKey, token, facilityUserID, Data_Scadenza, Data_Inizio, Data_Fine, hashtag_Gruppi, ret) Then

                    Else
                        WriteToFile(Now.ToString & " - Aggiornamento stato membership del cliente " & Codice_Cliente & " non riuscito. - " & ret & vbCrLf, LogFile)
                    End If
                End If
            Else
                'rimozione membership
                If Membership Then
                    ' No active subscription but an existing membership: the latest Data_Scadenza
                    ' among expired subscriptions becomes the end date sent with 'UnSubscribe'.
                    ' With no active subscription and no membership, nothing is sent.
                    SQLQuery = "SELECT DISTINCT Max(Data_Scadenza) " &
                        " FROM Gestione_Iscrizioni " &
                        " WHERE Codice_Cliente=@Codice_Cliente AND Scaduta<>0 "
                    dataCommand.CommandText = SQLQuery
                    dataadapter.SelectCommand = dataCommand
                    dataReader = dataadapter.SelectCommand.ExecuteReader()
                    While dataReader.Read
                        If Nullo_Vuoto(dataReader.Item(0)) = False Then Data_Fine = dataReader.Item(0)
                    End While
                    dataReader.Close() : dataReader = Nothing
                    If serviceCaller.SaveMembership("UnSubscribe", BaseUrl, APIKey, token, facilityUserID, Nothing, Nothing, Data_Fine, "", ret) Then

                    Else
                        WriteToFile(Now.ToString & " - Aggiornamento stato membership del cliente " & Codice_Cliente & " non riuscito. - " & ret & vbCrLf, LogFile)
                    End If
                End If
            End If
        Catch ex As Exception
            ' The error is logged and swallowed, so the caller carries on as though the membership
            ' sync had worked.
            WriteToFile(Now.ToString & " - Funzione Gestione_Membership - Errore: " & ex.Message & vbCrLf, LogFile)
        End Try
    End Function

    ''' <summary>
    ''' Creates or updates staff members on the platform for the current facility. Op 0 selects
    ''' every active instructor and consultant that needs syncing; ops 1 and 2 select the one person
    ''' named by Codice, and its 'IS' or 'CO' prefix picks the table. Each row is matched against
    ''' the facility's staff list, created or updated, and the resulting staff ID is stored locally.
    ''' Returns -1 on logged failures or when the staff list cannot be read, and 0 otherwise.
    ''' </summary>
    Function Gestione_Staff(ByVal op As Integer, Optional ByVal Codice As String = "") As Integer
        Try
            Dim SQLQuery As String
            Dim dataadapter = New SqlDataAdapter
            Dim dataReader As SqlDataReader
            Dim dataCommand = New SqlCommand
            Dim dataCommand1 = New SqlCommand
            Dim ret As String
            Dim righe As Integer

            Dim serviceCaller As New ServiceCaller
            Dim roleIdStaff As String
            Dim NomeTabella, IDTabella As String
            Dim TipoIdMyWellness As Short
            Select Case op
                Case 0
                    If Chain = False Then
                        ' Op 0 selects the same people as op 4's staff phase but reads their full
                        ' records in a single query.
                        SQLQuery = "SELECT Codice_Istruttore AS Codice_Personale, " &
                                    "Cognome, Nome, Data_Nascita, Sesso, " &
                                    "Indirizzo, Anagrafica_Citta.Descrizione AS Citta, Anagrafica_Istruttori.CAP, Anagrafica_Istruttori.Provincia, Telefono, Cellulare, Email, ID_MyWellness, Data_MyWellness " &
                                " FROM Anagrafica_Istruttori LEFT JOIN Anagrafica_Citta ON Anagrafica_Istruttori.Codice_Citta=Anagrafica_Citta.Codice_Citta " &
                                " WHERE ((ID_MyWellness Is Null) OR (Not ID_MyWellness Is Null AND Not Data_MyWellness Is Null)) AND Anagrafica_Istruttori.Attivo<>0 " &
                                " AND Codice_Istruttore IN (SELECT DISTINCT Codice_Istruttore FROM Anagrafica_Clienti WHERE Not ID_MyWellness Is Null) " &
                                " UNION SELECT Codice_Consulente AS Codice_Personale, " &
                                    "Cognome, Nome, Data_Nascita, Sesso, " &
                                    "Indirizzo, Anagrafica_Citta.Descrizione AS Citta, Anagrafica_Consulenti.CAP, Anagrafica_Consulenti.Provincia, Telefono, Cellulare, Email, ID_MyWellness, Data_MyWellness " &
                                " FROM Anagrafica_Consulenti LEFT JOIN Anagrafica_Citta ON Anagrafica_Consulenti.Codice_Citta=Anagrafica_Citta.Codice_Citta " &
                                " WHERE ((ID_MyWellness Is Null) OR (Not ID_MyWellness Is Null AND Not Data_MyWellness Is Null)) AND Anagrafica_Consulenti.Attivo<>0 " &
                                " AND Codice_Consulente IN (SELECT DISTINCT Codice_Consulente FROM Anagrafica_Clienti WHERE Not ID_MyWellness Is Null) "
                    Else
                        ' In chain mode ID_MyWellness comes from Gestione_MyWellness for the
                        ' facility in FacilityUrl, Tipologia 1 for instructors and 2 for
                        ' consultants, while the WHERE clause still tests the staff table's own ID
                        ' column.
                        SQLQuery = "SELECT Codice_Istruttore AS Codice_Personale, " &
                                    "Cognome, Nome, Data_Nascita, Sesso, " &
                                    "Indirizzo, Anagrafica_Citta.Descrizione AS Citta, Anagrafica_Istruttori.CAP, Anagrafica_Istruttori.Provincia, Telefono, Cellulare, Email, Data_MyWellness, " &
                                    " (SELECT ID_MyWellness FROM Gestione_MyWellness INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro WHERE Tipologia=1 AND Gestione_MyWellness.Codice=Anagrafica_Istruttori.Codice_Istruttore AND FacilityURL=@FacilityUrl) AS ID_MyWellness " &
                                " FROM Anagrafica_Istruttori LEFT JOIN Anagrafica_Citta ON Anagrafica_Istruttori.Codice_Citta=Anagrafica_Citta.Codice_Citta " &
                                " WHERE ((Anagrafica_Istruttori.ID_MyWellness Is Null) OR (Not Anagrafica_Istruttori.ID_MyWellness Is Null AND Not Data_MyWellness Is Null)) AND Anagrafica_Istruttori.Attivo<>0 " &
                                " AND Codice_Istruttore IN (SELECT DISTINCT Codice_Istruttore FROM Anagrafica_Clienti WHERE Not ID_MyWellness Is Null) " &
                                " UNION SELECT Codice_Consulente AS Codice_Personale, " &
                                    "Cognome, Nome, Data_Nascita, Sesso, " &
                                    "Indirizzo, Anagrafica_Citta.Descrizione AS Citta, Anagrafica_Consulenti.CAP, Anagrafica_Consulenti.Provincia, Telefono, Cellulare, Email, Data_MyWellness, " &
                                    " (SELECT ID_MyWellness FROM Gestione_MyWellness INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro WHERE Tipologia=2 AND Gestione_MyWellness.Codice=Anagrafica_Consulenti.Codice_Consulente AND FacilityURL=@FacilityUrl) AS ID_MyWellness " &
                                " FROM Anagrafica_Consulenti LEFT JOIN Anagrafica_Citta ON Anagrafica_Consulenti.Codice_Citta=Anagrafica_Citta.Codice_Citta " &
                                " WHERE ((Anagrafica_Consulenti.ID_MyWellness Is Null) OR (Not Anagrafica_Consulenti.ID_MyWellness Is Null AND Not Data_MyWellness Is Null)) AND Anagrafica_Consulenti.Attivo<>0 " &
                                " AND Codice_Consulente IN (SELECT DISTINCT Codice_Consulente FROM Anagrafica_Clienti WHERE Not ID_MyWellness Is Null) "
                    End If
                Case 1, 2
                    If Chain = False Then
                        Select Case Strings.Left(Codice, 2)
                            Case "IS"
                                SQLQuery = "SELECT Codice_Istruttore AS Codice_Personale, " &
                                        "Cognome, Nome, Data_Nascita, Sesso, " &
                                        "Indirizzo, Anagrafica_Citta.Descrizione AS Citta, Anagrafica_Istruttori.CAP, Anagrafica_Istruttori.Provincia, Telefono, Cellulare, Email, ID_MyWellness, Data_MyWellness " &
                                    " FROM Anagrafica_Istruttori LEFT JOIN Anagrafica_Citta ON Anagrafica_Istruttori.Codice_Citta=Anagrafica_Citta.Codice_Citta " &
                                    " WHERE Codice_Istruttore=@Codice"
                            Case "CO"
                                SQLQuery = "SELECT Codice_Consulente AS Codice_Personale, " &
                                        "Cognome, Nome, Data_Nascita, Sesso, " &
                                        "Indirizzo, Anagrafica_Citta.Descrizione AS Citta, Anagrafica_Consulenti.CAP, Anagrafica_Consulenti.Provincia, Telefono, Cellulare, Email, ID_MyWellness, Data_MyWellness " &
                                    " FROM Anagrafica_Consulenti LEFT JOIN Anagrafica_Citta ON Anagrafica_Consulenti.Codice_Citta=Anagrafica_Citta.Codice_Citta " &
                                    " WHERE Codice_Consulente=@Codice"
                        End Select
                    Else
                        Select Case Strings.Left(Codice, 2)
                            Case "IS"
                                SQLQuery = "SELECT Codice_Istruttore AS Codice_Personale, " &
                                        "Cognome, Nome, Data_Nascita, Sesso, " &
                                        "Indirizzo, Anagrafica_Citta.Descrizione AS Citta, Anagrafica_Istruttori.CAP, Anagrafica_Istruttori.Provincia, Telefono, Cellulare, Email, Data_MyWellness, " &
                                        " (SELECT ID_MyWellness FROM Gestione_MyWellness INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro WHERE Tipologia=1 AND Gestione_MyWellness.Codice=Anagrafica_Istruttori.Codice_Istruttore And FacilityURL=@FacilityUrl) AS ID_MyWellness " &
                                    " FROM Anagrafica_Istruttori LEFT JOIN Anagrafica_Citta ON Anagrafica_Istruttori.Codice_Citta=Anagrafica_Citta.Codice_Citta " &
                                    " WHERE Codice_Istruttore=@Codice"
                            Case "CO"
                                SQLQuery = "SELECT Codice_Consulente AS Codice_Personale, " &
                                        "Cognome, Nome, Data_Nascita, Sesso, " &
                                        "Indirizzo, Anagrafica_Citta.Descrizione AS Citta, Anagrafica_Consulenti.CAP, Anagrafica_Consulenti.Provincia, Telefono, Cellulare, Email, Data_MyWellness, " &
                                        " (SELECT ID_MyWellness FROM Gestione_MyWellness INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro = Tabella_Centri_MyWellness.Cd_Centro WHERE Tipologia=2 AND Gestione_MyWellness.Codice=Anagrafica_Consulenti.Codice_Consulente And FacilityURL=@FacilityUrl) AS ID_MyWellness " &
                                    " FROM Anagrafica_Consulenti LEFT JOIN Anagrafica_Citta ON Anagrafica_Consulenti.Codice_Citta=Anagrafica_Citta.Codice_Citta " &
                                    " WHERE Codice_Consulente=@Codice"
                        End Select
                    End If
            End Select

            Dim Personale, Nome, Cognome, Indirizzo, Citta, CAP, Provincia, Telefono, Cellulare, email, ID_MyWellness, Data_MyWellness, roleId, staffId As String
            Dim Data_Nascita As DateTime
            Dim Sesso As String
            Dim ID_MyWellness_Staff As String
            Dim data_MyWellness_Staff As String
            Dim res As Integer
            Dim staffList As List(Of TypeStaffList)
            Dim trovato As Boolean

            ' This local BaseUrl hides the form field. It starts as the facility URL used for the
            ' staff list and the create call, and is set to one staff member's URL before each
            ' update.
            Dim BaseUrl As String
            Dim facilityStaffRole As Integer
            '0 non specificato
            '1 segretario
            '2 istruttore
            res = 0
            BaseUrl = BaseUrlCoreFacility & facilityIdNew & "/"
            ' The facility's full staff list is read once per call and searched for every row.
            staffList = serviceCaller.Staffs(BaseUrl, FacilityUrl, APIKey, token, res, ret)
            If Not Nullo_Vuoto(ret) Then
                WriteToFile(Now.ToString & " - Verifica elenco staff non riuscita." & ret & vbCrLf, LogFile)
                Return -1
            End If

            dataCommand.Connection = dbConnection
            dataCommand.CommandType = CommandType.Text
            ' dataCommand1 uses the same connection as the open reader, which
            ' MultipleActiveResultSets permits.
            dataCommand1.Connection = dbConnection
            dataCommand1.CommandType = CommandType.Text

            dataCommand.CommandText = SQLQuery
            ' Both parameters are bound for every query, even though op 0 does not use @Codice.
            dataCommand.Parameters.AddWithValue("@Codice", If(Codice, ""))
            dataCommand.Parameters.AddWithValue("@FacilityUrl", If(FacilityUrl, ""))
            dataadapter.SelectCommand = dataCommand
            dataReader = dataadapter.SelectCommand.ExecuteReader()
            If dataReader.HasRows Then
                While dataReader.Read
                    ' Each field is reset when its column is null so that no value carries over
                    ' from the previous row in op 0.
                    If Nullo_Vuoto(dataReader.Item("Codice_Personale")) = False Then Personale = dataReader.Item("Codice_Personale") Else Personale = ""
                    If Nullo_Vuoto(dataReader.Item("Nome")) = False Then Nome = dataReader.Item("Nome") Else Nome = ""
                    If Nullo_Vuoto(dataReader.Item("Cognome")) = False Then Cognome = dataReader.Item("Cognome") Else Cognome = ""
                    If Nullo_Vuoto(dataReader.Item("Data_Nascita")) = False Then Data_Nascita = dataReader.Item("Data_Nascita") Else Data_Nascita = Nothing
                    ' Sesso is a String. A database value of 1 or 2 becomes '1' or '2', matches
                    ' Case 1 or 2 through implicit conversion, and is replaced by 'M' or 'F'. A
                    ' null becomes '0' and then ''.
                    If Nullo_Vuoto(dataReader.Item("Sesso")) = False Then Sesso = dataReader.Item("Sesso") Else Sesso = 0
                    If Nullo_Vuoto(dataReader.Item("Indirizzo")) = False Then Indirizzo = dataReader.Item("Indirizzo") Else Indirizzo = ""
                    If Nullo_Vuoto(dataReader.Item("Citta")) = False Then Citta = dataReader.Item("Citta") Else Citta = ""
                    If Nullo_Vuoto(dataReader.Item("CAP")) = False Then CAP = dataReader.Item("CAP") Else CAP = ""
                    If Nullo_Vuoto(dataReader.Item("Provincia")) = False Then Provincia = dataReader.Item("Provincia") Else Provincia = ""
                    If Nullo_Vuoto(dataReader.Item("Telefono")) = False Then Telefono = dataReader.Item("Telefono") Else Telefono = ""
                    If Nullo_Vuoto(dataReader.Item("Cellulare")) = False Then Cellulare = dataReader.Item("Cellulare") Else Cellulare = ""
                    If Nullo_Vuoto(dataReader.Item("EMail")) = False Then email = dataReader.Item("EMail") Else email = ""
                    If Nullo_Vuoto(dataReader.Item("ID_MyWellness")) = False Then ID_MyWellness_Staff = dataReader.Item("ID_MyWellness") Else ID_MyWellness_Staff = ""
                    If Nullo_Vuoto(dataReader.Item("Data_MyWellness")) = False Then data_MyWellness_Staff = dataReader.Item("Data_MyWellness") Else data_MyWellness_Staff = ""
                    Select Case Sesso
                        Case 1
                            Sesso = "M"
                        Case 2
                            Sesso = "F"
                        Case Else
                            Sesso = ""
                    End Select

                    ' IS gets facilityStaffRole 2 and CO gets 0 when a staff member is created.
                    ' The roleIdStaff values here must equal roleIdIstruttore and roleIdConsulente in
                    ' Gestione_Clienti, or client assignments will not match staff roles.
                    Select Case Strings.Left(Personale, 2)
                        Case "IS"
                            facilityStaffRole = 2 'istruttore
                            roleIdStaff = "a4e71fa1-dbd3-415e-a95d-368b52750f49"
                            NomeTabella = "Anagrafica_Istruttori"
                            IDTabella = "Codice_Istruttore"
                            TipoIdMyWellness = 1
                        Case "CO"
                            facilityStaffRole = 0 'segreteria
                            roleIdStaff = "af2cbea8-388e-4eac-a12a-1ae6fd43f8c0"
                            NomeTabella = "Anagrafica_Consulenti"
                            IDTabella = "Codice_Consulente"
                            TipoIdMyWellness = 2
                    End Select

                    trovato = False
                    ' Matching and creation need surname, name, birth date, gender and email. A
                    ' row missing any of them is logged and skipped, and for op 1 the result is
                    ' also set to -1.
                    If Nullo_Vuoto(Cognome) = False And Nullo_Vuoto(Nome) = False And Nullo_Vuoto(Data_Nascita) = False And Sesso <> "" And Nullo_Vuoto(email) = False Then
                        Dim i As Integer
                        For i = 0 To staffList.Count - 1
                            Dim staffMemeber As TypeStaffList = staffList.Item(i)
                            ' Without a stored ID, and always in chain mode, a match needs the
                            ' same role, first name, last name, birth date as yyyy-MM-dd, gender
                            ' and email; any difference, such as another email, means no match and
                            ' a new staff member is created. With a stored ID outside chain mode,
                            ' only the staffId is compared.
                            If Nullo_Vuoto(ID_MyWellness_Staff) Or Chain Then
                                If roleIdStaff = staffMemeber.roleId And Nome = staffMemeber.firstName And Cognome = staffMemeber.lastName And Format(dataReader.Item("Data_Nascita"), "yyyy-MM-dd") = staffMemeber.dateOfBirth And Sesso = staffMemeber.Gender And email = staffMemeber.email Then
                                    staffId = staffMemeber.staffId
                                    trovato = True
                                    Exit For
                                End If
                            Else
                                If staffMemeber.staffId.ToString = ID_MyWellness_Staff Then
                                    staffId = staffMemeber.staffId
                                    trovato = True
                                    Exit For
                                End If
                            End If
                            staffMemeber = Nothing
                        Next

                        ' A match found by personal data is updated, its ID stored and its change date
                        ' cleared.
                        ' With no match, the person is created, updated with the address fields,
                        ' and the new ID is stored in the staff table. In chain mode the ID is
                        ' also stored per facility in Gestione_MyWellness.
                        If Nullo_Vuoto(ID_MyWellness_Staff) Or Chain Then
                            If trovato = True Then
                                BaseUrl = BaseUrlCoreStaff & staffId
                                serviceCaller.UpdateStaffMember(BaseUrl, FacilityUrl, APIKey, token, Nome, Cognome, Data_Nascita, Sesso, Indirizzo, Citta, CAP, Provincia, Telefono, Cellulare, email, ret)
                                If Not Nullo_Vuoto(ret) Then
                                    WriteToFile(Now.ToString & " - Modifica staff " & Personale & " " & Cognome & " " & Nome & " non riuscita. - " & ret & vbCrLf, LogFile)
                                    Gestione_Staff = -1
                                Else
                                    ' Stores the matched ID and clears the change date. The table
                                    ' and key column come from the prefix: for example, 'CO'
                                    ' updates Anagrafica_Consulenti by Codice_Consulente.
                                    SQLQuery = "UPDATE " & NomeTabella &
                                              " SET ID_MyWellness=@staffId, Data_MyWellness=Null " &
                                              " WHERE " & IDTabella & "=@Personale"
                                    dataCommand1.CommandText = SQLQuery
                                    dataCommand1.Parameters.Clear()
                                    dataCommand1.Parameters.AddWithValue("@staffId", If(staffId, ""))
                                    dataCommand1.Parameters.AddWithValue("@Personale", If(Personale, ""))
                                    righe = dataCommand1.ExecuteNonQuery
                                    WriteToFile(Now.ToString & " - Aggiornamento id staff e dati anagrafici" & Personale & " " & Cognome & " " & Nome & vbCrLf, LogFile)
                                End If
                            Else
                                ' The create call sends identity fields, email and the numeric
                                ' role. Address and phone numbers follow in the update just after
                                ' it.
                                staffId = serviceCaller.CreateStaffMember(BaseUrl, FacilityUrl, APIKey, token, Nome, Cognome, Data_Nascita, Sesso, email, facilityStaffRole, ret)
                                If Not Nullo_Vuoto(ret) Then
                                    WriteToFile(Now.ToString & " - Creazione staff " & Personale & " " & Cognome & " " & Nome & " non riuscita. - " & ret & vbCrLf, LogFile)
                                    Gestione_Staff = -1
                                Else
                                    BaseUrl = BaseUrlCoreStaff & staffId
                                    serviceCaller.UpdateStaffMember(BaseUrl, FacilityUrl, APIKey, token, Nome, Cognome, Data_Nascita, Sesso, Indirizzo, Citta, CAP, Provincia, Telefono, Cellulare, email, ret)
                                    ' If this follow-up update fails, the new staff ID is not
                                    ' stored locally and the result is left unchanged.
                                    If Not Nullo_Vuoto(ret) Then
                                        WriteToFile(Now.ToString & " - Modifica staff " & Personale & " " & Cognome & " " & Nome & " non riuscita. - " & ret & vbCrLf, LogFile)
                                    Else
                                        SQLQuery = "UPDATE " & NomeTabella &
                                                   " SET ID_MyWellness=@staffId, Data_MyWellness=Null " &
                                                   " WHERE " & IDTabella & "=@Personale"
                                        dataCommand1.CommandText = SQLQuery
                                        dataCommand1.Parameters.Clear()
                                        dataCommand1.Parameters.AddWithValue("@staffId", If(staffId, ""))
                                        dataCommand1.Parameters.AddWithValue("@Personale", If(Personale, ""))
                                        ' This UPDATE does not use @FacilityUrl, but the parameter
                                        ' stays on the command for the chain statements that
                                        ' follow, which do not clear parameters.
                                        dataCommand1.Parameters.AddWithValue("@FacilityUrl", If(FacilityUrl, ""))
                                        righe = dataCommand1.ExecuteNonQuery
                                        If Chain Then
                                            ' Replaces this facility's mapping for the person: the
                                            ' existing row for the same center, Tipologia and code
                                            ' is deleted, then one row for each center with this
                                            ' FacilityURL is inserted with the new staff ID.
                                            ' Gestione_Clienti reads these rows in chain mode. On
                                            ' the path where a match is found, only the staff
                                            ' table is updated.
                                            SQLQuery = "DELETE Gestione_MyWellness " &
                                                      " FROM Gestione_MyWellness INNER JOIN Tabella_Centri_MyWellness ON Gestione_MyWellness.Cd_Centro=Tabella_Centri_MyWellness.Cd_Centro " &
                                                      " WHERE Tabella_Centri_MyWellness.FacilityURL=@FacilityUrl AND Gestione_MyWellness.Tipologia=" & TipoIdMyWellness & " AND Gestione_MyWellness.Codice=@Personale"
                                            dataCommand1.CommandText = SQLQuery
                                            righe = dataCommand1.ExecuteNonQuery
                                            SQLQuery = "INSERT INTO Gestione_MyWellness (Cd_Centro, Tipologia, Codice, ID_MyWellness) " &
                                                        " SELECT DISTINCT Cd_Centro, '" & TipoIdMyWellness & "', @Personale, @staffId " &
                                                        " FROM Tabella_Centri_MyWellness " &
                                                        " WHERE FacilityURL=@FacilityUrl"
                                            dataCommand1.CommandText = SQLQuery
                                            righe = dataCommand1.ExecuteNonQuery
                                        End If

                                        WriteToFile(Now.ToString & " - Creazione staff " & Personale & " " & Cognome & " " & Nome & vbCrLf, LogFile)
                                    End If
                                End If
                            End If
                        Else
                            ' With a stored ID outside chain mode, the person is updated only
                            ' while Data_MyWellness is set, and that date is cleared on success.
                            If Nullo_Vuoto(data_MyWellness_Staff) = False Then
                                BaseUrl = BaseUrlCoreStaff & staffId
                                serviceCaller.UpdateStaffMember(BaseUrl, FacilityUrl, APIKey, token, Nome, Cognome, Data_Nascita, Sesso, Indirizzo, Citta, CAP, Provincia, Telefono, Cellulare, email, ret)
                                If Not Nullo_Vuoto(ret) Then
                                    WriteToFile(Now.ToString & " - Modifica staff " & Personale & " " & Cognome & " " & Nome & " non riuscita. - " & ret & vbCrLf, LogFile)
                                    Gestione_Staff = -1
                                Else
                                    SQLQuery = "UPDATE " & NomeTabella &
                                               " SET Data_MyWellness=Null " &
                                               " WHERE " & IDTabella & "=@Personale"
                                    dataCommand1.CommandText = SQLQuery
                                    dataCommand1.Parameters.Clear()
                                    dataCommand1.Parameters.AddWithValue("@Personale", If(Personale, ""))
                                    righe = dataCommand1.ExecuteNonQuery

                                    WriteToFile(Now.ToString & " - Modifica staff " & Personale & " " & Cognome & " " & Nome & vbCrLf, LogFile)
                                End If
                            End If
                        End If
                    Else
                        If Nullo_Vuoto(ID_MyWellness_Staff) Then
                            WriteToFile(Now.ToString & " - Creazione staff " & Personale & " " & Cognome & " " & Nome & " non riuscita. Dati anagrafici obbligatori mancanti." & vbCrLf, LogFile)
                        Else
                            WriteToFile(Now.ToString & " - Modifica staff " & Personale & " " & Cognome & " " & Nome & " non riuscita. Dati anagrafici obbligatori mancanti." & vbCrLf, LogFile)
                        End If
                        ' Ops 0 and 2 log the missing data but keep their result unchanged.
                        If op = 1 Then Gestione_Staff = -1
                    End If
                End While

            End If
            dataReader.Close() : dataReader = Nothing
        Catch ex As Exception
            ' Any exception, including a failing query, is logged and gives -1.
            WriteToFile(Now.ToString & " - Funzione Gestione_Staff - Errore: " & ex.Message & vbCrLf, LogFile)
            Return -1
        End Try
    End Function
End Class
