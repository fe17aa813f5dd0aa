Imports System.IO
Imports ARKADCollectionCOM.Support
Imports ScheduleReporter

''' <summary>
''' The Active Directory object report classes of ARKADManager60 (part 004) as ARKADSchedule runs
''' them behind its licence check: a task with one report of each class against the test DC,
''' exported as CSV.
''' </summary>
Public Class ObjectReportTests
    Inherits ScheduleTestBase

    ''' <summary>Runs a task with one report of each object name, titled by it, and returns its export folder.</summary>
    Private Function RunTask(task As String, ParamArray objectNames As String()) As String
        Assert.True(ProfileManagerBase.AddProfile((Dc.User), (Dc.Password)))
        CreateSettingsDatabase()
        Insert("tblScheduleMain", task, 0)
        For Each objectName As String In objectNames
            Insert("tblScheduledReports", task, objectName & "Report1", objectName, objectName, 0)
        Next
        Insert("tblScheduledHosts", task, Dc.Realm, Dc.HostName & "." & Dc.Realm, Dc.User)
        Insert("tblExportSettings", task, 1, exportFolder, "CSV", "", "No", 0, "CSV", "", "", "", "", "", 0)
        ScheduleGlobals.gstrCurrentTaskName = task
        Application.Run(New ScheduleReportForm())
        Return Path.Combine(exportFolder, task)
    End Function

    <Fact>
    Public Sub EachClassReportsTheObjectsOfItsClass()
        Dim sites As String = "CN=Default-First-Site-Name,CN=Sites,CN=Configuration," & Dc.BaseDn
        Dim expected As New Dictionary(Of String, String()) From {
            {"OrganizationalUnit", {"Sales", "East", "Engineering", "Workstations"}},
            {"Domain", {Dc.Realm.Split("."c)(0)}},
            {"Site", {"Default-First-Site-Name"}},
            {"User", {"jdoe", "asmith", "bwhite"}},
            {"Group", {"Sales Team", "Engineers", "Project Leads"}},
            {"Contact", {"Carol Vendor"}},
            {"RSoPReport", {"Default Domain Policy"}},
            {"GroupPolicyObject", {"Default Domain Policy", "Default Domain Controllers Policy"}},
            {"WMIFilter", {}},
            {"PasswordSettingsObject", {}},
            {"StarterGPO", {}},
            {"ForeignSecurityPrincipal", {"S-1-5-11"}},
            {"Server", {Dc.HostName.ToUpperInvariant()}},
            {"NTDSSite", {"CN=NTDS Site Settings," & sites}},
            {"NTDSServer", {"CN=NTDS Settings,CN=" & Dc.HostName.ToUpperInvariant() & ",CN=Servers," & sites}},
            {"LicensingSite", {}},
            {"SiteLink", {"DEFAULTIPSITELINK"}},
            {"SiteLinkBridge", {}},
            {"Connection", {}},
            {"IntersiteTransport", {"IP"}}}

        Dim exported As String = RunTask("Objects", expected.Keys.ToArray())

        For Each report In expected
            Dim lines As String() = File.ReadAllLines(Path.Combine(exported, report.Key & ".CSV"))
            If report.Value.Length = 0 Then
                ' The domain holds none: the report ends with its column row.
                Assert.StartsWith("""Object Name"",", lines.Last())
            End If
            For Each value As String In report.Value
                Assert.Contains("""" & value & """", String.Join(vbLf, lines))
            Next
        Next
        ' No error was logged, neither by the run nor by the report classes (beside their
        ' databases), not even for the starter GPOs' container, which the domain lacks.
        Assert.EndsWith("Schedule End: Objects", Assert.Single(File.ReadAllLines(logFile).Where(Function(l) l.Contains(vbTab))))
        Assert.False(File.Exists(Path.Combine(exported, "ARKADErrorLog.Log")))
    End Sub

    <Fact>
    Public Sub RSoPReportListsEachPolicyLinkOfTheDomainsContainers()
        Dim lines As String() = File.ReadAllLines(Path.Combine(RunTask("Policies", "RSoPReport"), "RSoPReport.CSV"))

        Assert.Contains(lines, Function(l) l.StartsWith("""Domain Controllers"",") AndAlso l.EndsWith(",""Default Domain Controllers Policy"",""CN={6AC1786C-016F-11D2-945F-00C04FB984F9},CN=Policies,CN=System," & Dc.BaseDn & """,""Yes"",""No"""))
        Assert.Contains(lines, Function(l) l.StartsWith("""" & Dc.Realm.Split("."c)(0) & """,") AndAlso l.EndsWith(",""Default Domain Policy"",""CN={31B2F340-016D-11D2-945F-00C04FB984F9},CN=Policies,CN=System," & Dc.BaseDn & """,""Yes"",""No"""))
    End Sub

End Class
