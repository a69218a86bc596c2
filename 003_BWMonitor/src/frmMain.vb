' Shows, on a maximised board, how many places are left in each zone whose maximum presence is
' above zero, and can send push notifications on a timer. At load it reads the SQL Server name and
' database from a UDL file beside the executable, creating one and opening it for editing if it is
' absent. It then opens the shared connection and reads four app settings that switch the board
' and the notifications on and set their periods in seconds. The board routine pages through the
' zones three at a time, using two commands on that one connection, and runs again on each Timer1
' tick. Timer2 drives the notifications, and every close is confirmed by the user.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Configuration
Imports System.ComponentModel

Public Class frmMain

    ''' <summary>
    ''' Given every control of the form at load and called again on each resize, so the labels
    ''' follow the window size.
    ''' </summary>
    Private rs As New Resizer
    ''' <summary>
    ''' Folder where the UDL file is looked for and created.
    ''' </summary>
    Private FolderApp As String = My.Application.Info.DirectoryPath.ToString
    Private TitleApp As String = My.Application.Info.Title.ToString

    ''' <summary>
    ''' The adapters only carry the SelectCommand; each query is read through a data reader, never
    ''' through Fill.
    ''' </summary>
    Dim sqlDataAdapter As New System.Data.SqlClient.SqlDataAdapter
    Dim sqlDataAdapter1 As New System.Data.SqlClient.SqlDataAdapter
    Dim reader As SqlDataReader = Nothing
    Dim reader1 As SqlDataReader = Nothing
    ''' <summary>
    ''' Two commands on the same connection: cmd keeps the zone reader open while cmd1 runs the
    ''' count for each zone inside that loop.
    ''' </summary>
    Dim cmd As SqlCommand = New SqlCommand
    Dim cmd1 As SqlCommand = New SqlCommand

    Dim FormCanClose As Boolean = True

    'Evento di caricamento dell'applicazione
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim mystr As String = Nothing
        Dim myarr() As String = Nothing
        Dim i As Integer = 0


        Dim leggiIni As Boolean = True

        Try
            Me.Text = TitleApp
            rs.FindAllControls(Me)

            'Carica la stringa di connessione al DB
            If Not My.Computer.FileSystem.FileExists(AddBackslash(FolderApp) & "BWMonitor.udl") Then
                ' The stub holds just the OLE DB header and the provider, and is written as
                ' Unicode as UDL files are; opening it with the shell lets the user fill in server
                ' and database before the code reads it back.
                My.Computer.FileSystem.WriteAllText(AddBackslash(FolderApp) & "BWMonitor.udl", "[oledb]" & vbCrLf & _
                                   "; Everything after this line is an OLE DB initstring" & vbCrLf & _
                                   "Provider=SQLOLEDB.1;", False, System.Text.Encoding.Unicode)
                Process.Start(AddBackslash(FolderApp) & "BWMonitor.udl").WaitForExit()

            End If

            'lettura stringa di connessione
            mystr = My.Computer.FileSystem.ReadAllText(AddBackslash(FolderApp) & "BWMonitor.udl")
            ' Only the line naming the SQLOLEDB provider is used; the header and comment lines are
            ' skipped by the search below.
            myarr = Split(mystr, vbCrLf) ' each row in an item of the array
            'finito ora stringa è in carattere


            'generye connessione ADO.NET
            mystr = Nothing
            For i = 0 To UBound(myarr)
                If InStr(myarr(i), "Provider=SQLOLEDB.1", vbTextCompare) > 0 Then
                    mystr = myarr(i)
                    Exit For
                End If
            Next
            ' Reaching here means the UDL has no line with the provider text, compared without
            ' regard to case, so no server or database can be taken from it.
            If mystr = Nothing Then Throw New ArgumentException("Impossibile stabilire una connessione all'archivio dati di Aldelix, verificare la correttezza del file UDL creato." & vbCrLf & "L'applicazione verrà chiusa.")

            builder.DataSource = GetServerFromUDLConnectionString(mystr)
            ' Integrated security is always used, whatever credentials the UDL holds; only server
            ' and catalog are carried over.
            builder.IntegratedSecurity = True
            builder.InitialCatalog = GetDBFromUDLConnectionString(mystr)
            ' Needed because Presenze_Contemporanee_Roll runs cmd1 while the reader of cmd is
            ' still open on this same connection.
            builder.MultipleActiveResultSets = True


            dbConnection.ConnectionString = builder.ConnectionString
            dbConnection.Open()


            cmd.Connection = dbConnection
            cmd.CommandType = CommandType.Text

            cmd1.Connection = dbConnection
            cmd1.CommandType = CommandType.Text

            ' Lets the form see Escape in frmMain_KeyDown even when a child control has the focus.
            Me.KeyPreview = True


            Dim MyAppConfig As AppSettingsReader = New AppSettingsReader()

            Dim UsaMonitor As String = MyAppConfig.GetValue("UsaMonitor", GetType(System.String))
            Dim UsaNotifiche As String = MyAppConfig.GetValue("UsaNotifiche", GetType(System.String))
            Dim TimerMonitor As String = MyAppConfig.GetValue("TimerMonitor", GetType(System.String))
            Dim TimerNotifiche As String = MyAppConfig.GetValue("TimerNotifiche", GetType(System.String))

            ' Out of the taskbar, the window is closed through lblExit, Escape or
            ' ToolStripChiudiApp, each going through the confirmation in frmMain_Closing.
            Me.ShowInTaskbar = False


            If UsaMonitor <> "0" Then
                Me.WindowState = FormWindowState.Maximized
                Me.Timer1.Enabled = True
                ' The settings are in seconds: a TimerMonitor of "30" gives 30000 ms between
                ' rounds of the board.
                Me.Timer1.Interval = CInt(TimerMonitor) * 1000
                Me.Timer1.Start()

                ' One round runs at once, without waiting for the first tick.
                Presenze_Contemporanee_Roll()

            Else
                Me.WindowState = FormWindowState.Minimized
                Me.Timer1.Enabled = False

            End If

            If UsaNotifiche <> "0" Then

                Me.Timer2.Enabled = True
                Me.Timer2.Interval = CInt(TimerNotifiche) * 1000
                Me.Timer2.Start()
            Else
                ' With both features off there is nothing to do, so the form is closed.
                If UsaMonitor = "0" Then
                    Me.Close()
                Else
                    Me.Timer2.Enabled = False
                End If

            End If

        Catch ex As Exception
            ' Any failure above, including an unreadable UDL or a missing setting, ends up here.
            GenerateErrorLog(ex, True, leggiIni)
        End Try

    End Sub

    'Evento da eseguire al ridimensionamento del form
    Private Sub frmMain_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        rs.ResizeAllControls(Me)

    End Sub


    ''' <summary>
    ''' Returns the text after "Initial Catalog=" in the first ";"-separated segment that contains
    ''' it, or Nothing if no segment does; "Provider=SQLOLEDB.1;Initial Catalog=DB1;Data
    ''' Source=SRV1" gives "DB1".
    ''' </summary>
    Private Function GetDBFromUDLConnectionString(pConnString As String) As String
        GetDBFromUDLConnectionString = Nothing

        Dim i As Integer = 0
        Dim myarr() As String = Split(pConnString, ";")

        Dim myStr As String = Nothing
        For i = 0 To UBound(myarr)
            If InStr(myarr(i), "Initial Catalog=", vbTextCompare) > 0 Then
                myStr = Replace(myarr(i), "Initial Catalog=", Nothing)
                Exit For
            End If
        Next
        GetDBFromUDLConnectionString = myStr
    End Function

    ''' <summary>
    ''' Same search as GetDBFromUDLConnectionString for "Data Source="; the example string there
    ''' gives "SRV1".
    ''' </summary>
    Private Function GetServerFromUDLConnectionString(pConnString As String) As String
        GetServerFromUDLConnectionString = Nothing

        Dim i As Integer = 0
        Dim myarr() As String = Split(pConnString, ";")

        Dim myStr As String = Nothing
        For i = 0 To UBound(myarr)
            If InStr(myarr(i), "Data Source=", vbTextCompare) > 0 Then
                myStr = Replace(myarr(i), "Data Source=", Nothing)
                Exit For
            End If
        Next
        GetServerFromUDLConnectionString = myStr
    End Function

    ''' <summary>
    ''' Shows the zones page by page: each pass reads at most three zones with an ID above the last
    ''' one shown, fills the three label slots, waits four seconds, and the loop ends on the first
    ''' pass that finds no zone.
    ''' </summary>
    Private Sub Presenze_Contemporanee_Roll()

        Dim strSql As String = Nothing

        Dim finito As Boolean = False

        Dim lastZona As Integer = 0

        Dim pos As Integer = 0

        Dim i As Integer = 0

        Dim Descrizi_Zona As String = Nothing
        Dim Maxpresente As Integer = 0

        Try


            ' Zones 2, 5, 7 and 9 give pages 2-5-7, then 9, then an empty pass that sets finito
            ' and ends the round.
            Do Until finito = True

                strSql = "SELECT DISTINCT TOP 3 Tabella_Zone_Terminali.ID_Zona, Tabella_Zone_Terminali.Descrizi_Zona, Tabella_Zone_Terminali.MaxPresenze " & _
                                " FROM Tabella_Zone_Terminali INNER JOIN Gestione_Zone_Terminali ON Tabella_Zone_Terminali.ID_Zona=Gestione_Zone_Terminali.ID_Zona " & _
                                " WHERE (Tabella_Zone_Terminali.MaxPresenze>0) "

                ' lastZona is 0 only on the first pass, when no lower bound is wanted; after that
                ' it is the highest ID already shown.
                If lastZona > 0 Then strSql = strSql & " AND Tabella_Zone_Terminali.ID_Zona>" & lastZona

                strSql = strSql & " ORDER BY Tabella_Zone_Terminali.ID_Zona"

                cmd.CommandText = strSql
                sqlDataAdapter.SelectCommand = cmd
                reader = sqlDataAdapter.SelectCommand.ExecuteReader

                If reader.HasRows Then
                    ' Slots are reset only when a new page exists, so the last page stays on
                    ' screen after the round ends; slots a short page does not use stay visible
                    ' but blank and grey.
                    pos = 1
                    'resetta tutto
                    For i = 1 To 3
                        ' Labels are found by name among the form's direct controls, so the names
                        ' lblCd_Zona1 to 3, lblDesZona1 to 3, lblDispZona1 to 3 and lblImg1 to 3
                        ' must exist on the form itself.
                        Me.Controls("lblCd_Zona" & i).Text = Nothing
                        Me.Controls("lblDesZona" & i).Text = Nothing
                        Me.Controls("lblDispZona" & i).Text = Nothing
                        Me.Controls("lblImg" & i).BackColor = Color.FromArgb(64, 64, 64)
                    Next

                    finito = False
                Else
                    finito = True
                End If

                If finito = False Then
                    'prende le 3 zone contigue
                    Do While reader.Read()

                        ' Set for each row, so after the page it holds the highest ID read and
                        ' becomes the bound for the next query.
                        lastZona = CInt(reader.Item("ID_Zona"))
                        Descrizi_Zona = CStr(reader.Item("Descrizi_Zona"))
                        Maxpresente = CInt(reader.Item("MaxPresenze"))

                        ' Counts today's entries with no matching exit, made at the entry
                        ' terminals linked, through their exit terminals, to the terminals of this
                        ' zone: people still inside the zone.
                        strSql = "SELECT Count(Gestione_Entrate.ID_Entrata) AS TotPresenze " & _
                                " FROM Gestione_Entrate LEFT JOIN Gestione_Uscite ON Gestione_Entrate.ID_Entrata=Gestione_Uscite.ID_Entrata " & _
                                " WHERE Gestione_Entrate.Data_Entrata=" & Data_SqlQ(Today) & _
                                " AND Gestione_Uscite.ID_Entrata Is Null " & _
                                " AND Gestione_Entrate.IndTerminale In " & _
                                " (SELECT Dettaglio_Terminali.Indirizzo " & _
                                " FROM Gestione_Zone_Terminali INNER JOIN Dettaglio_Terminali_Uscita ON Gestione_Zone_Terminali.ID_Terminale=Dettaglio_Terminali_Uscita.ID_Terminale " & _
                                " INNER JOIN Dettaglio_terminali ON Dettaglio_Terminali_Uscita.ID_Terminale_Entrata=Dettaglio_Terminali.ID " & _
                                " WHERE Gestione_Zone_Terminali.ID_Zona=" & lastZona & ")"

                        cmd1.CommandText = strSql
                        sqlDataAdapter1.SelectCommand = cmd1
                        reader1 = sqlDataAdapter1.SelectCommand.ExecuteReader

                        If reader1.HasRows Then
                            Do While reader1.Read()
                                Me.Controls("lblDesZona" & pos).Visible = True
                                Me.Controls("lblDispZona" & pos).Visible = True
                                Me.Controls("lblImg" & pos).Visible = True


                                Me.Controls("lblCd_Zona" & pos).Text = lastZona
                                Me.Controls("lblDesZona" & pos).Text = Descrizi_Zona
                                ' With MaxPresenze 50, a count of 47 shows 3 in green; a count of
                                ' 50 or 52 shows 0 in red.
                                If Maxpresente - reader1.Item("TotPresenze") > 0 Then
                                    Me.Controls("lblDispZona" & pos).Text = Maxpresente - reader1.Item("TotPresenze")
                                    Me.Controls("lblImg" & pos).BackColor = Color.Green
                                Else
                                    Me.Controls("lblDispZona" & pos).Text = 0
                                    Me.Controls("lblImg" & pos).BackColor = Color.Red
                                End If

                            Loop

                        End If

                        If Not reader1.IsClosed Then
                            ' Closing reader1 frees cmd1 for the next zone's count, which reuses
                            ' it.
                            reader1.Close()
                        End If
                        ' One slot per zone; TOP 3 keeps pos within 1 to 3.
                        pos = pos + 1

                    Loop

                End If

                If Not reader.IsClosed Then
                    reader.Close()
                End If

                ' DoEvents lets the labels repaint before the thread sleeps. A close confirmed in it
                ' ends the form there, and DoEvents takes the quit meant for the message loop, so the
                ' application is ended here.
                Application.DoEvents()
                If Me.IsDisposed Then End
                ' The thread sleeps on the UI thread, so clicks and keys are handled only at the
                ' DoEvents between pages.
                System.Threading.Thread.Sleep(4000)
            Loop


        Catch ex As Exception
            ' A database error ends the round with a message box.
            MsgBox(ex.Message.ToString, MsgBoxStyle.Critical, TitleApp)

        Finally
            ' Readers left open by an exception are closed here so the next round can run its
            ' commands again.
            If reader IsNot Nothing AndAlso Not reader.IsClosed Then
                reader.Close()
            End If

            If reader1 IsNot Nothing AndAlso Not reader1.IsClosed Then
                reader1.Close()
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Starts a new round on every tick.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As System.EventArgs) Handles Timer1.Tick
        Try
            Presenze_Contemporanee_Roll()
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        End Try

    End Sub

    Private Sub frmMain_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub lblExit_Click(sender As Object, e As System.EventArgs) Handles lblExit.Click
        Me.Close()
    End Sub

    Private Sub Timer2_Tick(sender As Object, e As System.EventArgs) Handles Timer2.Tick
        Try
            ' The "1=1" condition puts no restriction on the row that both values are read from.
            IP_Push = DLookUp("IP_Push", "Impostazioni_Funzionamento", "1=1")
            Centro_Push = DLookUp("Centro_Push", "Impostazioni_Funzionamento", "1=1")

            If IsNothing(IP_Push) Then Throw New ArgumentException("Inserire i dati per l'invio delle notifiche push nelle impostazioni di comunicazione.")
            If IsNothing(Centro_Push) Then Throw New ArgumentException("Inserire i dati per l'invio delle notifiche push nelle impostazioni di comunicazione.")

            ' A failure here, like missing push settings, is only logged; Timer2 keeps running, so
            ' the next tick tries again.
            If InviaPush() = False Then Throw New ArgumentException("Si sono verificati errori per uno o più clienti.")

        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
        End Try

    End Sub

    Private Sub ToolStripChiudiApp_Click(sender As Object, e As System.EventArgs) Handles ToolStripChiudiApp.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Double-clicking switches between a borderless maximised board and a fixed-border window at
    ''' the top-left corner.
    ''' </summary>
    Private Sub PictureBox1_DoubleClick(sender As Object, e As System.EventArgs) Handles PictureBox1.DoubleClick
        If Me.WindowState = FormWindowState.Maximized Then
            Me.WindowState = FormWindowState.Normal
            ' Mono writes the window manager's state again with the border, as it reads it then: the border waits
            ' for the window manager to restore the window, which would otherwise stay maximised.
            Do While Me.WindowState = FormWindowState.Maximized : Application.DoEvents() : Loop
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
            ' The window comes back at its designed size and place, not at the full-screen size.
            Me.ClientSize = New Size(1031, 619)
            Me.Location = New Point(0, 0)
        Else
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
            ' Mono keeps the fixed border's size as the window's maximum: a new maximum lifts it.
            Me.MaximumSize = Size.Empty
            ' Caps the maximised window to the primary screen's working area.
            Me.MaximumSize = Screen.PrimaryScreen.WorkingArea.Size
            Me.WindowState = FormWindowState.Maximized
        End If


    End Sub

    Private Sub frmMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Answering No cancels every kind of close, including the ones started by code in
        ' frmMain_Load.
        If MsgBox("Uscire dall'applicazione?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, TitleApp) = MsgBoxResult.No Then
            e.Cancel = True
        End If

    End Sub

End Class
