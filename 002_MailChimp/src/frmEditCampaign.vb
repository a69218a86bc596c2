''' <summary>
''' Dialog that edits the campaign in the current row of frmMain.dgvCampaigns, so that grid must
''' have a current row when the form loads or saves.
''' </summary>
Public Class frmEditCampaign

    ''' <summary>
    ''' Nome originale della Campagna <see cref="UpdateCurrentCampaign"/>
    ''' </summary>
    Private OriginalCampaignName As String = Nothing

    ''' <summary>
    ''' Conferma gli aggiornamenti e chiude il form <see cref="UpdateCurrentCampaign"/>
    ''' </summary>
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        ' Conferma gli aggiornamenti
        If Not UpdateCurrentCampaign() Then Exit Sub

        ' Imposta dialog result conferma
        DialogResult = DialogResult.OK

        ' Chiude form
        Me.Close()
    End Sub

    ''' <summary>
    ''' Chiude il form <see cref="UpdateCurrentCampaign"/>
    ''' </summary>
    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        ' Imposta dialog result annullamento
        DialogResult = DialogResult.Cancel

        ' Chiude form
        Me.Close()
    End Sub

    ''' <summary>
    ''' Carica le informazioni da modificare <see cref="UpdateCurrentCampaign"/>
    ''' </summary>
    Private Sub frmEditCampaign_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Titolo
        Me.Text = "ALDELIX - MailChimp> Modifica Campagna"

        ' Carica le informazioni da modificare
        txtCampaignName.Text = frmMain.dgvCampaigns.CurrentRow.Cells("Title").Value.ToString
        txtCampaignFromName.Text = frmMain.dgvCampaigns.CurrentRow.Cells("FromName").Value.ToString
        ' The sender email box is filled from the ReplyTo cell.
        txtCampaignFromEmail.Text = frmMain.dgvCampaigns.CurrentRow.Cells("ReplyTo").Value.ToString
        txtCampaignSubject.Text = frmMain.dgvCampaigns.CurrentRow.Cells("SubjectLine").Value.ToString
        txtCampaignPreviewText.Text = frmMain.dgvCampaigns.CurrentRow.Cells("PreviewText").Value.ToString

        ' Carica la programmazione di invio
        If IsNullOrWhiteSpaceOrEmpty(frmMain.dgvCampaigns.CurrentRow.Cells("SendTime").Value.ToString) = True Then
            ' With no send time, the pickers default to the current date and time but stay
            ' unchecked, so saving without checking the box unschedules the campaign.
            dtpScheduleEditCampaign.Value = Today
            hScheduleEditCampaign.Value = Hour(Now)
            mScheduleEditCampaign.Value = Minute(Now)

            ' Disabilita la data
            dtpScheduleEditCampaign.Checked = False
        Else
            ' Abilita la data
            dtpScheduleEditCampaign.Checked = True

            ' Only the date part of this value is used when saving; the hour and minute come from
            ' the two spinners, and seconds are always saved as 0.
            dtpScheduleEditCampaign.Value = FormatDateTime(frmMain.dgvCampaigns.CurrentRow.Cells("SendTime").Value, DateFormat.GeneralDate)
            hScheduleEditCampaign.Value = Hour(FormatDateTime(frmMain.dgvCampaigns.CurrentRow.Cells("SendTime").Value, DateFormat.ShortTime))
            mScheduleEditCampaign.Value = Minute(FormatDateTime(frmMain.dgvCampaigns.CurrentRow.Cells("SendTime").Value, DateFormat.ShortTime))
        End If

        ' Nome originale
        OriginalCampaignName = txtCampaignName.Text
    End Sub

    ''' <summary>
    ''' Applica eventuali aggiornamenti senza chiudere il form <see cref="UpdateCurrentCampaign"/>
    ''' </summary>
    Private Sub btnApplica_Click(sender As Object, e As EventArgs) Handles btnApplica.Click
        ' Conferma gli aggiornamenti
        Call UpdateCurrentCampaign()
    End Sub

    ''' <summary>
    ''' Applica eventuali aggiornamenti <see cref="OK_Button_Click"/><see cref="btnApplica_Click"/>
    ''' </summary>
    Private Function UpdateCurrentCampaign() As Boolean
        ' Every validation failure is thrown and handled by the single Catch, which logs it, so
        ' nothing is sent until the name, sender name, sender email and subject are all filled.
        ' Preview text may be empty.
        Try
            ' The ID is read by column index 1, unlike the other fields, so reordering the grid
            ' columns changes which value is sent as the ID.
            Dim currentID As String = frmMain.dgvCampaigns.CurrentRow.Cells(1).Value.ToString

            Dim ApplicationName As String = My.Application.Info.Title.ToString

            ' Nothing here is the DateTime default value; it stays so when the date box is
            ' unchecked.
            Dim currentDateTime As DateTime = Nothing

            ' Controlla che sia stato inserito un nome per la Campagna
            If IsNullOrWhiteSpaceOrEmpty(txtCampaignName.Text) Then Throw New ArgumentException("Nessun nome specificato per la Campagna. Impossibile procedere.")

            ' Controlla che sia stato inserito un valore per [Da:(Nome)] della Campagna
            If IsNullOrWhiteSpaceOrEmpty(txtCampaignFromName.Text) Then Throw New ArgumentException("[Da:(Nome)] Nessun valore specificato. Impossibile procedere.")

            ' Controlla che sia stato inserito un valore per [Da:(Email)] della Campagna
            If IsNullOrWhiteSpaceOrEmpty(txtCampaignFromEmail.Text) Then Throw New ArgumentException("[Da:(Email)] Nessun valore specificato. Impossibile procedere.")

            ' Controlla che sia stato inserito un oggetto per la Campagna
            If IsNullOrWhiteSpaceOrEmpty(txtCampaignSubject.Text) Then Throw New ArgumentException("Nessun Oggetto specificato per la Campagna. Impossibile procedere.")

            ' Conferma Aggiornamento
            Select Case MsgBox("Aggiornare con le seguenti informazioni la Campagna <" & OriginalCampaignName & ">?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, ApplicationName)
                ' Answering No leaves before any service call, so nothing is sent or logged.
                Case MsgBoxResult.No : Exit Function
            End Select

            ' Data e ora di programmazione
            If dtpScheduleEditCampaign.Checked Then currentDateTime = New DateTime(dtpScheduleEditCampaign.Value.Year, dtpScheduleEditCampaign.Value.Month, dtpScheduleEditCampaign.Value.Day, hScheduleEditCampaign.Value, mScheduleEditCampaign.Value, 0)

            ' Modifica Campagna
            If UpdateCampaign(currentID, txtCampaignName.Text, txtCampaignFromName.Text, txtCampaignFromEmail.Text, txtCampaignSubject.Text, txtCampaignPreviewText.Text, False) = False Then Throw New ArgumentException("Errore nella modifica della Campagna. Impossibile procedere.")

            ' Programmazione di invio...
            If IsDateNothing(currentDateTime) = False Then
                ' The campaign fields are already saved at this point and are not rolled back if
                ' scheduling fails.
                If ScheduleCampaign(currentID, currentDateTime) = False Then Throw New ArgumentException("Errore nella modifica della programmazione di invio della Campagna." & vbCrLf & "La Campagna <" & OriginalCampaignName & "> è stata comunque aggiornata con le altre informazioni.")
            Else
                If UnScheduleCampaign(currentID) = False Then Throw New ArgumentException("Errore nella eliminazione della programmazione di invio della Campagna." & vbCrLf & "La Campagna <" & OriginalCampaignName & "> è stata comunque aggiornata con le altre informazioni.")
            End If

            ' completate...
            MsgBox("Campagna <" & OriginalCampaignName & "> modificata con successo!", MsgBoxStyle.Information, ApplicationName)
            ' Reached only when the update and the scheduling step both succeed.
            EditCampaignWithSuccess = True
            UpdateCurrentCampaign = True
        Catch ex As Exception : Call GenerateErrorLog(ex, True, False)
        End Try
    End Function

End Class
