' Stand-in for the Microsoft Online services (a sign-in service and its directory): the tenant
' that Connect-MsolService and Exchange Online's remote PowerShell sign in to, and the cmdlets the
' parts send to it. The tenant is a JSON file named by the host program's appSettings key
' AzureTenantFile (a relative path is taken from the program's folder):
'   Administrator {UserName, Password}: the one account that signs in;
'   Users, Groups, Contacts, Roles, ServicePrincipals, Domains, PartnerInformation, AuditLog:
'   arrays of objects; CompanyInformation: one object.
' A cmdlet answers with the properties of its object type, each read from the object's property of
' the same name (or of the name the other service gives it, as Phone for PhoneNumber); Members
' (of groups and roles) list ObjectIds, MailboxPermissions make a user a mailbox, AuditLog entries
' are the records' AuditData.
Imports System.Collections.ObjectModel
Imports System.Configuration
Imports System.Globalization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace System.Management.Automation

    Friend NotInheritable Class OnlineTenant
        Friend Const MSOnline As String = "MSOnline"
        Friend Const ExchangeOnline As String = "Exchange"
        Friend Const SettingName As String = "AzureTenantFile"

        ''' <summary>Service, parameters (mandatory ones first, as many as the number) of each cmdlet.</summary>
        Private Shared ReadOnly Cmdlets As New Dictionary(Of String, Tuple(Of String, Integer, String()))(StringComparer.OrdinalIgnoreCase) From {
            {"Connect-MsolService", Tuple.Create(MSOnline, 1, {"Credential"})},
            {"Get-MsolRole", Tuple.Create(MSOnline, 0, New String() {})},
            {"Get-MsolUser", Tuple.Create(MSOnline, 0, {"All", "ReturnDeletedUser", "ObjectId"})},
            {"Get-MsolUserRole", Tuple.Create(MSOnline, 1, {"ObjectId"})},
            {"Get-MsolRoleMember", Tuple.Create(MSOnline, 1, {"RoleObjectId", "All"})},
            {"Get-MsolDomain", Tuple.Create(MSOnline, 0, New String() {})},
            {"Get-MsolGroup", Tuple.Create(MSOnline, 0, {"All"})},
            {"Get-MsolGroupMember", Tuple.Create(MSOnline, 1, {"GroupObjectId", "All"})},
            {"Get-MsolCompanyInformation", Tuple.Create(MSOnline, 0, New String() {})},
            {"Get-MsolPartnerInformation", Tuple.Create(MSOnline, 0, New String() {})},
            {"Get-User", Tuple.Create(ExchangeOnline, 0, {"ResultSize"})},
            {"Get-Mailbox", Tuple.Create(ExchangeOnline, 0, {"ResultSize"})},
            {"Get-MailboxPermission", Tuple.Create(ExchangeOnline, 1, {"Identity"})},
            {"Get-Contact", Tuple.Create(ExchangeOnline, 0, {"ResultSize"})},
            {"Get-Group", Tuple.Create(ExchangeOnline, 0, {"ResultSize"})},
            {"Search-UnifiedAuditLog", Tuple.Create(ExchangeOnline, 2, {"StartDate", "EndDate", "Operations", "UserIds", "SessionId", "SessionCommand", "ResultSize"})}}

        ' The properties of each object type.
        Private Const MsolUser As String = "ObjectId,UserPrincipalName,SignInName,DisplayName,FirstName,LastName,UserType,Title,Department,Office,PhoneNumber,MobilePhone,StreetAddress,City,State,PostalCode,Country,UsageLocation,IsLicensed,BlockCredential,PasswordNeverExpires,LastPasswordChangeTimestamp,WhenCreated,SoftDeletionTimestamp"
        Private Const MsolRole As String = "ObjectId,Name,Description,IsEnabled,IsSystem"
        Private Const MsolRoleMember As String = "ObjectId,DisplayName,EmailAddress,IsLicensed,RoleMemberType"
        Private Const MsolDomain As String = "Name,Status,Authentication,Capabilities,IsDefault,IsInitial,RootDomain,VerificationMethod"
        Private Const MsolGroup As String = "ObjectId,DisplayName,Description,EmailAddress,GroupType,ManagedBy,ValidationStatus"
        Private Const MsolGroupMember As String = "ObjectId,DisplayName,EmailAddress,GroupMemberType"
        Private Const MsolCompany As String = "ObjectId,DisplayName,CompanyType,InitialDomain,DapEnabled,Street,City,State,PostalCode,Country,CountryLetterCode,TelephoneNumber,PreferredLanguage,DirectorySynchronizationEnabled,DirectorySynchronizationStatus,AllowAdHocSubscriptions,AllowEmailVerifiedUsers,UsersPermissionToCreateGroupsEnabled,UsersPermissionToCreateLOBAppsEnabled,UsersPermissionToReadOtherUsersEnabled,UsersPermissionToUserConsentToAppEnabled,AuthorizedServiceInstances,AuthorizedServices,CompanyTags,ServiceInformation,ServiceInstanceInformation,MarketingNotificationEmails,TechnicalNotificationEmails,SecurityComplianceNotificationEmails,SecurityComplianceNotificationPhones"
        Private Const MsolPartner As String = "ObjectId,PartnerCompanyName,CompanyType,Contracts,DapEnabled,PartnerCommerceUrl,PartnerHelpUrl,PartnerSupportEmails,PartnerSupportTelephones,PartnerSupportUrl"
        Private Const ExoUser As String = "Identity,Name,DisplayName,UserPrincipalName,FirstName,LastName,Title,Department,Company,Manager,Office,Phone,MobilePhone,City,CountryOrRegion,AccountDisabled,WhenCreated,WhenChanged"
        Private Const ExoMailbox As String = "Identity,Name,DisplayName,UserPrincipalName,PrimarySmtpAddress"
        Private Const ExoMailboxPermission As String = "Identity,User,AccessRights,Deny,InheritanceType,IsInherited"
        Private Const ExoContact As String = "Identity,Name,DisplayName,Title,Company,Department,Office,Manager,MobilePhone,WindowsEmailAddress,OrganizationalUnit,StreetAddress,City,StateOrProvince,CountryOrRegion,RecipientType,IsValid,ObjectState,WhenCreated,WhenChanged"
        Private Const ExoGroup As String = "Identity,Name,DisplayName,RecipientType,RecipientTypeDetails,Notes,ManagedBy,IsValid,WhenCreated,WhenChanged,Members"
        Private Const AuditRecord As String = "RecordType,CreationDate,UserIds,Operations,AuditData,ResultIndex,ResultCount,Identity,IsValid,ObjectState"

        ''' <summary>The name an object of the other service, or of an audit record, gives a property.</summary>
        Private Shared ReadOnly Aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"SignInName", "UserPrincipalName"}, {"EmailAddress", "UserPrincipalName"}, {"PrimarySmtpAddress", "UserPrincipalName"},
            {"Phone", "PhoneNumber"}, {"CountryOrRegion", "Country"}, {"AccountDisabled", "BlockCredential"},
            {"Name", "DisplayName"}, {"Identity", "Id"}, {"CreationDate", "CreationTime"}, {"UserIds", "UserId"}, {"Operations", "Operation"}}

        ''' <summary>The properties that are lists: empty, not null, when the tenant's object has none.</summary>
        Private Shared ReadOnly Lists As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "AuthorizedServiceInstances", "AuthorizedServices", "CompanyTags", "ServiceInformation", "ServiceInstanceInformation", "MarketingNotificationEmails",
            "TechnicalNotificationEmails", "SecurityComplianceNotificationEmails", "SecurityComplianceNotificationPhones", "PartnerSupportEmails", "PartnerSupportTelephones"}

        Private ReadOnly m_Tenant As JObject
        ''' <summary>Where each Search-UnifiedAuditLog session (SessionId) has got to.</summary>
        Private ReadOnly m_Sessions As New Dictionary(Of String, Integer)

        Private Sub New(ByVal tenant As JObject)
            m_Tenant = tenant
        End Sub

        ''' <summary>Signs in to the tenant of the data file: only its administrator, with its password.</summary>
        Friend Shared Function SignIn(ByVal credential As PSCredential) As OnlineTenant
            Dim file As String = ConfigurationManager.AppSettings(SettingName)
            If String.IsNullOrEmpty(file) Then Throw New RuntimeException("No tenant to sign in to: the setting " & SettingName & " names none.")
            file = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file)
            If Not IO.File.Exists(file) Then Throw New RuntimeException("No tenant to sign in to: " & file & " does not exist.")
            Dim tenant As JObject = JObject.Parse(IO.File.ReadAllText(file))
            Dim admin As JObject = TryCast(tenant.GetValue("Administrator", StringComparison.OrdinalIgnoreCase), JObject)
            If credential Is Nothing OrElse admin Is Nothing _
                OrElse Not String.Equals(credential.UserName, CStr(admin("UserName")), StringComparison.OrdinalIgnoreCase) _
                OrElse credential.GetNetworkCredential().Password <> CStr(admin("Password")) Then
                Throw New RuntimeException("Authentication Error: Bad username or password.")
            End If
            Return New OnlineTenant(tenant)
        End Function

        Friend Shared Function ServiceOf(ByVal cmdlet As String) As String
            Dim entry As Tuple(Of String, Integer, String()) = Nothing
            If Cmdlets.TryGetValue(cmdlet, entry) Then Return entry.Item1
            Return Nothing
        End Function

        Friend Shared Sub CheckParameters(ByVal cmdlet As String, ByVal parameters As Dictionary(Of String, Object))
            Dim entry As Tuple(Of String, Integer, String()) = Cmdlets(cmdlet)
            For Each name As String In parameters.Keys
                ' Names must match in full, case aside; PowerShell also binds an unambiguous
                ' prefix or an alias of a parameter name, and this check refuses both.
                If Not entry.Item3.Contains(name, StringComparer.OrdinalIgnoreCase) Then Throw New RuntimeException("A parameter cannot be found that matches parameter name '" & name & "'.")
            Next
            For Each name As String In entry.Item3.Take(entry.Item2)
                If Not parameters.ContainsKey(name) Then Throw New RuntimeException("Cannot process command because of one or more missing mandatory parameters: " & name & ".")
            Next
        End Sub

        Friend Function Run(ByVal cmdlet As String, ByVal p As Dictionary(Of String, Object)) As Collection(Of PSObject)
            ' Only the parameters listed in Cmdlets pass CheckParameters, so ones the real cmdlets
            ' take, such as Get-MsolUser's MaxResults or UserPrincipalName, fail here as unknown.
            CheckParameters(cmdlet, p)
            Dim result As IEnumerable(Of PSObject)
            Select Case cmdlet.ToLowerInvariant()
                Case "get-msolrole"
                    result = Items("Roles").Select(Function(r) Shape(r, MsolRole))
                Case "get-msoluser"
                    Dim users = Items("Users").Where(Function(u) IsDeleted(u) = p.ContainsKey("ReturnDeletedUser"))
                    ' An unknown ObjectId gives an empty result here, where the real Get-MsolUser
                    ' reports that the user was not found.
                    If p.ContainsKey("ObjectId") Then users = users.Where(Function(u) SameId(u, p("ObjectId")))
                    result = Limit(users.Select(Function(u) Shape(u, MsolUser)), p, 500)
                Case "get-msoluserrole"
                    result = Items("Roles").Where(Function(r) MemberIds(r).Contains(CStr(p("ObjectId")), StringComparer.OrdinalIgnoreCase)).Select(Function(r) Shape(r, MsolRole))
                Case "get-msolrolemember"
                    result = Limit(Members(Find("Roles", p("RoleObjectId"))).Select(Function(m) Shape(m.Value, MsolRoleMember, "RoleMemberType", m.Key)), p, 250)
                Case "get-msoldomain"
                    result = Items("Domains").Select(Function(d) Shape(d, MsolDomain))
                Case "get-msolgroup"
                    result = Limit(Items("Groups").Select(Function(g) Shape(g, MsolGroup)), p, 250)
                Case "get-msolgroupmember"
                    result = Limit(Members(Find("Groups", p("GroupObjectId"))).Select(Function(m) Shape(m.Value, MsolGroupMember, "GroupMemberType", m.Key)), p, 250)
                Case "get-msolcompanyinformation"
                    result = Items("CompanyInformation").Select(Function(c) Shape(c, MsolCompany))
                Case "get-msolpartnerinformation"
                    result = Items("PartnerInformation").Select(Function(c) Shape(c, MsolPartner))
                Case "get-user"
                    result = ResultSize(Items("Users").Where(Function(u) Not IsDeleted(u)).Select(Function(u) Shape(u, ExoUser)), p, 1000)
                Case "get-mailbox"
                    result = ResultSize(Mailboxes().Select(Function(u) Shape(u, ExoMailbox)), p, 1000)
                Case "get-mailboxpermission"
                    Dim identity As String = CStr(p("Identity"))
                    ' Identity is matched only to UserPrincipalName, Name or DisplayName; Exchange
                    ' also resolves an alias, an email address or a GUID.
                    Dim mailbox As JObject = Mailboxes().FirstOrDefault(Function(u) {"UserPrincipalName", "Name", "DisplayName"}.Any(Function(n) String.Equals(CStr(Value(u, n)), identity, StringComparison.OrdinalIgnoreCase)))
                    If mailbox Is Nothing Then Throw New RuntimeException("The operation couldn't be performed because object '" & identity & "' couldn't be found.")
                    result = Items("MailboxPermissions", mailbox).Select(Function(e) Shape(e, ExoMailboxPermission, "Identity", Value(mailbox, "Name")))
                Case "get-contact"
                    result = ResultSize(Items("Contacts").Select(Function(c) Shape(c, ExoContact)), p, 1000)
                Case "get-group"
                    result = ResultSize(Items("Groups").Select(Function(g) Shape(g, ExoGroup, "Members", New PSObject(New ArrayList(Members(g).Select(Function(m) Value(m.Value, "DisplayName")).ToList())))), p, 1000)
                Case Else
                    result = SearchAuditLog(p)
            End Select
            Return New Collection(Of PSObject)(result.ToList())
        End Function

        ''' <summary>
        ''' The audit records of the period, of the operations and users asked for (none: all), one
        ''' page of ResultSize at a time; with a SessionId and ReturnLargeSet each call gives the next
        ''' page, and an empty one once all are given.
        ''' </summary>
        Private Function SearchAuditLog(ByVal p As Dictionary(Of String, Object)) As IEnumerable(Of PSObject)
            Dim first As Date = AsDate(p("StartDate")), last As Date = AsDate(p("EndDate"))
            Dim operations As String() = Texts(p, "Operations"), users As String() = Texts(p, "UserIds")
            Dim found As List(Of JObject) = Items("AuditLog").Where(Function(r) AsDate(Value(r, "CreationTime")) >= first AndAlso AsDate(Value(r, "CreationTime")) <= last _
                AndAlso (operations.Length = 0 OrElse operations.Contains(CStr(Value(r, "Operation")), StringComparer.OrdinalIgnoreCase)) _
                AndAlso (users.Length = 0 OrElse users.Contains(CStr(Value(r, "UserId")), StringComparer.OrdinalIgnoreCase))).ToList()
            ' Any ResultSize is taken here; the real Search-UnifiedAuditLog accepts at most 5000.
            Dim size As Integer = If(p.ContainsKey("ResultSize"), CInt(p("ResultSize")), 100)
            Dim start As Integer = 0
            ' Only ReturnLargeSet pages through a session; with ReturnNextPreviewPage, or with no
            ' SessionId, every call gives the first page again, whereas the real cmdlet pages with
            ' either session command.
            Dim session As String = If(p.ContainsKey("SessionId") AndAlso String.Equals(CStr(p("SessionCommand")), "ReturnLargeSet", StringComparison.OrdinalIgnoreCase), CStr(p("SessionId")), Nothing)
            If session IsNot Nothing Then
                ' Sessions live in this object only, so a new sign-in starts each SessionId again
                ' from the first record.
                m_Sessions.TryGetValue(session, start)
                m_Sessions(session) = Math.Min(start + size, found.Count)
            End If
            Return found.Skip(start).Take(size).Select(Function(r, i) Shape(r, AuditRecord, "AuditData", r.ToString(Formatting.None), "ResultIndex", start + i + 1, "ResultCount", found.Count)).ToList()
        End Function

        ''' <summary>An object of a type: each of its properties from the tenant's object, then the given ones (name, value ...).</summary>
        Private Shared Function Shape(ByVal source As JObject, ByVal properties As String, ByVal ParamArray given As Object()) As PSObject
            Dim result As New PSObject()
            For Each name As String In properties.Split(","c)
                Dim propertyValue As Object = Value(source, name)
                For i As Integer = 0 To given.Length - 2 Step 2
                    If CStr(given(i)) = name Then propertyValue = given(i + 1)
                Next
                result.Properties.Add(New PSPropertyInfo(name, propertyValue))
            Next
            Return result
        End Function

        ''' <summary>The value of an object's property as the cmdlet gives it: lists of text as List(Of String), MSOnline's service lists typed.</summary>
        Private Shared Function Value(ByVal source As JObject, ByVal name As String) As Object
            Dim token As JToken = source.GetValue(name, StringComparison.OrdinalIgnoreCase)
            Dim other As String = Nothing
            If token Is Nothing AndAlso Aliases.TryGetValue(name, other) Then token = source.GetValue(other, StringComparison.OrdinalIgnoreCase)
            If token Is Nothing OrElse token.Type = JTokenType.Null Then
                If Not Lists.Contains(name) Then Return Nothing
                token = New JArray()
            End If
            Select Case token.Type
                Case JTokenType.Array
                    Dim texts As List(Of String) = token.Select(Function(t) CStr(t)).ToList()
                    Select Case name.ToLowerInvariant()
                        Case "authorizedservices"
                            Return texts.Select(Function(t) New Microsoft.Online.Administration.AuthorizedService() With {.Name = t}).ToList()
                        Case "serviceinformation"
                            Return texts.Select(Function(t) New Microsoft.Online.Administration.ServiceInformation() With {.ServiceInstance = t}).ToList()
                        Case "serviceinstanceinformation"
                            Return texts.Select(Function(t) New Microsoft.Online.Administration.ServiceInstanceInformation() With {.ServiceInstance = t}).ToList()
                    End Select
                    Return texts
                Case JTokenType.Object
                    ' A nested object is handed back as its JSON text rather than as a typed
                    ' object.
                    Return token.ToString(Formatting.None)
                Case Else
                    ' Numbers and flags come back as Json.NET's Int64, Double or Boolean, and
                    ' ObjectIds as text; the MSOnline cmdlets give ObjectId as a Guid.
                    Return DirectCast(token, JValue).Value
            End Select
        End Function

        Private Function Items(ByVal name As String, Optional ByVal owner As JObject = Nothing) As IEnumerable(Of JObject)
            Dim token As JToken = If(owner, m_Tenant).GetValue(name, StringComparison.OrdinalIgnoreCase)
            If TypeOf token Is JObject Then Return {DirectCast(token, JObject)}
            If TypeOf token Is JArray Then Return token.OfType(Of JObject)()
            Return Enumerable.Empty(Of JObject)()
        End Function

        Private Function Mailboxes() As IEnumerable(Of JObject)
            Return Items("Users").Where(Function(u) Not IsDeleted(u) AndAlso u.GetValue("MailboxPermissions", StringComparison.OrdinalIgnoreCase) IsNot Nothing)
        End Function

        Private Shared Function IsDeleted(ByVal user As JObject) As Boolean
            Return Value(user, "SoftDeletionTimestamp") IsNot Nothing
        End Function

        Private Shared Function SameId(ByVal item As JObject, ByVal id As Object) As Boolean
            Return String.Equals(CStr(Value(item, "ObjectId")), CStr(If(id, "")), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function MemberIds(ByVal item As JObject) As List(Of String)
            Return If(TryCast(Value(item, "Members"), List(Of String)), New List(Of String))
        End Function

        ''' <summary>The object with this ObjectId in the named list; an unknown one is an error, as in the service.</summary>
        Private Function Find(ByVal list As String, ByVal id As Object) As JObject
            Dim item As JObject = Items(list).FirstOrDefault(Function(o) SameId(o, id))
            If item Is Nothing Then Throw New RuntimeException("Object " & CStr(id) & " was not found in " & list & ".")
            Return item
        End Function

        ''' <summary>The members of a group or role, each with its kind (User, Group, Contact, ServicePrincipal).</summary>
        Private Function Members(ByVal owner As JObject) As IEnumerable(Of KeyValuePair(Of String, JObject))
            Dim kinds As String() = {"Users", "Groups", "Contacts", "ServicePrincipals"}
            Return MemberIds(owner).SelectMany(Function(id) kinds.SelectMany(Function(k) Items(k).Where(Function(o) SameId(o, id)).Select(Function(o) New KeyValuePair(Of String, JObject)(k.TrimEnd("s"c), o))).Take(1))
        End Function

        ''' <summary>MSOnline's lists stop at MaxResults unless -All is given.</summary>
        Private Shared Function Limit(ByVal items As IEnumerable(Of PSObject), ByVal p As Dictionary(Of String, Object), ByVal maxResults As Integer) As IEnumerable(Of PSObject)
            Return If(p.ContainsKey("All"), items, items.Take(maxResults))
        End Function

        ''' <summary>Exchange's lists stop at ResultSize (a number or Unlimited).</summary>
        Private Shared Function ResultSize(ByVal items As IEnumerable(Of PSObject), ByVal p As Dictionary(Of String, Object), ByVal defaultSize As Integer) As IEnumerable(Of PSObject)
            If Not p.ContainsKey("ResultSize") Then Return items.Take(defaultSize)
            If String.Equals(CStr(p("ResultSize")), "Unlimited", StringComparison.OrdinalIgnoreCase) Then Return items
            ' A ResultSize that is neither a number nor Unlimited throws InvalidCastException
            ' here, where Exchange refuses it when binding the parameter.
            Return items.Take(CInt(p("ResultSize")))
        End Function

        Private Shared Function Texts(ByVal p As Dictionary(Of String, Object), ByVal name As String) As String()
            If Not p.ContainsKey(name) OrElse p(name) Is Nothing Then Return New String() {}
            If TypeOf p(name) Is String Then Return CStr(p(name)).Split(","c)
            Return DirectCast(p(name), IEnumerable).Cast(Of Object)().Select(Function(o) CStr(o)).ToArray()
        End Function

        ''' <summary>A date, or a date's text in the current culture (as PowerShell binds a [DateTime] parameter).</summary>
        Private Shared Function AsDate(ByVal value As Object) As Date
            If TypeOf value Is Date Then Return CDate(value)
            Return Date.Parse(CStr(value), CultureInfo.CurrentCulture)
        End Function
    End Class
End Namespace
