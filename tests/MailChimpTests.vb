Imports System.Net
Imports System.Web.Script.Serialization

' 002_MailChimp's jobs, done through its own windows (MailChimpUi) against the MailChimp stand-in, which each test starts
' afresh from stubs/MailChimp/data/account.json.
Public Class MailChimpTests
    Implements IDisposable

    Private Const Key = "5f2b7c0e9d1a4e6b8c3f0a7d2e9b1c4f-us1"
    Private ReadOnly port As Integer = FreePort()
    Private ReadOnly standIn As Process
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
        Dim config = Path.Combine(Path.GetTempPath(), "suite-mailchimp-" & port & ".config")
        File.WriteAllText(config, "<configuration><appSettings><add key=""MailChimpApiKey"" value=""" & apiKey & """ />" &
                                  "<add key=""MailChimpBaseUrl"" value=""http://127.0.0.1:" & port & "/3.0"" /></appSettings></configuration>")
        ui = MailChimpUi.Open(config)
        Return ui
    End Function

    ' What the stand-in holds.
    Private Function Api(path As String) As Object
        Using c As New WebClient()
            c.Headers("Authorization") = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("test:" & Key))
            Return New JavaScriptSerializer().DeserializeObject(c.DownloadString("http://127.0.0.1:" & port & "/3.0" & path))
        End Using
    End Function

    Private Function Campaign(title As String) As Object
        Return CType(Api("/campaigns?count=100")("campaigns"), Object()).Single(Function(c) c("settings")("title") = title)
    End Function

    Private Function SegmentEmails(campaign As Object) As String()
        Dim r = campaign("recipients")
        Dim members As Object() = Api("/lists/" & r("list_id") & "/segments/" & r("segment_opts")("saved_segment_id") & "/members?count=100")("members")
        Return members.Select(Function(m) CStr(m("email_address"))).OrderBy(Function(e) e).ToArray()
    End Function

    <Fact>
    Public Sub CreatesCampaignFromTemplate()
        Dim w = Open()
        w.LeaveOut("giulia.bianchi@example.org")
        w.Press("frmMain", "btnNewCampaign")
        w.SetValue("frmCreateCampaign", "txtCampaignName", "Estate 2025")
        w.SetValue("frmCreateCampaign", "txtCampaignFromName", "Palestra")
        w.SetValue("frmCreateCampaign", "txtCampaignFromEmail", "info@example.org")
        w.SetValue("frmCreateCampaign", "txtCampaignSubject", "Sconti estivi")
        w.SetValue("frmCreateCampaign", "cmbTemplateList", "Promozione estate")
        w.SetValue("frmCreateCampaign", "dtpScheduleNewCampaign", Today.AddDays(2))
        w.SetValue("frmCreateCampaign", "hScheduleNewCampaign", 10D)
        w.SetValue("frmCreateCampaign", "mScheduleNewCampaign", 15D)
        w.Press("frmCreateCampaign", "btnCrea")
        Assert.Equal("Creare la campagna <Estate 2025>?", w.Answer("Yes"))
        Assert.Equal("Campagna <Estate 2025> creata con successo!", w.Answer("OK"))
        w.Press("frmCreateCampaign", "Cancel_Button")

        Dim c = Campaign("Estate 2025")
        Assert.Equal("schedule", c("status"))
        Assert.Equal(102, c("settings")("template_id"))
        Assert.Equal(Today.AddDays(2).AddHours(10.25).ToUniversalTime(), CDate(c("send_time")).ToUniversalTime())
        Assert.Equal({"anna.neri@example.org", "luca.verdi@example.org", "mario.rossi@example.org"}, SegmentEmails(c))
        Assert.Contains(c("id") & "|Estate 2025|Programmata|" & c("send_time"), w.Campaigns())
    End Sub

End Class
