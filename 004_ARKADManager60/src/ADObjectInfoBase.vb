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
    Protected Function CreateReportDatabase(ByVal strDBName As String, ByVal ParamArray astrCreateTables As String()) As Boolean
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
            WriteToLog(Err.Number, ex.Message, Me.GetType().Name, "CheckDB")
            Return False
        Finally
            CloseConnection(oConn)
        End Try
    End Function

    ''' <summary>
    ''' Makes the database of an Azure tenant's report, strDatabasePath, when it is missing. The
    ''' report collection creates its tables in it.
    ''' </summary>
    Public Shared Function CreateDataBase(ByVal strTenantName As String, ByVal strDatabasePath As String, ByVal strParentName As String) As Boolean
        If File.Exists(strDatabasePath) Then Return True
        If CreateMDB(strDatabasePath) Then Return True
        WriteToLog(0, "Could not create the database of tenant " & strTenantName & " for " & strParentName & ": " & strDatabasePath, "ADObjectInfoBase", "CreateDataBase")
        Return False
    End Function

End Class
