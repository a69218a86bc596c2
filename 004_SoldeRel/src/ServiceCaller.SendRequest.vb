Imports System.IO
Imports System.Net
Imports System.Text

Partial Public Class ServiceCaller

    ''' <summary>
    ''' Sends one request and gives back the response body as text. An error status still gives
    ''' its body, because the callers look for "errors" in the text; a request that gets no
    ''' response at all throws, and the caller puts the message in sError.
    ''' The API key goes in the X-Api-Key header and the session token, once there is one, as a
    ''' bearer Authorization header.
    ''' </summary>
    Public Function SendRequest(ByVal url As String, ByVal body As Byte(), ByVal contentType As String, ByVal method As String, ByVal apiKey As String, ByVal token As String) As String
        Dim request As HttpWebRequest = WebRequest.Create(url)
        request.Method = method
        request.ContentType = contentType
        request.Accept = "application/json"
        If Not Nullo_Vuoto(apiKey) Then request.Headers.Add("X-Api-Key", apiKey)
        If Not Nullo_Vuoto(token) Then request.Headers.Add("Authorization", "Bearer " & token)
        If Not IsNothing(body) Then
            request.ContentLength = body.Length
            Using stream As Stream = request.GetRequestStream()
                stream.Write(body, 0, body.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = request.GetResponse()
        Catch ex As WebException
            If ex.Response Is Nothing Then Throw
            response = ex.Response
        End Try
        Using response
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

End Class
