''' <summary>
''' A platform facility user: what the program sends on create and update, and what details
''' returns. A class, so a failed lookup comes back as Nothing.
''' </summary>
Public Class TypeFacilityUser
    Public externalId As String
    Public firstName As String
    Public lastName As String
    Public Gender As String
    Public BirthDate As String
    Public facilityUserID As String
    Public UserID As String
    Public Membership As Boolean
    Public AssignedStaffs As List(Of TypeStaffList)
    Public email As String
    Public address1 As String
    Public zipCode As String
    Public city As String
    Public stateProvince As String
    Public phoneNumber As String
    Public mobilePhoneNumber As String
    Public notes As String
    Public PictureContent As String
End Class

''' <summary>
''' A staff member of the facility, or a {staffId, roleId} assignment of a user. A structure:
''' Form1 fills variables declared without New and removes copies from lists by value.
''' </summary>
Public Structure TypeStaffList
    Public roleId As String
    Public staffId As String
    Public firstName As String
    Public lastName As String
    Public Gender As String
    Public dateOfBirth As String
    Public email As String
End Structure

''' <summary>
''' The ids CreateFacilityUserFromThirdParty gets back. A structure: the function fills a
''' variable declared without New.
''' </summary>
Public Structure CreateFacilityUserFromThirdPartyResult
    Public result As String
    Public userID As String
    Public facilityUserId As String
    Public permanentToken As String
End Structure

''' <summary>The ids a permanent-token or external-id lookup gets back.</summary>
Public Class GetFacilityUserFromPermanentTokenResult
    Public userID As String
    Public facilityUserId As String
End Class
