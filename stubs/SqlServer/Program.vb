' Stand-in for Microsoft SQL Server: a TDS server on 127.0.0.1 for System.Data.SqlClient that hands the T-SQL,
' translated, to SQLite (Mono.Data.Sqlite over the system's libsqlite3), one <database>.sqlite file per database.
'   SqlServer.exe [port] [data folder]                  serve (defaults 1433 and "data")
'   SqlServer.exe [data folder] -d <DB> -i <file.sql>   run a T-SQL script (GO separators allowed) into DB and exit
'                                                       (creating DB; a login never creates one)
Module Program

    Function Main(args As String()) As Integer
        Dim port = 1433, folder = "data", db = "master", script As String = Nothing
        Dim i = 0
        Do While i < args.Length
            If args(i) = "-d" AndAlso i + 1 < args.Length Then
                i += 1
                db = args(i)
            ElseIf args(i) = "-i" AndAlso i + 1 < args.Length Then
                i += 1
                script = args(i)
            ElseIf args(i) <> "" AndAlso args(i).All(AddressOf Char.IsDigit) Then
                port = CInt(args(i))
            Else
                folder = args(i)
            End If
            i += 1
        Loop
        Directory.CreateDirectory(folder)
        Engine.Folder = folder
        If script IsNot Nothing Then Return RunScript(db, script)
        If Console.IsOutputRedirected AndAlso File.Exists("/proc/self/stat") Then
            Dim watch As New Threading.Thread(AddressOf EndWithParent)
            watch.IsBackground = True
            watch.Start()
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & port & ", databases in " & Path.GetFullPath(folder))
        Do
            Dim conn As New TdsConnection(listener.AcceptTcpClient())
            Dim t As New Threading.Thread(AddressOf conn.Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Function

    ''' <summary>Started by another program (a test run): stop when that program has ended.</summary>
    Private Sub EndWithParent()
        Dim parent = Function() File.ReadAllText("/proc/self/stat").Split(")"c).Last().Trim().Split(" "c)(1)
        Dim first = parent()
        Do While parent() = first
            Threading.Thread.Sleep(1000)
        Loop
        Environment.Exit(0)
    End Sub

    Private Function RunScript(db As String, file As String) As Integer
        Try
            Using e As New Engine(db)
                For Each batch In Regex.Split(IO.File.ReadAllText(file), "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    For Each r In e.Run(batch, Nothing)
                        If r.Err IsNot Nothing Then
                            Console.Error.WriteLine(file & ": " & r.Err & vbLf & "  in: " & r.Source)
                            Return 1
                        End If
                    Next
                Next
            End Using
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(file & ": " & ex.Message)
            Return 1
        End Try
    End Function

End Module
