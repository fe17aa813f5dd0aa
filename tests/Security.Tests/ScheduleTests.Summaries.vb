Imports System.DirectoryServices
Imports System.IO
Imports ARKADCollectionCOM.Support
Imports ScheduleReporter

''' <summary>
''' ARKADSchedule's Security Permissions (AD summary) and Terminal Services tasks, run by the form
''' behind the licence check against the test DC.
''' </summary>
Partial Public Class ScheduleTests

    Private Const ConnectAs As String = "CORP\Administrator"

    ''' <summary>Makes a task of the kind with its reports ({Report ID, Object Name, Report Title}), exporting CSV without mail, and runs it.</summary>
    Private Function RunTask(task As String, reportType As Integer, ParamArray reports As String()()) As String
        Assert.True(ProfileManagerBase.AddProfile(ConnectAs, (Dc.Password)))
        CreateSettingsDatabase()
        Insert("tblScheduleMain", task, reportType)
        For Each report As String() In reports
            Insert("tblScheduledReports", task, report(0), report(1), report(2), reportType)
        Next
        Insert("tblScheduledHosts", task, Dc.Realm, Dc.HostName & "." & Dc.Realm, ConnectAs)
        Insert("tblExportSettings", task, 1, exportFolder, "CSV", "", "No", 0, "CSV", "", "", "", "", "", 0)
        ScheduleGlobals.gstrCurrentTaskName = task
        Application.Run(New ScheduleReportForm())
        Return Path.Combine(exportFolder, task)
    End Function

    ''' <summary>The number of objects the filter finds in the domain.</summary>
    Private Function CountOf(filter As String) As Integer
        Using root As New DirectoryEntry(Dc.AdsPath(Dc.BaseDn), Dc.User, Dc.Password), searcher As New DirectorySearcher(root) With {.Filter = filter, .PageSize = 1000}
            Return searcher.FindAll().Count
        End Using
    End Function

    <Fact>
    Public Sub FormRunsASecurityPermissionsTaskOfSummaryCounts()
        Dim exported As String = RunTask("Summaries", ReportTypeEnum.RPT_Security_Permissions,
            {"DomainSummary", "Domain", "Domain"}, {"OUSummary", "OrganizationalUnit", "OUs"},
            {"GroupGeneralSummary", "Group", "Groups"}, {"GroupMembersSummary", "Group", "Members"},
            {"ComputerSummary", "ComputerAccount", "Computers"})

        Dim domain As String = File.ReadAllText(Path.Combine(exported, "Domain.CSV"))
        Assert.Contains("""Total number of Users"",""" & CountOf("(&(objectCategory=person)(objectClass=user))") & """", domain)
        Assert.Contains("""Total number of Contacts"",""" & CountOf("(&(objectCategory=person)(objectClass=contact))") & """", domain)
        ' direct children only: East holds John Doe, Sales holds East, Bob White, Sales Team and the contact
        Dim ous As String = File.ReadAllText(Path.Combine(exported, "OUs.CSV"))
        Assert.Contains("""East"",""corp.test/Sales/East"",""OU=East,OU=Sales,DC=corp,DC=test"",""1"",""1"",""0"",""0"",""0"",""0""", ous)
        Assert.Contains("""Sales"",""corp.test/Sales"",""OU=Sales,DC=corp,DC=test"",""4"",""1"",""1"",""1"",""0"",""1""", ous)
        Dim groups As String = File.ReadAllText(Path.Combine(exported, "Groups.CSV"))
        Assert.Contains("""Total number of Universal Groups"",""" & CountOf("(&(objectCategory=group)(groupType:1.2.840.113556.1.4.803:=8))") & """", groups)
        ' Project Leads: Engineers and John Doe; Domain Users: the users whose primary group it is
        Dim members As String = File.ReadAllText(Path.Combine(exported, "Members.CSV"))
        Assert.Contains("""Project Leads"",""corp.test/Engineering/Project Leads"",""CN=Project Leads,OU=Engineering,DC=corp,DC=test"",""2"",""1"",""1"",""0"",""0""", members)
        Dim computers As String = File.ReadAllText(Path.Combine(exported, "Computers.CSV"))
        Assert.Contains("""Total number of Computers running Windows Server 2019 Standard"",""2""", computers)
        Assert.Contains("""Total number of Computers running Windows 11 Pro"",""1""", computers)
    End Sub

    <Fact>
    Public Sub FormRunsATerminalServicesTaskOfEveryUser()
        ' the second row collects again into the same database, refreshing it
        Dim exported As String = RunTask("Sessions", ReportTypeEnum.RPT_TerminalServices, {"TerminalServicesReport", "TerminalServices", "Sessions"},
                                         {"TerminalServicesReport2", "TerminalServices", "Sessions"})

        Dim rows As String() = File.ReadAllLines(Path.Combine(exported, "Terminal Services Reports.CSV"))
        Assert.Equal(CountOf("(&(objectCategory=person)(objectClass=user))"), rows.Count(Function(r) r.Contains("""corp.test/")))
        ' jdoe's settings from userParameters; asmith has none and gets the defaults
        Assert.Contains(rows, Function(r) r.StartsWith("""John Doe""") AndAlso r.EndsWith("""\\srv01\profiles\jdoe"",""\\srv01\home\jdoe"",""H:"",""1"",""2"",""60"",""480"",""30"",""1"",""1"",""C:\Apps\crm.exe"",""C:\Apps"",""1"",""0"",""1"""))
        Assert.Contains(rows, Function(r) r.StartsWith("""Alice Smith""") AndAlso r.EndsWith(""""","""","""",""1"",""1"",""0"",""0"",""0"",""0"",""0"","""","""",""1"",""1"",""1"""))
    End Sub

End Class
