' Collects three Office 365 reports: users holding admin roles, mailbox permissions for selected
' users, and soft-deleted users. Each collector runs PowerShell cmdlets and copies chosen
' properties of every returned object into a DataTable prepared by GetResultedTable for
' gstrTableName. Each follows the same path: ValidateInput, fetch the stored password for
' gstrUsername, build a SecureString and PSCredential, open a runspace, invoke cmdlets, fill rows,
' then pass a non-empty table to InsertintoTables. The admin-role and deleted-user collectors load
' MSOnline into a local runspace and sign in with Connect-MsolService, while the permission
' collector runs over a remote WSMan runspace. All three check mblnCancelReport to stop early and
' IsScheduleTask to skip progress updates.
Imports System.Collections.ObjectModel
Imports System.Windows.Forms
Imports ARKADCollectionCOM.Support
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Partial Public Class AzureReportCollection


    Private bz As String
    Private Uh23IZ As Boolean
    Private Zuh4rZ As String
    Private cd As String
    Private ch As String
    ''' <summary>
    ''' Lists every user-type member of each Azure AD role. Get-MsolRole supplies the roles,
    ''' Get-MsolRoleMember runs once per role with that role's ObjectID, and each kept member
    ''' becomes one row. Exceptions are logged and not rethrown, so a caller sees a failure only as
    ''' missing rows.
    ''' </summary>
    Public Sub CollectListofUsersWithAdminRoles()

        Dim _ReportTitle As String = "Collecting User Report..."
        ' Scheduled runs skip every ReportProgress call in this method.
        If Not IsScheduleTask Then
            objStatusUpdater.ReportProgress(_ReportTitle, "Preparing to collect report...", 0)
        End If
        Dim ResultedTable As New DataTable
        Dim LogMessage As String = Nothing
        ' i is the index of the row being filled; rows are appended empty and then written through
        ' Rows(i), so i must advance exactly once per appended row.
        Dim i As Integer = 0

        ' When ValidateInput returns False nothing is collected and nothing is logged here.
        If ValidateInput() Then

            ' get the password for the selected profile
            Dim username As String = Me.gstrUsername
            Dim passwordForProfile As String = Nothing
            passwordForProfile = ProfileManagerBase.GetPasswordForProfile(Me.gstrUsername)

            ProfileManagerBase.GetProfiles()

            ' if cannot find the password, log it and exit
            If String.IsNullOrEmpty(passwordForProfile) Then
                ' gstrFaultStage keeps the reason after the method returns, and the same text goes
                ' to the log.
                gstrFaultStage = "ARKAD cannot find user credential in Credential Manager."
                DirectoryHelpers.WriteToLog(0, Me.gstrFaultStage, Me.strReportType, "User")
                Exit Sub
            End If
            ' The row writes below address columns by name, so ResultedTable must hold them after
            ' GetResultedTable; a missing column throws and ends the collection in the Catch.
            GetResultedTable(gstrTableName, ResultedTable)
            '' login
            '' convert password to secure string
            '' create session
            Dim roleName As String = Nothing
            ' PSCredential takes a SecureString, so the plain password is copied into one
            ' character by character.
            Dim convert As New System.Security.SecureString()
            For Each _char As Char In passwordForProfile
                convert.AppendChar(_char)
            Next

            Try
                'create credential and connection to AzureAD
                Dim credential As PSCredential = New PSCredential(username, convert)
                ' The connection targets the Exchange Online remote PowerShell endpoint with Basic
                ' authentication and IE proxy settings; revocation, CA and name checks stay on,
                ' and both timeouts are 50,000 ms.
                Dim connectionInfo As WSManConnectionInfo = New WSManConnectionInfo(New Uri("https://outlook.office365.com/powershell-liveid/"), "http://schemas.microsoft.com/powershell/Microsoft.Exchange", credential)
                connectionInfo.AuthenticationMechanism = AuthenticationMechanism.Basic
                connectionInfo.ProxyAccessType = Remoting.ProxyAccessType.IEConfig
                connectionInfo.SkipRevocationCheck = False
                connectionInfo.SkipCACheck = False
                connectionInfo.SkipCNCheck = False
                connectionInfo.MaximumConnectionRedirectionCount = 4
                connectionInfo.OpenTimeout = 50000
                connectionInfo.OperationTimeout = 50000

                Dim runspace = RunspaceFactory.CreateRunspace(connectionInfo)
                Dim PowerShell As PowerShell = Nothing
                Try

                    If Not IsScheduleTask Then
                        objStatusUpdater.ReportProgress(_ReportTitle, "Establishing connection with Azure AD...", 0)
                    End If

                    Dim initialSession As InitialSessionState = InitialSessionState.CreateDefault()
                    initialSession.ImportPSModule(New String() {"MSOnline"})
                    ' The WSMan runspace is disposed unopened and replaced by a local runspace
                    ' whose initial state imports MSOnline, which the Msol cmdlets below need;
                    ' sign-in then happens through Connect-MsolService with the same credential.
                    runspace.Dispose()
                    runspace = RunspaceFactory.CreateRunspace(initialSession)

                    runspace.Open()

                    ' One PowerShell object serves every command; each call sets Commands and
                    ' Runspace before Invoke, replacing the previous command list.
                    PowerShell = PowerShell.Create()
                    Dim Commands As New PSCommand()
                    Commands.AddCommand("Connect-MsolService")
                    Commands.AddParameter("Credential", credential)

                    PowerShell.Commands = Commands
                    PowerShell.Runspace = runspace
                    ' Connect-MsolService must run first, because Get-MsolRole and
                    ' Get-MsolRoleMember use the session it opens in this runspace. Its output is
                    ' ignored; if it throws, the Catch logs the message and no rows are stored.
                    PowerShell.Invoke()

                    Dim ADCMDs As New PSCommand()
                    ADCMDs.AddCommand("Get-MsolRole")
                    PowerShell.Commands = ADCMDs
                    PowerShell.Runspace = runspace
                    DirectoryHelpers.WriteToLog(0, "Invoking Powershell", "Azure Report collection", "Collect List of Users with Admin Roles")
                    Dim Result As Collection(Of PSObject) = PowerShell.Invoke()

                    ' A null or empty role list adds no rows, and the empty table is then only
                    ' logged.
                    If Result IsNot Nothing AndAlso Result.Count > 0 Then
                        DirectoryHelpers.WriteToLog(0, "Collected List of Users with Admin Roles Report count of " & Result.Count, _
                                           "Azure Report collection", "Collect List of Users with Admin Roles")
                        i = 0
                        For Each RoldObj As PSObject In Result
                            ' Exit Try leaves the inner Try at once and skips InsertintoTables, so
                            ' a cancelled run stores nothing, even for roles already read; Finally
                            ' still closes the runspace.
                            If mblnCancelReport = True Then
                                Exit Try
                            End If
                            ' Roles without an ObjectID are skipped, since that value is passed as
                            ' RoleObjectID.
                            If RoldObj.Properties("ObjectID").Value IsNot Nothing Then
                                Dim ADCMD = New PSCommand()
                                ADCMD.AddCommand("Get-MsolRoleMember")
                                ' All is a switch added with no value, asking the cmdlet for every
                                ' member rather than a limited count.
                                ADCMD.AddParameter("All")
                                ADCMD.AddParameter("RoleObjectID", RoldObj.Properties("ObjectID").Value)
                                PowerShell.Commands = ADCMD
                                PowerShell.Runspace = runspace
                                Dim ResultMember As Collection(Of PSObject) = PowerShell.Invoke()

                                If ResultMember IsNot Nothing AndAlso ResultMember.Count > 0 Then
                                    ' roleName is set only for roles that have members and reset
                                    ' to Nothing after their rows, so every row carries the role
                                    ' it came from.
                                    roleName = RoldObj.Properties("Name").Value
                                    If Not IsScheduleTask Then
                                        objStatusUpdater.ReportProgress(_ReportTitle, "Collecting Report for " & Chr(34) & roleName & Chr(34), 0)
                                    End If
                                    If mblnCancelReport = True Then
                                        Exit Try
                                    End If
                                    For Each UserObj As PSObject In ResultMember
                                        '' don't make a report for non user role member type
                                        If UserObj.Properties("RoleMemberType").Value.ToString = "ServicePrincipal" Then
                                            Continue For
                                        End If
                                        ' Example: two roles with three and two user members give
                                        ' rows 0 to 2 for the first role and rows 3 and 4 for the
                                        ' second.
                                        ResultedTable.Rows.Add()
                                        ResultedTable.Rows(i)("User Name") = UserObj.Properties("DisplayName").Value
                                        ResultedTable.Rows(i)("Role Name") = roleName
                                        ResultedTable.Rows(i)("Mail Address") = UserObj.Properties("EmailAddress").Value
                                        ResultedTable.Rows(i)("Role Member Type") = UserObj.Properties("RoleMemberType").Value
                                        ResultedTable.Rows(i)("IsLicensed") = UserObj.Properties("IsLicensed").Value
                                        i = i + 1
                                    Next

                                    roleName = Nothing
                                Else

                                End If
                            End If
                        Next
                    Else
                        '' no result
                    End If


                    ' Only a non-empty table reaches InsertintoTables; this method never clears
                    ' the target table, so an empty result leaves it as it was.
                    If ResultedTable.Rows.Count = 0 Then
                        DirectoryHelpers.WriteToLog(0, "ResultedNoValue in it.", "AzureReportCollection", "Collect List of users with Admin Roles")
                    Else
                        InsertintoTables(gstrTableName, ResultedTable)
                    End If

                Catch ex As Exception
                    ' Only the message is logged, and the method ends normally.
                    DirectoryHelpers.WriteToLog(0, ex.Message, Me.strReportType, "Collect List of uers with Admin Roles")
                Finally
                    ' Runs on success, failure and cancel alike, releasing the runspace and then
                    ' the PowerShell object.
                    If runspace IsNot Nothing Then
                        runspace.Close()
                        runspace.Dispose()
                        runspace = Nothing
                    End If
                    If PowerShell IsNot Nothing Then
                        PowerShell.Dispose()
                        PowerShell = Nothing
                    End If

                End Try
            Catch ex As Exception
                ' Catches failures while building the credential or connection info, before the
                ' inner Try starts.
                DirectoryHelpers.WriteToLog(0, ex.Message, Me.strReportType, "Collect List of uers with Admin Roles")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Reads mailbox permission entries for each string in selectedUser with Get-MailboxPermission
    ''' and writes one row per entry. selectedUser is filled through GetSelectedUser only when it is
    ''' Nothing or empty, so a non-empty list is used as it stands. The target table is emptied
    ''' before any collection starts.
    ''' </summary>
    Public Sub CollectUserPermissions()

        If selectedUser IsNot Nothing Then
            If selectedUser.Count > 0 Then

            Else
                GetSelectedUser(selectedUser)
            End If
        Else
            GetSelectedUser(selectedUser)
        End If

        Dim DatabaseLoc As String = Nothing
        ' DatabaseLoc is filled by GetDataBaseLocation and used here only to find and clear the
        ' target table.
        GetDataBaseLocation(DatabaseLoc)
        ' The gstrTableName table is cleared before ValidateInput and the password check, so it
        ' stays empty when either of them stops the collection.
        If Common.TableExists(DatabaseLoc, gstrTableName) = True Then
            DirectoryHelpers.DeleteTableRows(gstrTableName, DatabaseLoc, "")
        End If


        Dim _ReportTitle As String = "Collecting User Report..."

        If Not IsScheduleTask Then
            objStatusUpdater.ReportProgress(_ReportTitle, "Preparing to collect report...", 0)
        End If

        ' ResultedTable is typed from its initializer, a plain DataTable as in the other
        ' collectors.
        Dim ResultedTable = New DataTable
        Dim i As Integer = 0

        If ValidateInput() Then
            Cursor.Current = Cursors.WaitCursor
            ' get the password for the selected profile
            Dim username As String = Me.gstrUsername
            Dim passwordForProfile As String = Nothing
            passwordForProfile = ProfileManagerBase.GetPasswordForProfile(Me.gstrUsername)

            ProfileManagerBase.GetProfiles()

            ' if cannot find the password, log it and exit
            If String.IsNullOrEmpty(passwordForProfile) Then
                gstrFaultStage = "ARKAD cannot find user credential in Credential Manager."
                DirectoryHelpers.WriteToLog(0, Me.gstrFaultStage, Me.strReportType, "User")
                Exit Sub
            End If


            GetResultedTable(gstrTableName, ResultedTable)


            ' login
            ' convert password to secure string
            ' create session
            Dim securePassword As String = Nothing
            Dim convert As New System.Security.SecureString()
            For Each _char As Char In passwordForProfile
                convert.AppendChar(_char)
            Next

            Try
                'create credential and connection to AzureAD
                Dim credential As PSCredential = New PSCredential(username, convert)
                Dim connectionInfo As WSManConnectionInfo = New WSManConnectionInfo(New Uri("https://outlook.office365.com/powershell-liveid/"), "http://schemas.microsoft.com/powershell/Microsoft.Exchange", credential)
                connectionInfo.AuthenticationMechanism = AuthenticationMechanism.Basic
                connectionInfo.ProxyAccessType = Remoting.ProxyAccessType.IEConfig
                connectionInfo.SkipRevocationCheck = False
                connectionInfo.SkipCACheck = False
                connectionInfo.SkipCNCheck = False
                connectionInfo.MaximumConnectionRedirectionCount = 4
                connectionInfo.OpenTimeout = 50000
                connectionInfo.OperationTimeout = 50000

                ' Unlike the other two collectors, this runspace keeps the WSMan connection, so
                ' Get-MailboxPermission runs in the remote Exchange Online session that
                ' runspace.Open() establishes with the PSCredential; no module import or Connect
                ' call follows.
                Dim runspace = RunspaceFactory.CreateRunspace(connectionInfo)

                Dim PowerShell As PowerShell = Nothing
                Try

                    If Not IsScheduleTask Then
                        objStatusUpdater.ReportProgress(_ReportTitle, "Preparing to collect report...", 0)
                    End If

                    runspace.Open()
                    PowerShell = PowerShell.Create()

                    ' Each selectedUser entry serves as the mailbox Identity and as the E-Mail
                    ' Address of every row for that mailbox; example: three permission entries for
                    ' one mailbox give three rows that share that mailbox's string.
                    For Each UserID As String In selectedUser
                        Dim MailboxIdentityString As String = Nothing
                        Dim userMailAddress As String = Nothing


                        MailboxIdentityString = UserID
                        userMailAddress = UserID

                        Dim ADCMDs = New PSCommand()
                        ADCMDs.AddCommand("Get-MailboxPermission")
                        ADCMDs.AddParameter("Identity", MailboxIdentityString)

                        PowerShell.Commands = ADCMDs
                        PowerShell.Runspace = runspace
                        DirectoryHelpers.WriteToLog(0, "Invoking Powershell", "Azure Report collection", "Collect User Permission")
                        ' If Invoke throws for one mailbox, the Catch ends the whole loop, and
                        ' rows from earlier mailboxes are not stored.
                        Dim Result As Collection(Of PSObject) = PowerShell.Invoke()

                        If Not IsScheduleTask Then
                            objStatusUpdater.ReportProgress(_ReportTitle, "Collecting report...", 0)
                        End If

                        If Result IsNot Nothing AndAlso Result.Count > 0 Then
                            DirectoryHelpers.WriteToLog(0, "Collected User Permission Report count of " & Result.Count, _
                                               "Azure Report collection", "Collect User Permission")
                            For Each UserObj As PSObject In Result
                                ' The Identity check only guards the progress message; the row is
                                ' still added when Identity is Nothing.
                                If UserObj.Properties("Identity").Value IsNot Nothing Then
                                    If Not IsScheduleTask Then
                                        objStatusUpdater.ReportProgress(_ReportTitle, "Collecting Report for " & Chr(34) & UserObj.Properties("Identity").Value & Chr(34), 0)
                                    End If
                                End If

                                ' Cancelling exits the Try from inside both loops and skips
                                ' InsertintoTables; because the table was cleared earlier, a
                                ' cancelled run leaves it empty.
                                If mblnCancelReport = True Then
                                    Exit Try
                                End If

                                ResultedTable.Rows.Add()
                                ResultedTable.Rows(i)("Display Name") = UserObj.Properties("Identity").Value
                                ResultedTable.Rows(i)("E-Mail Address") = userMailAddress
                                ResultedTable.Rows(i)("User") = UserObj.Properties("User").Value
                                ResultedTable.Rows(i)("Access Rights") = UserObj.Properties("AccessRights").Value
                                ' Deny is compared as text: "True" gives Deny and any other value
                                ' gives Allow.
                                If UserObj.Properties("Deny").Value.ToString = "True" Then
                                    ResultedTable.Rows(i)("Type") = "Deny"
                                Else
                                    ResultedTable.Rows(i)("Type") = "Allow"
                                End If
                                ResultedTable.Rows(i)("Inheritance Type") = UserObj.Properties("InheritanceType").Value
                                ResultedTable.Rows(i)("IsInherited") = UserObj.Properties("IsInherited").Value

                                ' i is not reset for each mailbox, so the rows of all mailboxes
                                ' follow one another in the one table.
                                i = i + 1
                            Next

                        Else

                        End If
                    Next


                    If ResultedTable.Rows.Count = 0 Then
                        DirectoryHelpers.WriteToLog(0, "ResultedNoValue in it.", "AzureReportCollection", "Collect List of Users Permission")
                    Else
                        InsertintoTables(gstrTableName, ResultedTable)
                    End If


                Catch ex As Exception
                    DirectoryHelpers.WriteToLog(0, ex.Message, Me.strReportType, "Collect List of uers with Admin Roles")

                Finally
                    credential = Nothing
                    If runspace IsNot Nothing Then
                        runspace.Close()
                        runspace.Dispose()
                        runspace = Nothing
                    End If
                    If PowerShell IsNot Nothing Then
                        PowerShell.Dispose()
                        PowerShell = Nothing
                    End If

                End Try

            Catch ex As Exception
                DirectoryHelpers.WriteToLog(0, ex.Message, Me.strReportType, "Collect List of uers with Admin Roles")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Appends the value in column index 1 of every row GetMailbox returns to ResultedValue,
    ''' creating the list when it is Nothing; ByRef lets that new list reach the caller's variable.
    ''' Existing entries are kept, and new ones are appended after them.
    ''' </summary>
    Public Sub GetSelectedUser(ByRef ResultedValue As List(Of String))
        Dim AzureUserTable As New DataTable
        GetMailbox(AzureUserTable)

        If ResultedValue Is Nothing Then
            ResultedValue = New List(Of String)
        End If

        ' An empty mailbox table leaves the list unchanged, or new and empty if it was Nothing.
        If AzureUserTable.Rows.Count > 0 Then
            For intCounter As Integer = 0 To AzureUserTable.Rows.Count - 1
                ResultedValue.Add(AzureUserTable.Rows(intCounter).Item(1))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Lists soft-deleted Azure AD users after the same MSOnline sign-in as the admin-role report.
    ''' Get-MsolUser with ReturnDeletedUser and All supplies the accounts, and each one becomes a
    ''' row. That row holds the converted deletion time plus contact and office details.
    ''' </summary>
    Public Sub collectListofRecentlyDeletedUsers()

        Dim _ReportTitle As String = "Collecting User Report..."
        If Not IsScheduleTask Then
            objStatusUpdater.ReportProgress(_ReportTitle, "Preparing to collect report...", 0)
        End If
        Dim ResultedTable As New DataTable
        Dim LogMessage As String = Nothing
        Dim i As Integer = 0

        If ValidateInput() Then
            Cursor.Current = Cursors.WaitCursor

            ' get the password for the selected profile
            Dim username As String = Me.gstrUsername
            Dim passwordForProfile As String = Nothing
            passwordForProfile = ProfileManagerBase.GetPasswordForProfile(Me.gstrUsername)

            ProfileManagerBase.GetProfiles()

            ' if cannot find the password, log it and exit
            If String.IsNullOrEmpty(passwordForProfile) Then
                gstrFaultStage = "ARKAD cannot find user credential in Credential Manager."
                DirectoryHelpers.WriteToLog(0, Me.gstrFaultStage, Me.strReportType, "User")
                Exit Sub
            End If
            GetResultedTable(gstrTableName, ResultedTable)
            '' login
            '' convert password to secure string
            '' create session
            Dim securePassword As String = Nothing
            Dim convert As New System.Security.SecureString()
            For Each _char As Char In passwordForProfile
                convert.AppendChar(_char)
            Next

            Try
                'create credential and connection to AzureAD
                Dim credential As PSCredential = New PSCredential(username, convert)
                Dim connectionInfo As WSManConnectionInfo = New WSManConnectionInfo(New Uri("https://outlook.office365.com/powershell-liveid/"), "http://schemas.microsoft.com/powershell/Microsoft.Exchange", credential)
                connectionInfo.AuthenticationMechanism = AuthenticationMechanism.Basic
                connectionInfo.ProxyAccessType = Remoting.ProxyAccessType.IEConfig
                connectionInfo.SkipRevocationCheck = False
                connectionInfo.SkipCACheck = False
                connectionInfo.SkipCNCheck = False
                connectionInfo.MaximumConnectionRedirectionCount = 4
                connectionInfo.OpenTimeout = 50000
                connectionInfo.OperationTimeout = 50000

                Dim runspace = RunspaceFactory.CreateRunspace(connectionInfo)
                Dim PowerShell As PowerShell = Nothing
                Try

                    If Not IsScheduleTask Then
                        objStatusUpdater.ReportProgress(_ReportTitle, "Establishing connection with Azure AD...", 0)
                    End If

                    Dim initialSession As InitialSessionState = InitialSessionState.CreateDefault()
                    initialSession.ImportPSModule(New String() {"MSOnline"})
                    runspace.Dispose()
                    runspace = RunspaceFactory.CreateRunspace(initialSession)

                    runspace.Open()
                    PowerShell = PowerShell.Create()
                    Dim Commands As New PSCommand()
                    Commands.AddCommand("Connect-MsolService")
                    Commands.AddParameter("Credential", credential)

                    PowerShell.Commands = Commands
                    PowerShell.Runspace = runspace
                    PowerShell.Invoke()

                    Dim ADCMDs = New PSCommand()
                    ADCMDs.AddCommand("Get-MsolUser")
                    ADCMDs.AddParameter("ReturnDeletedUser")
                    ' ReturnDeletedUser asks for deleted accounts instead of active ones, and All
                    ' asks for every match rather than a limited count.
                    ADCMDs.AddParameter("All")

                    PowerShell.Commands = ADCMDs
                    PowerShell.Runspace = runspace
                    PowerShell.Invoke()

                    DirectoryHelpers.WriteToLog(0, "Invoking Powershell", "Azure Report collection", "Collect List of Recently Deleted User")
                    Dim Result As Collection(Of PSObject) = PowerShell.Invoke()

                    If Result IsNot Nothing AndAlso Result.Count > 0 Then
                        DirectoryHelpers.WriteToLog(0, "Collected List of Recently Deleted User Report count of " & Result.Count, _
                                           "Azure Report collection", "Collect List of Recently Deleted User")

                        For Each RoldObj As PSObject In Result

                            ' The DisplayName check only guards the progress message; the row is
                            ' added either way.
                            If RoldObj.Properties("DisplayName").Value IsNot Nothing Then
                                If Not IsScheduleTask Then
                                    objStatusUpdater.ReportProgress(_ReportTitle, "Collecting Report for " & Chr(34) & RoldObj.Properties("DisplayName").Value & Chr(34), 0)
                                End If
                            End If

                            ' A cancel skips InsertintoTables, so rows already read are discarded.
                            If mblnCancelReport = True Then
                                Exit Try
                            End If

                            ResultedTable.Rows.Add()
                            ResultedTable.Rows(i)("User") = RoldObj.Properties("DisplayName").Value
                            ' The deletion time passes through its string form into
                            ' ConverFromStringtoLocalTime, so the column holds that function's
                            ' result and not the raw value.
                            ResultedTable.Rows(i)("Deletion DateTime") = ConverFromStringtoLocalTime(RoldObj.Properties("SoftDeletionTimestamp").Value.ToString)
                            ResultedTable.Rows(i)("First Name") = RoldObj.Properties("FirstName").Value
                            ResultedTable.Rows(i)("Last Name") = RoldObj.Properties("LastName").Value
                            ResultedTable.Rows(i)("Mobile") = RoldObj.Properties("MobilePhone").Value
                            ResultedTable.Rows(i)("Title") = RoldObj.Properties("Title").Value
                            ResultedTable.Rows(i)("Department") = RoldObj.Properties("Department").Value
                            ResultedTable.Rows(i)("Office") = RoldObj.Properties("Office").Value
                            ResultedTable.Rows(i)("City") = RoldObj.Properties("City").Value
                            ' Location is filled from UsageLocation and Address from
                            ' StreetAddress, so these column names differ from the property names.
                            ResultedTable.Rows(i)("Location") = RoldObj.Properties("UsageLocation").Value
                            ResultedTable.Rows(i)("Address") = RoldObj.Properties("StreetAddress").Value
                            i = i + 1
                        Next
                    End If


                    If ResultedTable.Rows.Count = 0 Then
                        DirectoryHelpers.WriteToLog(0, "ResultedNoValue in it.", "AzureReportCollection", "Collect List of uers with Admin Roles")
                    Else
                        InsertintoTables(gstrTableName, ResultedTable)
                    End If

                Catch ex As Exception
                    DirectoryHelpers.WriteToLog(0, ex.Message, Me.strReportType, "Collect List of uers with Admin Roles")

                Finally
                    If runspace IsNot Nothing Then
                        runspace.Close()
                        runspace.Dispose()
                        runspace = Nothing
                    End If
                    If PowerShell IsNot Nothing Then
                        PowerShell.Dispose()
                        PowerShell = Nothing
                    End If
                    ' Only this collector disposes ResultedTable in Finally; InsertintoTables has
                    ' already run by then, so rows must be stored before this point.
                    If ResultedTable IsNot Nothing Then
                        ResultedTable.Dispose()
                        ResultedTable = Nothing
                    End If
                End Try
            Catch ex As Exception
                ' Catches failures while building the credential or connection info, before the
                ' inner Try starts.
                DirectoryHelpers.WriteToLog(0, ex.Message, Me.strReportType, "Collect List of uers with Admin Roles")
            End Try

        End If

    End Sub
End Class
