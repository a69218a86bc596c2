' Calls a remote JSON service by POST for facility users, staff members, visits and memberships,
' and hands results back through return values and the ByRef token and sError arguments. Every
' method builds one dictionary and serializes it, trims the list brackets so the body is a single
' JSON object, sends it through SendRequest with the API key and current token, and reads the
' reply as a dictionary. AccessIntegration obtains the token and facility id. Most other methods
' send that token and, on success, overwrite it with the one in the reply, so each call should get
' the latest value. Error replies, exhausted 429 retries and exceptions all end up as text in
' sError.
Imports System.Web.Script.Serialization
Imports System.Text
Imports System.Threading
Partial Public Class ServiceCaller
    Dim sProfessionalAppID = "YOUR_PROFESSIONAL_APP_ID"
    ''' <summary>
    ''' Each 429 retry blocks the calling thread for this many milliseconds, so a method that
    ''' retries three times stalls for 3 × 30000 = 90000 ms before it reports the error.
    ''' </summary>
    Dim SleepTime = 30000   'In caso di errore 429 (Too Many requests), viene effettuata una pausa di 30 secondi
    ''' <summary>
    ''' Methods whose counter starts at 0 (the Short default) retry up to 3 times and make 4
    ''' requests. Visit, SaveMembership, Staffs, CreateStaffMember and UpdateStaffMember start at 1,
    ''' so they retry up to 2 times and make 3 requests.
    ''' </summary>
    Dim MaxStep = 3         'Numero massimo di tentativi prima di dare errore

    ''' <summary>
    ''' Logs in with apiKey, username and password and, on success, fills token and facilityId from
    ''' the reply. The function declares no return type and returns Nothing on every path, so
    ''' callers must test sError. It makes one attempt only: a 429 reply is reported like any other
    ''' error.
    ''' </summary>
    Public Function AccessIntegration(ByVal serviceUrl As String, _
                                      ByVal username As String, _
                                      ByVal password As String, _
                                      ByVal apiKey As String, _
                                      ByRef token As String, _
                                      ByRef facilityId As String, _
                                      ByRef sError As String)
        Try
            Dim JSON As String
            Dim sUrl As String
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()

            Dim users As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object)) From {}
            Dim user As Dictionary(Of String, Object) = Nothing
            user = New Dictionary(Of String, Object)
            user.Add("apiKey", apiKey)
            user.Add("username", username)
            user.Add("password", password)
            users.Add(user)
            ' Serializing a one-element list gives text shaped like
            ' [{"apiKey":…,"username":…,"password":…}]. The next two lines remove the outer
            ' brackets so the body is the bare object.
            JSON = js.Serialize(users)
            ' Mid from position 2 with length Len(JSON) asks for one character more than remains,
            ' which Mid allows, so everything after the opening bracket is kept.
            If Left(JSON, 1) = "[" Then JSON = Mid(JSON, 2, Len(JSON))
            If Right(JSON, 1) = "]" Then JSON = Mid(JSON, 1, Len(JSON) - 1)
            Dim ReqJson As Byte() = Encoding.UTF8.GetBytes(JSON)
            sUrl = serviceUrl & "AccessIntegration"
            Dim sJSON = SendRequest(sUrl, ReqJson, "application/json", "POST", apiKey, token)
            If Not Nullo_Vuoto(sJSON) Then

                Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
                Dim rootObject = jss.Deserialize(Of Dictionary(Of String, Object))(sJSON)
                ' Any reply whose text contains the substring errors anywhere is handled as a
                ' failure, and only the errorMessage of the first entry in the errors array is
                ' kept.
                If InStr(sJSON, "errors") > 0 Then
                    sError = rootObject("errors")(0)("errorMessage")
                Else
                    token = rootObject("token")
                    ' Only the first facility in data.facilities is used. An empty list throws,
                    ' and the Catch below turns that into sError.
                    facilityId = rootObject("data")("facilities")(0)("id")
                End If
            Else
                ' Nullo_Vuoto(sJSON) being true means there is nothing to parse, so a fixed
                ' message is reported instead.
                sError = "Generic error"
            End If
        Catch ex As Exception
            sError = ex.Message
            ' This is the only method here that writes failures to LogFile, prefixing the
            ' exception message with the current date and time.
            WriteToFile(Now.ToString & " - Errore: " & sError & ControlChars.NewLine, LogFile)
        End Try
    End Function

    ''' <summary>
    ''' Registers a facility user from the given names, birth date, gender and external id, then
    ''' returns the result text, user id, facility user id and permanent token from the reply and
    ''' refreshes token.
    ''' </summary>
    Public Function CreateFacilityUserFromThirdParty(ByVal serviceUrl As String,
                                                     ByVal apiKey As String,
                                                     ByRef token As String,
                                                     ByVal userData As TypeFacilityUser,
                                                     ByRef sError As String) As CreateFacilityUserFromThirdPartyResult
        ' Only the success branch fills and returns this variable. Exit Function and Exit Do paths
        ' return the function's implicit value, which is never assigned and so stays at its
        ' default.
        Dim result As CreateFacilityUserFromThirdPartyResult
        ' Starts at 0, so a 429 reply is retried up to MaxStep = 3 times before the error is
        ' reported.
        Dim iTry As Short
        Try
            Dim JSON As String
            Dim sUrl As String
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()

            Dim lUsers As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object)) From {}
            Dim oUser As Dictionary(Of String, Object) = Nothing
            oUser = New Dictionary(Of String, Object)
            oUser.Add("firstName", userData.firstName)
            oUser.Add("lastName", userData.lastName)
            oUser.Add("dateOfBirth", userData.birthDate)
            oUser.Add("gender", userData.gender)
            oUser.Add("externalId", userData.externalId)
            ' The token travels in the JSON body as well as to SendRequest. Every request in this
            ' class does the same except AccessIntegration, whose body carries only the
            ' credentials.
            oUser.Add("token", token)
            lUsers.Add(oUser)
            JSON = js.Serialize(lUsers)
            If Left(JSON, 1) = "[" Then JSON = Mid(JSON, 2, Len(JSON))
            If Right(JSON, 1) = "]" Then JSON = Mid(JSON, 1, Len(JSON) - 1)
            Dim ReqJson As Byte() = Encoding.UTF8.GetBytes(JSON)
            sUrl = serviceUrl & "CreateFacilityUserFromThirdParty"
            ' The body bytes are built once before the loop and resent unchanged on each retry.
            Do
                Dim sJSON = SendRequest(sUrl, ReqJson, "application/json", "POST", apiKey, token)
                If Not Nullo_Vuoto(sJSON) Then
                    Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
                    Dim rootObject = jss.Deserialize(Of Dictionary(Of String, Object))(sJSON)
                    If InStr(sJSON, "errors") > 0 Then
                        ' InStr returns a position, and any nonzero position counts as True. So a
                        ' 429 found anywhere in an error reply triggers the wait and the retry.
                        If InStr(sJSON, "429") Then
                            If iTry < MaxStep Then
                                iTry += 1
                                Thread.Sleep(SleepTime)
                                Continue Do
                            Else
                                ' Once the retries are used up, the last 429 reply's own first
                                ' error message is reported.
                                sError = rootObject("errors")(0)("errorMessage")
                                Exit Function
                            End If
                        Else
                            sError = rootObject("errors")(0)("errorMessage")
                            Exit Function
                        End If
                    Else
                        ' A reply with no errors can still say the external id is taken. In that
                        ' case data.result goes to sError and no ids are returned.
                        If InStr(sJSON, "ExternalIdAlreadyUsed") > 0 Then
                            sError = rootObject("data")("result")
                            Exit Do
                        Else
                            result.result = rootObject("data")("result")
                            result.userID = rootObject("data")("userId")
                            result.facilityUserId = rootObject("data")("facilityUserId")
                            result.permanentToken = rootObject("data")("permanentToken")
                            ' The reply's token replaces the caller's, so later calls must pass
                            ' the updated value.
                            token = rootObject("token")
                            Return result
                        End If
                    End If
                Else
                    ' Leaving the loop here reaches End Function with the default return value and
                    ' this message in sError.
                    sError = "Generic error"
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            ' Unlike AccessIntegration, the exception is not logged, only copied to sError.
            sError = ex.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Fetches one facility user's ids, names, membership flag and assigned staff.
    ''' GetFacilityUserFromPermanentToken and GetFacilityUserFromExternalId call it with serviceUrl
    ''' already ending in the facility user id, and this method appends /details to that.
    ''' </summary>
    Public Function FacilityUserDetails(ByVal serviceUrl As String, _
                                        ByVal apiKey As String, _
                                        ByRef token As String, _
                                        ByVal facilityUserId As String,
                                        ByRef sError As String) As TypeFacilityUser
        Try
            Dim JSON As String
            Dim sUrl As String
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()

            Dim users As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object)) From {}
            Dim user As Dictionary(Of String, Object) = Nothing
            user = New Dictionary(Of String, Object)
            user.Add("token", token)
            users.Add(user)
            JSON = js.Serialize(users)
            If Left(JSON, 1) = "[" Then JSON = Mid(JSON, 2, Len(JSON))
            If Right(JSON, 1) = "]" Then JSON = Mid(JSON, 1, Len(JSON) - 1)
            Dim ReqJson As Byte() = Encoding.UTF8.GetBytes(JSON)
            Dim iTry As Short
            Do
                ' The URL is rebuilt on every pass, but the same value results each time, so
                ' retries hit the same address.
                sUrl = serviceUrl & "/details"
                Dim sJSON = SendRequest(sUrl, ReqJson, "application/json", "POST", apiKey, token)
                If Not Nullo_Vuoto(sJSON) Then
                    Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
                    Dim rootObject = jss.Deserialize(Of Dictionary(Of String, Object))(sJSON)
                    ' Both branches of this check either retry or exit. The parsing below
                    ' therefore runs only for replies that contain no errors.
                    If InStr(sJSON, "errors") > 0 Then
                        If InStr(sJSON, "429") Then
                            If iTry < MaxStep Then
                                iTry += 1
                                Thread.Sleep(SleepTime)
                                Continue Do
                            Else
                                sError = rootObject("errors")(0)("errorMessage")
                                Exit Function
                            End If
                        Else
                            sError = rootObject("errors")(0)("errorMessage")
                            Exit Function
                        End If
                    End If
                    ' A new object is filled from the reply rather than updating anything the
                    ' caller holds.
                    Dim userData As New TypeFacilityUser
                    userData.facilityUserID = rootObject("data")("id")
                    userData.UserID = rootObject("data")("user")("id")
                    userData.firstName = rootObject("data")("user")("firstName")
                    userData.lastName = rootObject("data")("user")("lastName")
                    ' Membership is only ever set to True. When hasMembership does not compare
                    ' equal to "True", the field keeps the default of a new TypeFacilityUser.
                    If rootObject("data")("hasMembership") = "True" Then userData.Membership = True
                    Dim lStaffs As New List(Of TypeStaffList)
                    ' An empty assignedStaffs array gives an upper bound of -1, so the loop is
                    ' skipped and an empty list is stored.
                    For i As Short = 0 To rootObject("data")("facilityData")("assignedStaffs").count - 1
                        Dim staffFacility As New TypeStaffList
                        ' Only roleId and staffId are copied for each assigned staff entry; the
                        ' other TypeStaffList fields stay at their defaults.
                        staffFacility.roleId = rootObject("data")("facilityData")("assignedStaffs")(i)("roleId")
                        staffFacility.staffId = rootObject("data")("facilityData")("assignedStaffs")(i)("staffId")
                        lStaffs.Add(staffFacility)
                    Next
                    userData.AssignedStaffs = lStaffs
                    ' The token is taken after all fields are read, so a reply missing a field
                    ' throws before the caller's token changes.
                    token = rootObject("token")
                    Return userData
                Else
                    sError = "Generic error"
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Posts birth date, gender, contact details, picture, notes and the assigned staff list to
    ''' serviceUrl exactly as given, with no path appended. It returns a new TypeFacilityUser
    ''' holding only the facilityUserID read from data.id.
    ''' </summary>
    Public Function FacilityUserUpdate(ByVal serviceUrl As String, _
                                       ByVal apiKey As String, _
                                       ByRef token As String, _
                                       ByVal userData As TypeFacilityUser,
                                       ByRef sError As String) As TypeFacilityUser
        Try
            Dim JSON As String
            Dim sUrl As String
            Dim i As Short
            Dim iTry As Short
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()
            Dim users As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object)) From {}
            Dim user As Dictionary(Of String, Object) = Nothing
            user = New Dictionary(Of String, Object)
            user.Add("dateOfBirth", userData.birthDate)
            user.Add("gender", userData.gender)
            user.Add("Address1", userData.address1)
            user.Add("Email", userData.email)
            user.Add("ZipCode", userData.zipCode)
            user.Add("City", userData.city)
            user.Add("StateProvince", userData.stateProvince)
            user.Add("PhoneNumber", userData.phoneNumber)
            user.Add("MobilePhoneNumber", userData.mobilePhoneNumber)
            user.Add("PictureContent", userData.PictureContent)
            user.Add("Notes", userData.notes)
            user.Add("token", token)

            'Aggiunge una lista degli staff a cui l'utente e' assegnato per la facility selezionata.
            Dim facilityStaffs As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object)) From {}
            Dim facilityStaff As Dictionary(Of String, Object) = Nothing
            ' AssignedStaffs must be a list: if it is Nothing, reading Count throws, and the Catch
            ' returns Nothing with the message in sError. An empty list is sent as an empty array.
            For i = 0 To userData.AssignedStaffs.Count - 1
                facilityStaff = New Dictionary(Of String, Object)
                facilityStaff.Add("staffId", userData.AssignedStaffs(i).staffId)
                facilityStaff.Add("roleId", userData.AssignedStaffs(i).roleId)
                facilityStaffs.Add(facilityStaff)
            Next
            ' The nested list serializes as a JSON array of objects, each with staffId and roleId,
            ' inside the single user object.
            user.Add("assignedStaffs", facilityStaffs)
            'FINE Aggiunge staff
            users.Add(user)
            JSON = js.Serialize(users)
            If Left(JSON, 1) = "[" Then JSON = Mid(JSON, 2, Len(JSON))
            If Right(JSON, 1) = "]" Then JSON = Mid(JSON, 1, Len(JSON) - 1)
            Dim ReqJson As Byte() = Encoding.UTF8.GetBytes(JSON)
            sUrl = serviceUrl
            Do
                Dim sJSON = SendRequest(sUrl, ReqJson, "application/json", "POST", apiKey, token)
                If Not Nullo_Vuoto(sJSON) Then
                    Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
                    Dim rootObject = jss.Deserialize(Of Dictionary(Of String, Object))(sJSON)
                    If InStr(sJSON, "errors") > 0 Then
                        ' The same 429 wait-and-retry as the other methods, with the counter
                        ' starting at 0.
                        If InStr(sJSON, "429") Then
                            If iTry < MaxStep Then
                                iTry += 1
                                Thread.Sleep(SleepTime)
                                Continue Do
                            Else
                                sError = rootObject("errors")(0)("errorMessage")
                                Exit Function
                            End If
                        Else
                            sError = rootObject("errors")(0)("errorMessage")
                            Exit Function
                        End If
                    Else
                        ' Only the id is read back; the caller's userData is not updated from the
                        ' reply.
                        Dim result As New TypeFacilityUser
                        result.facilityUserID = rootObject("data")("id")
                        token = rootObject("token")
                        Return result
                    End If
                Else
                    sError = "Generic error"
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Posts only the token to serviceUrl exactly as given. With no declared return type it returns
    ''' Nothing on every path, so success shows only as sError left unchanged and a refreshed token.
    ''' </summary>
    Public Function FacilityUserDelete(ByVal serviceUrl As String,
                                       ByVal facilityUrl As String,
                                       ByVal apiKey As String,
                                       ByRef token As String,
                                       ByRef sError As String)
        Try
            Dim JSON As String
            Dim sUrl As String
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()
            Dim users As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object)) From {}
            Dim user As Dictionary(Of String, Object) = Nothing
            user = New Dictionary(Of String, Object)
            user.Add("token", token)
            users.Add(user)
            JSON = js.Serialize(users)
            If Left(JSON, 1) = "[" Then JSON = Mid(JSON, 2, Len(JSON))
            If Right(JSON, 1) = "]" Then JSON = Mid(JSON, 1, Len(JSON) - 1)
            Dim ReqJson As Byte() = Encoding.UTF8.GetBytes(JSON)
            Dim iTry As Short
            Do
                sUrl = serviceUrl
                Dim sJSON = SendRequest(sUrl, ReqJson, "application/json", "POST", apiKey, token)
                If Not Nullo_Vuoto(sJSON) Then
                    Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
                    Dim rootObject = jss.Deserialize(Of Dictionary(Of String, Object))(sJSON)
                    If InStr(sJSON, "errors") > 0 Then
                        If InStr(sJSON, "429") Then
                            If iTry < MaxStep Then
                                iTry += 1
                                Thread.Sleep(SleepTime)
                                Continue Do
                            Else
                                sError = rootObject("errors")(0)("errorMessage")
                                Exit Function
                            End If
                        Else
                            sError = rootObject("errors")(0)("errorMessage")
                            Exit Function
                        End If
                    Else
                        ' A successful reply is not read beyond its token, which replaces the
                        ' caller's before the loop ends.
                        token = rootObject("token")
                        Exit Do
                    End If
                Else
                    sError = "Generic error"
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resolves a permanent token to a facility user id, then returns the full record by chaining
    ''' into FacilityUserDetails. The token is refreshed after each of the two requests.
    ''' </summary>
    Public Function GetFacilityUserFromPermanentToken(ByVal serviceUrl As String,
                                                      ByVal apiKey As String,
                                                      ByRef token As String,
                                                      ByVal permanentToken As String,
                                                      ByRef sError As String) As TypeFacilityUser
        Try
            Dim JSON As String
            Dim sUrl As String
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()

            Dim lUsers As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object)) From {}
            Dim oUser As Dictionary(Of String, Object) = Nothing
            oUser = New Dictionary(Of String, Object)
            oUser.Add("permanentToken", permanentToken)
            oUser.Add("token", token)
            lUsers.Add(oUser)
            JSON = js.Serialize(lUsers)
            If Left(JSON, 1) = "[" Then JSON = Mid(JSON, 2, Len(JSON))
            If Right(JSON, 1) = "]" Then JSON = Mid(JSON, 1, Len(JSON) - 1)
            Dim ReqJson As Byte() = Encoding.UTF8.GetBytes(JSON)
            Dim iTry As Short
            Do
                ' The endpoint name is appended to serviceUrl, so serviceUrl must end where that
                ' name can follow directly.
                sUrl = serviceUrl & "GetFacilityUserFromPermanentToken"
                Dim sJSON = SendRequest(sUrl, ReqJson, "application/json", "POST", apiKey, token)
                If Not Nullo_Vuoto(sJSON) Then
                    Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
                    Dim rootObject = jss.Deserialize(Of Dictionary(Of String, Object))(sJSON)
                    If InStr(sJSON, "errors") > 0 Then
                        If InStr(sJSON, "429") Then
                            If iTry < MaxStep Then
                                iTry += 1
                                Thread.Sleep(SleepTime)
                                Continue Do
                            Else
                                sError = rootObject("errors")(0)("errorMessage")
                                Exit Function
                            End If
                        Else
                            sError = rootObject("errors")(0)("errorMessage")
                            Exit Function
                        End If
                    Else
                        ' The result object only holds the two ids before the details call; it is
                        ' not returned.
                        Dim result As New GetFacilityUserFromPermanentTokenResult
                        result.userID = rootObject("data")("userId")
                        result.facilityUserId = rootObject("data")("facilityUserId")
                        ' The token is updated before the chained call so that FacilityUserDetails
                        ' sends the newest one.
                        token = rootObject("token")
                        Dim facilityUserId = result.facilityUserId
                        ' If the reply has no facilityUserId, the loop ends with sError untouched
                        ' and Nothing returned. Callers must therefore check the return value as
                        ' well as sError.
                        If Not Nullo_Vuoto(facilityUserId) Then
                            ' Reassigning the ByVal serviceUrl does not affect the caller. For
                            ' facility user id 42 the details request goes to
                            ' BaseUrlCoreFacilityUser & "42" & "/details".
                            serviceUrl = BaseUrlCoreFacilityUser & facilityUserId
                            ' Errors from the details call land in the same sError, and its retry
                            ' counter starts afresh. The two steps together can make up to 4 + 4 =
                            ' 8 requests.
                            Return FacilityUserDetails(serviceUrl, apiKey, token, facilityUserId, sError)
                        End If
                        Exit Do
                    End If
                Else
                    sError = "Generic error"
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Performs the same two-step lookup as GetFacilityUserFromPermanentToken, but keyed by
    ''' externalID and posted to GetFacilityUserByExternalID; the reply carries the same userId and
    ''' facilityUserId fields.
    ''' </summary>
    Public Function GetFacilityUserFromExternalId(ByVal serviceUrl As String,
                                                      ByVal apiKey As String,
                                                      ByRef token As String,
                                                      ByVal externalID As String,
                                                      ByRef sError As String) As TypeFacilityUser
        Try
            Dim JSON As String
            Dim sUrl As String
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()

            Dim lUsers As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object)) From {}
            Dim oUser As Dictionary(Of String, Object) = Nothing
            oUser = New Dictionary(Of String, Object)
            oUser.Add("externalID", externalID)
            oUser.Add("token", token)
            lUsers.Add(oUser)
            JSON = js.Serialize(lUsers)
            If Left(JSON, 1) = "[" Then JSON = Mid(JSON, 2, Len(JSON))
            If Right(JSON, 1) = "]" Then JSON = Mid(JSON, 1, Len(JSON) - 1)
            Dim ReqJson As Byte() = Encoding.UTF8.GetBytes(JSON)
            Dim iTry As Short
            Do
                sUrl = serviceUrl & "GetFacilityUserByExternalID"
                Dim sJSON = SendRequest(sUrl, ReqJson, "application/json", "POST", apiKey, token)
                If Not Nullo_Vuoto(sJSON) Then
                    Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
                    Dim rootObject = jss.Deserialize(Of Dictionary(Of String, Object))(sJSON)
                    If InStr(sJSON, "errors") > 0 Then
                        If InStr(sJSON, "429") Then
                            If iTry < MaxStep Then
                                iTry += 1
                                Thread.Sleep(SleepTime)
                                Continue Do
                            Else
                                sError = rootObject("errors")(0)("errorMessage")
                                Exit Function
                            End If
                        Else
                            sError = rootObject("errors")(0)("errorMessage")
                            Exit Function
                        End If
                    Else
                        ' Reuses the permanent-token result type as a holder for the two ids from
                        ' the reply.
                        Dim result As New GetFacilityUserFromPermanentTokenResult
                        result.userID = rootObject("data")("userId")
                        result.facilityUserId = rootObject("data")("facilityUserId")
                        token = rootObject("token")
                        Dim facilityUserId = result.facilityUserId
                        ' An empty facilityUserId ends with Nothing and no sError, as in the
                        ' permanent-token lookup. Otherwise the details call's result, or its
                        ' Nothing on failure, is returned directly.
                        If Not Nullo_Vuoto(facilityUserId) Then
                            serviceUrl = BaseUrlCoreFacilityUser & facilityUserId
                            Return FacilityUserDetails(serviceUrl, apiKey, token, facilityUserId, sError)
                        End If
                        Exit Do
                    End If
                Else
                    sError = "Generic error"
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Records a visit whose date is passed through as a string in the body. It returns True only
    ''' when a non-empty reply contains no errors.
    ''' </summary>
    Public Function Visit(ByVal serviceUrl As String,
                          ByVal facilityUrl As String,
                          ByVal apiKey As String,
                          ByRef token As String,
                          ByVal visitDate As String,
                          ByRef sError As String) As Boolean
        ' Starting at 1 allows two 429 retries: iTry goes 1, 2, 3, and the third 429 reply is
        ' reported with False.
        Dim iTry As Integer = 1
        Try
            Dim sJson, UrlCalled As String
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()
            Dim users As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object)) From {}
            Dim user As Dictionary(Of String, Object) = Nothing
            user = New Dictionary(Of String, Object)
            user.Add("visitDate", visitDate)
            user.Add("token", token)
            users.Add(user)
            sJson = js.Serialize(users)
            If Left(sJson, 1) = "[" Then sJson = Mid(sJson, 2, Len(sJson))
            If Right(sJson, 1) = "]" Then sJson = Mid(sJson, 1, Len(sJson) - 1)
            Dim ReqJson As Byte() = Encoding.UTF8.GetBytes(sJson)
            UrlCalled = serviceUrl
            Do
                Dim Json = SendRequest(UrlCalled, ReqJson, "application/json", "POST", apiKey, token)
                If Not Nullo_Vuoto(Json) Then
                    Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
                    Dim rootObject = jss.Deserialize(Of Dictionary(Of String, Object))(Json)
                    If InStr(Json, "errors") > 0 Then
                        If InStr(Json, "429") Then
                            If iTry < MaxStep Then
                                iTry += 1
                                Thread.Sleep(SleepTime)
                                Continue Do
                            Else
                                sError = rootObject("errors")(0)("errorMessage")
                                Return False
                            End If
                        Else
                            sError = rootObject("errors")(0)("errorMessage")
                            Return False
                        End If
                    Else
                        ' The new token is stored before True is returned.
                        token = rootObject("token")
                        Return True
                    End If
                Else
                    sError = "Generic error"
                    ' Leaving the loop reaches End Function, where the Boolean result defaults to
                    ' False.
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' op picks the fields sent. Subscribe and Update send the start, the expiry (noExpiration when
    ''' membershipExpireOn is Nothing), memberSince and an optional description. Renew sends only
    ''' the operation and token. UnSubscribe adds the expiry, if any. Any other value is sent with
    ''' just operation and token.
    ''' </summary>
    Public Function SaveMembership(ByVal op As String, _
                                   ByVal serviceUrl As String, _
                                   ByVal apiKey As String, _
                                   ByRef token As String, _
                                   ByVal facilityUserId As String,
                                   ByVal memberSince As Date,
                                   ByVal membershipStartOn As Date, _
                                   ByVal membershipExpireOn As Date, _
                                   ByVal membershipDescription As String, _
                                   ByRef sError As String) As Boolean
        Dim UrlCalled As String, json As String
        ' Starts at 1, so as in Visit, at most two 429 retries are made.
        Dim iTry As Integer = 1
        Try
            Dim sJson As String
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()
            Dim users As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object)) From {}
            Dim user As Dictionary(Of String, Object) = Nothing
            user = New Dictionary(Of String, Object)
            user.Add("operation", op)
            Select Case op
                Case "Subscribe", "Update"
                    ' Date values are added as Date, so JavaScriptSerializer writes them in its
                    ' own date encoding rather than as the yyyy-MM-dd text the staff methods send.
                    user.Add("startOn", membershipStartOn)
                    ' A Date compared with Nothing is compared with its default value, midnight on
                    ' 1 January of year 1. Passing exactly that date selects noExpiration, sent as
                    ' the string "true".
                    If membershipExpireOn <> Nothing Then
                        user.Add("expiresOn", membershipExpireOn)
                    Else
                        user.Add("noExpiration", "true")
                    End If
                    user.Add("memberSince", memberSince)
                    If Not Nullo_Vuoto(membershipDescription) Then user.Add("description", membershipDescription)
                Case "Renew"
                Case "UnSubscribe"
                    If membershipExpireOn <> Nothing Then user.Add("expiresOn", membershipExpireOn)
            End Select
            ' The token is added last for every op, including Renew, whose body then holds just
            ' operation and token.
            user.Add("token", token)
            users.Add(user)
            sJson = js.Serialize(users)
            If Left(sJson, 1) = "[" Then sJson = Mid(sJson, 2, Len(sJson))
            If Right(sJson, 1) = "]" Then sJson = Mid(sJson, 1, Len(sJson) - 1)
            Dim ReqJson As Byte() = Encoding.UTF8.GetBytes(sJson)
            UrlCalled = serviceUrl
            Do
                json = SendRequest(UrlCalled, ReqJson, "application/json", "POST", apiKey, token)
                If Not Nullo_Vuoto(json) Then
                    Dim jss As JavaScriptSerializer = New JavaScriptSerializer
                    Dim rootObject = jss.Deserialize(Of Dictionary(Of String, Object))(json)

                    If InStr(json, "errors") > 0 Then
                        If InStr(json, "429") Then
                            If iTry < MaxStep Then
                                iTry += 1
                                Thread.Sleep(SleepTime)
                                Continue Do
                            Else
                                sError = rootObject("errors")(0)("errorMessage")
                                Return False
                            End If
                        Else
                            sError = rootObject("errors")(0)("errorMessage")
                            Return False
                        End If
                    Else
                        ' Success returns True without reading the reply, and unlike most methods
                        ' here the caller's token is not replaced from it.
                        Return True
                    End If
                Else
                    sError = "Generic Error"
                    ' Leaving the loop returns the Boolean default, False.
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            sError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the facility's staff by posting the token to serviceUrl followed by staffs, and maps
    ''' each entry of the data array to a TypeStaffList. It returns Nothing on any failure.
    ''' </summary>
    Public Function Staffs(ByVal serviceUrl As String,
                            ByVal facilityUrl As String,
                            ByVal apiKey As String,
                            ByRef token As String,
                            ByVal RoleType As Integer,
                            ByRef sError As String) As List(Of TypeStaffList)
        Dim iTry As Integer = 1

        Try
            Dim sJson, UrlCalled As String
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()
            Dim users As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object)) From {}
            Dim user As Dictionary(Of String, Object) = Nothing
            user = New Dictionary(Of String, Object)
            user.Add("token", token)
            users.Add(user)
            sJson = js.Serialize(users)
            If Left(sJson, 1) = "[" Then sJson = Mid(sJson, 2, Len(sJson))
            If Right(sJson, 1) = "]" Then sJson = Mid(sJson, 1, Len(sJson) - 1)
            Dim ReqJson As Byte() = Encoding.UTF8.GetBytes(sJson)
            Do
                UrlCalled = serviceUrl & "staffs"
                Dim JSON = SendRequest(UrlCalled, ReqJson, "application/json", "POST", apiKey, token)
                If Not Nullo_Vuoto(JSON) Then
                    Dim jss As JavaScriptSerializer = New JavaScriptSerializer()
                    Dim rootObject = jss.Deserialize(Of Dictionary(Of String, Object))(JSON)
                    If InStr(JSON, "errors") > 0 Then
                        If InStr(JSON, "429") Then
                            If iTry < MaxStep Then
                                iTry += 1
                                Thread.Sleep(SleepTime)
                                Continue Do
                            Else
                                sError = rootObject("errors")(0)("errorMessage")
                                Return Nothing
                            End If
                        Else
                            sError = rootObject("errors")(0)("errorMessage")
                            Return Nothing
                        End If
                    Else
                        Dim staffList As New List(Of TypeStaffList)
                        ' data is read as an array here, unlike the single-object replies
                        ' elsewhere; an empty array yields an empty list, not Nothing.
                        For i As Integer = 0 To rootObject("data").count - 1
                            Dim StaffData As New TypeStaffList
                            ' Only the first role of each staff member is kept. A member with no
                            ' roles throws, and the Catch returns Nothing with the message in
                            ' sError, discarding entries already read.
                            StaffData.roleId = rootObject("data")(i)("roles")(0)("id")
                            StaffData.staffId = rootObject("data")(i)("staffId")
                            StaffData.firstName = rootObject("data")(i)("firstName")
                            StaffData.lastName = rootObject("data")(i)("lastName")
                            StaffData.gender = rootObject("data")(i)("gender")
                            StaffData.dateOfBirth = rootObject("data")(i)("dateOfBirth")
                            StaffData.email = rootObject("data")(i)("email")
                            staffList.Add(StaffData)
                        Next
                        ' The caller's token is not refreshed on this path.
                        Return staffList
                    End If
                Else
                    sError = "Generic error"
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a staff member whose role id is chosen by RoleType and returns the new staffId as
    ''' text, or Nothing on any failure.
    ''' </summary>
    Public Function CreateStaffMember(ByVal serviceUrl As String,
                                      ByVal facilityUrl As String,
                                      ByVal apiKey As String,
                                      ByRef token As String,
                                      ByVal FirstName As String,
                                      ByVal LastName As String,
                                      ByVal DateOfBirth As Date,
                                      ByVal Gender As String,
                                      ByVal EMail As String,
                                      ByVal RoleType As Integer,
                                      ByRef sError As String) As String
        Dim ID, UserRole As String
        Dim iTry As Integer = 1
        Try
            Dim JSON, UrlCalled As String
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()

            Dim lStaff As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object)) From {}
            Dim oStaff As Dictionary(Of String, Object) = Nothing
            oStaff = New Dictionary(Of String, Object)
            ' Only RoleType 0 and 2 pick a role id. Any other value leaves UserRole as Nothing,
            ' which is sent as a JSON null.
            Select Case RoleType
                Case 0
                    UserRole = "af2cbea8-388E-4eac-a12a-1ae6fd43f8c0"   'Send Email Link
                Case 2
                    UserRole = "a4e71fa1-dbd3-415e-a95d-368b52750f49"   ' Instructor
            End Select
            oStaff.Add("role", UserRole)
            oStaff.Add("firstName", FirstName)
            oStaff.Add("lastName", LastName)
            oStaff.Add("gender", Gender)
            ' Format turns 5 March 1990 into "1990-03-05", so the birth date goes out as plain
            ' text.
            oStaff.Add("dateOfBirth", Format(DateOfBirth, "yyyy-MM-dd"))
            oStaff.Add("email", EMail)
            oStaff.Add("token", token)
            lStaff.Add(oStaff)
            JSON = js.Serialize(lStaff)
            If Left(JSON, 1) = "[" Then JSON = Mid(JSON, 2, Len(JSON))
            If Right(JSON, 1) = "]" Then JSON = Mid(JSON, 1, Len(JSON) - 1)
            Dim ReqJson As Byte() = Encoding.UTF8.GetBytes(JSON)
            UrlCalled = serviceUrl & "createstaffmember"
            Do
                Dim sJSON = SendRequest(UrlCalled, ReqJson, "application/json", "POST", apiKey, token)
                If Not Nullo_Vuoto(sJSON) Then
                    Dim jss As JavaScriptSerializer = New JavaScriptSerializer
                    Dim rootObject = jss.Deserialize(Of Dictionary(Of String, Object))(sJSON)

                    If InStr(sJSON, "errors") > 0 Then
                        If InStr(sJSON, "429") Then
                            If iTry < MaxStep Then
                                iTry += 1
                                Thread.Sleep(SleepTime)
                                Continue Do
                            Else
                                sError = rootObject("errors")(0)("errorMessage")
                                Return Nothing
                            End If
                        Else
                            sError = rootObject("errors")(0)("errorMessage")
                            Return Nothing
                        End If
                    Else
                        ' A reply without errors can still carry data.errorMessage. That text goes
                        ' to sError, and leaving the loop returns Nothing. This check is separate
                        ' because errorMessage does not contain the substring errors.
                        If InStr(sJSON, "errorMessage") > 0 Then
                            sError = rootObject("data")("errorMessage")
                            Exit Do
                        Else
                            ' The id is read before the token, so a reply without staffId throws
                            ' and the caller's token stays as it was.
                            ID = rootObject("data")("staffId")
                            token = rootObject("token")
                            Return ID
                        End If
                    End If
                Else
                    sError = "Generic error"
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends a staff member's names, birth date, gender, address and phone details to serviceUrl
    ''' followed by /update. It returns a new TypeStaffList holding only staffId from data.id, or
    ''' Nothing on any failure.
    ''' </summary>
    Public Function UpdateStaffMember(ByVal serviceUrl As String,
                                      ByVal facilityUrl As String,
                                      ByVal apiKey As String,
                                      ByRef token As String,
                                      ByVal FirstName As String,
                                      ByVal LastName As String,
                                      ByVal DateOfBirth As Date,
                                      ByVal Gender As String,
                                      ByVal Address As String,
                                      ByVal City As String,
                                      ByVal ZipCode As String,
                                      ByVal StateProvince As String,
                                      ByVal PhoneNumber As String,
                                      ByVal MobilePhoneNumber As String,
                                      ByVal EMail As String,
                                      ByRef sError As String) As TypeStaffList
        Dim iTry As Integer = 1
        Try
            Dim JSON, UrlCalled As String
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()

            Dim lStaff As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object)) From {}
            Dim oStaff As Dictionary(Of String, Object) = Nothing
            oStaff = New Dictionary(Of String, Object)
            oStaff.Add("firstName", FirstName)
            oStaff.Add("lastName", LastName)
            oStaff.Add("gender", Gender)
            ' Uses the same yyyy-MM-dd text formatting as CreateStaffMember, so 5 March 1990
            ' becomes "1990-03-05".
            oStaff.Add("dateOfBirth", Format(DateOfBirth, "yyyy-MM-dd"))
            oStaff.Add("email", EMail)
            oStaff.Add("address1", Address)
            oStaff.Add("city", City)
            oStaff.Add("zipCode", ZipCode)
            oStaff.Add("stateProvince", StateProvince)
            oStaff.Add("PhoneNumber", PhoneNumber)
            oStaff.Add("mobilePhoneNumber", MobilePhoneNumber)
            oStaff.Add("token", token)
            lStaff.Add(oStaff)
            JSON = js.Serialize(lStaff)
            If Left(JSON, 1) = "[" Then JSON = Mid(JSON, 2, Len(JSON))
            If Right(JSON, 1) = "]" Then JSON = Mid(JSON, 1, Len(JSON) - 1)
            Dim ReqJson As Byte() = Encoding.UTF8.GetBytes(JSON)
            UrlCalled = serviceUrl & "/update"
            Do
                Dim sJSON = SendRequest(UrlCalled, ReqJson, "application/json", "POST", apiKey, token)
                If Not Nullo_Vuoto(sJSON) Then
                    Dim jss As JavaScriptSerializer = New JavaScriptSerializer
                    Dim rootObject = jss.Deserialize(Of Dictionary(Of String, Object))(sJSON)

                    If InStr(sJSON, "errors") > 0 Then
                        If InStr(sJSON, "429") Then
                            ' The counter starts at 1 here, giving at most two waits of SleepTime
                            ' before a 429 is reported.
                            If iTry < MaxStep Then
                                iTry += 1
                                Thread.Sleep(SleepTime)
                                Continue Do
                            Else
                                sError = rootObject("errors")(0)("errorMessage")
                                Return Nothing
                            End If
                        Else
                            sError = rootObject("errors")(0)("errorMessage")
                            Return Nothing
                        End If
                    Else
                        Dim newStaff As New TypeStaffList
                        newStaff.staffId = rootObject("data")("id")
                        ' On success the reply's token replaces the caller's before the partial
                        ' staff record is returned.
                        token = rootObject("token")
                        Return newStaff
                    End If
                Else
                    sError = "Generic error"
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            sError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
