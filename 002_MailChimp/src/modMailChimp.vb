Imports System.Configuration
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Every MailChimp request goes through CallApi, JsonField reads nested fields from its parsed
''' replies, and GetAll pages through collections. The Get functions flatten each item into one
''' "&lt;&gt;"-separated string for frmMain. The campaign actions log failures through
''' GenerateErrorLog and report them as False, 0 or Nothing.
''' </summary>
Module modMailChimp

    'ESITO DELLE FINESTRE DI CREAZIONE E MODIFICA (letti da frmMain alla chiusura)
    Public CreateCampaignWithSuccess As Boolean = False
    ''' <summary>
    ''' Set by the create and edit dialogs and read by frmMain after ShowDialog returns. frmMain
    ''' resets them before each show.
    ''' </summary>
    Public EditCampaignWithSuccess As Boolean = False

    ''' <summary>
    ''' Chiamata all'API MailChimp v3. Base URL e API key sono letti da App.config (appSettings
    ''' MailChimpBaseUrl, MailChimpApiKey); l'autenticazione è HTTP Basic con la API key come password.
    ''' Un errore HTTP solleva WebException.
    ''' </summary>
    Private Function CallApi(ByVal pMethod As String, ByVal pPath As String, Optional ByVal pBody As Object = Nothing) As Dictionary(Of String, Object)
        ' Both settings are read from the config on every call, and nothing in this module keeps
        ' them between calls.
        Dim MyAppConfig As AppSettingsReader = New AppSettingsReader()
        Dim BaseUrl As String = MyAppConfig.GetValue("MailChimpBaseUrl", GetType(System.String))
        Dim ApiKey As String = MyAppConfig.GetValue("MailChimpApiKey", GetType(System.String))
        Dim js As JavaScriptSerializer = New JavaScriptSerializer()
        ' TrimEnd lets the configured base URL end with or without a slash. Every pPath passed in
        ' this module starts with one.
        Dim req As HttpWebRequest = WebRequest.Create(BaseUrl.TrimEnd("/"c) & pPath)
        req.Method = pMethod
        ' The user part is a fixed placeholder and the key is the password. With key K, the header
        ' is "Basic " followed by the Base64 of "anystring:K".
        req.Headers("Authorization") = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes("anystring:" & ApiKey))
        If pBody IsNot Nothing Then
            ' The body object is serialized to JSON here, so nested dictionaries and lists become
            ' JSON objects and arrays.
            Dim ReqJson As Byte() = Encoding.UTF8.GetBytes(js.Serialize(pBody))
            req.ContentType = "application/json"
            Using s = req.GetRequestStream()
                s.Write(ReqJson, 0, ReqJson.Length)
            End Using
        ElseIf pMethod <> "GET" Then
            req.ContentLength = 0
        End If
        Using resp = req.GetResponse(), sr As New IO.StreamReader(resp.GetResponseStream())
            Dim sJSON As String = sr.ReadToEnd()
            ' An empty reply body becomes an empty dictionary, so a bodiless success needs no
            ' parsing.
            If IsNullOrWhiteSpaceOrEmpty(sJSON) Then Return New Dictionary(Of String, Object)
            ' Nested JSON objects come back as Dictionary(Of String, Object). JsonField and the
            ' settings cast in CloneCampaign depend on that shape.
            Return js.Deserialize(Of Dictionary(Of String, Object))(sJSON)
        End Using
    End Function

    ''' <summary>
    ''' Valore di un campo annidato ("recipients.list_id"); stringa vuota se manca o è null.
    ''' </summary>
    Private Function JsonField(ByVal pObj As Dictionary(Of String, Object), ByVal pPath As String) As String
        Dim o As Object = pObj
        ' The path is walked one key per dotted segment, so
        ' "recipients.segment_opts.saved_segment_id" goes three levels down.
        For Each k In Split(pPath, ".")
            ' A missing key or a null parent at any level gives "" instead of throwing, so every
            ' flattened row keeps its field count.
            If o Is Nothing OrElse Not o.ContainsKey(k) Then Return ""
            o = o(k)
        Next
        If o Is Nothing Then Return ""
        ' The invariant culture keeps "." in numbers, so a click_rate of 0.25 reads "0.25" on any
        ' machine locale.
        Return Convert.ToString(o, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Legge tutte le pagine di una collezione (campaigns, lists, members, templates).
    ''' </summary>
    Private Function GetAll(ByVal pPath As String, ByVal pCollection As String) As List(Of Dictionary(Of String, Object))
        Dim aItems As New List(Of Dictionary(Of String, Object))
        Dim Total As Integer
        Do
            ' Each request adds count=100 and an offset equal to the items already read. The query
            ' starts with "?" unless pPath already has one. With 250 items, the offsets are 0, 100
            ' and 200.
            Dim root = CallApi("GET", pPath & If(InStr(pPath, "?") > 0, "&", "?") & "count=100&offset=" & aItems.Count)
            ' total_items is reread from every page, so the loop follows the latest count the
            ' server reports.
            Total = root("total_items")
            For Each item In root(pCollection)
                aItems.Add(item)
            Next
            ' An empty page ends the loop even if fewer than Total items arrived, so a shrinking
            ' collection cannot keep it running.
            If root(pCollection).Count = 0 Then Exit Do
        Loop While aItems.Count < Total
        Return aItems
    End Function

    Public Function IsDateNothing(ByVal pDate As Date) As Boolean
        ' Nothing for a Date is its default value, so only an unset date gives True.
        Return pDate = Nothing
    End Function

    ''' <summary>
    ''' Any status outside the five listed maps to 0.
    ''' </summary>
    Public Function GetContactStatusID(ByVal pStatus As String) As Integer
        Select Case pStatus
            Case "subscribed" : Return 1
            Case "unsubscribed" : Return 2
            Case "cleaned" : Return 3
            Case "pending" : Return 4
            Case "transactional" : Return 5
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' An unknown status is returned unchanged, so the grid still shows something for it.
    ''' </summary>
    Public Function GetCampaignStatusDescription(ByVal pStatus As String) As String
        Select Case pStatus
            Case "save" : Return "Bozza"
            Case "paused" : Return "In pausa"
            Case "schedule" : Return "Programmata"
            Case "sending" : Return "In invio"
            Case "sent" : Return "Inviata"
            Case Else : Return pStatus
        End Select
    End Function

    ''' <summary>
    ''' Campagne dell'account: 22 campi per riga separati da "&lt;&gt;" (vedi frmCreateCampaign.LoadCampaignListTable).
    ''' </summary>
    Public Function GetCampaigns() As List(Of String)
        ' This order defines the 22 positions that frmMain's CampaignFields reads, and index 15 is
        ' status. Adding or moving a field means changing both lists together.
        Dim aFields() As String = {"id", "archive_url", "long_archive_url", "create_time", "recipients.list_id", "recipients.list_is_active",
                                   "recipients.list_name", "recipients.recipient_count", "send_time", "settings.from_name", "settings.preview_text",
                                   "settings.reply_to", "settings.subject_line", "settings.template_id", "settings.title", "status",
                                   "recipients.segment_opts.saved_segment_id", "recipients.segment_text", "report_summary.clicks",
                                   "report_summary.click_rate", "report_summary.opens", "report_summary.open_rate"}
        Try
            Dim alCampaigns As New List(Of String)
            For Each c In GetAll("/campaigns", "campaigns")
                ' Each field becomes a string, or "" when absent, and the fields are joined in
                ' aFields order.
                alCampaigns.Add(Join(aFields.Select(Function(f) JsonField(c, f)).ToArray(), "<>"))
            Next
            Return alCampaigns
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
            ' On any failure, the caller gets Nothing rather than an empty list.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Audience dell'account: "id&lt;&gt;nome".
    ''' </summary>
    Public Function GetAudiences() As List(Of String)
        ' Unlike GetCampaigns, this function and the next two let an API error propagate to the
        ' caller.
        Return GetAll("/lists", "lists").Select(Function(l) JsonField(l, "id") & "<>" & JsonField(l, "name")).ToList()
    End Function

    ''' <summary>
    ''' Contatti di un'audience: "id&lt;&gt;nome&lt;&gt;cognome&lt;&gt;email&lt;&gt;ultima modifica&lt;&gt;stato".
    ''' </summary>
    Public Function GetMembers(ByVal pListID As String) As List(Of String)
        ' First and last name come from the FNAME and LNAME merge fields. A member without them
        ' gets "" in those two positions.
        Return GetAll("/lists/" & pListID & "/members", "members").Select(Function(m) Join({JsonField(m, "id"), JsonField(m, "merge_fields.FNAME"), JsonField(m, "merge_fields.LNAME"),
                                                                                          JsonField(m, "email_address"), JsonField(m, "last_changed"), JsonField(m, "status")}, "<>")).ToList()
    End Function

    ''' <summary>
    ''' Modelli personali creati: "id&lt;&gt;nome&lt;&gt;thumbnail".
    ''' </summary>
    Public Function GetTemplates() As List(Of String)
        ' Only templates of type user are listed. Because the path already has "?", GetAll appends
        ' its paging with "&".
        Return GetAll("/templates?type=user", "templates").Select(Function(t) JsonField(t, "id") & "<>" & JsonField(t, "name") & "<>" & JsonField(t, "thumbnail")).ToList()
    End Function

    Public Function GetTemplatesThumbnail(ByVal pTemplateID As String) As String
        Try
            ' A single GET of one template. It returns "" when the template has no thumbnail and
            ' Nothing when the call fails.
            Return JsonField(CallApi("GET", "/templates/" & pTemplateID), "thumbnail")
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Crea un segmento statico con gli indirizzi indicati; restituisce il suo ID (0 = errore).
    ''' </summary>
    Public Function NewSegment(ByVal pListID As String, ByVal pName As String, ByVal pEmails As List(Of String)) As Integer
        Try
            ' static_segment carries the address list as a JSON array, so the new segment holds
            ' exactly those addresses.
            Dim body As New Dictionary(Of String, Object) From {{"name", pName}, {"static_segment", pEmails}}
            ' The new segment's id is read from the reply and converted to Integer. Any failure
            ' returns 0.
            Return CallApi("POST", "/lists/" & pListID & "/segments", body)("id")
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
            Return 0
        End Try
    End Function

    Private Function Recipients(ByVal pListID As String, ByVal pSegmentID As Integer) As Dictionary(Of String, Object)
        ' The segment id is nested under segment_opts as saved_segment_id, which is the shape both
        ' NewCampaign and CloneCampaign send.
        Return New Dictionary(Of String, Object) From {{"list_id", pListID}, {"segment_opts", New Dictionary(Of String, Object) From {{"saved_segment_id", pSegmentID}}}}
    End Function

    ''' <summary>
    ''' Crea una campagna regular dal modello, indirizzata al segmento; restituisce il suo ID (Nothing = errore).
    ''' </summary>
    Public Function NewCampaign(ByVal pListID As String, ByVal pTitle As String, ByVal pFromName As String, ByVal pReplyTo As String, ByVal pSubject As String,
                                ByVal pPreviewText As String, ByVal pTemplateID As Integer, ByVal pSegmentID As Integer) As String
        Try
            Dim settings As New Dictionary(Of String, Object) From {{"title", pTitle}, {"from_name", pFromName}, {"reply_to", pReplyTo},
                                                                   {"subject_line", pSubject}, {"preview_text", pPreviewText}, {"template_id", pTemplateID}}
            ' Builds a campaign of type regular tied to the list and segment, with the template id
            ' among its settings.
            Dim body As New Dictionary(Of String, Object) From {{"type", "regular"}, {"recipients", Recipients(pListID, pSegmentID)}, {"settings", settings}}
            Return JsonField(CallApi("POST", "/campaigns", body), "id")
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copia la campagna, poi indirizza la copia al segmento e le dà il nuovo titolo; restituisce l'ID della copia.
    ''' </summary>
    Public Function CloneCampaign(ByVal pOriginalID As String, ByVal pListID As String, ByVal pTitle As String, ByVal pSegmentID As Integer) As String
        Try
            ' Replicate returns the new campaign object. Its settings are reused whole and only
            ' the title changes, so every other setting goes back unchanged in the PATCH.
            Dim copy = CallApi("POST", "/campaigns/" & pOriginalID & "/actions/replicate")
            Dim settings As Dictionary(Of String, Object) = copy("settings")
            settings("title") = pTitle
            Dim body As New Dictionary(Of String, Object) From {{"recipients", Recipients(pListID, pSegmentID)}, {"settings", settings}}
            ' The PATCH targets the copy's id rather than pOriginalID, and the id returned is the
            ' copy's.
            Return JsonField(CallApi("PATCH", "/campaigns/" & JsonField(copy, "id"), body), "id")
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Programma l'invio; pDate è l'ora locale, inviata in UTC (ISO 8601). Una campagna già programmata è prima
    ''' riportata in bozza, perché solo una bozza si programma.
    ''' </summary>
    Public Function ScheduleCampaign(ByVal pCampaignID As String, ByVal pDate As Date) As Boolean
        Try
            ' An extra GET reads the current status first, and only the status "schedule" triggers
            ' the unschedule.
            If JsonField(CallApi("GET", "/campaigns/" & pCampaignID), "status") = "schedule" Then CallApi("POST", "/campaigns/" & pCampaignID & "/actions/unschedule")
            ' The local time is converted to UTC and the offset is written as a literal. So 15:30
            ' local at UTC+2 is sent as 13:30:00+00:00.
            Dim body As New Dictionary(Of String, Object) From {{"schedule_time", pDate.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss'+00:00'")}}
            CallApi("POST", "/campaigns/" & pCampaignID & "/actions/schedule", body)
            Return True
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
            Return False
        End Try
    End Function

    Public Function UnScheduleCampaign(ByVal pCampaignID As String) As Boolean
        Try
            ' No body is passed, so CallApi sends a POST with zero length.
            CallApi("POST", "/campaigns/" & pCampaignID & "/actions/unschedule")
            Return True
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
            Return False
        End Try
    End Function

    Public Function SendCampaign(ByVal pCampaignID As String) As Boolean
        Try
            CallApi("POST", "/campaigns/" & pCampaignID & "/actions/send")
            Return True
        Catch ex As Exception
            GenerateErrorLog(ex, False, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aggiorna titolo, mittente, reply-to, oggetto e testo di anteprima; ShowMessage mostra l'errore all'utente.
    ''' </summary>
    Public Function UpdateCampaign(ByVal pCampaignID As String, ByVal pTitle As String, ByVal pFromName As String, ByVal pReplyTo As String,
                                   ByVal pSubject As String, ByVal pPreviewText As String, ByVal ShowMessage As Boolean) As Boolean
        Try
            Dim settings As New Dictionary(Of String, Object) From {{"title", pTitle}, {"from_name", pFromName}, {"reply_to", pReplyTo},
                                                                   {"subject_line", pSubject}, {"preview_text", pPreviewText}}
            ' Only settings go into the PATCH, so the campaign's recipients and template are left
            ' as they are.
            CallApi("PATCH", "/campaigns/" & pCampaignID, New Dictionary(Of String, Object) From {{"settings", settings}})
            Return True
        Catch ex As Exception
            ' ShowMessage is passed straight on, so the caller decides whether the user sees the
            ' error.
            GenerateErrorLog(ex, ShowMessage, False)
            Return False
        End Try
    End Function

End Module
