' 003_BWMonitor run as a user runs it: installed with its UDL and App.config set for the case, against
' the SQL Server stand-in and the push stand-in, on the X display of xvfb-run. The jwm window manager
' gives the windows the maximise, frame and tray a desktop gives; message boxes are answered by clicking.
Imports System.Diagnostics
Imports System.Drawing
Imports System.Text.RegularExpressions

Public Class BWMonitorTests
    Implements IDisposable

    Private Const Schema As String = "003_BWMonitor/sql/schema.sql"
    ' Designer bounds of the shown controls on the 1031 x 619 form (lblDesZona1-3, Label4,
    ' lblDispZona1-3, lblImg1-3, PictureBox1, lblExit).
    Private Shared ReadOnly Designed As Rectangle() = {
        New Rectangle(22, 164, 679, 90), New Rectangle(22, 271, 679, 90), New Rectangle(22, 379, 679, 90),
        New Rectangle(12, 35, 992, 95), New Rectangle(724, 164, 129, 90), New Rectangle(724, 271, 129, 90),
        New Rectangle(724, 379, 129, 90), New Rectangle(875, 164, 129, 90), New Rectangle(875, 271, 129, 90),
        New Rectangle(875, 379, 129, 90), New Rectangle(22, 544, 132, 63), New Rectangle(941, 547, 69, 60)}
    Private Const Msg15 As String = "Gentile utente, " & vbCrLf & "ti ricordiamo che tra 15 min. scadrà il tuo turno di allenamento " & vbCrLf &
        "e dovrai uscire dal club. Ti invitiamo ad organizzarti per tempo." & vbCrLf & "Grazie."
    Private Const Msg5 As String = "Gentile utente, " & vbCrLf & "ti ricordiamo ché tra 5 min. scadrà il tuo turno di allenamento " & vbCrLf &
        "e dovrai uscire dal club. Ti invitiamo ad organizzarti per tempo." & vbCrLf & "Grazie."

    Private ReadOnly screen As New XScreen()
    Private ReadOnly started As New List(Of Process)
    Private folder As String

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In started
            If Not p.HasExited Then p.Kill()
        Next
        ' A killed jwm holds the display until the X server drops it: a window mapped meanwhile would wait for it for ever,
        ' and the next jwm, given its client slot, would show its tray under the old id.
        WaitUntil(Function() Not screen.WindowManagerRuns(), 10, "the window manager stays")
    End Sub

    ''' <summary>Installs the program with its UDL (as the program writes it) and its four settings, and starts it.</summary>
    Private Function Start(db As String, usaMonitor As String, usaNotifiche As String, timerMonitor As String, timerNotifiche As String,
                           Optional initString As String = Nothing) As Process
        Dim exe = Install("003_BWMonitor/src", "BWMonitor.exe")
        folder = Path.GetDirectoryName(exe)
        If initString Is Nothing Then initString = "Provider=SQLOLEDB.1;Integrated Security=SSPI;Persist Security Info=False;Initial Catalog=" & db & ";Data Source=" & SqlServer()
        File.WriteAllText(Path.Combine(folder, "BWMonitor.udl"), "[oledb]" & vbCrLf & "; Everything after this line is an OLE DB initstring" & vbCrLf & initString & vbCrLf, System.Text.Encoding.Unicode)
        Dim config = Path.Combine(folder, "BWMonitor.exe.config")
        Dim text = File.ReadAllText(config)
        Dim keys = {"UsaMonitor", "UsaNotifiche", "TimerMonitor", "TimerNotifiche"}
        Dim values = {usaMonitor, usaNotifiche, timerMonitor, timerNotifiche}
        For i = 0 To 3
            text = Regex.Replace(text, "key=""" & keys(i) & """ value=""[^""]*""", "key=""" & keys(i) & """ value=""" & values(i) & """")
        Next
        File.WriteAllText(config, text)
        Return Track(StartExe(exe, ""))
    End Function

    Private Function Track(p As Process) As Process
        started.Add(p)
        Return p
    End Function

    Private Function Log() As String
        Dim f = Path.Combine(folder, "BWMonitor.log")
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    Private Shared Sub WaitUntil(condition As Func(Of Boolean), seconds As Integer, what As String)
        Dim until = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > until Then Throw New TimeoutException(what)
            Threading.Thread.Sleep(200)
        Loop
    End Sub

    ''' <summary>Starts jwm with its default tray and waits for it to show.</summary>
    Private Sub StartWindowManager()
        Dim before = screen.TopLevels().Select(Function(w) w.Id).ToList()
        Dim psi As New ProcessStartInfo("jwm") With {.UseShellExecute = False, .RedirectStandardError = True}
        psi.EnvironmentVariables("HOME") = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "suite-jwm")).FullName
        Dim wm = Track(Process.Start(psi))
        wm.BeginErrorReadLine()
        WaitUntil(Function() screen.TopLevels().Exists(Function(w) Not before.Contains(w.Id)), 10, "jwm shows no tray")
    End Sub

    Private Shared Sub Insert(db As String, table As String, columns As String, ParamArray rows As Object()())
        Dim marks = String.Join(", ", columns.Split(","c).Select(Function(c, i) "@p" & i))
        For Each r In rows
            Sql(db, "INSERT INTO " & table & " (" & columns & ") VALUES (" & marks & ")", r)
        Next
    End Sub

    ''' <summary>The board's X window (named by its caption) in the top-level that shows it.</summary>
    Private Shared Function Board(top As XWin) As XWin
        Return top.All().Find(Function(w) w.Name = "BWMonitor")
    End Function

    ''' <summary>A point of the board at designer coordinates, scaled to the board's size.</summary>
    Private Shared Function At(board As XWin, x As Integer, y As Integer) As Point
        Return New Point(board.Bounds.X + board.Bounds.Width * x \ 1031, board.Bounds.Y + board.Bounds.Height * y \ 619)
    End Function

    ''' <summary>What keeps the board from filling the screen's width, covered by its client window with each control at its designer
    ''' bounds scaled to that (±3 px); loosely, at any width, or scaled to the board (Mono may leave the client window when framed).</summary>
    Private Function Misplaced(board As XWin, Optional loosely As Boolean = False) As String
        If board Is Nothing OrElse board.Children.Count <> 1 Then Return "no board"
        Dim client = board.Children(0)
        Dim wrong = Function(c As Rectangle) Designed.Select(Function(d) New Rectangle(c.X + d.X * c.Width \ 1031, c.Y + d.Y * c.Height \ 619, d.Width * c.Width \ 1031, d.Height * c.Height \ 619)).Where(
            Function(r) Not client.Children.Exists(Function(w) {w.Bounds.X - r.X, w.Bounds.Y - r.Y, w.Bounds.Width - r.Width, w.Bounds.Height - r.Height}.All(Function(v) Math.Abs(v) <= 3))).Select(Function(r) r.ToString()).ToList()
        Dim list = If(loosely AndAlso wrong(board.Bounds).Count = 0, New List(Of String), wrong(client.Bounds))
        If Not client.Bounds.Contains(board.Bounds) Then list.Insert(0, "client " & client.Bounds.ToString())
        If Not loosely AndAlso board.Bounds.Width <> screen.ScreenWidth Then list.Insert(0, "window " & board.Bounds.ToString())
        Return String.Join(" ", list)
    End Function

    ''' <summary>Waits, as a user does before acting, for the board to fill the screen's width with its controls laid out.</summary>
    Private Function FullScreen() As XWin
        Dim top As XWin = Nothing
        WaitUntil(Function()
                      top = screen.WaitFor("POSTI DISPONIBILI", 60)
                      Return Misplaced(Board(top)) = ""
                  End Function, 20, "the board does not fill the screen")
        Return top
    End Function

    ''' <summary>The rows shown, top to bottom: zone name, free places and the colour of the tile after them.</summary>
    Private Function Rows(top As XWin) As String
        Dim named = top.Named()
        Dim list As New List(Of String)
        For Each free In named.Where(Function(w) IsNumeric(w.Name)).OrderBy(Function(w) w.Bounds.Y)
            Dim zone = named.Find(Function(w) Math.Abs(w.Bounds.Y - free.Bounds.Y) < 3 AndAlso w.Bounds.Right <= free.Bounds.X)
            ' the tile's centre lies 215 designer pixels right of the free-places label, which is 129 wide
            Dim c = screen.Pixel(free.Bounds.X + free.Bounds.Width * 215 \ 129, free.Bounds.Y + free.Bounds.Height \ 2)
            Dim colour = If(c.ToArgb() = Color.Green.ToArgb(), "green", If(c.ToArgb() = Color.Red.ToArgb(), "red", c.Name))
            list.Add(zone.Name & " " & free.Name & " " & colour)
        Next
        Return String.Join(", ", list)
    End Function

    <Fact>
    Public Sub BoardRollsFourZonesOnTwoPages()
        Dim db = NewDatabase(Schema)
        Insert(db, "Tabella_Zone_Terminali", "ID_Zona, Descrizi_Zona, MaxPresenze",
               {2, "Sala Pesi", 10}, {4, "Sauna", 0}, {5, "Cardio", 3}, {7, "Piscina", 5}, {9, "Spinning", 2})
        ' zone z leaves by exit terminal 10+n, paired with entry terminal n at address 100+n
        Dim zones = {2, 5, 7, 9, 4}
        For n = 1 To 5
            Insert(db, "Gestione_Zone_Terminali", "ID_Zona, ID_Terminale", {zones(n - 1), 10 + n})
            Insert(db, "Dettaglio_Terminali_Uscita", "ID_Terminale, ID_Terminale_Entrata", {10 + n, n})
            Insert(db, "Dettaglio_Terminali", "ID, Indirizzo", {n, 100 + n})
        Next
        ' Sala Pesi has a second exit terminal, and shows once
        Insert(db, "Gestione_Zone_Terminali", "ID_Zona, ID_Terminale", {2, 16})
        ' Sala Pesi: 3 in, one more gone out, one in since yesterday; Cardio: 3 in; Spinning: 4 in
        Dim addresses = {101, 101, 101, 101, 101, 102, 102, 102, 104, 104, 104, 104}
        For id = 1 To 12
            Insert(db, "Gestione_Entrate", "ID_Entrata, Codice_Cliente, Data_Entrata, IndTerminale",
                   {id, "C" & id, If(id = 5, Date.Today.AddDays(-1), Date.Today), addresses(id - 1)})
        Next
        Insert(db, "Gestione_Uscite", "ID_Entrata, Ora_Uscita", {4, Date.Now})
        StartWindowManager()
        ' The roll in Load takes 12 s (4 s a page and 4 s on the empty page after them) before the
        ' window shows; the next roll comes at once after it and is the one seen.
        Start(db, "1", "0", "10", "60")

        screen.WaitFor("Piscina", 60)
        Threading.Thread.Sleep(1000)
        Assert.Equal("Sala Pesi 7 green, Cardio 0 red, Piscina 5 green", Rows(screen.WaitFor("Piscina")))
        WaitUntil(Function() Not screen.WaitFor("POSTI DISPONIBILI").Named().Exists(Function(w) w.Name = "Piscina"), 10, "no second page")
        Threading.Thread.Sleep(1000)
        Assert.Equal("Spinning 0 red", Rows(screen.WaitFor("POSTI DISPONIBILI")))
    End Sub

    ''' <summary>Seeds today's entry of a member whose slot ends the given minutes from now; the run sees the same minute.</summary>
    Private Shared Sub Member(db As String, id As Integer, code As String, slotEnd As Date, Optional day As Date = Nothing)
        Insert(db, "Gestione_Entrate", "ID_Entrata, Codice_Cliente, Data_Entrata, IndTerminale", {id, code, If(day = Nothing, Date.Today, day), 101})
        Insert(db, "Controllo_Fascia_Oraria", "ID_Entrata, AOre", {id, New Date(1900, 1, 1).Add(slotEnd.TimeOfDay)})
    End Sub

    Private Shared Function SlotsFromNow() As Date
        ' the runs compare whole minutes: leave them the rest of this minute
        If Date.Now.Second > 45 Then Threading.Thread.Sleep((61 - Date.Now.Second) * 1000)
        Return Date.Now
    End Function

    <Fact>
    Public Sub RemindsMembersWhoseSlotEndsIn15And5Minutes()
        Dim db = NewDatabase(Schema)
        Dim port = FreePort()
        Dim pushes = Path.Combine(Path.GetTempPath(), "suite-push-" & Guid.NewGuid().ToString("N"))
        Track(StartExe(StandIn("Push"), port & " """ & pushes & """"))
        WaitForPort(port)
        Insert(db, "Impostazioni_Funzionamento", "IP_Push, Centro_Push", {"127.0.0.1:" & port, "CentroTest"})
        Dim now = SlotsFromNow()
        Member(db, 1, "C15", now.AddMinutes(15))
        Member(db, 2, "C5", now.AddMinutes(5))
        Member(db, 3, "COUT", now.AddMinutes(15))
        Insert(db, "Gestione_Uscite", "ID_Entrata, Ora_Uscita", {3, now})
        Member(db, 4, "C30", now.AddMinutes(30))
        Member(db, 5, "CIERI", now.AddMinutes(5), Date.Today.AddDays(-1))
        Start(db, "0", "1", "600", "1")

        Dim received = Function() Directory.GetFiles(pushes).Select(Function(f) File.ReadAllText(f)).Distinct().OrderBy(Function(t) t, StringComparer.Ordinal).ToList()
        WaitUntil(Function() Directory.Exists(pushes) AndAlso received().Exists(Function(t) t.StartsWith("UserCode=C5" & vbCrLf)), 30, "no push for C5")
        Threading.Thread.Sleep(1500)
        Assert.Equal({"UserCode=C15" & vbCrLf & "NomeCentro=CentroTest" & vbCrLf & "Msg=" & Msg15,
                      "UserCode=C5" & vbCrLf & "NomeCentro=CentroTest" & vbCrLf & "Msg=" & Msg5}, received())
    End Sub

    <Fact>
    Public Sub PushRunLogsMissingSettingsAndUnreachableService()
        Dim db = NewDatabase(Schema)
        Start(db, "0", "1", "600", "1")
        WaitUntil(Function() Log().Contains("ERROR:Inserire i dati per l'invio delle notifiche push nelle impostazioni di comunicazione."), 30, "no log of the missing settings")
        Dim now = SlotsFromNow()
        Member(db, 1, "C15", now.AddMinutes(15))
        Insert(db, "Impostazioni_Funzionamento", "IP_Push, Centro_Push", {"127.0.0.1:" & FreePort(), "CentroTest"})
        WaitUntil(Function() Log().Contains("ERROR:Si sono verificati errori per uno o più clienti."), 30, "no log of the failed run")
    End Sub

    ''' <summary>Asks to quit one way: the Esc key, a click on the hidden square or the tray menu's "Chiudi applicazione".</summary>
    Private Sub AskToQuit(way As String, top As XWin)
        If way = "Esc" Then
            screen.Key(Board(top).Bounds, XScreen.Escape)
        ElseIf way = "square" Then
            Dim exitSquare = At(Board(top), 975, 577)
            screen.Click(exitSquare.X, exitSquare.Y)
        Else
            screen.Click(screen.TrayIcon(top).Bounds, 1, 3)
            Dim menu As XWin = Nothing
            WaitUntil(Function()
                          menu = screen.TopLevels().Find(Function(w) w.Client = top.Client AndAlso w.Id <> top.Id)
                          Return menu IsNot Nothing
                      End Function, 10, "no tray menu")
            screen.Click(menu.Bounds)
        End If
    End Sub

    ' The board rolls all the time (a roll every second takes 4 s) and the reminders run every second: the close and its
    ' confirmation come inside a roll.
    <Fact>
    Public Sub QuitAsksForConfirmationByEscExitSquareAndTrayMenu()
        StartWindowManager()
        Dim db = NewDatabase(Schema)
        Insert(db, "Impostazioni_Funzionamento", "IP_Push, Centro_Push", {"127.0.0.1:" & FreePort(), "CentroTest"})
        For Each way In {"Esc", "square", "tray"}
            Dim app = Start(db, "1", "1", "1", "1")
            Dim top = FullScreen()
            AskToQuit(way, top)
            screen.Answer("No")
            Threading.Thread.Sleep(500)
            Assert.False(app.HasExited)
            screen.WaitFor("POSTI DISPONIBILI", 1)

            AskToQuit(way, top)
            screen.Answer("Yes")
            Assert.True(app.WaitForExit(10000), way)
            Assert.Equal(0, app.ExitCode)
        Next
    End Sub

    <Fact>
    Public Sub DoubleClickOnLogoTogglesWindowAndFullScreen()
        StartWindowManager()
        Start(NewDatabase(Schema), "1", "0", "600", "60")
        Dim top = FullScreen()
        WaitUntil(Function() screen.Atoms(Board(top), "_NET_WM_STATE").Contains("_NET_WM_STATE_MAXIMIZED_VERT"), 10, "not full screen")
        Assert.Equal(top.Id, Board(top).Id)   ' with no frame
        Dim full = Board(top).Bounds

        For Each framed In {True, False}
            Dim logo = At(Board(top), 88, 575)
            screen.Click(logo.X, logo.Y, 2)
            ' the frame, the maximised state and the controls change one after the other; framed, the title bar is on the
            ' screen; full screen again, the board is where it was
            WaitUntil(Function()
                          top = screen.WaitFor("POSTI DISPONIBILI")
                          Return (top.Id <> Board(top).Id) = framed AndAlso Misplaced(Board(top), framed) = "" AndAlso
                                 screen.Atoms(Board(top), "_NET_WM_STATE").Contains("_NET_WM_STATE_MAXIMIZED_VERT") <> framed AndAlso
                                 If(framed, top.Bounds.Y >= 0, Board(top).Bounds = full)
                      End Function, 10, If(framed, "no frame on the screen or still maximised", "a frame or not the whole screen"))
        Next
    End Sub

    <Fact>
    Public Sub ControlsScaleToTheFullScreenWindow()
        StartWindowManager()
        Start(NewDatabase(Schema), "1", "0", "600", "60")
        screen.WaitFor("POSTI DISPONIBILI", 60)
        Dim until = Date.Now.AddSeconds(10)
        Do Until Misplaced(Board(screen.WaitFor("POSTI DISPONIBILI"))) = "" OrElse Date.Now > until
            Threading.Thread.Sleep(200)
        Loop
        Assert.Equal("", Misplaced(Board(screen.WaitFor("POSTI DISPONIBILI"))))
    End Sub

    <Fact>
    Public Sub UdlWithoutProviderLineOrNamingMissingDatabaseShowsErrorAndEnds()
        Dim app = Start(NewDatabase(Schema), "1", "1", "600", "60", "Data Source=" & SqlServer())
        screen.Answer("OK")
        Assert.True(app.WaitForExit(10000))
        Assert.Contains("ERROR:Impossibile stabilire una connessione all'archivio dati di Aldelix", Log())

        app = Start("Missing", "1", "1", "600", "60")
        screen.Answer("OK")
        Assert.True(app.WaitForExit(10000))
        Assert.Contains("ERROR:Cannot open database ""Missing"" requested by the login.", Log())
    End Sub

End Class
