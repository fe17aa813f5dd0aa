Imports System.DirectoryServices
Imports ActiveDirectory

''' <summary>
''' The reports of the domain's organizational units.
''' </summary>
Public Class OrganizationalUnit
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New(LDAP_FILTER_OU, DOMAIN_PARTITION, "",
                   "Managed By", "managedBy", "Street", "street", "City", "l", "State/province", "st", "Country/region", "co")
    End Sub
End Class

''' <summary>
''' The report of the domain itself (domainDNS) and its account policies. As a forest report
''' (FSMO role holders) it lists the five operations master roles, each with the domain
''' controller that holds it: the server of the NTDS Settings object that the fSMORoleOwner of
''' the role's object names.
''' </summary>
Public Class Domain
    Inherits ADObjectInfoBase

    Private Const FSMO_TABLE As String = "tblDomainFSMORoles"
    ''' <summary>Each role: its name, the partition of its object (as the RootDSE names it) and the object's filter.</summary>
    Private Shared ReadOnly FSMORoles As String()() = {
        New String() {"Schema master", "schemaNamingContext", "(objectClass=dMD)"},
        New String() {"Domain naming master", CONFIGURATION_PARTITION, "(objectClass=crossRefContainer)"},
        New String() {"PDC emulator", DOMAIN_PARTITION, "(objectClass=domainDNS)"},
        New String() {"RID master", DOMAIN_PARTITION, "(objectClass=rIDManager)"},
        New String() {"Infrastructure master", DOMAIN_PARTITION, "(objectClass=infrastructureUpdate)"}}
    Private m_blnForestReport As Boolean

    Public Sub New()
        MyBase.New("(objectClass=domainDNS)", DOMAIN_PARTITION, "",
                   "Domain functional level", "msDS-Behavior-Version", "Minimum password length", "minPwdLength",
                   "Password history length", "pwdHistoryLength", "Lockout threshold", "lockoutThreshold",
                   "Machine account quota", "ms-DS-MachineAccountQuota")
    End Sub

    ''' <summary>
    ''' The object report as ADObjectInfoBase collects it; for the forest report type the role
    ''' holders, with the same database, status and refresh rules.
    ''' </summary>
    Public Overrides Function Collect(ByRef strCollectionStatus As String, ByRef strReportID As String, ByVal iReportType As Short, ByVal strDatabaseName As String, ByRef lngWndHandle As Integer, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean) As Boolean
        Dim strDBName As String = CurrentPath(strDatabaseName)
        Dim strStatus As String = "D"
        Dim strNamingContext As Object = Nothing
        Dim varErrorInfo As Object = Nothing
        Dim objRoot As DirectoryEntry = Nothing
        Dim objSearcher As DirectorySearcher = Nothing
        Dim strOwner As String

        m_blnForestReport = (iReportType = ARKADCollectionCOM.Support.Common.ReportTypeEnum.ReportTypeObjectBasedForestReport)
        If Not m_blnForestReport Then Return MyBase.Collect(strCollectionStatus, strReportID, iReportType, strDatabaseName, lngWndHandle, blnRefreshData, IsScheduleMode)
        If Not CreateReportDatabase(strDBName, "Create table [" & FSMO_TABLE & "] ([DomainName] Text(255), [HostName] Text(255), [FSMO Role] Text(50), [Role Holder] Text(255), [Role Owner] Memo)") Then Return False

        strCollectionStatus = GetReportStatus(strReportID, strDBName, DomainName, HostName)
        If Not blnRefreshData AndAlso strCollectionStatus <> "Not collected" Then Return False

        ExecuteCommand(strDBName, "Delete from [tblStatus] where [DomainName] = ? and [HostName] = ? and [ReportID] = ?", DomainName, HostName, strReportID)
        ExecuteCommand(strDBName, "Delete from [" & FSMO_TABLE & "] where [DomainName] = ? and [HostName] = ?", DomainName, HostName)
        Try
            For Each varRole As String() In FSMORoles
                If Not DirectoryNaming.GetNamingContextDistinguishedName(HostName, ConnectAsUser, ConnectAsPassword, varRole(1), strNamingContext, varErrorInfo) Then
                    SetErrorInfo(strDBName, HostName, TargetHostName, strReportID, "Bind to: LDAP://" & HostName & "/RootDSE", varErrorInfo(0), varErrorInfo(1), "Domain", "Collect")
                    strStatus = "E"
                    Exit For
                End If
                If OpenDirectoryEntryObject("LDAP://" & HostName & "/" & strNamingContext, ConnectAsUser, ConnectAsPassword, AuthenticationTypes.Secure, objRoot) _
                    AndAlso ARKADCollectionCOM.Support.Common.OpenDirectorySearcher(objRoot, SearchScope.Subtree, {"fSMORoleOwner"}, varRole(2), objSearcher) Then
                    ' "CN=NTDS Settings,CN=<server>,CN=Servers,...": the second name is the holder's.
                    strOwner = AttributeText(objSearcher.FindOne(), "fSMORoleOwner")
                    ExecuteCommand(strDBName, "Insert into [" & FSMO_TABLE & "] ([DomainName], [HostName], [FSMO Role], [Role Holder], [Role Owner]) values (?, ?, ?, ?, ?)", DomainName, HostName, varRole(0), Mid(Split(strOwner, ",")(1), 4), strOwner)
                    objSearcher.Dispose()
                End If
                If objRoot IsNot Nothing Then objRoot.Dispose()
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Domain", "Collect")
            strStatus = "E"
        End Try

        SetReportCollectionStatus(DomainName, HostName, strReportID, strReportID, strDBName, strStatus)
        strCollectionStatus = GetReportStatus(strReportID, strDBName, DomainName, HostName)
        Return True
    End Function

    ''' <summary>After a forest report's Collect, the role holders in the roles' order.</summary>
    Public Overrides ReadOnly Property Query(ByVal strReportID As String) As String
        Get
            If Not m_blnForestReport Then Return MyBase.Query(strReportID)
            Return "Select [FSMO Role], [Role Holder], [Role Owner] From [" & FSMO_TABLE & "]"
        End Get
    End Property
End Class

''' <summary>
''' The reports of the domain's user accounts (not computers, which are users too).
''' </summary>
Public Class User
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New(LDAP_FILTER_USER, DOMAIN_PARTITION, "",
                   "Logon name", "userPrincipalName", "Logon name (pre-Windows 2000)", "sAMAccountName",
                   "First name", "givenName", "Last name", "sn", "Display name", "displayName", "E-mail", "mail",
                   "Title", "title", "Department", "department", "Company", "company", "Telephone number", "telephoneNumber")
    End Sub
End Class

''' <summary>
''' The reports of the domain's groups: every group, or with blnSecurityGroupsOnly only the
''' security groups. ARKADSchedule reports the "Group" object with False; 001's factory files a
''' "Security" object under this class too.
''' </summary>
Public Class Group
    Inherits ADObjectInfoBase

    Public Sub New(ByVal blnSecurityGroupsOnly As Boolean)
        ' 2147483648 is ADS_GROUP_TYPE_SECURITY_ENABLED, matched bit by bit.
        MyBase.New(If(blnSecurityGroupsOnly, "(&" & LDAP_FILTER_GROUP & "(groupType:1.2.840.113556.1.4.803:=2147483648))", LDAP_FILTER_GROUP), DOMAIN_PARTITION, "",
                   "Group name (pre-Windows 2000)", "sAMAccountName", "E-mail", "mail", "Managed By", "managedBy", "Members", "member")
    End Sub
End Class

''' <summary>
''' The reports of the domain's contacts.
''' </summary>
Public Class Contact
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New(LDAP_FILTER_CONTACT, DOMAIN_PARTITION, "",
                   "First name", "givenName", "Last name", "sn", "Display name", "displayName", "E-mail", "mail",
                   "Company", "company", "Telephone number", "telephoneNumber")
    End Sub
End Class

''' <summary>
''' The reports of the domain's foreign security principals (named by their SIDs) and the groups
''' they belong to.
''' </summary>
Public Class ForeignSecurityPrincipal
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New("(objectClass=foreignSecurityPrincipal)", DOMAIN_PARTITION, "", "Member of", "memberOf")
    End Sub
End Class
