' Collects Microsoft 365 group data through PowerShell and stores it in local database tables for
' the group reports. Group and FetchGroupDetail each fetch a password for gstrUsername, wrap it in
' a PSCredential, run cmdlets and flatten every returned PSObject into a DataTable whose columns
' are the union of the property names seen. Each then clears the target table and inserts the new
' rows. CollectListofGroupsData and GetMsolGroupMemebers read rows that tblGroup-style tables
' already hold (gstrparentTableName) and append reshaped copies to the report table gstrTableName,
' so they depend on a collection having run first. Long loops check mblnCancelReport, and progress
' goes to objStatusUpdater only when IsScheduleTask is False.
Imports System.Collections.ObjectModel
Imports System.Data.OleDb
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces

Partial Public Class AzureReportCollection

    Private connectionProfile As String
    Private CancelRequest As Boolean
    Private strGroup As String
    Private strGroupMemberShip As String
    Private strStatusMessage As String
    Private strForm As String

    ''' <summary>
    ''' Fills tblGroup with every group from Get-MsolGroup plus a Members column of "||"-joined
    ''' member display names. It returns False only when mblnCancelReport is seen at one of the
    ''' checkpoints. A missing password or a caught exception still returns True.
    ''' </summary>
    Public Function Group(ByVal username As String) As Boolean

        Dim CancelEntry As Boolean = True
        Dim caption As String = "Collecting Group Report..."
        Dim dt As DataTable = New DataTable
        Dim strDatabaseLocation As String

        strDatabaseLocation = Nothing
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
        Dim strMessage As String = Nothing
        Dim strMembers As String = Nothing

        If ValidateInput() Then

            Dim connProfileName As String

            connProfileName = gstrUsername
            Dim password As String = Nothing
            password = ARKADCollectionCOM.Support.ProfileManagerBase.GetPasswordForProfile(gstrUsername)
            ARKADCollectionCOM.Support.ProfileManagerBase.GetProfiles()
            If String.IsNullOrEmpty(password) Then
                ' The fault is only recorded and logged; no collection is attempted and the method
                ' falls through to return True.
                gstrFaultStage = "ARKAD cannot find user credential in Credential Manager."
                DirectoryHelpers.WriteToLog(0, gstrFaultStage, strReportType, "Group")
            Else

                ' PSCredential takes a SecureString, so the plain password is copied into one
                ' character by character.
                Dim pwd = New System.Security.SecureString()

                For Each c As Char In password
                    pwd.AppendChar(c)
                Next

                Dim credentials = New PSCredential(connProfileName, pwd)
                ' Remote connection to the Exchange Online PowerShell endpoint using the same
                ' credential.
                Dim connectionInfo = New Runspaces.WSManConnectionInfo(New Uri("https://outlook.office365.com/powershell-liveid/"), "http://schemas.microsoft.com/powershell/Microsoft.Exchange", credentials)
                connectionInfo.AuthenticationMechanism = AuthenticationMechanism.Basic
                ' IEConfig makes the connection use the proxy settings configured for Internet
                ' Explorer on this machine.
                connectionInfo.ProxyAccessType = Remoting.ProxyAccessType.IEConfig
                connectionInfo.SkipRevocationCheck = True
                connectionInfo.SkipCACheck = False
                connectionInfo.SkipCNCheck = False
                connectionInfo.MaximumConnectionRedirectionCount = 4
                ' WSMan timeouts are in milliseconds, so opening and each operation may take up to
                ' 50 seconds.
                connectionInfo.OpenTimeout = 50000
                connectionInfo.OperationTimeout = 50000

                Dim runSpace = RunspaceFactory.CreateRunspace(connectionInfo)
                Dim powerShell As PowerShell = Nothing

                Try

                    ' Exit Try jumps straight to Finally, so a cancel at any checkpoint skips
                    ' every database write and leaves the stored table as it was.
                    If mblnCancelReport Then
                        CancelEntry = False
                        Exit Try
                    End If

                    If IsScheduleTask = False Then
                        objStatusUpdater.ReportProgress(caption, "Establishing connection with Azure AD...", 0)
                    End If
                    Dim iss As InitialSessionState = Runspaces.InitialSessionState.CreateDefault()
                    iss.ImportPSModule(New String() {"MSOnline"})
                    ' The remote runspace is disposed without being opened and replaced by a local
                    ' runspace with the MSOnline module imported. All the cmdlets below run in
                    ' that local session.
                    runSpace.Dispose()
                    runSpace = Runspaces.RunspaceFactory.CreateRunspace(iss)
                    runSpace.Open()

                    If mblnCancelReport Then
                        CancelEntry = False
                        Exit Try
                    End If

                    ' A single PowerShell instance is reused for the connect, list and per-group
                    ' member calls by swapping its Commands each time.
                    powerShell = System.Management.Automation.PowerShell.Create()
                    Dim scriptConn As PSCommand
                    scriptConn = New PSCommand
                    scriptConn.AddCommand("Connect-MsolService")
                    scriptConn.AddParameter("Credential", credentials)
                    powerShell.Commands = scriptConn
                    powerShell.Runspace = runSpace
                    ' Connect-MsolService signs the session in; its output is not used, but later
                    ' Msol cmdlets in the same runspace rely on it.
                    powerShell.Invoke()

                    If mblnCancelReport Then
                        CancelEntry = False
                        Exit Try
                    End If

                    Dim script As PSCommand = New PSCommand
                    script.AddCommand("Get-MsolGroup")
                    ' "All" is added as a switch with no value, so Get-MsolGroup returns every
                    ' group rather than a default page.
                    script.AddParameter("All")
                    powerShell.Commands = script
                    powerShell.Runspace = runSpace
                    DirectoryHelpers.WriteToLog(0, "Invoking Powershell", "Azure Report collection", "Group")

                    Dim results As Collection(Of PSObject) = powerShell.Invoke()

                    If mblnCancelReport Then
                        CancelEntry = False
                        Exit Try
                    End If

                    Dim intRowCount As Integer = 0
                    Dim ObjOwnerDisplayName As List(Of String) = New List(Of String)
                    If results.Count > 0 Then
                        DirectoryHelpers.WriteToLog(0, "Collected Group Report count of " & results.Count, "Azure Report collection", "Group")
                        ' First pass builds the union of property names across all results. If
                        ' group 1 has A,B and group 2 has B,C, dt gets A,B,C once each. Columns
                        ' added by name alone are String columns.
                        For Each result In results
                            For Each column As PSPropertyInfo In result.Properties
                                If mblnCancelReport Then
                                    CancelEntry = False
                                    Exit Try
                                End If

                                If dt.Columns.Contains(column.Name) = True Then
                                    Continue For
                                End If
                                ObjOwnerDisplayName.Add(column.Name)
                                dt.Columns.Add(column.Name)
                            Next
                        Next

                        ' Members is not a Get-MsolGroup property; it is added here and filled in
                        ' the third pass.
                        dt.Columns.Add("Members")

                        If IsScheduleTask = False Then
                            objStatusUpdater.ReportProgress(caption, "Creating table to display report...", 0)
                        End If
                        ' Called while dt has its full column set but no rows yet.
                        StoreReportintoDatabase(TenantName, "tblGroup", dt)

                        ' Second pass adds one row per result in the same order, so row i always
                        ' belongs to result i. A property a result lacks stays DBNull in its row.
                        For Each result In results
                            dt.Rows.Add()
                            For Each column As PSPropertyInfo In result.Properties
                                If mblnCancelReport Then
                                    CancelEntry = False
                                    Exit Try
                                End If

                                If column.Name = "DisplayName" Then
                                    If IsScheduleTask = False Then
                                        objStatusUpdater.ReportProgress(caption, "Collecting report for """ & column.Value & """", 0)
                                    End If
                                End If

                                dt.Rows(intRowCount).Item(column.Name) = column.Value
                            Next
                            intRowCount = intRowCount + 1
                        Next

                        Dim members As Collection(Of PSObject)

                        members = New Collection(Of PSObject)
                        intRowCount = 0
                        If IsScheduleTask = False Then
                            objStatusUpdater.ReportProgress(caption, "Collecting group members...", 0)
                        End If

                        ' Third pass walks results in that same order. intRowCount is advanced for
                        ' every group, including those skipped for a missing ObjectID, so
                        ' Rows(intRowCount) stays aligned with the result.
                        For Each result In results

                            If mblnCancelReport Then
                                CancelEntry = False
                                Exit Try
                            End If

                            If Not result.Properties("ObjectID").Value Is Nothing Then
                                Dim scriptCollectMember As PSCommand = New PSCommand
                                strMembers = Nothing
                                scriptCollectMember.AddCommand("Get-MsolGroupMember")
                                scriptCollectMember.AddParameter("GroupObjectID", result.Properties("ObjectID").Value)
                                scriptCollectMember.AddParameter("All")
                                powerShell.Commands = scriptCollectMember
                                powerShell.Runspace = runSpace
                                ' One Get-MsolGroupMember call per group, so N groups cost N
                                ' remote calls here on top of the two above.
                                members = powerShell.Invoke()

                                If Not members Is Nothing Then
                                    If members.Count > 0 Then
                                        For Each Member In members

                                            If mblnCancelReport Then
                                                CancelEntry = False
                                                Exit Try
                                            End If

                                            If IsDBNull(Member.Properties("DisplayName").Value) Then
                                                Continue For
                                            End If

                                            ' Names are joined with "||". For members Ann and Bob
                                            ' the builder holds "Ann||Bob||", and TrimEnd below
                                            ' turns it into "Ann||Bob".
                                            sb.Append(Member.Properties("DisplayName").Value & "||")
                                        Next

                                        ' With no usable names the builder is empty, and the
                                        ' group's Members cell is left DBNull.
                                        If sb.Length > 0 Then
                                            strMembers = sb.ToString()
                                            strMembers = strMembers.TrimEnd("|"c)
                                            dt.Rows(intRowCount)("Members") = strMembers
                                        End If
                                    End If
                                End If
                            End If
                            ' Cleared for every group so one group's names never carry into the
                            ' next.
                            sb.Clear()
                            intRowCount = intRowCount + 1
                        Next

                        If Not members Is Nothing Then
                            members = Nothing
                        End If
                    End If

                    ' Released here before the database work. Each is set to Nothing so the
                    ' Finally block does not close them a second time.
                    runSpace.Close()
                    runSpace.Dispose()
                    runSpace = Nothing
                    powerShell.Dispose()
                    powerShell = Nothing
                    credentials = Nothing

                    GetDataBaseLocation(strDatabaseLocation)
                    ' Old rows are removed so the table holds only this run's groups. When no
                    ' groups came back, dt has no columns or rows, and the table is simply
                    ' emptied.
                    DirectoryHelpers.DeleteTableRows("tblGroup", strDatabaseLocation, "")
                    ' This check comes after the delete, so a cancel here leaves tblGroup empty
                    ' rather than holding the previous run.
                    If mblnCancelReport Then
                        CancelEntry = False
                        Exit Try
                    End If
                    InsertintoTables("tblGroup", dt)

                Catch exception As Exception
                    ' Any failure is only logged. Because Exit Try is not involved, CancelEntry
                    ' stays True and the caller sees success.
                    DirectoryHelpers.WriteToLog(0, exception.Message, strReportType, "Group")
                Finally
                    dt = Nothing
                    If Not runSpace Is Nothing Then
                        runSpace.Close()
                        runSpace.Dispose()
                        runSpace = Nothing
                    End If

                    If Not powerShell Is Nothing Then
                        powerShell.Dispose()
                        powerShell = Nothing
                    End If

                    credentials = Nothing

                End Try
            End If
        End If

        Group = CancelEntry
    End Function

    ''' <summary>
    ''' Copies every row of gstrparentTableName into gstrTableName, renaming fields to the report's
    ''' column names and turning the stored "||" member lists into comma lists. Rows are appended;
    ''' nothing already in gstrTableName is removed.
    ''' </summary>
    Public Sub CollectListofGroupsData()
        Dim Caption As String = "Collecting Group Report..."
        If IsScheduleTask = False Then
            objStatusUpdater.ReportProgress(Caption, "Preparing to collect report...", 0)
        End If
        Dim strMembership As String = Nothing
        Dim strConnectionStringDB As String = Nothing
        Dim dtList As DataTable
        Dim dtReport As DataTable
        Dim dtGetMembership As OleDbDataAdapter
        Dim strDatabaseLocation As String = Nothing
        dtList = New DataTable
        dtReport = New DataTable
        dtGetMembership = New OleDbDataAdapter
        GetDataBaseLocation(strDatabaseLocation)
        ' The connection string is AzureConnectionDB with the database path filled in by
        ' GetDataBaseLocation appended to it.
        strConnectionStringDB = AzureConnectionDB & strDatabaseLocation
        Using db As OleDbConnection = New OleDbConnection(strConnectionStringDB)
            db.Open()
            ' Table names are concatenated into the query inside brackets so names with spaces
            ' still parse.
            Dim adapter As OleDbDataAdapter = New OleDbDataAdapter("Select * from [" & gstrparentTableName & "]", db)
            adapter.Fill(dtList)

            dtGetMembership = New OleDbDataAdapter("Select * from [" & gstrTableName & "]", db)

            dtGetMembership.Fill(dtReport)

            If dtList.Rows.Count > 0 Then
                DirectoryHelpers.WriteToLog(0, "Collected List of Group Data Report count of " & dtList.Rows.Count, "Azure Report collection", "List of Group Data")
                For intCount As Integer = 0 To dtList.Rows.Count - 1

                    ' The new row goes in at intCount, ahead of any rows an earlier run stored,
                    ' so Rows(intCount) is the row just added.
                    dtReport.Rows.InsertAt(dtReport.NewRow(), intCount)
                    If IsScheduleTask = False Then
                        objStatusUpdater.ReportProgress(Caption, "Collecting report or " & dtList.Rows(intCount)("DisplayName") & "...", 0)
                    End If
                    dtReport.Rows(intCount)("Name") = dtList.Rows(intCount)("DisplayName")
                    dtReport.Rows(intCount)("E-Mail Address") = dtList.Rows(intCount)("EmailAddress")
                    dtReport.Rows(intCount)("Group Type") = dtList.Rows(intCount)("GroupType")
                    ' DBNull is copied unchanged; calling Replace on it would fail.
                    If IsDBNull(dtList.Rows(intCount)("Members")) Then
                        dtReport.Rows(intCount)("Members") = dtList.Rows(intCount)("Members")
                    Else
                        strMembership = dtList.Rows(intCount)("Members")
                        ' A stored value of "Ann||Bob" becomes "Ann, Bob" in the report.
                        strMembership = strMembership.Replace("||", ", ")
                        dtReport.Rows(intCount)("Members") = strMembership
                    End If
                    dtReport.Rows(intCount)("Validation Status") = dtList.Rows(intCount)("ValidationStatus")
                    dtReport.Rows(intCount)("Description") = dtList.Rows(intCount)("Description")
                Next
            End If
            ' The builder derives the INSERT from the adapter's select. Only the rows added above
            ' are new, so Update only inserts.
            Dim command As OleDbCommandBuilder = New OleDbCommandBuilder(dtGetMembership)
            ' Brackets are needed because report columns such as "E-Mail Address" contain a space
            ' and a hyphen.
            command.QuotePrefix = "["
            command.QuoteSuffix = "]"
            dtGetMembership.Update(dtReport)
            db.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Runs Get-Group in the remote Exchange session and replaces the contents of TableName with
    ''' one row per group. The Members property is flattened to a "||"-joined string on the way.
    ''' </summary>
    Private Sub FetchGroupDetail(ByVal TableName As String)

        Dim caption As String = "Collecting User Report..."
        If IsScheduleTask = False Then
            objStatusUpdater.ReportProgress(caption, "Preparing to collect report...", 0)
        End If

        Dim dt As DataTable = New DataTable
        Dim strDatabaseLocation As String
        strDatabaseLocation = Nothing
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder
        Dim strMembers As String = Nothing

        If ValidateInput() Then
            ' The wait cursor is reset after the Try block, whether or not the password was found
            ' or the fetch failed.
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            Dim connProfileName As String

            connProfileName = gstrUsername
            Dim password As String = Nothing
            password = ARKADCollectionCOM.Support.ProfileManagerBase.GetPasswordForProfile(gstrUsername)
            ARKADCollectionCOM.Support.ProfileManagerBase.GetProfiles()
            If String.IsNullOrEmpty(password) Then
                gstrFaultStage = "ARKAD cannot find user credential in Credential Manager."
                DirectoryHelpers.WriteToLog(0, gstrFaultStage, strReportType, "Group")
            Else

                Dim pwd = New System.Security.SecureString()

                For Each c As Char In password
                    pwd.AppendChar(c)
                Next

                Dim credentials = New PSCredential(connProfileName, pwd)
                Dim connectionInfo = New Runspaces.WSManConnectionInfo(New Uri("https://outlook.office365.com/powershell-liveid/"), "http://schemas.microsoft.com/powershell/Microsoft.Exchange", credentials)
                connectionInfo.AuthenticationMechanism = AuthenticationMechanism.Basic

                connectionInfo.ProxyAccessType = Remoting.ProxyAccessType.IEConfig
                connectionInfo.SkipRevocationCheck = True
                connectionInfo.SkipCACheck = False
                connectionInfo.SkipCNCheck = False
                connectionInfo.MaximumConnectionRedirectionCount = 4
                connectionInfo.OpenTimeout = 50000
                connectionInfo.OperationTimeout = 50000

                Dim runSpace = RunspaceFactory.CreateRunspace(connectionInfo)
                Dim powerShell As PowerShell = Nothing

                Try

                    ' Unlike Group, this opens the remote WSMan runspace itself and runs Get-Group
                    ' there.
                    runSpace.Open()
                    powerShell = System.Management.Automation.PowerShell.Create()
                    Dim script As PSCommand = New PSCommand
                    script.AddCommand("Get-Group")
                    ' ResultSize Unlimited lifts the cmdlet's default result cap.
                    script.AddParameter("ResultSize", "Unlimited")
                    powerShell.Commands = script
                    powerShell.Runspace = runSpace
                    DirectoryHelpers.WriteToLog(0, "Invoking Powershell", "Azure Report collection", "Group")

                    Dim results As Collection(Of PSObject) = powerShell.Invoke()
                    ' The results are already held as PSObjects, so the session is closed before
                    ' any table work. The nulls keep the Finally block from closing it again.
                    runSpace.Close()
                    runSpace.Dispose()
                    runSpace = Nothing
                    powerShell.Dispose()
                    powerShell = Nothing

                    credentials = Nothing
                    Dim intRowCount As Integer = 0
                    Dim ObjOwnerDisplayName As List(Of String) = New List(Of String)
                    If results.Count > 0 Then
                        DirectoryHelpers.WriteToLog(0, "Collected Group Report count of " & results.Count, "Azure Report collection", "Group")
                        For Each result In results
                            For Each column As PSPropertyInfo In result.Properties

                                If dt.Columns.Contains(column.Name) = True Then
                                    Continue For
                                End If
                                ObjOwnerDisplayName.Add(column.Name)
                                dt.Columns.Add(column.Name)
                            Next
                        Next

                        ' As in Group, called when dt has its columns but no rows.
                        StoreReportintoDatabase(TenantName, TableName, dt)

                        For Each result In results
                            dt.Rows.Add()
                            For Each column As PSPropertyInfo In result.Properties
                                ' Progress here uses the Name property, not DisplayName.
                                If column.Name = "Name" Then
                                    If IsScheduleTask = False Then
                                        objStatusUpdater.ReportProgress(caption, "Collecting report for """ & column.Value & """", 0)
                                    End If

                                End If

                                ' Members arrives as a PSObject wrapping an ArrayList. Any other
                                ' type makes the casts throw, which is caught and logged, and the
                                ' table is then left untouched.
                                If column.Name = "Members" Then
                                    Dim m As PSObject = DirectCast(column.Value, PSObject)
                                    Dim members As ArrayList = DirectCast(m.BaseObject, ArrayList)

                                    If members.Count > 0 Then
                                        For i As Integer = 0 To members.Count - 1
                                            ' Members "a" and "b" give "a||b||", then "a||b" after
                                            ' TrimEnd.
                                            sb.Append(members(i) & "||")
                                        Next

                                        strMembers = sb.ToString
                                        sb.Clear()
                                        strMembers = strMembers.TrimEnd("|"c)
                                    End If
                                    ' The joined string replaces the property value so the generic
                                    ' assignment below stores text, not the list. With an empty
                                    ' list strMembers is still Nothing, so Nothing is written.
                                    column.Value = strMembers
                                    ' Reset so the next group cannot inherit this group's member
                                    ' string.
                                    strMembers = Nothing
                                End If

                                dt.Rows(intRowCount).Item(column.Name) = column.Value
                            Next
                            intRowCount = intRowCount + 1
                        Next
                    End If
                    If IsScheduleTask = False Then
                        objStatusUpdater.ReportProgress(caption, "Preparing to display group report...", 0)
                    End If

                    GetDataBaseLocation(strDatabaseLocation)
                    ' Clears TableName before inserting, so each run replaces the previous data.
                    DirectoryHelpers.DeleteTableRows(TableName, strDatabaseLocation, "")
                    InsertintoTables(TableName, dt)

                Catch exception As Exception
                    DirectoryHelpers.WriteToLog(0, exception.Message, strReportType, "Group")
                Finally
                    dt = Nothing
                    If Not runSpace Is Nothing Then
                        runSpace.Close()
                        runSpace.Dispose()
                        runSpace = Nothing
                    End If

                    If Not powerShell Is Nothing Then
                        powerShell.Dispose()
                        powerShell = Nothing
                    End If
                    credentials = Nothing
                End Try
            End If
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End If

    End Sub

    ''' <summary>
    ''' Fills tblGroupCreatedDate from Get-Group when the table is missing or BlnRefresh is True;
    ''' otherwise it reuses the stored rows. It then builds the recently-created report for the
    ''' resolved date range.
    ''' </summary>
    Public Sub collectListofRecentlyCreatedGroups(ByVal DaySelection As String, ByVal StartDate As Date, ByVal EndDate As Date)
        Dim strTableName As String
        Dim Caption As String = "Collecting Group Report..."

        If IsScheduleTask = False Then
            objStatusUpdater.ReportProgress(Caption, "Preparing to collect report...", 0)
        End If

        strTableName = "tblGroupCreatedDate"

        Dim strDatabaseLocation As String = Nothing
        GetDataBaseLocation(strDatabaseLocation)
        If ARKADCollectionCOM.Support.Common.TableExists(strDatabaseLocation, strTableName) Then

            If BlnRefresh = True Then
                ' On refresh the table is dropped before fetching, so FetchGroupDetail writes into
                ' a new table.
                DeleteTable(strTableName)
                Call FetchGroupDetail(strTableName)
            End If
        Else
            Call FetchGroupDetail(strTableName)
        End If
        ' FromDate and ToDate are passed to GetFromDateandToDate with DaySelection and then handed
        ' to RecentlyCreatedDateGroupReport, whether or not a fetch happened.
        GetFromDateandToDate(DaySelection, FromDate, ToDate)
        RecentlyCreatedDateGroupReport(FromDate, ToDate, strTableName)
        If IsScheduleTask = False Then
            objStatusUpdater.ReportProgress(Caption, "Preparing to display group report...", 0)
        End If

    End Sub

    ''' <summary>
    ''' Like CollectListofGroupsData, but it copies only the source groups whose Members field is
    ''' null. It carries Object ID instead of Members, giving a report of groups with no collected
    ''' members.
    ''' </summary>
    Public Sub GetMsolGroupMemebers()
        Dim strMembership As String = Nothing
        Dim strConnectionStringDB As String = Nothing
        Dim dtList As DataTable
        Dim dtReport As DataTable
        Dim dtGetMembership As OleDbDataAdapter
        Dim strDatabaseLocation As String = Nothing
        dtList = New DataTable
        dtReport = New DataTable
        dtGetMembership = New OleDbDataAdapter
        GetDataBaseLocation(strDatabaseLocation)
        strConnectionStringDB = AzureConnectionDB & strDatabaseLocation
        Using db As OleDbConnection = New OleDbConnection(strConnectionStringDB)
            db.Open()
            ' Only groups for which Group stored no member names are read.
            Dim adapter As OleDbDataAdapter = New OleDbDataAdapter("Select * from [" & gstrparentTableName & "] where [Members] is null", db)
            adapter.Fill(dtList)

            dtGetMembership = New OleDbDataAdapter("Select * from [" & gstrTableName & "]", db)

            dtGetMembership.Fill(dtReport)

            If dtList.Rows.Count > 0 Then
                DirectoryHelpers.WriteToLog(0, "Collected List of Group Data Report count of " & dtList.Rows.Count, "Azure Report collection", "List of Group Data")
                For intCount As Integer = 0 To dtList.Rows.Count - 1

                    ' As in CollectListofGroupsData, Rows(intCount) is the row just added.
                    dtReport.Rows.InsertAt(dtReport.NewRow(), intCount)
                    dtReport.Rows(intCount)("Name") = dtList.Rows(intCount)("DisplayName")
                    dtReport.Rows(intCount)("E-Mail Address") = dtList.Rows(intCount)("EmailAddress")
                    dtReport.Rows(intCount)("Description") = dtList.Rows(intCount)("Description")
                    dtReport.Rows(intCount)("Group Type") = dtList.Rows(intCount)("GroupType")
                    dtReport.Rows(intCount)("Object ID") = dtList.Rows(intCount)("ObjectID")
                    dtReport.Rows(intCount)("Validation Status") = dtList.Rows(intCount)("ValidationStatus")
                Next
            End If
            ' Brackets quote column names with spaces. Only the rows added above are new, so only
            ' INSERTs are generated.
            Dim command As OleDbCommandBuilder = New OleDbCommandBuilder(dtGetMembership)
            command.QuotePrefix = "["
            command.QuoteSuffix = "]"
            dtGetMembership.Update(dtReport)
            db.Close()
        End Using
    End Sub

End Class
