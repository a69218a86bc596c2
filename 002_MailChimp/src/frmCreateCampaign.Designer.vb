<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmCreateCampaign
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmCreateCampaign))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.btnCreaInvia = New System.Windows.Forms.Button()
        Me.btnCrea = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.cmbCampaignList = New System.Windows.Forms.ComboBox()
        Me.gbCloneCampaign = New System.Windows.Forms.GroupBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.mScheduleClonedCampaign = New System.Windows.Forms.NumericUpDown()
        Me.hScheduleClonedCampaign = New System.Windows.Forms.NumericUpDown()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.dtpScheduleClonedCampaign = New System.Windows.Forms.DateTimePicker()
        Me.wbCampaign = New System.Windows.Forms.WebBrowser()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.pbCampaign = New System.Windows.Forms.PictureBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtCampaignCloneName = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.gbNewCampaign = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.mScheduleNewCampaign = New System.Windows.Forms.NumericUpDown()
        Me.hScheduleNewCampaign = New System.Windows.Forms.NumericUpDown()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.dtpScheduleNewCampaign = New System.Windows.Forms.DateTimePicker()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.cmbTemplateList = New System.Windows.Forms.ComboBox()
        Me.pbTemplate = New System.Windows.Forms.PictureBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtCampaignPreviewText = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtCampaignSubject = New System.Windows.Forms.TextBox()
        Me.txtCampaignFromEmail = New System.Windows.Forms.TextBox()
        Me.txtCampaignFromName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtCampaignName = New System.Windows.Forms.TextBox()
        Me.opNewCampaign = New System.Windows.Forms.RadioButton()
        Me.opCloneCampaign = New System.Windows.Forms.RadioButton()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lblCampaignSubscribers = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.gbCloneCampaign.SuspendLayout()
        CType(Me.mScheduleClonedCampaign, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.hScheduleClonedCampaign, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbCampaign, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbNewCampaign.SuspendLayout()
        CType(Me.mScheduleNewCampaign, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.hScheduleNewCampaign, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbTemplate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 94.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btnCreaInvia, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnCrea, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(472, 669)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(322, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'btnCreaInvia
        '
        Me.btnCreaInvia.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnCreaInvia.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCreaInvia.Location = New System.Drawing.Point(120, 3)
        Me.btnCreaInvia.Name = "btnCreaInvia"
        Me.btnCreaInvia.Size = New System.Drawing.Size(101, 23)
        Me.btnCreaInvia.TabIndex = 2
        Me.btnCreaInvia.Text = "Invio immediato"
        '
        'btnCrea
        '
        Me.btnCrea.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnCrea.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCrea.Location = New System.Drawing.Point(6, 3)
        Me.btnCrea.Name = "btnCrea"
        Me.btnCrea.Size = New System.Drawing.Size(101, 23)
        Me.btnCrea.TabIndex = 0
        Me.btnCrea.Text = "Salva"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cancel_Button.Location = New System.Drawing.Point(231, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(88, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Annulla"
        '
        'cmbCampaignList
        '
        Me.cmbCampaignList.DisplayMember = "tblCampaign.Title"
        Me.cmbCampaignList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCampaignList.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbCampaignList.FormattingEnabled = True
        Me.cmbCampaignList.Location = New System.Drawing.Point(442, 38)
        Me.cmbCampaignList.Name = "cmbCampaignList"
        Me.cmbCampaignList.Size = New System.Drawing.Size(248, 23)
        Me.cmbCampaignList.TabIndex = 28
        '
        'gbCloneCampaign
        '
        Me.gbCloneCampaign.Controls.Add(Me.Label8)
        Me.gbCloneCampaign.Controls.Add(Me.mScheduleClonedCampaign)
        Me.gbCloneCampaign.Controls.Add(Me.hScheduleClonedCampaign)
        Me.gbCloneCampaign.Controls.Add(Me.Label15)
        Me.gbCloneCampaign.Controls.Add(Me.dtpScheduleClonedCampaign)
        Me.gbCloneCampaign.Controls.Add(Me.wbCampaign)
        Me.gbCloneCampaign.Controls.Add(Me.Label11)
        Me.gbCloneCampaign.Controls.Add(Me.Label10)
        Me.gbCloneCampaign.Controls.Add(Me.pbCampaign)
        Me.gbCloneCampaign.Controls.Add(Me.Label5)
        Me.gbCloneCampaign.Controls.Add(Me.txtCampaignCloneName)
        Me.gbCloneCampaign.Controls.Add(Me.cmbCampaignList)
        Me.gbCloneCampaign.Controls.Add(Me.Panel1)
        Me.gbCloneCampaign.Enabled = False
        Me.gbCloneCampaign.Font = New System.Drawing.Font("Calibri Light", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbCloneCampaign.Location = New System.Drawing.Point(48, 400)
        Me.gbCloneCampaign.Name = "gbCloneCampaign"
        Me.gbCloneCampaign.Size = New System.Drawing.Size(746, 266)
        Me.gbCloneCampaign.TabIndex = 29
        Me.gbCloneCampaign.TabStop = False
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Calibri", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(168, 115)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(12, 17)
        Me.Label8.TabIndex = 56
        Me.Label8.Text = ":"
        '
        'mScheduleClonedCampaign
        '
        Me.mScheduleClonedCampaign.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mScheduleClonedCampaign.Location = New System.Drawing.Point(183, 113)
        Me.mScheduleClonedCampaign.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.mScheduleClonedCampaign.Name = "mScheduleClonedCampaign"
        Me.mScheduleClonedCampaign.Size = New System.Drawing.Size(43, 23)
        Me.mScheduleClonedCampaign.TabIndex = 52
        Me.mScheduleClonedCampaign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'hScheduleClonedCampaign
        '
        Me.hScheduleClonedCampaign.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.hScheduleClonedCampaign.Location = New System.Drawing.Point(121, 113)
        Me.hScheduleClonedCampaign.Maximum = New Decimal(New Integer() {23, 0, 0, 0})
        Me.hScheduleClonedCampaign.Name = "hScheduleClonedCampaign"
        Me.hScheduleClonedCampaign.Size = New System.Drawing.Size(43, 23)
        Me.hScheduleClonedCampaign.TabIndex = 51
        Me.hScheduleClonedCampaign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.Location = New System.Drawing.Point(17, 85)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(98, 15)
        Me.Label15.TabIndex = 46
        Me.Label15.Text = "Programmazione:"
        '
        'dtpScheduleClonedCampaign
        '
        Me.dtpScheduleClonedCampaign.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpScheduleClonedCampaign.Location = New System.Drawing.Point(121, 85)
        Me.dtpScheduleClonedCampaign.Name = "dtpScheduleClonedCampaign"
        Me.dtpScheduleClonedCampaign.ShowCheckBox = True
        Me.dtpScheduleClonedCampaign.Size = New System.Drawing.Size(248, 23)
        Me.dtpScheduleClonedCampaign.TabIndex = 45
        '
        'wbCampaign
        '
        Me.wbCampaign.AllowWebBrowserDrop = False
        Me.wbCampaign.IsWebBrowserContextMenuEnabled = False
        Me.wbCampaign.Location = New System.Drawing.Point(442, 85)
        Me.wbCampaign.MinimumSize = New System.Drawing.Size(20, 20)
        Me.wbCampaign.Name = "wbCampaign"
        Me.wbCampaign.ScrollBarsEnabled = False
        Me.wbCampaign.Size = New System.Drawing.Size(248, 170)
        Me.wbCampaign.TabIndex = 41
        Me.wbCampaign.WebBrowserShortcutsEnabled = False
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(439, 66)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(203, 15)
        Me.Label11.TabIndex = 40
        Me.Label11.Text = "Anteprima della mail della Campagna:"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label10.Location = New System.Drawing.Point(439, 18)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(127, 15)
        Me.Label10.TabIndex = 39
        Me.Label10.Text = "Campagna da utilizzare"
        '
        'pbCampaign
        '
        Me.pbCampaign.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbCampaign.ErrorImage = Nothing
        Me.pbCampaign.ImageLocation = ""
        Me.pbCampaign.Location = New System.Drawing.Point(120, 201)
        Me.pbCampaign.Name = "pbCampaign"
        Me.pbCampaign.Size = New System.Drawing.Size(248, 13)
        Me.pbCampaign.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbCampaign.TabIndex = 31
        Me.pbCampaign.TabStop = False
        Me.pbCampaign.Visible = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label5.Location = New System.Drawing.Point(34, 41)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(79, 15)
        Me.Label5.TabIndex = 30
        Me.Label5.Text = "Nuovo Nome:"
        '
        'txtCampaignCloneName
        '
        Me.txtCampaignCloneName.Enabled = False
        Me.txtCampaignCloneName.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCampaignCloneName.Location = New System.Drawing.Point(119, 38)
        Me.txtCampaignCloneName.MaxLength = 100
        Me.txtCampaignCloneName.Name = "txtCampaignCloneName"
        Me.txtCampaignCloneName.Size = New System.Drawing.Size(249, 23)
        Me.txtCampaignCloneName.TabIndex = 29
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Location = New System.Drawing.Point(441, 84)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(250, 172)
        Me.Panel1.TabIndex = 66
        '
        'gbNewCampaign
        '
        Me.gbNewCampaign.Controls.Add(Me.Label7)
        Me.gbNewCampaign.Controls.Add(Me.mScheduleNewCampaign)
        Me.gbNewCampaign.Controls.Add(Me.hScheduleNewCampaign)
        Me.gbNewCampaign.Controls.Add(Me.Label14)
        Me.gbNewCampaign.Controls.Add(Me.dtpScheduleNewCampaign)
        Me.gbNewCampaign.Controls.Add(Me.Label13)
        Me.gbNewCampaign.Controls.Add(Me.Label12)
        Me.gbNewCampaign.Controls.Add(Me.cmbTemplateList)
        Me.gbNewCampaign.Controls.Add(Me.pbTemplate)
        Me.gbNewCampaign.Controls.Add(Me.Label6)
        Me.gbNewCampaign.Controls.Add(Me.Label3)
        Me.gbNewCampaign.Controls.Add(Me.txtCampaignPreviewText)
        Me.gbNewCampaign.Controls.Add(Me.Label2)
        Me.gbNewCampaign.Controls.Add(Me.txtCampaignSubject)
        Me.gbNewCampaign.Controls.Add(Me.txtCampaignFromEmail)
        Me.gbNewCampaign.Controls.Add(Me.txtCampaignFromName)
        Me.gbNewCampaign.Controls.Add(Me.Label1)
        Me.gbNewCampaign.Controls.Add(Me.Label4)
        Me.gbNewCampaign.Controls.Add(Me.txtCampaignName)
        Me.gbNewCampaign.Font = New System.Drawing.Font("Calibri Light", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbNewCampaign.Location = New System.Drawing.Point(48, 109)
        Me.gbNewCampaign.Name = "gbNewCampaign"
        Me.gbNewCampaign.Size = New System.Drawing.Size(746, 266)
        Me.gbNewCampaign.TabIndex = 30
        Me.gbNewCampaign.TabStop = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Calibri", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(168, 222)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(12, 17)
        Me.Label7.TabIndex = 55
        Me.Label7.Text = ":"
        '
        'mScheduleNewCampaign
        '
        Me.mScheduleNewCampaign.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.mScheduleNewCampaign.Location = New System.Drawing.Point(183, 220)
        Me.mScheduleNewCampaign.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.mScheduleNewCampaign.Name = "mScheduleNewCampaign"
        Me.mScheduleNewCampaign.Size = New System.Drawing.Size(43, 23)
        Me.mScheduleNewCampaign.TabIndex = 54
        Me.mScheduleNewCampaign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'hScheduleNewCampaign
        '
        Me.hScheduleNewCampaign.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.hScheduleNewCampaign.Location = New System.Drawing.Point(121, 220)
        Me.hScheduleNewCampaign.Maximum = New Decimal(New Integer() {23, 0, 0, 0})
        Me.hScheduleNewCampaign.Name = "hScheduleNewCampaign"
        Me.hScheduleNewCampaign.Size = New System.Drawing.Size(43, 23)
        Me.hScheduleNewCampaign.TabIndex = 53
        Me.hScheduleNewCampaign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(17, 192)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(98, 15)
        Me.Label14.TabIndex = 44
        Me.Label14.Text = "Programmazione:"
        '
        'dtpScheduleNewCampaign
        '
        Me.dtpScheduleNewCampaign.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtpScheduleNewCampaign.Location = New System.Drawing.Point(120, 192)
        Me.dtpScheduleNewCampaign.Name = "dtpScheduleNewCampaign"
        Me.dtpScheduleNewCampaign.ShowCheckBox = True
        Me.dtpScheduleNewCampaign.Size = New System.Drawing.Size(248, 23)
        Me.dtpScheduleNewCampaign.TabIndex = 43
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label13.Location = New System.Drawing.Point(439, 20)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(133, 15)
        Me.Label13.TabIndex = 42
        Me.Label13.Text = "Modelli personali creati:"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(439, 67)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(191, 15)
        Me.Label12.TabIndex = 41
        Me.Label12.Text = "Anteprima del modello selezionato:"
        '
        'cmbTemplateList
        '
        Me.cmbTemplateList.DisplayMember = "tblCampaign.Title"
        Me.cmbTemplateList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTemplateList.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbTemplateList.FormattingEnabled = True
        Me.cmbTemplateList.Location = New System.Drawing.Point(442, 38)
        Me.cmbTemplateList.Name = "cmbTemplateList"
        Me.cmbTemplateList.Size = New System.Drawing.Size(248, 23)
        Me.cmbTemplateList.TabIndex = 29
        '
        'pbTemplate
        '
        Me.pbTemplate.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbTemplate.ErrorImage = Nothing
        Me.pbTemplate.ImageLocation = ""
        Me.pbTemplate.Location = New System.Drawing.Point(442, 86)
        Me.pbTemplate.Name = "pbTemplate"
        Me.pbTemplate.Size = New System.Drawing.Size(248, 170)
        Me.pbTemplate.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbTemplate.TabIndex = 16
        Me.pbTemplate.TabStop = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label6.Location = New System.Drawing.Point(51, 97)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(63, 15)
        Me.Label6.TabIndex = 15
        Me.Label6.Text = "Da (Email):"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(8, 153)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(106, 15)
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "Testo di anteprima:"
        '
        'txtCampaignPreviewText
        '
        Me.txtCampaignPreviewText.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCampaignPreviewText.Location = New System.Drawing.Point(120, 151)
        Me.txtCampaignPreviewText.MaxLength = 150
        Me.txtCampaignPreviewText.Name = "txtCampaignPreviewText"
        Me.txtCampaignPreviewText.Size = New System.Drawing.Size(249, 23)
        Me.txtCampaignPreviewText.TabIndex = 13
        Me.ToolTip1.SetToolTip(Me.txtCampaignPreviewText, "Questo testo apparirà nella posta in arrivo dopo l'oggetto.")
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label2.Location = New System.Drawing.Point(62, 125)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(52, 15)
        Me.Label2.TabIndex = 12
        Me.Label2.Text = "Oggetto:"
        '
        'txtCampaignSubject
        '
        Me.txtCampaignSubject.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCampaignSubject.Location = New System.Drawing.Point(120, 123)
        Me.txtCampaignSubject.MaxLength = 150
        Me.txtCampaignSubject.Name = "txtCampaignSubject"
        Me.txtCampaignSubject.Size = New System.Drawing.Size(249, 23)
        Me.txtCampaignSubject.TabIndex = 11
        Me.ToolTip1.SetToolTip(Me.txtCampaignSubject, "Una grande riga dell'oggetto offre al pubblico un motivo per aprire la tua email.")
        '
        'txtCampaignFromEmail
        '
        Me.txtCampaignFromEmail.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCampaignFromEmail.Location = New System.Drawing.Point(120, 95)
        Me.txtCampaignFromEmail.MaxLength = 100
        Me.txtCampaignFromEmail.Name = "txtCampaignFromEmail"
        Me.txtCampaignFromEmail.Size = New System.Drawing.Size(249, 23)
        Me.txtCampaignFromEmail.TabIndex = 10
        '
        'txtCampaignFromName
        '
        Me.txtCampaignFromName.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCampaignFromName.Location = New System.Drawing.Point(120, 67)
        Me.txtCampaignFromName.MaxLength = 100
        Me.txtCampaignFromName.Name = "txtCampaignFromName"
        Me.txtCampaignFromName.Size = New System.Drawing.Size(249, 23)
        Me.txtCampaignFromName.TabIndex = 9
        Me.ToolTip1.SetToolTip(Me.txtCampaignFromName, "Usa qualcosa che gli iscritti riconosceranno all'istante, come il nome della tua " &
        "azienda.")
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label1.Location = New System.Drawing.Point(48, 69)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(66, 15)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Da (Nome):"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.Label4.Location = New System.Drawing.Point(73, 41)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(41, 15)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Nome:"
        '
        'txtCampaignName
        '
        Me.txtCampaignName.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCampaignName.Location = New System.Drawing.Point(120, 38)
        Me.txtCampaignName.MaxLength = 100
        Me.txtCampaignName.Name = "txtCampaignName"
        Me.txtCampaignName.Size = New System.Drawing.Size(249, 23)
        Me.txtCampaignName.TabIndex = 0
        '
        'opNewCampaign
        '
        Me.opNewCampaign.AutoSize = True
        Me.opNewCampaign.Checked = True
        Me.opNewCampaign.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.opNewCampaign.Location = New System.Drawing.Point(51, 93)
        Me.opNewCampaign.Name = "opNewCampaign"
        Me.opNewCampaign.Size = New System.Drawing.Size(143, 19)
        Me.opNewCampaign.TabIndex = 32
        Me.opNewCampaign.TabStop = True
        Me.opNewCampaign.Text = "Crea Nuova Campagna"
        Me.opNewCampaign.UseVisualStyleBackColor = True
        '
        'opCloneCampaign
        '
        Me.opCloneCampaign.AutoSize = True
        Me.opCloneCampaign.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.opCloneCampaign.Location = New System.Drawing.Point(51, 384)
        Me.opCloneCampaign.Name = "opCloneCampaign"
        Me.opCloneCampaign.Size = New System.Drawing.Size(169, 19)
        Me.opCloneCampaign.TabIndex = 33
        Me.opCloneCampaign.Text = "Utilizza Campagna esistente"
        Me.opCloneCampaign.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(881, 81)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 59
        Me.PictureBox1.TabStop = False
        '
        'lblCampaignSubscribers
        '
        Me.lblCampaignSubscribers.Font = New System.Drawing.Font("Calibri", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCampaignSubscribers.Location = New System.Drawing.Point(486, 91)
        Me.lblCampaignSubscribers.Name = "lblCampaignSubscribers"
        Me.lblCampaignSubscribers.Size = New System.Drawing.Size(79, 20)
        Me.lblCampaignSubscribers.TabIndex = 61
        Me.lblCampaignSubscribers.Text = "0"
        Me.lblCampaignSubscribers.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label9
        '
        Me.Label9.Font = New System.Drawing.Font("Calibri Light", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(258, 91)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(222, 20)
        Me.Label9.TabIndex = 60
        Me.Label9.Text = "Destinatari Campagna:"
        Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'frmCreateCampaign
        '
        Me.AcceptButton = Me.btnCrea
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(823, 710)
        Me.Controls.Add(Me.lblCampaignSubscribers)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.opCloneCampaign)
        Me.Controls.Add(Me.gbNewCampaign)
        Me.Controls.Add(Me.opNewCampaign)
        Me.Controls.Add(Me.gbCloneCampaign)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCreateCampaign"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "frmCreateCampaign"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.gbCloneCampaign.ResumeLayout(False)
        Me.gbCloneCampaign.PerformLayout()
        CType(Me.mScheduleClonedCampaign, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.hScheduleClonedCampaign, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbCampaign, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbNewCampaign.ResumeLayout(False)
        Me.gbNewCampaign.PerformLayout()
        CType(Me.mScheduleNewCampaign, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.hScheduleNewCampaign, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbTemplate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents btnCrea As Button
    Friend WithEvents Cancel_Button As Button
    Friend WithEvents cmbCampaignList As ComboBox
    Friend WithEvents gbCloneCampaign As GroupBox
    Friend WithEvents gbNewCampaign As GroupBox
    Friend WithEvents opNewCampaign As RadioButton
    Friend WithEvents opCloneCampaign As RadioButton
    Friend WithEvents txtCampaignCloneName As TextBox
    Friend WithEvents txtCampaignName As TextBox
    Friend WithEvents txtCampaignFromEmail As TextBox
    Friend WithEvents txtCampaignFromName As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents txtCampaignPreviewText As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtCampaignSubject As TextBox
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents Label6 As Label
    Friend WithEvents pbCampaign As PictureBox
    Friend WithEvents cmbTemplateList As ComboBox
    Friend WithEvents pbTemplate As PictureBox
    Friend WithEvents Label11 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents wbCampaign As WebBrowser
    Friend WithEvents Label15 As Label
    Friend WithEvents dtpScheduleClonedCampaign As DateTimePicker
    Friend WithEvents Label14 As Label
    Friend WithEvents dtpScheduleNewCampaign As DateTimePicker
    Friend WithEvents mScheduleClonedCampaign As NumericUpDown
    Friend WithEvents hScheduleClonedCampaign As NumericUpDown
    Friend WithEvents mScheduleNewCampaign As NumericUpDown
    Friend WithEvents hScheduleNewCampaign As NumericUpDown
    Friend WithEvents Label8 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents lblCampaignSubscribers As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents btnCreaInvia As Button
End Class
