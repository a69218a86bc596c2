<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmbAudienceList = New System.Windows.Forms.ComboBox()
        Me.dgvTommysContactsList = New System.Windows.Forms.DataGridView()
        Me.dgvCampaigns = New System.Windows.Forms.DataGridView()
        Me.btnNewCampaign = New System.Windows.Forms.Button()
        Me.btnEditCampaign = New System.Windows.Forms.Button()
        CType(Me.dgvTommysContactsList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvCampaigns, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmbAudienceList
        '
        Me.cmbAudienceList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbAudienceList.Location = New System.Drawing.Point(12, 12)
        Me.cmbAudienceList.Name = "cmbAudienceList"
        Me.cmbAudienceList.Size = New System.Drawing.Size(300, 21)
        '
        'dgvTommysContactsList
        '
        Me.dgvTommysContactsList.AllowUserToAddRows = False
        Me.dgvTommysContactsList.Location = New System.Drawing.Point(12, 40)
        Me.dgvTommysContactsList.Name = "dgvTommysContactsList"
        Me.dgvTommysContactsList.Size = New System.Drawing.Size(760, 200)
        '
        'dgvCampaigns
        '
        Me.dgvCampaigns.AllowUserToAddRows = False
        Me.dgvCampaigns.Location = New System.Drawing.Point(12, 280)
        Me.dgvCampaigns.MultiSelect = False
        Me.dgvCampaigns.Name = "dgvCampaigns"
        Me.dgvCampaigns.ReadOnly = True
        Me.dgvCampaigns.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvCampaigns.Size = New System.Drawing.Size(760, 200)
        '
        'btnNewCampaign
        '
        Me.btnNewCampaign.Location = New System.Drawing.Point(12, 248)
        Me.btnNewCampaign.Name = "btnNewCampaign"
        Me.btnNewCampaign.Size = New System.Drawing.Size(150, 25)
        Me.btnNewCampaign.Text = "Nuova Campagna"
        '
        'btnEditCampaign
        '
        Me.btnEditCampaign.Location = New System.Drawing.Point(170, 248)
        Me.btnEditCampaign.Name = "btnEditCampaign"
        Me.btnEditCampaign.Size = New System.Drawing.Size(150, 25)
        Me.btnEditCampaign.Text = "Modifica Campagna"
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(784, 492)
        Me.Controls.Add(Me.cmbAudienceList)
        Me.Controls.Add(Me.dgvTommysContactsList)
        Me.Controls.Add(Me.btnNewCampaign)
        Me.Controls.Add(Me.btnEditCampaign)
        Me.Controls.Add(Me.dgvCampaigns)
        Me.Name = "frmMain"
        Me.Text = "TO.M.M.YS. - MailChimp"
        CType(Me.dgvTommysContactsList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvCampaigns, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents cmbAudienceList As System.Windows.Forms.ComboBox
    Friend WithEvents dgvTommysContactsList As System.Windows.Forms.DataGridView
    Friend WithEvents dgvCampaigns As System.Windows.Forms.DataGridView
    Friend WithEvents btnNewCampaign As System.Windows.Forms.Button
    Friend WithEvents btnEditCampaign As System.Windows.Forms.Button
End Class
