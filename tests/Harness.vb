' Test helpers: run a built program or stand-in as a user does (mono, MONO_IOMAP=all, an NTLM user file),
' and reach the SQL Server stand-in that every program test shares.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Harness

    Public ReadOnly RepoRoot As String = FindRoot()
    Private sqlProcess As Process
    Private sqlPort As Integer
    Private sqlData As String
    Private dbCount As Integer

    Private Function FindRoot() As String
        Dim d = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(d, "README.md")) AndAlso Directory.Exists(Path.Combine(d, "stubs"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        Loop
        Return d
    End Function

    ''' <summary>A fresh copy of a built program's folder (e.g. "005_DorveVex/src"), so each test has its own log and settings.</summary>
    Public Function Install(projectFolder As String, exeName As String) As String
        Dim target = Path.Combine(Path.GetTempPath(), "suite-" & Guid.NewGuid().ToString("N"))
        CopyTree(Path.Combine(RepoRoot, projectFolder, "bin", "Debug", "net48"), target)
        Return Path.Combine(target, exeName)
    End Function

    Private Sub CopyTree(source As String, target As String)
        Directory.CreateDirectory(target)
        ' logs left by earlier runs of the built program stay behind
        For Each f In Directory.GetFiles(source).Where(Function(n) Not n.EndsWith(".log"))
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        For Each d In Directory.GetDirectories(source)
            CopyTree(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub

    Public Function NtlmUserFile() As String
        Dim f = Path.Combine(Path.GetTempPath(), "suite-ntlm-user")
        If Not File.Exists(f) Then File.WriteAllText(f, "SUITE:tester:secret" & vbLf)
        Return f
    End Function

    ''' <summary>Starts "mono exe args" as a user does; the caller waits on it or kills it.</summary>
    Public Function StartExe(exe As String, args As String) As Process
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args)
        psi.UseShellExecute = False
        psi.WorkingDirectory = Path.GetDirectoryName(exe)
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("NTLM_USER_FILE") = NtlmUserFile()
        Dim p = Process.Start(psi)
        p.BeginOutputReadLine()
        p.BeginErrorReadLine()
        Return p
    End Function

    ''' <summary>Runs a program to its end and gives its exit code (-1 shows as 255 on Linux).</summary>
    Public Function RunExe(exe As String, args As String, Optional timeoutSeconds As Integer = 120) As Integer
        Using p = StartExe(exe, args)
            If Not p.WaitForExit(timeoutSeconds * 1000) Then
                p.Kill()
                Throw New TimeoutException(exe & " " & args & " did not end")
            End If
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    Public Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Public Sub WaitForPort(port As Integer)
        For i = 1 To 300
            Try
                Using c As New TcpClient()
                    c.Connect(IPAddress.Loopback, port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("nothing listens on port " & port)
    End Sub

    Public Function StandIn(name As String) As String
        Return Path.Combine(RepoRoot, "stubs", name, "bin", "Debug", "net48", name & ".exe")
    End Function

    ''' <summary>The SQL Server stand-in's address, as the programs take it ("127.0.0.1,port"); started once for the run.</summary>
    Public Function SqlServer() As String
        If sqlProcess Is Nothing Then
            sqlPort = FreePort()
            sqlData = Path.Combine(Path.GetTempPath(), "suite-sql-" & Guid.NewGuid().ToString("N"))
            sqlProcess = StartExe(StandIn("SqlServer"), sqlPort & " """ & sqlData & """")
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not sqlProcess.HasExited Then sqlProcess.Kill()
            WaitForPort(sqlPort)
        End If
        Return "127.0.0.1," & sqlPort
    End Function

    ''' <summary>A new database made from a program's schema (e.g. "005_DorveVex/sql/schema.sql") with the stand-in's script mode.</summary>
    Public Function NewDatabase(schema As String) As String
        SqlServer()
        dbCount += 1
        Dim db = "T" & Process.GetCurrentProcess().Id & "_" & dbCount
        Dim code = RunExe(StandIn("SqlServer"), """" & sqlData & """ -d " & db & " -i """ & Path.Combine(RepoRoot, schema) & """")
        If code <> 0 Then Throw New Exception("schema " & schema & " failed: " & code)
        Return db
    End Function

    Public Function Connect(db As String) As SqlConnection
        Dim c As New SqlConnection("Server=" & SqlServer() & ";Database=" & db & ";User ID=tester;Password=secret;MultipleActiveResultSets=True")
        c.Open()
        Return c
    End Function

    ''' <summary>Runs a statement with values as parameters (@p0, @p1, ...) and gives the rows it returns, if any.</summary>
    Public Function Sql(db As String, statement As String, ParamArray values() As Object) As DataTable
        Using c = Connect(db), cmd As New SqlCommand(statement, c)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Dim t As New DataTable()
            Using r = cmd.ExecuteReader()
                t.Load(r)
            End Using
            Return t
        End Using
    End Function

    Public Function Scalar(db As String, statement As String, ParamArray values() As Object) As Object
        Dim t = Sql(db, statement, values)
        Return If(t.Rows.Count = 0, Nothing, t.Rows(0)(0))
    End Function

End Module
