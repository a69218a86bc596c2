' Stand-in for the Dylog WebTec client of the PA Digitale service, which can't be had here. WT_GetLicense asks a
' licence server that can't be reached, so it always refuses (Error is set). The rest works locally: Login keeps the
' session, FAE_Verify checks the file is a FatturaPA 1.2 document, FAE_Send queues it in this session and
' FAE_GetStatus reads that queue. Every call clears Error and ErrorCode first; failures come back in them.
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml

Namespace WebTec

    Public Class License
    End Class

    Public Class StatusCoda
        Public Property Code As Integer
    End Class

    Public Class WebTecManager
        Private Const Ns As String = "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2"
        Private Const StatoInCoda As Integer = 1
        Private user As String
        Private ReadOnly coda As New List(Of String)

        Public Property [Error] As String
        Public Property ErrorCode As Integer
        Public Property LicenseID As String

        Private Sub Reset()
            [Error] = Nothing
            ErrorCode = 0
        End Sub

        Private Sub Fail(ByVal code As Integer, ByVal message As String)
            ErrorCode = code
            [Error] = message
        End Sub

        Public Sub Login(ByVal username As String, ByVal password As String)
            Reset()
            If String.IsNullOrEmpty(username) OrElse String.IsNullOrEmpty(password) Then
                Fail(-1, "Utente o password non indicati")
            Else
                user = username
            End If
        End Sub

        Public Function WT_GetLicense() As License
            Reset()
            Fail(-2, "Servizio licenze di PA Digitale non raggiungibile: licenza " & LicenseID & " non verificata")
            Return Nothing
        End Function

        Public Sub FAE_Verify(ByVal path As String, ByVal schema As String)
            Reset()
            Try
                Dim doc As New XmlDocument()
                doc.Load(path)
                Dim root = doc.DocumentElement
                If root.LocalName <> "FatturaElettronica" OrElse root.NamespaceURI <> Ns Then
                    Fail(-3, "Il file non è una FatturaPA 1.2")
                ElseIf root.GetAttribute("versione") <> "FPA12" AndAlso root.GetAttribute("versione") <> "FPR12" Then
                    Fail(-3, "Versione non valida: " & root.GetAttribute("versione"))
                End If
            Catch ex As Exception
                Fail(-3, ex.Message)
            End Try
        End Sub

        Public Function FAE_Send(ByVal path As String, ByVal firmato As Boolean, ByVal tipo As String) As Integer
            Reset()
            If user Is Nothing Then
                Fail(-1, "Login non eseguita")
                Return 0
            End If
            If Not File.Exists(path) Then
                Fail(-3, "File non trovato: " & path)
                Return 0
            End If
            coda.Add(path)
            Return coda.Count
        End Function

        Public Function FAE_GetStatus(ByVal id As Integer) As StatusCoda
            Reset()
            If id < 1 OrElse id > coda.Count Then
                Fail(-4, "Coda " & id & " non trovata")
                Return Nothing
            End If
            Return New StatusCoda With {.Code = StatoInCoda}
        End Function
    End Class

End Namespace
