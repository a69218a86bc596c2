' MyWellness stand-in: a small local replacement for the MyWellness cloud API that 004_SoldeRel calls. It is not the
' real service; it answers only the twelve POST calls SoldeRel makes, with the shapes SoldeRel sends and reads, under
' <base>/<facility url>/application/<app id>/AccessIntegration and <base>/<facility url>/core/{facility|facilityuser|
' staff|user}/<id>/<call>.
' Start: mono MyWellness.exe <port> <data folder> <user> <password> <API key>, then BaseURL_MyWellness =
' http://127.0.0.1:<port> and FacilityURL_MyWellness = any name (a facility is opened at its first login).
' AccessIntegration checks the user, password and API key and issues a session token; every later call must carry the
' API key in the X-Api-Key header and that token in its JSON body. Facilities, facility users (external id, permanent
' token, details, assigned staff, membership), staff members and visits are kept in <data folder>/state.json, read at
' start and written after every call, so a test can seed it before the start and read it afterwards. A person (external
' id) has one platform user id and permanent token across the facilities, and a facility user in each.
' Role ids are GUIDs and are kept in their canonical (lower-case) form. JSON keys are matched without regard to case.
' Errors come as {"errors":[{"errorMessage":"..."}]} with an HTTP error status.
Module Program

    Public Class State
        Public Facilities As New List(Of Facility)
    End Class

    Public Class Facility
        Public Url As String
        Public Id As String
        Public Users As New List(Of FacilityUser)
        Public Staff As New List(Of StaffMember)
        Public Visits As New List(Of Visit)
    End Class

    Public Class FacilityUser
        Public FacilityUserId, UserId, PermanentToken, ExternalId, FirstName, LastName, DateOfBirth, Gender As String
        Public Email, Address1, ZipCode, City, StateProvince, PhoneNumber, MobilePhoneNumber, Notes, PictureContent As String
        Public AssignedStaffs As New List(Of Assignment)
        Public HasMembership As Boolean
        Public StartOn, ExpiresOn, MemberSince, Description As String
    End Class

    Public Class Assignment
        Public StaffId, RoleId As String
    End Class

    Public Class StaffMember
        Public StaffId, RoleId, FirstName, LastName, Gender, DateOfBirth, Email As String
        Public Address1, City, ZipCode, StateProvince, PhoneNumber, MobilePhoneNumber As String
    End Class

    Public Class Visit
        Public UserId, VisitDate As String
    End Class

    Private Class ApiError
        Inherits Exception
        Public Status As Integer
        Public Sub New(status As Integer, message As String)
            MyBase.New(message)
            Me.Status = status
        End Sub
    End Class

    Private UserName, Password, ApiKey, StateFile As String
    Private St As New State
    Private ReadOnly Sessions As New Dictionary(Of String, String)
    Private ReadOnly Json As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}

    Function Main(args() As String) As Integer
        If args.Length < 5 Then
            Console.Error.WriteLine("usage: MyWellness.exe <port> <data folder> <user> <password> <API key>")
            Return 2
        End If
        Directory.CreateDirectory(args(1))
        StateFile = Path.Combine(args(1), "state.json")
        UserName = args(2) : Password = args(3) : ApiKey = args(4)
        If File.Exists(StateFile) Then St = Json.Deserialize(Of State)(File.ReadAllText(StateFile))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("MyWellness stand-in on http://127.0.0.1:" & args(0) & "/")
        Do
            Dim ctx = listener.GetContext()
            Dim status = 200
            Dim reply As Object
            Try
                reply = Answer(ctx)
            Catch ex As ApiError
                status = ex.Status
                reply = New Dictionary(Of String, Object) From {{"errors", {New Dictionary(Of String, Object) From {{"errorMessage", ex.Message}}}}}
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                status = 500
                reply = New Dictionary(Of String, Object) From {{"errors", {New Dictionary(Of String, Object) From {{"errorMessage", "InternalError"}}}}}
            End Try
            File.WriteAllText(StateFile & ".tmp", Json.Serialize(St))
            File.Copy(StateFile & ".tmp", StateFile, True)
            Dim bytes = Encoding.UTF8.GetBytes(Json.Serialize(reply))
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Function

    Private Function Answer(ctx As HttpListenerContext) As Object
        Dim text As String
        Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            text = r.ReadToEnd()
        End Using
        Dim req As New Dictionary(Of String, Object)(Json.Deserialize(Of Dictionary(Of String, Object))(text), StringComparer.OrdinalIgnoreCase)
        Dim s = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        If ctx.Request.HttpMethod <> "POST" Then Throw New ApiError(405, "MethodNotAllowed")

        If s.Length = 4 AndAlso s(1) = "application" AndAlso Eq(s(3), "AccessIntegration") Then
            If Str(req, "apiKey") <> ApiKey OrElse Str(req, "username") <> UserName OrElse Str(req, "password") <> Password Then
                Throw New ApiError(401, "InvalidCredentials")
            End If
            Dim f = St.Facilities.Find(Function(x) x.Url = s(0))
            If f Is Nothing Then
                f = New Facility With {.Url = s(0), .Id = NewId()}
                St.Facilities.Add(f)
            End If
            Dim token = NewId()
            Sessions(token) = f.Url
            Return New Dictionary(Of String, Object) From {{"token", token},
                {"data", New Dictionary(Of String, Object) From {{"facilities", {New Dictionary(Of String, Object) From {{"id", f.Id}}}}}}}
        End If
        If s.Length <> 5 OrElse s(1) <> "core" Then Throw New ApiError(404, "NotFound")

        Dim fac = St.Facilities.Find(Function(x) x.Url = s(0))
        Dim sessionToken = Str(req, "token")
        If ctx.Request.Headers("X-Api-Key") <> ApiKey Then Throw New ApiError(401, "InvalidApiKey")
        If fac Is Nothing OrElse sessionToken Is Nothing OrElse Not Sessions.ContainsKey(sessionToken) OrElse Sessions(sessionToken) <> fac.Url Then
            Throw New ApiError(401, "InvalidToken")
        End If
        Dim id = s(3)
        Dim data As Object = New Dictionary(Of String, Object)

        Select Case s(2).ToLowerInvariant() & "/" & s(4).ToLowerInvariant()
            Case "facility/createfacilityuserfromthirdparty"
                CheckFacility(fac, id)
                If fac.Users.Exists(Function(x) x.ExternalId = Str(req, "externalId")) Then
                    data = New Dictionary(Of String, Object) From {{"result", "ExternalIdAlreadyUsed"}}
                Else
                    If String.IsNullOrWhiteSpace(Str(req, "firstName")) Then Throw New ApiError(400, "FirstNameRequired")
                    If String.IsNullOrWhiteSpace(Str(req, "lastName")) Then Throw New ApiError(400, "LastNameRequired")
                    ' The platform user and its permanent token belong to the person: a create for an external id that
                    ' another facility of this login already has gives that user back, with a new facility user here.
                    Dim known = St.Facilities.SelectMany(Function(x) x.Users).FirstOrDefault(Function(x) x.ExternalId = Str(req, "externalId"))
                    Dim u As New FacilityUser With {.FacilityUserId = NewId(), .UserId = If(known Is Nothing, NewId(), known.UserId),
                        .PermanentToken = If(known Is Nothing, NewId(), known.PermanentToken),
                        .ExternalId = Str(req, "externalId"), .FirstName = Str(req, "firstName"), .LastName = Str(req, "lastName"),
                        .DateOfBirth = BirthDate(req), .Gender = Str(req, "gender")}
                    fac.Users.Add(u)
                    data = New Dictionary(Of String, Object) From {{"result", "UserCreated"}, {"userId", u.UserId},
                        {"facilityUserId", u.FacilityUserId}, {"permanentToken", u.PermanentToken}}
                End If
            Case "facility/getfacilityuserfrompermanenttoken", "facility/getfacilityuserbyexternalid"
                CheckFacility(fac, id)
                Dim u As FacilityUser
                If Eq(s(4), "GetFacilityUserByExternalID") Then
                    u = fac.Users.Find(Function(x) x.ExternalId = Str(req, "externalId"))
                Else
                    u = fac.Users.Find(Function(x) x.PermanentToken = Str(req, "permanentToken"))
                End If
                If u Is Nothing Then Throw New ApiError(404, "UserNotFound")
                data = New Dictionary(Of String, Object) From {{"userId", u.UserId}, {"facilityUserId", u.FacilityUserId}}
            Case "facilityuser/details"
                Dim u = FindUser(fac, id)
                data = New Dictionary(Of String, Object) From {{"id", u.FacilityUserId},
                    {"user", New Dictionary(Of String, Object) From {{"id", u.UserId}, {"firstName", u.FirstName}, {"lastName", u.LastName}}},
                    {"hasMembership", u.HasMembership},
                    {"facilityData", New Dictionary(Of String, Object) From {{"assignedStaffs", u.AssignedStaffs.ConvertAll(
                        Function(a) New Dictionary(Of String, Object) From {{"staffId", a.StaffId}, {"roleId", a.RoleId}})}}}}
            Case "facilityuser/update"
                Dim u = FindUser(fac, id)
                Dim assigned As New List(Of Assignment)
                If req.ContainsKey("assignedStaffs") AndAlso req("assignedStaffs") IsNot Nothing Then
                    For Each a In req("assignedStaffs")
                        Dim staffId As String = a("staffId")
                        If Not fac.Staff.Exists(Function(x) x.StaffId = staffId) Then Throw New ApiError(400, "StaffNotFound")
                        assigned.Add(New Assignment With {.StaffId = staffId, .RoleId = RoleGuid(a("roleId"))})
                    Next
                End If
                If BirthDate(req) IsNot Nothing Then u.DateOfBirth = BirthDate(req)
                Update(req, "gender", u.Gender)
                Update(req, "address1", u.Address1) : Update(req, "email", u.Email)
                Update(req, "zipCode", u.ZipCode) : Update(req, "city", u.City)
                Update(req, "stateProvince", u.StateProvince) : Update(req, "phoneNumber", u.PhoneNumber)
                Update(req, "mobilePhoneNumber", u.MobilePhoneNumber) : Update(req, "pictureContent", u.PictureContent)
                Update(req, "notes", u.Notes)
                If req.ContainsKey("assignedStaffs") Then u.AssignedStaffs = assigned
                data = New Dictionary(Of String, Object) From {{"id", u.FacilityUserId}}
            Case "facilityuser/delete"
                fac.Users.Remove(FindUser(fac, id))
            Case "facilityuser/savemembership"
                Dim u = FindUser(fac, id)
                Select Case Str(req, "operation")
                    Case "Subscribe", "Update"
                        If u.HasMembership <> (Str(req, "operation") = "Update") Then
                            Throw New ApiError(409, If(u.HasMembership, "MembershipAlreadyActive", "NoActiveMembership"))
                        End If
                        If Day(req, "expiresOn") Is Nothing AndAlso Not Eq(Str(req, "noExpiration"), "true") Then Throw New ApiError(400, "ExpiresOnRequired")
                        u.HasMembership = True
                        u.StartOn = Day(req, "startOn") : u.ExpiresOn = Day(req, "expiresOn") : u.MemberSince = Day(req, "memberSince")
                        u.Description = Str(req, "description")
                    Case "UnSubscribe"
                        If Not u.HasMembership Then Throw New ApiError(409, "NoActiveMembership")
                        u.HasMembership = False
                        u.ExpiresOn = Day(req, "expiresOn")
                    Case Else
                        Throw New ApiError(400, "InvalidOperation")
                End Select
            Case "user/visit"
                If Not fac.Users.Exists(Function(x) x.UserId = id) Then Throw New ApiError(404, "UserNotFound")
                Dim visitTime As DateTimeOffset
                If Not DateTimeOffset.TryParseExact(Str(req, "visitDate"), "yyyy-MM-dd HH:mm:ss zzz", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, visitTime) Then
                    Throw New ApiError(400, "InvalidVisitDate")
                End If
                fac.Visits.Add(New Visit With {.UserId = id, .VisitDate = Str(req, "visitDate")})
            Case "facility/staffs"
                CheckFacility(fac, id)
                data = fac.Staff.ConvertAll(Function(m) New Dictionary(Of String, Object) From {{"staffId", m.StaffId},
                    {"firstName", m.FirstName}, {"lastName", m.LastName}, {"gender", m.Gender}, {"dateOfBirth", m.DateOfBirth},
                    {"email", m.Email}, {"roles", {New Dictionary(Of String, Object) From {{"id", m.RoleId}}}}})
            Case "facility/createstaffmember"
                CheckFacility(fac, id)
                If String.IsNullOrWhiteSpace(Str(req, "firstName")) OrElse String.IsNullOrWhiteSpace(Str(req, "lastName")) Then
                    Throw New ApiError(400, "NameRequired")
                End If
                Dim m As New StaffMember With {.StaffId = NewId(), .RoleId = RoleGuid(req("role")), .FirstName = Str(req, "firstName"),
                    .LastName = Str(req, "lastName"), .Gender = Str(req, "gender"), .DateOfBirth = BirthDate(req), .Email = Str(req, "email")}
                fac.Staff.Add(m)
                data = New Dictionary(Of String, Object) From {{"staffId", m.StaffId}}
            Case "staff/update"
                Dim m = fac.Staff.Find(Function(x) x.StaffId = id)
                If m Is Nothing Then Throw New ApiError(404, "StaffNotFound")
                If BirthDate(req) IsNot Nothing Then m.DateOfBirth = BirthDate(req)
                Update(req, "firstName", m.FirstName) : Update(req, "lastName", m.LastName)
                Update(req, "gender", m.Gender)
                Update(req, "email", m.Email) : Update(req, "address1", m.Address1)
                Update(req, "city", m.City) : Update(req, "zipCode", m.ZipCode)
                Update(req, "stateProvince", m.StateProvince) : Update(req, "phoneNumber", m.PhoneNumber)
                Update(req, "mobilePhoneNumber", m.MobilePhoneNumber)
                data = New Dictionary(Of String, Object) From {{"id", m.StaffId}}
            Case Else
                Throw New ApiError(404, "NotFound")
        End Select
        Return New Dictionary(Of String, Object) From {{"token", sessionToken}, {"data", data}}
    End Function

    Private Function NewId() As String
        Return Guid.NewGuid().ToString()
    End Function

    Private Function Eq(a As String, b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function Str(req As Dictionary(Of String, Object), key As String) As String
        If req.ContainsKey(key) AndAlso req(key) IsNot Nothing Then Return req(key).ToString()
        Return Nothing
    End Function

    ''' <summary>A field of an update: a key sent with a value replaces it, a missing or null one leaves it.</summary>
    Private Sub Update(req As Dictionary(Of String, Object), key As String, ByRef field As String)
        If Str(req, key) IsNot Nothing Then field = Str(req, key)
    End Sub

    ''' <summary>A date sent as "\/Date(ms)\/" (the serializer turns it into a UTC DateTime), kept as local yyyy-MM-dd.</summary>
    Private Function Day(req As Dictionary(Of String, Object), key As String) As String
        If Not req.ContainsKey(key) OrElse req(key) Is Nothing Then Return Nothing
        If TypeOf req(key) IsNot DateTime Then Throw New ApiError(400, "InvalidDate")
        Return CDate(req(key)).ToLocalTime().ToString("yyyy-MM-dd")
    End Function

    ''' <summary>A birth date is taken only as yyyy-MM-dd.</summary>
    Private Function BirthDate(req As Dictionary(Of String, Object)) As String
        Dim d As DateTime, value = Str(req, "dateOfBirth")
        If value IsNot Nothing AndAlso Not DateTime.TryParseExact(value, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then
            Throw New ApiError(400, "InvalidDateOfBirth")
        End If
        Return value
    End Function

    Private Function RoleGuid(value As Object) As String
        Dim g As Guid
        If value Is Nothing OrElse Not Guid.TryParse(value.ToString(), g) Then Throw New ApiError(400, "InvalidRole")
        Return g.ToString()
    End Function

    Private Sub CheckFacility(fac As Facility, id As String)
        If fac.Id <> id Then Throw New ApiError(404, "FacilityNotFound")
    End Sub

    Private Function FindUser(fac As Facility, id As String) As FacilityUser
        Dim u = fac.Users.Find(Function(x) x.FacilityUserId = id)
        If u Is Nothing Then Throw New ApiError(404, "UserNotFound")
        Return u
    End Function

End Module
