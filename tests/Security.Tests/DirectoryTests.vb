Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.IO
Imports System.Security.Principal
Imports ActiveDirectory

''' <summary>
''' Part 001's directory jobs run against the test domain controller that scripts/dc.sh
''' provisions, seeds and starts (CI starts it before the tests). The DC comes from the
''' environment (DC_HOST, DC_REALM, DC_HOSTNAME, DC_ADMIN_USER, DC_ADMIN_PASSWORD, DC_DOMAIN_SID)
''' or from the settings file dc.sh writes (DC_SETTINGS, by default security-dc/dc.settings in the
''' temporary folder). The names checked are the objects dc.sh seeds.
''' </summary>
Public Class DirectoryTests
    Implements IDisposable

    ''' <summary>
    ''' Loaded once per class and shared by all its tests.
    ''' </summary>
    Private Shared ReadOnly Dc As DcSettings = DcSettings.Load()
    ''' <summary>
    ''' Each test instance gets its own folder, with a fresh GUID in "N" form.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "dir-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
        ' gstrAppPath is a shared global. Pointing it at this test's folder makes library code
        ' that writes under it write into the folder that Dispose deletes.
        ActiveDirectoryConstants.gstrAppPath = dir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' This DN is relative to the base DN. The canonical-name checks expect it back as
    ''' realm/Sales/East/John Doe, with the OUs in reverse order.
    ''' </summary>
    Private Shared ReadOnly JohnDoe As String = "CN=John Doe,OU=East,OU=Sales"

    ' ---- J1 bind and validate ----

    <Fact>
    Public Sub DomainControllerIsValidWhenItsRootDseBinds()
        ' On success err stays Nothing. On failure it holds an array whose first element is the
        ' error code.
        Dim err As Object = Nothing
        Assert.True(DirectoryHelpers.ValidateDomainController(Dc.Host, Dc.User, Dc.Password, err))
        Assert.Null(err)

        ' err(0) holds the error code for the rejected password.
        Assert.False(DirectoryHelpers.ValidateDomainController(Dc.Host, Dc.User, "not-the-password", err))
        Assert.Equal(&H8007052E, CInt(err(0)))

        ' err is reset so that the code left by the bad-password case cannot satisfy the next
        ' assertion.
        err = Nothing
        ' Appending ":1" points the bind at port 1 of the host, which is expected to fail with a
        ' different code than the bad password.
        Assert.False(DirectoryHelpers.ValidateDomainController(Dc.Host & ":1", Dc.User, Dc.Password, err))
        Assert.Equal(&H8007203A, CInt(err(0)))

        Dim entry As DirectoryEntry = Nothing
        ' The entry comes back through the ByRef argument, and its Path must equal the path that
        ' was asked for.
        Assert.True(DirectoryHelpers.OpenDirectoryEntryObject(Dc.AdsPath(Dc.BaseDn), Dc.User, Dc.Password, AuthenticationTypes.Secure, entry))
        Assert.Equal(Dc.AdsPath(Dc.BaseDn), entry.Path)
    End Sub

    ' ---- J2 names ----

    <Fact>
    Public Sub DomainForestAndCanonicalNamesComeFromTheDirectory()
        Dim err As Object = Nothing
        ' The first call returns the name directly. The two after it fill name and err by
        ' reference, and name is reused, so each assertion checks only the latest call.
        Assert.Equal(Dc.Realm, DirectoryHelpers.GetDomainDNSName(Dc.Host, Dc.User, Dc.Password))

        Dim name As String = Nothing
        Assert.True(DirectoryHelpers.GetDnsDomainName(Dc.Host, Dc.User, Dc.Password, name, err))
        Assert.Equal(Dc.Realm, name)

        Assert.True(DirectoryHelpers.GetForestDnsName(Dc.Host, Dc.User, Dc.Password, name, err))
        Assert.Equal(Dc.Realm, name)

        ' A canonical name is the realm followed by the containers from the outermost inward, then
        ' the object's own name.
        Assert.True(DirectoryHelpers.GetCanonicalName(Dc.Dn(JohnDoe), Dc.Host, Dc.User, Dc.Password, name, err))
        Assert.Equal(Dc.Realm & "/Sales/East/John Doe", name)
        Assert.True(DirectoryHelpers.GetCanonicalName(Dc.Dn("OU=Workstations"), Dc.Host, Dc.User, Dc.Password, name, err))
        Assert.Equal(Dc.Realm & "/Workstations", name)
        ' A DN with no object behind it gives False.
        Assert.False(DirectoryHelpers.GetCanonicalName(Dc.Dn("CN=Nobody,OU=Sales"), Dc.Host, Dc.User, Dc.Password, name, err))

        ' The relative "OU=Sales" is joined to the defaultNamingContext read from the DC, with the
        ' LDAP moniker, giving the full ADs path of the OU.
        Assert.Equal(Dc.AdsPath(Dc.Dn("OU=Sales")), DirectoryHelpers.PrepareAdsPath(Dc.Host, Dc.User, Dc.Password, "defaultNamingContext", "OU=Sales", ActiveDirectoryConstants.MonikerType2.MonikerTypeLDAP, err))

        ' rootDSE attributes are read by name. An attribute the rootDSE lacks yields Nothing, not
        ' an exception.
        Assert.Equal(Dc.HostName & "." & Dc.Realm, DirectoryHelpers.GetDomainControllerProperties(Dc.Host, Dc.User, Dc.Password, "dnsHostName"))
        Assert.Equal(Dc.BaseDn, DirectoryHelpers.GetDomainControllerProperties(Dc.Host, Dc.User, Dc.Password, "rootDomainNamingContext"))
        Assert.Null(DirectoryHelpers.GetDomainControllerProperties(Dc.Host, Dc.User, Dc.Password, "noSuchRootDseAttribute"))
    End Sub

    <Fact>
    Public Sub SchemaAndConfigurationNamingContextsComeFromTheRootDse()
        Dim schema As String = Nothing
        Assert.True(DirectoryHelpers.GetSchemaNamingContext(Dc.Host, Dc.User, Dc.Password, schema))
        ' The schema naming context sits under the configuration naming context, which sits under
        ' the base DN.
        Assert.Equal("CN=Schema,CN=Configuration," & Dc.BaseDn, schema)

        Dim schemaPath As String = Nothing
        Assert.True(DirectoryHelpers.GetSchemaPathForDN(schemaPath, Dc.Host, Dc.User, Dc.Password))
        Assert.Equal(Dc.AdsPath("CN=Schema,CN=Configuration," & Dc.BaseDn), schemaPath)

        Assert.Equal("CN=Configuration," & Dc.BaseDn, DirectoryHelpers.GetConfigurationNamingContext(Dc.Host, Dc.User, Dc.Password))
        ' A failed bind gives the empty string instead of throwing.
        Assert.Equal("", DirectoryHelpers.GetConfigurationNamingContext(Dc.Host, Dc.User, "not-the-password"))
    End Sub

    ' ---- J3 one object through ADSI ----

    <Fact>
    Public Sub ObjectAttributesAreReadThroughAdsi()
        Dim err As Object = Nothing
        Dim name As String = Nothing, cls As String = Nothing, guid As String = Nothing, sid As String = Nothing, fqdn As String = Nothing
        Dim token As Integer, upn As String = Nothing, sam As String = Nothing, initials As String = Nothing
        ' upn, sam and initials are optional trailing outputs. The group lookup further down
        ' leaves them out.
        Assert.True(DirectoryHelpers.GetObjectAttributesEx(Dc.Dn(JohnDoe), Dc.Host, Dc.User, Dc.Password, name, cls, guid, sid, fqdn, token, err, upn, sam, initials))
        Assert.Equal("John Doe", name)
        Assert.Equal("user", cls)
        Assert.Equal(Dc.Realm & "/Sales/East/John Doe", fqdn)
        ' For a user the token is expected to be 0. For a group it is the RID, as checked below.
        Assert.Equal(0, token)
        Assert.Equal("jdoe@" & Dc.Realm, upn)
        Assert.Equal("jdoe", sam)
        Assert.Equal("JD", initials)
        ' The SID must be the domain SID, a hyphen and at least four digits.
        Assert.Matches("^" & Dc.DomainSid & "-\d{4,}$", sid)
        Dim parsed As System.Guid
        ' The GUID text only has to parse as a GUID. Its value is compared with the second lookup
        ' below.
        Assert.True(System.Guid.TryParse(guid, parsed))

        Dim guid2 As String = Nothing, sid2 As String = Nothing
        ' This second route must give the same GUID and SID text as GetObjectAttributesEx.
        Assert.True(DirectoryHelpers.GetGUIDAndSIDAsStringOfDN(Dc.Host, Dc.User, Dc.Password, Dc.Dn(JohnDoe), guid2, sid2, err))
        Assert.Equal(guid, guid2)
        Assert.Equal(sid, sid2)

        ' a group: its primary group token is the RID of its SID
        Assert.True(DirectoryHelpers.GetObjectAttributesEx(Dc.Dn("CN=Sales Team,OU=Sales"), Dc.Host, Dc.User, Dc.Password, name, cls, guid, sid, fqdn, token, err))
        Assert.Equal("group", cls)
        Assert.Equal("Sales Team", name)
        ' The token must equal the digits after the last hyphen of the SID. For example, a SID
        ' ending in -1105 must give token 1105.
        Assert.Equal(sid.Substring(sid.LastIndexOf("-"c) + 1), token.ToString())

        Assert.Equal("John Doe", DirectoryHelpers.GetDisplayNameofDN(Dc.Host, Dc.User, Dc.Password, Dc.Dn(JohnDoe)))

        ' the domain's linked GPO (the Default Domain Policy comes with the domain)
        Dim domain As New DirectoryEntry(Dc.AdsPath(Dc.BaseDn), Dc.User, Dc.Password)
        Dim link As String = CStr(domain.Properties("gPLink").Value)
        Dim gpoPath As String = link.Substring(1, link.IndexOf(";"c) - 1)
        Dim gpoName As String = Nothing
        Assert.True(DirectoryHelpers.GetGPOName(gpoPath, gpoPath.Substring("LDAP://".Length), Dc.User, Dc.Password, gpoName))
        Assert.Equal("Default Domain Policy", gpoName)
    End Sub

    <Fact>
    Public Sub DomainPasswordAgeIsTheDomainsMaximumPasswordAge()
        Dim err As Object = Nothing
        Dim days, hours, minutes, seconds As Integer
        ' The maximum password age comes back split into days, hours, minutes and seconds,
        ' compared in that order with the values the seeded domain holds.
        Assert.True(DirectoryHelpers.GetDomainPasswordAge(Dc.Host, Dc.User, Dc.Password, days, hours, minutes, seconds, err))
        Assert.Equal({41, 14, 30, 15}, {days, hours, minutes, seconds})
    End Sub

    <Fact>
    Public Sub LastLogonIsTheLatestValueOfAllDomainControllers()
        ' The expected date is built from a fixed file-time value with Date.FromFileTime, which
        ' converts to local time.
        Dim expected As Date = Date.FromFileTime(133500000000000000L)
        Dim value As Date = Date.MinValue
        ' value is ByRef, and the helper writes into it the value it finds for the account the
        ' filter matches.
        DirectoryHelpers.GetAccurateLastLogonValue("lastLogon", "(sAMAccountName=jdoe)", Dc.User, Dc.Password, Dc.Realm, value)
        Assert.Equal(expected, value)

        ' never logged on: the caller's value is kept
        Dim untouched As Date = #1/2/2003#
        ' bwhite has no lastLogon, so the date passed in must come back unchanged.
        DirectoryHelpers.GetAccurateLastLogonValue("lastLogon", "(sAMAccountName=bwhite)", Dc.User, Dc.Password, Dc.Realm, untouched)
        Assert.Equal(#1/2/2003#, untouched)

        ' the same value through ADSI's IADsLargeInteger
        Dim ads As Object = Nothing, err As Object = Nothing
        Assert.True(DirectoryHelpers.ADsOpenObject(Dc.AdsPath(Dc.Dn(JohnDoe)), Dc.User, Dc.Password, ads, err))
        Dim viaAdsi As Date
        ' The same attribute read through an ADSI object must convert to the same date.
        Assert.True(DirectoryHelpers.GetDateTimeValueOfProperty(ads, "lastLogon", 0, 0, viaAdsi, err))
        Assert.Equal(expected, viaAdsi)
    End Sub

    ' ---- J4 searches ----

    Private Function NewReportDb() As String
        ' The fixed file name is safe because each test instance has its own folder.
        Dim db As String = Path.Combine(dir, "enum.ark")
        Assert.True(DirectoryHelpers.CreateMDB(db))
        Dim cn As Object = Nothing
        Assert.True(DirectoryHelpers.OpenConnection(cn, db))
        DirectoryHelpers.CreateDefaultTablesForPowerSearch(cn)
        DirectoryHelpers.CloseConnection(cn)
        Return db
    End Function

    ''' <summary>
    ''' Friend Shared so that DirectoryCollectorTests can reuse it. Each row becomes its requested
    ''' columns joined with "|", and the rows are sorted, so the order the database returns them in
    ''' never affects an assertion.
    ''' </summary>
    Friend Shared Function Rows(db As String, sql As String, ParamArray columns As String()) As List(Of String)
        Dim cn As Object = Nothing, rs As Object = Nothing
        Dim result As New List(Of String)
        Assert.True(DirectoryHelpers.OpenConnection(cn, db))
        ' A forward-only, read-only cursor is enough for the single pass below.
        Assert.True(DirectoryHelpers.OpenRecordSet(rs, sql, cn, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockReadOnly, ActiveDirectoryConstants.AdoUseLocation.adUseServer))
        While Not rs.EOF
            Dim values As New List(Of String)
            For Each c As String In columns
                values.Add(CStr(rs(c).Value))
            Next
            result.Add(String.Join("|", values))
            rs.MoveNext()
        End While
        DirectoryHelpers.CloseRecordset(rs, True)
        DirectoryHelpers.CloseConnection(cn)
        ' Ordinal order compares character codes. For example, "East" sorts before "Engineering"
        ' because 'a' comes before 'n', and every uppercase letter sorts before every lowercase
        ' one.
        result.Sort(StringComparer.Ordinal)
        Return result
    End Function

    <Fact>
    Public Sub EnumerationFillsTblADEnumAndReportsBindErrors()
        Dim db As String = NewReportDb()
        ' The enumeration writes into tblADEnum, so the test creates it first.
        Assert.True(DirectoryHelpers.ExecuteSQLCommand(db, "CREATE TABLE [tblADEnum] ([HostName] Text(255), [DistinguishedName] Memo, [Name] Text(255), [ADsPath] Memo, [ClassName] Text(100), [Enumerator ID] Long)", False))

        ' The expected rows are the five OUs under the domain, each with the DC's host in the
        ' HostName column, listed in the ordinal order that Rows gives.
        Assert.True(DirectoryHelpers.EnumerateDirectoryStructure("", Dc.Host, Dc.Realm, Dc.User, Dc.Password, "OrganizationalUnit", "(objectCategory=organizationalUnit)", SearchScope.Subtree, db, "R-OU"))
        Assert.Equal({
            "Domain Controllers|" & Dc.AdsPath(Dc.Dn("OU=Domain Controllers")) & "|OrganizationalUnit|" & Dc.Host,
            "East|" & Dc.AdsPath(Dc.Dn("OU=East,OU=Sales")) & "|OrganizationalUnit|" & Dc.Host,
            "Engineering|" & Dc.AdsPath(Dc.Dn("OU=Engineering")) & "|OrganizationalUnit|" & Dc.Host,
            "Sales|" & Dc.AdsPath(Dc.Dn("OU=Sales")) & "|OrganizationalUnit|" & Dc.Host,
            "Workstations|" & Dc.AdsPath(Dc.Dn("OU=Workstations")) & "|OrganizationalUnit|" & Dc.Host},
            Rows(db, "SELECT * FROM tblADEnum", "Name", "ADsPath", "ClassName", "HostName").ToArray())

        ' sites live in the configuration partition
        Assert.True(DirectoryHelpers.EnumerateDirectoryStructure("", Dc.Host, Dc.Realm, Dc.User, Dc.Password, "Site", "(objectClass=site)", SearchScope.Subtree, db, "R-Site"))
        Assert.Equal({"Default-First-Site-Name|CN=Default-First-Site-Name,CN=Sites,CN=Configuration," & Dc.BaseDn},
                     Rows(db, "SELECT * FROM tblADEnum WHERE [ClassName] = 'Site'", "Name", "DistinguishedName").ToArray())

        ' a failed bind is written to tblError
        Assert.True(DirectoryHelpers.EnumerateDirectoryStructure(Dc.BaseDn, Dc.Host, Dc.Realm, Dc.User, "not-the-password", "User", "(objectClass=user)", SearchScope.Subtree, db, "R-User"))
        ' The hex literal is a negative Integer because its high bit is set, and & turns it into
        ' its decimal text. tblError must hold this one row only, so the two enumerations before
        ' it logged nothing.
        Assert.Equal({"R-User|" & &H8007052E & "|Connect to: " & Dc.AdsPath(Dc.BaseDn)},
                     Rows(db, "SELECT * FROM tblError", "ReportName", "ErrorNumber", "ErrorItemName").ToArray())
    End Sub

    <Fact>
    Public Sub SearchAccountsAppliesTheStringAndGroupScopeFilters()
        Dim ctx As PrincipalContext = Nothing
        ' The principal context for the DC comes back through the ByRef argument.
        Assert.True(DirectoryHelpers.OpenPrincipalContextObject(Dc.Host, Dc.User, Dc.Password, ctx))

        Dim user As New UserPrincipal(ctx)
        ' Setting Surname through SetStringFilter makes the query-by-example search match only
        ' asmith.
        user.Surname = DirectoryHelpers.SetStringFilter("starts with", "Sm")
        Assert.Equal({"asmith"}, DirectoryHelpers.SearchAccounts(user).Cast(Of UserPrincipal)().Select(Function(p) p.SamAccountName).ToArray())

        Dim group As New GroupPrincipal(ctx)
        ' A group filtered to universal scope must include Engineers and leave out Sales Team.
        group.GroupScope = DirectoryHelpers.SetGroupScope("Universal")
        Dim universal = DirectoryHelpers.SearchAccounts(group).Cast(Of GroupPrincipal)().ToList()
        Assert.Contains("Engineers", universal.Select(Function(g) g.Name))
        Assert.DoesNotContain("Sales Team", universal.Select(Function(g) g.Name))
    End Sub

    ' ---- J5 schema and extended-right names ----

    <Fact>
    Public Sub SchemaAndExtendedRightNamesAreFoundByGuid()
        Dim schemaPath As String = Nothing
        Assert.True(DirectoryHelpers.GetSchemaPathForDN(schemaPath, Dc.Host, Dc.User, Dc.Password))
        Dim name As String = Nothing
        ' The schema is searched under schemaPath for the object with this GUID. A GUID no schema
        ' object has gives False.
        Assert.True(DirectoryHelpers.GetSchemaNameForGUID(name, New Guid("28630ebb-41d5-11d1-a9c1-0000f80367c1"), schemaPath, Dc.User, Dc.Password))
        Assert.Equal("userPrincipalName", name)
        Assert.True(DirectoryHelpers.GetSchemaNameForGUID(name, New Guid("bf967aba-0de6-11d0-a285-00aa003049e2"), schemaPath, Dc.User, Dc.Password))
        Assert.Equal("user", name)
        Assert.False(DirectoryHelpers.GetSchemaNameForGUID(name, New Guid("01234567-89ab-cdef-0123-456789abcdef"), schemaPath, Dc.User, Dc.Password))

        ' Extended rights are looked up in the Extended-Rights container of the configuration
        ' partition. An unknown GUID gives Nothing.
        Dim rights As New DirectoryEntry(Dc.AdsPath("CN=Extended-Rights,CN=Configuration," & Dc.BaseDn), Dc.User, Dc.Password)
        Assert.Equal("User-Force-Change-Password", DirectoryHelpers.GetExtendedRightNameForGUID("00299570-246d-11d0-a768-00aa006e0529", rights))
        Assert.Null(DirectoryHelpers.GetExtendedRightNameForGUID("01234567-89ab-cdef-0123-456789abcdef", rights))
    End Sub

    ' ---- J6 SIDs, GUIDs and account names ----

    <Fact>
    Public Sub SidsAndGuidsOfTheDirectoryBecomeText()
        Dim root As New DirectoryEntry(Dc.AdsPath(Dc.BaseDn), Dc.User, Dc.Password)
        ' SearchTheDirectory returns Object, so the single result is cast to SearchResult. Only
        ' objectSid and objectGUID are loaded.
        Dim admin = CType(DirectoryHelpers.SearchTheDirectory(root, "(sAMAccountName=" & Dc.AdminUser & ")", 0, TimeSpan.FromMinutes(1), New String() {"objectSid", "objectGUID"}, IsSingleObjectSearch:=True), SearchResult)
        Dim sidBytes As Byte() = CType(admin.Properties("objectSid")(0), Byte())
        Dim sid As String = Nothing
        Assert.True(DirectoryHelpers.GetStringSID(sidBytes, sid))
        ' The administrator's SID must be the domain SID followed by -500.
        Assert.Equal(Dc.DomainSid & "-500", sid)

        Dim guidBytes As Byte() = CType(admin.Properties("objectGUID")(0), Byte())
        Dim guid As String = Nothing
        Assert.True(DirectoryHelpers.GetStringGUID(guidBytes, guid))
        Dim adsiGuid As String = Nothing, adsiSid As String = Nothing, err As Object = Nothing
        Assert.True(DirectoryHelpers.GetGUIDAndSIDAsStringOfDN(Dc.Host, Dc.User, Dc.Password, Dc.Dn("CN=" & Dc.AdminUser & ",CN=Users"), adsiGuid, adsiSid, err))
        ' The byte-array conversions and the ADSI lookup by DN must agree.
        Assert.Equal(guid, adsiGuid)
        Assert.Equal(sid, adsiSid)
        ' GetGUIDForByteArray is a third route and must give the same text.
        Assert.Equal(guid, DirectoryHelpers.GetGUIDForByteArray(guidBytes))

        Dim domainUsers = CType(DirectoryHelpers.SearchTheDirectory(root, "(cn=Domain Users)", 0, TimeSpan.FromMinutes(1), New String() {"objectSid"}, IsSingleObjectSearch:=True), SearchResult)
        Dim usersSid As String = Nothing
        Assert.True(DirectoryHelpers.GetStringSID(domainUsers.Properties("objectSid")(0), usersSid))
        ' The result is compared as the String "513".
        Assert.Equal("513", DirectoryHelpers.GetPrimaryGroupIDForGroupSID(usersSid))

        ' LookupAccountSid is Windows' (advapi32): under the dllmap it finds no account
        Dim account As String = Nothing
        Assert.False(DirectoryHelpers.ConvertSIDToAccountName(New SecurityIdentifier(sidBytes, 0), Dc.Host, account))
        ' When the lookup fails, the account text falls back to "Account Unknown(" plus the SID
        ' string plus ")".
        Assert.Equal("Account Unknown(" & Dc.DomainSid & "-500)", account)
        Dim accountName As Object = Nothing, accountType As Object = Nothing
        Assert.False(DirectoryHelpers.ConvertSIDToAccountName(sidBytes, accountName, accountType))
    End Sub

    ' ---- J9 host probes and the domain's DC list ----

    <Fact>
    Public Sub HostProbesAnswerForTheDcAndNotForAnUnknownHost()
        ' Starting at -1 shows whether PingHostStatus wrote the status at all.
        Dim code As Integer = -1
        DirectoryHelpers.PingHostStatus(Dc.Host, Dc.User, Dc.Password, code)
        Assert.Equal(0, code)
        code = -1
        DirectoryHelpers.PingHostStatus("no-such-host.invalid", Dc.User, Dc.Password, code)
        ' A name in the .invalid domain cannot resolve, and it gives this nonzero status.
        Assert.Equal(11003, code)

        Dim err As Object = Nothing
        ' IsHostAvailable gets the full DNS name and IsHostAvailableEx gets Dc.Host. Both must
        ' report status 0.
        Assert.True(DirectoryHelpers.IsHostAvailable(Dc.HostName & "." & Dc.Realm, code, err))
        Assert.Equal(0, code)
        Assert.True(DirectoryHelpers.IsHostAvailableEx(Dc.Host, code, err))
        Assert.Equal(0, code)
    End Sub

    <Fact>
    Public Sub DomainControllersAreListedAndValidatedAndSessionsOpen()
        Dim db As String = NewReportDb()
        Assert.True(DirectoryHelpers.GetAllDomainControllersInDomain(Dc.Realm, db))
        ' Each tblDCList row joins the domain name, the DC's DNS name and the type "DC".
        Assert.Equal({Dc.Realm & "|" & Dc.HostName & "." & Dc.Realm & "|DC"}, Rows(db, "SELECT * FROM tblDCList", "Domain Name", "DC Name", "DC Type").ToArray())
        ' a second run replaces the domain's rows
        Assert.True(DirectoryHelpers.GetAllDomainControllersInDomain(Dc.Realm, db, "R-DC"))
        ' After the second run the table holds one row, not two.
        Assert.Single(Rows(db, "SELECT * FROM tblDCList", "DC Name"))
        ' A domain that cannot be found gives False.
        Assert.False(DirectoryHelpers.GetAllDomainControllersInDomain("no-such-domain.invalid", db, "R-DC"))

        Dim list As String() = Nothing, err As Object = Nothing
        ' The Short result is the count of DCs from the table that bind with the credentials, and
        ' list receives their names.
        Assert.Equal(1S, DirectoryHelpers.GetValidDCListFromDBForDomain(db, Dc.Realm, Dc.User, Dc.Password, list, err))
        Assert.Equal({Dc.HostName & "." & Dc.Realm}, list)
        ' With a bad password no DC validates, so the count is 0.
        Assert.Equal(0S, DirectoryHelpers.GetValidDCListFromDBForDomain(db, Dc.Realm, Dc.User, "not-the-password", Nothing, err))

        ' The bad password is tried first, so the session that succeeds afterwards is the only one
        ' opened here.
        Assert.False(DirectoryHelpers.EstablishSession(Dc.Host, Dc.User, "not-the-password"))
        Assert.True(DirectoryHelpers.EstablishSession(Dc.Host, Dc.User, Dc.Password))
        ' the major version the DC's computer object holds (Samba's, e.g. "4.17.12-Debian")
        Dim searcher As New DirectorySearcher(New DirectoryEntry(Dc.AdsPath(Dc.BaseDn), Dc.User, Dc.Password))
        searcher.Filter = "(dNSHostName=" & Dc.HostName & "." & Dc.Realm & ")"
        Dim version As String = CStr(searcher.FindOne().Properties("operatingSystemVersion")(0))
        ' Val reads the leading number of the first dot-separated part. For example, "10.0
        ' (17763)" splits to "10", and Val then CInt give 10.
        Assert.Equal(CInt(Val(version.Split("."c)(0))), DirectoryHelpers.GetOSVersion(Dc.Host, 0))
        ' Closes the session opened by EstablishSession above.
        DirectoryHelpers.RemoveSession(Dc.Host)
    End Sub

End Class
