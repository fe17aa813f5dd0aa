' Collects Azure AD directory data through the MSOnline PowerShell module and stores it in report
' tables. Each collection routine looks up the stored password for UserName and opens a local
' runspace with MSOnline imported. It then runs Connect-MsolService and sends further cmdlets
' through that same runspace, copying properties of the returned objects into a DataTable. The two
' role routines write to the table named by SelectedReportTableName, while User always writes
' tblUser after deleting its rows. Progress goes to objStatusUpdater unless IsScheduleTask is set,
' and mblnCancelReport is polled between steps, so a cancel seen before the insert leaves the
' target table unwritten.
Imports System.IO
Imports System.Net.Mail

Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Management
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.DirectoryServices.ActiveDirectory
Imports System.Collections.ObjectModel

Imports System.Management.Automation
Imports System.Management.Automation.Runspaces

Imports ARKADCollectionCOM.Support


Partial Public Class AzureReportCollection
    Public SavedReport As Boolean = False

    Public IsCustomReport As Boolean = False
    Private gstrUsername As String = Nothing

    Private gstrTenantName As String = Nothing
    ''' <summary>
    ''' Receives every progress message sent by the collection routines; declared WithEvents so its
    ''' events can be handled by this class.
    ''' </summary>
    Private WithEvents objStatusUpdater As New StatusUpdater

    ''' <summary>
    ''' Cancel flag read at several points in each collection routine; once True, the routine leaves
    ''' at its next check, and its Finally blocks still release the runspace and PowerShell objects.
    ''' </summary>
    Private mblnCancelReport As Boolean

    Private gstrReportNodeName As String = Nothing
    Public IsScheduleTask As Boolean = False

    Private gstrReportNodeValue As String = Nothing
    Public NumberofDays As Integer = 0
    Public SettingsPath As String = Nothing
    Private gstrparentTableName As String = Nothing
    Private gstrTableName As String = Nothing
    Public BlnRefresh As Boolean = False
    Private gstrFaultStage As String = Nothing
    Private gstrSelectedUser As New List(Of String)
    Private gstridDaySelection As String = Nothing
    Private gdtFromDate As DateTime
    Private gdtToDate As DateTime
    ''' <summary>
    ''' Holds only the Jet OLE DB provider prefix ending in "data source =", so a database path has
    ''' to be appended before it can open a connection.
    ''' </summary>
    Public AzureConnectionDB As String = "Provider = Microsoft.jet.oledb.4.0; data source ="
    ''' <summary>
    ''' Source name passed to DirectoryHelpers.WriteToLog for the error and credential entries
    ''' written by this class.
    ''' </summary>
    Private strReportType As String = "Azure Report Collection"
    Property selectedUser() As List(Of String)
        Get
            Return gstrSelectedUser
        End Get
        Set(ByVal Value As List(Of String))
            gstrSelectedUser = Value
        End Set
    End Property
    ''' <summary>
    ''' Used by CollectListofRoles and CollectListofUsersandtheirRoles both to prepare dtFinalTable
    ''' through GetResultedTable and as the destination passed to InsertintoTables.
    ''' </summary>
    Property SelectedReportTableName() As String
        Get
            Return gstrTableName
        End Get
        Set(ByVal Value As String)
            gstrTableName = Value
        End Set
    End Property
    Property SelectedReportParentTableName() As String
        Get
            Return gstrparentTableName
        End Get
        Set(ByVal Value As String)
            gstrparentTableName = Value
        End Set
    End Property
    Property ReportNodeName() As String
        Get
            Return gstrReportNodeName

        End Get
        Set(ByVal Value As String)
            gstrReportNodeName = Value

        End Set
    End Property
    Property ReportNodeValue() As String
        Get
            Return gstrReportNodeValue

        End Get
        Set(ByVal Value As String)
            gstrReportNodeValue = Value

        End Set
    End Property
    ''' <summary>
    ''' Serves two purposes: it is the key for ProfileManagerBase.GetPasswordForProfile, and it is
    ''' the account name placed in the PSCredential given to Connect-MsolService.
    ''' </summary>
    Property UserName() As String
        Get
            Return gstrUsername

        End Get
        Set(ByVal Value As String)
            gstrUsername = Value

        End Set
    End Property
    ''' <summary>
    ''' Set to the credential-lookup message when no password is found, so callers can read the
    ''' reason after a collection routine returns early.
    ''' </summary>
    Property FaultStage() As String
        Get
            Return gstrFaultStage

        End Get
        Set(ByVal Value As String)
            gstrFaultStage = Value

        End Set
    End Property
    ''' <summary>
    ''' Passed to StoreReportintoDatabase by User along with the tblUser table.
    ''' </summary>
    Public Property TenantName() As String
        Get

            Return gstrTenantName
        End Get

        Set(ByVal value As String)
            gstrTenantName = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by the shared ActiveDirectoryConstants.gstrAppPath, so setting it on one instance
    ''' changes it for every instance.
    ''' </summary>
    Property AppPath() As String
        Get
            Return ActiveDirectoryConstants.gstrAppPath
        End Get
        Set(ByVal value As String)
            ActiveDirectoryConstants.gstrAppPath = value
        End Set
    End Property
    Public Property DaySelection() As String
        Get
            Return gstridDaySelection
        End Get
        Set(ByVal Value As String)
            gstridDaySelection = Value

        End Set
    End Property
    Public Property FromDate() As DateTime
        Get
            Return gdtFromDate
        End Get
        Set(ByVal Value As DateTime)
            gdtFromDate = Value

        End Set
    End Property
    Public Property ToDate() As DateTime
        Get
            Return gdtToDate
        End Get
        Set(ByVal Value As DateTime)
            gdtToDate = Value

        End Set
    End Property


    ''' <summary>
    ''' Fills the table named by SelectedReportTableName with one row per directory role returned by
    ''' Get-MsolRole, copying Name, ObjectID, IsSystem, IsEnabled and Description; every failure is
    ''' logged rather than thrown to the caller.
    ''' </summary>
    Public Sub CollectListofRoles()

        Dim dtFinalTable As New DataTable
        Dim i As Integer = 0
        Dim result As String = Nothing
        Dim strMessage As String = "Collecting Roles Report..."

        ' Scheduled runs skip every progress message; this check repeats before each
        ' ReportProgress call in the class.
        If IsScheduleTask = False Then

            objStatusUpdater.ReportProgress(strMessage, "Preparing to collect report...", 0)

        End If

        ' When ValidateInput returns False, nothing below runs and the method returns without a
        ' log entry of its own.
        If ValidateInput() = True Then
            Dim strUsername As String = gstrUsername
            Dim strPassword As String = Nothing
            strPassword = ProfileManagerBase.GetPasswordForProfile(gstrUsername)
            ProfileManagerBase.GetProfiles()

            Dim strErrorDescription As String

            ' A missing password stops the run before any PowerShell object is created, leaving
            ' the report table unchanged.
            If String.IsNullOrEmpty(strPassword) Then
                gstrFaultStage = "ARKAD cannot find user credential in Credential Manager."
                strErrorDescription = gstrFaultStage
                DirectoryHelpers.WriteToLog(0, strErrorDescription, strReportType, "User")
                Exit Sub
            End If

            ' dtFinalTable must come back with the Name, ObjectID, IsSystem, IsEnabled and
            ' Description columns, because the loop below writes to them by name.
            Call GetResultedTable(gstrTableName, dtFinalTable)

            Dim ss As New System.Security.SecureString()
            Dim strTempNames As String = Nothing
            ' PSCredential accepts only a SecureString, so the plain password is copied into one
            ' character by character.
            For Each c As Char In strPassword
                ss.AppendChar(c)
            Next
            Try
                Dim ObjcredCredentials As New PSCredential(strUsername, CType(ss, System.Security.SecureString))
                Dim wsmc As New WSManConnectionInfo(New Uri("https://outlook.office365.com/powershell-liveid/"), "http://schemas.microsoft.com/powershell/Microsoft.Exchange", ObjcredCredentials)
                wsmc.AuthenticationMechanism = AuthenticationMechanism.Basic
                wsmc.ProxyAccessType = Remoting.ProxyAccessType.IEConfig
                wsmc.SkipRevocationCheck = False
                wsmc.SkipCACheck = False
                wsmc.SkipCNCheck = False
                wsmc.MaximumConnectionRedirectionCount = 4
                'In milliseconds 
                wsmc.OpenTimeout = 50000
                wsmc.OperationTimeout = 50000


                Dim objExchangeRunSpace As Runspace = RunspaceFactory.CreateRunspace(wsmc)
                Dim objPSExchange As PowerShell = Nothing
                Try
                    If IsScheduleTask = False Then
                        objStatusUpdater.ReportProgress(strMessage, "Establishing connection with Azure AD...", 0)
                    End If

                    ' Connect-MsolService and Get-MsolRole belong to the MSOnline module, so it is
                    ' imported into the session state of the runspace that is actually opened.
                    Dim InitialSessionState As InitialSessionState = InitialSessionState.CreateDefault()
                    InitialSessionState.ImportPSModule(New String() {"MSOnline"})
                    objExchangeRunSpace.Dispose()
                    objExchangeRunSpace = RunspaceFactory.CreateRunspace(InitialSessionState)
                    objExchangeRunSpace.Open()

                    ' Exit Sub from inside the Try still runs the Finally below, so the opened
                    ' runspace is closed on cancel.
                    If mblnCancelReport Then
                        Exit Sub
                    End If

                    objPSExchange = PowerShell.Create
                    Dim cmdAzureConnect As New PSCommand()

                    ' The MSOnline session created by Connect-MsolService lives in
                    ' objExchangeRunSpace, so every later cmdlet is sent through the same
                    ' PowerShell object and runspace.
                    cmdAzureConnect.AddCommand("Connect-MsolService")
                    cmdAzureConnect.AddParameter("Credential", ObjcredCredentials)
                    objPSExchange.Commands = cmdAzureConnect
                    objPSExchange.Runspace = objExchangeRunSpace
                    objPSExchange.Invoke()

                    Dim cmdGetMsolRole As New PSCommand()
                    cmdGetMsolRole.AddCommand("Get-MsolRole")
                    objPSExchange.Commands = cmdGetMsolRole
                    objPSExchange.Runspace = objExchangeRunSpace
                    objPSExchange.Invoke()

                    If mblnCancelReport Then
                        Exit Sub
                    End If

                    DirectoryHelpers.WriteToLog(0, "Invoke Powershell", "Azure Report collection", "Collect List of Roles")

                    ' The returned collection holds one PSObject per role, and each row below is
                    ' filled from that object's properties.
                    Dim CltMsolRoleObj As Collection(Of PSObject) = objPSExchange.Invoke()
                    If mblnCancelReport Then
                        Exit Sub
                    End If

                    If CltMsolRoleObj IsNot Nothing Then
                        If CltMsolRoleObj.Count > 0 Then
                            DirectoryHelpers.WriteToLog(0, "Collected List of Role Report count of " & CltMsolRoleObj.Count, "Azure Report collection", "Collect List of Roles")
                            For Each row As PSObject In CltMsolRoleObj
                                If row.Properties("Name").Value IsNot Nothing AndAlso IsScheduleTask = False Then
                                    objStatusUpdater.ReportProgress(strMessage, "Collecting Report for " & Chr(34) & row.Properties("Name").Value & Chr(34), 0)
                                End If
                                If mblnCancelReport Then

                                    Exit Sub
                                End If
                                ' Rows.Item(i) addresses the row just added only because i equals
                                ' the row count, which holds when dtFinalTable has no rows on
                                ' entry; e.g. after three roles i is 3 and the fourth Rows.Add
                                ' creates index 3.
                                dtFinalTable.Rows.Add()

                                ' A missing column or a role object lacking one of these
                                ' properties raises an exception, which the Catch below logs, and
                                ' nothing is inserted.
                                dtFinalTable.Rows.Item(i).Item("Name") = row.Properties("Name").Value
                                dtFinalTable.Rows.Item(i).Item("ObjectID") = row.Properties("ObjectID").Value
                                dtFinalTable.Rows.Item(i).Item("IsSystem") = row.Properties("IsSystem").Value
                                dtFinalTable.Rows.Item(i).Item("IsEnabled") = row.Properties("IsEnabled").Value
                                dtFinalTable.Rows.Item(i).Item("Description") = row.Properties("Description").Value
                                i = i + 1
                            Next
                        End If
                    End If

                    ' With no roles collected, only a log entry is written and the destination
                    ' table is not touched.
                    If dtFinalTable.Rows.Count = 0 Then
                        DirectoryHelpers.WriteToLog(0, "ResultedNoValue in it.", "AzureReportCollection", "Collect List of uers with Admin Roles")
                    Else
                        InsertintoTables(gstrTableName, dtFinalTable)
                    End If

                Catch ex As Exception
                    DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "Collect List of uers with Admin Roles")
                Finally
                    ' Runs on success, exception and every Exit Sub inside the Try, releasing the
                    ' runspace before the PowerShell object that used it.
                    If objExchangeRunSpace IsNot Nothing Then
                        objExchangeRunSpace.Close()
                        objExchangeRunSpace.Dispose()
                        objExchangeRunSpace = Nothing
                    End If
                    If objPSExchange IsNot Nothing Then
                        objPSExchange.Dispose()
                        objPSExchange = Nothing
                    End If
                End Try

            Catch ex As Exception
                DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "Collect List of uers with Admin Roles")
            Finally

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Fills the table named by SelectedReportTableName with one row per user-role pair, calling
    ''' Get-MsolUserRole once for each user returned by Get-MsolUser; users holding no role produce
    ''' no rows.
    ''' </summary>
    Public Sub CollectListofUsersandtheirRoles()

        Dim dtFinalTable As New DataTable
        Dim i As Integer = 0
        Dim result As String = Nothing
        Dim strMessage As String = "Collecting User Report..."

        If IsScheduleTask = False Then

            objStatusUpdater.ReportProgress(strMessage, "Preparing to collect report...", 0)

        End If


        If ValidateInput() = True Then
            Dim strUsername As String = gstrUsername
            Dim strPassword As String = Nothing
            strPassword = ProfileManagerBase.GetPasswordForProfile(gstrUsername)
            ProfileManagerBase.GetProfiles()
            Dim strErrorDescription As String

            If String.IsNullOrEmpty(strPassword) Then
                gstrFaultStage = "ARKAD cannot find user credential in Credential Manager."
                strErrorDescription = gstrFaultStage
                DirectoryHelpers.WriteToLog(0, strErrorDescription, strReportType, "User")
                Exit Sub
            End If
            ' Checked before GetResultedTable and any connection work, so a cancel issued during
            ' the credential lookup costs no PowerShell session.
            If mblnCancelReport = True Then
                Exit Sub
            End If

            Call GetResultedTable(gstrTableName, dtFinalTable)


            Dim ss As New System.Security.SecureString()
            Dim strTempNames As String = Nothing
            For Each c As Char In strPassword
                ss.AppendChar(c)
            Next
            Try
                Dim ObjcredCredentials As New PSCredential(strUsername, CType(ss, System.Security.SecureString))
                Dim wsmc As New WSManConnectionInfo(New Uri("https://outlook.office365.com/powershell-liveid/"), "http://schemas.microsoft.com/powershell/Microsoft.Exchange", ObjcredCredentials)
                wsmc.AuthenticationMechanism = AuthenticationMechanism.Basic
                wsmc.ProxyAccessType = Remoting.ProxyAccessType.IEConfig
                wsmc.SkipRevocationCheck = False
                wsmc.SkipCACheck = False
                wsmc.SkipCNCheck = False
                wsmc.MaximumConnectionRedirectionCount = 4
                'In milliseconds 
                wsmc.OpenTimeout = 50000
                wsmc.OperationTimeout = 50000


                Dim objExchangeRunSpace As Runspace = RunspaceFactory.CreateRunspace(wsmc)
                Dim objPSExchange As PowerShell = Nothing
                Try
                    If IsScheduleTask = False Then
                        objStatusUpdater.ReportProgress(strMessage, "Establishing connection with Azure AD...", 0)
                    End If

                    Dim InitialSessionState As InitialSessionState = InitialSessionState.CreateDefault()
                    InitialSessionState.ImportPSModule(New String() {"MSOnline"})
                    objExchangeRunSpace.Dispose()
                    objExchangeRunSpace = RunspaceFactory.CreateRunspace(InitialSessionState)
                    objExchangeRunSpace.Open()
                    If mblnCancelReport = True Then
                        Exit Sub
                    End If

                    objPSExchange = PowerShell.Create
                    Dim cmdAzureConnect As New PSCommand()

                    cmdAzureConnect.AddCommand("Connect-MsolService")
                    cmdAzureConnect.AddParameter("Credential", ObjcredCredentials)
                    objPSExchange.Commands = cmdAzureConnect
                    objPSExchange.Runspace = objExchangeRunSpace
                    objPSExchange.Invoke()

                    Dim cmdMsoluser As New PSCommand()
                    cmdMsoluser.AddCommand("Get-MsolUser")
                    ' AddParameter with only a name adds the All switch, making Get-MsolUser
                    ' return every user instead of stopping at its default result limit.
                    cmdMsoluser.AddParameter("All")
                    objPSExchange.Commands = cmdMsoluser
                    objPSExchange.Runspace = objExchangeRunSpace
                    DirectoryHelpers.WriteToLog(0, "Invoking Powershell", "Azure Report collection", "Collect List of users and their Roles")
                    Dim cltMsolUsers As Collection(Of PSObject) = objPSExchange.Invoke()
                    If cltMsolUsers IsNot Nothing Then
                        If cltMsolUsers.Count > 0 Then
                            If IsScheduleTask = False Then
                                objStatusUpdater.ReportProgress(strMessage, "Collecting user details...", 0)
                            End If
                            DirectoryHelpers.WriteToLog(0, "Collected List of users and their Roles Report count of " & cltMsolUsers.Count, "Azure Report collection", "Collect List of users and their Roles")

                            ' i tracks the next row index across all users, not per user, because
                            ' rows from every user go into the same table.
                            i = 0
                            For Each rowUsers As PSObject In cltMsolUsers

                                If mblnCancelReport = True Then
                                    Exit Sub
                                End If

                                ' Users whose ObjectID is null are skipped, since Get-MsolUserRole
                                ' needs that value to find their roles.
                                If rowUsers.Properties("ObjectID").Value IsNot Nothing Then
                                    Dim objUserRoleContent As New PSCommand()
                                    objUserRoleContent.AddCommand("Get-MsolUserRole")
                                    ' Each user costs one more cmdlet round trip through the same
                                    ' connected runspace, so run time grows with the number of
                                    ' users.
                                    objUserRoleContent.AddParameter("ObjectID", rowUsers.Properties("ObjectID").Value)
                                    objPSExchange.Commands = objUserRoleContent
                                    objPSExchange.Runspace = objExchangeRunSpace
                                    Dim cltMsolRoleObj As Collection(Of PSObject) = objPSExchange.Invoke()

                                    If cltMsolRoleObj IsNot Nothing Then
                                        If cltMsolRoleObj.Count > 0 Then
                                            ' The user's DisplayName is read once and reused for
                                            ' every role row of that user and for the progress
                                            ' message.
                                            strTempNames = rowUsers.Properties("DisplayName").Value
                                            If IsScheduleTask = False Then
                                                objStatusUpdater.ReportProgress(strMessage, "Collecting Report for " & Chr(34) & strTempNames & Chr(34), 0)
                                            End If
                                            If mblnCancelReport = True Then
                                                Exit Sub
                                            End If

                                            ' Each role becomes its own row; e.g. users holding 2,
                                            ' 0 and 1 roles give rows 0 and 1 for the first user,
                                            ' none for the second and row 2 for the third.
                                            For Each objRole As PSObject In cltMsolRoleObj
                                                dtFinalTable.Rows.Add()
                                                dtFinalTable.Rows.Item(i).Item("Role Name") = objRole.Properties("Name").Value
                                                dtFinalTable.Rows.Item(i).Item("User Name") = strTempNames
                                                ' The mail column is filled from the user's
                                                ' SigninName, while the remaining columns come from
                                                ' the role object.
                                                dtFinalTable.Rows.Item(i).Item("Mail Address") = rowUsers.Properties("SigninName").Value
                                                dtFinalTable.Rows.Item(i).Item("IsSystem") = objRole.Properties("IsSystem").Value
                                                dtFinalTable.Rows.Item(i).Item("IsEnabled") = objRole.Properties("IsEnabled").Value
                                                dtFinalTable.Rows.Item(i).Item("Description") = objRole.Properties("Description").Value
                                                i = i + 1
                                            Next
                                            ' Cleared so the next user's progress text and rows
                                            ' never carry this user's name.
                                            strTempNames = Nothing
                                        End If
                                    End If

                                End If

                            Next

                        End If
                    End If

                    ' Only a non-empty table is inserted; a run where no user held any role leaves
                    ' the destination table as it was.
                    If dtFinalTable.Rows.Count = 0 Then
                        DirectoryHelpers.WriteToLog(0, "ResultedNoValue in it.", "AzureReportCollection", "Collect List of users with Admin Roles")
                    Else
                        InsertintoTables(gstrTableName, dtFinalTable)
                    End If

                Catch ex As Exception
                    DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "Collect List of uers with Admin Roles")
                Finally
                    If objExchangeRunSpace IsNot Nothing Then
                        objExchangeRunSpace.Close()
                        objExchangeRunSpace.Dispose()
                        objExchangeRunSpace = Nothing
                    End If
                    If objPSExchange IsNot Nothing Then
                        objPSExchange.Dispose()
                        objPSExchange = Nothing
                    End If
                End Try

            Catch ex As Exception
                DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "Collect List of uers with Admin Roles")
            End Try
        End If
    End Sub
    Public Sub CollectListofGroupsandtheirRoles()


    End Sub
    ''' <summary>
    ''' Loads every Get-MsolUser result into a DataTable whose columns are built from the returned
    ''' property names, then deletes the rows of tblUser and inserts the new rows; returns False
    ''' only when a cancel is detected, while exceptions are logged.
    ''' </summary>
    Public Function User(ByVal accountName As String) As Boolean
        Dim dtUserTable As New DataTable
        Dim strMessage As String = "Collecting User Report..."
        ' Starts True and is set to False only on the cancel paths below.
        Dim blnResult As Boolean = True
        Dim strDatabaseLocation As String = Nothing

        If ValidateInput() = True Then
            Dim strUsername As String = gstrUsername
            Dim strPassword As String = Nothing
            strPassword = ProfileManagerBase.GetPasswordForProfile(gstrUsername)
            ProfileManagerBase.GetProfiles()
            Dim strErrorDescription As String

            If String.IsNullOrEmpty(strPassword) Then
                gstrFaultStage = "ARKAD cannot find user credential in Credential Manager."
                strErrorDescription = gstrFaultStage
                DirectoryHelpers.WriteToLog(0, strErrorDescription, strReportType, "User")
                Return blnResult
            End If


            If IsScheduleTask = False Then

                objStatusUpdater.ReportProgress(strMessage, "Preparing to collect report...", 0)

            End If

            Dim objcredCredentials As PSCredential
            Dim objConnectionInfo As WSManConnectionInfo
            Dim ss As New System.Security.SecureString()

            Dim objExchangeRunSpace As Runspace
            Dim objPSExchange As PowerShell = Nothing
            For Each c As Char In strPassword
                ss.AppendChar(c)
            Next
            objcredCredentials = New PSCredential(strUsername, CType(ss, System.Security.SecureString))
            objConnectionInfo = New WSManConnectionInfo(New Uri("https://outlook.office365.com/powershell-liveid/"), "http://schemas.microsoft.com/powershell/Microsoft.Exchange", objcredCredentials)
            objConnectionInfo.AuthenticationMechanism = AuthenticationMechanism.Basic
            objConnectionInfo.ProxyAccessType = Remoting.ProxyAccessType.IEConfig
            objConnectionInfo.SkipRevocationCheck = False
            objConnectionInfo.SkipCACheck = False
            objConnectionInfo.SkipCNCheck = False
            objConnectionInfo.MaximumConnectionRedirectionCount = 4
            'In milliseconds 
            objConnectionInfo.OpenTimeout = 50000
            objConnectionInfo.OperationTimeout = 50000
            objExchangeRunSpace = RunspaceFactory.CreateRunspace(objConnectionInfo)

            ' Every Exit Try below jumps to the Finally, skipping the tblUser delete and insert,
            ' so a cancelled run leaves tblUser unchanged.
            Try
                If mblnCancelReport = True Then
                    blnResult = False
                    Exit Try
                End If

                If IsScheduleTask = False Then
                    objStatusUpdater.ReportProgress(strMessage, "Establishing connection with Azure AD...", 0)
                End If

                ' As in the other routines, the runspace that is opened is a local one with
                ' MSOnline imported, and the Connect-MsolService session lives inside it.
                Dim oInitialSessionState As InitialSessionState = InitialSessionState.CreateDefault()
                oInitialSessionState.ImportPSModule(New String() {"MSOnline"})
                objExchangeRunSpace.Dispose()
                objExchangeRunSpace = RunspaceFactory.CreateRunspace(oInitialSessionState)
                objExchangeRunSpace.Open()

                If mblnCancelReport = True Then
                    blnResult = False

                    Exit Try
                End If

                objPSExchange = PowerShell.Create

                Dim cmdConnect As New PSCommand()

                cmdConnect.AddCommand("Connect-MsolService")
                cmdConnect.AddParameter("Credential", objcredCredentials)
                objPSExchange.Commands = cmdConnect
                objPSExchange.Runspace = objExchangeRunSpace
                objPSExchange.Invoke()

                If mblnCancelReport = True Then
                    blnResult = False

                    Exit Try
                End If

                Dim cmdmsolUser As New PSCommand()
                cmdmsolUser.AddCommand("Get-MsolUser")
                ' The All switch makes Get-MsolUser return every user instead of stopping at its
                ' default result limit.
                cmdmsolUser.AddParameter("All")
                objPSExchange.Commands = cmdmsolUser
                objPSExchange.Runspace = objExchangeRunSpace
                DirectoryHelpers.WriteToLog(0, "Invoking Powershell", "Azure Report collection", "User")
                Dim cltMsolUser As Collection(Of PSObject) = objPSExchange.Invoke()

                If mblnCancelReport = True Then
                    blnResult = False

                    Exit Try
                End If
                ' The runspace and shell are released as soon as the user list is held in
                ' cltMsolUser; setting them to Nothing makes the Finally skip them.
                objExchangeRunSpace.Close()
                objExchangeRunSpace.Dispose()
                objExchangeRunSpace = Nothing
                objPSExchange.Dispose()
                objPSExchange = Nothing

                objcredCredentials = Nothing

                If IsScheduleTask = False Then
                    objStatusUpdater.ReportProgress(strMessage, "Collecting records...", 0)
                End If
                Dim i As Integer = 0

                Dim lstUserColumns As New List(Of String)

                ' An empty result skips both passes, leaving dtUserTable with no columns or rows,
                ' yet the delete and insert below still run.
                If cltMsolUser.Count > 0 Then
                    DirectoryHelpers.WriteToLog(0, "Collected User Report count of " & cltMsolUser.Count, "Azure Report collection", "User")
                    If mblnCancelReport = True Then
                        blnResult = False

                        Exit Try
                    End If
                    If IsScheduleTask = False Then
                        objStatusUpdater.ReportProgress(strMessage, "Connected with Azure AD...", 0)
                    End If

                    ' First pass: every property name seen on any user becomes a column, added
                    ' once; e.g. users with {DisplayName, City} and {DisplayName, Title} give
                    ' columns DisplayName, City, Title.
                    For Each row As PSObject In cltMsolUser
                        For Each prop As PSPropertyInfo In row.Properties
                            If dtUserTable.Columns.Contains(prop.Name) Then
                                Continue For
                            Else
                                lstUserColumns.Add(prop.Name)
                                dtUserTable.Columns.Add(prop.Name)
                            End If
                        Next
                    Next

                    If IsScheduleTask = False Then
                        objStatusUpdater.ReportProgress(strMessage, "Collecting records...", 0)
                    End If

                    ' StoreReportintoDatabase receives dtUserTable after all its columns exist but
                    ' before any rows are added.
                    Call StoreReportintoDatabase(TenantName, "tblUser", dtUserTable)

                    ' Second pass: one row per user, indexed by i, which matches Rows.Add because
                    ' dtUserTable started empty; properties a user lacks stay DBNull in its row.
                    For Each row As PSObject In cltMsolUser
                        If mblnCancelReport = True Then
                            blnResult = False

                            Exit Try
                        End If
                        dtUserTable.Rows.Add()
                        For Each prop As PSPropertyInfo In row.Properties
                            If prop.Name = "DisplayName" Then
                                If IsScheduleTask = False Then
                                    objStatusUpdater.ReportProgress(strMessage, "Collecting report for " & Chr(34) & prop.Value & Chr(34), 0)
                                End If
                            End If
                            ' Every prop.Name already exists as a column, because the first pass
                            ' walked the same objects.
                            dtUserTable.Rows(i)(prop.Name) = prop.Value
                        Next
                        i = i + 1
                    Next
                    ' The user collection is cleared here because its contents have been copied
                    ' into dtUserTable.
                    cltMsolUser.Clear()
                    cltMsolUser = Nothing
                End If


                ' Reached only when no cancel or exception left the Try early.
                Call GetDataBaseLocation(strDatabaseLocation)
                DirectoryHelpers.DeleteTableRows("tblUser", strDatabaseLocation, "")
                InsertintoTables("tblUser", dtUserTable)
            Catch ex As Exception
                DirectoryHelpers.WriteToLog(0, ex.Message, strReportType, "User")
            Finally

                ' The table is disposed whether or not the insert succeeded, since it exists only
                ' for this single call.
                If dtUserTable IsNot Nothing Then

                    dtUserTable.Dispose()
                    dtUserTable = Nothing

                End If
                If objExchangeRunSpace IsNot Nothing Then

                    objExchangeRunSpace.Close()
                    objExchangeRunSpace.Dispose()
                    objExchangeRunSpace = Nothing
                End If
                If objPSExchange IsNot Nothing Then

                    objPSExchange.Dispose()
                    objPSExchange = Nothing
                End If
                objcredCredentials = Nothing

            End Try

        End If

        Return blnResult
    End Function
End Class
