Imports System.DirectoryServices
Imports System.IO
Imports System.Runtime.InteropServices
Imports ActiveDirectory

''' <summary>
''' What the report modules share with ComputerAccount: the folder that holds the report
''' databases (AppPath), the application's data folder (AppInstallFolderPath), the domain
''' controller and the account they connect with, the enumeration database beside the report
''' databases, and the tenant database of an Azure report. The Active Directory object report
''' classes (User, Group, Site ...) build on it: each names its objects (an LDAP filter and where
''' they live) and its own report columns; Collect and Query report them all alike. A report class
''' of another shape declares its own Collect and Query with Shadows.
''' </summary>
Partial Public Class ADObjectInfoBase

    Private Const MODULE_NAME As String = "ADObjectInfoBase"
    ''' <summary>The directory's "There is no such object on the server."</summary>
    Private Const ERROR_DS_NO_SUCH_OBJECT As Integer = &H80072030
    ''' <summary>The partitions of the object report classes, as the RootDSE names them.</summary>
    Protected Const DOMAIN_PARTITION As String = "defaultNamingContext"
    Protected Const CONFIGURATION_PARTITION As String = "configurationNamingContext"
    ''' <summary>The columns of every object report, before those of its class.</summary>
    Private Const GENERAL_FIELDS As String = "[Object Name],[Fully qualified domain name of object],[Distinguished Name],[Description],[Created],[Modified]"
    ''' <summary>The columns of a permissions report, as in ComputerAccount's Security report.</summary>
    Private Const PERMISSIONS_FIELDS As String = "[Object Name],[Fully qualified domain name of object],[Owner],[Name],[Type],[Permissions],[Inherited],[Apply To]"

    Private _AppPath As String
    Private m_InstallFolderPath As String
    Private ReadOnly m_LDAPFilter As String
    Private ReadOnly m_NamingContext As String
    Private ReadOnly m_SearchContainer As String
    Private ReadOnly m_Columns As String() = New String() {}
    ''' <summary>Set by Collect for a permissions report: the access entries of the objects.</summary>
    Private m_blnPermissions As Boolean

    Public Property HostName As String
    Public Property TargetHostName As String
    Public Property DomainName As String
    Public Property ConnectAsUser As String
    Public Property ConnectAsPassword As String

    Public Sub New()
    End Sub

    ''' <summary>
    ''' An object report class. Its objects are those strLDAPFilter finds under
    ''' strSearchContainer (relative names such as "CN=Sites"; empty: the whole partition) of the
    ''' partition the RootDSE names strNamingContext. varColumnsAndAttributes gives the class's own
    ''' report columns and the attribute each one shows, in pairs.
    ''' </summary>
    Protected Sub New(ByVal strLDAPFilter As String, ByVal strNamingContext As String, ByVal strSearchContainer As String, ByVal ParamArray varColumnsAndAttributes() As String)
        m_LDAPFilter = strLDAPFilter
        m_NamingContext = strNamingContext
        m_SearchContainer = strSearchContainer
        m_Columns = varColumnsAndAttributes
    End Sub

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
    ''' The class's name in tblADEnum and in its table's name, e.g. "User" and tblUserGeneral.
    ''' </summary>
    Private ReadOnly Property ClassName As String
        Get
            Return TypeName(Me)
        End Get
    End Property

    Private ReadOnly Property TableName As String
        Get
            Return "tbl" & ClassName & If(m_blnPermissions, "Security", "General")
        End Get
    End Property

    ''' <summary>
    ''' Creates the database of a resource in AppPath when it is missing. "ADEnum" is
    ''' ARKADEnum.ark: the objects each report enumerates (tblADEnum), the domain's groups by
    ''' primary group token (tblADGroupEnum), and the error and status tables. An existing file is
    ''' kept as it is.
    ''' </summary>
    Public Function CheckDB(ByVal strResourceName As String) As Boolean
        If strResourceName <> ActiveDirectoryConstants.RESOURCE_NAME_AD_ENUMERATION Then Return False
        Return CreateReportDatabase(CurrentPath(ActiveDirectoryConstants.DB_NAME_AD_ENUMERATION_DATABASE),
            "Create table [tblADEnum] ([HostName] Text(255), [DistinguishedName] Memo, [Name] Text(255), [ADsPath] Memo, [ClassName] Text(255), [Enumerator ID] Long)",
            "Create table [tblADGroupEnum] ([Name] Text(255), [distinguishedName] Memo, [PrimaryGroupToken] Long)")
    End Function

    ''' <summary>
    ''' Creates the database strDBName with the tables of astrCreateTables (their Create table
    ''' statements) and the error and status tables when it is missing. An existing file is kept
    ''' as it is.
    ''' </summary>
    Protected Shared Function CreateReportDatabase(ByVal strDBName As String, ByVal ParamArray astrCreateTables As String()) As Boolean
        Dim oConn As Object = Nothing

        If File.Exists(strDBName) Then Return True
        If Not CreateMDB(strDBName) OrElse Not OpenConnection(oConn, strDBName) Then Return False
        Try
            For Each strSQL As String In astrCreateTables
                oConn.Execute(strSQL, , AdoExecuteOptions.adExecuteNoRecords)
            Next
            CreateDefaultTables(oConn)
            Return True
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "CreateReportDatabase")
            Return False
        Finally
            CloseConnection(oConn)
        End Try
    End Function

    ''' <summary>
    ''' Collects the class's objects into its table of the report database strDatabaseName in
    ''' AppPath, as ComputerAccount does: the stored status of strReportID is returned in
    ''' strCollectionStatus; without blnRefreshData a report collected before keeps its results
    ''' and False is returned. Otherwise the table is filled anew from the domain controller, the
    ''' objects are listed in tblADEnum of ARKADEnum.ark, the status is stored ("D", or "E" with a
    ''' tblError row) and True is returned. A container of the class that the domain does not hold
    ''' means it has none of those objects.
    ''' </summary>
    Public Overridable Function Collect(ByRef strCollectionStatus As String, ByRef strReportID As String, ByVal iReportType As Short, ByVal strDatabaseName As String, ByRef lngWndHandle As Integer, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean) As Boolean
        Dim strDBName As String = CurrentPath(strDatabaseName)
        Dim strEnumDBName As String = CurrentPath(ActiveDirectoryConstants.DB_NAME_AD_ENUMERATION_DATABASE)
        Dim strStatus As String = "D"
        Dim strNamingContext As Object = Nothing
        Dim varErrorInfo As Object = Nothing
        Dim strLDAPPath As String
        Dim strColumns As String = String.Empty

        m_blnPermissions = (iReportType = ARKADCollectionCOM.Support.Common.ReportTypeEnum.ReportTypeObjectBasedPermissionsReport)
        For i As Integer = 0 To UBound(m_Columns) Step 2
            strColumns &= ", [" & m_Columns(i) & "] Memo"
        Next
        If Not CreateReportDatabase(strDBName, "Create table [" & TableName & "] ([DomainName] Text(255), [HostName] Text(255), [Object Name] Text(255), [Fully qualified domain name of object] Memo, " &
            If(m_blnPermissions, "[Owner] Memo, [Name] Memo, [Type] Text(25), [Permissions] Memo, [Inherited] Text(6), [Apply To] Text(50))", "[Distinguished Name] Memo, [Description] Memo, [Created] Date, [Modified] Date" & strColumns & ")")) Then Return False

        strCollectionStatus = GetReportStatus(strReportID, strDBName, DomainName, HostName)
        If Not blnRefreshData AndAlso strCollectionStatus <> "Not collected" Then Return False

        ExecuteCommand(strDBName, "Delete from [tblStatus] where [DomainName] = ? and [HostName] = ? and [ReportID] = ?", DomainName, HostName, strReportID)
        DeleteTableRows(TableName, strDBName)
        ExecuteCommand(strEnumDBName, "Delete from [tblADEnum] where [HostName] = ? and [ClassName] = ?", HostName, ClassName)
        Try
            If DirectoryNaming.GetNamingContextDistinguishedName(HostName, ConnectAsUser, ConnectAsPassword, m_NamingContext, strNamingContext, varErrorInfo) Then
                strLDAPPath = "LDAP://" & HostName & "/" & If(ISEmpty(m_SearchContainer), "", m_SearchContainer & ",") & strNamingContext
                CollectObjects(strLDAPPath, strDBName)
                EnumerateDirectoryStructure(strLDAPPath, HostName, DomainName, ConnectAsUser, ConnectAsPassword, ClassName, m_LDAPFilter, SearchScope.Subtree, strEnumDBName, strReportID)
            Else
                SetErrorInfo(strDBName, HostName, TargetHostName, strReportID, "Bind to: LDAP://" & HostName & "/RootDSE", varErrorInfo(0), varErrorInfo(1), MODULE_NAME, "Collect")
                strStatus = "E"
            End If
        Catch ex As COMException When ex.ErrorCode = ERROR_DS_NO_SUCH_OBJECT
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "Collect")
            strStatus = "E"
        End Try

        SetReportCollectionStatus(DomainName, HostName, strReportID, strReportID, strDBName, strStatus)
        strCollectionStatus = GetReportStatus(strReportID, strDBName, DomainName, HostName)
        Return True
    End Function

    ''' <summary>
    ''' The report of the class's objects, whatever the report ID: the general columns, then the
    ''' class's own, by object name; after a permissions report's Collect, their access entries.
    ''' </summary>
    Public Overridable ReadOnly Property Query(ByVal strReportID As String) As String
        Get
            Dim strFields As String = GENERAL_FIELDS

            If m_blnPermissions Then Return "Select " & PERMISSIONS_FIELDS & " From [" & TableName & "] ORDER BY [Object Name], [Name]"

            For i As Integer = 0 To UBound(m_Columns) Step 2
                strFields &= ",[" & m_Columns(i) & "]"
            Next
            Return "Select " & strFields & " From [" & TableName & "] ORDER BY [Object Name]"
        End Get
    End Property

    ''' <summary>
    ''' Searches strLDAPPath for the class's objects and adds the rows of each to its table: for a
    ''' permissions report one per access entry, as in MelteRio.ComputerAccount's Security report.
    ''' </summary>
    Private Sub CollectObjects(ByVal strLDAPPath As String, ByVal strDBName As String)
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim objRoot As DirectoryEntry = Nothing
        Dim objSearcher As DirectorySearcher = Nothing
        Dim strAttributes As New List(Of String) From {"name", "canonicalName", "distinguishedName", "description", "whenCreated", "whenChanged"}
        Dim objAccessRules As New MelteRio.ComputerAccount With {.HostName = HostName, .DomainName = DomainName}

        For i As Integer = 1 To UBound(m_Columns) Step 2
            strAttributes.Add(m_Columns(i))
        Next
        If m_blnPermissions Then strAttributes.Add("nTSecurityDescriptor")
        Try
            If OpenConnection(objConn, strDBName) AndAlso OpenRecordSet(objRS, "SELECT * FROM [" & TableName & "] WHERE 1=2", objConn, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, AdoUseLocation.adUseServer) _
                AndAlso OpenDirectoryEntryObject(strLDAPPath, ConnectAsUser, ConnectAsPassword, AuthenticationTypes.Secure, objRoot) _
                AndAlso ARKADCollectionCOM.Support.Common.OpenDirectorySearcher(objRoot, SearchScope.Subtree, strAttributes.Distinct().ToArray(), m_LDAPFilter, objSearcher) Then
                For Each objResult As SearchResult In objSearcher.FindAll()
                    If m_blnPermissions Then
                        objAccessRules.AddAccessRuleRows(objRS, objResult, AttributeText(objResult, "canonicalName"), False)
                    Else
                        AddObjectRows(objRS, objResult)
                    End If
                Next
            End If
        Finally
            If objSearcher IsNot Nothing Then objSearcher.Dispose()
            If objRoot IsNot Nothing Then objRoot.Dispose()
            CloseRecordset(objRS)
            CloseConnection(objConn)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the object's row: its general values and the attribute of each of the class's columns.
    ''' </summary>
    Protected Overridable Sub AddObjectRows(ByVal objRS As Object, ByVal objResult As SearchResult)
        Dim varColumnsAndValues(UBound(m_Columns)) As Object

        For i As Integer = 0 To UBound(m_Columns) Step 2
            varColumnsAndValues(i) = m_Columns(i)
            varColumnsAndValues(i + 1) = AttributeText(objResult, m_Columns(i + 1))
        Next
        AddRow(objRS, objResult, varColumnsAndValues)
    End Sub

    ''' <summary>
    ''' Adds one row with the domain, the host and the object's general values, then the given
    ''' columns and values in pairs.
    ''' </summary>
    Protected Sub AddRow(ByVal objRS As Object, ByVal objResult As SearchResult, ByVal ParamArray varColumnsAndValues() As Object)
        objRS.AddNew()
        objRS("DomainName") = DomainName
        objRS("HostName") = HostName
        objRS("Object Name") = AttributeText(objResult, "name")
        objRS("Fully qualified domain name of object") = AttributeText(objResult, "canonicalName")
        objRS("Distinguished Name") = AttributeText(objResult, "distinguishedName")
        objRS("Description") = AttributeText(objResult, "description")
        If objResult.Properties("whenCreated").Count > 0 Then objRS("Created") = objResult.Properties("whenCreated")(0)
        If objResult.Properties("whenChanged").Count > 0 Then objRS("Modified") = objResult.Properties("whenChanged")(0)
        For i As Integer = 0 To UBound(varColumnsAndValues) Step 2
            objRS(varColumnsAndValues(i)) = varColumnsAndValues(i + 1)
        Next
        objRS.Update()
    End Sub

    ''' <summary>
    ''' The values of an attribute of a search result as text, several joined by "; ", or Nothing
    ''' when it has none.
    ''' </summary>
    Protected Shared Function AttributeText(ByVal objResult As SearchResult, ByVal strAttribute As String) As String
        If objResult.Properties(strAttribute).Count = 0 Then Return Nothing
        Return String.Join("; ", objResult.Properties(strAttribute).Select(Function(v) CStr(v)))
    End Function

    ''' <summary>
    ''' Runs a statement on the database strDBName with the values of its "?" in order.
    ''' </summary>
    Protected Shared Sub ExecuteCommand(ByVal strDBName As String, ByVal strSQL As String, ByVal ParamArray varValues() As Object)
        Dim objConn As Object = Nothing
        Dim objCmd As Object

        If Not OpenConnection(objConn, strDBName) Then Exit Sub
        Try
            objCmd = CreateObject("ADODB.Command")
            objCmd.ActiveConnection = objConn
            objCmd.CommandText = strSQL
            For Each varValue As Object In varValues
                ' 202 and 1 are adVarWChar and adParamInput.
                objCmd.Parameters.Append(objCmd.CreateParameter("", 202, 1, 255, varValue))
            Next
            objCmd.Execute(, , AdoExecuteOptions.adExecuteNoRecords)
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, MODULE_NAME, "ExecuteCommand")
        Finally
            CloseConnection(objConn)
        End Try
    End Sub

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
