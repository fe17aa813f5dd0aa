' Builds report tables in a local OLE DB database, either by reshaping data already stored by
' earlier collection steps or by querying MSOnline through PowerShell. The two contact reports
' read every row of gstrparentTableName, copy selected columns under display names into
' gstrTableName, and write the new rows back through a command builder. The domain summary runs
' the user, group and contact counters in that order against one shared single-column table, then
' stores the finished lines under gstrTableName. The domain list signs in with a stored credential
' and writes one row per Get-MsolDomain result. Every report checks mblnCancelReport between steps
' and sends progress only when IsScheduleTask is False.
Imports System.Data.OleDb
Imports System.DirectoryServices.AccountManagement
Imports System.Security
Imports ARKADCollectionCOM.Support.Common
Imports PM = ARKADCollectionCOM.Support.ProfileManagerBase
Imports System.DirectoryServices
Imports System.Windows.Forms
Imports System.Management.Automation
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Management.Automation.Runspaces
Imports ARKADCollectionCOM.Support
Partial Public Class AzureReportCollection
    Private _loginName As String
    Private _isCanceled As Boolean
    Private _resultTableName As String
    Private _sourceTableName As String
    Private _statusMessage As String
    Private _logSource As String
#Region "Reports"
#Region "Domain Summary"
#Region "Collect Contact"
    ''' <summary>
    ''' Copies each contact row from the parent table into the result table, renaming columns (for
    ''' example DisplayName becomes "Display Name", stateorProvince becomes "State") and passing
    ''' both date fields through ConverFromStringtoLocalTime as strings.
    ''' </summary>
    Public Sub CollectListofContacts()
        Dim ProgressBarTitle As String = "Collecting Contact Report..."
        If Not IsScheduleTask Then
            objStatusUpdater.ReportProgress(ProgressBarTitle, "Preparing to collect report...", 0)
        End If
        Dim constr As String = Nothing
        Dim strDBPath As String = Nothing
        Dim dt As New DataTable
        Dim rDT As New DataTable
        Dim daRes As New OleDbDataAdapter
        GetDataBaseLocation(strDBPath)
        constr = AzureConnectionDB & strDBPath

        Dim conn As New OleDbConnection(constr)
        Using conn
            conn.Open()
            Dim da As New OleDbDataAdapter("Select * from [" & gstrparentTableName & "]", conn)
            da.Fill(dt)
            daRes = New OleDbDataAdapter("Select * from [" & gstrTableName & "]", conn)
            ' rDT is loaded from the result table so it carries that table's schema, which the
            ' column assignments below and the command builder both need.
            daRes.Fill(rDT)
            ' With no source rows, nothing is logged and the Update below finds no added rows, so
            ' the result table stays as it is.
            If dt.Rows.Count > 0 Then
                DirectoryHelpers.WriteToLog(0, "Collected List of Contacts Report count of " & dt.Rows.Count.ToString, "Azure Report collection", "Collect List of Contacts")
                For i = 0 To dt.Rows.Count - 1
                    ' Each new row is inserted at position i, ahead of any rows loaded from the
                    ' result table. Example: with 2 stored rows and 3 source rows, indexes 0 to 2
                    ' hold the new rows and the stored rows move to 3 and 4, so rDT.Rows(i) always
                    ' points at the row just inserted.
                    rDT.Rows.InsertAt(rDT.NewRow(), i)
                    rDT.Rows(i)("Name") = dt.Rows(i)("Name")
                    rDT.Rows(i)("Display Name") = dt.Rows(i)("DisplayName")
                    rDT.Rows(i)("Title") = dt.Rows(i)("Title")
                    rDT.Rows(i)("Mail Address") = dt.Rows(i)("WindowsEmailAddress")
                    rDT.Rows(i)("Manager") = dt.Rows(i)("Manager")
                    rDT.Rows(i)("Company") = dt.Rows(i)("Company")
                    rDT.Rows(i)("Office") = dt.Rows(i)("Office")
                    rDT.Rows(i)("Department") = dt.Rows(i)("Department")
                    rDT.Rows(i)("Mobile Phone") = dt.Rows(i)("MobilePhone")
                    rDT.Rows(i)("Organizational Unit") = dt.Rows(i)("OrganizationalUnit")
                    rDT.Rows(i)("Street Address") = dt.Rows(i)("streetaddress")
                    rDT.Rows(i)("City") = dt.Rows(i)("City")
                    rDT.Rows(i)("State") = dt.Rows(i)("stateorProvince")
                    rDT.Rows(i)("Country") = dt.Rows(i)("CountryOrRegion")
                    ' ToString turns a DBNull date into an empty string before conversion, so a
                    ' missing WhenCreated or WhenChanged does not fail the cast here.
                    rDT.Rows(i)("Created Date") = ConverFromStringtoLocalTime(dt.Rows(i)("WhenCreated").ToString)
                    rDT.Rows(i)("Modified Date") = ConverFromStringtoLocalTime(dt.Rows(i)("WhenChanged").ToString)
                Next
            End If
            ' The builder derives the INSERT command from daRes's SELECT. Square-bracket quoting
            ' is needed because result columns such as "Mail Address" and "Created Date" contain
            ' spaces.
            Dim MyCommand As New OleDbCommandBuilder(daRes)
            MyCommand.QuotePrefix = "["
            MyCommand.QuoteSuffix = "]"
            ' Only rows in the Added state are sent, so each copied contact becomes one INSERT and
            ' rows that were already stored are left unchanged.
            daRes.Update(rDT)
            conn.Close()
        End Using

    End Sub


#End Region
#Region "Contact General Information"
    ''' <summary>
    ''' Follows the same read, copy and update steps as CollectListofContacts, but maps identity,
    ''' recipient type, validity and object state columns, without any progress reporting.
    ''' </summary>
    Public Sub CollectContactGeneralInformation()
        Dim constr As String = Nothing
        Dim strDBPath As String = Nothing
        Dim dt As New DataTable
        Dim rDT As New DataTable
        Dim daRes As New OleDbDataAdapter
        GetDataBaseLocation(strDBPath)
        constr = AzureConnectionDB & strDBPath

        Dim conn As New OleDbConnection(constr)
        Using conn
            conn.Open()
            Dim da As New OleDbDataAdapter("Select * from [" & gstrparentTableName & "]", conn)
            da.Fill(dt)
            daRes = New OleDbDataAdapter("Select * from [" & gstrTableName & "]", conn)
            daRes.Fill(rDT)
            If dt.Rows.Count > 0 Then
                DirectoryHelpers.WriteToLog(0, "Collected Contact General Information Report count of " & dt.Rows.Count.ToString, "Azure Report collection", "collect Contact General Information")
                For i = 0 To dt.Rows.Count - 1
                    ' Inserting at i keeps the new rows ahead of rows loaded from the result
                    ' table, so rDT.Rows(i) refers to the row just created.
                    rDT.Rows.InsertAt(rDT.NewRow(), i)
                    rDT.Rows(i)("Name") = dt.Rows(i)("Name")
                    rDT.Rows(i)("Identity") = dt.Rows(i)("Identity")
                    rDT.Rows(i)("Mail Address") = dt.Rows(i)("WindowsEmailAddress")
                    rDT.Rows(i)("Manager") = dt.Rows(i)("Manager")
                    rDT.Rows(i)("Recipient Type") = dt.Rows(i)("RecipientType")
                    rDT.Rows(i)("Is Valid") = dt.Rows(i)("IsValid")
                    rDT.Rows(i)("Organizational Unit") = dt.Rows(i)("OrganizationalUnit")
                    rDT.Rows(i)("Object State") = dt.Rows(i)("ObjectState")
                    rDT.Rows(i)("Created Date") = ConverFromStringtoLocalTime(dt.Rows(i)("WhenCreated").ToString)
                    rDT.Rows(i)("Modified Date") = ConverFromStringtoLocalTime(dt.Rows(i)("WhenChanged").ToString)
                Next
            End If
            ' Bracket quoting lets the generated INSERT handle column names with spaces such as
            ' "Recipient Type" and "Is Valid".
            Dim MyCommand As New OleDbCommandBuilder(daRes)
            MyCommand.QuotePrefix = "["
            MyCommand.QuoteSuffix = "]"
            daRes.Update(rDT)
            conn.Close()
        End Using
    End Sub
#End Region
    ''' <summary>
    ''' Assembles the domain summary as plain text lines in a single "Description" column, with each
    ''' line in the form label : count. For example, 12 user rows yield "Total Number of users :
    ''' 12".
    ''' </summary>
    Public Sub CollectDomainSummaryReport()
        Dim ResultTable As New DataTable
        ResultTable.Columns.Add("Description", System.Type.GetType("System.String"))
        If Not IsScheduleTask Then
            objStatusUpdater.ReportProgress("Domain Summary report...", "Preparing to collect user report...", 0)
        End If
        ' The user summary has to run first on this empty table, because it writes from row index
        ' 0, while the group and contact summaries begin at the current row count and append.
        CollectUserSummary(ResultTable)
        If Not IsScheduleTask Then
            objStatusUpdater.ReportProgress("Domain Summary report...", "Preparing to collect group report...", 0)
        End If
        CollectGroupSummary(ResultTable)
        If Not IsScheduleTask Then
            objStatusUpdater.ReportProgress("Domain Summary report...", "Preparing to collect Contact report...", 0)
        End If
        CollectContactSummary(ResultTable)
        ' When every counter found no data or failed, only a log line is written and gstrTableName
        ' is left unchanged.
        If ResultTable.Rows.Count = 0 Then
            DirectoryHelpers.WriteToLog(0, "ResultedNoValue in it.", "AzureReportCollection", "Collect List of uers with Admin Roles")
        Else
            InsertintoTables(gstrTableName, ResultTable)
        End If

    End Sub
    ''' <summary>
    ''' Adds three user lines to ResultedTable: all user rows, users flagged as licensed, and users
    ''' whose PasswordNeverExpires is "True". Its row index starts at 0, so ResultedTable has to be
    ''' empty on entry.
    ''' </summary>
    Public Sub CollectUserSummary(ByRef ResultedTable As DataTable)
        Dim strDBPath As String = Nothing
        GetDataBaseLocation(strDBPath)
        ' The summary also runs when tblUser is missing, as long as User(UserName) returns True.
        ' Otherwise this section adds no lines.
        If Common.TableExists(strDBPath, "tblUser") = True OrElse User(UserName) = True Then
            Dim type As List(Of String) = New List(Of String)
            type.Add("Total Number of users")
            type.Add("Total Number of users licensed")
            type.Add("Total Number of users whose password never expires")
            Dim rows As Integer = 0
            Dim totalcount As Integer = 0
            Dim tempResultTable As New DataTable
            GetResultedTable("tblUser", tempResultTable)
            Try
                If tempResultTable IsNot Nothing AndAlso tempResultTable.Rows.Count > 0 Then
                    For Each typeValue As String In type
                        ' Exit Sub still runs the Finally block, and any lines already added stay
                        ' in ResultedTable.
                        If mblnCancelReport Then Exit Sub
                        If typeValue = "Total Number of users" Then
                            totalcount = tempResultTable.Rows.Count
                            ' Rows.Add() appends an empty row, and rows then indexes it. This only
                            ' works while rows equals the row count before the Add.
                            ResultedTable.Rows.Add()
                            ResultedTable.Rows(rows)("Description") = typeValue & " : " & totalcount
                            rows = rows + 1
                        ElseIf typeValue = "Total Number of users licensed" Then
                            ' A user counts as licensed when its IsLicensed is True.
                            Dim totalLicense = tempResultTable.AsEnumerable.Select(Function(Rs1) Rs1).Where(Function(Rs) Rs("IsLicensed") = "True").Select(Function(Rs2) Rs2)
                            totalcount = totalLicense.Count
                            ResultedTable.Rows.Add()
                            ResultedTable.Rows(rows)("Description") = typeValue & " : " & totalcount
                            rows = rows + 1
                        ElseIf typeValue = "Total Number of users whose password never expires" Then
                            totalcount = 0
                            For passexp = 0 To tempResultTable.Rows.Count - 1
                                ' DBNull values are skipped and not counted, so a user with no
                                ' PasswordNeverExpires value is not treated as never expiring.
                                If IsDBNull(tempResultTable.Rows(passexp)("PasswordNeverExpires")) Then
                                    Continue For
                                End If
                                ' The comparison is made against the text "True". A row holding
                                ' any other value, such as "False", is not counted.
                                If tempResultTable.Rows(passexp)("PasswordNeverExpires") = "True" Then
                                    totalcount = totalcount + 1
                                End If
                            Next
                            ResultedTable.Rows.Add()
                            ResultedTable.Rows(rows)("Description") = typeValue & " : " & totalcount
                            rows = rows + 1
                        End If
                    Next
                End If
            Catch ex As Exception
                DirectoryHelpers.WriteToLog(0, ex.Message, "Collect Domain Summary", "Collect User Summary")
            Finally
                type = Nothing
                tempResultTable = Nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Appends group lines to ResultedTable in the order of the type list: total groups, groups
    ''' with no members, distribution, Office 365 and security. The output follows that list order,
    ''' not the order of the If branches.
    ''' </summary>
    Public Sub CollectGroupSummary(ByRef ResultedTable As DataTable)
        Dim strDBPath As String = Nothing
        GetDataBaseLocation(strDBPath)
        ' When tblGroup is missing, the summary still runs if Group(UserName) returns True.
        If Common.TableExists(strDBPath, "tblGroup") = True OrElse Group(UserName) = True Then
            Dim type As List(Of String) = New List(Of String)
            type.Add("Total Number of Groups")
            type.Add("Total Number of group with no members")
            type.Add("Total Number of Distribution Group")
            type.Add("Total Number of Office 365 Group")
            type.Add("Total Number of Security Group")
            ' Starting at the current row count means these lines follow the user lines. For
            ' example, after three user lines the first group line goes to index 3.
            Dim rows As Integer = ResultedTable.Rows.Count
            Dim totalcount As Integer = 0
            Dim tempResultTable As New DataTable
            GetResultedTable("tblGroup", tempResultTable)
            Try
                If tempResultTable IsNot Nothing AndAlso tempResultTable.Rows.Count > 0 Then
                    For Each typeValue As String In type
                        ' If cancelled part way through, the group lines added so far remain and
                        ' the Finally block still runs.
                        If mblnCancelReport Then Exit Sub
                        If typeValue = "Total Number of Groups" Then
                            totalcount = tempResultTable.Rows.Count
                            ResultedTable.Rows.Add()
                            ResultedTable.Rows(rows)("Description") = typeValue & " : " & totalcount
                            rows = rows + 1
                        ElseIf typeValue = "Total Number of group with no members" Then
                            totalcount = 0
                            For i = 0 To tempResultTable.Rows.Count - 1
                                ' A DBNull Members value is the only case counted as a group with
                                ' no members.
                                If IsDBNull(tempResultTable.Rows(i)("Members")) Then
                                    totalcount = totalcount + 1
                                End If
                            Next
                            ResultedTable.Rows.Add()
                            ResultedTable.Rows(rows)("Description") = typeValue & " : " & totalcount
                            rows = rows + 1
                        ElseIf typeValue = "Total Number of Distribution Group" Then
                            ' GroupType is Get-MsolGroup's, matched exactly as in the group reports:
                            ' DistributionList, Security and MailEnabledSecurity (the Office groups
                            ' report's). A null GroupType throws, and the remaining group lines are
                            ' skipped by the Catch.
                            Dim totalDG = tempResultTable.AsEnumerable.Select(Function(Rs1) Rs1).Where(Function(Rs) Rs("GroupType") = "DistributionList").Select(Function(Rs2) Rs2)
                            totalcount = totalDG.Count
                            ResultedTable.Rows.Add()
                            ResultedTable.Rows(rows)("Description") = typeValue & " : " & totalcount
                            rows = rows + 1
                        ElseIf typeValue = "Total Number of Security Group" Then
                            ' Counts rows whose GroupType is exactly "Security". The comparison is
                            ' case-sensitive text equality on the stored value.
                            Dim totalSG = tempResultTable.AsEnumerable.Select(Function(Rs1) Rs1).Where(Function(Rs) Rs("GroupType") = "Security").Select(Function(Rs2) Rs2)
                            totalcount = totalSG.Count
                            ResultedTable.Rows.Add()
                            ResultedTable.Rows(rows)("Description") = typeValue & " : " & totalcount
                            rows = rows + 1
                        ElseIf typeValue = "Total Number of Office 365 Group" Then
                            ' Counts rows whose GroupType is exactly "MailEnabledSecurity" under
                            ' the Office 365 label.
                            Dim total365 = tempResultTable.AsEnumerable.Select(Function(Rs1) Rs1).Where(Function(Rs) Rs("GroupType") = "MailEnabledSecurity").Select(Function(Rs2) Rs2)
                            totalcount = total365.Count
                            ResultedTable.Rows.Add()
                            ResultedTable.Rows(rows)("Description") = typeValue & " : " & totalcount
                            rows = rows + 1
                        End If
                    Next
                End If
            Catch ex As Exception
                DirectoryHelpers.WriteToLog(0, ex.Message, "Collect Domain Summary", "Collect Group Summary")
            Finally
                type = Nothing
                tempResultTable = Nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Adds one line holding the number of stored contact rows, appended after any user and group
    ''' lines.
    ''' </summary>
    Public Sub CollectContactSummary(ByRef ResultedTable As DataTable)
        Dim strDBPath As String = Nothing
        GetDataBaseLocation(strDBPath)
        ' When tblContacts is missing, the line is still produced if Contacts() returns True.
        If Common.TableExists(strDBPath, "tblContacts") = True OrElse Contacts() = True Then
            Dim type As List(Of String) = New List(Of String)
            type.Add("Total Number of Contact")
            ' Because this starts at the current row count, the contact line is always the last
            ' line of the summary.
            Dim rows As Integer = ResultedTable.Rows.Count
            Dim totalcount As Integer = 0
            Dim tempResultTable As New DataTable
            GetResultedTable("tblContacts", tempResultTable)
            Try
                If tempResultTable IsNot Nothing AndAlso tempResultTable.Rows.Count > 0 Then
                    For Each typeValue As String In type
                        If mblnCancelReport Then Exit Sub
                        If typeValue = "Total Number of Contact" Then
                            totalcount = tempResultTable.Rows.Count
                            ResultedTable.Rows.Add()
                            ResultedTable.Rows(rows)("Description") = typeValue & " : " & totalcount
                            rows = rows + 1
                        End If
                    Next
                End If
            Catch ex As Exception
                DirectoryHelpers.WriteToLog(0, ex.Message, "Collect Domain Summary", "Collect contact Summary")
            Finally
                type = Nothing
                tempResultTable = Nothing
            End Try
        End If
    End Sub

#End Region
#Region "List of DOmain"
    ''' <summary>
    ''' Reads the stored password for gstrUsername, signs in to MSOnline in a local runspace, and
    ''' writes one row per domain returned by Get-MsolDomain. Nothing happens when ValidateInput
    ''' fails.
    ''' </summary>
    Public Sub CollectListofDomainReports()
        ' The title is reused for every progress message in this report, including the message for
        ' each domain.
        Dim ProgressBarTitle As String = "Collecting Domain Report..."
        If Not IsScheduleTask Then
            objStatusUpdater.ReportProgress(ProgressBarTitle, "Preparing to collect report...", 0)
        End If
        Dim ResultTable As New DataTable
        Dim strDBPath As String = Nothing
        ' CurrentRecord indexes the row just added to ResultTable. Because it starts at 0,
        ' ResultTable must have no rows when GetResultedTable returns.
        Dim CurrentRecord As Integer = 0
        If ValidateInput() = True Then
            Dim UserName As String = gstrUsername
            Dim Password As String = Nothing
            Password = ProfileManagerBase.GetPasswordForProfile(gstrUsername)
            ProfileManagerBase.GetProfiles()
            ' A null or empty stored password stops the report here. The reason is kept in
            ' gstrFaultStage and logged, and no sign-in is attempted.
            If String.IsNullOrEmpty(Password) Then
                gstrFaultStage = "ARKAD cannot find user credential in Credential Manager."
                DirectoryHelpers.WriteToLog(0, gstrFaultStage, strReportType, "User")
            Else
                ' Cancelling at this point leaves the method before the cursor is reset at the
                ' end.
                If mblnCancelReport Then Exit Sub
                GetResultedTable(gstrTableName, ResultTable)
                Dim DefaultPassword As String = Nothing
                Dim secure As New SecureString
                Dim character As Char
                ' PSCredential only accepts a SecureString, so the plain password is copied into
                ' one character by character.
                For Each character In Password
                    secure.AppendChar(character)
                Next

                Try

                    Dim psc As New PSCredential(UserName, secure)

                    ' The connection uses Basic authentication, the system proxy settings, full
                    ' certificate checks, up to 4 redirects, and 50000 ms open and operation
                    ' timeouts.
                    Dim connectionInfo = New WSManConnectionInfo(New Uri("https://outlook.office365.com/powershell-liveid/"), "http://schemas.microsoft.com/powershell/Microsoft.Exchange", psc)
                    connectionInfo.AuthenticationMechanism = AuthenticationMechanism.Basic
                    connectionInfo.ProxyAccessType = Remoting.ProxyAccessType.IEConfig
                    connectionInfo.SkipRevocationCheck = False
                    connectionInfo.SkipCACheck = False
                    connectionInfo.SkipCNCheck = False
                    connectionInfo.MaximumConnectionRedirectionCount = 4
                    connectionInfo.OpenTimeout = 50000
                    connectionInfo.OperationTimeout = 50000

                    Dim runspace As Runspace = RunspaceFactory.CreateRunspace(connectionInfo)
                    Dim powershell As PowerShell = Nothing
                    Try
                        If Not IsScheduleTask Then
                            objStatusUpdater.ReportProgress(ProgressBarTitle, "Establishing connection with Azure AD...", 0)
                        End If
                        Dim iss As InitialSessionState = InitialSessionState.CreateDefault()
                        iss.ImportPSModule({"MSOnline"})
                        ' The runspace built from connectionInfo is disposed without being opened.
                        ' The commands below run in a runspace created from iss, which has
                        ' MSOnline preloaded so that Connect-MsolService and Get-MsolDomain
                        ' resolve.
                        runspace.Dispose()
                        runspace = RunspaceFactory.CreateRunspace(iss)
                        runspace.Open()
                        ' Exit Try jumps to the Finally block, which closes the runspace, so
                        ' nothing is written to the result table.
                        If mblnCancelReport Then Exit Try
                        powershell = PowerShell.Create()
                        Dim command As New PSCommand()
                        command.AddCommand("Connect-MsolService")
                        command.AddParameter("Credential", psc)
                        powershell.Commands = command
                        powershell.Runspace = runspace
                        ' Connect-MsolService has to finish first, because Get-MsolDomain runs on
                        ' the same runspace and uses the session it signs in.
                        powershell.Invoke()
                        Dim command1 As New PSCommand()
                        command1.AddCommand("Get-MsolDomain")
                        powershell.Commands = command1
                        powershell.Runspace = runspace
                        DirectoryHelpers.WriteToLog(0, "Invoking Powershell", "Azure Report collection", "Collect List of Domain")
                        ' Each PSObject returned here becomes one result row. An empty or null
                        ' collection leaves ResultTable empty, and the method then only logs.
                        Dim groupvar As Collections.ObjectModel.Collection(Of PSObject) = powershell.Invoke()
                        If groupvar IsNot Nothing AndAlso groupvar.Count > 0 Then

                            If mblnCancelReport Then Exit Try
                            DirectoryHelpers.WriteToLog(0, "Collected Collect List of Domain Report count of " & groupvar.Count.ToString, "Azure Report collection", "Collect List of Domain")
                            For Each group As PSObject In groupvar
                                ' The row is added before the Name check, so a domain with a
                                ' DBNull Name still gets a row. Only its progress message is
                                ' skipped.
                                ResultTable.Rows.Add()
                                If IsDBNull(group.Properties.Item("Name").Value) Then
                                ElseIf Not IsScheduleTask Then
                                    objStatusUpdater.ReportProgress(ProgressBarTitle, "Collecting report for " & group.Properties.Item("Name").Value & "...", 0)
                                End If
                                ' Values are copied straight from the PSObject properties into the
                                ' columns. A property missing from the object would throw, and the
                                ' outer handler of this Try would log it.
                                ResultTable.Rows(CurrentRecord)("Name") = group.Properties.Item("Name").Value
                                ResultTable.Rows(CurrentRecord)("Root Domain") = group.Properties.Item("RootDomain").Value
                                ResultTable.Rows(CurrentRecord)("Status") = group.Properties.Item("Status").Value
                                ResultTable.Rows(CurrentRecord)("Is Initial") = group.Properties.Item("IsInitial").Value
                                ResultTable.Rows(CurrentRecord)("Is Default") = group.Properties.Item("IsDefault").Value
                                ResultTable.Rows(CurrentRecord)("Capabilities") = group.Properties.Item("Capabilities").Value
                                ResultTable.Rows(CurrentRecord)("Authentication") = group.Properties.Item("Authentication").Value
                                ResultTable.Rows(CurrentRecord)("Verification Method") = group.Properties.Item("VerificationMethod").Value
                                ' CurrentRecord is advanced once per domain, which keeps it equal
                                ' to the index of the next row to be added.
                                CurrentRecord += 1
                            Next
                        End If

                        If ResultTable.Rows.Count = 0 Then
                            DirectoryHelpers.WriteToLog(0, "ResultedNoValue in it.", "AzureReportCollection", "Collect List of uers with Admin Roles")
                        Else
                            ' The rows are only written after every domain has been copied, so a
                            ' failure during the copy means no partial list is stored.
                            InsertintoTables(gstrTableName, ResultTable)
                        End If

                    Catch ex As Exception
                        DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "Collect List of uers with Admin Roles")
                    Finally
                        ' Cleanup runs after success, failure or cancellation. The runspace is
                        ' closed before the PowerShell object is disposed.
                        If runspace IsNot Nothing Then
                            runspace.Close()
                            runspace.Dispose()
                            runspace = Nothing
                        End If
                        If powershell IsNot Nothing Then
                            powershell.Dispose()
                            powershell = Nothing
                        End If
                    End Try
                Catch ex As Exception
                    ' Catches failures that happen before the inner Try, such as building the
                    ' credential or the connection info, and logs them under the report type.
                    DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "Collect List of uers with Admin Roles")
                Finally
                End Try
            End If
            ' The cursor is reset only when ValidateInput succeeds, and this includes the case
            ' where no password was found.
            System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
        End If
    End Sub


#End Region
#End Region

End Class
