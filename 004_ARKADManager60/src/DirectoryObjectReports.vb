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
''' The report of the domain itself (domainDNS) and its account policies.
''' </summary>
Public Class Domain
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New("(objectClass=domainDNS)", DOMAIN_PARTITION, "",
                   "Domain functional level", "msDS-Behavior-Version", "Minimum password length", "minPwdLength",
                   "Password history length", "pwdHistoryLength", "Lockout threshold", "lockoutThreshold",
                   "Machine account quota", "ms-DS-MachineAccountQuota")
    End Sub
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
