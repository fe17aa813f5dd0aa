' Builds user reports for an Azure tenant and stores them in a local OLE DB database. Four of the
' methods read user rows from the table named by gstrparentTableName, some with a filter. They
' copy chosen columns under report column names into the table named by gstrTableName and write
' them back through a command builder. CollectDisabledAccounts instead fetches users live from
' Exchange Online remote PowerShell and hands the disabled ones to InsertintoTables. All of them
' rely on shared state: the two table names, AzureConnectionDB, IsScheduleTask (which turns off
' progress messages through objStatusUpdater) and mblnCancelReport, which two of the methods check
' to stop early.
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Data
Imports System.Data.OleDb
Imports ARKADCollectionCOM
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Cryptography
Imports System.Data.DataTableExtensions
Imports System.Management
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Collections.ObjectModel
Imports System.Security
Imports System.Windows.Forms

Partial Public Class AzureReportCollection

    Dim strAuthenticationUsername As String
    Dim flgCancel As Boolean
    Dim ListOfAllUsersDataTable As String
    Dim AllReportOnConfigTable As String
    Dim strError As String
    Dim strModule As String

    ''' <summary>
    ''' Copies every row of the parent table into the report table and renames columns on the way,
    ''' for example Title to "Designation" and IsLicensed to "Licensed". Errors are logged through
    ''' WriteToLog and not rethrown, so the caller gets no sign that the copy failed.
    ''' </summary>
    Public Sub CollectListofUserData()

        Dim strMsg As String = "Collecting User Report..."
        Dim CollectionDBConnectionString As String = Nothing
        Dim CollectionDBLocation As String = Nothing
        Dim Dt As New DataTable
        Dim tempDt As New DataTable
        Dim DA As New OleDbDataAdapter
        Dim tempDA As New OleDbDataAdapter
        Dim i As Integer
        Dim Updatecmd1 As OleDbCommandBuilder

        If IsScheduleTask = False Then
            objStatusUpdater.ReportProgress(strMsg, "Preparing to display list of user report...", 0)
        End If
        Try

            ' GetDataBaseLocation fills the path by reference, and the path is appended to
            ' AzureConnectionDB to form the connection string.
            GetDataBaseLocation(CollectionDBLocation)
            CollectionDBConnectionString = AzureConnectionDB & CollectionDBLocation

            Using DBConn As New OleDbConnection(CollectionDBConnectionString)
                DBConn.Open()
                ' A cancel requested before any read ends the method here. The Using block still
                ' closes the connection and Finally disposes the adapters and tables, so nothing
                ' is written.
                If mblnCancelReport = True Then
                    Exit Sub
                End If

                DA = New OleDbDataAdapter("Select * from [" & gstrparentTableName & "]", DBConn)
                DA.Fill(Dt)

                ' The report table is loaded in full so the adapter learns its schema and the
                ' command builder can derive an INSERT from this SELECT. Rows already stored stay
                ' in tempDt as Unchanged and are not rewritten.
                tempDA = New OleDbDataAdapter("Select * from [" & gstrTableName & "]", DBConn)
                tempDA.Fill(tempDt)
                ' Example: with 3 parent rows and 2 rows already in the report table, the loop
                ' leaves 5 rows in tempDt. The new rows sit at 0 to 2 in Added state and the old
                ' ones move to 3 and 4, so Update sends only 3 INSERTs.
                If Dt.Rows.Count > 0 Then
                    WriteToLog(0, "Collected Disabled Accounts Report count of " & Dt.Rows.Count, "Azure Report collection", "Collect disabled Accounts")
                    For i = 0 To Dt.Rows.Count - 1
                        ' The new row goes in at i, ahead of any rows an earlier run stored, so
                        ' Rows(i) is the row just added.
                        tempDt.Rows.InsertAt(tempDt.NewRow(), i)
                        tempDt.Rows(i).Item("Display Name") = Dt.Rows(i).Item("DisplayName")
                        tempDt.Rows(i).Item("Sign-in Name") = Dt.Rows(i).Item("SignInName")

                        tempDt.Rows(i).Item("First Name") = Dt.Rows(i).Item("FirstName")
                        tempDt.Rows(i).Item("Last Name") = Dt.Rows(i).Item("LastName")
                        tempDt.Rows(i).Item("User Type") = Dt.Rows(i).Item("UserType")
                        tempDt.Rows(i).Item("Office") = Dt.Rows(i).Item("Office")
                        tempDt.Rows(i).Item("Department") = Dt.Rows(i).Item("Department")
                        tempDt.Rows(i).Item("Designation") = Dt.Rows(i).Item("Title")
                        tempDt.Rows(i).Item("Licensed") = Dt.Rows(i).Item("IsLicensed")
                        tempDt.Rows(i).Item("Phone") = Dt.Rows(i).Item("PhoneNumber")
                        tempDt.Rows(i).Item("Mobile") = Dt.Rows(i).Item("MobilePhone")
                        tempDt.Rows(i).Item("City") = Dt.Rows(i).Item("City")
                        tempDt.Rows(i).Item("Country") = Dt.Rows(i).Item("Country")
                        tempDt.Rows(i).Item("Usage Location") = Dt.Rows(i).Item("UsageLocation")

                        ' The source value is turned into text before conversion, so a DBNull
                        ' WhenCreated reaches ConverFromStringtoLocalTime as an empty string.
                        tempDt.Rows(i).Item("Created Date") = ConverFromStringtoLocalTime(Dt.Rows(i).Item("WhenCreated").ToString())
                    Next
                End If

                ' The builder quotes column names in the INSERT it generates. Brackets are needed
                ' because names such as "Sign-in Name" and "Created Date" hold spaces and hyphens.
                Updatecmd1 = New OleDbCommandBuilder(tempDA)
                Updatecmd1.QuotePrefix = "["
                Updatecmd1.QuoteSuffix = "]"

                ' Only Added rows produce commands, so each run appends the parent table's rows
                ' again. Running twice stores each user twice unless the report table was emptied
                ' in between.
                tempDA.Update(tempDt)

                DBConn.Close()
            End Using

        Catch ex As Exception
            WriteToLog(0, ex.Message, "azure Report Collection", "Collect List of user Data")
        Finally
            ' Finally runs after success, after the early cancel exit and after a logged error, so
            ' the adapters and tables are released on each of these paths.
            If Not tempDA Is Nothing Then
                tempDA.Dispose()
                tempDA = Nothing
            End If
            If Not DA Is Nothing Then
                DA.Dispose()
                DA = Nothing
            End If
            If Not tempDt Is Nothing Then
                tempDt.Dispose()
                tempDt = Nothing
            End If
            If Not Dt Is Nothing Then
                Dt.Dispose()
                Dt = Nothing
            End If
        End Try

    End Sub
#Region "Disabled Accounts"

    ''' <summary>
    ''' Runs Get-User against Exchange Online remote PowerShell with the credential stored for
    ''' gstrUsername and keeps only accounts whose AccountDisabled is true. It passes those accounts
    ''' to InsertintoTables for gstrTableName. Nothing is done when ValidateInput returns False.
    ''' </summary>
    Public Sub CollectDisabledAccounts()
        Dim strMsg As String = "Collecting User Report..."
        If IsScheduleTask = False Then
            objStatusUpdater.ReportProgress(strMsg, "Preparing to collect disabled accounts...", 0)
        End If
        Dim TempDt As New DataTable
        Dim DBLocation As String = Nothing
        Dim index As Integer = 0

        If ValidateInput() = True Then

            Cursor.Current = Cursors.WaitCursor
            Dim TenantUser As String = gstrUsername
            Dim pwd As String = Nothing
            pwd = ARKADCollectionCOM.Support.ProfileManagerBase.GetPasswordForProfile(gstrUsername)
            ARKADCollectionCOM.Support.ProfileManagerBase.GetProfiles()

            ' A missing or empty stored password stops the method before any connection is tried.
            ' The reason is recorded in gstrFaultStage as well as in the log.
            If String.IsNullOrEmpty(pwd) Then
                gstrFaultStage = "ARKAD cannot find user credential in Credential Manager."
                WriteToLog(0, gstrFaultStage, strReportType, "User")
                Exit Sub
            End If
            GetResultedTable(gstrTableName, TempDt)
            Dim strTenantDomain As String = Nothing
            ' PSCredential accepts the password only as a SecureString, so the plain string is
            ' copied into one character by character.
            Dim SecurePassword As New SecureString
            For Each c As Char In pwd
                SecurePassword.AppendChar(c)
            Next
            Try
                Dim creds As New PSCredential(TenantUser, SecurePassword)

                Dim connectionUri As New Uri("https://outlook.office365.com/powershell-liveid/")

                ' The session targets the Exchange remote PowerShell endpoint with Basic
                ' authentication and the Internet Explorer proxy settings. Certificate revocation,
                ' CA and name checks all stay on, at most 4 redirects are followed, and opening
                ' and each operation time out after 50000 ms.
                Dim connectionInfo As New WSManConnectionInfo(connectionUri, "http://schemas.microsoft.com/powershell/Microsoft.Exchange", creds)

                connectionInfo.AuthenticationMechanism = AuthenticationMechanism.Basic
                connectionInfo.ProxyAccessType = System.Management.Automation.Remoting.ProxyAccessType.IEConfig
                connectionInfo.SkipRevocationCheck = False
                connectionInfo.SkipCACheck = False
                connectionInfo.SkipCNCheck = False
                connectionInfo.MaximumConnectionRedirectionCount = 4
                connectionInfo.OpenTimeout = 50000
                connectionInfo.OperationTimeout = 50000
                ' Creating the runspace does not connect. Open, below, makes the connection inside
                ' the inner Try, so a failure there is logged and the runspace is still disposed.
                Dim remoteRunspace As Runspace = RunspaceFactory.CreateRunspace(connectionInfo)

                Dim powershellInstance As PowerShell = Nothing
                Try
                    If IsScheduleTask = False Then
                        objStatusUpdater.ReportProgress(strMsg, "Establishing connection with Azure AD...", 0)
                    End If

                    powershellInstance = PowerShell.Create()
                    remoteRunspace.Open()
                    Dim Cmd As PSCommand = New PSCommand
                    ' Get-User runs with no parameters, so every user it returns is fetched and
                    ' the disabled ones are picked out locally in the loop.
                    Cmd.AddCommand("Get-User")
                    powershellInstance.Commands = Cmd
                    powershellInstance.Runspace = remoteRunspace
                    Dim PSResults As Collection(Of PSObject) = Nothing
                    WriteToLog(0, "Invoke Powershell", "Azure Report collection", "Collect user Disabled Accounts")
                    PSResults = powershellInstance.Invoke

                    If Not PSResults Is Nothing Then
                        If PSResults.Count > 0 Then
                            WriteToLog(0, "Collected user Disabled Accounts Report count of " & PSResults.Count, "Azure Report collection", "Collect user Disabled Accounts")
                            For Each objResult As PSObject In PSResults
                                If Not objResult.Properties("DisplayName").Value Is Nothing Then
                                    If IsScheduleTask = False Then
                                        objStatusUpdater.ReportProgress(strMsg, "Collecting Report for """ & objResult.Properties("DisplayName").Value & """", 0)
                                    End If
                                End If

                                ' A cancel inside the loop leaves at once. The inner Finally
                                ' closes the runspace and disposes TempDt, and rows gathered so
                                ' far are not inserted.
                                If mblnCancelReport = True Then
                                    Exit Sub
                                End If
                                ' A DBNull value skips the user through the empty branch. A
                                ' Nothing value passes IsDBNull, and CBool turns it into False, so
                                ' it is skipped too. Only a value that converts to True adds a
                                ' row. A value CBool cannot convert throws and is logged by the
                                ' Catch below, which ends the whole run.
                                If IsDBNull(objResult.Properties("AccountDisabled").Value) = True Then

                                ElseIf CBool(objResult.Properties("AccountDisabled").Value) = True Then
                                    ' Add appends at the end while index counts added rows from 0.
                                    ' Rows(index) is therefore the new row only when TempDt held
                                    ' no rows before the loop.
                                    TempDt.Rows.Add()
                                    TempDt.Rows(index).Item("Name") = objResult.Properties("Name").Value
                                    TempDt.Rows(index).Item("User Name") = objResult.Properties("UserPrincipalName").Value
                                    TempDt.Rows(index).Item("First Name") = objResult.Properties("FirstName").Value
                                    TempDt.Rows(index).Item("Last Name") = objResult.Properties("LastName").Value
                                    TempDt.Rows(index).Item("Phone") = objResult.Properties("Phone").Value
                                    TempDt.Rows(index).Item("Mobile") = objResult.Properties("MobilePhone").Value
                                    TempDt.Rows(index).Item("Company") = objResult.Properties("Company").Value
                                    TempDt.Rows(index).Item("Department") = objResult.Properties("Department").Value
                                    TempDt.Rows(index).Item("Designation") = objResult.Properties("Title").Value
                                    TempDt.Rows(index).Item("Reporting Manager") = objResult.Properties("Manager").Value
                                    TempDt.Rows(index).Item("Office") = objResult.Properties("Office").Value
                                    TempDt.Rows(index).Item("City") = objResult.Properties("City").Value
                                    TempDt.Rows(index).Item("Country") = objResult.Properties("CountryOrRegion").Value

                                    ' If WhenCreated's value is Nothing, ToString throws and the
                                    ' Catch below logs it, and none of this run's rows are
                                    ' inserted.
                                    TempDt.Rows(index).Item("Created Date") = ConverFromStringtoLocalTime(objResult.Properties("WhenCreated").Value.ToString())
                                    index = index + 1
                                End If
                            Next

                        End If
                    End If

                    If IsScheduleTask = False Then
                        objStatusUpdater.ReportProgress(strMsg, "Preparing to display disabled accounts...", 0)
                    End If
                    ' An empty result writes nothing to the database and only logs.
                    If TempDt.Rows.Count = 0 Then
                        WriteToLog(0, "ResultedNoValue in it.", "AzureReportCollection", "Collect List of uers with Admin Roles")
                    Else
                        InsertintoTables(gstrTableName, TempDt)
                    End If

                Catch ex As Exception
                    WriteToLog(0, ex.Message, strReportType, "Collect Disabled User Accounts")

                Finally
                    ' Closing the runspace ends the remote session before the PowerShell instance
                    ' that used it is disposed. TempDt is disposed here after InsertintoTables has
                    ' already consumed it.
                    If Not remoteRunspace Is Nothing Then
                        remoteRunspace.Close()
                        remoteRunspace.Dispose()
                        remoteRunspace = Nothing
                    End If
                    If Not powershellInstance Is Nothing Then
                        powershellInstance.Dispose()
                        powershellInstance = Nothing
                    End If
                    If Not TempDt Is Nothing Then
                        TempDt.Dispose()
                        TempDt = Nothing
                    End If
                End Try

            Catch ex As Exception
                ' This Catch handles failures outside the inner Try, such as building the
                ' credential, the URI or the runspace. These are logged and not rethrown.
                WriteToLog(0, ex.Message, strReportType, "Collect List of uers with Admin Roles")
            Finally

            End Try

        End If
    End Sub
#End Region

    ''' <summary>
    ''' Copies parent rows whose PasswordNeverExpires matches the literal 'True' into the report
    ''' table and adds the last password change time to the user fields. As in
    ''' CollectListofUserData, errors are logged and not rethrown, and rows are appended on every
    ''' run. This method does not check mblnCancelReport.
    ''' </summary>
    Public Sub CollectUserWhosePasswordNeverExpire()

        Dim CollectionDBConnectionString As String = Nothing
        Dim CollectionDBLocation As String = Nothing
        Dim Dt As New DataTable
        Dim tempDt As New DataTable
        Dim DA As New OleDbDataAdapter
        Dim tempDA As New OleDbDataAdapter

        Dim Updatecmd1 As OleDbCommandBuilder
        Dim strMsg As String = "Collecting User Report..."
        If IsScheduleTask = False Then
            objStatusUpdater.ReportProgress(strMsg, "Preparing to display records for users whose parrword never expires...", 0)
        End If
        Try

            GetDataBaseLocation(CollectionDBLocation)

            CollectionDBConnectionString = AzureConnectionDB & CollectionDBLocation

            Using DBConn As New OleDbConnection(CollectionDBConnectionString)

                DBConn.Open()

                DA = New OleDbDataAdapter("Select * from [" & gstrparentTableName & "] where [PasswordNeverExpires] = 'True'", DBConn)
                DA.Fill(Dt)
                tempDA = New OleDbDataAdapter("Select * from [" & gstrTableName & "]", DBConn)
                tempDA.Fill(tempDt)
                If Dt.Rows.Count > 0 Then
                    WriteToLog(0, "Collected user whose password never expire Report count of " & Dt.Rows.Count, "Azure Report collection", "Collect user whose password never expire")
                    For i = 0 To Dt.Rows.Count - 1
                        tempDt.Rows.InsertAt(tempDt.NewRow(), i)
                        ' This report fills a different column set ("User", "IsLicensed", "Title")
                        ' than the others, so gstrTableName must name a table that has
                        ' these columns.
                        tempDt.Rows(i).Item("User") = Dt.Rows(i).Item("DisplayName")
                        tempDt.Rows(i).Item("First Name") = Dt.Rows(i).Item("FirstName")
                        tempDt.Rows(i).Item("Last Name") = Dt.Rows(i).Item("LastName")

                        tempDt.Rows(i).Item("User Name") = Dt.Rows(i).Item("UserPrincipalName")
                        tempDt.Rows(i).Item("Sign-In Name") = Dt.Rows(i).Item("SignInName")
                        tempDt.Rows(i).Item("User Type") = Dt.Rows(i).Item("UserType")

                        tempDt.Rows(i).Item("IsLicensed") = Dt.Rows(i).Item("IsLicensed")

                        ' The timestamp goes through the same string conversion as WhenCreated, so
                        ' a DBNull value arrives as an empty string.
                        tempDt.Rows(i).Item("Last Password Changed TimeStamp") = ConverFromStringtoLocalTime(Dt.Rows(i).Item("LastPasswordChangeTimestamp").ToString())

                        tempDt.Rows(i).Item("Title") = Dt.Rows(i).Item("Title")

                        tempDt.Rows(i).Item("Phone") = Dt.Rows(i).Item("PhoneNumber")

                        tempDt.Rows(i).Item("Created Date") = ConverFromStringtoLocalTime(Dt.Rows(i).Item("WhenCreated").ToString())
                    Next
                End If

                ' Column names here also contain spaces and a hyphen, so the generated INSERT
                ' needs the bracket quoting.
                Updatecmd1 = New OleDbCommandBuilder(tempDA)
                Updatecmd1.QuotePrefix = "["
                Updatecmd1.QuoteSuffix = "]"
                tempDA.Update(tempDt)

                DBConn.Close()

            End Using
        Catch ex As Exception
            WriteToLog(0, ex.Message, "azure Report Collection", "Collect User Whose Password never Expire")
        Finally
            If Not tempDA Is Nothing Then
                tempDA.Dispose()
                tempDA = Nothing
            End If
            If Not DA Is Nothing Then
                DA.Dispose()
                DA = Nothing
            End If
            If Not tempDt Is Nothing Then
                tempDt.Dispose()
                tempDt = Nothing
            End If
            If Not Dt Is Nothing Then
                Dt.Dispose()
                Dt = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Copies the parent rows of external users into the report table, using the same column
    ''' mapping as CollectListofUserData. There is no Try here, so an error while opening, querying
    ''' or updating reaches the caller, though the Using still closes the connection.
    ''' mblnCancelReport is not checked.
    ''' </summary>
    Public Sub CollectListofExternalUsers()
        Dim strMsg As String = "Collecting User Report..."
        If IsScheduleTask = False Then
            objStatusUpdater.ReportProgress(strMsg, "Preparing to display external users report...", 0)
        End If

        Dim AzureDataConnectionString As String = Nothing
        Dim DataBaselocation As String = Nothing
        Dim Dt As New DataTable
        Dim tempDt As New DataTable
        Dim DA As OleDbDataAdapter
        Dim tempDA As New OleDbDataAdapter
        Dim Updatecmd1 As OleDbCommandBuilder
        GetDataBaseLocation(DataBaselocation)
        AzureDataConnectionString = AzureConnectionDB & DataBaselocation
        Using DBConn As New OleDbConnection(AzureDataConnectionString)
            DBConn.Open()

            ' #EXT# is the marker Azure AD puts in the principal name of external (guest) users.
            ' The % on each side lets it match anywhere in the name.
            DA = New OleDbDataAdapter("Select * from [" & gstrparentTableName & "] where [UserPrincipalName] like '%#EXT#%'", DBConn)
            DA.Fill(Dt)

            tempDA = New OleDbDataAdapter("Select * from [" & gstrTableName & "]", DBConn)
            tempDA.Fill(tempDt)
            ' A parent table with no matching users skips the loop, and the Update below then
            ' sends no commands.
            If Dt.Rows.Count > 0 Then
                WriteToLog(0, "Collected List of External Users Report count of " & Dt.Rows.Count, "Azure Report collection", "Collect List of External Users")
                For i = 0 To Dt.Rows.Count - 1
                    tempDt.Rows.InsertAt(tempDt.NewRow(), i)
                    tempDt.Rows(i).Item("Display Name") = Dt.Rows(i).Item("DisplayName")
                    tempDt.Rows(i).Item("Sign-in Name") = Dt.Rows(i).Item("SignInName")
                    tempDt.Rows(i).Item("First Name") = Dt.Rows(i).Item("FirstName")
                    tempDt.Rows(i).Item("Last Name") = Dt.Rows(i).Item("LastName")
                    tempDt.Rows(i).Item("User Type") = Dt.Rows(i).Item("UserType")
                    tempDt.Rows(i).Item("Office") = Dt.Rows(i).Item("Office")
                    tempDt.Rows(i).Item("Department") = Dt.Rows(i).Item("Department")
                    tempDt.Rows(i).Item("Designation") = Dt.Rows(i).Item("Title")
                    tempDt.Rows(i).Item("Licensed") = Dt.Rows(i).Item("IsLicensed")
                    tempDt.Rows(i).Item("Phone") = Dt.Rows(i).Item("PhoneNumber")
                    tempDt.Rows(i).Item("Mobile") = Dt.Rows(i).Item("MobilePhone")
                    tempDt.Rows(i).Item("City") = Dt.Rows(i).Item("City")
                    tempDt.Rows(i).Item("Country") = Dt.Rows(i).Item("Country")
                    tempDt.Rows(i).Item("Usage Location") = Dt.Rows(i).Item("UsageLocation")
                    tempDt.Rows(i).Item("Created Date") = ConverFromStringtoLocalTime(Dt.Rows(i).Item("WhenCreated").ToString())

                Next
            End If

            ' Only this run's new rows are in Added state, so Update appends just the external
            ' users found now.
            Updatecmd1 = New OleDbCommandBuilder(tempDA)
            Updatecmd1.QuotePrefix = "["
            Updatecmd1.QuoteSuffix = "]"
            tempDA.Update(tempDt)

            DBConn.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Copies parent rows created between the two times into the report table, using the same
    ''' column mapping as CollectListofUserData. There is no Try here, so errors reach the caller
    ''' after Using closes the connection. No check is made that the start time is earlier than the
    ''' end time; if it is not, the filter matches nothing.
    ''' </summary>
    Public Sub RecentlyCreatedDate(ByVal SpecificStartDateTime As Date, ByVal SpecificEndDateTime As Date)
        If IsScheduleTask = False Then
            objStatusUpdater.ReportProgress("Collecting User Report...", "Preparing to display records for recently created users...", 0)
        End If

        Dim AzureDataConnectionString As String = Nothing
        Dim DataBaselocation As String = Nothing
        Dim Dt As New DataTable
        Dim tempDt As New DataTable
        Dim DA As OleDbDataAdapter
        Dim tempDA As New OleDbDataAdapter
        Dim Updatecmd1 As OleDbCommandBuilder

        GetDataBaseLocation(DataBaselocation)
        AzureDataConnectionString = AzureConnectionDB & DataBaselocation
        Using DBConn As New OleDbConnection(AzureDataConnectionString)
            DBConn.Open()

            ' Dates go into the # literal in the invariant form the database reads, whatever the
            ' machine's culture. Both bounds are exclusive, so a user created exactly at the start
            ' or end time is left out.
            DA = New OleDbDataAdapter("Select * from [" & gstrparentTableName & "] where [WhenCreated] > #" & SpecificStartDateTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "# and [WhenCreated] < #" & SpecificEndDateTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "#", DBConn)

            DA.Fill(Dt)
            tempDA = New OleDbDataAdapter("Select * from [" & gstrTableName & "]", DBConn)
            tempDA.Fill(tempDt)

            If Dt.Rows.Count > 0 Then
                ' Only the start bound appears in the log text, formatted with the machine's
                ' culture rather than the invariant form used in the query.
                WriteToLog(0, "Collected Recently Created Date Report count of " & Dt.Rows.Count & " of date " & SpecificStartDateTime.ToString, "Azure Report collection", "Recently Created Date")
                For i = 0 To Dt.Rows.Count - 1
                    tempDt.Rows.InsertAt(tempDt.NewRow(), i)
                    tempDt.Rows(i).Item("Display Name") = Dt.Rows(i).Item("DisplayName")
                    tempDt.Rows(i).Item("Sign-in Name") = Dt.Rows(i).Item("SignInName")

                    tempDt.Rows(i).Item("First Name") = Dt.Rows(i).Item("FirstName")
                    tempDt.Rows(i).Item("Last Name") = Dt.Rows(i).Item("LastName")
                    tempDt.Rows(i).Item("User Type") = Dt.Rows(i).Item("UserType")
                    tempDt.Rows(i).Item("Office") = Dt.Rows(i).Item("Office")
                    tempDt.Rows(i).Item("Department") = Dt.Rows(i).Item("Department")
                    tempDt.Rows(i).Item("Designation") = Dt.Rows(i).Item("Title")
                    tempDt.Rows(i).Item("Licensed") = Dt.Rows(i).Item("IsLicensed")
                    tempDt.Rows(i).Item("Phone") = Dt.Rows(i).Item("PhoneNumber")
                    tempDt.Rows(i).Item("Mobile") = Dt.Rows(i).Item("MobilePhone")
                    tempDt.Rows(i).Item("City") = Dt.Rows(i).Item("City")
                    tempDt.Rows(i).Item("Country") = Dt.Rows(i).Item("Country")
                    tempDt.Rows(i).Item("Usage Location") = Dt.Rows(i).Item("UsageLocation")

                    ' Created Date holds the converted WhenCreated, the same column the range
                    ' filter above compared in its stored form.
                    tempDt.Rows(i).Item("Created Date") = ConverFromStringtoLocalTime(Dt.Rows(i).Item("WhenCreated").ToString())

                Next
            End If

            ' The builder derives the INSERT from the SELECT given to tempDA, so that adapter must
            ' be the one that loaded tempDt. The bracket quoting covers column names that contain
            ' spaces and hyphens.
            Updatecmd1 = New OleDbCommandBuilder(tempDA)
            Updatecmd1.QuotePrefix = "["
            Updatecmd1.QuoteSuffix = "]"

            tempDA.Update(tempDt)
            DBConn.Close()
        End Using

    End Sub

End Class
