Imports System.IO
Imports ARKADCollectionCOM.Support
Imports ScheduleReporter

''' <summary>
''' ARKADSchedule's custom LDAP query, quick report, built-in security and object report, FSMO
''' role holder and object permissions tasks, run by the form behind the licence check against
''' the test DC, exporting CSV.
''' </summary>
Public Class QueryAndSecurityReportTests
    Inherits ScheduleTestBase

    Private Shared ReadOnly Columns As String() = {"Object Name", "Object Class", "Distinguished Name", "Description", "Created", "Modified"}

    Public Sub New()
        CreateSettingsDatabase()
        Assert.True(ProfileManagerBase.AddProfile((Dc.User), (Dc.Password)))
    End Sub

    ''' <summary>
    ''' Runs a task of the report type with one report a {Report ID, Object Name, Report Title},
    ''' exporting CSV, and returns each exported report's column row and rows by its title.
    ''' </summary>
    Private Function RunTask(task As String, reportType As Integer, ParamArray reports As String()()) As Dictionary(Of String, List(Of String()))
        Insert("tblScheduleMain", task, reportType)
        For Each report As String() In reports
            Insert("tblScheduledReports", task, report(0), report(1), report(2), reportType)
        Next
        Insert("tblScheduledHosts", task, Dc.Realm, Dc.HostName & "." & Dc.Realm, Dc.User)
        Insert("tblExportSettings", task, 1, exportFolder, "CSV", "", "No", 0, "", "", "", "", "", "", 0)

        ScheduleGlobals.gstrCurrentTaskName = task
        Application.Run(New ScheduleReportForm())

        ' The product, report name, source and date lines come before the column row.
        Return reports.Where(Function(r) File.Exists(Path.Combine(exportFolder, task, r(2) & ".CSV"))).ToDictionary(Function(r) r(2), Function(r) ScheduleTestBase.CsvRows(Path.Combine(exportFolder, task, r(2) & ".CSV")).Skip(4).ToList())
    End Function

    <Fact>
    Public Sub CustomLdapQueryTaskExportsExactlyTheObjectsItsFilterMatches()
        ' People directly in Sales (not in its sub-OU East) and anywhere below Engineering.
        Insert("tblCustomQueryFieldsList", "People", "(&(objectCategory=person)(objectClass=user))", Dc.Dn("OU=Sales") & "|" & Dc.Dn("OU=Engineering"), "True|False", "")
        Insert("tblCustomQueryFieldsList", "Nobody", "(sAMAccountName=nobody-at-all)", Dc.BaseDn, "False", "")

        Dim reports = RunTask("Queries", 10, {"CustomQuery-People", "Custom Queries", "People"}, {"CustomQuery-Nobody", "Custom Queries", "Nobody"})

        Assert.Equal(Columns, reports("People")(0))
        Assert.Equal({"Alice Smith", "Bob White"}, reports("People").Skip(1).Select(Function(r) r(0)))
        Assert.Equal(Dc.Dn("CN=Bob White,OU=Sales"), reports("People")(2)(2))
        Assert.Equal({Columns}, reports("Nobody"))
    End Sub

    <Fact>
    Public Sub QuickReportTaskListsTheObjectsOfItsTypes()
        ' The second report keeps, by the task's saved filter, only the group so described.
        Insert("tblReportFilterCriteria", "Sales groups", "QuickReport2", 7, "Quick", "Description", "=", "Sales Team group")

        Dim reports = RunTask("Quick", 7, {"QuickReport1", "User|Contact", "People"}, {"QuickReport2", "Group", "Sales groups"})

        Dim people = reports("People").Skip(1).ToDictionary(Function(r) r(0), Function(r) r(1))
        For Each user As String In {"John Doe", "Alice Smith", "Bob White", "Administrator"}
            Assert.Equal("User", people(user))
        Next
        Assert.Equal("Contact", people("Carol Vendor"))
        Assert.DoesNotContain("WS01", people.Keys)
        Assert.Equal({"Sales Team"}, reports("Sales groups").Skip(1).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub BuiltinSecurityReportListsTheRightDelegatedToAGroup()
        ' The seed delegates resetting the passwords of OU=Sales's users to Sales Team. One task,
        ' three reports on OU=Sales, each with its own template: delegated tasks, account rights,
        ' permissions.
        Dim host As String = Dc.HostName & "." & Dc.Realm
        Insert("tblBrSecurityRptDetails", "Security", "Delegated tasks", "BRSecurityReport1", 3, "", "", host, Dc.Realm, 0)
        Insert("tblBrSecurityRptDetails", "Security", "Account rights", "BRSecurityReport2", 2, "", "", host, Dc.Realm, 0)
        Insert("tblBrSecurityRptDetails", "Security", "Permissions", "BRSecurityReport3", 1, "", "Account Name,Permission,Applies To", host, Dc.Realm, 0)
        Insert("tblBRSecurityRptADContainerList", "Security", Dc.Dn("OU=Sales"), 1, 0)

        Dim reports = RunTask("Security", 5, {"BRSecurityReport1", "BuiltinSecurityReports", "Delegated tasks"}, {"BRSecurityReport2", "BuiltinSecurityReports", "Account rights"}, {"BRSecurityReport3", "BuiltinSecurityReports", "Permissions"})

        Dim delegated = reports("Delegated tasks")
        Assert.Equal({"Object Name", "Account Name", "Delegated Task"}, delegated(0))
        Assert.Equal({"Reset user passwords and force password change at next logon"}, delegated.Where(Function(r) r(1).EndsWith("\SalesTeam")).Select(Function(r) r(2)))
        Assert.All(delegated.Skip(1), Sub(r) Assert.Equal(Dc.Dn("OU=Sales"), r(0)))
        ' Account Operators may create and delete users, groups, computers and inetOrgPersons.
        Assert.Equal({"False", "False", "4", "4"}, reports("Account rights").Single(Function(r) r(1) = "BUILTIN\Account Operators").Skip(2))
        Assert.Contains(reports("Permissions"), Function(r) r(0).EndsWith("\SalesTeam") AndAlso r(2) = "User-Force-Change-Password, user objects")
    End Sub

    <Fact>
    Public Sub BuiltinObjectReportTaskExportsEachItemWithTheTasksParameters()
        ' Item 15 lists the computers directly in the container the task's settings name.
        Insert("tblBuiltinReportSettings", "Builtin", "BRComputerAccountReportItem15", "0", "ComputerAccount", "Container Name", 2, Dc.Realm & "/Workstations")
        Insert("tblBuiltinReportSettings", "Builtin", "BRComputerAccountReportItem15", "0", "ComputerAccount", "Includesubcontainers", 2, "False")

        Dim reports = RunTask("Builtin", 5, {"BRComputerAccountReportItem5", "ComputerAccount", "Domain Controllers"}, {"BRComputerAccountReportItem15", "ComputerAccount", "Workstations"},
                              {"BRComputerAccountReportItem8", "ComputerAccount", "Computers and OS"}, {"BRUserReportItem1", "User", "Users"})

        Assert.Equal({Dc.HostName.ToUpperInvariant()}, reports("Domain Controllers").Skip(1).Select(Function(r) r(0)))
        Assert.Equal({"WS01", "WS02"}, reports("Workstations").Skip(1).Select(Function(r) r(0)))
        Assert.Contains(reports("Computers and OS"), Function(r) r(0) = "SRV01" AndAlso r(2) = "Windows Server 2019 Standard")
        ' User has no built-in report items: its row is logged and skipped.
        Assert.False(reports.ContainsKey("Users"))
        Assert.Contains(File.ReadAllLines(logFile), Function(l) l.Contains("User has no built-in reports; BRUserReportItem1 skipped."))
    End Sub

    <Fact>
    Public Sub FsmoTaskListsTheFiveRolesWithTheirHolder()
        Dim roles = RunTask("Roles", 3, {"DomainFSMO", "Domain", "FSMO Roles"})("FSMO Roles")

        Assert.Equal({"FSMO Role", "Role Holder", "Role Owner"}, roles(0))
        Assert.Equal({"Schema master", "Domain naming master", "PDC emulator", "RID master", "Infrastructure master"}, roles.Skip(1).Select(Function(r) r(0)))
        Assert.All(roles.Skip(1), Sub(r) Assert.Equal(Dc.HostName.ToUpperInvariant(), r(1)))
    End Sub

    <Fact>
    Public Sub PermissionsTaskListsTheAccessEntriesOfEachObject()
        Dim salesTeam As String
        Using group As New DirectoryServices.DirectoryEntry(Dc.AdsPath(Dc.Dn("CN=Sales Team,OU=Sales")), Dc.User, Dc.Password)
            salesTeam = New System.Security.Principal.SecurityIdentifier(CType(group.Properties("objectSid").Value, Byte()), 0).Value
        End Using

        Dim reports = RunTask("Permissions", 4, {"UserPermissions", "User", "User Permissions"}, {"GroupPermissions", "Group", "Group Permissions"},
                              {"OUPermissions", "OrganizationalUnit", "OU Permissions"})

        Assert.Equal({"Object Name", "Fully qualified domain name of object", "Owner", "Name", "Type", "Permissions", "Inherited", "Apply To"}, reports("User Permissions")(0))
        ' The delegation on OU=Sales is inherited by the users below it, and by no other.
        Dim delegated = reports("User Permissions").Where(Function(r) r(3).Contains(salesTeam) AndAlso r(4) = "Allow" AndAlso r(6) = "True").Select(Function(r) r(0))
        Assert.Equal({"Bob White", "John Doe"}, delegated.Distinct().OrderBy(Function(n) n))
        Assert.Contains(reports("Group Permissions"), Function(r) r(0) = "Sales Team" AndAlso r(1) = Dc.Realm & "/Sales/Sales Team")
        ' an OU has no cn: its rows carry its name
        Assert.Contains(reports("OU Permissions"), Function(r) r(0) = "Sales" AndAlso r(1) = Dc.Realm & "/Sales")
    End Sub

End Class
