' ServicePay stand-in: a small local replacement for the ServicePay REST service that 005_DorveVex calls. It is not
' the real service; it answers only the four calls DorveVex makes, with the shapes DorveVex sends and reads:
'   POST sale               new sale, or with previous_sale_id and replace_sale "Y" a replacement of that sale
'   POST sale/cancel        the sale and its open instalments become CANCELED
'   POST instalment/close   the instalment becomes CLOSED
'   GET  sale/{id}          the sale as it stands (NEW/ACTIVE turn ACTIVE once an instalment is PAID, CLOSED once all are)
' Start: mono ServicePay.exe <port> <data folder> <API key> <secret key>, then URL_ServicePay = http://127.0.0.1:<port>/
' Each request needs "Authorization: Bearer <token>", token = Base64(AES-CBC(secret key, IV, IV + "<API key>?<ms>")).
' Business errors (bad token, unknown sale or instalment, missing field) are answered HTTP 200 with outcome.success false.
' Sales and instalments are kept in <data folder>/sales.json, read again on every request, so a user or a test can
' edit it (e.g. set an instalment's "instalment_status" to "PAID"). Every request is appended to
' <data folder>/received.txt as one line "METHOD /path body".
Module Program

    Private ApiKey As String
    Private SecretKey As String
    Private DataFolder As String
    Private ReadOnly Json As New JavaScriptSerializer()

    Function Main(args() As String) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("usage: ServicePay.exe <port> <data folder> <API key> <secret key>")
            Return 2
        End If
        DataFolder = args(1)
        ApiKey = args(2)
        SecretKey = args(3)
        Directory.CreateDirectory(DataFolder)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("ServicePay stand-in on http://127.0.0.1:" & args(0) & "/")
        Do
            Dim ctx = listener.GetContext()
            Try
                Answer(ctx)
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                Try
                    ctx.Response.StatusCode = 500
                    ctx.Response.Close()
                Catch
                End Try
            End Try
        Loop
    End Function

    Private Sub Answer(ctx As HttpListenerContext)
        Dim body As String
        Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            body = r.ReadToEnd()
        End Using
        Dim method = ctx.Request.HttpMethod
        Dim route = ctx.Request.Url.AbsolutePath.Trim("/"c)
        File.AppendAllText(Path.Combine(DataFolder, "received.txt"), method & " /" & route & " " & body & vbLf)

        Dim reply As Dictionary(Of String, Object)
        If Not TokenValid(ctx.Request.Headers("Authorization")) Then
            reply = Failure("AUTH01", "Unauthorized", "invalid or missing Bearer token")
        Else
            Dim sales = Load()
            Dim request = If(body = "", New Dictionary(Of String, Object), Json.Deserialize(Of Dictionary(Of String, Object))(body))
            If method = "POST" And route = "sale" Then
                reply = NewSale(sales, request)
            ElseIf method = "POST" And route = "sale/cancel" Then
                reply = CancelSale(sales, request)
            ElseIf method = "POST" And route = "instalment/close" Then
                reply = CloseInstalment(sales, request)
            ElseIf method = "GET" And route.StartsWith("sale/") Then
                reply = ReadSale(sales, route.Substring(5))
            Else
                ctx.Response.StatusCode = 404
                ctx.Response.Close()
                Return
            End If
            Save(sales)
        End If

        Dim bytes = Encoding.UTF8.GetBytes(Json.Serialize(reply))
        ctx.Response.ContentType = "application/json"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    ' The IV travels encrypted as the first block, so any IV decrypts the rest; the first 16 bytes are dropped.
    Private Function TokenValid(header As String) As Boolean
        If header Is Nothing OrElse Not header.StartsWith("Bearer ") Then Return False
        Try
            Using aes As New AesCryptoServiceProvider()
                aes.Key = Encoding.ASCII.GetBytes(SecretKey)
                aes.IV = New Byte(15) {}
                Dim data = Convert.FromBase64String(header.Substring(7))
                Dim plain = aes.CreateDecryptor().TransformFinalBlock(data, 0, data.Length)
                If plain.Length <= 16 Then Return False
                Dim text = Encoding.UTF8.GetString(plain, 16, plain.Length - 16)
                Dim q = text.LastIndexOf("?"c)
                Dim stamp As Long
                Return q > 0 AndAlso text.Substring(0, q) = ApiKey AndAlso Long.TryParse(text.Substring(q + 1), stamp)
            End Using
        Catch ex As CryptographicException
            Return False
        Catch ex As FormatException
            Return False
        End Try
    End Function

    Private Function NewSale(sales As ArrayList, request As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        If String.IsNullOrEmpty(Text(request, "customer_email")) Then Return Failure("SALE01", "Bad request", "customer_email is required")
        If Not TypeOf Value(request, "instalments") Is ArrayList Then Return Failure("SALE02", "Bad request", "instalments is required")
        Dim previous As Dictionary(Of String, Object) = Nothing
        If request.ContainsKey("previous_sale_id") Then
            previous = Find(sales, request("previous_sale_id"))
            If previous Is Nothing Then Return Failure("SALE03", "Sale not found", "previous sale " & request("previous_sale_id").ToString() & " is unknown")
        End If

        Dim id = NextId(sales)
        Dim sale As New Dictionary(Of String, Object)
        sale("sale_id") = id
        For Each key In {"previous_sale_id", "merchant_code", "customer_email", "service", "sale_date", "sale_amount", "name", "surname"}
            sale(key) = Value(request, key)
        Next
        sale("sale_status") = "NEW"
        Dim instalments As New ArrayList()
        For Each sent As Dictionary(Of String, Object) In CType(request("instalments"), ArrayList)
            id += 1
            instalments.Add(New Dictionary(Of String, Object) From {
                {"instalment_id", id}, {"amount", Value(sent, "amount")},
                {"expiry_date", Value(sent, "expiry_date")}, {"instalment_status", "PLANNED"}})
        Next
        sale("instalments") = instalments
        If previous IsNot Nothing AndAlso Text(request, "replace_sale") = "Y" Then Cancel(previous)
        sales.Add(sale)
        Return Success(sale)
    End Function

    Private Function CancelSale(sales As ArrayList, request As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim sale = Find(sales, Value(request, "sale_id"))
        If sale Is Nothing Then Return Failure("SALE04", "Sale not found", "sale " & Text(request, "sale_id") & " is unknown")
        Cancel(sale)
        Return Success(sale)
    End Function

    Private Sub Cancel(sale As Dictionary(Of String, Object))
        sale("sale_status") = "CANCELED"
        For Each inst As Dictionary(Of String, Object) In Instalments(sale)
            If Text(inst, "instalment_status") <> "PAID" And Text(inst, "instalment_status") <> "CLOSED" Then inst("instalment_status") = "CANCELED"
        Next
    End Sub

    Private Function CloseInstalment(sales As ArrayList, request As Dictionary(Of String, Object)) As Dictionary(Of String, Object)
        Dim sale = Find(sales, Value(request, "sale_id"))
        If sale Is Nothing Then Return Failure("SALE04", "Sale not found", "sale " & Text(request, "sale_id") & " is unknown")
        For Each inst As Dictionary(Of String, Object) In Instalments(sale)
            If Text(inst, "instalment_id") = Text(request, "instalment_id") Then
                inst("instalment_status") = "CLOSED"
                Return Success(inst)
            End If
        Next
        Return Failure("INST01", "Instalment not found", "instalment " & Text(request, "instalment_id") & " is not in sale " & Text(request, "sale_id"))
    End Function

    Private Function ReadSale(sales As ArrayList, id As String) As Dictionary(Of String, Object)
        Dim sale = Find(sales, id)
        If sale Is Nothing Then Return Failure("SALE04", "Sale not found", "sale " & id & " is unknown")
        Dim status = Text(sale, "sale_status")
        If status = "NEW" Or status = "ACTIVE" Then
            Dim paid = 0, open = 0
            For Each inst As Dictionary(Of String, Object) In Instalments(sale)
                Select Case Text(inst, "instalment_status")
                    Case "PAID" : paid += 1
                    Case "PLANNED", "UNSOLVED", "ERROR" : open += 1
                End Select
            Next
            If paid > 0 Then sale("sale_status") = If(open = 0, "CLOSED", "ACTIVE")
        End If
        Return Success(sale)
    End Function

    Private Function Load() As ArrayList
        Dim file = Path.Combine(DataFolder, "sales.json")
        If Not IO.File.Exists(file) Then Return New ArrayList()
        Return Json.Deserialize(Of ArrayList)(IO.File.ReadAllText(file))
    End Function

    Private Sub Save(sales As ArrayList)
        File.WriteAllText(Path.Combine(DataFolder, "sales.json"), Json.Serialize(sales))
    End Sub

    Private Function Find(sales As ArrayList, id As Object) As Dictionary(Of String, Object)
        For Each sale As Dictionary(Of String, Object) In sales
            If Text(sale, "sale_id") = Convert.ToString(id) Then Return sale
        Next
        Return Nothing
    End Function

    ' Sale and instalment IDs share one sequence, starting above 1000.
    Private Function NextId(sales As ArrayList) As Long
        Dim last As Long = 1000
        For Each sale As Dictionary(Of String, Object) In sales
            last = Math.Max(last, CLng(sale("sale_id")))
            For Each inst As Dictionary(Of String, Object) In Instalments(sale)
                last = Math.Max(last, CLng(inst("instalment_id")))
            Next
        Next
        Return last + 1
    End Function

    Private Function Instalments(sale As Dictionary(Of String, Object)) As ArrayList
        Return If(TryCast(Value(sale, "instalments"), ArrayList), New ArrayList())
    End Function

    Private Function Value(d As Dictionary(Of String, Object), key As String) As Object
        Return If(d.ContainsKey(key), d(key), Nothing)
    End Function

    Private Function Text(d As Dictionary(Of String, Object), key As String) As String
        Return Convert.ToString(Value(d, key))
    End Function

    Private Function Success(data As Object) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"outcome", New Dictionary(Of String, Object) From {{"success", True}, {"code", "0"}, {"message", "OK"}, {"description", ""}}},
            {"data", data}}
    End Function

    Private Function Failure(code As String, message As String, description As String) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"outcome", New Dictionary(Of String, Object) From {{"success", False}, {"code", code}, {"message", message}, {"description", description}}}}
    End Function

End Module
