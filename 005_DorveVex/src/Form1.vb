' Startup form of a tool driven by command-line arguments. It reads positional arguments (server,
' database, action code, transaction and installment IDs, operator code, optional credentials and
' session ID) and builds a SQL Server connection string from them. It then loads the first
' settings row from Impostazioni_Funzionamento into form fields and passes the action to
' Gestione_ServicePay. Messages go to a log file next to the executable through WriteToFile. The
' process exit code reports the outcome: -1 for missing input, missing settings or an exception,
' -2 when the first log write raises an IOException, and otherwise the handler's return code.
Imports System.IO
Imports System.Data.SqlClient

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Bare file name that Form1_Load prefixes with Application.StartupPath only after the
    ''' arguments are validated, so the earliest failure message builds the full path inline.
    ''' </summary>
    Dim LogFile As String = "DorveVex.log"
    Dim ConnString As String
    Dim APIKey_ServicePay As String
    Dim Merchant_ServicePay As String
    Dim SecretKey_ServicePay As String
    Dim Token As String
    Dim BaseUrl As String
    Dim strSQL As String
    Dim ID_Sessione As Long
    ''' <summary>
    ''' Form1_Load sets this connection's string and opens it before reading the settings.
    ''' </summary>
    Dim dbConnection As New SqlConnection

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.LblMessaggi = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(26, 64)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(232, 23)
        Me.ProgressBar1.TabIndex = 5
        '
        'LblMessaggi
        '
        Me.LblMessaggi.AutoSize = True
        Me.LblMessaggi.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblMessaggi.Location = New System.Drawing.Point(12, 123)
        Me.LblMessaggi.Name = "LblMessaggi"
        Me.LblMessaggi.Size = New System.Drawing.Size(103, 17)
        Me.LblMessaggi.TabIndex = 6
        Me.LblMessaggi.Text = "Elaborazione"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 189)
        Me.Controls.Add(Me.LblMessaggi)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "TO.M.M.YS. Pay"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents LblMessaggi As System.Windows.Forms.Label

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim dbDataAdapter As New SqlDataAdapter
        Dim dbDatareader As SqlDataReader
        Dim SQLCmd As New SqlCommand

        Dim ArgV() As String = System.Environment.GetCommandLineArgs()

        Dim db_server, db_name, db_User, db_Password As String
        Dim azione As Long
        Dim IDRifTrans, IDRifRata As Long
        Dim Codice_Operatore As String


        ' Arguments are positional and index 0 is the executable path, so the loop starts at 1.
        ' Arguments past the ninth are ignored, and missing trailing ones leave their variables at
        ' their defaults. Text for Long variables is converted implicitly, so "10" becomes azione
        ' = 10.
        For i As Integer = 1 To UBound(ArgV)
            Select Case i
                Case 1
                    db_server = ArgV(i)
                Case 2
                    db_name = ArgV(i)
                Case 3
                    azione = ArgV(i)
                Case 4
                    IDRifTrans = ArgV(i)
                Case 5
                    IDRifRata = ArgV(i)
                Case 6
                    Codice_Operatore = ArgV(i)
                Case 7
                    db_User = ArgV(i)
                Case 8
                    db_Password = ArgV(i)
                Case 9
                    ID_Sessione = ArgV(i)
            End Select
        Next

        ' Only the first four values are required. Credentials, IDRifRata, Codice_Operatore and
        ' ID_Sessione are not checked here.
        If Nullo_Vuoto(db_server) = True Or Nullo_Vuoto(db_name) = True Or Nullo_Vuoto(azione) = True Or Nullo_Vuoto(IDRifTrans) = True Then
            WriteToFile(Now.ToString & " - " & "Impossibile avviare TO.M.M.YS. Pay." & vbCrLf, Application.StartupPath + "\" + LogFile)
            Environment.ExitCode = -1
            Me.Close()
            Exit Sub
        End If
        ' Action code 10 logs in with the user and password from arguments 7 and 8. Any other code
        ' uses integrated Windows security, so those arguments may be omitted. For example, azione
        ' = 3 gives "Server=...;DataBase=...;Integrated
        ' Security=SSPI;MultipleActiveResultSets=True".
        If azione = 10 Then
            ConnString = "Server=" & db_server & ";DataBase=" & db_name & ";User ID=" & db_User & ";Password=" & db_Password & ";MultipleActiveResultSets=True"
        Else
            ConnString = "Server=" & db_server & ";DataBase=" & db_name & ";Integrated Security=SSPI;MultipleActiveResultSets=True"
        End If
        LogFile = Application.StartupPath + "\" + LogFile
        Try
            ' An empty write tests the log path before any database work. If it fails, the error
            ' goes to the console because the log itself is unusable.
            WriteToFile("", LogFile)
        Catch exI As IOException
            Console.WriteLine("Errore durante l'inizializzazione del file di log")
            Console.WriteLine(exI.Message)
            If exI.InnerException IsNot Nothing Then
                Console.WriteLine(exI.InnerException.Message)
            End If
            Environment.ExitCode = -2
            Me.Close()
            Exit Sub
        End Try

        Try
            ' Showing the form and pumping messages lets the label appear while the blocking
            ' database calls run on the UI thread.
            Me.Visible = True

            Application.DoEvents()
            dbConnection.ConnectionString = ConnString
            dbConnection.Open()
            SQLCmd.Connection = dbConnection
            SQLCmd.CommandType = System.Data.CommandType.Text
            ' With TOP 1 the loop reads at most one row. A NULL column leaves its field unset, and
            ' the check below rejects that for the key, the secret and the URL, but not for the
            ' merchant.
            strSQL = "SELECT TOP 1 APIKey_ServicePay, Merchant_ServicePay, SecretKey_ServicePay, URL_ServicePay  FROM Impostazioni_Funzionamento "


            SQLCmd.CommandText = strSQL
            dbDataAdapter.SelectCommand = SQLCmd
            dbDatareader = dbDataAdapter.SelectCommand.ExecuteReader()
            While dbDatareader.Read
                If Not IsDBNull(dbDatareader.Item(0)) Then
                    APIKey_ServicePay = dbDatareader.Item(0)
                End If
                If Not IsDBNull(dbDatareader.Item(1)) Then
                    Merchant_ServicePay = dbDatareader.Item(1)
                End If
                If Not IsDBNull(dbDatareader.Item(2)) Then
                    SecretKey_ServicePay = dbDatareader.Item(2)
                End If
                If Not IsDBNull(dbDatareader.Item(3)) Then
                    BaseUrl = dbDatareader.Item(3)
                End If
            End While
            dbDatareader.Close()
            dbDatareader = Nothing

            Close()
            Environment.ExitCode = 0


            If Nullo_Vuoto(APIKey_ServicePay) = True Or Nullo_Vuoto(SecretKey_ServicePay) = True Or Nullo_Vuoto(BaseUrl) = True Then
                WriteToFile(Now.ToString & " - " & "Impossibile avviare TO.M.M.YS. Pay" & vbCrLf & "Verificare le impostazioni.", LogFile)
                Environment.ExitCode = -1
                Me.Close()
                Exit Sub
            End If

            WriteToFile(Now.ToString & " - " & "Avviato TO.M.M.YS. Pay " & vbCrLf, LogFile)
            Dim retCode As Integer

            ' Only action codes 1–3, 5–7 and 10 are dispatched. Any other code leaves retCode at
            ' 0, so the run is logged as completed.
            Select Case azione
                Case 1 To 3, 5 To 7, 10
                    retCode = Gestione_ServicePay(azione, IDRifTrans, IDRifRata, Codice_Operatore)
            End Select

            ' A positive retCode changes neither the label nor the log, but it still becomes the
            ' exit code.
            If retCode = 0 Then
                LblMessaggi.Text = "Elaborazione completata"
                WriteToFile(Now.ToString & " - " & "Elaborazione completata." & vbCrLf, LogFile)
            ElseIf retCode < 0 Then
                WriteToFile(Now.ToString & " - " & "Elaborazione non riuscita." & vbCrLf, LogFile)
                LblMessaggi.Text = "Elaborazione non riuscita."
            End If

            Application.DoEvents()
            ' The three-second pause keeps the final status visible before the form closes.
            System.Threading.Thread.Sleep(3000)

            Close()
            Environment.ExitCode = retCode


        Catch ex As Exception
            ' Connection, query and Gestione_ServicePay exceptions all end up here. They are
            ' logged with their message and give exit code -1.
            WriteToFile(Now.ToString & " - " & ex.Message & vbCrLf, LogFile)
            WriteToFile(Now.ToString & " - " & "Elaborazione non riuscita." & vbCrLf, LogFile)
            Application.DoEvents()
            System.Threading.Thread.Sleep(3000)
            Close()
            Environment.ExitCode = -1
        End Try



    End Sub

End Class
