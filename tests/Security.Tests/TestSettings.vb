Imports System.IO

' The parts keep process-wide state (the credential store, report-export counters, the
' application folder), so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The test DC's settings: the environment first, then the settings file.</summary>
Friend NotInheritable Class DcSettings
    Public Host, Realm, HostName, AdminUser, Password, DomainSid As String

    Public Shared Function Load() As DcSettings
        Dim values As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim file As String = Environment.GetEnvironmentVariable("DC_SETTINGS")
        If String.IsNullOrEmpty(file) Then file = Path.Combine(Path.GetTempPath(), "security-dc", "dc.settings")
        If IO.File.Exists(file) Then
            For Each line As String In IO.File.ReadAllLines(file)
                Dim eq As Integer = line.IndexOf("="c)
                If eq > 0 Then values(line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim()
            Next
        End If
        Dim s As New DcSettings
        s.Host = Setting(values, "DC_HOST")
        s.Realm = Setting(values, "DC_REALM").ToLowerInvariant()
        s.HostName = Setting(values, "DC_HOSTNAME").ToLowerInvariant()
        s.AdminUser = Setting(values, "DC_ADMIN_USER")
        s.Password = Setting(values, "DC_ADMIN_PASSWORD")
        s.DomainSid = Setting(values, "DC_DOMAIN_SID")
        Return s
    End Function

    Private Shared Function Setting(values As Dictionary(Of String, String), name As String) As String
        Dim v As String = Environment.GetEnvironmentVariable(name)
        If String.IsNullOrEmpty(v) AndAlso Not values.TryGetValue(name, v) Then
            Throw New InvalidOperationException(name & " is not set: start the test DC with scripts/dc.sh start")
        End If
        Return v
    End Function

    ''' <summary>The administrator as a user principal name, e.g. Administrator@corp.test.</summary>
    Public ReadOnly Property User As String
        Get
            Return AdminUser & "@" & Realm
        End Get
    End Property

    ''' <summary>DC=corp,DC=test</summary>
    Public ReadOnly Property BaseDn As String
        Get
            Return "DC=" & String.Join(",DC=", Realm.Split("."c))
        End Get
    End Property

    Public Function Dn(relative As String) As String
        Return relative & "," & BaseDn
    End Function

    Public Function AdsPath(dnOrRelative As String) As String
        Return "LDAP://" & Host & "/" & dnOrRelative
    End Function
End Class
