' Gathers tenant reports into an OleDb database through routines that share this class's table
' helpers and status fields. Deleted-user and contact collection turn the profile's stored
' password into a PSCredential, run PowerShell cmdlets in a runspace, copy each returned
' PSObject's properties into a DataTable and pass it to InsertintoTables. The recent-logon path
' works on already stored logon audit rows. It keeps each user's latest row, drops and recreates
' the report table, fills a new table with user details and then logon fields, and inserts it.
' Progress goes to objStatusUpdater only when IsScheduleTask is False, and mblnCancelReport stops
' collection early.
Imports System.DirectoryServices
Imports ARKADCollectionCOM.Support.ActiveDirectoryToolkit
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports ARKADCollectionCOM.Support
Imports Microsoft.VisualBasic.Compatibility
Imports System.Security.Principal
Imports System.IO
Imports System.Windows.Forms
Imports System.Management
Imports System.Collections
Imports System.ComponentModel
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Security.SecureString
Imports System.Management.Instrumentation

Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb.OleDbConnection
Imports System.Collections.Generic

Imports System.Text.RegularExpressions

Partial Public Class AzureReportCollection

    ''' <summary>
    ''' Collects users deleted between FromDAte and ToDate through MSOnline and stores them in the
    ''' gstrTableName table. Progress is reported only when not run as a scheduled task.
    ''' </summary>
    Public Sub collectListofRecentlyDeletedUsersforScheduleReport(ByVal FromDAte As Date, ByVal ToDate As Date)
        ' status is the fixed heading passed with every progress message in this method.
        Dim status As String
        status = "Collecting User Report..."
        If IsScheduleTask = False Then

            objStatusUpdater.ReportProgress(status, "Preparing to collect report...", 0)

        End If
        Dim ResultedTable As New DataTable
        Dim SearchValue As String = Nothing
        ' ContactCount is the index of the row just appended, so every Item assignment below
        ' addresses that row by position.
        Dim ContactCount As Integer = 0
        ' When ValidateInput fails the method does nothing further, and nothing is logged here.
        If ValidateInput() = True Then
            Windows.Forms.Cursor.Current = Cursors.WaitCursor

            Dim adminName As String = Me.gstrUsername

            Dim key As String = Nothing


            ' The stored password for the configured user is read here. An empty or missing one is
            ' logged below and no collection happens.
            key = ProfileManagerBase.GetPasswordForProfile(Me.gstrUsername)
            ProfileManagerBase.GetProfiles()


            If String.IsNullOrEmpty(key) Then
                gstrFaultStage = "EVRENO cannot find user credential in Credential Manager."
                WriteToLog(0, gstrFaultStage, Me.strReportType, "User")
            Else


                ' The Item names written in the loop below must be columns of the table loaded
                ' here.
                GetResultedTable(Me.gstrTableName, ResultedTable)

                Dim password As String = Nothing
                ' PSCredential takes only a SecureString, so the plain password is copied into one
                ' character by character.
                Dim securepassword As New System.Security.SecureString
                For Each c As Char In key
                    securepassword.AppendChar(c)
                Next

                Dim cred As System.Management.Automation.PSCredential
                Try

                    cred = New System.Management.Automation.PSCredential(adminName, securepassword)

                    Dim connectionInfo As New WSManConnectionInfo(New Uri("https://outlook.office365.com/powershell-liveid/"), _
                                                                                      "http://schemas.microsoft.com/powershell/Microsoft.Exchange", cred)

                    connectionInfo.AuthenticationMechanism = System.Management.Automation.Runspaces.AuthenticationMechanism.Basic

                    connectionInfo.ProxyAccessType = System.Management.Automation.Remoting.ProxyAccessType.IEConfig
                    connectionInfo.SkipRevocationCheck = True
                    connectionInfo.SkipCACheck = False
                    connectionInfo.SkipCNCheck = False
                    connectionInfo.MaximumConnectionRedirectionCount = 4

                    connectionInfo.OpenTimeout = 50000

                    connectionInfo.OperationTimeout = 50000

                    ' This runspace targets the remote endpoint configured above, but it is
                    ' disposed before use and replaced by a local one below.
                    Dim runspace As Runspaces.Runspace = Runspaces.RunspaceFactory.CreateRunspace(connectionInfo)

                    Dim powershell As PowerShell = Nothing

                    Try

                        If IsScheduleTask = False Then

                            objStatusUpdater.ReportProgress(status, "Establishing connection with Azure AD...", 0)

                        End If

                        ' A default local session with the MSOnline module imported is built, so
                        ' the cmdlets below run in this process rather than over the remote
                        ' connection.
                        Dim iss As Runspaces.InitialSessionState = Runspaces.InitialSessionState.CreateDefault()
                        iss.ImportPSModule(New String() {"MSOnline"})


                        runspace.Dispose()
                        runspace = Runspaces.RunspaceFactory.CreateRunspace(iss)


                        runspace.Open()

                        powershell = PowerShell.Create()


                        Dim command As New System.Management.Automation.PSCommand
                        ' Connect-MsolService must run first in the same runspace, so the
                        ' Get-MsolUser call that follows runs in that authenticated session.
                        command.AddCommand("Connect-MsolService")
                        command.AddParameter("Credential", cred)
                        powershell.Commands = command
                        powershell.Runspace = runspace

                        powershell.Invoke()

                        Dim command2 As New System.Management.Automation.PSCommand
                        command2.AddCommand("Get-MsolUser")
                        ' ReturnDeletedUser asks for soft-deleted accounts, and All asks for every
                        ' one instead of a limited page.
                        command2.AddParameter("ReturnDeletedUser")
                        command2.AddParameter("All")
                        powershell.Commands = command2
                        powershell.Runspace = runspace

                        powershell.Invoke()


                        WriteToLog(0, "Invoking Powershell", "Azure Report collection", "Collect List of Recently Deleted User")
                        ' The cmdlets are run again through powershell.Invoke here, and this
                        ' returned collection is what the loop reads.
                        Dim results As Collections.ObjectModel.Collection(Of PSObject) = powershell.Invoke
                        If results IsNot Nothing AndAlso results.Count > 0 Then
                            WriteToLog(0, "Collected List of Recently Deleted User Report count of " & results.Count, "Azure Report collection", "Collect List of Recently Deleted User")

                            For Each result As PSObject In results
                                ' Both bounds are exclusive, so a deletion stamped exactly at
                                ' FromDAte or ToDate is skipped. A missing SoftDeletionTimestamp
                                ' makes ToString throw, which the Catch below logs, and nothing is
                                ' inserted.
                                If ConverFromStringtoLocalTime(result.Properties("SoftDeletionTimestamp").Value.ToString) > FromDAte And ConverFromStringtoLocalTime(result.Properties("SoftDeletionTimestamp").Value.ToString) < ToDate Then
                                    ' The null check only guards the progress message; the row is
                                    ' still added when DisplayName is missing.
                                    If result.Properties("DisplayName").Value IsNot Nothing Then
                                        If IsScheduleTask = False Then

                                            objStatusUpdater.ReportProgress(status, "Collecting Report for " & Chr(34) & result.Properties("DisplayName").Value & Chr(34), 0)

                                        End If
                                    End If
                                    ' When mblnCancelReport is set, Exit Sub still runs both Finally
                                    ' blocks, so the runspace and table are disposed, but nothing
                                    ' gathered so far is inserted.
                                    If mblnCancelReport Then
                                        Exit Sub
                                    End If
                                    ' Because rows are addressed by ContactCount, this relies on
                                    ' ResultedTable holding no rows before the loop begins.
                                    ResultedTable.Rows.Add()
                                    ResultedTable.Rows(ContactCount).Item("User") = result.Properties("DisplayName").Value
                                    ' The stored deletion time is the converted local value that
                                    ' was used in the range test above.
                                    ResultedTable.Rows(ContactCount).Item("Deletion DateTime") = ConverFromStringtoLocalTime(result.Properties("SoftDeletionTimestamp").Value.ToString)
                                    ResultedTable.Rows(ContactCount).Item("First Name") = result.Properties("FirstName").Value
                                    ResultedTable.Rows(ContactCount).Item("Last Name") = result.Properties("LastName").Value
                                    ResultedTable.Rows(ContactCount).Item("Mobile") = result.Properties("MobilePhone").Value
                                    ResultedTable.Rows(ContactCount).Item("Title") = result.Properties("Title").Value
                                    ResultedTable.Rows(ContactCount).Item("Department") = result.Properties("Department").Value
                                    ResultedTable.Rows(ContactCount).Item("Office") = result.Properties("Office").Value
                                    ResultedTable.Rows(ContactCount).Item("City") = result.Properties("City").Value
                                    ResultedTable.Rows(ContactCount).Item("Location") = result.Properties("UsageLocation").Value
                                    ResultedTable.Rows(ContactCount).Item("Address") = result.Properties("StreetAddress").Value
                                    ContactCount += 1

                                End If

                            Next
                        End If

                        ' An empty result, whether from no deletions in range or from an empty
                        ' cmdlet output, is only logged and the table is left unchanged.
                        If ResultedTable.Rows.Count = 0 Then
                            WriteToLog(0, "ResultedNoValue in it.", "AzureReportCollection", "Collect List of uers with Admin Roles")
                        Else


                            InsertintoTables(Me.gstrTableName, ResultedTable)
                        End If

                    Catch ex As Exception
                        ' Exceptions from opening the runspace, running the cmdlets or reading
                        ' properties end up here, and nothing is inserted.
                        WriteToLog(0, ex.Message, Me.strReportType, "Collect List of uers with Admin Roles")
                    Finally
                        ' The Finally block runs after success, failure or Exit Sub and releases
                        ' the runspace, the PowerShell instance and the table.
                        If runspace IsNot Nothing Then
                            runspace.Close()
                            runspace.Dispose()
                            runspace = Nothing
                        End If
                        If powershell IsNot Nothing Then
                            powershell.Dispose()
                            powershell = Nothing
                        End If

                        If ResultedTable IsNot Nothing Then
                            ResultedTable.Dispose()
                            ResultedTable = Nothing
                        End If
                    End Try

                Catch ex As Exception
                    ' This outer handler only catches failures raised before the inner Try, such
                    ' as building the credential or connection settings.
                    WriteToLog(0, ex.Message, Me.strReportType, "Collect List of uers with Admin Roles")
                Finally

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each row of LastLogontable is matched to a row of FilteredLogonTable by comparing User ID
    ''' with UserIds in lower case. The matched CreationDate is split into short date and short time
    ''' strings in the current culture, and AuditData is copied into Details.
    ''' </summary>
    Public Sub FillLastLogonProperties(ByVal FilteredLogonTable As DataTable, ByRef LastLogontable As DataTable)
        Dim logondate As Date
        Dim logondates As String = Nothing
        Dim logontimes As String = Nothing
        ' With an empty LastLogontable nothing happens, and with an empty FilteredLogonTable every
        ' row gets the placeholder text in the second pass.
        If LastLogontable.Rows.Count > 0 Then


            WriteToLog(0, "Collected Fill Last Logon Property Report count of " & LastLogontable.Rows.Count, "Azure Report collection", "Fill Last Logon Property")
            For i = 0 To LastLogontable.Rows.Count - 1

                ' The scan is linear for each user. Exit For keeps the first match, which is the
                ' only one when FilteredLogonTable holds one row per user, as
                ' CollectRecentUserLogon builds it.
                For j = 0 To FilteredLogonTable.Rows.Count - 1
                    If LastLogontable.Rows(i).Item("User ID").ToString.ToLower = FilteredLogonTable.Rows(j).Item("UserIds").ToString.ToLower Then

                        logontimes = CDate(FilteredLogonTable.Rows(j).Item("CreationDate")).ToShortTimeString


                        logondate = CDate(FilteredLogonTable.Rows(j).Item("CreationDate"))
                        logondates = logondate.ToShortDateString


                        LastLogontable.Rows(i).Item("Logon Date") = logondates
                        LastLogontable.Rows(i).Item("Logon Time") = logontimes
                        LastLogontable.Rows(i).Item("Details") = FilteredLogonTable.Rows(j).Item("AuditData")
                        Exit For
                    End If
                Next

            Next
        End If
        ' Rows left without a match still have an empty Details value. DBNull.ToString gives an
        ' empty string, so they receive the placeholder text.
        If LastLogontable.Rows.Count > 0 Then
            For a = 0 To LastLogontable.Rows.Count - 1
                If String.IsNullOrEmpty(LastLogontable.Rows(a).Item("Details").ToString) Then
                    LastLogontable.Rows(a).Item("Details") = "User Not Logged-in for last 90 days"
                End If

            Next
        End If

    End Sub
    ''' <summary>
    ''' One row is added to ResultantTable for each user in the parent report table, copying name,
    ''' principal name, title and department into the logon report's columns.
    ''' </summary>
    Public Sub CollectUserLogonadditionalProperties(ByRef ResultantTable As DataTable)
        ' On Error Resume Next makes any failing statement be skipped. For example, a missing
        ' column leaves that cell unset instead of stopping the loop.
        On Error Resume Next
        Dim UserDetailTable As New DataTable


        GetResultedTable(Me.SelectedReportParentTableName, UserDetailTable)
        ' ResultantTable is loaded from the report table. When CollectRecentUserLogon calls this,
        ' that table has just been recreated empty, so row index a matches the row just added.
        GetResultedTable(Me.SelectedReportTableName, ResultantTable)
        If UserDetailTable.Rows.Count > 0 Then


            ' Rows are filled in the parent table's order, one output row per input row, with
            ' Rows(a) always the row added on the line above.
            For a = 0 To UserDetailTable.Rows.Count - 1
                ResultantTable.Rows.Add()
                ResultantTable.Rows(a).Item("User Name") = UserDetailTable.Rows(a).Item("DisplayName")
                ResultantTable.Rows(a).Item("User ID") = UserDetailTable.Rows(a).Item("UserPrincipalName")
                ResultantTable.Rows(a).Item("Designation") = UserDetailTable.Rows(a).Item("Title")
                ResultantTable.Rows(a).Item("Department") = UserDetailTable.Rows(a).Item("Department")

            Next
            UserDetailTable.Rows.Clear()
            UserDetailTable = Nothing
        End If

    End Sub
    ''' <summary>
    ''' The stored logon rows are reduced to each user's most recent entry. The report table is then
    ''' rebuilt and filled with user details plus that latest logon, or a placeholder for users
    ''' without one.
    ''' </summary>
    Public Sub CollectRecentUserLogon()


        Dim ResultedTable As New DataTable
        Dim collectionofDates As New List(Of String)
        Dim ResultantTable As New DataTable
        Dim getDistinctResultedRows() As DataRow
        Dim filter As String = Nothing
        Dim collectionUser As String
        Dim FilteredLogonTable As New DataTable
        Dim LogonCollectionOfuser As New List(Of String)
        Dim Lastlogontable As New DataTable
        ' ResultedTable receives the raw logon audit rows already stored under
        ' SelectedReportTableName.
        GetResultedTable(Me.SelectedReportTableName, ResultedTable)


        Try
            If ResultedTable IsNot Nothing Then
                If ResultedTable.Rows.Count > 0 Then

                    ' The rows are grouped by UserIds and each group keeps the largest
                    ' CreationDate. For example, three rows for one user at 09:00, 11:30 and 10:15
                    ' give that user 11:30. A DBNull CreationDate makes Field throw, and the Catch
                    ' below logs it.
                    Dim query = (From row In ResultedTable
                        Group row By Name = CStr(row.Item("UserIds")) Into Group
                        Select Name, [Date] = CDate(Group.Max(
                                       Function(row) row.Field(Of DateTime)("CreationDate"))))


                    If ResultedTable.Rows.Count > 0 Then


                        For Each entry In query

                            ' Name and latest date are joined with a question mark and split apart
                            ' again below, which relies on no UserIds value containing that
                            ' character.
                            collectionofDates.Add(entry.Name & "?" & entry.Date)
                        Next

                        query = Nothing
                        ' FilteredLogonTable takes ResultedTable's column captions and types, so
                        ' ImportRow can copy rows into it unchanged.
                        For i = 0 To ResultedTable.Columns.Count - 1
                            FilteredLogonTable.Columns.Add(ResultedTable.Columns(i).Caption, ResultedTable.Columns(i).DataType)
                        Next
                        For i = 0 To collectionofDates.Count - 1

                            collectionUser = collectionofDates(i)
                            Dim createFilter() As String = Split(collectionUser, "?")
                            ' Single quotes in the user id are doubled so the DataTable.Select
                            ' expression stays valid. For example, o'neil becomes 'o''neil'. The
                            ' date is given as a quoted literal and compared with the CreationDate
                            ' column.
                            filter = "UserIds=" & Chr(39) & createFilter(0).ToString.Replace("'", "''") & Chr(39) & " and CreationDate=" & Chr(39) & createFilter(1) & Chr(39)


                            ' Only the first matching row is kept when several share the latest
                            ' time. An empty match makes index 0 throw, which the Catch logs
                            ' before any table is dropped.
                            getDistinctResultedRows = CType(ResultedTable.Select(filter).Clone, DataRow())
                            FilteredLogonTable.ImportRow(getDistinctResultedRows(0))

                        Next

                        ' The latest rows are already copied into FilteredLogonTable, so the raw
                        ' rows can be cleared and the stored table dropped and recreated with the
                        ' report's column layout.
                        ResultedTable.Rows.Clear()
                        DeleteTable(Me.SelectedReportTableName)
                        UserLogonTableCreation(Me.SelectedReportTableName)


                        ' This must run after the table is recreated, because it loads the new
                        ' empty layout and adds one row per user from the parent table.
                        CollectUserLogonadditionalProperties(ResultantTable)

                        ' Logon date, time and details are filled only after the user rows exist,
                        ' since matching is done on their User ID column.
                        FillLastLogonProperties(FilteredLogonTable, ResultantTable)


                        InsertintoTables(Me.SelectedReportTableName, ResultantTable)

                    End If
                Else
                    ' Both branches below only log, and the stored table is left as it was.
                    WriteToLog(0, "Return count 0 from database from user logon report", "ResultedTable", "Collect recent User Logon Report")
                End If
            Else
                WriteToLog(0, "Return Empty data from database from user logon report", "ResultedTable", "Collect recent User Logon Report")
            End If
        Catch ex As Exception
            WriteToLog(0, ex.Message, "Azure Report collection", "Collect Recent User Logon")
        End Try


    End Sub

    ''' <summary>
    ''' The logon report table is created through OleDb in the database that GetDataBaseLocation
    ''' names.
    ''' </summary>
    Public Sub UserLogonTableCreation(ByVal TableName As String)
        Dim ConnectionString As String = Nothing
        Dim DatabaseName As String = Nothing
        ' The table name is written into this statement, so the table created is
        ' tblRecentUserLogon whatever TableName holds. Its seven text columns are the ones the
        ' logon methods write.
        Dim CreateProfilesTable As String = "Create Table [tblRecentUserLogon] ([User Name] LongText, [Logon Date] LongText, [Logon Time] LongText,[User ID] LongText,[Details] LongText,[Designation] LongText,[Department] LongText)"
        Try


            GetDataBaseLocation(DatabaseName)

            ' GetDataBaseLocation fills DatabaseName, which is appended to AzureConnectionDB to
            ' form the full connection string.
            ConnectionString = Me.AzureConnectionDB & DatabaseName


            Using connection As New OleDbConnection(ConnectionString)
                connection.Open()


                Dim command As New OleDbCommand(CreateProfilesTable, connection)


                ' If the table already exists or the database cannot be opened, the exception is
                ' logged below and the caller goes on regardless.
                command.ExecuteNonQuery()

                connection.Close()
            End Using

        Catch ex As Exception
            WriteToLog(0, ex.Message, Me.strReportType, "GetResultedTable")
        End Try
    End Sub

    ''' <summary>
    ''' Collects all mail contacts with Get-Contact, builds the columns from their properties and
    ''' replaces the rows of tblContacts. Returns False only when stopped through mblnCancelReport.
    ''' </summary>
    Public Function Contacts() As Boolean
        Dim status As String
        ' blnCleared stays True unless a cancel check below sets it to False.
        Dim blnCleared As Boolean = True
        status = "Collecting contact Report..."
        If IsScheduleTask = False Then
            objStatusUpdater.ReportProgress(status, "Preparing to collect report...", 0)

        End If

        Dim ResultedTable As New DataTable
        Dim SearchValue As String = Nothing
        If ValidateInput() = True Then

            Dim adminName As String = Me.gstrUsername
            Dim key As String = Nothing


            ' As in the deleted-user collection, a missing stored password is logged and the
            ' method returns True without collecting anything.
            key = ProfileManagerBase.GetPasswordForProfile(Me.gstrUsername)

            If String.IsNullOrEmpty(key) Then
                gstrFaultStage = "EVRENO cannot find user credential in Credential Manager."
                WriteToLog(0, gstrFaultStage, Me.strReportType, "User")
            Else


                Dim securepassword As New System.Security.SecureString
                For Each c As Char In key
                    securepassword.AppendChar(c)
                Next

                Dim cred As New System.Management.Automation.PSCredential(adminName, securepassword)

                Dim connectionInfo As New WSManConnectionInfo(New Uri("https://outlook.office365.com/powershell-liveid/"), _
                                                                                  "http://schemas.microsoft.com/powershell/Microsoft.Exchange", cred)

                connectionInfo.AuthenticationMechanism = System.Management.Automation.Runspaces.AuthenticationMechanism.Basic

                connectionInfo.ProxyAccessType = System.Management.Automation.Remoting.ProxyAccessType.IEConfig
                connectionInfo.SkipRevocationCheck = True
                connectionInfo.SkipCACheck = False
                connectionInfo.SkipCNCheck = False
                connectionInfo.MaximumConnectionRedirectionCount = 4

                connectionInfo.OpenTimeout = 50000

                connectionInfo.OperationTimeout = 50000

                ' Unlike the deleted-user collection, this remote runspace is used as created, so
                ' Get-Contact runs against the configured endpoint with Basic authentication.
                Dim runspace As Runspaces.Runspace = Runspaces.RunspaceFactory.CreateRunspace(connectionInfo)

                Dim powershell As PowerShell = Nothing

                Try


                    If IsScheduleTask = False Then

                        objStatusUpdater.ReportProgress(status, "Connecting with Azure AD...", 0)

                    End If
                    runspace.Open()
                    powershell = PowerShell.Create()

                    Dim command As New System.Management.Automation.PSCommand
                    command.AddCommand("Get-Contact")
                    ' ResultSize Unlimited asks for every contact rather than the cmdlet's default
                    ' cap.
                    command.AddParameter("ResultSize", "Unlimited")
                    powershell.Commands = command
                    powershell.Runspace = runspace


                    ' Each mblnCancelReport check leaves through Exit Try, so the Finally block
                    ' still releases the runspace and the method returns False.
                    If Me.mblnCancelReport = True Then
                        blnCleared = False
                        Exit Try
                    End If

                    WriteToLog(0, "Invoking Powershell", "Azure Report collection", "Contacts")
                    Dim results As Collections.ObjectModel.Collection(Of PSObject) = powershell.Invoke
                    ' The results are already in memory, so the runspace and PowerShell instance
                    ' are released at once. Setting them to Nothing lets the Finally block skip
                    ' them.
                    runspace.Close()
                    runspace.Dispose()
                    runspace = Nothing
                    powershell.Dispose()
                    powershell = Nothing
                    cred = Nothing
                    Dim ContactCount As Integer = 0
                    Dim columnsList As New List(Of String)
                    ' With zero results no columns or rows are built, yet the old rows of
                    ' tblContacts are still deleted below and the empty table is passed for
                    ' insertion.
                    If results.Count > 0 Then
                        If IsScheduleTask = False Then

                            objStatusUpdater.ReportProgress(status, "Connected with Azure AD...", 0)

                        End If

                        WriteToLog(0, "Collected Contact Report count of " & results.Count, "Azure Report collection", "Contacts")


                        ' The first pass takes the union of property names across all contacts as
                        ' columns. For example, if one contact has DisplayName and Alias and
                        ' another adds Phone, the table gets three columns.
                        For Each result As PSObject In results
                            For Each prop As PSPropertyInfo In result.Properties

                                If Me.mblnCancelReport = True Then
                                    blnCleared = False
                                    Exit Try
                                End If

                                If ResultedTable.Columns.Contains(prop.Name) = True Then

                                Else


                                    columnsList.Add(prop.Name)


                                    ResultedTable.Columns.Add(prop.Name)

                                End If
                            Next
                        Next
                        ' The table is handed on here with its columns but no rows yet, before any
                        ' values are filled.
                        StoreReportintoDatabase(Me.TenantName, "tblContacts", ResultedTable)
                        If Me.mblnCancelReport = True Then
                            blnCleared = False
                            Exit Try
                        End If

                        ' The second pass adds one row per contact and sets each property under
                        ' the column of the same name, which the first pass guaranteed exists.
                        For Each result As PSObject In results


                            If Me.mblnCancelReport = True Then
                                blnCleared = False
                                Exit Try
                            End If

                            ResultedTable.Rows.Add()
                            For Each prop As PSPropertyInfo In result.Properties


                                If Me.mblnCancelReport = True Then
                                    blnCleared = False
                                    Exit Try
                                End If

                                If prop.Name = "DisplayName" Then
                                    If IsScheduleTask = False Then

                                        objStatusUpdater.ReportProgress(status, "Collecting report for " & Chr(34) & prop.Value & Chr(34), 0)

                                    End If
                                End If
                                ResultedTable.Rows(ContactCount).Item(prop.Name) = prop.Value


                            Next
                            ContactCount += 1
                        Next
                    End If
                    ' SearchValue receives the database location so that the existing rows of
                    ' tblContacts can be removed before the new rows are inserted.
                    GetDataBaseLocation(SearchValue)
                    DirectoryHelpers.DeleteTableRows("tblContacts", SearchValue, "")


                    ' A cancel at this point leaves tblContacts with its old rows deleted and
                    ' nothing new inserted.
                    If Me.mblnCancelReport = True Then
                        blnCleared = False
                        Exit Try
                    End If
                    InsertintoTables("tblContacts", ResultedTable)
                Catch ex As Exception
                    WriteToLog(0, ex.Message, Me.strReportType, "Contacts")
                Finally
                    ' Cleanup runs after success, an exception or any Exit Try, and releases only
                    ' the objects not already released after Invoke.
                    ResultedTable = Nothing
                    If runspace IsNot Nothing Then
                        runspace.Close()
                        runspace.Dispose()
                        runspace = Nothing
                    End If
                    If powershell IsNot Nothing Then
                        powershell.Dispose()
                        powershell = Nothing
                    End If
                    cred = Nothing
                End Try
            End If
        End If
        ' Only the mblnCancelReport checks set this to False. An exception is logged and still
        ' returns True.
        Return blnCleared

    End Function

End Class
