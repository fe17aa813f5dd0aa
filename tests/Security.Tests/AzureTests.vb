Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports ARKADCollectionCOM.Support
Imports MelteRio
Imports ScheduleReporter

''' <summary>
''' ARKADSchedule's Azure tasks (part 005 running 003's AzureReportCollection) behind the licence
''' check, one a report group, against the tenant file of the Microsoft Online stand-in; and the
''' collection of a tenant's audit logs that AuditTaskRunner's traffic-logs task runs.
''' </summary>
Public Class AzureTests
    Inherits ScheduleTestBase

    ''' <summary>
    ''' The tenant name is used twice: as the task row's Tenant Name, and as the base name of the
    ''' tenant database (Tenant &amp; ".ark") that RunTask checks is gone after each run.
    ''' </summary>
    Private Const Tenant As String = "contoso"
    ''' <summary>
    ''' Admin and AdminPassword match the Administrator entry in TenantJson. The refusal tests
    ''' register this same user again with another password, so the sign-in against that entry
    ''' fails.
    ''' </summary>
    Private Const Admin As String = "admin@contoso.onmicrosoft.com"
    Private Const AdminPassword As String = "Tenant#Pass1"
    ''' <summary>
    ''' The path is resolved against the base directory from the AzureTenantFile app setting. It is
    ''' Shared, so every test instance writes and deletes the same file.
    ''' </summary>
    Private Shared ReadOnly TenantFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("AzureTenantFile"))

    ''' <summary>
    ''' Order of setup: the tenant file is written first, then the admin profile is stored, then the
    ''' base class builds the settings database. xUnit builds a new instance for each Fact, so each
    ''' test starts with a freshly written tenant file.
    ''' </summary>
    Public Sub New()
        File.WriteAllText(TenantFile, TenantJson())
        Assert.True(ProfileManagerBase.AddProfile((Admin), (AdminPassword)))
        CreateSettingsDatabase()
    End Sub

    ''' <summary>
    ''' The tenant file is deleted before the base class cleans up its own folders.
    ''' </summary>
    Public Overrides Sub Dispose()
        File.Delete(TenantFile)
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' A tenant: four users (one a guest, one deleted), a service principal, two roles, four groups,
    ''' two contacts, two domains, the company and its partner, and audit events of the last days.
    ''' </summary>
    Private Shared Function TenantJson() As String
        ' Single quotes keep the JSON readable inside a VB string literal. Each 'DAY-n'
        ' placeholder stands for a timestamp n days before now, and the Last 7 Days filters are
        ' tested against these. Fixed timestamps always fall outside that window.
        Dim json As String = "{
  'Administrator': {'UserName': 'admin@contoso.onmicrosoft.com', 'Password': 'Tenant#Pass1'},
  'Users': [
    {'ObjectId': 'u-1', 'UserPrincipalName': 'adele@contoso.com', 'DisplayName': 'Adele Vance', 'FirstName': 'Adele', 'LastName': 'Vance', 'UserType': 'Member',
     'Title': 'Retail Manager', 'Department': 'Retail', 'Office': '18/2111', 'PhoneNumber': '+1 425 555 0109', 'City': 'Tulsa', 'Country': 'United States',
     'UsageLocation': 'US', 'IsLicensed': true, 'BlockCredential': false, 'PasswordNeverExpires': false, 'WhenCreated': '2024-03-01T10:00:00',
     'MailboxPermissions': [{'User': 'NT AUTHORITY\\SELF', 'AccessRights': 'FullAccess', 'Deny': false, 'InheritanceType': 'All', 'IsInherited': false}]},
    {'ObjectId': 'u-2', 'UserPrincipalName': 'megan@contoso.com', 'DisplayName': 'Megan Bowen', 'FirstName': 'Megan', 'LastName': 'Bowen', 'UserType': 'Member',
     'Title': 'Marketing Manager', 'Department': 'Marketing', 'City': 'Pittsburgh', 'Country': 'United States', 'UsageLocation': 'US', 'IsLicensed': true,
     'BlockCredential': true, 'PasswordNeverExpires': true, 'WhenCreated': '2024-05-02T09:30:00'},
    {'ObjectId': 'u-3', 'UserPrincipalName': 'lee_fabrikam.com#EXT#@contoso.onmicrosoft.com', 'DisplayName': 'Lee Gu (Fabrikam)', 'UserType': 'Guest',
     'IsLicensed': false, 'WhenCreated': 'DAY-1'},
    {'ObjectId': 'u-4', 'UserPrincipalName': 'old@contoso.com', 'DisplayName': 'Old Employee', 'SoftDeletionTimestamp': 'DAY-2', 'WhenCreated': '2020-01-01T08:00:00'}],
  'ServicePrincipals': [{'ObjectId': 'sp-1', 'DisplayName': 'Backup Service'}],
  'Roles': [
    {'ObjectId': 'r-1', 'Name': 'Company Administrator', 'Description': 'Can manage all aspects of Azure AD.', 'IsEnabled': true, 'IsSystem': true, 'Members': ['u-2']},
    {'ObjectId': 'r-2', 'Name': 'User Account Administrator', 'Description': 'Can manage all aspects of users and groups.', 'IsEnabled': true, 'IsSystem': true, 'Members': ['u-1', 'sp-1']}],
  'Groups': [
    {'ObjectId': 'g-1', 'DisplayName': 'Sales', 'EmailAddress': 'sales@contoso.com', 'GroupType': 'DistributionList', 'ValidationStatus': 'Healthy', 'Members': ['u-1', 'u-2'], 'WhenCreated': 'DAY-3'},
    {'ObjectId': 'g-2', 'DisplayName': 'Helpdesk', 'Description': 'First line support', 'GroupType': 'Security', 'ValidationStatus': 'Healthy', 'Members': ['u-2'], 'WhenCreated': '2023-01-01T08:00:00'},
    {'ObjectId': 'g-3', 'DisplayName': 'Retired Projects', 'GroupType': 'Security', 'ValidationStatus': 'Healthy', 'WhenCreated': '2022-01-01T08:00:00'},
    {'ObjectId': 'g-4', 'DisplayName': 'Project Office', 'EmailAddress': 'pmo@contoso.com', 'GroupType': 'MailEnabledSecurity', 'ManagedBy': 'Megan Bowen', 'Members': ['g-1'], 'WhenCreated': '2023-02-01T08:00:00'}],
  'Contacts': [
    {'Name': 'Nestor Wilke', 'DisplayName': 'Nestor Wilke', 'WindowsEmailAddress': 'nestor@fabrikam.com', 'Company': 'Fabrikam', 'City': 'Seattle', 'StateOrProvince': 'WA', 'RecipientType': 'MailContact', 'WhenCreated': '2024-01-15T10:00:00'},
    {'Name': 'Patti Fernandez', 'DisplayName': 'Patti Fernandez', 'WindowsEmailAddress': 'patti@northwind.com', 'Company': 'Northwind', 'RecipientType': 'MailContact', 'WhenCreated': '2024-02-20T10:00:00'}],
  'Domains': [
    {'Name': 'contoso.onmicrosoft.com', 'Status': 'Verified', 'Authentication': 'Managed', 'Capabilities': 'Email, OfficeCommunicationsOnline', 'IsDefault': false, 'IsInitial': true},
    {'Name': 'contoso.com', 'Status': 'Verified', 'Authentication': 'Managed', 'Capabilities': 'Email', 'IsDefault': true, 'IsInitial': false, 'VerificationMethod': 'DnsRecord'}],
  'CompanyInformation': {'ObjectId': 't-1', 'DisplayName': 'Contoso Ltd', 'CompanyType': 'CompanyTenant', 'InitialDomain': 'contoso.onmicrosoft.com', 'DapEnabled': false,
    'City': 'Redmond', 'Country': 'United States', 'TelephoneNumber': '+1 425 555 0100', 'TechnicalNotificationEmails': ['it@contoso.com', 'ops@contoso.com'],
    'AuthorizedServices': ['MicrosoftOffice'], 'ServiceInformation': ['exchange/namprd01'], 'DirectorySynchronizationEnabled': false},
  'PartnerInformation': [{'PartnerCompanyName': 'Fabrikam Partners', 'CompanyType': 'Partner', 'PartnerSupportEmails': ['help@fabrikam.com'], 'PartnerSupportUrl': 'https://fabrikam.com/help'}],
  'AuditLog': [
    {'CreationTime': 'DAY-1', 'Id': 'a-1', 'Operation': 'UserLoggedIn', 'UserId': 'adele@contoso.com', 'RecordType': 'AzureActiveDirectoryStsLogon', 'Workload': 'AzureActiveDirectory', 'ClientIP': '10.0.0.5', 'ResultStatus': 'Succeeded', 'ObjectId': 'Office 365 Exchange Online'},
    {'CreationTime': 'DAY-2', 'Id': 'a-2', 'Operation': 'UserLoggedIn', 'UserId': 'megan@contoso.com', 'RecordType': 'AzureActiveDirectoryStsLogon', 'Workload': 'AzureActiveDirectory', 'ResultStatus': 'Succeeded'},
    {'CreationTime': 'DAY-2', 'Id': 'a-3', 'Operation': 'Set-Mailbox', 'UserId': 'admin@contoso.onmicrosoft.com', 'RecordType': 'ExchangeAdmin', 'Workload': 'Exchange', 'ResultStatus': 'True', 'ObjectId': 'adele@contoso.com'},
    {'CreationTime': 'DAY-3', 'Id': 'a-4', 'Operation': 'FileAccessed', 'UserId': 'adele@contoso.com', 'RecordType': 'SharePointFileOperation', 'Workload': 'SharePoint', 'ObjectId': 'https://contoso.sharepoint.com/Budget.xlsx'},
    {'CreationTime': 'DAY-20', 'Id': 'a-5', 'Operation': 'UserLoggedIn', 'UserId': 'adele@contoso.com', 'RecordType': 'AzureActiveDirectoryStsLogon', 'Workload': 'AzureActiveDirectory', 'ResultStatus': 'Succeeded'}]
}"
        ' Order matters here: 20 must be replaced before 2. Otherwise replacing "DAY-2" would also
        ' hit "DAY-20", leaving the two-days-ago timestamp followed by a stray "0".
        For Each days As Integer In {20, 3, 2, 1}
            json = json.Replace("DAY-" & days, Now.AddDays(-days).ToString("yyyy-MM-ddTHH:mm:ss"))
        Next
        ' Turns every single quote into a double quote, which makes the text valid JSON. The
        ' doubled backslash in the mailbox permission stays a JSON escape.
        Return json.Replace("'", """")
    End Function

    ''' <summary>
    ''' Writes the task's row of ServerSettings.XML and its export (CSV, with mail to the sink when
    ''' one is given), runs it as the form does behind the licence check, and returns the exported
    ''' report.
    ''' </summary>
    Private Function RunTask(parent As String, parentTable As String, report As String, reportText As String, Optional sink As SmtpSink = Nothing, Optional custom As DataTable = Nothing, Optional daySelection As String = "") As String
        ' The task name, for example "Azure Users", is also the mail subject and the name of the
        ' export subfolder read at the end.
        Dim task As String = "Azure " & reportText
        Dim settings As New DataSet("ServerSettings")
        Dim rows As DataTable = settings.Tables.Add("tblConnectionMGRSettings")
        ' The values in Rows.Add below are positional, so they must stay in the same order as this
        ' column list.
        For Each column As String In {"Task Name", "User Name", "Tenant Name", "Parent Name", "Parent Text", "Report Name", "Report Text", "Parent TableName", "Report TableName", "IsCustomReport", "User Permission", "From Date", "To Date", "Day Selection"}
            rows.Columns.Add(column)
        Next
        ' Parent Name and Parent Text both take parent. Report TableName is "tbl" & report, so
        ' ListofUsers gives tblListofUsers, the table the users test seeds. IsCustomReport is
        ' "True" only when a custom table is passed. The dates stay empty, so the period comes
        ' only from daySelection.
        rows.Rows.Add(task, Admin, Tenant, parent, parent, report, reportText, parentTable, "tbl" & report, (custom IsNot Nothing).ToString(), "", "", "", daySelection)
        ' The custom table joins the same DataSet, so WriteXml stores it next to the task row
        ' under its own table name. A DataTable can belong to only one DataSet, so each test
        ' builds a fresh one.
        If custom IsNot Nothing Then settings.Tables.Add(custom)
        settings.WriteXml(Path.Combine(dataFolder, "ServerSettings.XML"))
        ' The export row asks for CSV output. The mail flag is 1 and the SMTP endpoint uses the
        ' sink's port only when a sink is given; otherwise the flag is 0 and port 25 is written.
        Insert("tblExportSettings", task, 1, exportFolder, "CSV", "", "No", If(sink Is Nothing, 0, 1), "CSV", "admin@contoso.com", "arkad@contoso.com", task, "Scheduled report.", "127.0.0.1:" & If(sink Is Nothing, 25, sink.Port), 0)

        ' The global task name picks which settings row the form runs. Application.Run blocks
        ' until the form closes, so the run has finished before the assertions below.
        ScheduleGlobals.gstrCurrentTaskName = task
        Application.Run(New ScheduleReportForm())

        ' The tenant database is removed when the run ends.
        Assert.False(File.Exists(Path.Combine(dataFolder, Tenant & ".ark")))
        ' The report is read from the export folder's task subfolder, in a file named after the
        ' report text, for example Users.CSV.
        Return File.ReadAllText(Path.Combine(exportFolder, task, reportText & ".CSV"))
    End Function

    <Fact>
    Public Sub UsersTaskListsTheTenantsUsersAndMailsThem()
        ' The tenant database an earlier run left, its users report holding a row: the row stays.
        Dim tenantDB As String = Path.Combine(dataFolder, Tenant & ".ark")
        ' Creates the tenant database with the AzureUsers tables before the run, so the run finds
        ' an existing database rather than making one.
        Assert.True(ARKADManager60.ADObjectInfoBase.CreateDataBase(Tenant, tenantDB, "AzureUsers"))
        Using cn As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & tenantDB)
            cn.Open()
            ' A parameterised insert into the same table the run fills; the ? placeholder is
            ' positional for Jet.
            Dim cmd As New OleDb.OleDbCommand("INSERT INTO [tblListofUsers] ([Display Name]) VALUES (?)", cn)
            cmd.Parameters.AddWithValue("?", "Earlier User")
            cmd.ExecuteNonQuery()
        End Using
        Using sink As New SmtpSink()
            Dim report As String = RunTask("AzureUsers", "tblUser", "ListofUsers", "Users", sink)
            ' Fixes the column order of u-1's row: display name, principal name, first and last
            ' name, user type, office, department, title, licensed flag, then phone.
            Assert.Contains("""Adele Vance"",""adele@contoso.com"",""Adele"",""Vance"",""Member"",""18/2111"",""Retail"",""Retail Manager"",""True"",""+1 425 555 0109""", report)
            Assert.Contains("""Megan Bowen""", report)
            ' The guest account u-3 is listed.
            Assert.Contains("""Lee Gu (Fabrikam)""", report)
            ' u-4, which carries a SoftDeletionTimestamp, is left out.
            Assert.DoesNotContain("Old Employee", report)
            Assert.Contains("""Earlier User""", report)
            ' Exactly one mail is sent. Its subject is the task name and it names the exported
            ' CSV.
            Assert.Single(sink.Messages)
            Assert.Contains("Subject: Azure Users", sink.Messages(0))
            Assert.Contains("Users.CSV", sink.Messages(0))
        End Using
    End Sub

    <Fact>
    Public Sub RecentlyCreatedTasksTakeTheirPeriodInADayFirstCulture()
        ' The original culture is restored in Finally, so a failed assertion cannot leave later
        ' tests running under en-GB.
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        Try
            ' Of the users, only u-3 (created one day ago) falls in the last 7 days. u-1 has a
            ' fixed creation timestamp and is excluded.
            Dim users As String = RunTask("AzureUsers", "tblUser", "RecentlyCreatedUsers", "New users", daySelection:="Last 7 Days")
            Assert.Contains("""Lee Gu (Fabrikam)""", users)
            Assert.DoesNotContain("Adele Vance", users)
            ' For groups, Sales was created three days ago and is included; Helpdesk's fixed
            ' timestamp keeps it out. The parent table is empty for this task.
            Dim groups As String = RunTask("AzureGroups", "", "RecentlyCreatedGroups", "New groups", daySelection:="Last 7 Days")
            Assert.Contains("""Sales""", groups)
            Assert.DoesNotContain("Helpdesk", groups)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub GroupsTaskListsEachGroupWithItsMembers()
        Dim report As String = RunTask("AzureGroups", "tblGroup", "ListofGroups", "Groups")
        ' Members are shown by display name, joined with ", " in member order.
        Assert.Contains("""Sales"",""sales@contoso.com"",""DistributionList"",""Adele Vance, Megan Bowen""", report)
        ' A nested group member (g-1 inside g-4) appears under its display name.
        Assert.Contains("""Project Office"",""pmo@contoso.com"",""MailEnabledSecurity"",""Sales""", report)
        ' A group with no Members entry is still listed.
        Assert.Contains("""Retired Projects""", report)
    End Sub

    <Fact>
    Public Sub ContactsTaskListsTheMailContacts()
        Dim report As String = RunTask("AzureContacts", "tblContacts", "ListofContacts", "Contacts")
        ' Fields missing from the contact come out as empty quoted values, which keeps the columns
        ' aligned.
        Assert.Contains("""Nestor Wilke"",""Nestor Wilke"","""",""nestor@fabrikam.com"","""",""Fabrikam""", report)
        Assert.Contains("""patti@northwind.com""", report)
    End Sub

    <Fact>
    Public Sub RolesTaskListsEachUserWithTheRolesHeHolds()
        ' One row per role and member user, with the role name first.
        Dim report As String = RunTask("AzureRoles", "", "ListofUsersandtheirRoles", "User Roles")
        Assert.Contains("""User Account Administrator"",""Adele Vance"",""adele@contoso.com""", report)
        Assert.Contains("""Company Administrator"",""Megan Bowen"",""megan@contoso.com""", report)
        ' sp-1 is a member of r-2 but is not a user, so no row is written for it.
        Assert.DoesNotContain("Backup Service", report)
    End Sub

    <Fact>
    Public Sub DomainsTasksListTheDomainsAndSumUpTheDirectory()
        Dim report As String = RunTask("AzureDomains", "", "ListofDomains", "Domains")
        ' Shows that after Status comes the initial flag, then the default flag. The initial
        ' domain gives "True","False"; the default domain in the next line gives "False","True".
        Assert.Contains("""contoso.onmicrosoft.com"","""",""Verified"",""True"",""False""", report)
        Assert.Contains("""contoso.com"","""",""Verified"",""False"",""True"",""Email"",""Managed"",""DnsRecord""", report)

        ' The summary counts licences by IsLicensed and groups by Get-MsolGroup's group types.
        Dim summary As String = RunTask("AzureDomains", "", "DomainSummary", "Summary")
        ' Expected totals from TenantJson: 3 users (u-4 is deleted), 2 licensed (u-1, u-2), 1
        ' whose password never expires (u-2), 1 group with no members (g-3), the four groups split
        ' 1, 1 and 2 across distribution, Office 365 and security, and 2 contacts.
        For Each line As String In {"Total Number of users : 3", "Total Number of users licensed : 2", "Total Number of users whose password never expires : 1",
                                    "Total Number of group with no members : 1", "Total Number of Distribution Group : 1", "Total Number of Office 365 Group : 1",
                                    "Total Number of Security Group : 2", "Total Number of Contact : 2"}
            ' Each summary line is one quoted CSV field.
            Assert.Contains("""" & line & """", summary)
        Next
    End Sub

    <Fact>
    Public Sub TenantInformationTasksReportTheCompanyAndItsPartner()
        Dim report As String = RunTask("TenantInformation", "tblTenantInformation", "CompanyInformations", "Company")
        ' The technical notification mails are joined with ", " into one field.
        Assert.Contains("""Contoso Ltd"",""CompanyTenant"",""contoso.onmicrosoft.com"",""False"",""it@contoso.com, ops@contoso.com"",""+1 425 555 0100""", report)

        Dim partner As String = RunTask("TenantInformation", "tblTenantInformation", "PartnerInformation", "Partner")
        ' Partner fields that are absent come out as empty quoted fields between the given ones.
        Assert.Contains("""Fabrikam Partners"",""Partner"","""","""",""help@fabrikam.com"","""","""",""https://fabrikam.com/help""", partner)
    End Sub

    <Fact>
    Public Sub CustomAuditLogTaskReportsTheChosenEventsOfItsPeriod()
        Dim custom As New DataTable("tblAuditLogSettings")
        For Each column As String In {"Report Name", "User FilterName", "DateRange FilterName", "Selected Users", "Selected Events", "From Date", "To Date"}
            custom.Columns.Add(column)
        Next
        ' The positional values follow the custom columns above. The user filter is on with no
        ' users selected, the range is Last 7 Days, and Selected Events carries one
        ' workload/operation pair in the same "Workload/Operation" naming as the Events.xml
        ' mappings below.
        custom.Rows.Add("Sign-ins", "True", "Last 7 Days", "", "?Azure Active Directory/UserLoggedIn?", "", "")
        Dim report As String = RunTask("AzureAuditLogs", "", "AuditLogReport", "Sign-ins", custom:=custom)
        Assert.Contains("""AzureActiveDirectoryStsLogon""", report)
        ' The event's audit data, one "Name: Value" line a property the report keeps.
        Assert.Contains("""adele@contoso.com"",""UserLoggedIn"",""ResultStatus: Succeeded" & vbLf & "ObjectId: Office 365 Exchange Online", report)
        Assert.Contains("""megan@contoso.com"",""UserLoggedIn""", report)
        Assert.DoesNotContain("Set-Mailbox", report)
        ' The sign-in of 20 days ago is outside the last 7 days.
        Assert.Equal(2, report.Split({vbLf}, StringSplitOptions.None).Count(Function(line) line.Contains("UserLoggedIn")))
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefusedAndLogged()
        ' AddProfile replaces the stored password for Admin and returns True. The run that follows
        ' therefore fails to sign in, yet still writes a report without role rows.
        Assert.True(ProfileManagerBase.AddProfile((Admin), "wrong"))
        Dim report As String = RunTask("AzureRoles", "", "ListofRoles", "Roles")
        Assert.DoesNotContain("Company Administrator", report)
        ' The refusal is recorded in the base class's log file.
        Assert.Contains("Authentication Error: Bad username or password.", File.ReadAllText(logFile))
    End Sub

    <Fact>
    Public Sub TrafficLogsTaskFillsTheAuditDatabaseThatTheAuditExportReports()
        ' AuditTaskRunner's traffic-logs task: its settings file names the tenant and its user.
        Dim settings As String = Common.ApplicationSettingsPath("AuditLogs\ARKAD_AuditLogs_Schedule_Daily")
        Directory.CreateDirectory(settings)
        Call New XElement("Task", New XElement("TaskProperties", New XElement("ApplicationId", "app-id"), New XElement("DateRangeOption", "Last 7 Days"),
            New XElement("RedirectUrl", "https://localhost"), New XElement("TenantName", Tenant), New XElement("TaskUserName", Admin))).Save(Path.Combine(settings, "TaskProperties.xml"))
        ' Run twice: the days it collects again are not stored twice.
        AuditTaskRunnerTests.RunWorker("ARKAD_TrafficLogs_Schedule_Daily")
        AuditTaskRunnerTests.RunWorker("ARKAD_TrafficLogs_Schedule_Daily")
        ' A refused sign-in collects nothing: the stored events stay.
        Assert.True(ProfileManagerBase.AddProfile((Admin), "wrong"))
        AuditTaskRunnerTests.RunWorker("ARKAD_TrafficLogs_Schedule_Daily")
        Assert.True(ProfileManagerBase.AddProfile((Admin), (AdminPassword)))

        ' An audit export task of the last 7 days on that tenant reports the events collected.
        Const Task As String = "Tenant audit"
        ' The export task is defined by three files in its own folder: Recipients.xml, Events.xml,
        ' and a properties file named after the task.
        Dim taskFolder As String = Path.Combine(dataFolder, "TaskSettings", "AuditReports", Task)
        Dim report As String = Path.Combine(exportFolder, "Audit.CSV")
        Directory.CreateDirectory(taskFolder)
        Directory.CreateDirectory(exportFolder)
        Call New XElement("Recipients", From user In {"adele@contoso.com", "megan@contoso.com", Admin} Select New XElement("User", New XElement("smtpAddress", user))).Save(Path.Combine(taskFolder, "Recipients.xml"))
        Call New XElement("Events", New XElement("Mappings", From ev In {"Azure Active Directory/UserLoggedIn", "Exchange/Set-Mailbox", "SharePoint/FileAccessed"} Select New XElement("Event", New XElement("EventName", ev)))).Save(Path.Combine(taskFolder, "Events.xml"))
        ' The start and end dates are written as MM/dd/yyyy with the invariant culture, so the
        ' files do not depend on the current culture. ExportPath is the full CSV path read below.
        Call New XElement("Task", New XElement("TaskProperties", New XElement("ApplicationId", "app-id"), New XElement("DateRangeOption", "Last 7 Days"), New XElement("ExportChecked", "True"),
            New XElement("ExportPath", report), New XElement("RedirectUrl", "https://localhost"), New XElement("ReportEndDate", Today.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)),
            New XElement("ReportStartDate", Today.AddDays(-7).ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)),
            New XElement("ReportUserType", "Selected"), New XElement("TenantName", Tenant), New XElement("UserName", Admin))).Save(Path.Combine(taskFolder, Task & ".xml"))
        AuditTaskRunnerTests.RunWorker(Task)

        ' The header is taken to be the first row containing "Operation", and only rows after it
        ' count as events. Each event is reduced to "Operation UserId".
        Dim rows As List(Of String()) = ScheduleTestBase.CsvRows(report)
        Dim columns As String() = rows.First(Function(r) r.Contains("Operation"))
        Dim events = rows.Skip(rows.IndexOf(columns) + 1).Select(Function(r) r(Array.IndexOf(columns, "Operation")) & " " & r(Array.IndexOf(columns, "UserId"))).ToList()
        ' Each event of the period once; the sign-in of 20 days ago is outside it.
        Assert.Equal({"FileAccessed adele@contoso.com", "Set-Mailbox " & Admin, "UserLoggedIn adele@contoso.com", "UserLoggedIn megan@contoso.com"}, events.OrderBy(Function(e) e, StringComparer.Ordinal))
    End Sub

End Class
