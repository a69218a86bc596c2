' 004_SoldeRel: each test runs SoldeRel.exe as a user does against the SQL Server stand-in and the MyWellness stand-in,
' then reads the database rows, the log and what the MyWellness stand-in holds (its state.json).
Imports System.Diagnostics
Imports System.Drawing
Imports System.Web.Script.Serialization

Public Class SoldeRelTests
    Implements IDisposable

    ''' <summary>
    ''' The RoleId the tests give instructor staff, and expect on consultants the executable creates
    ''' (Cons).
    ''' </summary>
    Const Instr = "a4e71fa1-dbd3-415e-a95d-368b52750f49"
    Const Cons = "af2cbea8-388e-4eac-a12a-1ae6fd43f8c0"
    ''' <summary>
    ''' These initialisers run for each test instance, so each test gets its own database,
    ''' installation, state folder and port.
    ''' </summary>
    Private ReadOnly db As String = NewDatabase("004_SoldeRel/sql/schema.sql")
    Private ReadOnly exe As String = Install("004_SoldeRel/src", "SoldeRel.exe")
    Private ReadOnly data As String = Path.Combine(Path.GetTempPath(), "suite-mw-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly port As Integer = FreePort()
    ''' <summary>
    ''' Set only by Start; tests that never call Start leave it Nothing.
    ''' </summary>
    Private service As Process

    ''' <summary>Starts the stand-in on facility "gym" (id F1) with the given users and staff, and points the settings at it.</summary>
    Private Sub Start(Optional users As String = "", Optional staff As String = "", Optional password As String = "pw")
        Directory.CreateDirectory(data)
        ' J turns the single quotes into JSON's double quotes, e.g. "{'Url':'gym'}" becomes
        ' {"Url":"gym"}.
        File.WriteAllText(Path.Combine(data, "state.json"), J("{'Facilities':[{'Url':'gym','Id':'F1','Users':[" & users & "],'Staff':[" & staff & "]}]}"))
        ' The service always accepts user gymuser with password "pw"; Start's password argument
        ' changes only the settings row, so "wrong" makes the login fail.
        service = StartExe(StandIn("MyWellness"), port & " """ & data & """ gymuser pw key")
        WaitForPort(port)
        ' Positional insert: service URL, user, password, facility URL and key.
        Sql(db, "INSERT INTO Impostazioni_Funzionamento VALUES (@p0, 'gymuser', @p1, 'gym', 'key')", "http://127.0.0.1:" & port, password)
        ' City 1 is the Codice_Citta that Client and Person insert, and it is expected back as
        ' "Milano".
        Sql(db, "INSERT INTO Anagrafica_Citta (Codice_Citta, Descrizione) VALUES (1, 'Milano')")
        ' AB1 is the subscription code every Subscription row uses.
        Sql(db, "INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, MyWellness) VALUES ('AB1', 1)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the service only if it was started and is still running.
        If service IsNot Nothing AndAlso Not service.HasExited Then service.Kill()
    End Sub

    Private Function Run(args As String) As Integer
        Return RunExe(exe, SqlServer() & " " & db & " " & args)
    End Function

    Private Function Log() As String
        ' There is no existence check; a missing log throws.
        Return File.ReadAllText(Path.Combine(Path.GetDirectoryName(exe), "SoldeRel.log"))
    End Function

    Private Shared Function J(s As String) As String
        Return s.Replace("'", """")
    End Function

    Private Shared Function User(n As String, Optional more As String = "") As String
        ' Ids derive from n: User("1") gives FU1, U1, PT1 and ExternalId CL1, which ties the user
        ' to client code CL1. more is spliced before the closing brace, so it must start with a
        ' comma.
        Return "{'FacilityUserId':'FU" & n & "','UserId':'U" & n & "','PermanentToken':'PT" & n & "','ExternalId':'CL" & n & "','FirstName':'A','LastName':'R'" & more & "}"
    End Function

    Private Shared Function Staff(id As String, role As String) As String
        Return "{'StaffId':'" & id & "','RoleId':'" & role & "','FirstName':'S','LastName':'T'}"
    End Function

    Private Function Facility(Optional index As Integer = 0) As Object
        ' Rereads state.json on every call, so it sees whatever the service wrote during the runs;
        ' results are late-bound objects.
        Return New JavaScriptSerializer().DeserializeObject(File.ReadAllText(Path.Combine(data, "state.json")))("Facilities")(index)
    End Function

    Private Function PlatformUser(externalId As String) As Object
        For Each u In Facility()("Users")
            ' Users are matched by ExternalId, i.e. the local client code; Nothing if absent.
            If u("ExternalId") = externalId Then Return u
        Next
        Return Nothing
    End Function

    Private Sub Client(code As String, Optional id As String = Nothing, Optional instructor As String = Nothing, Optional consultant As String = Nothing, Optional changed As Boolean = False, Optional name As String = "Anna")
        ' Sesso 2 is expected back as gender "F" and the birth date as "1990-03-07"; a null id
        ' means the client is not yet on the platform, and changed=True stamps Data_MyWellness
        ' with Now.
        Sql(db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Nome, Cognome, Sesso, Data_Nascita, EMail, Indirizzo, CAP, Codice_Citta, Provincia, Telefono, Cellulare, Note_I, Codice_Istruttore, Codice_Consulente, ID_MyWellness, Data_MyWellness) " &
            "VALUES (@p0, @p1, 'Rossi', 2, @p2, 'anna@example.com', 'Via Roma 1', '20100', 1, 'MI', '02123', '333123', 'nota', @p3, @p4, @p5, @p6)",
            code, name, New Date(1990, 3, 7), instructor, consultant, id, If(changed, CObj(Now), Nothing))
    End Sub

    Private Sub Person(table As String, key As String, code As String, Optional id As String = Nothing)
        ' The table and key column are concatenated into the SQL so one helper serves both
        ' instructors and consultants; Sesso 1 is expected back as "M".
        Sql(db, "INSERT INTO " & table & " (" & key & ", Cognome, Nome, Data_Nascita, Sesso, Indirizzo, Codice_Citta, CAP, Provincia, Telefono, Cellulare, Email, ID_MyWellness) " &
            "VALUES (@p0, 'Bianchi', 'Luca', @p1, 1, 'Via Po 2', 1, '10100', 'TO', '011555', '347555', 'luca@example.com', @p2)", code, New Date(1980, 5, 20), id)
    End Sub

    Private Sub Subscription(client As String, expired As Boolean, start As Date, ends As Date)
        ' The end date fills both Data_Fine and Data_Scadenza.
        Sql(db, "INSERT INTO Gestione_Iscrizioni (Codice_Cliente, Codice_Abbonamento, Scaduta, Data_Inizio, Data_Fine, Data_Scadenza) VALUES (@p0, 'AB1', @p1, @p2, @p3, @p3)", client, expired, start, ends)
    End Sub

    <Fact>
    Public Sub CreatesClientWithStaffAndMembership()
        Start(staff:=Staff("S1", Instr) & "," & Staff("S2", Cons))
        Person("Anagrafica_Istruttori", "Codice_Istruttore", "IS1", "S1")
        Person("Anagrafica_Consulenti", "Codice_Consulente", "CO1", "S2")
        Client("CL1", instructor:="IS1", consultant:="CO1")
        Subscription("CL1", True, New Date(2023, 1, 10), New Date(2023, 12, 31))
        ' Membership dates come from the current subscription (2024-01-10 to 2030-01-09), while
        ' MemberSince takes the earliest start, 2023-01-10.
        Subscription("CL1", False, New Date(2024, 1, 10), New Date(2030, 1, 9))
        Sql(db, "INSERT INTO Tabella_Gruppi_MyWellness VALUES (1, 'Corso Base')")
        ' Linking group "Corso Base" to AB1 yields the description "#corso_base ".
        Sql(db, "INSERT INTO Gestione_Gruppi_MyWellness VALUES (1, 4, 'AB1')")

        Assert.Equal(0, Run("1 CL1"))

        Dim u = PlatformUser("CL1")
        ' The local ID_MyWellness stores the platform's PermanentToken.
        Assert.Equal(u("PermanentToken"), Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Clienti"))
        Assert.Equal({"Anna", "Rossi", "1990-03-07", "F", "anna@example.com", "Via Roma 1", "Milano", "02123", "333123", "nota"},
                     {u("FirstName"), u("LastName"), u("DateOfBirth"), u("Gender"), u("Email"), u("Address1"), u("City"), u("PhoneNumber"), u("MobilePhoneNumber"), u("Notes")})
        Assert.Equal({"S1", Instr, "S2", Cons}, {u("AssignedStaffs")(0)("StaffId"), u("AssignedStaffs")(0)("RoleId"), u("AssignedStaffs")(1)("StaffId"), u("AssignedStaffs")(1)("RoleId")})
        Assert.Equal({True, "2024-01-10", "2030-01-09", "2023-01-10", "#corso_base "}, {u("HasMembership"), u("StartOn"), u("ExpiresOn"), u("MemberSince"), u("Description")})
    End Sub

    <Fact>
    Public Sub UpdatesClientStaffPhotoAndEndsMembership()
        ' The platform user already has S1 as instructor; the local client now points at IS3,
        ' which maps to S3.
        Start(User("1", ",'HasMembership':true,'AssignedStaffs':[{'StaffId':'S1','RoleId':'" & Instr & "'}]"), Staff("S1", Instr) & "," & Staff("S3", Instr))
        Person("Anagrafica_Istruttori", "Codice_Istruttore", "IS3", "S3")
        Dim photo = Path.Combine(data, "foto.png")
        Using b As New Bitmap(300, 150)
            b.Save(photo)
        End Using
        Client("CL1", "PT1", "IS3", changed:=True)
        Sql(db, "UPDATE Anagrafica_Clienti SET Foto=@p0", photo)
        Subscription("CL1", True, New Date(2023, 1, 10), New Date(2023, 12, 31))

        Assert.Equal(0, Run("2 CL1"))

        ' A successful update clears the local change stamp.
        Assert.IsType(Of DBNull)(Scalar(db, "SELECT Data_MyWellness FROM Anagrafica_Clienti"))
        Dim u = PlatformUser("CL1")
        Assert.Equal("1990-03-07", u("DateOfBirth"))
        ' The assigned staff is replaced, not appended to.
        Assert.Equal(1, u("AssignedStaffs").Length)
        Assert.Equal("S3", u("AssignedStaffs")(0)("StaffId"))
        Using img = Image.FromStream(New MemoryStream(Convert.FromBase64String(u("PictureContent"))))
            ' The 300x150 picture arrives as 200x100, keeping its 2:1 proportions.
            Assert.Equal(New Size(200, 100), img.Size)
        End Using
        ' With only an expired subscription the membership ends at that subscription's end date.
        Assert.Equal({False, "2023-12-31"}, {u("HasMembership"), u("ExpiresOn")})
    End Sub

    <Fact>
    Public Sub CreatesThenUpdatesConsultantAndLinksInstructorFoundOnPlatform()
        ' The staff member's name, birth date, gender and email equal the fixed values Person
        ' inserts.
        Start(staff:=J("{'StaffId':'S9','RoleId':'" & Instr & "','FirstName':'Luca','LastName':'Bianchi','DateOfBirth':'1980-05-20','Gender':'M','Email':'luca@example.com'}"))
        Person("Anagrafica_Consulenti", "Codice_Consulente", "CO1")
        Person("Anagrafica_Istruttori", "Codice_Istruttore", "IS1")
        Assert.Equal(0, Run("1 IS1"))
        ' The instructor is linked to the existing staff S9 rather than created.
        Assert.Equal("S9", Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Istruttori"))

        Assert.Equal(0, Run("1 CO1"))

        ' The created consultant is the second staff entry, after S9.
        Dim m = Facility()("Staff")(1)
        Assert.Equal(m("StaffId"), Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Consulenti"))
        Assert.Equal({Cons, "Luca", "Bianchi", "M", "1980-05-20", "luca@example.com", "Via Po 2", "Milano", "10100", "TO", "011555", "347555"},
                     {m("RoleId"), m("FirstName"), m("LastName"), m("Gender"), m("DateOfBirth"), m("Email"), m("Address1"), m("City"), m("ZipCode"), m("StateProvince"), m("PhoneNumber"), m("MobilePhoneNumber")})

        ' Setting Data_MyWellness marks the consultant as changed for mode 2.
        Sql(db, "UPDATE Anagrafica_Consulenti SET Cognome='Verdi', Telefono='011777', Data_MyWellness=@p0", Now)
        Assert.Equal(0, Run("2 CO1"))

        ' Still two entries, so the consultant was updated in place.
        Assert.Equal(2, Facility()("Staff").Length)
        m = Facility()("Staff")(1)
        Assert.Equal({"Verdi", "011777"}, {m("LastName"), m("PhoneNumber")})
        Assert.IsType(Of DBNull)(Scalar(db, "SELECT Data_MyWellness FROM Anagrafica_Consulenti"))
    End Sub

    <Fact>
    Public Sub DeletesPlatformUserByPermanentToken()
        Start(User("1") & "," & User("2"))
        ' Centres with no FacilityURL leave the run on the settings' single facility.
        Sql(db, "INSERT INTO Tabella_Centri_MyWellness VALUES (1, NULL)")

        ' Mode 3 takes a permanent token, not a client code.
        Assert.Equal(0, Run("3 PT1"))

        Assert.Null(PlatformUser("CL1"))
        Assert.NotNull(PlatformUser("CL2"))
    End Sub

    <Fact>
    Public Sub NightlyAlignmentCreatesStaffThenSyncsClients()
        Start(User("1"))
        Person("Anagrafica_Istruttori", "Codice_Istruttore", "IS1")
        ' CL1 has instructor IS1, which has no platform id yet.
        Client("CL1", "PT1", "IS1", changed:=True)
        Client("CL2")
        Subscription("CL2", False, New Date(2024, 1, 10), New Date(2030, 1, 9))
        ' Data_Fine NULL makes CL2's subscription open-ended.
        Sql(db, "UPDATE Gestione_Iscrizioni SET Data_Fine=NULL")

        Assert.Equal(0, Run("4"))

        ' The instructor is created before the clients are synced, so CL1 is assigned its new
        ' StaffId.
        Dim staffId = Facility()("Staff")(0)("StaffId")
        Assert.Equal(staffId, Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Istruttori"))
        Assert.Equal(staffId, PlatformUser("CL1")("AssignedStaffs")(0)("StaffId"))
        Assert.IsType(Of DBNull)(Scalar(db, "SELECT Data_MyWellness FROM Anagrafica_Clienti WHERE Codice_Cliente='CL1'"))
        Dim u = PlatformUser("CL2")
        Assert.Equal(u("PermanentToken"), Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Clienti WHERE Codice_Cliente='CL2'"))
        ' A subscription with no end gives a membership with no expiry.
        Assert.Equal({True, Nothing}, {u("HasMembership"), u("ExpiresOn")})
    End Sub

    <Fact>
    Public Sub SendsCheckInsWithTheirTimeOfDay()
        Start(User("1") & "," & User("2"))
        Client("CL1", "PT1")
        Client("CL2", "PT2")
        Client("CL3", "PT3")
        ' The check-ins are dated 2024-01-01, but only their time of day is sent, combined with
        ' the current date.
        Dim times = {New Date(2024, 1, 1, 15, 30, 0), New Date(2024, 1, 1, 9, 5, 0), New Date(2024, 1, 1, 10, 0, 0)}
        For i = 0 To 2
            Sql(db, "INSERT INTO wTmp_MyWellness (Codice_Cliente, Ora_Presenza, Cd_Centro) VALUES (@p0, @p1, 1)", "CL" & (i + 1), times(i))
        Next

        Assert.Equal(0, Run("6"))

        Dim visits = Facility()("Visits")
        ' CL3 has no platform user, so only two visits are sent, in insertion order.
        Assert.Equal(2, visits.Length)
        Assert.Equal({"U1", "U2"}, {visits(0)("UserId"), visits(1)("UserId")})
        Assert.StartsWith(Now.ToString("yyyy-MM-dd") & " 15:30:00 ", visits(0)("VisitDate"))
        Assert.StartsWith(Now.ToString("yyyy-MM-dd") & " 09:05:00 ", visits(1)("VisitDate"))
        ' The check-in of a client the platform does not know stays for the next run.
        Assert.Equal("CL3", Scalar(db, "SELECT Codice_Cliente FROM wTmp_MyWellness"))
        ' Only CL3's row remains.
        Assert.Equal(1, Sql(db, "SELECT IDK FROM wTmp_MyWellness").Rows.Count)
    End Sub

    <Fact>
    Public Sub DeletesClientsRemovedLocally()
        Start(User("1") & "," & User("2") & "," & User("3"))
        ' PT3 is already marked deleted and must be left alone.
        Sql(db, "INSERT INTO MyWellness (ID_MyWellness, Eliminato) VALUES ('PT1', 0), ('PT2', 0), ('PT3', 1)")

        Assert.Equal(0, Run("7"))

        Assert.Null(PlatformUser("CL1"))
        Assert.Null(PlatformUser("CL2"))
        Assert.NotNull(PlatformUser("CL3"))
        ' No row is left pending deletion.
        Assert.Equal(0, Sql(db, "SELECT ID_MyWellness FROM MyWellness WHERE Eliminato=0").Rows.Count)
    End Sub

    ' Chain mode: facilities gym and gym2 each hold the client, under the one permanent token stored locally;
    ' a centre with no FacilityURL, listed first, is no facility.
    <Fact>
    Public Sub ChainModeUpdatesSendsCheckInsAndDeletesInEveryFacility()
        ' The state starts with facility gym only; the assertions below also read a second
        ' facility at index 1.
        Start()
        ' Centre 0 has no FacilityURL, so only gym and gym2 act as facilities.
        Sql(db, "INSERT INTO Tabella_Centri_MyWellness VALUES (0, NULL), (1, 'gym'), (2, 'gym2')")
        Client("CL1")
        Assert.Equal(0, Run("1 CL1"))
        Sql(db, "UPDATE Anagrafica_Clienti SET EMail='anna@new.example.com', Data_MyWellness=@p0", Now)
        ' One check-in at 09:00 for each of centres 1 and 2.
        Sql(db, "INSERT INTO wTmp_MyWellness (Codice_Cliente, Ora_Presenza, Cd_Centro) VALUES ('CL1', @p0, 1), ('CL1', @p0, 2)", New Date(2024, 1, 1, 9, 0, 0))

        Assert.Equal(0, Run("2 CL1"))
        Assert.Equal(0, Run("6"))

        Dim token = Scalar(db, "SELECT ID_MyWellness FROM Anagrafica_Clienti")
        For i = 0 To 1
            Dim u = Facility(i)("Users")(0)
            Assert.Equal({token, "anna@new.example.com"}, {u("PermanentToken"), u("Email")})
            Assert.Equal(u("UserId"), Facility(i)("Visits")(0)("UserId"))
        Next
        ' Both check-ins were consumed.
        Assert.Equal(0, Sql(db, "SELECT IDK FROM wTmp_MyWellness").Rows.Count)

        ' Op 7 deletes the client removed locally in every facility.
        Sql(db, "INSERT INTO MyWellness (ID_MyWellness, Eliminato) VALUES (@p0, 0)", token)
        Assert.Equal(0, Run("7"))
        Assert.Equal({0, 0}, {Facility(0)("Users").Length, Facility(1)("Users").Length})
        Assert.Equal(0, Sql(db, "SELECT ID_MyWellness FROM MyWellness WHERE Eliminato=0").Rows.Count)
    End Sub

    <Fact>
    Public Sub RefusesMissingArgumentsOrSettings()
        ' Only the server is passed, with no database or operation.
        Assert.Equal(255, RunExe(exe, SqlServer()))
        Assert.Contains("Impossibile avviare", Log())

        ' No Start was called, so there is no settings row.
        Assert.Equal(255, Run("1 CL1"))
        Assert.Contains("Verificare le impostazioni", Log())
    End Sub

    <Fact>
    Public Sub RefusedLoginFailsAndIncompleteClientsAreSkipped()
        Start(password:="wrong")
        Client("CL1")
        ' A refused login stops the run before anything is created.
        Assert.Equal(255, Run("1 CL1"))
        Assert.Null(PlatformUser("CL1"))

        Sql(db, "UPDATE Impostazioni_Funzionamento SET Pwd_MyWellness='pw'")
        Person("Anagrafica_Istruttori", "Codice_Istruttore", "IS5")
        ' The platform has no staff, so IS5 cannot be matched and CL5 is skipped.
        Client("CL5", instructor:="IS5")
        ' A NULL first name leaves a double space in the logged name and is refused by the
        ' platform.
        Client("CL6", name:=Nothing)
        For Each c In {"CL1", "CL5", "CL6"}
            Subscription(c, False, New Date(2024, 1, 10), New Date(2030, 1, 9))
        Next

        ' Per-client failures still end in exit code 0.
        Assert.Equal(0, Run("4"))

        Assert.Contains("CL5 Rossi Anna non riuscita. Istruttore non trovato", Log())
        Assert.Contains("Inserimento cliente CL6 Rossi  non riuscita. - FirstNameRequired", Log())
        ' Only CL1, created by this run after the password fix, reaches the platform.
        Assert.Equal(1, Facility()("Users").Length)
        Assert.NotNull(PlatformUser("CL1"))
        Assert.Equal(1, Sql(db, "SELECT Codice_Cliente FROM Anagrafica_Clienti WHERE Not ID_MyWellness Is Null").Rows.Count)
    End Sub

End Class
