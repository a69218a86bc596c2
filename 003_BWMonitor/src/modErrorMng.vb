''' <summary>
''' Writes timestamped lines to a log file named after the application title in the application
''' folder, and can also show message boxes or end the process. GenerateErrorLog writes an exception
''' and up to two inner messages through WriteLog. WriteLog pads the current time with
''' AddSpaceToString and passes the line to WriteLogOnFile. Because of On Error Resume Next, a
''' failure while logging is swallowed rather than raised.
''' </summary>
Public Module modErrorMng

  Public Sub GenerateErrorLog(ByRef ex As Exception, Optional ByVal ShowMessage As Boolean = False, Optional ByVal ExitApp As Boolean = False)
    On Error Resume Next

    Dim st As System.Diagnostics.StackTrace = New System.Diagnostics.StackTrace(ex, True)
    Dim sf As System.Diagnostics.StackFrame = st.GetFrame(0)
    Dim eLine As Integer = 0
    Dim callerInfo As String = Nothing
    Dim appTitle As String = My.Application.Info.Title.ToString
    ' Frame 0 is where the exception was thrown; GetFileLineNumber gives 0 when no debug symbols
    ' are available.
    eLine = sf.GetFileLineNumber()
    callerInfo = "(CodeLine=" & eLine & ")"

    Select Case Microsoft.VisualBasic.Left(ex.Message.ToString(), 5)
      Case "INFO:"
        WriteLog(ex.Message.ToString & callerInfo)
        ' A missing inner exception makes this line and the next fail silently under On Error
        ' Resume Next, so one, two or three lines are logged.
        WriteLog(ex.InnerException.Message.ToString)
        WriteLog(ex.InnerException.InnerException.Message.ToString)
      Case Else
        WriteLog("ERROR:" & ex.Message.ToString & callerInfo)
        WriteLog("ERROR:" & ex.InnerException.Message.ToString)
        WriteLog("ERROR:" & ex.InnerException.InnerException.Message.ToString)
    End Select

    If ShowMessage Then
      Select Case Microsoft.VisualBasic.Left(ex.Message.ToString(), 5)
        Case "INFO:"
          Dim myStyle As MsgBoxStyle = MsgBoxStyle.Information
          MsgBox(ex.Message.ToString, myStyle, appTitle)
        Case Else
          Dim myStyle As MsgBoxStyle = MsgBoxStyle.Critical
          MsgBox(ex.Message.ToString, myStyle, appTitle)
      End Select
    End If
    ' End stops the process immediately, after logging and any message box.
    If ExitApp Then End
  End Sub

  Public Sub WriteLog(ByVal LogString As String)
    On Error Resume Next
    Dim theDate As String
    theDate = CStr(Now) 'format DateTime as you want in file
    ' Pads or cuts the timestamp to 22 characters so the "> " separators line up; a 19-character
    ' timestamp gets 3 spaces.
    theDate = AddSpaceToString(theDate, 22, True)
    theDate = theDate & "> " & LogString & vbCrLf

    WriteLogOnFile(theDate)
  End Sub

  Public Sub WriteLogOnFile(ByVal LogString As String)
    On Error Resume Next
    Dim dirPath As String
    Dim appTitle As String
    dirPath = My.Application.Info.DirectoryPath().ToString
    appTitle = My.Application.Info.Title.ToString
    ' Append mode (True) adds to the file and creates it when absent.
    My.Computer.FileSystem.WriteAllText(AddBackslash(dirPath) & appTitle & ".log", LogString, True)
  End Sub

  Public Sub MyMsgBoxEnd(ByVal pMsgText As String, ByVal MsgStyle As Integer)
    Dim pMsgBuffer As String
    Dim appTitle As String
    pMsgBuffer = pMsgText
    appTitle = My.Application.Info.Title.ToString
    On Error Resume Next
    ' Only 1 and 2 show a box; any other value ends the process without one.
    Select Case MsgStyle
      Case 1
        Dim myStyle As MsgBoxStyle = MsgBoxStyle.Critical
        MsgBox(pMsgBuffer, myStyle, appTitle)
      Case 2
        Dim myStyle As MsgBoxStyle = MsgBoxStyle.Information
        MsgBox(pMsgBuffer, myStyle, appTitle)
    End Select
    End
  End Sub

  Public Function AddSpaceToString(ByVal pString As String, ByVal pLenFinalString As Integer, Optional ByVal TruncateIfLarge As Boolean = True) As String
    Dim actLen As Integer

    ' Comparison with Nothing treats it as an empty string, so both Nothing and "" return Nothing.
    If pString <> Nothing Then
      actLen = Len(pString)
      ' "abc" with length 5 gives "abc  ", while "abcdef" gives "abcde" when truncating.
      If actLen < pLenFinalString Then
        Return (pString & Space(pLenFinalString - actLen))
      Else
        If TruncateIfLarge Then
          Return (Left(pString, pLenFinalString))
        Else
          Return (pString)
        End If
      End If
    Else
      Return (Nothing)
    End If
  End Function

  Public Function AddBackslash(ByVal pName As String) As String
    If Len(pName) = 0 Then
      Return (Nothing)
    Else
      If Right(pName, 1) = "\" Then
        Return (pName)
      Else
        Return (pName & "\")
      End If
    End If
  End Function

End Module
