''' <summary>
''' Finestra principale: audience, contatti (il segmento delle nuove campagne) e campagne dell'account,
''' letti dall'API MailChimp; apre frmCreateCampaign e frmEditCampaign e ricarica le campagne se hanno avuto esito.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Holds the four tables built in frmMain_Load. The campaign grid, the contact grid and the
    ''' audience combo all bind to these tables, and the field is Friend, so it is visible across
    ''' the assembly.
    ''' </summary>
    Friend MailChimpDataSet As New DataSet("MailChimpDataSet")

    ' Colonne di tblCampaign: la colonna 1 della griglia è l'ID (letto per indice da frmEditCampaign).
    Private ReadOnly CampaignColumns() As String = {"Status", "ID", "Title", "SubjectLine", "FromName", "ReplyTo", "PreviewText", "SendTime", "ArchiveUrl",
        "LongArchiveUrl", "CreateTime", "ListId", "ListIsActive", "ListName", "RecipientCount", "TemplateId", "TemplateThumbnail", "SegmentID",
        "SegmentText", "Clicks", "ClickRate", "Opens", "OpenRate"}
    ' Indice di ogni campo nelle righe di GetCampaigns
    Private ReadOnly CampaignFields() As String = {"ID", "ArchiveUrl", "LongArchiveUrl", "CreateTime", "ListId", "ListIsActive", "ListName", "RecipientCount",
        "SendTime", "FromName", "PreviewText", "ReplyTo", "SubjectLine", "TemplateId", "Title", "Status", "SegmentID", "SegmentText", "Clicks",
        "ClickRate", "Opens", "OpenRate"}

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' The tables are added empty and named. Every later line finds them by these names, so
            ' renaming one here means renaming it everywhere it is looked up.
            For Each t In {"tblAudience", "tblTemplate", "tblContact", "tblCampaign"}
                MailChimpDataSet.Tables.Add(t)
            Next
            ' tblCampaign gets its columns from CampaignColumns, so the grid shows them in that
            ' order, with Status first and ID in column 1.
            For Each c In CampaignColumns
                MailChimpDataSet.Tables("tblCampaign").Columns.Add(c)
            Next
            MailChimpDataSet.Tables("tblAudience").Columns.AddRange({New DataColumn("ID"), New DataColumn("Name")})
            ' ID is typed Integer, so each template id string is converted when its row is added.
            ' A non-numeric id throws, and the Catch then skips the rest of the load.
            MailChimpDataSet.Tables("tblTemplate").Columns.AddRange({New DataColumn("ID", GetType(Integer)), New DataColumn("Name"), New DataColumn("Thumbnail")})
            ' Colonna 1: escludi il contatto dalla campagna; colonna 5: email; colonna 7: stato (ExistSubscriber)
            MailChimpDataSet.Tables("tblContact").Columns.AddRange({New DataColumn("ID"), New DataColumn("Escludi", GetType(Boolean)) With {.DefaultValue = False},
                New DataColumn("FirstName"), New DataColumn("LastName"), New DataColumn("ListId"), New DataColumn("EmailAddress"), New DataColumn("LastChanged"), New DataColumn("Status")})

            For Each s In GetTemplates()
                ' Each "<>"-separated string splits into three values, which fill ID, Name and
                ' Thumbnail by position.
                MailChimpDataSet.Tables("tblTemplate").Rows.Add(Split(s, "<>"))
            Next
            ' Campaigns are loaded before the grid is bound, so the grid receives an already
            ' filled table.
            LoadCampaigns()
            dgvCampaigns.DataSource = MailChimpDataSet.Tables("tblCampaign")
            dgvTommysContactsList.DataSource = MailChimpDataSet.Tables("tblContact")

            For Each s In GetAudiences()
                MailChimpDataSet.Tables("tblAudience").Rows.Add(Split(s, "<>"))
            Next
            cmbAudienceList.DisplayMember = "Name"
            ' DisplayMember is set before DataSource, so the combo shows names from its first
            ' selection. The ID column stays reachable through the bound row.
            cmbAudienceList.DataSource = MailChimpDataSet.Tables("tblAudience")
        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Contatti dell'audience selezionata
    ''' </summary>
    Private Sub cmbAudienceList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbAudienceList.SelectedIndexChanged
        Try
            ' SelectedItem is Nothing while the combo has no rows, for example on an account with
            ' no audiences.
            If cmbAudienceList.SelectedItem Is Nothing Then Exit Sub
            ' SelectedItem is the bound DataRowView, and its ID column gives the list id for
            ' GetMembers.
            Dim strListID As String = cmbAudienceList.SelectedItem.Item("ID").ToString
            ' Clearing first keeps the contacts of the previously selected audience out of the
            ' table.
            MailChimpDataSet.Tables("tblContact").Clear()
            For Each s In GetMembers(strListID)
                Dim f = Split(s, "<>")
                ' GetMembers gives six fields, but the row has eight columns: Escludi starts False
                ' and ListId comes from the selection. So
                ' "id<>first<>last<>email<>changed<>status" becomes the row (id, False, first,
                ' last, listId, email, changed, status).
                MailChimpDataSet.Tables("tblContact").Rows.Add(f(0), False, f(1), f(2), strListID, f(3), f(4), f(5))
            Next
        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        End Try
    End Sub

    Private Sub LoadCampaigns()
        ' Clearing first makes every call a full reload, which is what the two button handlers
        ' need after a successful dialog.
        MailChimpDataSet.Tables("tblCampaign").Clear()
        For Each s In GetCampaigns()
            Dim f = Split(s, "<>")
            Dim drNewRow = MailChimpDataSet.Tables("tblCampaign").NewRow
            ' CampaignFields follows the field order produced by GetCampaigns. An empty field is
            ' skipped, so that column stays DBNull.
            For i = 0 To CampaignFields.Length - 1
                If f(i) <> "" Then drNewRow(CampaignFields(i)) = f(i)
            Next
            ' Index 15 holds the raw status. This line overwrites the copy written by the loop
            ' with its Italian description, so "sent" becomes "Inviata".
            drNewRow("Status") = GetCampaignStatusDescription(f(15))
            MailChimpDataSet.Tables("tblCampaign").Rows.Add(drNewRow)
        Next
    End Sub

    Private Sub btnNewCampaign_Click(sender As Object, e As EventArgs) Handles btnNewCampaign.Click
        ' The flag lives in the module and outlives the dialog, so it is reset before each show.
        ' Only the dialog can set it True.
        CreateCampaignWithSuccess = False
        Using frm As New frmCreateCampaign
            frm.ShowDialog(Me)
        End Using
        If CreateCampaignWithSuccess Then LoadCampaigns()
    End Sub

    Private Sub btnEditCampaign_Click(sender As Object, e As EventArgs) Handles btnEditCampaign.Click
        ' The edit dialog works on the current campaign row, so the handler exits when no row is
        ' current.
        If dgvCampaigns.CurrentRow Is Nothing Then Exit Sub
        EditCampaignWithSuccess = False
        Using frm As New frmEditCampaign
            frm.ShowDialog(Me)
        End Using
        If EditCampaignWithSuccess Then LoadCampaigns()
    End Sub

End Class
