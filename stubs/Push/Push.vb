' Stand-in for the push notification service BWMonitor calls (a WCF REST service under the IIS
' application WcfSignalPush). It answers
'   GET /WcfSignalPush/service1.svc/wbh/sendPushAldelix?UserCode=...&Msg=...&NomeCentro=...
' on 127.0.0.1:<port>, records each push in <data folder>/push-NNNN.txt (lines "UserCode=...",
' "NomeCentro=...", then "Msg=" and the decoded message) and answers with the record's name.
' Start: mono Push.exe <port> <data folder>
Module Program

    Private Const Operation As String = "/WcfSignalPush/service1.svc/wbh/sendPushAldelix"

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Push.exe <port> <data folder>")
            Return 2
        End If
        Dim dataFolder As String = args(1)
        Directory.CreateDirectory(dataFolder)
        Dim count As Integer = Directory.GetFiles(dataFolder, "push-*.txt").Length

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("push stand-in on 127.0.0.1:" & args(0) & ", records in " & dataFolder)

        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim raw As String = ctx.Request.RawUrl
            Dim q As Integer = raw.IndexOf("?"c)
            Dim path As String = If(q < 0, raw, raw.Substring(0, q))
            Dim answer As String
            If ctx.Request.HttpMethod = "GET" AndAlso String.Equals(path, Operation, StringComparison.OrdinalIgnoreCase) Then
                Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                If q >= 0 Then
                    For Each pair As String In raw.Substring(q + 1).Split("&"c)
                        Dim eq As Integer = pair.IndexOf("="c)
                        If eq > 0 Then values(pair.Substring(0, eq)) = Uri.UnescapeDataString(pair.Substring(eq + 1))
                    Next
                End If
                count += 1
                answer = "push-" & count.ToString("0000")
                File.WriteAllText(System.IO.Path.Combine(dataFolder, answer & ".txt"),
                                  "UserCode=" & Value(values, "UserCode") & vbCrLf &
                                  "NomeCentro=" & Value(values, "NomeCentro") & vbCrLf &
                                  "Msg=" & Value(values, "Msg"))
                Console.WriteLine(answer & ": " & Value(values, "UserCode"))
                ctx.Response.StatusCode = 200
            Else
                answer = "Endpoint not found."
                ctx.Response.StatusCode = 404
            End If
            Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(answer)
            ctx.Response.ContentType = "text/plain; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Function

    Private Function Value(ByVal values As Dictionary(Of String, String), ByVal key As String) As String
        Return If(values.ContainsKey(key), values(key), "")
    End Function

End Module
