' Drives 002_MailChimp's own windows in the test process: its main window runs on an STA thread in an AppDomain of its
' own, whose configuration file points the program at the MailChimp stand-in; controls of the open windows (modal
' dialogs and message boxes included) are reached by name from the test thread.
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

Public Class MailChimpUi
    Inherits MarshalByRefObject

    Private main As Form

    Public Shared Function Open(configFile As String) As MailChimpUi
        Dim setup As New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = configFile}
        Dim d = AppDomain.CreateDomain("MailChimp" & Guid.NewGuid().ToString("N"), Nothing, setup)
        Dim ui = CType(d.CreateInstanceAndUnwrap(GetType(MailChimpUi).Assembly.FullName, GetType(MailChimpUi).FullName), MailChimpUi)
        ui.Start()
        Return ui
    End Function

    ' Starts the program as its exe starts (My.Application, frmMain as its main form) and waits for the main window.
    Public Sub Start()
        Dim t As New Thread(Sub() AppDomain.CurrentDomain.ExecuteAssembly(GetType(MailChimp.frmMain).Assembly.Location))
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        ' It is ready when its Load has run and both grids show their tables, or when it stopped at a message.
        For i = 1 To 600
            main = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Name = "frmMain")
            If main IsNot Nothing AndAlso main.IsHandleCreated AndAlso
                OnUi(Function() Application.OpenForms.Count > 1 OrElse
                                {"dgvCampaigns", "dgvTommysContactsList"}.All(Function(n) Shows(main.Controls.Find(n, False)(0)))) Then Return
            Thread.Sleep(50)
        Next
        Throw New TimeoutException("main window")
    End Sub

    Private Shared Function Shows(g As DataGridView) As Boolean
        Return g.DataSource IsNot Nothing AndAlso g.Rows.Count = CType(g.DataSource, DataTable).Rows.Count AndAlso g.Rows.Count > 0
    End Function

    Private Function OnUi(Of T)(f As Func(Of T)) As T
        Return CType(main.Invoke(f), T)
    End Function

    ' The open window of that name ("MessageBox" for a message box), waiting for it to open.
    Private Function Window(name As String) As Form
        For i = 1 To 300
            Dim f = OnUi(Function() Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Visible AndAlso (x.Name = name OrElse x.GetType().Name = name & "Form")))
            If f IsNot Nothing Then Return f
            Thread.Sleep(50)
        Next
        Throw New TimeoutException("no window " & name)
    End Function

    Private Function Ctl(form As String, name As String) As Control
        Dim f = Window(form)
        Return OnUi(Function() f.Controls.Find(name, True)(0))
    End Function

    ''' <summary>Text of a text box or combo entry to pick, Checked of a radio button or date box (Boolean), Value of a spinner or date.</summary>
    Public Sub SetValue(form As String, name As String, value As Object)
        Dim c = Ctl(form, name)
        Settle(Window(form))
        OnUi(Function()
                 If TypeOf c Is ComboBox Then
                     CType(c, ComboBox).SelectedIndex = CType(c, ComboBox).FindStringExact(value)
                 ElseIf TypeOf value Is Boolean Then
                     c.GetType().GetProperty("Checked").SetValue(c, value)
                 ElseIf TypeOf c Is TextBox Then
                     c.Text = value
                 Else
                     c.GetType().GetProperty("Value").SetValue(c, value)
                 End If
                 Return True
             End Function)
    End Sub

    Public Function Text(form As String, name As String) As String
        Dim c = Ctl(form, name)
        Return OnUi(Function() c.Text)
    End Function

    ''' <summary>Presses a button; returns once it is done or waits in a modal window.</summary>
    Public Sub Press(form As String, name As String)
        Dim b = CType(Ctl(form, name), Button)
        main.BeginInvoke(New Action(AddressOf b.PerformClick))
        OnUi(Function() True)
    End Sub

    ''' <summary>Whether the window closes (within a few seconds).</summary>
    Public Function Closes(form As String) As Boolean
        For i = 1 To 100
            If Not OnUi(Function() Application.OpenForms.Cast(Of Form)().Any(Function(x) x.Name = form)) Then Return True
            Thread.Sleep(50)
        Next
        Return False
    End Function

    ' Waits while a picture of the window is still downloading, as a user waits for it: Mono's PictureBox
    ' refuses a second download while one runs.
    Private Sub Settle(f As Form)
        Dim download = GetType(PictureBox).GetField("image_download", BindingFlags.NonPublic Or BindingFlags.Instance)
        For i = 1 To 200
            If Not OnUi(Function() All(f).OfType(Of PictureBox)().Any(Function(p) download.GetValue(p) IsNot Nothing AndAlso CType(download.GetValue(p), Net.WebClient).IsBusy)) Then Return
            Thread.Sleep(50)
        Next
    End Sub

    Private Shared Function All(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) All(x).Prepend(x))
    End Function

    ''' <summary>Answers the message box on top with one of its buttons (Yes, No, OK) and gives its text.</summary>
    Public Function Answer(button As String) As String
        Dim box = Window("MessageBox")
        Dim message = OnUi(Function() box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
        Dim b = OnUi(Function() box.Controls.OfType(Of Button)().First(Function(x) x.Text = button))
        main.BeginInvoke(New Action(AddressOf b.PerformClick))
        For i = 1 To 300
            If Not OnUi(Function() Application.OpenForms.Cast(Of Form)().Contains(box)) Then Return message
            Thread.Sleep(50)
        Next
        Throw New TimeoutException("message box stays open: " & message)
    End Function

    ''' <summary>Ticks column 1 (left out of the campaign) of the contact with that address in the main window's list.</summary>
    Public Sub LeaveOut(email As String)
        Dim g = CType(Ctl("frmMain", "dgvTommysContactsList"), DataGridView)
        OnUi(Function()
                 Rows(g).First(Function(r) r.Cells(5).Value = email).Cells(1).Value = True
                 Return True
             End Function)
    End Sub

    ''' <summary>Makes the campaign with that title the current row of the main window's campaign grid.</summary>
    Public Sub SelectCampaign(title As String)
        Dim g = CType(Ctl("frmMain", "dgvCampaigns"), DataGridView)
        OnUi(Function()
                 g.CurrentCell = Rows(g).First(Function(r) r.Cells("Title").Value = title).Cells(1)
                 Return True
             End Function)
    End Sub

    ''' <summary>The main window's campaign grid, one "ID|Title|Status|SendTime" line per row.</summary>
    Public Function Campaigns() As String()
        Dim g = CType(Ctl("frmMain", "dgvCampaigns"), DataGridView)
        Return OnUi(Function() Rows(g).Select(Function(r) String.Join("|", {r.Cells(1).Value, r.Cells("Title").Value, r.Cells("Status").Value, r.Cells("SendTime").Value})).ToArray())
    End Function

    Private Function Rows(g As DataGridView) As DataGridViewRow()
        Return Enumerable.Range(0, g.Rows.Count).Select(Function(i) g.Rows(i)).ToArray()
    End Function

    Public Sub Close()
        OnUi(Function()
                 main.Close()
                 Return True
             End Function)
    End Sub

End Class
