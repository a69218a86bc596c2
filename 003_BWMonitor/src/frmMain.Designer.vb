<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            ' Mono's NotifyIcon does not join components: left to its finalizer it fails at exit.
            If disposing Then BWMonitorNotifyIcon.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.lblDesZona1 = New System.Windows.Forms.Label()
        Me.lblDesZona2 = New System.Windows.Forms.Label()
        Me.lblDesZona3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblDispZona1 = New System.Windows.Forms.Label()
        Me.lblImg1 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lblDispZona2 = New System.Windows.Forms.Label()
        Me.lblDispZona3 = New System.Windows.Forms.Label()
        Me.lblImg2 = New System.Windows.Forms.Label()
        Me.lblImg3 = New System.Windows.Forms.Label()
        Me.lblCd_Zona1 = New System.Windows.Forms.Label()
        Me.lblCd_Zona2 = New System.Windows.Forms.Label()
        Me.lblCd_Zona3 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.lblExit = New System.Windows.Forms.Label()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.BWMonitorNotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.BWMonitorMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripChiudiApp = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.BWMonitorMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblDesZona1
        '
        Me.lblDesZona1.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblDesZona1.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDesZona1.ForeColor = System.Drawing.Color.White
        Me.lblDesZona1.Location = New System.Drawing.Point(22, 164)
        Me.lblDesZona1.Name = "lblDesZona1"
        Me.lblDesZona1.Size = New System.Drawing.Size(679, 90)
        Me.lblDesZona1.TabIndex = 0
        Me.lblDesZona1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDesZona2
        '
        Me.lblDesZona2.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblDesZona2.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDesZona2.ForeColor = System.Drawing.Color.White
        Me.lblDesZona2.Location = New System.Drawing.Point(22, 271)
        Me.lblDesZona2.Name = "lblDesZona2"
        Me.lblDesZona2.Size = New System.Drawing.Size(679, 90)
        Me.lblDesZona2.TabIndex = 1
        Me.lblDesZona2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDesZona3
        '
        Me.lblDesZona3.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblDesZona3.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDesZona3.ForeColor = System.Drawing.Color.White
        Me.lblDesZona3.Location = New System.Drawing.Point(22, 379)
        Me.lblDesZona3.Name = "lblDesZona3"
        Me.lblDesZona3.Size = New System.Drawing.Size(679, 90)
        Me.lblDesZona3.TabIndex = 2
        Me.lblDesZona3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Yellow
        Me.Label4.Location = New System.Drawing.Point(12, 35)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(992, 95)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "POSTI DISPONIBILI"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDispZona1
        '
        Me.lblDispZona1.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblDispZona1.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDispZona1.ForeColor = System.Drawing.Color.White
        Me.lblDispZona1.Location = New System.Drawing.Point(724, 164)
        Me.lblDispZona1.Name = "lblDispZona1"
        Me.lblDispZona1.Size = New System.Drawing.Size(129, 90)
        Me.lblDispZona1.TabIndex = 4
        Me.lblDispZona1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblImg1
        '
        Me.lblImg1.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblImg1.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblImg1.Location = New System.Drawing.Point(875, 164)
        Me.lblImg1.Name = "lblImg1"
        Me.lblImg1.Size = New System.Drawing.Size(129, 90)
        Me.lblImg1.TabIndex = 5
        Me.lblImg1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(22, 544)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(132, 63)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 6
        Me.PictureBox1.TabStop = False
        '
        'lblDispZona2
        '
        Me.lblDispZona2.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblDispZona2.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDispZona2.ForeColor = System.Drawing.Color.White
        Me.lblDispZona2.Location = New System.Drawing.Point(724, 271)
        Me.lblDispZona2.Name = "lblDispZona2"
        Me.lblDispZona2.Size = New System.Drawing.Size(129, 90)
        Me.lblDispZona2.TabIndex = 7
        Me.lblDispZona2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDispZona3
        '
        Me.lblDispZona3.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblDispZona3.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDispZona3.ForeColor = System.Drawing.Color.White
        Me.lblDispZona3.Location = New System.Drawing.Point(724, 379)
        Me.lblDispZona3.Name = "lblDispZona3"
        Me.lblDispZona3.Size = New System.Drawing.Size(129, 90)
        Me.lblDispZona3.TabIndex = 8
        Me.lblDispZona3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblImg2
        '
        Me.lblImg2.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblImg2.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblImg2.Location = New System.Drawing.Point(875, 271)
        Me.lblImg2.Name = "lblImg2"
        Me.lblImg2.Size = New System.Drawing.Size(129, 90)
        Me.lblImg2.TabIndex = 9
        Me.lblImg2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblImg3
        '
        Me.lblImg3.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblImg3.Font = New System.Drawing.Font("Microsoft Sans Serif", 36.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblImg3.Location = New System.Drawing.Point(875, 379)
        Me.lblImg3.Name = "lblImg3"
        Me.lblImg3.Size = New System.Drawing.Size(129, 90)
        Me.lblImg3.TabIndex = 10
        Me.lblImg3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCd_Zona1
        '
        Me.lblCd_Zona1.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblCd_Zona1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCd_Zona1.ForeColor = System.Drawing.Color.White
        Me.lblCd_Zona1.Location = New System.Drawing.Point(539, 179)
        Me.lblCd_Zona1.Name = "lblCd_Zona1"
        Me.lblCd_Zona1.Size = New System.Drawing.Size(69, 60)
        Me.lblCd_Zona1.TabIndex = 11
        Me.lblCd_Zona1.Text = "Zona"
        Me.lblCd_Zona1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblCd_Zona1.Visible = False
        '
        'lblCd_Zona2
        '
        Me.lblCd_Zona2.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblCd_Zona2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCd_Zona2.ForeColor = System.Drawing.Color.White
        Me.lblCd_Zona2.Location = New System.Drawing.Point(539, 283)
        Me.lblCd_Zona2.Name = "lblCd_Zona2"
        Me.lblCd_Zona2.Size = New System.Drawing.Size(69, 60)
        Me.lblCd_Zona2.TabIndex = 12
        Me.lblCd_Zona2.Text = "Zona"
        Me.lblCd_Zona2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblCd_Zona2.Visible = False
        '
        'lblCd_Zona3
        '
        Me.lblCd_Zona3.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblCd_Zona3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCd_Zona3.ForeColor = System.Drawing.Color.White
        Me.lblCd_Zona3.Location = New System.Drawing.Point(539, 394)
        Me.lblCd_Zona3.Name = "lblCd_Zona3"
        Me.lblCd_Zona3.Size = New System.Drawing.Size(69, 60)
        Me.lblCd_Zona3.TabIndex = 13
        Me.lblCd_Zona3.Text = "Zona"
        Me.lblCd_Zona3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblCd_Zona3.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'lblExit
        '
        Me.lblExit.BackColor = System.Drawing.Color.Black
        Me.lblExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExit.ForeColor = System.Drawing.Color.White
        Me.lblExit.Location = New System.Drawing.Point(941, 547)
        Me.lblExit.Name = "lblExit"
        Me.lblExit.Size = New System.Drawing.Size(69, 60)
        Me.lblExit.TabIndex = 14
        Me.lblExit.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Timer2
        '
        Me.Timer2.Interval = 60000
        '
        'BWMonitorNotifyIcon
        '
        Me.BWMonitorNotifyIcon.ContextMenuStrip = Me.BWMonitorMenu
        Me.BWMonitorNotifyIcon.Icon = CType(resources.GetObject("BWMonitorNotifyIcon.Icon"), System.Drawing.Icon)
        Me.BWMonitorNotifyIcon.Text = "BWMonitor"
        Me.BWMonitorNotifyIcon.Visible = True
        '
        'BWMonitorMenu
        '
        Me.BWMonitorMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripChiudiApp})
        Me.BWMonitorMenu.Name = "BWMonitorMenu"
        Me.BWMonitorMenu.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.BWMonitorMenu.ShowImageMargin = False
        Me.BWMonitorMenu.Size = New System.Drawing.Size(154, 26)
        '
        'ToolStripChiudiApp
        '
        Me.ToolStripChiudiApp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolStripChiudiApp.Name = "ToolStripChiudiApp"
        Me.ToolStripChiudiApp.Size = New System.Drawing.Size(153, 22)
        Me.ToolStripChiudiApp.Text = "Chiudi applicazione"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(1031, 619)
        Me.Controls.Add(Me.lblExit)
        Me.Controls.Add(Me.lblCd_Zona3)
        Me.Controls.Add(Me.lblCd_Zona2)
        Me.Controls.Add(Me.lblCd_Zona1)
        Me.Controls.Add(Me.lblImg3)
        Me.Controls.Add(Me.lblImg2)
        Me.Controls.Add(Me.lblDispZona3)
        Me.Controls.Add(Me.lblDispZona2)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lblImg1)
        Me.Controls.Add(Me.lblDispZona1)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lblDesZona3)
        Me.Controls.Add(Me.lblDesZona2)
        Me.Controls.Add(Me.lblDesZona1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        ' Set here too: on Mono, changing it in Load recreates the window and raises Load again.
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmMain"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.BWMonitorMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblDesZona1 As System.Windows.Forms.Label
    Friend WithEvents lblDesZona2 As System.Windows.Forms.Label
    Friend WithEvents lblDesZona3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblDispZona1 As System.Windows.Forms.Label
    Friend WithEvents lblImg1 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblDispZona2 As System.Windows.Forms.Label
    Friend WithEvents lblDispZona3 As System.Windows.Forms.Label
    Friend WithEvents lblImg2 As System.Windows.Forms.Label
    Friend WithEvents lblImg3 As System.Windows.Forms.Label
    Friend WithEvents lblCd_Zona1 As System.Windows.Forms.Label
    Friend WithEvents lblCd_Zona2 As System.Windows.Forms.Label
    Friend WithEvents lblCd_Zona3 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents lblExit As System.Windows.Forms.Label
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents BWMonitorNotifyIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents BWMonitorMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripChiudiApp As System.Windows.Forms.ToolStripMenuItem

End Class
