Imports System.DirectoryServices
Imports ActiveDirectory

''' <summary>
''' Quick reports and custom LDAP queries. Collect runs the report's LDAP filter in its scope and
''' stores the objects found in tblQuickReports of the report database; Query and CustomQuery
''' return the SQL over them. A quick report's name lists the object types it reports, separated
''' by "|" ("User|Group"), searched in the whole domain. A custom query is the report
''' "Custom Queries" with the ID "&lt;prefix&gt;-&lt;query name&gt;"; its LDAP filter and the
''' containers it searches (each one level or its whole subtree) are the query's row of
''' tblCustomQueryFieldsList in the settings database.
''' </summary>
Public Class QuickReports
    Inherits ADObjectInfoBase

    Private Const CLASS_NAME As String = "QuickReports"
    Private Const CUSTOM_QUERIES_REPORT_NAME As String = "Custom Queries"
    Private Const REPORT_FIELDS As String = "[Object Name],[Object Class],[Distinguished Name],[Description],[Created],[Modified]"

    ''' <summary>
    ''' Collects the report strReportName with the ID strReportID into strDatabaseName (in
    ''' AppPath), replacing what an earlier collection of it stored; without blnRefreshData a
    ''' report already collected is kept. strCollectionStatus gets the report's status.
    ''' </summary>
    Public Shadows Function Collect(ByRef strCollectionStatus As String, ByVal strReportName As String, ByVal strReportID As String, ByVal strDatabaseName As String, ByVal lngWndHandle As Integer, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean) As Boolean
        Dim strDBName As String = CurrentPath(strDatabaseName)
        Dim strFilter As String = String.Empty
        Dim strScopes As String() = Nothing
        Dim strOneLevel As String() = Nothing
        Dim objTypes As Dictionary(Of String, String)
        Dim strNamingContext As Object = Nothing
        Dim varErrorInfo As Object = Nothing
        Dim strStatus As String = ActiveDirectoryConstants.DB_REPORT_STATUS_COLLECTED
        Dim i As Integer

        If Not CreateReportDatabase(strDBName, "Create table [tblQuickReports] ([DomainName] Text(255), [HostName] Text(255), [Report ID] Text(255), [Object Name] Text(255), [Object Class] Text(100), [Distinguished Name] Memo, [Description] Memo, [Created] Date, [Modified] Date)") Then Return False
        If strReportName = CUSTOM_QUERIES_REPORT_NAME Then strReportID = CustomQueryName(strReportID)
        strCollectionStatus = GetReportStatus(strReportID, strDBName, DomainName, HostName)
        If Not blnRefreshData AndAlso strCollectionStatus = ActiveDirectoryConstants.REPORT_STATUS_COLLECTED Then Return False

        ExecuteCommand(strDBName, "Delete from [tblQuickReports] where [DomainName] = ? and [HostName] = ? and [Report ID] = ?", DomainName, HostName, strReportID)
        ExecuteCommand(strDBName, "Delete from [tblStatus] where [DomainName] = ? and [HostName] = ? and [ReportID] = ?", DomainName, HostName, strReportID)
        ExecuteCommand(strDBName, "Delete from [tblError] where [Src] = ? and [ReportName] = ?", HostName, strReportID)
        Try
            If strReportName = CUSTOM_QUERIES_REPORT_NAME Then
                GetCustomQueryDetailsFromDB(strReportID, strReportID, strFilter, strScopes, strOneLevel, AppInstallFolderPath)
            Else
                objTypes = GetFilterForObjects(New List(Of String)(strReportName.Split("|"c)))
                If objTypes IsNot Nothing Then strFilter = ConstructCombinedFilter(String.Join("|", objTypes.Values))
                If DirectoryNaming.GetNamingContextDistinguishedName(HostName, ConnectAsUser, ConnectAsPassword, "defaultNamingContext", strNamingContext, varErrorInfo) Then
                    strScopes = New String() {CStr(strNamingContext)}
                    strOneLevel = New String() {"False"}
                End If
            End If
            If ISEmpty(strFilter) OrElse strScopes Is Nothing Then
                SetErrorInfo(strDBName, HostName, TargetHostName, strReportID, strReportName, -1, "The report has no LDAP filter or no container to search.", CLASS_NAME, "Collect")
                strStatus = ActiveDirectoryConstants.DB_REPORT_STATUS_ERROR
            Else
                For i = 0 To UBound(strScopes)
                    AddObjects(strDBName, strReportID, strFilter, strScopes(i), i <= UBound(strOneLevel) AndAlso CBool(strOneLevel(i)))
                Next
            End If
        Catch ex As Exception
            SetErrorInfo(strDBName, HostName, TargetHostName, strReportID, strReportName, Err.Number, ex.Message, CLASS_NAME, "Collect")
            strStatus = ActiveDirectoryConstants.DB_REPORT_STATUS_ERROR
        End Try
        SetReportCollectionStatus(DomainName, HostName, strReportID, strReportName, strDBName, strStatus)
        strCollectionStatus = GetReportStatus(strReportID, strDBName, DomainName, HostName)
        Return strStatus = ActiveDirectoryConstants.DB_REPORT_STATUS_COLLECTED
    End Function

    ''' <summary>The SQL over the objects the quick report strReportID found.</summary>
    Public Shadows ReadOnly Property Query(ByVal strReportID As String, ByVal strReportName As String) As String
        Get
            Return ReportQuery(strReportID, ARKADCollectionCOM.Support.Common.ReportTypeEnum.ReportTypeObjectQuickReports)
        End Get
    End Property

    ''' <summary>The SQL over the objects the custom query named strKey found.</summary>
    Public ReadOnly Property CustomQuery(ByVal strKey As String) As String
        Get
            Return ReportQuery(strKey, ARKADCollectionCOM.Support.Common.ReportTypeEnum.ReportTypeCustomLDAPQueries)
        End Get
    End Property

    Private Function ReportQuery(ByVal strReportID As String, ByVal iReportType As Short) As String
        Return AddReportFilterCriteria("Select " & REPORT_FIELDS & " From [tblQuickReports] where [DomainName] = " & Quotes(DomainName) & " and [HostName] = " & Quotes(HostName) & " and [Report ID] = " & Quotes(strReportID),
                                       strReportID, iReportType, REPORT_FIELDS.Split(","c))
    End Function

    ''' <summary>The query name of a custom query's report ID, the part after its first "-".</summary>
    Private Shared Function CustomQueryName(ByVal strReportID As String) As String
        Return strReportID.Split("-"c)(1)
    End Function

    ''' <summary>Adds a row for each object under strDN (its children only, with blnOneLevel) that strFilter matches.</summary>
    Private Sub AddObjects(ByVal strDBName As String, ByVal strReportID As String, ByVal strFilter As String, ByVal strDN As String, ByVal blnOneLevel As Boolean)
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim objRoot As DirectoryEntry = Nothing
        Dim objResults As SearchResultCollection
        Dim objClasses As ResultPropertyValueCollection

        Try
            If OpenConnection(objConn, strDBName) AndAlso OpenRecordSet(objRS, "SELECT * FROM [tblQuickReports] WHERE 1=2", objConn, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, AdoUseLocation.adUseServer) _
                AndAlso OpenDirectoryEntryObject(GetPathForDN(HostName, strDN), ConnectAsUser, ConnectAsPassword, AuthenticationTypes.Secure, objRoot) Then
                objResults = SearchTheDirectory(objRoot, strFilter, 1000, TimeSpan.FromMinutes(5), New String() {"name", "objectClass", "distinguishedName", "description", "whenCreated", "whenChanged"}, Nothing, If(blnOneLevel, SearchScope.OneLevel, SearchScope.Subtree))
                If objResults Is Nothing Then Throw New InvalidOperationException("The search of " & strDN & " for " & strFilter & " failed.")
                For Each objResult As SearchResult In objResults
                    objClasses = objResult.Properties("objectClass")
                    objRS.AddNew()
                    objRS("DomainName") = DomainName
                    objRS("HostName") = HostName
                    objRS("Report ID") = strReportID
                    objRS("Object Name") = MelteRio.ComputerAccount.FirstValue(objResult, "name")
                    ' The last objectClass value is the most specific class.
                    objRS("Object Class") = GetStandardizedObjectClassNamesAsDefinedPreviously(CStr(objClasses(objClasses.Count - 1)))
                    objRS("Distinguished Name") = MelteRio.ComputerAccount.FirstValue(objResult, "distinguishedName")
                    objRS("Description") = MelteRio.ComputerAccount.FirstValue(objResult, "description")
                    objRS("Created") = MelteRio.ComputerAccount.FirstValue(objResult, "whenCreated")
                    objRS("Modified") = MelteRio.ComputerAccount.FirstValue(objResult, "whenChanged")
                    objRS.Update()
                Next
                objResults.Dispose()
            End If
        Finally
            If objRoot IsNot Nothing Then objRoot.Dispose()
            CloseRecordset(objRS)
            CloseConnection(objConn)
        End Try
    End Sub

End Class
