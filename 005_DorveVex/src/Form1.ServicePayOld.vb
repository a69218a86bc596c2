' Builds one sale with two instalments as JSON, posts it to the ServicePay sale endpoint through
' SendRequest, and reads the "outcome" object of the reply. Authentication uses the shared Token
' field, which is set here before the send by AES-encrypting the API key with the current Unix
' time in milliseconds. Both an unsuccessful outcome and any exception are logged to LogFile and
' make the function return -1.
Imports System.Text
Imports System.Web


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Function Gestione_ServicePay_old(op As Integer, IDRif As Long) As Integer
        Try
            Dim PercorsoServizio As String
            Dim Result As String
            Dim TimeUnixMs As Long
            Dim Cod_Errore As String
            Dim Des_Errore As String

            PercorsoServizio = "https://servicepaytest.soluzione1.it/servicepay-rest/rest/external/sale"

            Dim UnixEpoch As New DateTime(1970, 1, 1)
            Dim DateTimeNow As DateTime = DateTime.Now
            ' Converting to UTC first makes the difference a true Unix offset; for example, 1.5
            ' seconds after the epoch gives 1500 ms.
            Dim UNIXTime As TimeSpan = DateTimeNow.ToUniversalTime - UnixEpoch
            TimeUnixMs = CULng(Math.Round(UNIXTime.TotalMilliseconds))

            ' The plaintext is the key, "?", then the milliseconds, such as key?1500; SendRequest
            ' receives the resulting Token.
            Token = AES_Encrypt(APIKey_ServicePay & "?" & TimeUnixMs, SecretKey_ServicePay)

            Dim serializer As New System.Web.Script.Serialization.JavaScriptSerializer
            Dim sales As New List(Of Dictionary(Of String, Object))()

            ' All values are strings, so the serializer writes amounts and dates as quoted JSON
            ' strings.
            Dim sale = New Dictionary(Of String, Object)
            sale.Add("sale_id", "")
            sale.Add("merchant_code", "MC_4567")
            sale.Add("customer_email", "cliente.prova@example.com")
            sale.Add("service", "Nome servizio")
            sale.Add("sale_date", "2019-04-12")
            sale.Add("sale_amount", "100")
            sale.Add("currency", "EUR")
            sale.Add("name", "Mario")
            sale.Add("surname", "Rossi")
            sale.Add("phone_number", "3400000000")
            sale.Add("sale_status", "NEW")
            sale.Add("payment_type", "RATEIZZATO")

            Dim instalments As New List(Of Dictionary(Of String, Object))()

            ' The two instalments of 50 add up to the sale_amount of 100.
            Dim instalment = New Dictionary(Of String, Object)
            instalment.Add("instalment_id", "")
            instalment.Add("amount", "50")
            instalment.Add("expiry_date", "2019-04-13")
            instalment.Add("instalment_status", "PLANNED")

            instalments.Add(instalment)

            instalment = New Dictionary(Of String, Object)
            instalment.Add("instalment_id", "")
            instalment.Add("amount", "50")
            instalment.Add("expiry_date", "2019-05-13")
            instalment.Add("instalment_status", "PLANNED")

            instalments.Add(instalment)

            sale.Add("instalments", instalments)

            sales.Add(sale)

            Dim jsonString As String
            jsonString = serializer.Serialize(sales)


            ' Serializing the list gives "[{...}]"; dropping the first "[" and last "]" sends a
            ' single object "{...}".
            If Microsoft.VisualBasic.Left(jsonString, 1) = "[" Then
                jsonString = Microsoft.VisualBasic.Right(jsonString, Microsoft.VisualBasic.Len(jsonString) - 1)
            End If

            If Microsoft.VisualBasic.Right(jsonString, 1) = "]" Then
                jsonString = Microsoft.VisualBasic.Left(jsonString, Microsoft.VisualBasic.Len(jsonString) - 1)
            End If

            Dim data As Byte() = Encoding.UTF8.GetBytes(jsonString)

            ' Lancio richiesta HTTPS
            Result = SendRequest(PercorsoServizio, data, "application/json", "POST", Token)

            Dim serializer2 As New System.Web.Script.Serialization.JavaScriptSerializer
            ' A reply without an "outcome" key throws here, and the Catch below turns that into
            ' -1.
            Dim response As Object = serializer2.Deserialize(Of Dictionary(Of String, Object))(Result)
            Dim StatoRelazione As String = response("outcome")("success")
            Cod_Errore = response("outcome")("code")
            Des_Errore = response("outcome")("message")
            Result = response("outcome")("description")

            ' A JSON Boolean assigned to a String becomes "False" or "True", so this string test
            ' catches a failed outcome.
            If StatoRelazione = "False" Then
                WriteToFile(DateTimeNow.ToString & " - Errore: " & Cod_Errore & " " & Des_Errore & " " & Result & vbCrLf, LogFile)
                Gestione_ServicePay_old = -1
                Exit Function
            End If

            ' On success the return value is never assigned, so the caller gets the Integer
            ' default 0.
            Exit Function

        Catch ex As Exception
            ' GetCurrentMethod adds the method signature to the log line.
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodInfo.GetCurrentMethod().ToString & ": " & ex.Message & vbCrLf, LogFile)
            Gestione_ServicePay_old = -1
        End Try
    End Function

End Class
