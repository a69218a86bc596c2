' Stand-in for the COM class MSXML2.ServerXMLHTTP, which modMain.InviaPush creates with
' CreateObject. There is no COM here: Mono's CreateObject makes the class of the program whose
' ProgId fits, so this file is compiled into BWMonitor (see BWMonitor.vbproj). It has the members
' InviaPush calls and makes a real HTTP request with HttpWebRequest.
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices

<ProgId("MSXML2.ServerXMLHTTP"), ComVisible(True)>
Public Class ServerXMLHTTP

    Private Method As String
    Private Url As String

    ''' <summary>0 uninitialised, 1 opened, 4 completed (the values MSXML uses).</summary>
    Public Property ReadyState As Integer
    Public Property ResponseText As String = ""

    ''' <summary>Open with no async argument is synchronous: Send returns once the answer has been read.</summary>
    Public Sub Open(ByVal bstrMethod As String, ByVal bstrUrl As String)
        Method = bstrMethod
        Url = bstrUrl
        ResponseText = ""
        ReadyState = 1
    End Sub

    Public Sub Send(ByVal varBody As Object)
        Dim req As HttpWebRequest = CType(WebRequest.Create(Url), HttpWebRequest)
        req.Method = Method
        ' InviaPush sends GET requests with an empty body, so varBody is not written.
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            ' An HTTP error status still carries an answer, as with MSXML.
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using r As New StreamReader(resp.GetResponseStream())
            ResponseText = r.ReadToEnd()
        End Using
        resp.Close()
        ReadyState = 4
    End Sub

    Public Function waitForResponse(ByVal timeoutInSeconds As Object) As Boolean
        Return ReadyState = 4
    End Function

End Class
