Imports ActiveDirectory

''' <summary>
''' The reports of the domain's group policy objects (their containers in the directory).
''' </summary>
Public Class GroupPolicyObject
    Inherits ADObjectInfoBase

    Public Sub New()
        Me.New("CN=Policies,CN=System")
    End Sub

    Protected Sub New(ByVal strSearchContainer As String)
        MyBase.New("(objectClass=groupPolicyContainer)", DOMAIN_PARTITION, strSearchContainer,
                   "Display name", "displayName", "Version", "versionNumber", "File system path", "gPCFileSysPath", "WMI filter", "gPCWQLFilter")
    End Sub
End Class

''' <summary>
''' The reports of the domain's starter GPOs, kept apart from the group policy objects.
''' </summary>
Public Class StarterGPO
    Inherits GroupPolicyObject

    Public Sub New()
        MyBase.New("CN=StarterGPOs,CN=System")
    End Sub
End Class

''' <summary>
''' The reports of the domain's WMI filters.
''' </summary>
Public Class WMIFilter
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New("(objectClass=msWMI-Som)", DOMAIN_PARTITION, "CN=SOM,CN=WMIPolicy,CN=System",
                   "Filter name", "msWMI-Name", "Filter description", "msWMI-Parm1", "Queries", "msWMI-Parm2", "Author", "msWMI-Author")
    End Sub
End Class

''' <summary>
''' The reports of the domain's fine-grained password policies.
''' </summary>
Public Class PasswordSettingsObject
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New(LDAP_FILTER_PASSWORD_SETTINGS_OBJECT, DOMAIN_PARTITION, "CN=Password Settings Container,CN=System",
                   "Precedence", "msDS-PasswordSettingsPrecedence", "Minimum password length", "msDS-MinimumPasswordLength",
                   "Password history length", "msDS-PasswordHistoryLength", "Complexity enabled", "msDS-PasswordComplexityEnabled",
                   "Lockout threshold", "msDS-LockoutThreshold", "Applies to", "msDS-PSOAppliesTo")
    End Sub
End Class
