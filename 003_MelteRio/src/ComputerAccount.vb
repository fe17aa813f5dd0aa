Imports System.DirectoryServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports ActiveDirectory

''' <summary>
''' Collects the Computer Accounts reports of ARKADManager60.ComputerAccount into the report
''' database, one report per CollectData call: from the domain's computer objects, or for the
''' insight report the value of each item put in with PutInsightReportItemObjects. Set HostName,
''' DomainName and the credentials before calling CollectData.
''' </summary>
Public Class ComputerAccount

    ''' <summary>
    ''' CLASS_NAME is passed to SetErrorInfo and WriteToLog as the class that raised the error.
    ''' </summary>
    Private Const CLASS_NAME As String = "MelteRio-ComputerAccount"
    ''' <summary>
    ''' CollectData, CollectComputers and AddComputerRows match strReportID against these IDs. An ID
    ''' that matches none still binds, enumerates and searches the domain, but AddComputerRows adds
    ''' no rows for it, because its Select Case has no Case Else, and the status stays "D".
    ''' </summary>
    Private Const GENERAL_REPORT_ID As String = "ComputerAccountReport1"
    Private Const MEMBEROF_REPORT_ID As String = "ComputerAccountReport2"
    Private Const OS_REPORT_ID As String = "ComputerAccountReport3"
    Private Const LOCATION_REPORT_ID As String = "ComputerAccountReport4"
    Private Const MANAGEDBY_REPORT_ID As String = "ComputerAccountReport5"
    Private Const OBJECT_REPORT_ID As String = "ComputerAccountReport6"
    Private Const SECURITY_REPORT_ID As String = "ComputerAccountReport7"
    Private Const AUDIT_REPORT_ID As String = "ComputerAccountReport8"
    ''' <summary>
    ''' The Deleted Objects report skips the tblADEnum enumeration and makes CollectComputers search
    ''' tombstones with its own filter.
    ''' </summary>
    Private Const DELETED_REPORT_ID As String = "ComputerAccountReport9"
    Private Const ADDITIONAL_REPORT_ID As String = "ComputerAccountReport10"
    ''' <summary>
    ''' CollectData checks this ID before anything else, so the insight report needs no directory
    ''' bind at all.
    ''' </summary>
    Private Const INSIGHT_REPORT_ID As String = "ComputerAccountInsightReport"

    ''' <summary>
    ''' Filled only by PutInsightReportItemObjects and read only by CollectInsightReport. Each item
    ''' is used late-bound, through its SourceSQLQuery, SourceDBName, ReportID and ReportName
    ''' members.
    ''' </summary>
    Private m_InsightReportItemObjects As Object

    Public Property ErrorLogFile As String
    ''' <summary>
    ''' HostName is the server in the LDAP path and the host whose tblADEnum rows
    ''' HasEnumeratedObjects looks for. It is also the HostName column of every row written and the
    ''' server handed to ConvertSIDToAccountName.
    ''' </summary>
    Public Property HostName As String
    ''' <summary>
    ''' TargetHostName is read only when the naming-context lookup fails, as a value passed to
    ''' SetErrorInfo.
    ''' </summary>
    Public Property TargetHostName As String
    Public Property DomainName As String
    ''' <summary>
    ''' These credentials are used for the naming-context lookup and for every DirectoryEntry this
    ''' class opens with Secure authentication.
    ''' </summary>
    Public Property ConnectAsUser As String
    Public Property ConnectAsPassword As String
    Public Property AppPath As String
    Public Property IsFromQuickReport As Boolean
    Public Property QuickReportID As String
    Public Property AppInstallFolderPath As String

    ''' <summary>
    ''' The items whose values the next collection of the insight report computes.
    ''' </summary>
    Public Sub PutInsightReportItemObjects(ByVal varInsightReportItemObjects As Object)
        m_InsightReportItemObjects = varInsightReportItemObjects
    End Sub

    ''' <summary>
    ''' Writes the report's rows into strReportTableName of strReportDBName and its status into
    ''' tblStatus there: "D", or "E" with a tblError row when the directory cannot be read. The
    ''' computers are listed in tblADEnum of strEnumDBName unless this host's rows are there
    ''' already; the Member Of report finds primary groups in tblADGroupEnum of
    ''' strGroupListDBName, which it fills when empty.
    ''' </summary>
    Public Sub CollectData(ByVal strReportID As String, ByVal iReportType As Short, ByVal strObjectClassName As String, ByVal strEnumDBName As String, ByVal strReportDBName As String, ByVal strReportTableName As String, ByVal lngWndHandle As Integer, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean, ByVal strGroupListDBName As String)
        ' The status turns to "E" only when the naming-context lookup fails or an exception
        ' reaches the Catch. A helper that just returns False, such as a failed OpenConnection,
        ' makes the collection write nothing but still leaves "D".
        Dim strStatus As String = "D"
        ' GetNamingContextDistinguishedName fills these two variables by reference. varErrorInfo
        ' is indexed 0 and 1 only on the failure branch.
        Dim strNamingContext As Object = Nothing
        Dim varErrorInfo As Object = Nothing
        Dim strLDAPPath As String

        Try
            If strReportID = INSIGHT_REPORT_ID Then
                CollectInsightReport(strReportDBName, strReportTableName)
            ElseIf DirectoryNaming.GetNamingContextDistinguishedName(HostName, ConnectAsUser, ConnectAsPassword, "defaultNamingContext", strNamingContext, varErrorInfo) Then
                strLDAPPath = "LDAP://" & HostName & "/" & strNamingContext
                ' Enumeration runs only when tblADEnum holds no row for this class and host. Every
                ' later report for the same host reuses the first one's list.
                If strReportID <> DELETED_REPORT_ID AndAlso Not HasEnumeratedObjects(strEnumDBName, strObjectClassName) Then
                    EnumerateDirectoryStructure(strLDAPPath, HostName, DomainName, ConnectAsUser, ConnectAsPassword, strObjectClassName, LDAP_FILTER_COMPUTER, SearchScope.Subtree, strEnumDBName, strReportID)
                End If
                ' GetRecordCount counts the whole table, not this host's rows. Any existing group
                ' list is therefore reused as it stands.
                If strReportID = MEMBEROF_REPORT_ID AndAlso GetRecordCount("tblADGroupEnum", strGroupListDBName) = 0 Then
                    EnumerateGroups(strLDAPPath, strGroupListDBName)
                End If
                ' This runs after both lists are filled, because the Member Of rows look up
                ' primary groups in tblADGroupEnum.
                CollectComputers(strReportID, strLDAPPath, strReportDBName, strReportTableName, strGroupListDBName)
            Else
                ' The message names the RootDSE bind, and the two error values come from the
                ' failed lookup.
                SetErrorInfo(strReportDBName, HostName, TargetHostName, strReportID, "Bind to: LDAP://" & HostName & "/RootDSE", varErrorInfo(0), varErrorInfo(1), CLASS_NAME, "CollectData")
                strStatus = "E"
            End If
        Catch ex As Exception
            ' Any exception from the report helpers ends up here, so a half-written report is
            ' still marked "E".
            WriteToLog(Err.Number, ex.Message, CLASS_NAME, "CollectData")
            strStatus = "E"
        End Try

        ' This sits outside the Try, so the status is written whether collection succeeded or
        ' failed.
        SetReportCollectionStatus(DomainName, HostName, strReportID, strReportID, strReportDBName, strStatus)
    End Sub

    ''' <summary>
    ''' Whether tblADEnum already lists objects of the class for this host.
    ''' </summary>
    Private Function HasEnumeratedObjects(ByVal strEnumDBName As String, ByVal strObjectClassName As String) As Boolean
        ' If the connection cannot open, the function returns its default of False. CollectData
        ' then runs the enumeration.
        Dim objConn As Object = Nothing
        Dim objCmd As Object
        Dim objRS As Object

        If OpenConnection(objConn, strEnumDBName) Then
            objCmd = CreateObject("ADODB.Command")
            objCmd.ActiveConnection = objConn
            ' The two ? placeholders are positional: they bind in the order the parameters are
            ' appended, ClassName first and then HostName.
            objCmd.CommandText = "SELECT [Name] FROM [tblADEnum] WHERE [ClassName] = ? AND [HostName] = ?"
            ' 202 and 1 are adVarWChar and adParamInput.
            objCmd.Parameters.Append(objCmd.CreateParameter("ClassName", 202, 1, 255, strObjectClassName))
            objCmd.Parameters.Append(objCmd.CreateParameter("HostName", 202, 1, 255, HostName))
            objRS = CreateObject("ADODB.Recordset")
            ' A forward-only, read-only cursor is enough, since only EOF is checked.
            objRS.Open(objCmd, Type.Missing, CursorType.adOpenForwardOnly, LockType.adLockReadOnly)
            HasEnumeratedObjects = Not objRS.EOF
            CloseRecordset(objRS)
            CloseConnection(objConn)
        End If
    End Function

    ''' <summary>
    ''' Lists the domain's groups in tblADGroupEnum with the token their members' primaryGroupID
    ''' holds, the last part of the group's SID.
    ''' </summary>
    Private Sub EnumerateGroups(ByVal strLDAPPath As String, ByVal strGroupListDBName As String)
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim objRoot As DirectoryEntry = Nothing
        Dim objSearcher As DirectorySearcher = Nothing
        Dim strSID As String = String.Empty

        ' Each open runs only if the one before succeeded. If any open fails, nothing is written,
        ' and the cleanup after End If still releases whatever did open. "WHERE 1=2" opens the
        ' table with its columns but no rows, ready for AddNew.
        If OpenConnection(objConn, strGroupListDBName) AndAlso OpenRecordSet(objRS, "SELECT * FROM [tblADGroupEnum] WHERE 1=2", objConn, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, AdoUseLocation.adUseServer) _
            AndAlso OpenDirectoryEntryObject(strLDAPPath, ConnectAsUser, ConnectAsPassword, AuthenticationTypes.Secure, objRoot) _
            AndAlso ARKADCollectionCOM.Support.Common.OpenDirectorySearcher(objRoot, SearchScope.Subtree, New String() {"cn", "distinguishedName", "objectSid"}, LDAP_FILTER_GROUP, objSearcher) Then
            For Each objResult As SearchResult In objSearcher.FindAll()
                GetStringSID(FirstValue(objResult, "objectSid"), strSID)
                objRS.AddNew()
                objRS("Name") = FirstValue(objResult, "cn")
                objRS("distinguishedName") = FirstValue(objResult, "distinguishedName")
                ' Everything after the last "-" of the SID string is kept. For example,
                ' "S-1-5-21-1-2-3-515" gives "515", the number a member's primaryGroupID holds.
                objRS("PrimaryGroupToken") = Mid(strSID, InStrRev(strSID, "-") + 1)
                objRS.Update()
            Next
            ' The searcher is disposed only inside the If, because it exists only when every open
            ' succeeded.
            objSearcher.Dispose()
        End If
        ' Cleanup runs outside the If, so a partial chain of opens is still closed.
        If objRoot IsNot Nothing Then objRoot.Dispose()
        CloseRecordset(objRS)
        CloseConnection(objConn)
    End Sub

    ''' <summary>
    ''' Searches the domain for its computers, or for the Deleted Objects report its deleted
    ''' computers, and adds each one's rows.
    ''' </summary>
    Private Sub CollectComputers(ByVal strReportID As String, ByVal strLDAPPath As String, ByVal strReportDBName As String, ByVal strReportTableName As String, ByVal strGroupListDBName As String)
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim objRoot As DirectoryEntry = Nothing
        Dim objSearcher As DirectorySearcher = Nothing
        Dim strFilter As String = LDAP_FILTER_COMPUTER

        ' The Deleted Objects report swaps the computer filter for one that matches only deleted
        ' computers.
        If strReportID = DELETED_REPORT_ID Then strFilter = "(&(isDeleted=TRUE)(objectClass=computer))"
        ' The attribute list covers every column any report writes. Each report reads only the
        ' attributes it needs.
        If OpenConnection(objConn, strReportDBName) AndAlso OpenRecordSet(objRS, "SELECT * FROM [" & strReportTableName & "] WHERE 1=2", objConn, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, AdoUseLocation.adUseServer) _
            AndAlso OpenDirectoryEntryObject(strLDAPPath, ConnectAsUser, ConnectAsPassword, AuthenticationTypes.Secure, objRoot) _
            AndAlso ARKADCollectionCOM.Support.Common.OpenDirectorySearcher(objRoot, SearchScope.Subtree, New String() {"name", "canonicalName", "distinguishedName", "sAMAccountName", "dNSHostName", "description", "userAccountControl", "lastLogon", "primaryGroupID", "memberOf", "operatingSystem", "operatingSystemVersion", "operatingSystemServicePack", "location", "managedBy", "objectClass", "whenCreated", "whenChanged", "uSNCreated", "uSNChanged", "nTSecurityDescriptor", "objectGUID", "objectSid", "lastKnownParent"}, strFilter, objSearcher) Then
            ' Tombstone must be set before FindAll, or the search does not return deleted objects.
            objSearcher.Tombstone = (strReportID = DELETED_REPORT_ID)
            For Each objResult As SearchResult In objSearcher.FindAll()
                AddComputerRows(strReportID, objResult, objRS, strGroupListDBName)
            Next
            objSearcher.Dispose()
        End If
        If objRoot IsNot Nothing Then objRoot.Dispose()
        CloseRecordset(objRS)
        CloseConnection(objConn)
    End Sub

    ''' <summary>
    ''' The columns of each report, as ARKADManager60.ComputerAccount creates its tables.
    ''' </summary>
    Private Sub AddComputerRows(ByVal strReportID As String, ByVal objResult As SearchResult, ByVal objRS As Object, ByVal strGroupListDBName As String)
        ' CInt of Nothing is 0. An object without userAccountControl therefore reads as having no
        ' flags set: not disabled, not trusted, a workstation or server.
        Dim intFlags As Integer = CInt(FirstValue(objResult, "userAccountControl"))
        ' canonicalName has the form "corp.local/Computers/PC1". It fills the fully-qualified-name
        ' column of most reports.
        Dim objFQDN As Object = FirstValue(objResult, "canonicalName")
        Dim strPrimaryGroupName As String
        Dim strGUID As String = String.Empty
        Dim strSID As String = String.Empty

        Select Case strReportID
            Case GENERAL_REPORT_ID
                ' TrimEnd turns "PC1$" into "PC1". The Role and Trust columns test single flag
                ' bits. Account is disabled is written as the text "True" or "False".
                AddComputerRow(objRS, objResult, "Fully qualified domain name of object", objFQDN, "Distinguished Name", FirstValue(objResult, "distinguishedName"),
                               "Computer name (pre-Windows 2000)", CStr(FirstValue(objResult, "sAMAccountName")).TrimEnd("$"c), "DNS name", FirstValue(objResult, "dNSHostName"),
                               "Role", IIf((intFlags And UserAccountFlags.ADS_UF_SERVER_TRUST_ACCOUNT) <> 0, "Domain Controller", "Workstation or Server"), "Description", FirstValue(objResult, "description"),
                               "Trust computer for delegation", IIf((intFlags And UserAccountFlags.ADS_UF_TRUSTED_FOR_DELEGATION) <> 0, "Yes", "No"),
                               "Account is disabled", CStr((intFlags And UserAccountFlags.ADS_UF_ACCOUNTDISABLE) <> 0), "Last Logon", GetLastLogon(objResult))
            Case MEMBEROF_REPORT_ID
                ' The primary group is not in memberOf, so it gets a row of its own.
                strPrimaryGroupName = LookupPrimaryGroupName(strGroupListDBName, CInt(FirstValue(objResult, "primaryGroupID")))
                For Each strGroupDN As String In objResult.Properties("memberOf")
                    ' Mid(…, 4) drops "CN=" from the first RDN. For example, "CN=Domain
                    ' Admins,CN=Users,DC=corp,DC=local" gives "Domain Admins". Every row repeats
                    ' the primary group's name. A computer with an empty memberOf gets no rows
                    ' from this loop.
                    AddComputerRow(objRS, objResult, "Fully qualified domain name of object", objFQDN, "Member of", Mid(Split(strGroupDN, ",")(0), 4), "Active Directory Folder", GetActiveDirectoryFolder(strGroupDN), "Primary group name", strPrimaryGroupName)
                Next
                ' The primary-group row is added only when the lookup found a name. A computer
                ' with neither memberOf values nor a known primary group gets no rows at all.
                If Not ISEmpty(strPrimaryGroupName) Then
                    ' The primary group's DN is not in the search result, so it is read back from
                    ' the group list by name.
                    AddComputerRow(objRS, objResult, "Fully qualified domain name of object", objFQDN, "Member of", strPrimaryGroupName, "Active Directory Folder", GetActiveDirectoryFolder(GetDNForGroupFromDB(strGroupListDBName, strPrimaryGroupName)), "Primary group name", strPrimaryGroupName)
                End If
            Case OS_REPORT_ID
                AddComputerRow(objRS, objResult, "Fully qualified domain name of object", objFQDN, "Operating System", FirstValue(objResult, "operatingSystem"), "Version", FirstValue(objResult, "operatingSystemVersion"), "Service Pack", FirstValue(objResult, "operatingSystemServicePack"))
            Case LOCATION_REPORT_ID
                AddComputerRow(objRS, objResult, "Fully qualified domain name of object", objFQDN, "Location", FirstValue(objResult, "location"))
            Case MANAGEDBY_REPORT_ID
                AddComputerRow(objRS, objResult, "Fully qualified domain name of object", objFQDN, "Managed by", FirstValue(objResult, "managedBy"))
            Case OBJECT_REPORT_ID
                ' The last objectClass value is the most specific class.
                AddComputerRow(objRS, objResult, "Fully qualified domain name of object", objFQDN, "Object class", objResult.Properties("objectClass")(objResult.Properties("objectClass").Count - 1),
                               "Created", FirstValue(objResult, "whenCreated"), "Modified", FirstValue(objResult, "whenChanged"), "Original USN", FirstValue(objResult, "uSNCreated"), "Current USN", FirstValue(objResult, "uSNChanged"))
            Case SECURITY_REPORT_ID, AUDIT_REPORT_ID
                ' The flag chooses the SACL for the Auditing report and the DACL for the Security
                ' report.
                AddAccessRuleRows(objRS, objResult, objFQDN, strReportID = AUDIT_REPORT_ID)
            Case DELETED_REPORT_ID
                ' The GUID and SID come back as bytes and are turned into strings. The Deleted
                ' column takes whenChanged, which the deletion itself updates.
                GetStringGUID(FirstValue(objResult, "objectGUID"), strGUID)
                GetStringSID(FirstValue(objResult, "objectSid"), strSID)
                AddComputerRow(objRS, objResult, "Object GUID", strGUID, "Object SID", strSID, "Created", FirstValue(objResult, "whenCreated"), "Deleted", FirstValue(objResult, "whenChanged"), "Last known parent", FirstValue(objResult, "lastKnownParent"))
            Case ADDITIONAL_REPORT_ID
                ' These two columns use the same flag test and the same last-logon conversion as
                ' the General report.
                AddComputerRow(objRS, objResult, "Fully qualified domain name of object", objFQDN, "Account is disabled", CStr((intFlags And UserAccountFlags.ADS_UF_ACCOUNTDISABLE) <> 0), "Last Logon", GetLastLogon(objResult))
        End Select
    End Sub

    ''' <summary>
    ''' One row per entry of the computer's permissions or, for the Auditing report, of its
    ''' auditing entries.
    ''' </summary>
    Public Sub AddAccessRuleRows(ByVal objRS As Object, ByVal objResult As SearchResult, ByVal objFQDN As Object, ByVal blnAuditing As Boolean)
        ' The descriptor is parsed from the raw nTSecurityDescriptor bytes, starting at offset 0.
        Dim objDescriptor As New RawSecurityDescriptor(CType(FirstValue(objResult, "nTSecurityDescriptor"), Byte()), 0)
        Dim objAcl As RawAcl = If(blnAuditing, objDescriptor.SystemAcl, objDescriptor.DiscretionaryAcl)
        ' The owner is resolved once per computer and repeated on every ACE row.
        Dim strOwner As String = GetAccountName(objDescriptor.Owner)
        Dim strType As String
        Dim strApplyTo As String

        ' A descriptor without the chosen ACL produces no rows for this computer.
        If objAcl Is Nothing Then Exit Sub
        For Each objAce As QualifiedAce In objAcl
            ' Audit rows show the AuditFlags names, such as "Success, Failure". Permission rows
            ' show "Allow" for AccessAllowed and "Deny" for any other qualifier.
            strType = If(blnAuditing, objAce.AuditFlags.ToString(), IIf(objAce.AceQualifier = AceQualifier.AccessAllowed, "Allow", "Deny"))
            ' An ACE with no inheritance applies only here. An inherit-only ACE applies only to
            ' descendants. Any other inheritable ACE applies to both.
            If objAce.InheritanceFlags = InheritanceFlags.None Then
                strApplyTo = "This object only"
            ElseIf (objAce.PropagationFlags And PropagationFlags.InheritOnly) <> 0 Then
                strApplyTo = "All descendant objects"
            Else
                strApplyTo = "This object and all descendant objects"
            End If
            ' Inherited is written as the text "True" or "False", and the SID falls back to its
            ' string form when no account name is found.
            AddComputerRow(objRS, objResult, "Fully qualified domain name of object", objFQDN, "Owner", strOwner, "Name", GetAccountName(objAce.SecurityIdentifier), "Type", strType,
                           "Permissions", GetPermissions(objAce.AccessMask), "Inherited", CStr(objAce.IsInherited), "Apply To", strApplyTo)
        Next
    End Sub

    ''' <summary>
    ''' Adds one row with the domain, the host and the computer's name, then the given columns and
    ''' values in pairs.
    ''' </summary>
    Private Sub AddComputerRow(ByVal objRS As Object, ByVal objResult As SearchResult, ByVal ParamArray varColumnsAndValues() As Object)
        Dim i As Integer

        ' Every report's table has these three leading columns, which are filled before the
        ' report's own pairs.
        objRS.AddNew()
        objRS("DomainName") = DomainName
        objRS("HostName") = HostName
        ' A deleted object's name carries a second line, "DEL:" and its GUID.
        objRS("Object Name") = Split(CStr(FirstValue(objResult, "name")), vbLf)(0)
        ' Even indexes are column names and odd indexes are their values. For example,
        ' ("Location", x, "Managed by", y) loops with i = 0 and 2 and sets two columns.
        For i = 0 To UBound(varColumnsAndValues) Step 2
            objRS(varColumnsAndValues(i)) = varColumnsAndValues(i + 1)
        Next
        objRS.Update()
    End Sub

    ''' <summary>
    ''' The account's name where the SID can be looked up, else the SID.
    ''' </summary>
    Private Function GetAccountName(ByVal objSID As SecurityIdentifier) As String
        ' The SID string is the starting value. It stays the result unless ConvertSIDToAccountName
        ' replaces it by reference.
        Dim strAccountName As String = objSID.Value
        ConvertSIDToAccountName(objSID, HostName, strAccountName)
        Return strAccountName
    End Function

    ''' <summary>
    ''' "Full Control", or the names of the rights in the mask.
    ''' </summary>
    Private Shared Function GetPermissions(ByVal intAccessMask As Integer) As String
        ' A mask holding every bit of &HF01FF is reported as "Full Control", whatever other bits
        ' it has.
        If (intAccessMask And &HF01FF) = &HF01FF Then Return "Full Control"
        ' Otherwise each AccessRights member that shares any bit with the mask is listed in enum
        ' order, minus its first Len("ADS_RIGHT_") characters, so ADS_RIGHT_X becomes "X". A mask
        ' that matches no member gives an empty string.
        Return String.Join(", ", [Enum].GetValues(GetType(AccessRights)).Cast(Of AccessRights)().Where(Function(r) (intAccessMask And r) <> 0).Select(Function(r) Mid(r.ToString(), Len("ADS_RIGHT_") + 1)))
    End Function

    ''' <summary>
    ''' lastLogon as a date, or Nothing when the computer never logged on at this DC.
    ''' </summary>
    Private Shared Function GetLastLogon(ByVal objResult As SearchResult) As Object
        ' CLng of Nothing is 0, so a missing lastLogon attribute gives Nothing as well.
        Dim lngLastLogon As Long = CLng(FirstValue(objResult, "lastLogon"))
        ' FromFileTime reads the value as 100-nanosecond ticks since 1601 UTC and returns local
        ' time.
        If lngLastLogon > 0 Then Return Date.FromFileTime(lngLastLogon)
        Return Nothing
    End Function

    ''' <summary>The first value of a property of a search result; Nothing when it has none.</summary>
    Public Shared Function FirstValue(ByVal objResult As SearchResult, ByVal strPropertyName As String) As Object
        ' A property that is absent or has no values gives Nothing. Callers that wrap this in
        ' CInt, CLng or CStr get 0 or an empty string.
        If objResult.Properties(strPropertyName).Count = 0 Then Return Nothing
        Return objResult.Properties(strPropertyName)(0)
    End Function

    ''' <summary>
    ''' One tblComputerInsight row per item with a query: the count the query gives in the item's
    ''' source database.
    ''' </summary>
    Private Sub CollectInsightReport(ByVal strReportDBName As String, ByVal strReportTableName As String)
        Dim objConn As Object = Nothing
        Dim objRS As Object = Nothing
        Dim objSourceConn As Object
        Dim objCount As Object

        ' The same empty-recordset trick as the other collectors: "WHERE 1=2" opens the table with
        ' its columns but no rows, ready for AddNew.
        If OpenConnection(objConn, strReportDBName) AndAlso OpenRecordSet(objRS, "SELECT * FROM [" & strReportTableName & "] WHERE 1=2", objConn, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, AdoUseLocation.adUseServer) Then
            For Each objItem As Object In m_InsightReportItemObjects
                ' The source connection is reset to Nothing for each item, so OpenConnection never
                ' receives the previous item's connection.
                objSourceConn = Nothing
                ' Items with an empty query, and items whose source database cannot open, are
                ' skipped and get no row.
                If Not ISEmpty(objItem.SourceSQLQuery) AndAlso OpenConnection(objSourceConn, objItem.SourceDBName) Then
                    ' Each query must return a column named CountOfItems. Only the first row's
                    ' value is used.
                    objCount = objSourceConn.Execute(objItem.SourceSQLQuery)("CountOfItems").Value
                    ' The source connection is closed before the row is written, so only the
                    ' report database stays open across the loop.
                    CloseConnection(objSourceConn)
                    objRS.AddNew()
                    objRS("DomainName") = DomainName
                    objRS("HostName") = HostName
                    objRS("Report ID") = objItem.ReportID
                    objRS("Report Name") = objItem.ReportName
                    ' The item's ReportName fills both the Report Name and Property Name columns.
                    objRS("Property Name") = objItem.ReportName
                    ' The same count is stored twice, as text and as a number.
                    objRS("Property ValueText") = CStr(objCount)
                    objRS("Property ValueNumeric") = objCount
                    objRS.Update()
                End If
            Next
        End If
        ' The recordset and connection are closed even when the open at the top failed.
        CloseRecordset(objRS)
        CloseConnection(objConn)
    End Sub

End Class
