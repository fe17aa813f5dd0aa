' Collects directory reports into a local OleDb database: one entry point per category (users,
' groups, contacts, roles, domains, tenant) resolves the database location, clears the target
' table gstrTableName when BlnRefresh is set, and then dispatches on ReportNodeValue to a
' collector. Date-range reports read the shared members DaySelection, FromDate, ToDate and
' IsScheduleTask, and GetFromDateandToDate turns a named option into concrete bounds. The common
' helpers read, query and drop tables through a connection string made of AzureConnectionDB plus
' the database location, and they convert stored date strings. GetMailbox fetches the mailbox list
' over remote PowerShell and stops early once the progress form's cancel handler sets
' mblnCancelReport. The database helpers and GetMailbox log failures through
' DirectoryHelpers.WriteToLog and return instead of throwing.
Imports System.IO
Imports System.Data.OleDb
Imports System.Management.Automation.Runspaces
Imports System.Security
Imports System.Management.Automation
Imports ARKADCollectionCOM.Support
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices
Imports System.Net.Mail
Imports System.Security.Permissions
Imports System.Globalization
Imports System.Data.SqlClient
Imports ARKADCollectionCOM
Imports System.Security.Cryptography
Imports System.Collections.ObjectModel
Imports System.Windows.Forms


Partial Public Class AzureReportCollection

#Region "Variable Declarations"
    Private AzureUser As String
    Private Blncancelclicked As Boolean
    Private SelectedReport As String
    Private UserDetailsTable As String
    Private TempReportTable As String
    Private Cred As String
    Private StartingDate As DateTime
    Private EndingDate As DateTime
    Private ModuleName As String
#End Region

#Region " Enums "
    ''' <summary>
    ''' Flag values matching ADO's ExecuteOptionEnum; adExecuteStream is written in decimal, where
    ''' 1024 equals &amp;H400.
    ''' </summary>
    Public Enum ExecuteOptionEnum
        adAsyncExecute = &H10
        adAsyncFetch = &H20
        adAsyncFetchNonBlocking = &H40
        adExecuteNoRecords = &H80
        adExecuteStream = 1024
    End Enum

#End Region

#Region "Methods"


    ''' <summary>
    ''' Entry point for user reports: the target table is cleared first, then ReportNodeValue picks
    ''' one collector. Any exception from the clearing or from a collector is written to the log and
    ''' swallowed, so the caller gets no sign of failure.
    ''' </summary>
    Public Sub AzureUserReport()
        Try

            Dim Location As String = Nothing
            GetDataBaseLocation(Location)

            'Clean the report before collecting 
            If BlnRefresh Then
                ' Refresh empties gstrTableName; when SelectedReportTableName is
                ' tblRecentUserLogon, that table is also dropped, not just emptied.
                DirectoryHelpers.DeleteTableRows(gstrTableName, Location, "")
                If SelectedReportTableName = "tblRecentUserLogon" Then
                    'sign in activity in nature is to delete everyting and re collect. 
                    DeleteTable(SelectedReportTableName)
                End If
            ElseIf ReportNodeValue = "RecentlyCreatedUsers" Then
                ' Recently created users are recollected into an empty table even without a
                ' refresh, so each run lists only the users of its own date window.
                DirectoryHelpers.DeleteTableRows(gstrTableName, Location, "")
            End If

            Select Case ReportNodeValue
                Case "ListofUsers"
                    CollectListofUserData()
                Case "DisabledAccounts"
                    CollectDisabledAccounts()
                Case "ListofExternalUsers"
                    CollectListofExternalUsers()
                Case "ListofUsersWithAdminRoles"
                    CollectListofUsersWithAdminRoles()
                ' Both "UserPermissisons" and "UserPermissions" lead to CollectUserPermissions, so
                ' either node value runs the same collection.
                Case "UserPermissisons"
                    CollectUserPermissions()
                Case "RecentlyCreatedUsers"
                    ' VB string comparison treats Nothing and an empty string as equal, so an
                    ' unset or empty selection becomes "Today".
                    If DaySelection = Nothing Then DaySelection = "Today"
                    If IsScheduleTask Then
                        ' For a scheduled run, "On" and "Between" use FromDate and ToDate as
                        ' stored, and any other option is turned into bounds first; for example,
                        ' "Yesterday" on a Tuesday gives Monday 00:00:01 to Monday 23:59:59.059.
                        If DaySelection = "On" Or DaySelection = "Between" Then
                            RecentlyCreatedDate(FromDate, ToDate)
                        Else
                            GetFromDateandToDate(DaySelection, FromDate, ToDate)
                            RecentlyCreatedDate(FromDate, ToDate)
                        End If
                    Else
                        ' Interactive "Last 90 Days" goes through
                        ' collectListofRecentlyCreatedUsers, which yields the same bounds as
                        ' GetFromDateandToDate with that option: 89 days back through today.
                        If DaySelection = "Last 90 Days" Then
                            collectListofRecentlyCreatedUsers(FromDate, ToDate)
                            RecentlyCreatedDate(FromDate, ToDate)
                        Else
                            GetFromDateandToDate(DaySelection, FromDate, ToDate)
                            RecentlyCreatedDate(FromDate, ToDate)
                        End If

                    End If
                Case "RecentlyDeletedUsers"
                    If IsScheduleTask Then
                        ' The scheduled range is worked out on local copies, so the shared
                        ' FromDate and ToDate keep their values; for "On" or "Between" the copies
                        ' pass through unchanged, because GetFromDateandToDate returns without
                        ' touching them.
                        Dim _startingDate As Date = FromDate
                        Dim _endingDate As Date = ToDate
                        GetFromDateandToDate(DaySelection, _startingDate, _endingDate)
                        collectListofRecentlyDeletedUsersforScheduleReport(_startingDate, _endingDate)

                    Else
                        collectListofRecentlyDeletedUsers()
                    End If
                Case "RecentUserLogon"
                    ' The audit log query has no keywords and only the UserLoggedIn action.
                    Dim KeyWords As New List(Of String)
                    Dim ActionNames As New List(Of String)
                    ActionNames.Add("UserLoggedIn")
                    Dim _startingDate As New DateTime
                    ' The window runs from 00:00:01 local time 90 days back to 23:59:59.059 today,
                    ' both of Local kind, unlike the Utc-stamped bounds of GetFromDateandToDate;
                    ' run on 1 June, it starts on 3 March at 00:00:01.
                    _startingDate = Now.AddDays(-90)
                    Dim currentdate As DateTime = New DateTime(_startingDate.Year, _startingDate.Month, _startingDate.Day, 0, 0, 1, 0, DateTimeKind.Local)
                    Dim enddate As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59, 59, DateTimeKind.Local)
                    ' Any earlier table for this report is dropped before the audit log is
                    ' collected, and CollectRecentUserLogon runs only after CollectAuditLog
                    ' returns.
                    If ARKADCollectionCOM.Support.Common.TableExists(Location, gstrTableName) Then
                        DeleteTable(gstrTableName)
                    End If
                    CollectAuditLog(KeyWords, ActionNames, currentdate, enddate)

                    CollectRecentUserLogon()

                Case "Users_Whose_Password_Never_Expire"
                    CollectUserWhosePasswordNeverExpire()
                Case "RecentPasswordChanges"
                    CollectRecentPasswordChanges()
                Case "UserPermissions"
                    CollectUserPermissions()
            End Select

        Catch ex As Exception
            DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "Azure_User_Report")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Group reports follow the same clear-then-dispatch pattern but have no Try block, so
    ''' exceptions from the clearing or from a collector reach the caller.
    ''' </summary>
    Public Sub AzureGroupReport()
        Dim Location As String = Nothing
        GetDataBaseLocation(Location)
        If BlnRefresh Then
            DirectoryHelpers.DeleteTableRows(gstrTableName, Location, "")
        ElseIf ReportNodeValue = "RecentlyCreatedGroups" Then
            DirectoryHelpers.DeleteTableRows(gstrTableName, Location, "")
        End If
        Select Case ReportNodeValue
            Case "ListofGroups"
                CollectListofGroupsData()
            Case "RecentlyCreatedGroups"
                If DaySelection = Nothing Then DaySelection = "Today"
                If IsScheduleTask Then
                    ' A scheduled run hands the stored gdtFromDate and gdtToDate to the collector
                    ' along with the option; an interactive run passes Nothing as the start, which
                    ' for a Date is 1 January 0001 at midnight.
                    collectListofRecentlyCreatedGroups(DaySelection, gdtFromDate, gdtToDate)
                Else
                    Dim _startingDate As New Date
                    collectListofRecentlyCreatedGroups(DaySelection, Nothing, gdtToDate)

                End If
            Case "Group_that_have_no_members"
                GetMsolGroupMemebers()
            Case "Group_that_are_not_a_member_of_anyother_group"
                CollectGroup_that_are_not_a_member_of_anyother_group()
            Case "ListofDistributionGroups"
                CollectDistributionGroup()
            Case "ListofSecurityGroup"
                CollectSecurityGroup()
            Case "ListofOfficeGroups"
                CollectListofOfficeGroup()
        End Select
    End Sub

    ''' <summary>
    ''' Clears gstrTableName only on refresh, then runs the collector for ReportNodeValue; any other
    ''' node value does nothing and raises no error.
    ''' </summary>
    Public Sub AzureContactReport()
        Dim Location As String = Nothing
        GetDataBaseLocation(Location)
        If BlnRefresh Then
            DirectoryHelpers.DeleteTableRows(gstrTableName, Location, "")
        End If
        Select Case ReportNodeValue
            Case "ListofContacts"
                CollectListofContacts()
            Case "ContactsGeneralInformations"
                CollectContactGeneralInformation()
        End Select
    End Sub

    ''' <summary>
    ''' Same pattern as the contact report, except that any exception is logged and swallowed.
    ''' </summary>
    Public Sub AzureRoleReport()
        Try
            Dim Location As String = Nothing
            GetDataBaseLocation(Location)
            If BlnRefresh Then
                DirectoryHelpers.DeleteTableRows(gstrTableName, Location, "")
            End If
            Select Case ReportNodeValue
                Case "ListofRoles"
                    CollectListofRoles()
                Case "ListofUsersandtheirRoles"
                    CollectListofUsersandtheirRoles()
            End Select
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "Azure_User_Report")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Same clear-on-refresh dispatch for domain reports; exceptions are not caught here.
    ''' </summary>
    Public Sub AzureDomainReport()
        Dim Location As String = Nothing
        GetDataBaseLocation(Location)
        If BlnRefresh Then
            DirectoryHelpers.DeleteTableRows(gstrTableName, Location, "")
        End If
        Select Case ReportNodeValue
            Case "ListofDomains"
                CollectListofDomainReports()
            Case "DomainSummary"
                CollectDomainSummaryReport()
        End Select
    End Sub

    ''' <summary>
    ''' The same dispatch for company and partner information, also without exception handling.
    ''' </summary>
    Public Sub AzureTenantInformation()
        Dim Location As String = Nothing
        GetDataBaseLocation(Location)
        If BlnRefresh Then
            DirectoryHelpers.DeleteTableRows(gstrTableName, Location, "")
        End If

        Select Case ReportNodeValue
            Case "CompanyInformations"
                CollectCompanyInformations()
            Case "PartnerInformation"
                collectPartnerInformation()
        End Select
    End Sub

    ''' <summary>
    ''' Copies the raw user rows of gstrparentTableName into the report table gstrTableName,
    ''' renaming the columns and converting the creation and password-change stamps to local time.
    ''' Both tables are read over one connection, and only the rows added here are written back, as
    ''' INSERT commands built by the command builder.
    ''' </summary>
    Public Sub CollectRecentPasswordChanges()
        Cursor.Current = Cursors.WaitCursor
        Dim commandbuid As OleDbCommandBuilder
        Dim ATConString As String = vbNullString
        Dim DBLocation As String = vbNullString
        Dim dt As New DataTable
        Dim dtTemp As New DataTable
        Dim clsSqlAdapter1 As New OleDbDataAdapter
        Dim clsSqlAdapter As OleDbDataAdapter
        GetDataBaseLocation(DBLocation)

        ATConString = AzureConnectionDB & DBLocation
        Using AzureConn As New OleDbConnection(ATConString)
            AzureConn.Open()

            ' The source table supplies DisplayName, LastPasswordChangeTimestamp and the other
            ' source columns, and all of its rows are read before any are copied.
            clsSqlAdapter = New OleDbDataAdapter("Select * from" & " [" & gstrparentTableName & "]", AzureConn)
            clsSqlAdapter.Fill(dt)

            ' The target table is loaded as well, so its schema with spaced column names is known
            ' and this adapter's SELECT can drive the command builder.
            clsSqlAdapter1 = New OleDbDataAdapter("Select * from" & " [" & gstrTableName & "]", AzureConn)
            clsSqlAdapter1.Fill(dtTemp)

            ' With no source rows nothing is added, and the Update below writes nothing.
            If dt.Rows.Count > 0 Then
                DirectoryHelpers.WriteToLog(0, "Collected Recent Password Changes count of " & dt.Rows.Count & ".", "Azure Report collection", "Recent Password Changes")
                For i As Integer = 0 To dt.Rows.Count - 1
                    ' The new row goes in at i, ahead of any rows an earlier run stored, so
                    ' Rows(i) is the row just added.
                    dtTemp.Rows.InsertAt(dtTemp.NewRow(), i)
                    dtTemp.Rows(i)("User") = dt.Rows(i)("DisplayName")
                    ' A null timestamp becomes an empty string through ToString, which
                    ' ConverFromStringtoLocalTime turns into 1 January 0001 instead of failing.
                    dtTemp.Rows(i)("Password Changed DateTime") = ConverFromStringtoLocalTime(dt.Rows(i)("LastPasswordChangeTimestamp").ToString)
                    dtTemp.Rows(i)("Sign-in Name") = dt.Rows(i)("SignInName")
                    dtTemp.Rows(i)("First Name") = dt.Rows(i)("FirstName")
                    dtTemp.Rows(i)("Last Name") = dt.Rows(i)("LastName")
                    dtTemp.Rows(i)("User Type") = dt.Rows(i)("UserType")
                    dtTemp.Rows(i)("Mobile") = dt.Rows(i)("MobilePhone")
                    dtTemp.Rows(i)("Title") = dt.Rows(i)("Title")
                    dtTemp.Rows(i)("Department") = dt.Rows(i)("Department")
                    dtTemp.Rows(i)("Office") = dt.Rows(i)("Office")
                    dtTemp.Rows(i)("City") = dt.Rows(i)("City")
                    dtTemp.Rows(i)("Usage Location") = dt.Rows(i)("UsageLocation")
                    dtTemp.Rows(i)("Licensed") = dt.Rows(i)("IsLicensed")
                    dtTemp.Rows(i)("Created Date") = ConverFromStringtoLocalTime(dt.Rows(i)("WhenCreated").ToString)
                Next
            End If

            ' The builder derives the INSERT from this adapter's SELECT; brackets are needed
            ' because target columns such as "Sign-in Name" and "Password Changed DateTime"
            ' contain spaces and a hyphen.
            commandbuid = New OleDbCommandBuilder(clsSqlAdapter1)
            commandbuid.QuotePrefix = "["
            commandbuid.QuoteSuffix = "]"

            ' Rows loaded from the table are Unchanged, so only the rows inserted above, which are
            ' in the Added state, are sent.
            clsSqlAdapter1.Update(dtTemp)
            AzureConn.Close()
        End Using

    End Sub

#End Region

#Region "Common functions"

    ''' <summary>
    ''' Turns a date range option into its bounds: 00:00:01 of the first day to 23:59:59.059 of the
    ''' last (Today, Yesterday, Last 7 Days, This Week and Last Week from Sunday, This Month, Last
    ''' Month, Last 90 Days). Any other option ("On", "Between") leaves both values as they are.
    ''' </summary>
    Public Sub GetFromDateandToDate(ByVal FilterType As String, ByRef FromDateValue As Date, ByRef ToDateValue As Date)
        ' Both bounds start at today's date at midnight, and each option moves one or both of
        ' them; "Today" moves neither.
        Dim firstDay As Date = Today
        Dim lastDay As Date = Today
        Select Case FilterType
            Case "Today"
            Case "Yesterday"
                firstDay = Today.AddDays(-1)
                lastDay = firstDay
            Case "Last 7 Days"
                firstDay = Today.AddDays(-7)
            Case "This Week"
                ' DayOfWeek counts from Sunday as 0, so on a Wednesday (3) this steps back three
                ' days to Sunday.
                firstDay = Today.AddDays(-Today.DayOfWeek)
            Case "Last Week"
                ' On a Wednesday this is four days back, the previous Saturday, and the start is
                ' the Sunday six days before that.
                lastDay = Today.AddDays(-Today.DayOfWeek - 1)
                firstDay = lastDay.AddDays(-6)
            Case "This Month"
                firstDay = New Date(Today.Year, Today.Month, 1)
            Case "Last Month"
                ' On 15 March this gives 1 February, and the end is 1 March less one day: the last
                ' day of February, whatever its length.
                firstDay = New Date(Today.Year, Today.Month, 1).AddMonths(-1)
                lastDay = firstDay.AddMonths(1).AddDays(-1)
            Case "Last 90 Days"
                ' Today counts as one of the 90 days, so the start is 89 days back.
                firstDay = Today.AddDays(-89)
            ' Options without a fixed range, such as "On" and "Between", leave the caller's values
            ' as they were.
            Case Else
                Exit Sub
        End Select
        ' The bounds are built from local dates but stamped with Utc kind; the last field of the
        ' end bound is 59 milliseconds.
        FromDateValue = New DateTime(firstDay.Year, firstDay.Month, firstDay.Day, 0, 0, 1, 0, DateTimeKind.Utc)
        ToDateValue = New DateTime(lastDay.Year, lastDay.Month, lastDay.Day, 23, 59, 59, 59, DateTimeKind.Utc)
    End Sub

    ''' <summary>
    ''' The range of the users created in the last 90 days, which RecentlyCreatedDate then lists.
    ''' </summary>
    Public Sub collectListofRecentlyCreatedUsers(ByRef FromDateValue As Date, ByRef ToDateValue As Date)
        GetFromDateandToDate("Last 90 Days", FromDateValue, ToDateValue)
    End Sub

    ''' <summary>
    ''' Parses the text with the current culture's date format. Null or empty input gives #12:00:00
    ''' AM#, which VB reads as 1 January 0001 at midnight, and text that doesn't parse throws a
    ''' FormatException to the caller.
    ''' </summary>
    Public Function ConvertoDateTime(DateinString As String) As DateTime
        Dim ConverttoDate As DateTime
        If String.IsNullOrEmpty(DateinString) Then
            ConverttoDate = #12:00:00 AM#
        Else
            ConverttoDate = Convert.ToDateTime(DateinString, CultureInfo.CurrentCulture)
        End If
        Return ConverttoDate
    End Function
    ''' <summary>
    ''' Parses the same way, then applies ToLocalTime: a string without a zone is taken as UTC and
    ''' shifted to local time, while one with an offset has already been converted to local by the
    ''' parse. Empty input returns 1 January 0001 without any shift.
    ''' </summary>
    Public Function ConverFromStringtoLocalTime(DateinString As String) As DateTime
        Dim ConverttoDate As DateTime
        If String.IsNullOrEmpty(DateinString) Then
            ConverttoDate = #12:00:00 AM#
        Else
            ConverttoDate = Convert.ToDateTime(DateinString, CultureInfo.CurrentCulture)
            ConverttoDate = ConverttoDate.ToLocalTime()

        End If
        Return ConverttoDate
    End Function

    ''' <summary>
    ''' Reports whether a table has rows by loading it in full and counting them, and an empty
    ''' DBName is first filled from GetDataBaseLocation. Any failure, such as a missing table or a
    ''' bad connection, is logged and gives False, so False doesn't tell an empty table from a
    ''' missing one.
    ''' </summary>
    Public Function CheckTableContainsRows(ByVal DBName As String, ByVal TableName As String) As Boolean
        Dim dataAdapter As OleDbDataAdapter
        Dim ATConString As String = vbNullString
        dataAdapter = New OleDbDataAdapter()
        Dim Data_Table As New DataTable
        If String.IsNullOrEmpty(DBName) Then GetDataBaseLocation(DBName)
        ATConString = AzureConnectionDB & DBName
        Dim Blncontains As Boolean = False
        Try
            Using AzureConn As New OleDbConnection(ATConString)
                AzureConn.Open()
                dataAdapter = New OleDbDataAdapter("Select * from" & " [" & TableName & "]", AzureConn)
                dataAdapter.Fill(Data_Table)
                If Not Data_Table Is Nothing Then
                    If Data_Table.Rows.Count > 0 Then
                        Blncontains = True
                    Else
                        Blncontains = False
                    End If
                Else
                    Blncontains = False
                End If

                AzureConn.Close()
            End Using
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "CheckTableContainRows")
        Finally
            dataAdapter.Dispose()
            dataAdapter = Nothing
            Data_Table = Nothing
        End Try
        Return Blncontains
    End Function
    ''' <summary>
    ''' Drops the named table from the report database; any error, including a table that doesn't
    ''' exist, is logged and swallowed.
    ''' </summary>
    Public Sub DeleteTable(ByVal TableName As String)
        Dim strQuery As String = "Drop Table " & TableName
        Dim cmd As OleDbCommand = Nothing
        Dim ConStr As String = Nothing
        Dim DBlocation As String = Nothing
        Try
            GetDataBaseLocation(DBlocation)
            ConStr = AzureConnectionDB & DBlocation
            Using AzureConn As New OleDbConnection(ConStr)
                AzureConn.Open()
                cmd = New OleDbCommand(strQuery, AzureConn)
                cmd.ExecuteNonQuery()
                AzureConn.Close()
            End Using
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "GetResultedTable")
        End Try
    End Sub

    ''' <summary>
    ''' Loads a whole table into the caller's DataTable. Fill adds to whatever the table already
    ''' holds, so pass an empty table to get only this one. A Nothing table makes Fill throw, and
    ''' that failure, like any other, is only logged.
    ''' </summary>
    Public Sub GetResultedTable(ByVal TableName As String, ByRef DataTableValue As DataTable)
        Dim ConnectionString As String = Nothing
        Dim dataAdapter As New OleDbDataAdapter()
        Dim dataLocation As String = Nothing
        Try


            GetDataBaseLocation(dataLocation)
            ConnectionString = AzureConnectionDB & dataLocation
            Using AzureConn As New OleDbConnection(ConnectionString)
                AzureConn.Open()

                dataAdapter = New OleDbDataAdapter("Select * from" & " [" & TableName & "]", AzureConn)
                dataAdapter.Fill(DataTableValue)
                AzureConn.Close()
            End Using
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "GetResultedTable")
        Finally
            dataLocation = Nothing
            ConnectionString = Nothing
            dataAdapter.Dispose()
            dataAdapter = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Runs the given SELECT text as it stands against the report database and fills the caller's
    ''' table; failures are logged as in GetResultedTable.
    ''' </summary>
    Public Sub GetTableUsingQuery(TableName As String, Query As String, ByRef DataTableValue As DataTable)
        Dim ConnectionString As String = Nothing
        Dim dataAdapter As New OleDbDataAdapter()
        Dim dataLocation As String = Nothing
        Try


            GetDataBaseLocation(dataLocation)
            ConnectionString = AzureConnectionDB & dataLocation
            Using AzureConn As New OleDbConnection(ConnectionString)
                AzureConn.Open()

                dataAdapter = New OleDbDataAdapter(Query, AzureConn)
                dataAdapter.Fill(DataTableValue)
                AzureConn.Close()
            End Using
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "GetResultedTable")
        Finally
            dataAdapter.Dispose()
            dataAdapter = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Lists every mailbox over remote PowerShell and adds a User and MailAddress row for each one
    ''' to the given table. Nothing is fetched unless ValidateInput passes and a password is stored
    ''' for gstrUsername; without a password the fault is logged and the table is left as it was.
    ''' </summary>
    Public Sub GetMailbox(ByRef TempReportTable As DataTable)
        Dim CurrentUPN As String = Nothing
        Dim i As Integer = 0

        If ValidateInput() Then
            Dim AzureUsername As String = gstrUsername
            Dim AzureUserpassword As String = vbNullString
            AzureUserpassword = ProfileManagerBase.GetPasswordForProfile(gstrUsername)
            ProfileManagerBase.GetProfiles()
            If String.IsNullOrEmpty(AzureUserpassword) Then
                gstrFaultStage = "EVRENO cannot find user credential in Credential Manager."
                DirectoryHelpers.WriteToLog(0, gstrFaultStage, strReportType, "User")
            Else


                Dim SecurePassword As New SecureString
                Dim userpassword As String = vbNullString

                ' The password is copied character by character into a SecureString, the form that
                ' PSCredential takes.
                For Each c As Char In AzureUserpassword
                    SecurePassword.AppendChar(c)
                Next

                Try

                    Dim MyCred As PSCredential = New PSCredential(AzureUsername, SecurePassword)
                    ' Uses Basic authentication against the remote PowerShell endpoint, takes
                    ' proxy settings from the system's Internet Explorer configuration, allows at
                    ' most four redirects and sets open and operation timeouts of 50000
                    ' milliseconds each. The certificate authority and name checks stay on, and
                    ' only the revocation check is skipped.
                    Dim connectionInfo As New WSManConnectionInfo(New Uri("https://outlook.office365.com/powershell-liveid/"), "http://schemas.microsoft.com/powershell/Microsoft.Exchange", MyCred)
                    connectionInfo.AuthenticationMechanism = AuthenticationMechanism.Basic
                    connectionInfo.ProxyAccessType = System.Management.Automation.Remoting.ProxyAccessType.IEConfig
                    connectionInfo.SkipRevocationCheck = True
                    connectionInfo.SkipCACheck = False
                    connectionInfo.SkipCNCheck = False
                    connectionInfo.MaximumConnectionRedirectionCount = 4
                    connectionInfo.OpenTimeout = 50000
                    connectionInfo.OperationTimeout = 50000

                    Dim runspace As Runspace = RunspaceFactory.CreateRunspace(connectionInfo)
                    Dim PS As PowerShell = Nothing
                    Try

                        runspace.Open()
                        PS = PowerShell.Create()

                        Dim command As New PSCommand
                        command.AddCommand("Get-Mailbox")
                        ' With ResultSize set to Unlimited, the cmdlet returns every mailbox
                        ' rather than stopping at its default limit.
                        command.AddParameter("ResultSize", "Unlimited")

                        PS.Commands = command
                        PS.Runspace = runspace

                        Dim Results As Collection(Of PSObject) = PS.Invoke()
                        ' The runspace and the PowerShell object are released as soon as Invoke
                        ' returns and set to Nothing, so the Finally block only has cleanup to do
                        ' when an exception came first.
                        runspace.Close()
                        runspace.Dispose()
                        runspace = Nothing
                        PS.Dispose()
                        PS = Nothing
                        MyCred = Nothing

                        ' Columns are added only when there are results, so the table passed in
                        ' must not already have User or MailAddress columns; otherwise Add throws
                        ' and the error is logged.
                        If Not Results Is Nothing AndAlso Results.Count > 0 Then
                            TempReportTable.Columns.Add("User")
                            TempReportTable.Columns.Add("MailAddress")
                            For Each p As PSObject In Results
                                ' The cancel flag set by frmProgress_OnCancelClicked is checked
                                ' before each row, and cancelling keeps the rows added so far.
                                If mblnCancelReport = True Then
                                    Exit For
                                End If
                                ' Rows(i) addresses the row just added only when the table started
                                ' empty, since i counts from zero.
                                TempReportTable.Rows.Add()
                                TempReportTable.Rows(i)("User") = p.Properties("DisplayName").Value
                                TempReportTable.Rows(i)("MailAddress") = p.Properties("UserPrincipalName").Value
                                i = i + 1
                            Next
                        End If

                    Catch ex As Exception
                        DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "Collect List of uers with Admin Roles")
                    Finally
                        If runspace IsNot Nothing Then
                            runspace.Close()
                            runspace.Dispose()
                            runspace = Nothing
                        End If
                        If PS IsNot Nothing Then
                            PS.Dispose()
                            PS = Nothing
                        End If
                    End Try

                Catch ex As Exception
                    DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "Collect List of uers with Admin Roles")
                End Try
            End If
        End If


    End Sub

    ''' <summary>
    ''' True only when gstrReportNodeValue exactly matches a "Report Name" value; an empty table
    ''' gives False.
    ''' </summary>
    Private Function ValidateReportName(ByVal ds As DataTable) As Boolean
        Dim blnvalidate As Boolean = False
        Dim Strlist As New List(Of String)
        ' A null "Report Name" becomes an empty string through ToString, and the match is exact
        ' and case-sensitive.
        For i As Integer = 0 To ds.Rows.Count - 1
            Strlist.Add(ds.Rows(i)("Report Name").ToString)
        Next
        If Strlist.Contains(gstrReportNodeValue) Then
            blnvalidate = True
        Else
            blnvalidate = False
        End If
        Strlist = Nothing
        Return blnvalidate
    End Function

    ''' <summary>
    ''' Runs when the progress form raises OnCancelClicked. It only sets mblnCancelReport, which the
    ''' GetMailbox loop polls, and nothing here clears the flag again.
    ''' </summary>
    Private Sub frmProgress_OnCancelClicked() Handles objStatusUpdater.OnCancelClicked
        mblnCancelReport = True
    End Sub

#End Region

End Class
