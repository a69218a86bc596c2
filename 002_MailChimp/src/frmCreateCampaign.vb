''' <summary>
''' Lets the user build a MailChimp campaign, either new from a template or cloned from an existing
''' one, aimed at a segment made from contacts picked on the main form, and optionally schedule or
''' send it. On load the form binds its combos to copies of frmMain's dataset tables and collects
''' the target emails into aListEmail. The radio handlers switch the clone and new group boxes and
''' refresh the archive preview. CreaClonaCampagna validates and confirms, creates the segment,
''' creates or clones the campaign, reloads tblCampaign and schedules it. btnCreaInvia_Click then
''' sends the campaign using the ID it returns, and reads mblCancelled to tell a user cancel from a
''' failure.
''' </summary>
Public Class frmCreateCampaign
    ''' <summary>
    ''' Becomes True after the first DocumentCompleted, so the zoom command runs only once for the
    ''' form's lifetime and later navigations skip it.
    ''' </summary>
    Dim mblHasSetZoom As Boolean = False
    ''' <summary>
    ''' Filled once in Load. CreaClonaCampagna refuses to continue when it is empty, and its entries
    ''' become the members of the new segment.
    ''' </summary>
    Dim aListEmail As New List(Of String)
    ''' <summary>
    ''' Set only when the user answers No to a confirmation, so btnCreaInvia_Click can stay silent
    ''' on a cancel instead of reporting an error.
    ''' </summary>
    Dim mblCancelled As Boolean = False
    Private Sub btnCrea_Click(sender As Object, e As EventArgs) Handles btnCrea.Click
        ' The campaign ID and the Boolean result are ignored here. ShowSuccessMsg keeps its
        ' default True, so the success box is shown.
        CreaClonaCampagna(pCampaignID:=Nothing)
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        ' Setting DialogResult before Close lets a caller that opened this form as a dialog read
        ' Cancel.
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub frmCreateCampaign_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "TO.M.M.YS. - MailChimp"

        SetDataSourceCampaign()

        '### Templates
        '###################################################
        Dim viewCustomTemplateList As New DataView(frmMain.MailChimpDataSet.Tables("tblTemplate"), "", "Name Asc", DataViewRowState.CurrentRows)
        Dim dtCustomTemplateList As New DataTable

        ' ToTable copies the sorted view into a separate table, so the combo shows a snapshot of
        ' tblTemplate taken at load time.
        dtCustomTemplateList = viewCustomTemplateList.ToTable()

        cmbTemplateList.DataSource = dtCustomTemplateList
        cmbTemplateList.DisplayMember = "Name"

        '### Scheduling
        '###################################################
        dtpScheduleNewCampaign.Value = Today()
        ' Both schedule pickers start at today and the spinners at the current hour and minute. A
        ' schedule is only built later when the picker's own checkbox is checked.
        dtpScheduleClonedCampaign.Value = Today()
        hScheduleNewCampaign.Value = Hour(Now())
        hScheduleClonedCampaign.Value = Hour(Now())
        mScheduleNewCampaign.Value = Minute(Now())
        mScheduleClonedCampaign.Value = Minute(Now())

        '### Contacts
        '###################################################
        aListEmail.Clear()
        ' A row counts as a target when the value in cell index 1 is False, and its cell index 5
        ' value is taken as the email. Both positions are fixed, so reordering the grid's columns
        ' changes which values are read.
        For Each row In frmMain.dgvTommysContactsList.Rows
            If row.Cells(1).Value = False Then
                aListEmail.Add(row.Cells(5).Value)
            End If
        Next
        ' The count is shown next to the campaign and is also the size of the segment that will be
        ' created.
        Me.lblCampaignSubscribers.Text = aListEmail.Count
    End Sub

    Private Sub opCloneCampaign_CheckedChanged(sender As Object, e As EventArgs) Handles opCloneCampaign.CheckedChanged
        ' Both radio handlers fire when one button unchecks the other, so only the newly checked
        ' branch does any work.
        If opCloneCampaign.Checked Then
            opNewCampaign.Checked = False
            gbCloneCampaign.Enabled = True
            gbNewCampaign.Enabled = False
            ' The preview is refreshed on entering clone mode because combo changes are ignored
            ' while new mode is active.
            ShowDetailCampaign()
        End If
    End Sub

    Private Sub opNewCampaign_CheckedChanged(sender As Object, e As EventArgs) Handles opNewCampaign.CheckedChanged
        If opNewCampaign.Checked Then
            opCloneCampaign.Checked = False
            gbNewCampaign.Enabled = True
            gbCloneCampaign.Enabled = False
        End If
    End Sub
    Private Sub ShowDetailCampaign()
        Try
            If cmbCampaignList.Items.Count > 0 Then
                Dim drv As DataRowView = Me.cmbCampaignList.SelectedItem
                ' Proposed clone name is the source ID, an underscore, a 12-digit yyMMddhhmmss
                ' timestamp and "_CLONE". For ID "abc" this gives "abc_" plus those digits plus
                ' "_CLONE". SetDataSourceCampaign filters out titles with this suffix.
                txtCampaignCloneName.Text = drv.Item("ID").ToString & "_" & Format(Now(), "yyMMddhhmmss") & "_CLONE"
                ' Loads the campaign's ArchiveUrl into the browser. Disabling the control leaves
                ' the page visible but not interactive.
                wbCampaign.Navigate(New Uri(drv.Item("ArchiveUrl").ToString))
                wbCampaign.Enabled = False
            Else
                ' With no campaigns listed there is nothing to preview, so the campaign picture
                ' box is cleared instead.
                Me.pbCampaign.ImageLocation = Nothing
            End If

        Catch ex As Exception
            ' Failures such as a missing selection or a malformed URL are logged instead of
            ' escaping the event handler.
            GenerateErrorLog(ex, False, False)
        End Try
    End Sub

    Private Sub cmbCampaignList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCampaignList.SelectedIndexChanged
        ' Selection changes made while in new mode do not trigger a page load.
        If opCloneCampaign.Checked Then
            ShowDetailCampaign()
        End If
    End Sub

    Private Sub cmbTemplateList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTemplateList.SelectedIndexChanged
        If cmbTemplateList.Items.Count > 0 Then
            Dim drv As DataRowView = Me.cmbTemplateList.SelectedItem

            ' The Thumbnail column of the selected template row becomes the picture box's
            ' ImageLocation.
            Me.pbTemplate.ImageLocation = drv.Item("Thumbnail").ToString
        End If
    End Sub

    Private Sub wbCampaign_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles wbCampaign.DocumentCompleted
        ' Customize zoom level as required. There may be a slight temporary display artifact...
        Const OLECMDID_OPTICAL_ZOOM As Integer = 63
        Const OLECMDEXECOPT_DONTPROMPTUSER As Integer = 2
        Const OLE_OPTICAL_ZOOM As Integer = 30

        ' Sends the optical-zoom OLE command to the underlying browser without prompting, passing
        ' 30 as the zoom argument.
        If Not mblHasSetZoom Then
            Me.wbCampaign.ActiveXInstance.ExecWB(OLECMDID_OPTICAL_ZOOM,
                                              OLECMDEXECOPT_DONTPROMPTUSER,
                                              OLE_OPTICAL_ZOOM)

            mblHasSetZoom = True
        End If
    End Sub

    ''' <summary>
    ''' Looks up a contact in tblContact by email and list ID. When a matching row has a status,
    ''' that status is converted with GetContactStatusID into pStatusIfExist and the function
    ''' returns True.
    ''' </summary>
    Private Function ExistSubscriber(ListID As String, pEmail As String, ByRef pStatusIfExist As Integer) As Boolean
        Dim blnExist As Boolean = False
        Dim dtData As DataTable
        Dim aRows() As DataRow

        dtData = frmMain.MailChimpDataSet.Tables("tblContact")

        Dim strFilter As String
        Dim strStatus As String = Nothing
        ' Single quotes are doubled so the values stay literals inside the Select filter
        ' expression. For example, O'Brien becomes 'O''Brien'.
        strFilter = "EmailAddress = '" & Replace(pEmail, "'", "''") & "' AND ListId = '" & Replace(ListID, "'", "''") & "'"

        aRows = dtData.Select(strFilter)

        ' With no matches GetUpperBound(0) is -1 and the loop does not run. With several matches,
        ' the status in column index 7 of the last row wins.
        For i = 0 To aRows.GetUpperBound(0)
            strStatus = aRows(i).Item(7)
        Next

        ' In VB a string compared to Nothing also equals "", so an empty status is treated the
        ' same as no match.
        If strStatus <> Nothing Then
            pStatusIfExist = GetContactStatusID(strStatus)
            blnExist = True
        End If

        Return blnExist
    End Function

    ''' <summary>
    ''' Empties tblCampaign, then rebuilds it from GetCampaigns, splitting each string on "&lt;&gt;"
    ''' into positional fields 0 through 21. Position order must match the order in which the
    ''' GetCampaigns output is written. If an exception occurs mid-loop, the rows added so far stay
    ''' in the table.
    ''' </summary>
    Private Sub LoadCampaignListTable()
        Try
            Dim alCampaigns As List(Of String) = Nothing
            Dim aCampaignsDetailRow() As String = Nothing
            Dim drNewRow As DataRow

            frmMain.MailChimpDataSet.Tables("tblCampaign").Clear()
            alCampaigns = GetCampaigns()
            If alCampaigns.Count > 0 Then
                For Each strCampaignDetails As String In alCampaigns
                    'ID
                    aCampaignsDetailRow = Split(strCampaignDetails, "<>")
                    ' A string with fewer than 22 fields raises an index error here or below,
                    ' which the Catch logs.
                    drNewRow = frmMain.MailChimpDataSet.Tables("tblCampaign").NewRow
                    drNewRow("ID") = aCampaignsDetailRow(0)
                    'ArchiveUrl
                    drNewRow("ArchiveUrl") = aCampaignsDetailRow(1)
                    'LongArchiveUrl
                    drNewRow("LongArchiveUrl") = aCampaignsDetailRow(2)
                    'CreateTime
                    drNewRow("CreateTime") = aCampaignsDetailRow(3)
                    'List
                    'ListId
                    drNewRow("ListId") = aCampaignsDetailRow(4)
                    'ListIsActive
                    drNewRow("ListIsActive") = aCampaignsDetailRow(5)
                    'ListName
                    drNewRow("ListName") = aCampaignsDetailRow(6)
                    'Recipients
                    'RecipientCount
                    drNewRow("RecipientCount") = aCampaignsDetailRow(7)
                    'SendTime
                    If aCampaignsDetailRow(8) <> Nothing Then
                        ' An empty send time compares equal to Nothing, so unsent campaigns store
                        ' DBNull rather than "".
                        drNewRow("SendTime") = aCampaignsDetailRow(8)
                    Else
                        drNewRow("SendTime") = System.DBNull.Value
                    End If
                    'Settings
                    'FromName
                    drNewRow("FromName") = aCampaignsDetailRow(9)
                    'PreviewText
                    drNewRow("PreviewText") = aCampaignsDetailRow(10)
                    'ReplyTo
                    drNewRow("ReplyTo") = aCampaignsDetailRow(11)
                    'SubjectLine
                    drNewRow("SubjectLine") = aCampaignsDetailRow(12)
                    'TemplateId
                    drNewRow("TemplateId") = aCampaignsDetailRow(13)
                    'TemplateThumbnail
                    If drNewRow("TemplateId") <> Nothing And drNewRow("TemplateId") <> "0" Then
                        ' A thumbnail is looked up only for a non-empty TemplateId other than "0".
                        drNewRow("TemplateThumbnail") = GetTemplatesThumbnail(drNewRow("TemplateId"))
                    End If
                    'Title
                    drNewRow("Title") = aCampaignsDetailRow(14)
                    'Status
                    drNewRow("Status") = GetCampaignStatusDescription(aCampaignsDetailRow(15))
                    ' Fallback for a blank title: use the subject line, else "Untitled". For
                    ' example, Title "" with SubjectLine "Promo" becomes "Promo".
                    If drNewRow("Title") = Nothing Then
                        If drNewRow("SubjectLine") = Nothing Then
                            drNewRow("Title") = "Untitled"
                        Else
                            drNewRow("Title") = drNewRow("SubjectLine")
                        End If
                    End If
                    'Segment
                    'SegmentID
                    drNewRow("SegmentID") = aCampaignsDetailRow(16)
                    'SegmentText
                    drNewRow("SegmentText") = aCampaignsDetailRow(17)
                    'Summary
                    'Clicks
                    drNewRow("Clicks") = aCampaignsDetailRow(18)
                    'ClickRate
                    drNewRow("ClickRate") = aCampaignsDetailRow(19)
                    'Opens
                    drNewRow("Opens") = aCampaignsDetailRow(20)
                    'OpenRate
                    drNewRow("OpenRate") = aCampaignsDetailRow(21)

                    ' The row is added only after every column is set, so rows are complete or
                    ' absent.
                    frmMain.MailChimpDataSet.Tables("tblCampaign").Rows.Add(drNewRow)
                Next
            End If


        Catch ex As Exception
            ' Unlike ShowDetailCampaign, this passes True as the second GenerateErrorLog argument.
            GenerateErrorLog(ex, True, False)
        End Try
    End Sub
    ''' <summary>
    ''' Rebinds the campaign combo to a Title-sorted copy of tblCampaign that leaves out titles
    ''' ending in _CLONE or _AUTOCOM. Called on load and after each creation so the combo reflects
    ''' the reloaded table. In DataView LIKE only % and * are wildcards, so the underscore is
    ''' matched literally.
    ''' </summary>
    Private Sub SetDataSourceCampaign()


        Dim viewCampaignList As New DataView(frmMain.MailChimpDataSet.Tables("tblCampaign"), "(Title NOT LIKE '%_CLONE') AND (Title NOT LIKE '%_AUTOCOM')", "Title Asc", DataViewRowState.CurrentRows)
        Dim dtCampaignList As New DataTable

        dtCampaignList = viewCampaignList.ToTable()

        cmbCampaignList.DataSource = dtCampaignList
        cmbCampaignList.DisplayMember = "Title"
    End Sub
    ''' <summary>
    ''' Returns True when the campaign was created, and also when only the scheduling step failed
    ''' (blnForceSuccess), and pCampaignID then gets the new ID; every other exception path sets it
    ''' to Nothing.
    ''' </summary>
    Private Function CreaClonaCampagna(ByRef pCampaignID As String, Optional ShowSuccessMsg As Boolean = True) As Boolean
        ' Always True here, so every caught error goes to GenerateErrorLog with that flag on.
        Dim ShowErrorMessage As Boolean = True
        Dim blnMsgSuccessfullyDone As Boolean = False
        Dim blnForceSuccess As Boolean = False
        ' Reset on each call so a cancel from an earlier attempt is not carried over.
        mblCancelled = False
        Try
            Dim FrmTitle As String = My.Application.Info.Title.ToString
            ' The audience comes from frmMain's audience combo. With nothing selected this line
            ' throws, and the Catch logs it.
            Dim strListID As String = frmMain.cmbAudienceList.SelectedItem.Item("ID").ToString
            Dim intSegmentID As Integer = 0
            Dim strNewCampaignID As String = Nothing
            Dim strCampaignNameToUse As String = Nothing
            ' A Date set to Nothing holds its default value, and it keeps that value unless the
            ' matching schedule picker is checked. IsDateNothing then decides whether scheduling
            ' runs.
            Dim dNewCampaignScheduleStart As Date = Nothing
            Dim strOriginalCampaignID As String = Nothing
            Dim intTemplateID As Integer = 0
            Dim strOriginalCampaignName As String = Nothing

            Dim drv As DataRowView
            Cursor.Current = Cursors.WaitCursor
            ' Select Case True runs the first Case whose radio is checked. If neither is checked,
            ' nothing here runs and the second Select reaches Case Else.
            Select Case True
                'Nuova campagna
                Case opNewCampaign.Checked

                    drv = Me.cmbTemplateList.SelectedItem

                    ' Each empty Then leaves only the Else, which throws. Checks run in order:
                    ' name, from name, from email, subject, template. The first failure ends the
                    ' attempt through the Catch.
                    If Not IsNullOrWhiteSpaceOrEmpty(txtCampaignName.Text) Then
                    Else
                        Throw New ArgumentException("Nessun nome specificato per la nuova Campagna. Impossibile procedere.")
                    End If

                    If Not IsNullOrWhiteSpaceOrEmpty(Me.txtCampaignFromName.Text) Then
                    Else
                        Throw New ArgumentException("[Da:(Nome)] Nessun valore specificato. Impossibile procedere.")
                    End If
                    If Not IsNullOrWhiteSpaceOrEmpty(Me.txtCampaignFromEmail.Text) Then
                    Else
                        Throw New ArgumentException("[Da:(Email)] Nessun valore specificato. Impossibile procedere.")
                    End If

                    If Not IsNullOrWhiteSpaceOrEmpty(txtCampaignSubject.Text) Then
                    Else
                        Throw New ArgumentException("Nessun Oggetto specificato per la Campagna. Impossibile procedere.")
                    End If

                    If Not IsNothing(drv) Then
                        intTemplateID = drv.Item("ID")
                    Else
                        Throw New ArgumentException("Nessun modello specificato. Impossibile procedere.")
                    End If

                    ' Answering No sets mblCancelled and leaves before any segment or campaign is
                    ' created.
                    If MsgBox("Creare la campagna <" & txtCampaignName.Text & ">?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, FrmTitle) = MsgBoxResult.No Then
                        mblCancelled = True
                        Exit Function
                    Else
                        ' Only the segment gets the "_SEGM" plus timestamp name. The campaign
                        ' itself is created with the plain text box name.
                        strCampaignNameToUse = txtCampaignName.Text & "_SEGM" & Format(Now(), "yyMMddhhmmss")
                    End If
                    'Clona Campagna
                Case opCloneCampaign.Checked
                    If Not IsNullOrWhiteSpaceOrEmpty(txtCampaignCloneName.Text) Then
                    Else
                        Throw New ArgumentException("Nessun nome specificato per la nuova Campagna. Impossibile procedere.")
                    End If

                    ' The ID and Title of the selected source campaign are read here. Title is
                    ' used in the confirmation and success messages.
                    drv = Me.cmbCampaignList.SelectedItem

                    strOriginalCampaignID = drv.Item("ID")
                    strOriginalCampaignName = drv.Item("Title")

                    If MsgBox("Clonare la Campagna <" & strOriginalCampaignName & ">?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, FrmTitle) = MsgBoxResult.No Then
                        mblCancelled = True
                        Exit Function
                    Else
                        strCampaignNameToUse = txtCampaignCloneName.Text & "_SEGM" & Format(Now(), "yyMMddhhmmss")
                    End If
            End Select

            ' The segment is built before any campaign is created, so an empty contact list stops
            ' the attempt without creating anything.
            If aListEmail.Count > 0 Then
                intSegmentID = NewSegment(strListID, strCampaignNameToUse, aListEmail)
            Else
                Throw New ArgumentException("Nessun contatto selezionato per la nuova Campagna. Impossibile procedere.")
            End If
            ' A segment ID of 0 is treated as failure to create the segment.
            If intSegmentID = 0 Then
                Throw New ArgumentException("Errore nella creazione del segmento per la nuova Campagna. Impossibile procedere.")
            End If

            Select Case True
                Case opNewCampaign.Checked
                    ' The new campaign is tied to the chosen template and the segment just made.
                    strNewCampaignID = NewCampaign(strListID, txtCampaignName.Text, txtCampaignFromName.Text, txtCampaignFromEmail.Text, txtCampaignSubject.Text, txtCampaignPreviewText.Text, intTemplateID, intSegmentID)
                    If IsNullOrWhiteSpaceOrEmpty(strNewCampaignID) Then
                        Throw New ArgumentException("Errore nella creazione della nuova Campagna. Impossibile procedere.")
                    Else
                        ' Set as soon as an ID exists, so it is already True if scheduling fails
                        ' later.
                        CreateCampaignWithSuccess = True
                    End If
                    ' Reload and rebind so the new campaign appears in the campaign combo before
                    ' scheduling is attempted.
                    LoadCampaignListTable()
                    SetDataSourceCampaign()

                    If Me.dtpScheduleNewCampaign.Checked Then
                        ' Combines the picker's date with the hour and minute spinners, with
                        ' seconds set to 0.
                        dNewCampaignScheduleStart = New Date(Me.dtpScheduleNewCampaign.Value.Year, Me.dtpScheduleNewCampaign.Value.Month, Me.dtpScheduleNewCampaign.Value.Day, Convert.ToInt32(Me.hScheduleNewCampaign.Value), Convert.ToInt32(Me.mScheduleNewCampaign.Value), 0)
                    End If

                    If Not IsDateNothing(dNewCampaignScheduleStart) Then
                        ' On a scheduling failure the campaign already exists. The ID is stored
                        ' and blnForceSuccess is set before throwing, so the Catch keeps the ID
                        ' and the function still returns True.
                        If ScheduleCampaign(strNewCampaignID, dNewCampaignScheduleStart) = False Then
                            blnForceSuccess = True
                            pCampaignID = strNewCampaignID
                            Throw New ArgumentException("Errore nella modifica della programmazione di invio della Campagna." &
                                                        vbCrLf & "La Campagna <" & txtCampaignName.Text & "> è stata comunque creata.")
                        End If
                    End If

                    If ShowSuccessMsg Then
                        MsgBox("Campagna <" & txtCampaignName.Text & "> creata con successo!", MsgBoxStyle.Information, FrmTitle)
                    End If
                Case opCloneCampaign.Checked
                    ' The clone copies the source campaign by its ID and is tied to the new
                    ' segment and the chosen list.
                    strNewCampaignID = CloneCampaign(strOriginalCampaignID, strListID, txtCampaignCloneName.Text, intSegmentID)
                    If IsNullOrWhiteSpaceOrEmpty(strNewCampaignID) Then
                        Throw New ArgumentException("Errore nella clonazione della Campagna selezionata. Impossibile procedere.")
                    Else
                        CreateCampaignWithSuccess = True
                    End If
                    LoadCampaignListTable()
                    SetDataSourceCampaign()
                    If Me.dtpScheduleClonedCampaign.Checked Then
                        dNewCampaignScheduleStart = New Date(Me.dtpScheduleClonedCampaign.Value.Year, Me.dtpScheduleClonedCampaign.Value.Month, Me.dtpScheduleClonedCampaign.Value.Day, Convert.ToInt32(Me.hScheduleClonedCampaign.Value), Convert.ToInt32(Me.mScheduleClonedCampaign.Value), 0)
                    End If

                    If Not IsDateNothing(dNewCampaignScheduleStart) Then
                        If ScheduleCampaign(strNewCampaignID, dNewCampaignScheduleStart) = False Then
                            blnForceSuccess = True
                            pCampaignID = strNewCampaignID
                            Throw New ArgumentException("Errore nella modifica della programmazione di invio della Campagna." &
                                                        vbCrLf & "La Campagna <" & txtCampaignCloneName.Text & "> è stata comunque creata.")
                        End If
                    End If

                    If ShowSuccessMsg Then
                        ' The success text names the source campaign, not the clone's name.
                        MsgBox("Campagna <" & strOriginalCampaignName & "> clonata con successo!", MsgBoxStyle.Information, FrmTitle)
                    End If
                Case Else
                    Throw New ArgumentException("Errore non previsto.")
            End Select

            ' Reached only when no exception was raised; this is the normal success path, and the
            ' ID is returned through the ByRef argument.
            CreateCampaignWithSuccess = True
            blnMsgSuccessfullyDone = True
            pCampaignID = strNewCampaignID

        Catch ex As Exception
            blnMsgSuccessfullyDone = False
            ' The forced-success path keeps pCampaignID and a True result. Every other failure
            ' clears the ID.
            If blnForceSuccess = True Then
                blnMsgSuccessfullyDone = True
            Else
                pCampaignID = Nothing
            End If
            ' The error is logged and shown even when the result is forced True, so a scheduling
            ' failure still reports its message.
            GenerateErrorLog(ex, ShowErrorMessage, False)
        Finally
            ' The result is assigned in Finally, so the Exit Function paths after a "No" answer
            ' also end up here and return False, with mblCancelled set.
            CreaClonaCampagna = blnMsgSuccessfullyDone
            Cursor.Current = Cursors.Default
        End Try
    End Function

    ''' <summary>
    ''' Creates or clones without the success box, then sends the campaign using the ID returned
    ''' ByRef. A True return after a scheduling failure still leads to a send.
    ''' </summary>
    Private Sub btnCreaInvia_Click(sender As Object, e As EventArgs) Handles btnCreaInvia.Click
        Try
            Dim pCampaignID As String = Nothing
            Dim FrmTitle As String = My.Application.Info.Title.ToString
            If CreaClonaCampagna(pCampaignID, False) = True Then

                If SendCampaign(pCampaignID) = True Then
                    MsgBox("Campagna creata ed inviata con successo!", MsgBoxStyle.Information, FrmTitle)
                    ' tblCampaign is reloaded only after a successful send.
                    LoadCampaignListTable()
                Else
                    Throw New ArgumentException("Si sono verificati errori nell'invio della campagna. La Campagna è stata comunque creata con successo.")
                End If
            ElseIf Not mblCancelled Then
                Throw New ArgumentException("Errore nella creazione della Campagna selezionata. Consultare il file di log per maggiori informazioni.")
            End If

        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
        End Try
    End Sub
End Class
