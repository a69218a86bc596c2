Imports System.IO
Imports System.Text
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Net
Imports System.Security.Cryptography

Partial Public Class Form1
    Inherits Form

#Region "FunctionService"

    ''' <summary>
    ''' Appends content to the file at path, creating the file if needed. A failure is printed to
    ''' the console and never reaches the caller, so logging cannot break the code that logs.
    ''' </summary>
    Private Sub WriteToFile(ByVal content As String, ByVal path As String)
        Dim sw As StreamWriter = Nothing

        Try

            ' The True argument opens the file in append mode, so each call adds to the end.
            sw = New StreamWriter(path, True)
            sw.Write(content)

        Catch ex As IOException       'Generic I/O Exception, e.g., Writing to a file already open for writing
            ' The I/O branch and the general branch print the same details, and neither rethrows.
            Console.WriteLine(ex.Message)
            Console.Write(ex.StackTrace)
            If (ex.InnerException IsNot Nothing) Then
                Console.WriteLine()
                Console.WriteLine(ex.InnerException.Message)
                Console.Write(ex.InnerException.StackTrace)
            End If
        Catch ex As Exception         'Unknown Exception
            Console.WriteLine(ex.Message)
            Console.Write(ex.StackTrace)
            If (ex.InnerException IsNot Nothing) Then
                Console.WriteLine()
                Console.WriteLine(ex.InnerException.Message)
                Console.Write(ex.InnerException.StackTrace)
            End If
        Finally
            ' Close runs in Finally, so the file is released even after a failed write.
            If sw IsNot Nothing Then
                sw.Close()
            End If

        End Try
        Exit Sub
    End Sub
    ''' <summary>
    ''' Returns True for DBNull, for Nothing and for text of only spaces. Trim(Nothing) gives "", so
    ''' Nothing is caught by the second test, and any other value is turned into text by Trim.
    ''' </summary>
    Function Nullo_Vuoto(ByVal NomeVar) As Boolean
        Try
            ' The result is set to False first, so if Trim throws, False is still what the caller
            ' gets after the error is logged.
            Nullo_Vuoto = False
            If IsDBNull(NomeVar) Then
                Nullo_Vuoto = True
                Exit Function
            End If
            If Trim(NomeVar) = "" Then
                Nullo_Vuoto = True
                Exit Function
            End If
        Catch ex As System.Exception
            ' GetCurrentMethod puts this function's signature into the log line, and LogFile is
            ' the path every helper here writes to.
            WriteToFile(Date.Now.ToString + " - Errore funzione " + System.Reflection.MethodBase.GetCurrentMethod().ToString() + ": " + ex.Message + vbNewLine, LogFile)
        End Try
        Exit Function

    End Function
    ''' <summary>
    ''' Wraps the text in single quotes and doubles each inner quote, so l'anno becomes 'l''anno' as
    ''' a SQL literal.
    ''' </summary>
    Public Function CChrQ(ByVal c As String) As String
        Return "'" + Replace(c, "'", "''") + "'"
    End Function
    ''' <summary>
    ''' Nothing gives the text Null. Any other value is written as the ODBC date escape {d
    ''' 'yyyy-MM-dd'}, whose layout does not depend on the server's language.
    ''' </summary>
    Public Function Data_SqlQ(ByVal Dat) As Object
        ' Converte la data nel formato americano per le query
        If IsNothing(Dat) Then
            Data_SqlQ = "Null"
        Else
            ' Year, month and day are formatted separately and joined with dashes, so the
            ' separators never come from regional settings.
            Data_SqlQ = "{d '" & Format(Dat, "yyyy") & "-" & Format(Dat, "MM") & "-" & Format(Dat, "dd") & "'}"
        End If
    End Function
    ''' <summary>
    ''' Only the time of Orario is kept, placed on the fixed day 1900-1-1 inside quotes, as in
    ''' '1900-1-1 14:05:09'. Nothing gives Null.
    ''' </summary>
    Public Function Ora_SqlG(ByVal Orario) As Object
        ' Converte la data nel formato americano per le query
        If IsNothing(Orario) Then
            Ora_SqlG = "Null"
        Else
            Ora_SqlG = "'1900-1-1 " & Format(Orario, "HH") & ":" & Format(Orario, "mm") & ":" & Format(Orario, "ss") & "'"
        End If
    End Function
    ''' <summary>
    ''' Nothing becomes the number 0 rather than text, and any other value becomes a Convert(Float,
    ''' ...) expression.
    ''' </summary>
    Public Function Num_SqlQ(ByVal Numero) As Object
        Dim Campo As String
        Dim Virg As Short

        ' Convertod il numero per l'inserimento o aggiornamento nella base dati SQL
        If IsNothing(Numero) Then
            Num_SqlQ = 0
        Else
            ' Str always uses a period as the decimal separator and puts a leading space before
            ' non-negative numbers. So 3.5 gives " 3.5", and the result is "Convert(Float,  3.5)".
            Campo = Str(Numero)
            ' The first comma in the text, if any, is overwritten in place with a period.
            Virg = InStr(Campo, ",")
            If Virg > 0 Then Mid(Campo, Virg, 1) = "."
            Num_SqlQ = "Convert(Float, " & Campo & ")"
        End If
    End Function

    ''' <summary>
    ''' The key is the ASCII bytes of sKey, whose length must be 16, 24 or 32, or the Key setter
    ''' throws. The result is Base64 of one encryption pass using the provider's default CBC mode
    ''' and PKCS7 padding.
    ''' </summary>
    Function AES_Encrypt(dataToEncrypt As String, sKey As String) As Object
        Dim aes As AesCryptoServiceProvider = New AesCryptoServiceProvider()
        aes.KeySize = 128
        ' Setting Key after KeySize changes the size to the key's own length, so 128 bits holds
        ' only for a 16-byte sKey.
        aes.Key = System.Text.Encoding.ASCII.GetBytes(sKey)

        ' generating and storing IV
        Dim iv(15) As Byte
        ' A new random IV is drawn on every call, so the same text and key give different output
        ' each time.
        Dim rand As RandomNumberGenerator = RandomNumberGenerator.Create()
        rand.GetBytes(iv)
        aes.IV = iv

        Dim crypto As ICryptoTransform = aes.CreateEncryptor()

        Dim ms As IO.MemoryStream = New IO.MemoryStream()
        Dim cs As CryptoStream = New CryptoStream(ms, crypto, CryptoStreamMode.Write)

        Dim bytes As Byte() = New System.Text.UTF8Encoding(True).GetBytes(dataToEncrypt)

        ' storing iv to output message
        cs.Write(iv, 0, iv.Length)
        ' Both writes go through cs, so the 16 IV bytes are encrypted as the first block and the
        ' text follows in the same CBC stream.
        cs.Write(bytes, 0, bytes.Length)
        ' Close flushes the final padded block into ms. ToArray still works on the closed
        ' MemoryStream.
        cs.Close()

        Return Convert.ToBase64String(ms.ToArray())
    End Function
    ''' <summary>
    ''' Derives a 32-byte key from the MD5 of pass and encrypts input in CBC mode with PKCS7
    ''' padding. The IV is the one the RijndaelManaged object creates for itself, and only the
    ''' ciphertext is returned in Base64. Any failure returns "".
    ''' </summary>
    Function AES_Encrypt_old(ByVal input As String, ByVal pass As String) As String
        'Declare a new Rijndael (AES) object.
        Dim AES As New System.Security.Cryptography.RijndaelManaged

        'Declare a string to hold the Hash.
        Dim strHash As String
        Dim strHashOut As String

        'Declare a new instance of the MD5CryptoServiceProvider object.
        Dim Csp As New System.Security.Cryptography.MD5CryptoServiceProvider
        strHashOut = ""
        Try


            'Create a byte array to hold the hash.
            Dim byteHash() As Byte

            'Create another byte array to hold the output.
            Dim byteEncrypted() As Byte

            'We're using a 256 bit key so make a byte array
            'that's 32 elements.
            Dim byteTemp(0 To 31) As Byte

            'Create the hash value from the array of bytes.
            byteHash = Csp.ComputeHash(System.Text.Encoding.UTF8.GetBytes(pass))

            'Copy the relevant bytes to make up the 32
            'byte key.
            Array.Copy(byteHash, 0, byteTemp, 0, 16)
            ' The second copy starts at 15, so byte 15 is overwritten with hash byte 0, bytes 16
            ' to 30 take hash bytes 1 to 15, and byte 31 keeps its initial value.
            Array.Copy(byteHash, 0, byteTemp, 15, 16)

            'Assign the 256 bit key to the encryption object.
            AES.Key = byteTemp

            AES.Mode = System.Security.Cryptography.CipherMode.CBC
            AES.Padding = System.Security.Cryptography.PaddingMode.PKCS7

            Dim encrypt As System.Security.Cryptography.ICryptoTransform = AES.CreateEncryptor()
            Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(input)

            ' TransformFinalBlock encrypts the whole buffer, padding included, in a single call.
            Dim hash As String = Convert.ToBase64String(encrypt.TransformFinalBlock(buffer, 0, buffer.Length))
            strHashOut = hash
            Return hash

        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Sends jsonDataBytes with the given method and content type and a bearer token, and returns
    ''' the response body. Any error, including an HTTP error status, is logged and the function
    ''' returns Nothing.
    ''' </summary>
    Private Function SendRequest(uri As String, jsonDataBytes As Byte(), contentType As String, method As String, token As String) As String
        Dim response As String

        Try
            Dim request As WebRequest = WebRequest.Create(uri)
            request.ContentType = contentType
            request.Method = method
            ' The bearer header is added on every call, even when token is empty.
            request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & token)

            ' An empty array sends no body. A Nothing array throws here and ends in the Catch.
            If jsonDataBytes.Length > 0 Then
                ' Adding request body, if any.
                request.ContentLength = jsonDataBytes.Length
                Dim stream As System.IO.Stream = request.GetRequestStream()
                stream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
                stream.Close()
            End If

            ' GetResponse throws on a 4xx or 5xx status, so an error response body is never read
            ' here.
            Dim responseStream As System.IO.Stream = request.GetResponse().GetResponseStream()
            Dim responseReader As StreamReader = New StreamReader(responseStream)
            response = responseReader.ReadToEnd()
            responseReader.Close()
            responseStream.Close()
            Return response
        Catch ex As Exception
            ' After logging, control leaves the Try with no Return, so the result is Nothing.
            WriteToFile(Date.Now.ToString + " - Errore funzione " + System.Reflection.MethodBase.GetCurrentMethod().ToString() + ": " + ex.Message + vbNewLine, LogFile)
        End Try
    End Function
    ''' <summary>
    ''' Rounds a money value by reading its text form, which works only when the current culture
    ''' writes a comma as the decimal separator. Empty input or DBNull gives 0, and text with no
    ''' comma is returned as a Double unchanged.
    ''' </summary>
    Private Function Conversione_Euro_Dett(Valore As Object, Optional ByVal ArrDex As Object = 0)
        ' ArrDex = 0 => 4 decimali alla seconda
        Dim Erdx As Integer
        Dim Dex As Integer
        Dim dopoVirgola As String
        Dim Posvir As Integer
        Dim c3 As Integer

        Try
            If Nullo_Vuoto(Valore) Then
                Conversione_Euro_Dett = 0
                Exit Function
            End If
            ' Rounding to 10 decimals first caps the number of digits the text conversion below
            ' can produce.
            Valore = Math.Round(Valore, 10)
            dopoVirgola = Valore
            Posvir = InStr(1, dopoVirgola, ",")
            If Posvir = 0 Then
                Conversione_Euro_Dett = CDbl(dopoVirgola)
                Exit Function
            End If
            ' Erdx counts the decimals, so "12,3456" has Posvir 3 and Erdx 4.
            Erdx = Len(dopoVirgola) - Posvir
            If Erdx <= 2 Then
                ' With two decimals or fewer, ArrDex 1 rounds to a whole number with CLng, which
                ' rounds .5 to the even neighbour. Any other ArrDex returns the value as it is.
                If ArrDex = 1 Then
                    Conversione_Euro_Dett = CLng(dopoVirgola)
                Else
                    Conversione_Euro_Dett = CDbl(dopoVirgola)
                End If
            Else
                If ArrDex = 0 Then
                    ' arrotondamento per eccesso o per difetto
                    ' terzo decimale
                    c3 = CInt(Mid(dopoVirgola, Posvir + 3, 1))
                    ' The third decimal decides the rounding. For "12,3456", c3 is 5, Left keeps
                    ' "12,34" and 0.01 is added, giving 12.35. Math.Sign subtracts instead for
                    ' negatives, so -12,345 becomes -12.35.
                    If c3 < 5 Then
                        Conversione_Euro_Dett = CDbl(Microsoft.VisualBasic.Left(dopoVirgola, Posvir + 2))
                    Else
                        Conversione_Euro_Dett = CDbl(Microsoft.VisualBasic.Left(dopoVirgola, Posvir + 2)) + 0.01 * Math.Sign(Valore)
                    End If
                Else
                    ' The first two decimals choose a half-unit step. For 7,456, Dex is 45, giving
                    ' 7 + 0.5 = 7.5; Dex under 10 gives 7, and Dex of 60 or more gives 8.
                    Dex = CInt(Mid(dopoVirgola, Posvir + 1, 2))
                    If Dex < 10 Then
                        Conversione_Euro_Dett = CDbl(Microsoft.VisualBasic.Left(dopoVirgola, Posvir - 1))
                    ElseIf Dex >= 10 And Dex < 60 Then
                        Conversione_Euro_Dett = CDbl(Microsoft.VisualBasic.Left(dopoVirgola, Posvir - 1)) + 0.5 * Math.Sign(Valore)
                    Else
                        Conversione_Euro_Dett = CDbl(Microsoft.VisualBasic.Left(dopoVirgola, Posvir - 1)) + Math.Sign(Valore)
                    End If
                End If
            End If

        Catch ex As System.Exception
            WriteToFile(Date.Now.ToString + " - Errore funzione " + System.Reflection.MethodBase.GetCurrentMethod().ToString() + ": " + ex.Message + vbNewLine, LogFile)
            ' The error is logged and then rethrown, so the caller still sees the failure.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Maps a status text to a code using a separate table for op 1 and op 2. "CLOSED" is 4 under
    ''' both, but "PAID" is 3 only under op 2. Any unlisted text or op returns 0, the Integer
    ''' default.
    ''' </summary>
    Private Function Get_Stato_ServicePay(op As Integer, DesStato As String) As Integer

        Try
            Select Case op
                Case 1
                    Select Case DesStato
                        Case "NEW"
                            Get_Stato_ServicePay = 1
                        Case "ACTIVE"
                            Get_Stato_ServicePay = 2
                        Case "BLOCKED"
                            Get_Stato_ServicePay = 3
                        Case "CLOSED"
                            Get_Stato_ServicePay = 4
                        Case "CANCELED"
                            Get_Stato_ServicePay = 5
                    End Select
                Case 2
                    Select Case DesStato
                        Case "PLANNED"
                            Get_Stato_ServicePay = 1
                        Case "UNSOLVED"
                            Get_Stato_ServicePay = 2
                        Case "PAID"
                            Get_Stato_ServicePay = 3
                        Case "CLOSED"
                            Get_Stato_ServicePay = 4
                        Case "CANCELED"
                            Get_Stato_ServicePay = 5
                        Case "ERROR"
                            Get_Stato_ServicePay = 6
                    End Select
            End Select


            Exit Function
        Catch ex As System.Exception
            WriteToFile(Date.Now.ToString + " - Errore funzione " + System.Reflection.MethodBase.GetCurrentMethod().ToString() + ": " + ex.Message + vbNewLine, LogFile)
        End Try

    End Function

#End Region
#Region "Database Utility"


    ''' <summary>
    ''' Runs SELECT TOP 1 NomeCampo FROM NomeTabella, with WHERE Condizione when given. It returns
    ''' the first column of that row, or Nothing when there is no row or the value is DBNull. Errors
    ''' are logged and rethrown.
    ''' </summary>
    Public Function DLookupQ(NomeCampo, NomeTabella, Optional ByVal Condizione = Nothing, Optional ByVal ReturnNull = Nothing) As Object
        Dim comando As New SqlCommand

        Dim adp As New SqlDataAdapter
        Dim rsTable As SqlDataReader
        Dim Strin As String
        Dim Pfrom As Integer
        Dim Fino As String
        Dim Pto As Integer

        Using conn As SqlConnection = New SqlConnection(ConnString)

            Try
                conn.Open()


                comando.Connection = conn

                comando.CommandType = CommandType.Text

                ' When NomeTabella is a whole SELECT, its select list is replaced. "SELECT a FROM
                ' T ORDER BY a" keeps "FROM T " and becomes "SELECT TOP 1 NomeCampo FROM T ".
                If Microsoft.VisualBasic.Left(Trim(NomeTabella), 6) = "SELECT" Then
                    Pfrom = InStr(1, NomeTabella, "FROM", CompareMethod.Text)
                    Fino = Microsoft.VisualBasic.Right(NomeTabella, Len(NomeTabella) - Pfrom + 1)
                    ' Everything from ORDER BY onward is cut off, so the row TOP 1 picks is not
                    ' ordered.
                    Pto = InStr(1, Fino, "ORDER BY", CompareMethod.Text)
                    If Pto <> 0 Then
                        Fino = Microsoft.VisualBasic.Left(Fino, Pto - 1)
                    End If
                    Strin = "SELECT TOP 1 " & NomeCampo & " "
                    Strin = Strin & Fino

                Else
                    Strin = "SELECT TOP 1 " & NomeCampo
                    Strin = Strin & " FROM " & NomeTabella
                End If

                ' Condizione is raw SQL text placed after WHERE. Nothing or blank means no filter.
                If Not Nullo_Vuoto(Condizione) Then
                    If Not Nullo_Vuoto(Condizione) Then Strin = Strin & " WHERE " & Condizione
                End If


                comando.CommandText = Strin
                adp.SelectCommand = comando

                rsTable = adp.SelectCommand.ExecuteReader()

                If rsTable.HasRows Then
                    ' TOP 1 returns at most one row, so this loop runs once at most.
                    While rsTable.Read()
                        If Not IsDBNull(rsTable.Item(0)) Then
                            DLookupQ = rsTable.Item(0)
                        Else
                            DLookupQ = Nothing
                        End If
                    End While
                Else
                    DLookupQ = Nothing
                End If
                ' The reader is closed before the Using block disposes the connection.
                rsTable.Close()
                rsTable = Nothing

            Catch ex As System.Exception
                WriteToFile(Date.Now.ToString + " - Errore funzione " + System.Reflection.MethodBase.GetCurrentMethod().ToString() + ": " + ex.Message + vbNewLine, LogFile)
                Throw
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Counts rows of NomeTabella, with WHERE Condizione when given. NomeCampo "*" uses Count(*);
    ''' otherwise op 0 uses Count([NomeCampo]) and any other op uses Count(Distinct [NomeCampo]). No
    ''' row or DBNull gives 0.
    ''' </summary>
    Public Function DCountQ(NomeCampo, NomeTabella, Optional ByVal Condizione = Nothing, Optional ByVal op = 0) As Integer
        Dim comando As New SqlCommand

        Dim adp As New SqlDataAdapter
        Dim rsTable As SqlDataReader
        Dim Strin As String
        Dim Pto As Integer
        Dim Pfrom As Integer
        Dim Fino As String
        Dim Per As Integer
        Dim Primo As Integer

        Using conn As SqlConnection = New SqlConnection(ConnString)
            Try

                conn.Open()

                comando.Connection = conn

                comando.CommandType = CommandType.Text

                ' A source wrapped as "(SELECT ... ORDER BY x) AS Vista" loses its ORDER BY and
                ' gets ") AS Vista" back. So "(SELECT * FROM T ORDER BY x) AS Vista" becomes
                ' "(SELECT * FROM T ) AS Vista".
                Primo = InStr(1, NomeTabella, "AS Vista")
                Pto = InStr(1, NomeTabella, "ORDER BY")
                If Pto > 0 Then
                    If Primo > 0 Then
                        NomeTabella = Microsoft.VisualBasic.Left(NomeTabella, Pto - 1) & ") AS Vista"
                    Else
                        NomeTabella = Microsoft.VisualBasic.Left(NomeTabella, Pto - 1)
                    End If
                End If
                ' A bare SELECT keeps its FROM part and gets the count as its select list. Any
                ' other text, including the wrapped form above, is placed after FROM.
                If Microsoft.VisualBasic.Left(Trim(NomeTabella), 6) = "SELECT" Then
                    Pfrom = InStr(1, NomeTabella, "FROM", CompareMethod.Text)
                    Fino = Microsoft.VisualBasic.Right(NomeTabella, Len(NomeTabella) - Pfrom + 1)
                    Per = InStr(1, Fino, "ORDER BY", CompareMethod.Text)
                    If Per <> 0 Then
                        Fino = Microsoft.VisualBasic.Left(Fino, Per - 1)
                    End If
                    If NomeCampo = "*" Then
                        Strin = "SELECT Count(*) AS E1 "
                    ElseIf op = 0 Then
                        ' The square brackets quote NomeCampo as a single identifier, so a plain
                        ' column name is expected here, not an expression.
                        Strin = "SELECT Count([" & NomeCampo & "]) AS E1 "
                    Else
                        Strin = "SELECT Count(Distinct [" & NomeCampo & "]) AS E1 "
                    End If
                    Strin = Strin & Fino
                Else
                    If NomeCampo = "*" Then
                        Strin = "SELECT Count(*) AS E1 "
                    ElseIf op = 0 Then
                        Strin = "SELECT Count([" & NomeCampo & "]) AS E1 "
                    Else
                        Strin = "SELECT Count(Distinct [" & NomeCampo & "]) AS E1 "
                    End If
                    Strin = Strin & " FROM " & NomeTabella
                End If

                ' The WHERE clause is appended after the FROM text, so Condizione applies to the
                ' outer query.
                If Not Nullo_Vuoto(Condizione) Then
                    Strin = Strin & " WHERE " & Condizione
                End If

                comando.CommandText = Strin
                adp.SelectCommand = comando

                rsTable = adp.SelectCommand.ExecuteReader()

                If rsTable.HasRows Then
                    While rsTable.Read()
                        If Not IsDBNull(rsTable.Item(0)) Then
                            ' The count comes back from the reader and is converted to the Integer
                            ' result.
                            DCountQ = rsTable.Item(0)
                        Else
                            DCountQ = 0
                        End If
                    End While
                Else
                    DCountQ = 0
                End If
                rsTable.Close()
                rsTable = Nothing

            Catch ex As System.Exception
                WriteToFile(Date.Now.ToString + " - Errore funzione " + System.Reflection.MethodBase.GetCurrentMethod().ToString() + ": " + ex.Message + vbNewLine, LogFile)
                ' The error is rethrown after logging, so the caller never receives 0 for a failed
                ' count.
                Throw
            End Try
        End Using
    End Function


#End Region

End Class
