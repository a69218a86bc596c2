' MailChimp stand-in: a small local server in place of the MailChimp Marketing API v3, for 002_MailChimp and its tests.
' Usage: mono MailChimp.exe <port> <data folder>
' Serves http://127.0.0.1:<port>/3.0/ with the calls 002_MailChimp makes (audiences, members, templates, static segments,
' campaigns and their replicate/schedule/unschedule/send actions). Audiences with their members, templates and the
' campaigns already there come from <data folder>/account.json; every call must carry its "api_key" (HTTP Basic, any user).
' Segments and campaigns made or changed through the API are kept in memory for as long as it runs. Archive pages and
' template thumbnails are served by the stand-in itself.
Imports System.Security.Cryptography
Imports System.Text
Imports Obj = System.Collections.Generic.Dictionary(Of String, Object)

Module Program

    Private ReadOnly js As New JavaScriptSerializer()
    Private ApiKey As String
    Private Root As String
    Private ReadOnly Lists As New List(Of Obj)
    Private ReadOnly Members As New Dictionary(Of String, List(Of Obj))
    Private ReadOnly Segments As New Dictionary(Of String, List(Of Obj))
    Private ReadOnly Templates As New List(Of Obj)
    Private ReadOnly Campaigns As New List(Of Obj)
    Private NextSegment As Integer = 1

    Class ApiError
        Inherits Exception
        Public Status As Integer
        Sub New(status As Integer, detail As String)
            MyBase.New(detail)
            Me.Status = status
        End Sub
    End Class

    Sub Main(args As String())
        Root = "http://127.0.0.1:" & args(0)
        Dim account As Obj = js.DeserializeObject(File.ReadAllText(Path.Combine(args(1), "account.json")))
        ApiKey = account("api_key")
        For Each l As Obj In account("lists")
            Dim ms As New List(Of Obj)
            For Each m As Obj In l("members")
                m("id") = Hash(LCase(m("email_address")))
                m("list_id") = l("id")
                If Not m.ContainsKey("last_changed") Then m("last_changed") = Stamp(Date.UtcNow)
                ms.Add(m)
            Next
            l.Remove("members")
            Members(l("id")) = ms
            Segments(l("id")) = New List(Of Obj)
            Lists.Add(l)
        Next
        For Each t As Obj In account("templates")
            t("thumbnail") = Root & "/thumbnail/" & t("id") & ".png"
            Templates.Add(t)
        Next
        For Each c As Obj In account("campaigns")
            Campaigns.Add(Complete(c))
        Next

        Dim listener As New HttpListener()
        listener.Prefixes.Add(Root & "/")
        listener.Start()
        Console.WriteLine("MailChimp stand-in on " & Root & "/3.0/")
        Do
            Dim ctx = listener.GetContext()
            Try
                Serve(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
            End Try
        Loop
    End Sub

    Private Sub Serve(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim p = req.Url.AbsolutePath.TrimEnd("/"c)
        Console.WriteLine(req.HttpMethod & " " & req.Url.PathAndQuery)
        Dim status = 200
        Dim result As Object
        Try
            If p.StartsWith("/archive/") Then
                Dim c = Campaign(p.Substring(9))
                ' The archive page here holds only the subject line as a heading, whereas
                ' MailChimp's archive URL shows the campaign's rendered content.
                Reply(ctx, 200, "text/html", Encoding.UTF8.GetBytes("<html><body><h1>" & WebUtility.HtmlEncode(c("settings")("subject_line")) & "</h1></body></html>"))
                Return
            ElseIf p.StartsWith("/thumbnail/") Then
                ' Every thumbnail is the same blank 60 by 80 PNG whatever the template id, where
                ' MailChimp gives a preview image of the template.
                Using bmp As New Drawing.Bitmap(60, 80), ms As New MemoryStream()
                    bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
                    Reply(ctx, 200, "image/png", ms.ToArray())
                End Using
                Return
            End If
            Dim auth = req.Headers("Authorization")
            If auth Is Nothing OrElse Not auth.StartsWith("Basic ") OrElse Not Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6))).EndsWith(":" & ApiKey) Then
                Throw New ApiError(401, "Your request did not include an API key, or the key is not valid.")
            End If
            If Not p.StartsWith("/3.0/") Then Throw New ApiError(404, "The requested resource could not be found.")
            Dim body As Obj = Nothing
            If req.HasEntityBody Then
                Using r As New StreamReader(req.InputStream)
                    body = js.DeserializeObject(r.ReadToEnd())
                End Using
            End If
            Dim s = p.Substring(5).Split("/"c)
            result = Route(req.HttpMethod, s, body, req.QueryString, status)
        Catch ex As ApiError
            status = ex.Status
            result = New Obj From {{"type", "https://mailchimp.com/developer/marketing/docs/errors/"}, {"title", If(status = 404, "Resource Not Found", If(status = 401, "API Key Invalid", "Invalid Resource"))},
                                   {"status", status}, {"detail", ex.Message}}
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            status = 500
            result = New Obj From {{"title", "Internal Server Error"}, {"status", 500}, {"detail", ex.Message}}
        End Try
        Reply(ctx, status, "application/json", If(result Is Nothing, New Byte() {}, Encoding.UTF8.GetBytes(js.Serialize(result))))
    End Sub

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, type As String, data As Byte())
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = type
        ctx.Response.ContentLength64 = data.Length
        ctx.Response.OutputStream.Write(data, 0, data.Length)
        ctx.Response.Close()
    End Sub

    Private Function Route(method As String, s As String(), body As Obj, q As Specialized.NameValueCollection, ByRef status As Integer) As Object
        Dim key = method & " " & s(0) & If(s.Length > 2, "/" & s(If(s(2) = "actions", 3, 2)), "") & If(s.Length > 4, "/" & s(4), "") & "#" & s.Length
        Select Case key
            Case "GET lists#1" : Return Page("lists", Lists, q)
            Case "GET lists/members#3" : Return Page("members", ListMembers(s(1)), q)
            Case "GET lists/segments#3" : Return Page("segments", ListSegments(s(1)), q)
            Case "POST lists/segments#3" : Return NewSegment(s(1), body)
            Case "GET lists/segments/members#5"
                Dim seg = ListSegments(s(1)).Find(Function(x) CStr(x("id")) = s(3))
                If seg Is Nothing Then Throw New ApiError(404, "Segment " & s(3) & " not found.")
                Return Page("members", ListMembers(s(1)).FindAll(Function(m) seg("emails").Contains(LCase(m("email_address")))), q)
            Case "GET templates#1"
                Return Page("templates", Templates.FindAll(Function(t) q("type") Is Nothing OrElse t("type") = q("type")), q)
            Case "GET templates#2" : Return Template(s(1))
            Case "GET campaigns#1" : Return Page("campaigns", Campaigns, q)
            Case "GET campaigns#2" : Return Campaign(s(1))
            Case "POST campaigns#1"
                If body Is Nothing OrElse body("type") <> "regular" OrElse Not body.ContainsKey("recipients") Then Throw New ApiError(400, "A regular campaign with its recipients is required.")
                Dim c As New Obj From {{"id", Hash(Guid.NewGuid().ToString()).Substring(0, 10)}, {"type", "regular"}, {"status", "save"}, {"create_time", Stamp(Date.UtcNow)},
                                       {"recipients", New Obj}, {"settings", New Obj}}
                Apply(c, body)
                Campaigns.Add(Complete(c))
                Return c
            Case "PATCH campaigns#2"
                Dim c = Campaign(s(1))
                If c("status") = "sent" OrElse c("status") = "sending" Then Throw New ApiError(400, "A sent campaign cannot be updated.")
                Apply(c, body)
                Return Complete(c)
            Case "POST campaigns/replicate#4"
                Dim c = Campaign(s(1))
                Dim copy As Obj = js.DeserializeObject(js.Serialize(c))
                For Each k In {"send_time", "report_summary", "archive_url", "long_archive_url"}
                    copy.Remove(k)
                Next
                copy("id") = Hash(Guid.NewGuid().ToString()).Substring(0, 10)
                copy("status") = "save"
                copy("create_time") = Stamp(Date.UtcNow)
                copy("settings")("title") = c("settings")("title") & " (copy)"
                Campaigns.Add(Complete(copy))
                Return copy
            Case "POST campaigns/schedule#4"
                Dim c = Campaign(s(1))
                If c("status") <> "save" AndAlso c("status") <> "paused" Then Throw New ApiError(400, "Only a saved or paused campaign can be scheduled.")
                Ready(c)
                Dim t As DateTimeOffset
                If body Is Nothing OrElse Not DateTimeOffset.TryParse(CStr(body("schedule_time")), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, t) Then
                    Throw New ApiError(400, "schedule_time must be an ISO 8601 date and time.")
                End If
                If t <= DateTimeOffset.UtcNow Then Throw New ApiError(400, "The schedule time is in the past.")
                If t.Minute Mod 15 <> 0 OrElse t.Second <> 0 Then Throw New ApiError(400, "Campaigns may only be scheduled on the quarter-hour (:00, :15, :30, :45).")
                c("status") = "schedule"
                c("send_time") = Stamp(t.UtcDateTime)
            Case "POST campaigns/unschedule#4"
                Dim c = Campaign(s(1))
                If c("status") = "sent" OrElse c("status") = "sending" Then Throw New ApiError(400, "A sent campaign cannot be unscheduled.")
                If c("status") = "schedule" Then
                    c("status") = "save"
                    c("send_time") = ""
                End If
            Case "POST campaigns/send#4"
                Dim c = Campaign(s(1))
                If c("status") <> "save" AndAlso c("status") <> "paused" Then Throw New ApiError(400, "Only a saved or paused campaign can be sent.")
                Ready(c)
                ' The send completes at once in this stub: the status goes straight to sent, with
                ' emails_sent filled in and an all-zero report. MailChimp instead accepts the send
                ' action and moves the campaign through sending before it shows as sent.
                c("status") = "sent"
                c("send_time") = Stamp(Date.UtcNow)
                c("emails_sent") = c("recipients")("recipient_count")
                c("report_summary") = New Obj From {{"opens", 0}, {"unique_opens", 0}, {"open_rate", 0}, {"clicks", 0}, {"subscriber_clicks", 0}, {"click_rate", 0}}
            Case Else
                Throw New ApiError(404, "The requested resource could not be found.")
        End Select
        status = 204
        Return Nothing
    End Function

    Private Function Page(name As String, items As IList, q As Specialized.NameValueCollection) As Obj
        ' Count and offset are used as given, with no upper limit on count, unlike MailChimp,
        ' which returns at most 1000 items per page.
        Dim count = If(q("count") Is Nothing, 10, CInt(q("count")))
        Dim offset = If(q("offset") Is Nothing, 0, CInt(q("offset")))
        Return New Obj From {{name, items.Cast(Of Object)().Skip(offset).Take(count).ToList()}, {"total_items", items.Count}}
    End Function

    Private Function ListMembers(listId As String) As List(Of Obj)
        If Not Members.ContainsKey(listId) Then Throw New ApiError(404, "List " & listId & " not found.")
        Return Members(listId)
    End Function

    Private Function ListSegments(listId As String) As List(Of Obj)
        ListMembers(listId)
        Return Segments(listId)
    End Function

    Private Function NewSegment(listId As String, body As Obj) As Obj
        Dim known = ListMembers(listId).Select(Function(m) LCase(m("email_address"))).ToList()
        If body Is Nothing OrElse String.IsNullOrWhiteSpace(body("name")) Then Throw New ApiError(400, "The segment needs a name.")
        Dim emails As New List(Of String)
        For Each e In If(body.ContainsKey("static_segment"), body("static_segment"), New Object() {})
            If Not known.Contains(LCase(e)) Then Throw New ApiError(400, e & " is not a member of list " & listId & ".")
            emails.Add(LCase(e))
        Next
        Dim seg As New Obj From {{"id", NextSegment}, {"name", body("name")}, {"member_count", emails.Count}, {"type", "static"},
                                 {"created_at", Stamp(Date.UtcNow)}, {"list_id", listId}, {"emails", emails}}
        NextSegment += 1
        ListSegments(listId).Add(seg)
        Return seg
    End Function

    Private Function Template(id As String) As Obj
        Dim t = Templates.Find(Function(x) CStr(x("id")) = id)
        If t Is Nothing Then Throw New ApiError(404, "Template " & id & " not found.")
        Return t
    End Function

    Private Function Campaign(id As String) As Obj
        Dim c = Campaigns.Find(Function(x) x("id") = id)
        If c Is Nothing Then Throw New ApiError(404, "Campaign " & id & " not found.")
        Return c
    End Function

    ' Copies recipients and settings from a request into the campaign, checking the list, segment and template.
    Private Sub Apply(c As Obj, body As Obj)
        If body Is Nothing Then Throw New ApiError(400, "The request body is empty.")
        If body.ContainsKey("recipients") Then
            Dim r As Obj = body("recipients")
            Dim listId As String = r("list_id")
            ListMembers(listId)
            Dim opts As Obj = If(r.ContainsKey("segment_opts"), r("segment_opts"), New Obj)
            If opts.ContainsKey("saved_segment_id") AndAlso ListSegments(listId).Find(Function(x) x("id") = opts("saved_segment_id")) Is Nothing Then
                Throw New ApiError(400, "Segment " & opts("saved_segment_id") & " is not in list " & listId & ".")
            End If
            c("recipients") = New Obj From {{"list_id", listId}, {"segment_opts", opts}}
        End If
        If body.ContainsKey("settings") Then
            For Each kv In CType(body("settings"), Obj)
                If kv.Key = "template_id" AndAlso CInt(kv.Value) <> 0 Then Template(CStr(kv.Value))
                c("settings")(kv.Key) = kv.Value
            Next
        End If
    End Sub

    ' The checklist a campaign must pass before it is scheduled or sent.
    Private Sub Ready(c As Obj)
        For Each k In {"subject_line", "from_name", "reply_to"}
            If String.IsNullOrWhiteSpace(If(c("settings").ContainsKey(k), c("settings")(k), "")) Then Throw New ApiError(400, "The campaign has no " & k & ".")
        Next
        If CInt(c("recipients")("recipient_count")) = 0 Then Throw New ApiError(400, "The campaign has no recipients.")
    End Sub

    ' Fills in what the API derives: archive URLs, list name and activity, recipient count and segment text.
    Private Function Complete(c As Obj) As Obj
        c("archive_url") = Root & "/archive/" & c("id")
        c("long_archive_url") = Root & "/archive/" & c("id") & "?long=1"
        If Not c.ContainsKey("send_time") Then c("send_time") = ""
        Dim r As Obj = c("recipients")
        Dim listId As String = r("list_id")
        Dim l = Lists.Find(Function(x) x("id") = listId)
        r("list_name") = l("name")
        r("list_is_active") = True
        Dim opts As Obj = If(r.ContainsKey("segment_opts"), r("segment_opts"), Nothing)
        If opts IsNot Nothing AndAlso opts.ContainsKey("saved_segment_id") Then
            Dim seg = Segments(listId).Find(Function(x) x("id") = opts("saved_segment_id"))
            r("recipient_count") = seg("member_count")
            r("segment_text") = "Static segment: " & seg("name")
        Else
            r("recipient_count") = Members(listId).Where(Function(m) m("status") = "subscribed").Count()
            r("segment_text") = ""
        End If
        Return c
    End Function

    Private Function Stamp(d As Date) As String
        Return d.ToString("yyyy-MM-dd'T'HH:mm:ss'+00:00'", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function Hash(s As String) As String
        Using h = MD5.Create()
            Return String.Concat(h.ComputeHash(Encoding.UTF8.GetBytes(s)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

End Module
