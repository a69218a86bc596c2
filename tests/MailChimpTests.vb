Imports System.Net
Imports System.Web.Script.Serialization

' 002_MailChimp's jobs, done through its own windows (MailChimpUi) against the MailChimp stand-in, which each test starts
' afresh from stubs/MailChimp/data/account.json.
Public Class MailChimpTests
    Implements IDisposable

    Private Const Key = "5f2b7c0e9d1a4e6b8c3f0a7d2e9b1c4f-us1"
    Private ReadOnly port As Integer = FreePort()
    Private ReadOnly standIn As Process
    ''' <summary>
    ''' Holds the window last opened by Open, so Dispose can close it; it stays Nothing when a test
    ''' fails before opening one.
    ''' </summary>
    Private ui As MailChimpUi

    Public Sub New()
        standIn = StartExe(Harness.StandIn("MailChimp"), port & " """ & Path.Combine(Path.GetDirectoryName(Harness.StandIn("MailChimp")), "data") & """")
        WaitForPort(port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If ui IsNot Nothing Then ui.Close()
        standIn.Kill()
    End Sub

    ' The program's window, with App.config's appSettings pointing at the stand-in.
    Private Function Open(Optional apiKey As String = Key) As MailChimpUi
        ' The file is rewritten on every Open, so a second Open with another key replaces the
        ' first settings.
        Dim config = Path.Combine(Path.GetTempPath(), "suite-mailchimp-" & port & ".config")
        ' The base URL ends in /3.0, the same prefix Api puts before its paths.
        File.WriteAllText(config, "<configuration><appSettings><add key=""MailChimpApiKey"" value=""" & apiKey & """ />" &
                                  "<add key=""MailChimpBaseUrl"" value=""http://127.0.0.1:" & port & "/3.0"" /></appSettings></configuration>")
        ' MailChimpUi.Open makes this file the configuration of the program's AppDomain, so the
        ' program reads these appSettings.
        ui = MailChimpUi.Open(config)
        Return ui
    End Function

    ' What the stand-in holds.
    Private Function Api(path As String) As Object
        Using c As New WebClient()
            ' Basic auth as "test:" plus the key; the deserialized JSON comes back as dictionaries
            ' and Object() arrays, indexed by key.
            c.Headers("Authorization") = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("test:" & Key))
            Return New JavaScriptSerializer().DeserializeObject(c.DownloadString("http://127.0.0.1:" & port & "/3.0" & path))
        End Using
    End Function

    Private Function Campaign(title As String) As Object
        ' count=100 fetches all campaigns in one page; Single throws when no campaign or more than
        ' one has the title, so each lookup also checks that the title is unique.
        Return CType(Api("/campaigns?count=100")("campaigns"), Object()).Single(Function(c) c("settings")("title") = title)
    End Function

    Private Function SegmentEmails(campaign As Object) As String()
        Dim r = campaign("recipients")
        ' Follows the campaign's list_id and saved_segment_id to the members of the segment the
        ' program made for it.
        Dim members As Object() = Api("/lists/" & r("list_id") & "/segments/" & r("segment_opts")("saved_segment_id") & "/members?count=100")("members")
        Return members.Select(Function(m) CStr(m("email_address"))).OrderBy(Function(e) e).ToArray()
    End Function

    ''' <summary>
    ''' Form names that MailChimpUi.Window looks up for the create and edit dialogs.
    ''' </summary>
    Private Const Create = "frmCreateCampaign", Edit = "frmEditCampaign"

    Private Sub FillNew(w As MailChimpUi, name As String)
        ' These are the four fields the empty-field checks cover;
        ' RefusesEmptyFieldsAndSendsNothing blanks them one at a time after each refill.
        w.SetValue(Create, "txtCampaignName", name)
        w.SetValue(Create, "txtCampaignFromName", "Palestra")
        w.SetValue(Create, "txtCampaignFromEmail", "info@example.org")
        w.SetValue(Create, "txtCampaignSubject", "Sconti estivi")
    End Sub

    <Fact>
    Public Sub CreatesCampaignFromTemplate()
        Dim w = Open()
        ' A ticked contact is left out, so the segment checked below holds only the other three
        ' addresses.
        w.LeaveOut("giulia.bianchi@example.org")
        w.Press("frmMain", "btnNewCampaign")
        FillNew(w, "Estate 2025")
        w.SetValue(Create, "cmbTemplateList", "Promozione estate")
        w.SetValue(Create, "dtpScheduleNewCampaign", Today.AddDays(2))
        ' Hour 10 and minute 15 go in as Decimal values; the send time below is 10 + 15/60 = 10.25
        ' hours after midnight of the chosen day.
        w.SetValue(Create, "hScheduleNewCampaign", 10D)
        w.SetValue(Create, "mScheduleNewCampaign", 15D)
        w.Press(Create, "btnCrea")
        ' Answer clicks the named button and returns the box's text: first the confirmation, then
        ' the outcome.
        Assert.Equal("Creare la campagna <Estate 2025>?", w.Answer("Yes"))
        Assert.Equal("Campagna <Estate 2025> creata con successo!", w.Answer("OK"))
        w.Press(Create, "Cancel_Button")
        Assert.True(w.Closes(Create))

        Dim c = Campaign("Estate 2025")
        Assert.Equal("schedule", c("status"))
        ' The template picked by its name in the combo must reach the service as its numeric id.
        Assert.Equal(102, c("settings")("template_id"))
        Assert.Equal(Today.AddDays(2).AddHours(10.25).ToUniversalTime(), CDate(c("send_time")).ToUniversalTime())
        Assert.Equal({"anna.neri@example.org", "luca.verdi@example.org", "mario.rossi@example.org"}, SegmentEmails(c))
        ' The grid shows the status in Italian: "schedule" appears as "Programmata".
        Assert.Contains(c("id") & "|Estate 2025|Programmata|" & c("send_time"), w.Campaigns())
    End Sub

    <Fact>
    Public Sub CopiesCampaign()
        Dim w = Open()
        w.Press("frmMain", "btnNewCampaign")
        w.SetValue(Create, "opCloneCampaign", True)
        w.SetValue(Create, "cmbCampaignList", "Apertura sala pesi")
        ' False unticks the clone's date box, so no schedule is sent and the copy stays a draft.
        w.SetValue(Create, "dtpScheduleClonedCampaign", False)
        Dim title = w.Text(Create, "txtCampaignCloneName")
        ' The clone's title is filled in by the program: the source id, an underscore, twelve
        ' digits and "_CLONE".
        Assert.Matches("^9c1e5a7b3d_\d{12}_CLONE$", title)
        w.Press(Create, "btnCrea")
        Assert.Equal("Clonare la Campagna <Apertura sala pesi>?", w.Answer("Yes"))
        Assert.Equal("Campagna <Apertura sala pesi> clonata con successo!", w.Answer("OK"))
        w.Press(Create, "Cancel_Button")
        Assert.True(w.Closes(Create))

        Dim c = Campaign(title)
        Assert.Equal("save", c("status"))
        Assert.Equal("Nuova sala pesi!", c("settings")("subject_line"))
        ' The copy keeps the source's subject and recipients, and the source itself stays a draft.
        Assert.Equal(4, SegmentEmails(c).Length)
        Assert.Equal("save", Campaign("Apertura sala pesi")("status"))
        Assert.Contains(c("id") & "|" & title & "|Bozza|", w.Campaigns())
    End Sub

    <Fact>
    Public Sub CreatesAndSendsAtOnce()
        Dim w = Open()
        w.Press("frmMain", "btnNewCampaign")
        FillNew(w, "Open day")
        ' No schedule; btnCreaInvia sends at once, so all four contacts, none left out, are
        ' counted in emails_sent.
        w.SetValue(Create, "dtpScheduleNewCampaign", False)
        w.Press(Create, "btnCreaInvia")
        Assert.Equal("Creare la campagna <Open day>?", w.Answer("Yes"))
        Assert.Equal("Campagna creata ed inviata con successo!", w.Answer("OK"))
        w.Press(Create, "Cancel_Button")
        Assert.True(w.Closes(Create))

        Dim c = Campaign("Open day")
        Assert.Equal("sent", c("status"))
        Assert.Equal(101, c("settings")("template_id"))
        Assert.Equal(4, c("emails_sent"))
        Assert.Contains(c("id") & "|Open day|Inviata|" & c("send_time"), w.Campaigns())
    End Sub

    <Fact>
    Public Sub EditsCampaignAndItsSchedule()
        Dim w = Open()
        w.SelectCampaign("Apertura sala pesi")
        w.Press("frmMain", "btnEditCampaign")
        Assert.Equal("Apertura sala pesi", w.Text(Edit, "txtCampaignName"))
        w.SetValue(Edit, "txtCampaignSubject", "La sala pesi apre lunedì")
        ' The box is ticked before its date is set: a Boolean sets Checked, any other value sets
        ' Value.
        w.SetValue(Edit, "dtpScheduleEditCampaign", True)
        w.SetValue(Edit, "dtpScheduleEditCampaign", Today.AddDays(3))
        w.SetValue(Edit, "hScheduleEditCampaign", 9D)
        w.SetValue(Edit, "mScheduleEditCampaign", 30D)
        ' Applica, then OK: the second schedule meets a scheduled campaign.
        w.Press(Edit, "btnApplica")
        Assert.Equal("Aggiornare con le seguenti informazioni la Campagna <Apertura sala pesi>?", w.Answer("Yes"))
        Assert.Equal("Campagna <Apertura sala pesi> modificata con successo!", w.Answer("OK"))
        w.Press(Edit, "OK_Button")
        ' Pressing OK applies the same changes again; only the outcome text is checked here.
        w.Answer("Yes")
        Assert.Equal("Campagna <Apertura sala pesi> modificata con successo!", w.Answer("OK"))
        Assert.True(w.Closes(Edit))
        Dim c = Campaign("Apertura sala pesi")
        Assert.Equal("schedule", c("status"))
        Assert.Equal("La sala pesi apre lunedì", c("settings")("subject_line"))
        ' 9 hours + 30/60 gives AddHours(9.5).
        Assert.Equal(Today.AddDays(3).AddHours(9.5).ToUniversalTime(), CDate(c("send_time")).ToUniversalTime())
        Assert.Contains("9c1e5a7b3d|Apertura sala pesi|Programmata|" & c("send_time"), w.Campaigns())

        ' Reopened, it shows the schedule; moved and applied, the new time holds; unticked and applied, the schedule goes.
        w.SelectCampaign("Apertura sala pesi")
        w.Press("frmMain", "btnEditCampaign")
        ' Reopened, the dialog reads its minute back from the stored send_time.
        Assert.Equal("30", w.Text(Edit, "mScheduleEditCampaign"))
        w.SetValue(Edit, "hScheduleEditCampaign", 11D)
        w.Press(Edit, "btnApplica")
        w.Answer("Yes")
        Assert.Equal("Campagna <Apertura sala pesi> modificata con successo!", w.Answer("OK"))
        ' The dialog stays open after Applica; the new hour gives 11 + 0.5 = 11.5.
        Assert.Equal(Today.AddDays(3).AddHours(11.5).ToUniversalTime(), CDate(Campaign("Apertura sala pesi")("send_time")).ToUniversalTime())
        w.SetValue(Edit, "txtCampaignName", "Sala pesi")
        w.SetValue(Edit, "dtpScheduleEditCampaign", False)
        w.Press(Edit, "btnApplica")
        w.Answer("Yes")
        w.Answer("OK")
        ' The rename and the unticked schedule go in one apply, so the campaign is found under its
        ' new name with an empty send_time and status "save".
        c = Campaign("Sala pesi")
        Assert.Equal("save", c("status"))
        Assert.Equal("", c("send_time"))
        w.Press(Edit, "Cancel_Button")
        Assert.True(w.Closes(Edit))
        Assert.Contains("9c1e5a7b3d|Sala pesi|Bozza|", w.Campaigns())
    End Sub

    <Fact>
    Public Sub RefusesEmptyFieldsAndSendsNothing()
        Dim w = Open()
        w.Press("frmMain", "btnNewCampaign")
        ' Each entry is "field|message"; a single space counts as empty in the create dialog.
        For Each f In {"txtCampaignName|Nessun nome specificato per la nuova Campagna.", "txtCampaignFromName|[Da:(Nome)] Nessun valore specificato.",
                       "txtCampaignFromEmail|[Da:(Email)] Nessun valore specificato.", "txtCampaignSubject|Nessun Oggetto specificato per la Campagna."}
            ' Refilling every field first leaves only the current one blank.
            FillNew(w, "Prova")
            w.SetValue(Create, Split(f, "|")(0), " ")
            w.Press(Create, "btnCrea")
            Assert.Equal(Split(f, "|")(1) & " Impossibile procedere.", w.Answer("OK"))
        Next
        FillNew(w, "Prova")
        w.Press(Create, "btnCrea")
        ' Answering No creates nothing and leaves the dialog open for Cancel.
        w.Answer("No")
        w.Press(Create, "Cancel_Button")
        Assert.True(w.Closes(Create))

        For Each e In {"mario.rossi", "giulia.bianchi", "luca.verdi", "anna.neri"}
            w.LeaveOut(e & "@example.org")
        Next
        w.Press("frmMain", "btnNewCampaign")
        ' With all four contacts left out the subscriber count reads 0, but the refusal comes only
        ' after the Yes of the confirmation.
        Assert.Equal("0", w.Text(Create, "lblCampaignSubscribers"))
        FillNew(w, "Prova")
        w.Press(Create, "btnCrea")
        w.Answer("Yes")
        Assert.Equal("Nessun contatto selezionato per la nuova Campagna. Impossibile procedere.", w.Answer("OK"))
        w.Press(Create, "Cancel_Button")
        Assert.True(w.Closes(Create))

        w.SelectCampaign("Apertura sala pesi")
        w.Press("frmMain", "btnEditCampaign")
        For Each f In {"txtCampaignName|Nessun nome specificato per la Campagna.", "txtCampaignFromName|[Da:(Nome)] Nessun valore specificato.",
                       "txtCampaignFromEmail|[Da:(Email)] Nessun valore specificato.", "txtCampaignSubject|Nessun Oggetto specificato per la Campagna."}
            Dim old = w.Text(Edit, Split(f, "|")(0))
            w.SetValue(Edit, Split(f, "|")(0), "")
            w.Press(Edit, "OK_Button")
            Assert.Equal(Split(f, "|")(1) & " Impossibile procedere.", w.Answer("OK"))
            ' The old value is put back, so the next round finds only its own field empty.
            w.SetValue(Edit, Split(f, "|")(0), old)
        Next
        ' OK leaves the dialog open while nothing is saved
        w.SetValue(Edit, "txtCampaignName", "Altro titolo")
        w.Press(Edit, "OK_Button")
        w.Answer("No")
        Assert.Equal("Altro titolo", w.Text(Edit, "txtCampaignName"))
        w.Press(Edit, "Cancel_Button")
        Assert.True(w.Closes(Edit))

        ' No refused or declined attempt added a campaign or a segment, and the edited subject was
        ' never stored.
        Assert.Equal(2, Api("/campaigns")("total_items"))
        Assert.Equal(0, Api("/lists/a1b2c3d4e5/segments")("total_items"))
        Assert.Equal("Nuova sala pesi!", Campaign("Apertura sala pesi")("settings")("subject_line"))
    End Sub

    <Fact>
    Public Sub KeepsCampaignWhenServiceRefusesSchedule()
        Dim w = Open()
        w.Press("frmMain", "btnNewCampaign")
        FillNew(w, "Subito")
        w.Press(Create, "btnCrea")
        w.Answer("Yes")
        Assert.Equal("Errore nella modifica della programmazione di invio della Campagna." & vbCrLf & "La Campagna <Subito> è stata comunque creata.", w.Answer("OK"))
        w.Press(Create, "Cancel_Button")
        Assert.True(w.Closes(Create))
        Dim c = Campaign("Subito")
        ' The refused schedule leaves the campaign a draft, shown as "Bozza" with an empty send
        ' time.
        Assert.Equal("save", c("status"))
        Assert.Contains(c("id") & "|Subito|Bozza|", w.Campaigns())
    End Sub

End Class
