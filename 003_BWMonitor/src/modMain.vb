' Runs text SQL commands on one shared SQL Server connection and sends training-end reminders to a
' push web service. InviaPush empties wTmp_NotifichePush and inserts rows into
' wTmp_NotifichePush_SQL for clients whose slot ends in 15 or 5 minutes. It then reads
' wTmp_NotifichePush and sends one HTTP GET per row with the encoded message. dbConnection must be
' opened elsewhere before any query runs.
Imports System.Data.SqlClient

Public Module modMain

  ''' <summary>
  ''' Every command in this module uses this connection, so any transaction passed in must belong to
  ''' it.
  ''' </summary>
  Public dbConnection As New SqlConnection       'CONNESSIONE CON DB SQLSERVER
  Public builder As SqlConnectionStringBuilder = New SqlConnectionStringBuilder  'STRINGA DI CONNESSIONE AL DB SQLSERVER

  'PARAMETRI NOTIFICHE PUSH
  Public IP_Push As String = Nothing    'IP WCF NOTIFICHE PUSH
  ''' <summary>
  ''' Both push settings go unencoded into the request URL: IP_Push as host, Centro_Push as
  ''' NomeCentro.
  ''' </summary>
  Public Centro_Push As String = Nothing    'IP NOME CENTRO NOTIFICHE PUSH 

  ''' <summary>
  ''' Returns the affected-row count; errors are not caught here, and the timeout is in seconds.
  ''' </summary>
  Public Function RunCommandFromSQL(ByVal SQLScript As String, Optional ByVal pObjTrans As SqlTransaction = Nothing, Optional ByVal pTimeOutCommand As Integer = 30) As Integer
    Dim myCommand As New SqlCommand
    myCommand.Connection = dbConnection
    myCommand.CommandType = CommandType.Text
    myCommand.CommandText = SQLScript
    If Not IsNothing(pObjTrans) Then
      myCommand.Transaction = pObjTrans
    End If
    myCommand.CommandTimeout = pTimeOutCommand
    Dim retValue As Integer = myCommand.ExecuteNonQuery
    myCommand.Dispose()
    myCommand = Nothing
    Return (retValue)
  End Function

  Public Function DLookUp(ByVal pCol As String, ByVal pTab As String, ByVal pWhere As String)
    Try
      Dim myParam As New List(Of String)
      Dim MyAdapter As New SqlDataAdapter
      Dim MySqlCommand As New SqlCommand
      Dim MySelectQuery As String = Nothing

      MySqlCommand.Connection = dbConnection
      MySqlCommand.CommandType = CommandType.Text
      ' Fragments are joined verbatim, so pWhere must be a full condition; no matching row, or any
      ' failure, returns Nothing.
      MySelectQuery = "SELECT " & pCol & " FROM " & pTab & " WHERE " & pWhere
      MySqlCommand.CommandText = MySelectQuery

      MyAdapter.SelectCommand = MySqlCommand
      Return (MyAdapter.SelectCommand.ExecuteScalar)
    Catch ex As Exception
      GenerateErrorLog(ex, False, False)
      Return (Nothing)
    End Try
  End Function

  Public Function EncryptString_ACCESS(ByVal pNumber As Byte, ByVal pDecryptedString As String) As String
    Dim crypteds As String = Nothing
    Dim n As Integer = 1
    Dim temp As Integer = 0

    ' With pNumber 3, "A" (65) at odd position 1 becomes 68, then 68 Xor 7 = 67 ("C"); even
    ' positions subtract instead.
    Do Until n = Len(pDecryptedString) + 1
      temp = Asc(Mid$(pDecryptedString, n, 1))

      If (n Mod 2 = 0) Then
        temp = temp - pNumber
      Else
        temp = temp + pNumber
      End If

      temp = temp Xor (10 - pNumber)
      crypteds = crypteds & Chr(temp)
      n = n + 1
    Loop
    Return (crypteds)
  End Function

  Public Function DecryptString_ACCESS(ByVal pNumber As Byte, ByVal pEncryptedString As String) As String
    Dim decryptedS As String = Nothing
    Dim n As Integer = 1
    Dim temp As Integer = 0

    Do Until n = Len(pEncryptedString) + 1

      ' Reverses the steps in opposite order with the same pNumber: 67 Xor 7 = 68, minus 3 gives
      ' 65.
      temp = Asc(Mid$(pEncryptedString, n, 1)) Xor (10 - pNumber)

      If (n Mod 2 = 0) Then
        temp = temp + pNumber
      Else
        temp = temp - pNumber
      End If

      decryptedS = decryptedS & Chr(temp)
      n = n + 1
    Loop

    Return (decryptedS)
  End Function

  Public Function Data_SqlQ(ByVal Dat As Date)
    Return ("{d '" & Format(Dat, "yyyy") & "-" & Format(Dat, "MM") & "-" & Format(Dat, "dd") & "'}")
  End Function

  Public Function Ora_SqlG(ByVal Orario As DateTime)
    ' Fixes the date part to 1900-1-1; 14:05:09 gives '1900-1-1 14:05:09'.
    Return ("'1900-1-1 " & Format(Orario, "HH") & ":" & Format(Orario, "mm") & ":" & Format(Orario, "ss") & "'")
  End Function

  Public Function InviaPush() As Boolean
    Dim xmlRequest As Object = Nothing
    Dim UrlRequest As String = Nothing
    Dim Response As String = Nothing
    Dim i As Integer = 0
    Dim MySelectQuery As String = Nothing
    Dim MyAdapter As New SqlDataAdapter
    Dim rdr As SqlDataReader = Nothing
    Dim MySqlCommand As New SqlCommand
    Dim UserCode As String = Nothing
    Dim Msg1 As String = Nothing
    Dim Msg2 As String = Nothing

    InviaPush = True
    Try
      'ELIMINO I CLIENTI DALLA TABELLA PER GLI INVII PUSH
      MySelectQuery = "DELETE FROM wTmp_NotifichePush"
      RunCommandFromSQL(MySelectQuery)

      Msg1 = "Gentile utente, " & vbCrLf
      Msg1 = Msg1 & "ti ricordiamo che tra 15 min. scadr" & "à" & " il tuo turno di allenamento " & vbCrLf
      Msg1 = Msg1 & "e dovrai uscire dal club. Ti invitiamo ad organizzarti per tempo." & vbCrLf
      Msg1 = Msg1 & "Grazie."

      Msg2 = "Gentile utente, " & vbCrLf
      Msg2 = Msg2 & "ti ricordiamo ch" & "é" & " tra 5 min. scadr" & "à" & " il tuo turno di allenamento " & vbCrLf
      Msg2 = Msg2 & "e dovrai uscire dal club. Ti invitiamo ad organizzarti per tempo." & vbCrLf
      Msg2 = Msg2 & "Grazie."

      'ESTRAGGO LA LISTA DEI CLIENTI DA NOTIFICARE
      MySelectQuery = "INSERT INTO wTmp_NotifichePush_SQL (Codice_Cliente, Messaggio) "
      ' The message sits inside a single-quoted SQL literal, so it must contain no apostrophe.
      MySelectQuery = MySelectQuery & " SELECT Gestione_Entrate.Codice_Cliente, '" & Msg1 & "'"
      MySelectQuery = MySelectQuery & " FROM Gestione_Entrate INNER JOIN Controllo_Fascia_Oraria ON Gestione_Entrate.ID_Entrata=Controllo_Fascia_Oraria.ID_Entrata LEFT JOIN Gestione_Uscite ON Gestione_Entrate.ID_Entrata = Gestione_Uscite.ID_Entrata "
      ' DATEDIFF counts minute boundaries, so now 17:45:40 and AOre 18:00 give 15. Only today's
      ' entries without an exit time qualify.
      MySelectQuery = MySelectQuery & " WHERE Gestione_Entrate.Data_Entrata=" & Data_SqlQ(Today) & " AND Controllo_Fascia_Oraria.AOre Is Not Null AND Gestione_Uscite.Ora_Uscita Is Null AND DATEDIFF(minute," & Ora_SqlG(Now) & ",Controllo_Fascia_Oraria.AOre)=15"
      RunCommandFromSQL(MySelectQuery)

      MySelectQuery = "INSERT INTO wTmp_NotifichePush_SQL (Codice_Cliente, Messaggio) "
      MySelectQuery = MySelectQuery & " SELECT Gestione_Entrate.Codice_Cliente, '" & Msg2 & "'"
      MySelectQuery = MySelectQuery & " FROM Gestione_Entrate INNER JOIN Controllo_Fascia_Oraria ON Gestione_Entrate.ID_Entrata=Controllo_Fascia_Oraria.ID_Entrata LEFT JOIN Gestione_Uscite ON Gestione_Entrate.ID_Entrata = Gestione_Uscite.ID_Entrata "
      MySelectQuery = MySelectQuery & " WHERE Gestione_Entrate.Data_Entrata=" & Data_SqlQ(Today) & " AND Controllo_Fascia_Oraria.AOre Is Not Null AND Gestione_Uscite.Ora_Uscita Is Null AND DATEDIFF(minute," & Ora_SqlG(Now) & ",Controllo_Fascia_Oraria.AOre)=5"
      RunCommandFromSQL(MySelectQuery)

      MySelectQuery = "SELECT Codice_Cliente, Messaggio FROM wTmp_NotifichePush "
      MySqlCommand.Connection = dbConnection
      MySqlCommand.CommandText = MySelectQuery
      MyAdapter.SelectCommand = MySqlCommand
      rdr = MyAdapter.SelectCommand.ExecuteReader
      While rdr.Read
        'CODICE UTENTE DA NOTIFICARE
        UserCode = rdr.Item("Codice_Cliente")
        'MESSAGGIO
        If Not IsNullOrWhiteSpaceOrEmpty(rdr.Item("Messaggio")) Then
          Msg1 = rdr.Item("Messaggio")
          ' Leaves letters, digits and - _ . ~ unescaped; the loop below encodes the rest.
          Msg1 = System.Uri.EscapeDataString(Msg1)   'encode URL characters %20,%2F,%C3,

          'NUOVA CODIFICA CON LIKE 
changeCodding:
          ' Any character besides a letter, digit or % is replaced everywhere by % plus its hex
          ' code, so "." (46) becomes "%2E". Replace shifts positions, so the scan restarts until
          ' a pass changes nothing.
          For i = 1 To Len(Msg1)

            Dim myC As String = Mid(Msg1, i, 1)
            If Not myC Like "[0-9A-Za-z]" And myC <> "%" Then
              Dim HexMyC As String
              HexMyC = "%" & Hex(Asc(myC))
              Msg1 = Replace(Msg1, myC, HexMyC)
              GoTo changeCodding
            End If

          Next

        Else
          Msg1 = Nothing
        End If
        'CREO URL
        xmlRequest = CreateObject("MSXML2.ServerXMLHTTP")
        UrlRequest = "http://" & IP_Push & "/WcfSignalPush/service1.svc/wbh/sendPushAldelix?UserCode=" & UserCode & "&Msg=" & Msg1 & "&NomeCentro=" & Centro_Push
        xmlRequest.Open("GET", UrlRequest)
        'INVIO LA NOTIFICA ED ASPETTO RISPOSTA
        xmlRequest.Send("")
        ' Waits a second, then repeats waitForResponse until ReadyState 4, meaning the response is
        ' complete.
        Threading.Thread.Sleep(1000)
        Do Until xmlRequest.ReadyState = 4
          xmlRequest.waitForResponse(60)   'AL MASSIMO ASPETTO 60 SEC.
        Loop
        'CONTROLLO LA RISPOSTA
        If Not IsNullOrWhiteSpaceOrEmpty(xmlRequest.ResponseText) Then
          Response = xmlRequest.ResponseText
        Else
          WriteLog("Errore di notifica push per il cliente <" & UserCode & ">")
          InviaPush = False
        End If

      End While

    Catch ex As Exception
      ' Any exception, including one from the SQL commands, skips the remaining rows.
      InviaPush = False
      GenerateErrorLog(ex, False, False)
    Finally
      ' Closing the reader frees the shared connection for its next command.
      If rdr IsNot Nothing AndAlso rdr.IsClosed = False Then rdr.Close()
      xmlRequest = Nothing
    End Try

  End Function

  Public Function IsNullOrWhiteSpaceOrEmpty(ByVal pParam As String) As Boolean
    IsNullOrWhiteSpaceOrEmpty = False

    If String.IsNullOrWhiteSpace(pParam) Then
      Return (True)
    ElseIf String.IsNullOrEmpty(pParam) Then
      Return (True)
    End If
  End Function

End Module
