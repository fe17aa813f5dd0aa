' Collects Azure AD tenant company information in two stages, both within the partial
' AzureReportCollection class. TenantInformation signs in with the MSOnline module in a local
' PowerShell runspace and runs Get-MsolCompanyInformation. It flattens each returned object into a
' DataTable whose columns are the property names, then stores that table under
' SelectedReportParentTableName and gstrTableName. CollectCompanyInformations reads raw rows from
' gstrparentTableName over OLE DB and copies chosen fields into readable columns of gstrTableName.
' Both stages share class state: the cancel flag mblnCancelReport, the IsScheduleTask switch that
' turns progress reporting off, the table-name globals, and the database location filled by
' GetDataBaseLocation.
Imports ARKADCollectionCOM.Support
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Text
Imports System.Security
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports Microsoft.VisualBasic.FileIO
Imports ARKADCollectionCOM.AzureReportStructure
Partial Public Class AzureReportCollection

#Region " Variables "
    Dim AzureserviceUserName As String
    Dim isCancelled As Boolean
    Dim TenantTable As String
    Dim ReportTableName As String
    Dim Statusmessage As String
    Dim AzureReportName As String
#End Region

#Region " Functions "
#Region " Company Information "
    ''' <summary>
    ''' Runs Get-MsolCompanyInformation and writes the result to SelectedReportParentTableName and
    ''' gstrTableName. False is returned only on cancellation. A missing credential or any
    ''' exception is logged, and the function still returns True.
    ''' </summary>
    Public Function TenantInformation() As Boolean
        Dim isSuccess = True
        Dim stSection As String = "Collecting Company Information..."
        ' Progress goes to objStatusUpdater only for interactive runs. When IsScheduleTask is
        ' True, no status call is made anywhere in this method.
        If IsScheduleTask = False Then
            objStatusUpdater.ReportProgress(stSection, "Preparing to collect report...", 0)
        End If

        Dim dtTenantTable As New DataTable()
        Dim Azurecon As String = Nothing
        ' Row cursor for the fill pass. It starts at 0 and rises by one per returned object, so
        ' Rows(intCntTenantInfo) is always the row just added to the empty table.
        Dim intCntTenantInfo = 0

        ' If ValidateInput fails, nothing is collected and the function falls through to return
        ' True, the same as on success.
        If ValidateInput() Then
            ' This check returns before any runspace or credential exists, so the Finally block
            ' below is not involved yet.
            If mblnCancelReport Then
                isSuccess = False
                Return isSuccess
            End If
            Cursor.Current = Cursors.WaitCursor
            Dim objUName As String = gstrUsername
            Dim ObjPasswd As String = Nothing
            ' The stored password is looked up by gstrUsername. Only an empty or Nothing result is
            ' treated as a missing credential.
            ObjPasswd = ProfileManagerBase.GetPasswordForProfile(gstrUsername)

            ProfileManagerBase.GetProfiles()
            If String.IsNullOrEmpty(ObjPasswd) Then
                gstrFaultStage = "EVRENO cannot find user credential in Credential Manager."
                DirectoryHelpers.WriteToLog(0, gstrFaultStage, strReportType, "User")
            Else
                Dim userName As String = Nothing
                Dim password As SecureString = New SecureString()
                ' PSCredential accepts the password only as a SecureString, so the plain string is
                ' copied into one character at a time.
                For Each c As Char In ObjPasswd
                    password.AppendChar(c)
                Next
                Dim credential As PSCredential = New PSCredential(objUName, password)
                ' This remote endpoint and these settings belong to the runspace that is discarded
                ' inside the Try below. Only the credential is carried over to the local runspace.
                Dim connectionInfo As WSManConnectionInfo = New WSManConnectionInfo(New Uri("https://outlook.office365.com/powershell-liveid/"), "http://schemas.microsoft.com/powershell/Microsoft.Exchange", credential)
                ' Get tenant Informations
                connectionInfo.AuthenticationMechanism = AuthenticationMechanism.Basic
                connectionInfo.ProxyAccessType = Remoting.ProxyAccessType.IEConfig
                connectionInfo.SkipRevocationCheck = False
                connectionInfo.SkipCACheck = False
                connectionInfo.SkipCNCheck = False
                connectionInfo.MaximumConnectionRedirectionCount = 4
                ' Both timeouts are in milliseconds, so 50000 gives 50 seconds for opening and for
                ' each operation.
                connectionInfo.OpenTimeout = 50000
                connectionInfo.OperationTimeout = 50000
                Dim runSpace As Runspace = RunspaceFactory.CreateRunspace(connectionInfo)
                Dim targetPowerShell As PowerShell = Nothing
                Try
                    If IsScheduleTask = False Then
                        objStatusUpdater.ReportProgress(stSection, "Establishing connection with Azure AD...", 0)
                    End If
                    Dim sessionState As InitialSessionState = InitialSessionState.CreateDefault()
                    sessionState.ImportPSModule(New String() {"MSOnline"})
                    ' This disposes and replaces the runspace built from connectionInfo. The one actually
                    ' opened is local, with the MSOnline module imported. Connect-MsolService then
                    ' signs in inside it using the same credential.
                    runSpace.Dispose()
                    runSpace = RunspaceFactory.CreateRunspace(sessionState)
                    runSpace.Open()
                    ' Any Return inside the Try still runs the Finally block, which closes and
                    ' disposes the open runspace.
                    If mblnCancelReport Then
                        isSuccess = False
                        Return isSuccess
                    End If
                    'Adding Connect-MsolService
                    targetPowerShell = PowerShell.Create()
                    Dim command1 As PSCommand = New PSCommand()
                    ' Connect-MsolService has to run first in the same runspace. The authenticated
                    ' session it sets up is what lets Get-MsolCompanyInformation succeed
                    ' afterwards. Its own output is discarded.
                    command1.AddCommand("Connect-MsolService")
                    command1.AddParameter("Credential", credential)
                    targetPowerShell.Commands = command1
                    targetPowerShell.Runspace = runSpace
                    targetPowerShell.Invoke()
                    If mblnCancelReport Then
                        isSuccess = False
                        Return isSuccess
                    End If
                    'Adding Get-MsolCompanyInformation
                    Dim command2 As PSCommand = New PSCommand()
                    command2.AddCommand("Get-MsolCompanyInformation")
                    ' Assigning a new PSCommand replaces command1, so this Invoke runs only
                    ' Get-MsolCompanyInformation on the same PowerShell instance.
                    targetPowerShell.Commands = command2
                    targetPowerShell.Runspace = runSpace
                    DirectoryHelpers.WriteToLog(0, "Invoking Powershell", "Azure Report collection", "Tenant Information")
                    Dim psObjects As System.Collections.ObjectModel.Collection(Of PSObject) = targetPowerShell.Invoke()

                    If mblnCancelReport Then
                        isSuccess = False
                        Return isSuccess
                    End If
                    ' Everything is released as soon as the results are in hand. Setting the
                    ' references to Nothing makes the Finally checks skip them on the normal path,
                    ' but they still clean up after an exception or cancellation that happens
                    ' earlier.
                    runSpace.Close()
                    runSpace.Dispose()
                    runSpace = Nothing
                    targetPowerShell.Dispose()
                    targetPowerShell = Nothing
                    credential = Nothing

                    Dim lstHeaders As New List(Of String)
                    ' A Nothing result skips both passes and the parent-table insert. The insert
                    ' into gstrTableName after this block still runs, with a table that has no
                    ' columns.
                    If Not psObjects Is Nothing Then
                        If psObjects.Count > 0 Then
                            DirectoryHelpers.WriteToLog(0, "Collected Tenant Information Report count of " + psObjects.Count.ToString, "Azure Report collection", "Tenant Information")
                            If IsScheduleTask = False Then
                                objStatusUpdater.ReportProgress(stSection, "Collecting Tenant Information...", 0)
                            End If
                            ' First pass: the columns are the union of property names across all
                            ' returned objects. For example, if object A has X and Y and object B
                            ' has Y and Z, the columns are X, Y, Z, and cells for a property an
                            ' object lacks stay DBNull.
                            For Each pObj As PSObject In psObjects
                                For Each prop As PSPropertyInfo In pObj.Properties
                                    If mblnCancelReport Then
                                        isSuccess = False
                                        Return isSuccess
                                    End If
                                    ' Columns.Add throws on a duplicate name, so names already
                                    ' added by an earlier object are skipped. Columns are created
                                    ' with the default String data type.
                                    If dtTenantTable.Columns.Contains(prop.Name) Then
                                        Continue For
                                    End If
                                    lstHeaders.Add(prop.Name)
                                    dtTenantTable.Columns.Add(prop.Name)
                                Next prop
                            Next pObj
                            ' StoreReportintoDatabase receives the table after its columns exist
                            ' but before any rows are added.
                            StoreReportintoDatabase(TenantName, SelectedReportParentTableName, dtTenantTable)
                            If mblnCancelReport Then
                                isSuccess = False
                                Return isSuccess
                            End If
                            ' Second pass: one new row per object, filled property by property.
                            ' This pass depends on the first, because every property name is
                            ' already a column.
                            For Each pObj As PSObject In psObjects

                                dtTenantTable.Rows.Add()
                                For Each prop As PSPropertyInfo In pObj.Properties
                                    If mblnCancelReport Then
                                        isSuccess = False
                                        Return isSuccess
                                    End If
                                    ' DisplayName only triggers a progress message here. Its value
                                    ' is still stored by the final Else branch, since it is not
                                    ' one of the special cases below.
                                    If prop.Name = "DisplayName" Then
                                        If IsScheduleTask = False Then
                                            objStatusUpdater.ReportProgress(stSection, "Collecting Tenant Information for " & prop.Value & "...", 0)
                                        End If
                                    End If
                                    If prop.Name = "AuthorizedServiceInstances" Then
                                        ' The cast expects a List(Of String). A value of another
                                        ' type throws here, and the Catch below logs it with the
                                        ' function still returning True.
                                        Dim authoredServiceInstance As List(Of String) = CType(prop.Value, List(Of String))
                                        Dim serviceInstances As String = Nothing
                                        If authoredServiceInstance.Count > 0 Then
                                            Dim sbId As New StringBuilder()
                                            ' Items are joined with "||" and the trailing
                                            ' separator is trimmed off. For example, {"a", "b"}
                                            ' gives "a||b||", then "a||b". An empty list leaves
                                            ' the value as Nothing.
                                            For i = 0 To authoredServiceInstance.Count - 1
                                                sbId.Append(authoredServiceInstance(i) + "||")
                                            Next
                                            serviceInstances = sbId.ToString()
                                            sbId.Clear()
                                            serviceInstances = serviceInstances.TrimEnd(New Char() {"|"c})
                                        End If
                                        dtTenantTable.Rows(intCntTenantInfo)(prop.Name) = serviceInstances
                                    ElseIf prop.Name = "AuthorizedServices" Then
                                        Dim AuthorizedServices As String = Nothing
                                        ' The whole PSObject is handed over along with the
                                        ' property name, rather than prop.Value. The string
                                        ' returned by Common.GetAdministrationResource is stored
                                        ' as is.
                                        AuthorizedServices = Common.GetAdministrationResource("AuthorizedServices", pObj)
                                        dtTenantTable.Rows(intCntTenantInfo)(prop.Name) = AuthorizedServices
                                    ElseIf prop.Name = "CompanyTags" Then
                                        ' Company tags use the same "||" join as the lists above.
                                        ' For example, a single tag "t1" becomes "t1||" and is
                                        ' trimmed to "t1".
                                        Dim companyTags As List(Of String) = CType(prop.Value, List(Of String))
                                        Dim companyTagId As String = Nothing
                                        If companyTags.Count > 0 Then
                                            Dim sbCTI As New StringBuilder()
                                            For i As Integer = 0 To companyTags.Count - 1
                                                sbCTI.Append(companyTags(i) + "||")
                                            Next
                                            companyTagId = sbCTI.ToString()
                                            sbCTI.Clear()
                                            companyTagId = companyTagId.TrimEnd(New Char() {"|"c})
                                        End If
                                        dtTenantTable.Rows(intCntTenantInfo)(prop.Name) = companyTagId

                                    ElseIf prop.Name = "ServiceInformation" Then
                                        Dim ServiceInformation As String = Nothing
                                        ' Same approach as AuthorizedServices: the formatting is
                                        ' delegated to Common.GetAdministrationResource with the
                                        ' full object.
                                        ServiceInformation = Common.GetAdministrationResource("ServiceInformation", pObj)
                                        dtTenantTable.Rows(intCntTenantInfo)(prop.Name) = ServiceInformation
                                    ElseIf prop.Name = "ServiceInstanceInformation" Then
                                        Dim ServiceInstanceInformation As String = Nothing
                                        ServiceInstanceInformation = Common.GetAdministrationResource("ServiceInstanceInformation", pObj)
                                        dtTenantTable.Rows(intCntTenantInfo)(prop.Name) = ServiceInstanceInformation
                                    ElseIf prop.Name = "SecurityComplianceNotificationEmails" Then
                                        ' Security compliance notification emails are joined with
                                        ' "||". CollectCompanyInformations does not read this
                                        ' column.
                                        Dim secCompnotifEmails As List(Of String) = CType(prop.Value, List(Of String))
                                        Dim secCompnotifEmail As String = Nothing
                                        If secCompnotifEmails.Count > 0 Then
                                            Dim sbScn As New StringBuilder()
                                            For i As Integer = 0 To secCompnotifEmails.Count - 1
                                                sbScn.Append(secCompnotifEmails(i) + "||")
                                            Next
                                            secCompnotifEmail = sbScn.ToString()
                                            sbScn.Clear()
                                            secCompnotifEmail = secCompnotifEmail.TrimEnd(New Char() {"|"c})
                                        End If
                                        dtTenantTable.Rows(intCntTenantInfo)(prop.Name) = secCompnotifEmail
                                    ElseIf prop.Name = "MarketingNotificationEmails" Then
                                        Dim marketNotifEmails As List(Of String) = CType(prop.Value, List(Of String))
                                        Dim marketNotifEmail As String = Nothing
                                        If marketNotifEmails.Count > 0 Then
                                            Dim sb As New StringBuilder()
                                            For i As Integer = 0 To marketNotifEmails.Count - 1
                                                sb.Append(marketNotifEmails(i) + "||")
                                            Next
                                            marketNotifEmail = sb.ToString()
                                            sb.Clear()
                                            marketNotifEmail = marketNotifEmail.TrimEnd(New Char() {"|"c})
                                        End If
                                        dtTenantTable.Rows(intCntTenantInfo)(prop.Name) = marketNotifEmail
                                    ElseIf prop.Name = "TechnicalNotificationEmails" Then
                                        ' Technical notification emails are joined with "||".
                                        ' CollectCompanyInformations later turns that separator
                                        ' into ", " for display.
                                        Dim techNotifEmails As List(Of String) = CType(prop.Value, List(Of String))
                                        Dim technotifEmail As String = Nothing
                                        If techNotifEmails.Count > 0 Then
                                            Dim sb As New StringBuilder()
                                            For i As Integer = 0 To techNotifEmails.Count - 1
                                                sb.Append(techNotifEmails(i) + "||")
                                            Next
                                            technotifEmail = sb.ToString()
                                            sb.Clear()
                                            technotifEmail = technotifEmail.TrimEnd(New Char() {"|"c})
                                        End If
                                        dtTenantTable.Rows(intCntTenantInfo)(prop.Name) = technotifEmail
                                    ElseIf prop.Name = "SecurityComplianceNotificationPhones" Then
                                        ' Same join for security compliance phones. For example,
                                        ' {"1", "2", "3"} is stored as "1||2||3".
                                        Dim secCompnotifPhones As List(Of String) = CType(prop.Value, List(Of String))
                                        Dim secCompnotifPhone As String = Nothing
                                        If secCompnotifPhones.Count > 0 Then
                                            Dim sbSC As New StringBuilder()
                                            For i As Integer = 0 To secCompnotifPhones.Count - 1
                                                sbSC.Append(secCompnotifPhones(i) + "||")
                                            Next
                                            secCompnotifPhone = sbSC.ToString()
                                            sbSC.Clear()
                                            secCompnotifPhone = secCompnotifPhone.TrimEnd(New Char() {"|"c})
                                        End If
                                        dtTenantTable.Rows(intCntTenantInfo)(prop.Name) = secCompnotifPhone
                                    Else
                                        ' Every other property is stored directly. Because the
                                        ' columns are typed String, the value is kept in the
                                        ' cell's string column.
                                        dtTenantTable.Rows(intCntTenantInfo)(prop.Name) = prop.Value
                                    End If

                                Next prop
                                ' Advancing only after all properties are written keeps the cursor
                                ' lined up with the row added at the top of this iteration.
                                intCntTenantInfo = intCntTenantInfo + 1
                            Next pObj
                        End If
                        ' When the collection is empty, this still runs. The parent table is
                        ' passed to DeleteTableRows, and an empty table is then inserted.
                        If mblnCancelReport Then
                            isSuccess = False
                            Return isSuccess
                        End If
                        ' Azurecon is used by DeleteTableRows only after GetDataBaseLocation has been called
                        ' with it. The parent table is passed to DeleteTableRows before the insert.
                        Call GetDataBaseLocation(Azurecon)
                        DirectoryHelpers.DeleteTableRows(SelectedReportParentTableName, Azurecon, "")
                        InsertintoTables(SelectedReportParentTableName, dtTenantTable)

                    End If
                    ' This insert sits outside the Nothing check, so gstrTableName is written
                    ' whenever no exception occurred. In that case it receives the same table as
                    ' the parent table.
                    InsertintoTables(gstrTableName, dtTenantTable)
                Catch ex As Exception
                    ' The exception message is logged and swallowed. isSuccess is never set False
                    ' here, so the caller sees success.
                    DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "Tenant Information")
                Finally
                    ' Setting this to Nothing only drops the local reference. Any table already
                    ' handed to the insert calls is not affected by this method.
                    dtTenantTable = Nothing
                    If runSpace IsNot Nothing Then
                        runSpace.Close()
                        runSpace.Dispose()
                        runSpace = Nothing
                    End If
                    If targetPowerShell IsNot Nothing Then
                        targetPowerShell.Dispose()
                        targetPowerShell = Nothing
                    End If
                    credential = Nothing
                End Try
            End If
        End If
        Return isSuccess
    End Function

#End Region

#Region " Collecting Company Information Report "

    ''' <summary>
    ''' Reads the raw rows saved in gstrparentTableName and copies selected columns into
    ''' gstrTableName under readable column names. The first table's raw property names must all
    ''' exist as columns. A missing one throws, and the Catch logs it before Update runs, so nothing
    ''' is written.
    ''' </summary>
    Public Sub CollectCompanyInformations()
        ' Runs independently of TenantInformation. It only needs gstrparentTableName to already
        ' hold raw rows and gstrTableName to have the readable columns used below.
        Dim stSection As String = "Collecting Company Information Report..."
        If IsScheduleTask = False Then
            objStatusUpdater.ReportProgress(stSection, "Preparing to collect report...", 0)
        End If

        Dim strConnString As String = Nothing
        Dim Azurecon As String = Nothing

        Dim dt As New DataTable()
        Dim dtTenantTable As New DataTable()

        Dim oleDBDataAdp As New OleDbDataAdapter()


        ' GetDataBaseLocation fills Azurecon, which is appended to AzureConnectionDB to form the
        ' full OLE DB connection string.
        GetDataBaseLocation(Azurecon)
        strConnString = AzureConnectionDB + Azurecon
        Try
            Using conn = New OleDbConnection(strConnString)
                conn.Open()
                ' Table names are taken from globals and wrapped in brackets, so names containing
                ' spaces are accepted as identifiers.
                Dim adp As New OleDbDataAdapter("Select * from [" & gstrparentTableName & "]", conn)
                adp.Fill(dt)
                ' This adapter replaces the one created above. Its SelectCommand is what the
                ' command builder later uses to generate the INSERT statements for Update.
                oleDBDataAdp = New OleDbDataAdapter("Select * from [" & gstrTableName & "]", conn)
                oleDBDataAdp.Fill(dtTenantTable)
                ' With no raw rows the loop is skipped. Update then finds no added rows and writes
                ' nothing.
                If dt.Rows.Count > 0 Then
                    DirectoryHelpers.WriteToLog(0, "Collected Comapny Information Report count of " + dt.Rows.Count.ToString, "Azure Report collection", "Comapny Information")
                    For bind = 0 To dt.Rows.Count - 1
                        ' The DisplayName null check only guards the progress message. The copy
                        ' below runs either way.
                        If Not (IsDBNull(dt.Rows(bind).Item("DisplayName"))) Then
                            If IsScheduleTask = False Then
                                objStatusUpdater.ReportProgress(stSection, "Collecting report for " & dt.Rows(bind).Item("DisplayName") & "...", 0)
                            End If
                        End If
                        ' Exit For ends the copy, but Update still runs afterwards, so rows added
                        ' before cancellation are written.
                        If mblnCancelReport Then
                            Exit For
                        End If
                        ' The new row goes in at bind, ahead of any rows an earlier run stored,
                        ' so Rows(bind) is the row just added.
                        dtTenantTable.Rows.InsertAt(dtTenantTable.NewRow(), bind)
                        ' Each readable column name on the left must exist in gstrTableName's
                        ' schema, and each raw name on the right in gstrparentTableName's. A
                        ' missing name throws and lands in the Catch.
                        dtTenantTable.Rows(bind).Item("Display Name") = dt.Rows(bind).Item("DisplayName")
                        dtTenantTable.Rows(bind).Item("Company Type") = dt.Rows(bind).Item("CompanyType")
                        dtTenantTable.Rows(bind).Item("Initial Domain") = dt.Rows(bind).Item("InitialDomain")
                        dtTenantTable.Rows(bind).Item("DAP Enabled") = dt.Rows(bind).Item("DapEnabled")
                        ' Example: "a@x||b@y" becomes "a@x, b@y". A DBNull source stores Nothing,
                        ' so the cell is left empty.
                        If Not (IsDBNull(dt.Rows(bind).Item("TechnicalNotificationEmails"))) Then
                            Dim technotifEmailCT As String = Nothing
                            technotifEmailCT = CStr(dt.Rows(bind).Item("TechnicalNotificationEmails"))
                            If technotifEmailCT.Contains("||") Then
                                technotifEmailCT = technotifEmailCT.Replace("||", ", ")
                            End If
                            dtTenantTable.Rows(bind).Item("Technical Notification Email") = technotifEmailCT
                        Else
                            dtTenantTable.Rows(bind).Item("Technical Notification Email") = Nothing
                        End If
                        dtTenantTable.Rows(bind).Item("Telephone Number") = dt.Rows(bind).Item("TelephoneNumber")

                        dtTenantTable.Rows(bind).Item("Directory Sync Enabled") = dt.Rows(bind).Item("DirectorySynchronizationEnabled")
                        dtTenantTable.Rows(bind).Item("Directory Sync Status") = dt.Rows(bind).Item("DirectorySynchronizationStatus")
                        dtTenantTable.Rows(bind).Item("Allow ADHOC Subscription") = dt.Rows(bind).Item("AllowAdHocSubscriptions")

                        dtTenantTable.Rows(bind).Item("Allow Email Verified User") = dt.Rows(bind).Item("AllowEmailVerifiedUsers")

                        dtTenantTable.Rows(bind).Item("Preferred Language") = dt.Rows(bind).Item("PreferredLanguage")
                        dtTenantTable.Rows(bind).Item("Street") = dt.Rows(bind).Item("Street")
                        dtTenantTable.Rows(bind).Item("City") = dt.Rows(bind).Item("City")
                        dtTenantTable.Rows(bind).Item("Country") = dt.Rows(bind).Item("Country")
                        dtTenantTable.Rows(bind).Item("State") = dt.Rows(bind).Item("State")


                        ' The last four columns copy the tenant-wide user permission flags one to
                        ' one. Only the column names change.
                        dtTenantTable.Rows(bind).Item("Users Permission To Create Group Enabled") = dt.Rows(bind).Item("UsersPermissionToCreateGroupsEnabled")
                        dtTenantTable.Rows(bind).Item("User Permission to Create LOB Apps Enabled") = dt.Rows(bind).Item("UsersPermissionToCreateLOBAppsEnabled")
                        dtTenantTable.Rows(bind).Item("Users Permission To Read Other Users Enabled") = dt.Rows(bind).Item("UsersPermissionToReadOtherUsersEnabled")
                        dtTenantTable.Rows(bind).Item("Users Permission To User Consent To App Enabled") = dt.Rows(bind).Item("UsersPermissionToUserConsentToAppEnabled")

                    Next bind
                End If
                ' The builder generates INSERT, UPDATE and DELETE commands from the adapter's
                ' SELECT. Brackets are set as quote characters because target columns such as
                ' "Display Name" contain spaces.
                Dim cbGA As New OleDbCommandBuilder(oleDBDataAdp)
                cbGA.QuotePrefix = "["
                cbGA.QuoteSuffix = "]"
                ' Rows added with NewRow and InsertAt are in the Added state, so Update issues one
                ' INSERT each. Rows filled from the table earlier stay Unchanged and are not
                ' rewritten.
                oleDBDataAdp.Update(dtTenantTable)
                conn.Close()
            End Using
        Catch ex As Exception
            ' Any failure, such as an open or Fill error, a missing column, or an Update error, is
            ' logged and not rethrown. Rows are only written once Update has run.
            DirectoryHelpers.WriteToLog(0, ex.Message, "Azure Report Collection", "Collect comapny Information")
        End Try
    End Sub

#End Region

#End Region

End Class
