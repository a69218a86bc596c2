Imports System.IO

''' <summary>
''' Shared by Form1 and ServiceCaller: the log file, the endpoint roots of the current facility
''' and the two helpers every part of the program calls.
''' </summary>
Module Module1
    ' Set again in Form1_Load; the value here lets the argument check log before that line.
    Public LogFile As String = Application.StartupPath & "\SoldeRel.log"
    Public BaseUrlApplication As String
    Public BaseUrlCoreFacility As String
    Public BaseUrlCoreFacilityUser As String
    Public BaseUrlCoreStaff As String
    Public BaseUrlCoreUser As String

    Public Sub WriteToFile(ByVal content As String, ByVal path As String)
        Dim sw As StreamWriter = Nothing
        Try
            sw = New StreamWriter(path, True)
            sw.Write(content)
        Catch e As IOException
            Console.WriteLine(e.Message)
            Console.Write(e.StackTrace)
            If e.InnerException IsNot Nothing Then
                Console.WriteLine("")
                Console.WriteLine(e.InnerException.Message)
                Console.Write(e.StackTrace)
            End If
        Catch e As Exception
            Console.WriteLine(e.Message)
            Console.Write(e.StackTrace)
            If e.InnerException IsNot Nothing Then
                Console.WriteLine("")
                Console.WriteLine(e.InnerException.Message)
                Console.Write(e.StackTrace)
            End If
        Finally
            If sw IsNot Nothing Then
                sw.Close()
            End If
        End Try
    End Sub

    Public Function Nullo_Vuoto(ByVal NomeVar As Object) As Boolean
        Try
            Nullo_Vuoto = False
            If IsDBNull(NomeVar) OrElse (TypeOf NomeVar Is Date AndAlso CDate(NomeVar) = Nothing) Then
                Nullo_Vuoto = True
            Else
                If Trim(NomeVar) = "" Then Nullo_Vuoto = True
            End If
        Catch ex As Exception
            WriteToFile(Now.ToString & " - Funzione Nullo_Vuoto - Errore: " & ex.Message & vbCrLf, LogFile)
        End Try
    End Function
End Module
