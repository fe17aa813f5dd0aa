Imports System.IO
Imports ActiveDirectory

''' <summary>
''' What the report modules share with ComputerAccount: the folder that holds the report
''' databases (AppPath), the application's data folder (AppInstallFolderPath), the domain
''' controller and the account they connect with, the enumeration database beside the report
''' databases, and the tenant database of an Azure report.
''' </summary>
Public Class ADObjectInfoBase

    Private _AppPath As String
    Private m_InstallFolderPath As String

    Public Property HostName As String
    Public Property TargetHostName As String
    Public Property DomainName As String
    Public Property ConnectAsUser As String
    Public Property ConnectAsPassword As String

    Public Property AppInstallFolderPath() As String
        Get
            Return m_InstallFolderPath
        End Get
        Set(ByVal Value As String)
            m_InstallFolderPath = Value
        End Set
    End Property

    Public Property AppPath() As String
        Get
            Return _AppPath
        End Get
        Set(ByVal Value As String)
            _AppPath = Value
            ' As in ComputerAccount: CurrentPath and the log of the collectors follow this folder.
            gstrAppPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Creates the database of a resource in AppPath when it is missing. "ADEnum" is
    ''' ARKADEnum.ark: the objects each report enumerates (tblADEnum), the domain's groups by
    ''' primary group token (tblADGroupEnum), and the error and status tables. An existing file is
    ''' kept as it is.
    ''' </summary>
    Public Function CheckDB(ByVal strResourceName As String) As Boolean
        Dim oConn As Object = Nothing
        Dim strDBName As String

        If strResourceName <> ActiveDirectoryConstants.RESOURCE_NAME_AD_ENUMERATION Then Return False
        strDBName = CurrentPath(ActiveDirectoryConstants.DB_NAME_AD_ENUMERATION_DATABASE)
        If File.Exists(strDBName) Then Return True
        If Not CreateMDB(strDBName) OrElse Not OpenConnection(oConn, strDBName) Then Return False
        Try
            oConn.Execute("Create table [tblADEnum] ([HostName] Text(255), [DistinguishedName] Memo, [Name] Text(255), [ADsPath] Memo, [ClassName] Text(255), [Enumerator ID] Long)", , AdoExecuteOptions.adExecuteNoRecords)
            oConn.Execute("Create table [tblADGroupEnum] ([Name] Text(255), [distinguishedName] Memo, [PrimaryGroupToken] Long)", , AdoExecuteOptions.adExecuteNoRecords)
            CreateDefaultTables(oConn)
            Return True
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ADObjectInfoBase", "CheckDB")
            Return False
        Finally
            CloseConnection(oConn)
        End Try
    End Function

    Private Const AZURE_USER_COLUMNS As String = "Display Name,Sign-in Name,First Name,Last Name,User Type,Office,Department,Designation,Licensed,Phone,Mobile,City,Country,Usage Location,Created Date"
    Private Const AZURE_GROUP_COLUMNS As String = "Name,E-Mail Address,Members,Description,Object ID,Validation Status"

    ''' <summary>
    ''' The report tables of each Azure report group (the task's parent): tbl&lt;report name&gt; with
    ''' the columns the report's collector writes. The tables it reads from (tblUser, tblGroup,
    ''' tblContacts, the tenant's) and the audit log tables are made by the collection itself.
    ''' </summary>
    Private Shared ReadOnly AzureReportTables As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"AzureUsers", {"tblListofUsers|" & AZURE_USER_COLUMNS, "tblListofExternalUsers|" & AZURE_USER_COLUMNS, "tblRecentlyCreatedUsers|" & AZURE_USER_COLUMNS,
            "tblDisabledAccounts|Name,User Name,First Name,Last Name,Phone,Mobile,Company,Department,Designation,Reporting Manager,Office,City,Country,Created Date",
            "tblListofUsersWithAdminRoles|User Name,Role Name,Mail Address,Role Member Type,IsLicensed",
            "tblUserPermissions|Display Name,E-Mail Address,User,Access Rights,Type,Inheritance Type,IsInherited",
            "tblRecentlyDeletedUsers|User,Deletion DateTime,First Name,Last Name,Mobile,Title,Department,Office,City,Location,Address",
            "tblUsers_Whose_Password_Never_Expire|User,First Name,Last Name,User Name,Sign-In Name,User Type,IsLicensed,Last Password Changed TimeStamp,Title,Phone,Created Date",
            "tblRecentPasswordChanges|User,Password Changed DateTime,Sign-in Name,First Name,Last Name,User Type,Mobile,Title,Department,Office,City,Usage Location,Licensed,Created Date"}},
        {"AzureGroups", {"tblListofGroups|Name,E-Mail Address,Group Type,Members,Validation Status,Description",
            "tblRecentlyCreatedGroups|Name,Identity,Display Name,Recipient Type,Recipient Type Details,Notes,IsValid,Created Date,Modified Date",
            "tblGroup_that_have_no_members|Name,E-Mail Address,Description,Group Type,Object ID,Validation Status",
            "tblGroup_that_are_not_a_member_of_anyother_group|Group Type," & AZURE_GROUP_COLUMNS,
            "tblListofDistributionGroups|" & AZURE_GROUP_COLUMNS, "tblListofSecurityGroup|" & AZURE_GROUP_COLUMNS, "tblListofOfficeGroups|Managed By," & AZURE_GROUP_COLUMNS}},
        {"AzureContacts", {"tblListofContacts|Name,Display Name,Title,Mail Address,Manager,Company,Office,Department,Mobile Phone,Organizational Unit,Street Address,City,State,Country,Created Date,Modified Date",
            "tblContactsGeneralInformations|Name,Identity,Mail Address,Manager,Recipient Type,Is Valid,Organizational Unit,Object State,Created Date,Modified Date"}},
        {"AzureDomains", {"tblListofDomains|Name,Root Domain,Status,Is Initial,Is Default,Capabilities,Authentication,Verification Method", "tblDomainSummary|Description"}},
        {"AzureRoles", {"tblListofRoles|Name,ObjectID,IsSystem,IsEnabled,Description", "tblListofUsersandtheirRoles|Role Name,User Name,Mail Address,IsSystem,IsEnabled,Description"}},
        {"TenantInformation", {"tblCompanyInformations|Display Name,Company Type,Initial Domain,DAP Enabled,Technical Notification Email,Telephone Number,Directory Sync Enabled,Directory Sync Status,Allow ADHOC Subscription,Allow Email Verified User,Preferred Language,Street,City,Country,State,Users Permission To Create Group Enabled,User Permission to Create LOB Apps Enabled,Users Permission To Read Other Users Enabled,Users Permission To User Consent To App Enabled",
            "tblPartnerInformation|Name,Company Type,Contracts,DAP Enabled,Partner Support Email,Partner Support Telephones,Partner Commerce URL,Partner Support URL"}}}

    ''' <summary>
    ''' Makes the database of an Azure tenant's report, strDatabasePath, when it is missing, and in
    ''' it the report tables of the report group strParentName that it lacks (dates as Date, the rest
    ''' as Memo).
    ''' </summary>
    Public Shared Function CreateDataBase(ByVal strTenantName As String, ByVal strDatabasePath As String, ByVal strParentName As String) As Boolean
        Dim oConn As Object = Nothing
        Dim tables As String() = Nothing
        If Not File.Exists(strDatabasePath) AndAlso Not CreateMDB(strDatabasePath) Then
            WriteToLog(0, "Could not create the database of tenant " & strTenantName & " for " & strParentName & ": " & strDatabasePath, "ADObjectInfoBase", "CreateDataBase")
            Return False
        End If
        If Not AzureReportTables.TryGetValue(If(strParentName, ""), tables) Then Return True
        tables = tables.Where(Function(t) Not ARKADCollectionCOM.Support.Common.TableExists(strDatabasePath, t.Split("|"c)(0))).ToArray()
        If tables.Length = 0 Then Return True
        If Not OpenConnection(oConn, strDatabasePath) Then Return False
        Try
            For Each table As String In tables
                Dim columns As IEnumerable(Of String) = table.Split("|"c)(1).Split(","c).Select(Function(c) "[" & c & "] " & If(c.Contains("Date") OrElse c.EndsWith("TimeStamp"), "Date", "Memo"))
                oConn.Execute("Create table [" & table.Split("|"c)(0) & "] (" & String.Join(", ", columns) & ")", , AdoExecuteOptions.adExecuteNoRecords)
            Next
            Return True
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ADObjectInfoBase", "CreateDataBase")
            Return False
        Finally
            CloseConnection(oConn)
        End Try
    End Function

End Class
