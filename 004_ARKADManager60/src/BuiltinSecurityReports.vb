Imports System.DirectoryServices
Imports ActiveDirectory
Imports ARKADCollectionCOM.Support

''' <summary>
''' Built-in security reports: the permissions that accounts hold on containers. Collect reads
''' the access control list of each container the selection (BuiltinSecurityReportItemObject)
''' names, the domain when it names none, with the objects of its classes below it when the
''' container includes its sub-containers; for the accounts it names, or for every account when
''' it names none, it stores in the report database each permission entry (tblBRPermissions),
''' what each account may read, write, create and delete (tblBRAccountRights) and the tasks
''' delegated to it as the Delegation of Control wizard grants them (tblBRDelegation). The header
''' database that Collect is given lists that report database for the report. The report's
''' template (ReportType) picks what Query reports: 1 permissions, 2 account rights, 3 delegated
''' tasks; its FieldName the columns.
''' </summary>
Public Class BuiltinSecurityReports
    Inherits ADObjectInfoBase

    Private Const CLASS_NAME As String = "BuiltinSecurityReports"
    Private Const RIGHT_CREATE_DELETE As Integer = AccessRights.ADS_RIGHT_DS_CREATE_CHILD Or AccessRights.ADS_RIGHT_DS_DELETE_CHILD
    Private Const RIGHT_READ_WRITE As Integer = AccessRights.ADS_RIGHT_DS_READ_PROP Or AccessRights.ADS_RIGHT_DS_WRITE_PROP
    Private Const GUID_GENERATE_RSOP_PLANNING As String = "{B7B1B3DD-AB09-4242-9E30-9980E5D322F7}"
    Private Const GUID_GENERATE_RSOP_LOGGING As String = "{B7B1B3DE-AB09-4242-9E30-9980E5D322F7}"

    ''' <summary>Table and columns of each template.</summary>
    Private Shared ReadOnly Templates As New Dictionary(Of Integer, String()) From {
        {1, {"tblBRPermissions", "[Object Name],[Account Name],[ACE Type],[Permission],[Applies To],[Inherited]"}},
        {2, {"tblBRAccountRights", "[Object Name],[Account Name],[Read],[Write],[Create Child Objects],[Delete Child Objects]"}},
        {3, {"tblBRDelegation", "[Object Name],[Account Name],[Delegated Task]"}}}

    ''' <summary>The rights of an access mask, with the names the permission reports give them.</summary>
    Private Shared ReadOnly PermissionNames As Object(,) = {
        {&H20094, Common.G_READ}, {&H20028, Common.G_WRITE},
        {AccessRights.ADS_RIGHT_DS_READ_PROP, Common.G_READ_ALL_PROPERTIES}, {AccessRights.ADS_RIGHT_DS_WRITE_PROP, Common.G_WRITE_ALL_PROPERTIES},
        {AccessRights.ADS_RIGHT_ACTRL_DS_LIST, Common.G_LIST_CONTENTS}, {AccessRights.ADS_RIGHT_READ_CONTROL, Common.G_READ_PERMISSIONS},
        {AccessRights.ADS_RIGHT_WRITE_DAC, Common.G_MODIFY_PERMISSIONS}, {AccessRights.ADS_RIGHT_WRITE_OWNER, Common.G_MODIFY_OWNER},
        {AccessRights.ADS_RIGHT_DS_SELF, Common.G_ALL_VALIDATED_WRITES}, {AccessRights.ADS_RIGHT_DS_CONTROL_ACCESS, Common.G_ALL_EXTENDED_RIGHTS},
        {AccessRights.ADS_RIGHT_DELETE, Common.G_DELETE}, {AccessRights.ADS_RIGHT_DS_DELETE_TREE, Common.G_DELETE_SUBTREE},
        {AccessRights.ADS_RIGHT_DS_DELETE_CHILD, Common.G_DELETE_ALL_CHILD_OBJECTS}, {AccessRights.ADS_RIGHT_DS_CREATE_CHILD, Common.G_CREATE_ALL_CHILD_OBJECTS}}

    ''' <summary>
    ''' The grants of the Delegation of Control wizard, as the DELEGATION_CONTROL flags that
    ''' InterpretDelegatedAccessMask reads: the rights an allow entry holds, the class, attribute
    ''' or extended right it names and the class of the objects it is inherited to ("" none).
    ''' </summary>
    Private Shared ReadOnly DelegationGrants As Object(,) = {
        {RIGHT_CREATE_DELETE, GUID_USER_OBJECT, "", DELEGATION_CONTROL_CREATE_DELETE_USER_OBJECTS},
        {FULL_CONTROL_PERMISSION, "", GUID_USER_OBJECT, DELEGATION_CONTROL_USER_FULL_CONTROL},
        {RIGHT_READ_WRITE, GUID_PASSWORDLASTSET_PROPERTY, GUID_USER_OBJECT, DELEGATION_CONTROL_USER_READ_WRITE_PWDLASTSET},
        {AccessRights.ADS_RIGHT_DS_WRITE_PROP, GUID_PASSWORDLASTSET_PROPERTY, GUID_USER_OBJECT, DELEGATION_CONTROL_WRITE_USER_PWD_LAST_SET},
        {AccessRights.ADS_RIGHT_DS_CONTROL_ACCESS, GUID_RESET_PASSWORD, GUID_USER_OBJECT, DELEGATION_CONTROL_USER_RESET_PASSWORD},
        {AccessRights.ADS_RIGHT_DS_READ_PROP, "", GUID_USER_OBJECT, DELEGATION_CONTROL_USER_READ_ALL_PROPERTIES},
        {RIGHT_CREATE_DELETE, GUID_GROUP_OBJECT, "", DELEGATION_CONTROL_CREATE_DELETE_GROUP_OBJECTS},
        {FULL_CONTROL_PERMISSION, "", GUID_GROUP_OBJECT, DELEGATION_CONTROL_GROUP_FULL_CONTROL},
        {RIGHT_READ_WRITE, GUID_MEMBER_PROPERTY, GUID_GROUP_OBJECT, DELEGATION_CONTROL_READ_WRITE_MEMBERS},
        {RIGHT_READ_WRITE, GUID_GPOPTIONS_PROPERTY, "", DELEGATION_CONTROL_READ_WRITE_GPOPTIONS},
        {RIGHT_READ_WRITE, GUID_GPLINKS_PROPERTY, "", DELEGATION_CONTROL_READ_WRITE_GPLINK},
        {AccessRights.ADS_RIGHT_DS_CONTROL_ACCESS, GUID_GENERATE_RSOP_PLANNING, "", DELEGATION_CONTROL_GENERATE_RESULTANT_SET_OF_POLICY_PLANNING},
        {AccessRights.ADS_RIGHT_DS_CONTROL_ACCESS, GUID_GENERATE_RSOP_LOGGING, "", DELEGATION_CONTROL_GENERATE_RESULTANT_SET_OF_POLICY_LOGGING},
        {RIGHT_CREATE_DELETE, GUID_INETORGPERSON_OBJECT, "", DELEGATION_CONTROL_CREATE_DELETE_INETORGPERSON_OBJECTS},
        {FULL_CONTROL_PERMISSION, "", GUID_INETORGPERSON_OBJECT, DELEGATION_CONTROL_INETORGPERSON_FULL_CONTROL},
        {RIGHT_READ_WRITE, GUID_PASSWORDLASTSET_PROPERTY, GUID_INETORGPERSON_OBJECT, DELEGATION_CONTROL_INETORGPERSON_READ_WRITE_PWDLASTSET},
        {AccessRights.ADS_RIGHT_DS_WRITE_PROP, GUID_PASSWORDLASTSET_PROPERTY, GUID_INETORGPERSON_OBJECT, DELEGATION_CONTROL_WRITE_INETORGPERSON_PWD_LAST_SET},
        {AccessRights.ADS_RIGHT_DS_CONTROL_ACCESS, GUID_RESET_PASSWORD, GUID_INETORGPERSON_OBJECT, DELEGATION_CONTROL_INETORGPERSON_RESET_PASSWORD},
        {AccessRights.ADS_RIGHT_DS_READ_PROP, "", GUID_INETORGPERSON_OBJECT, DELEGATION_CONTROL_INETORGPERSON_READ_ALL_PROPERTIES},
        {AccessRights.ADS_RIGHT_DS_CREATE_CHILD, GUID_COMPUTER_OBJECT, "", DELEGATION_CONTROL_CREATE_COMPUTER_OBJECTS},
        {RIGHT_CREATE_DELETE, GUID_MS_WMI_SOM_OBJECT, "", DELEGATION_CONTROL_CREATE_DELETE_MSWMI_SOM_OBJECTS},
        {FULL_CONTROL_PERMISSION, "", GUID_MS_WMI_SOM_OBJECT, DELEGATION_CONTROL_MSWMI_SOM_FULL_CONTROL}}

    Private ReadOnly m_GuidNames As New Dictionary(Of String, String)

    Public Property BuiltinSecurityReportItemObject As BuiltinSecurityReportSelInfo

    ''' <summary>
    ''' Collects the report of the selection into the report database that GetReportDatabaseName
    ''' names for iReportType and the report's ID, and records that database for the report in the
    ''' header database strDatabaseName (in AppPath), replacing what an earlier collection stored.
    ''' strCollectionStatus gets the report's status.
    ''' </summary>
    Public Shadows Function Collect(ByRef strCollectionStatus As String, ByVal strObjectName As String, ByVal iReportType As Short, ByVal strDatabaseName As String, ByVal lngWndHandle As Integer, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean) As Boolean
        Dim objSelection As BuiltinSecurityReportSelInfo = BuiltinSecurityReportItemObject
        Dim strHeaderDBName As String = CurrentPath(strDatabaseName)
        Dim strReportDBName As String = String.Empty
        Dim strStatus As String = ActiveDirectoryConstants.DB_REPORT_STATUS_COLLECTED

        GetReportDatabaseName(HostName, iReportType, String.Empty, objSelection.ReportID, strReportDBName)
        strReportDBName = CurrentPath(strReportDBName)
        If Not CreateReportDatabase(strHeaderDBName, "Create table [tblReportInfo] ([Domain Name] Text(255), [Host Name] Text(255), [Report Name] Text(255), [Report Database Path Name] Memo)") _
            OrElse Not CreateReportDatabase(strReportDBName,
                "Create table [tblBRPermissions] ([DomainName] Text(255), [HostName] Text(255), [Object Name] Memo, [Account Name] Text(255), [ACE Type] Text(10), [Permission] Memo, [Applies To] Memo, [Inherited] Text(6))",
                "Create table [tblBRAccountRights] ([DomainName] Text(255), [HostName] Text(255), [Object Name] Memo, [Account Name] Text(255), [Read] Text(6), [Write] Text(6), [Create Child Objects] Long, [Delete Child Objects] Long)",
                "Create table [tblBRDelegation] ([DomainName] Text(255), [HostName] Text(255), [Object Name] Memo, [Account Name] Text(255), [Delegated Task] Text(255))") Then
            Return False
        End If

        ExecuteCommand(strHeaderDBName, "Delete from [tblReportInfo] where [Domain Name] = ? and [Host Name] = ? and [Report Name] = ?", DomainName, HostName, objSelection.ReportID)
        For Each strTable As String In {"tblBRPermissions", "tblBRAccountRights", "tblBRDelegation", "tblStatus"}
            ExecuteCommand(strReportDBName, "Delete from [" & strTable & "] where [DomainName] = ? and [HostName] = ?", DomainName, HostName)
        Next
        ExecuteCommand(strReportDBName, "Delete from [tblError] where [Src] = ? and [ReportName] = ?", HostName, objSelection.ReportID)
        Try
            For Each strDN As String In GetObjectsToScan(objSelection)
                AddPermissions(strReportDBName, strDN, objSelection.AccountName)
            Next
        Catch ex As Exception
            SetErrorInfo(strReportDBName, HostName, TargetHostName, objSelection.ReportID, objSelection.ReportName, Err.Number, ex.Message, CLASS_NAME, "Collect")
            strStatus = ActiveDirectoryConstants.DB_REPORT_STATUS_ERROR
        End Try
        SetReportCollectionStatus(DomainName, HostName, objSelection.ReportID, objSelection.ReportName, strReportDBName, strStatus)
        SavePermissionsReportHeaderInfo(strHeaderDBName, DomainName, HostName, objSelection.ReportID, strReportDBName)
        strCollectionStatus = GetReportStatus(objSelection.ReportID, strReportDBName, DomainName, HostName)
        Return strStatus = ActiveDirectoryConstants.DB_REPORT_STATUS_COLLECTED
    End Function

    ''' <summary>The SQL of the report's template over a report database, with the columns the report names.</summary>
    Public Shadows ReadOnly Property Query(ByVal strReportID As String) As String
        Get
            Dim objSelection As BuiltinSecurityReportSelInfo = BuiltinSecurityReportItemObject
            Dim strTemplate As String() = Nothing
            Dim strFields As String

            If Not Templates.TryGetValue(CInt(objSelection.ReportType), strTemplate) Then Return String.Empty
            strFields = strTemplate(1)
            If objSelection.FieldName IsNot Nothing AndAlso UBound(objSelection.FieldName) >= 0 Then
                strFields = "[" & String.Join("],[", CType(objSelection.FieldName, String())) & "]"
            End If
            Return AddReportFilterCriteria("Select " & strFields & " From [" & strTemplate(0) & "] where [DomainName] = " & Quotes(DomainName) & " and [HostName] = " & Quotes(HostName),
                                           strReportID, ARKADCollectionCOM.Support.Common.ReportTypeEnum.ReportTypeObjectBasedBuiltinReport, strFields.Split(","c))
        End Get
    End Property

    ''' <summary>
    ''' The DNs of the selected containers (the domain's when there are none) and, of a container
    ''' that includes its sub-containers, of each object below it of the selected classes
    ''' (organizational units and containers when none are selected).
    ''' </summary>
    Private Function GetObjectsToScan(ByVal objSelection As BuiltinSecurityReportSelInfo) As List(Of String)
        Dim objDNs As New List(Of String)
        Dim strNamingContext As Object = Nothing
        Dim varErrorInfo As Object = Nothing
        Dim strClasses As String() = {"organizationalUnit", "container"}
        Dim strFilter As String
        Dim objRoot As DirectoryEntry = Nothing
        Dim objResults As SearchResultCollection
        Dim i As Integer

        If objSelection.ContainerDN Is Nothing Then
            If Not DirectoryNaming.GetNamingContextDistinguishedName(HostName, ConnectAsUser, ConnectAsPassword, "defaultNamingContext", strNamingContext, varErrorInfo) Then Throw New InvalidOperationException(CStr(varErrorInfo(1)))
            objDNs.Add(CStr(strNamingContext))
            Return objDNs
        End If
        If objSelection.ADObjectName IsNot Nothing AndAlso UBound(objSelection.ADObjectName) >= 0 Then strClasses = CType(objSelection.ADObjectName, String())
        strFilter = "(|(objectClass=" & String.Join(")(objectClass=", strClasses) & "))"
        For i = 0 To UBound(objSelection.ContainerDN)
            objDNs.Add(CStr(objSelection.ContainerDN(i)(1)))
            If CBool(objSelection.IncludeSubContainers(i)(1)) AndAlso OpenDirectoryEntryObject(GetPathForDN(HostName, objDNs.Last()), ConnectAsUser, ConnectAsPassword, AuthenticationTypes.Secure, objRoot) Then
                objResults = SearchTheDirectory(objRoot, strFilter, 1000, TimeSpan.FromMinutes(5), New String() {"distinguishedName"}, Nothing, SearchScope.Subtree)
                If objResults Is Nothing Then Throw New InvalidOperationException("The search of " & objDNs.Last() & " for " & strFilter & " failed.")
                For Each objResult As SearchResult In objResults
                    If Not objDNs.Contains(CStr(objResult.Properties("distinguishedName")(0))) Then objDNs.Add(CStr(objResult.Properties("distinguishedName")(0)))
                Next
                objResults.Dispose()
                objRoot.Dispose()
            End If
        Next
        Return objDNs
    End Function

    ''' <summary>Adds the rows of the object strDN for the accounts varAccountNames names (Nothing: every account).</summary>
    Private Sub AddPermissions(ByVal strDBName As String, ByVal strDN As String, ByVal varAccountNames As Object)
        Dim objObject As Object = Nothing
        Dim varErrorInfo As Object = Nothing
        Dim objAcl As Object
        Dim colSecurityInfo As New List(Of AccessControlEntry)
        Dim colExtendedRights As New Dictionary(Of String, ExtendedRightInfo)
        Dim colDelegatedRights As New Dictionary(Of String, DelegatedRightInfo)
        Dim objConn As Object = Nothing
        Dim intGrants As Integer
        Dim i As Integer

        If Not ADsOpenObject(GetPathForDN(HostName, strDN), ConnectAsUser, ConnectAsPassword, objObject, varErrorInfo) Then Throw New InvalidOperationException(CStr(varErrorInfo(1)))
        objObject.GetInfoEx(New Object() {"nTSecurityDescriptor"}, 0)
        objAcl = objObject.Get("nTSecurityDescriptor").DiscretionaryAcl

        For Each objAce As Object In objAcl
            If Not IsSelectedAccount(objAce.Trustee, varAccountNames) Then Continue For
            AddSecurityInfoToCollection(If(objAce.AceType = 0 OrElse objAce.AceType = 5, "Allow", "Deny"), GetPermissionText(objAce.AccessMask), CStr(objAce.Trustee),
                                        GetAppliesTo(objAce), CStr((objAce.AceFlags And &H10) <> 0), colSecurityInfo)
            If objAce.AceType <> 0 AndAlso objAce.AceType <> 5 Then Continue For
            intGrants = 0
            For i = 0 To DelegationGrants.GetUpperBound(0)
                If (objAce.AccessMask And DelegationGrants(i, 0)) = DelegationGrants(i, 0) AndAlso DelegationGrants(i, 1) = objAce.ObjectType AndAlso DelegationGrants(i, 2) = objAce.InheritedObjectType Then
                    intGrants = intGrants Or DelegationGrants(i, 3)
                End If
            Next
            If intGrants = 0 Then Continue For
            If colDelegatedRights.ContainsKey(objAce.Trustee) Then
                colDelegatedRights(objAce.Trustee).CumulativeAccessMaskValue = colDelegatedRights(objAce.Trustee).CumulativeAccessMaskValue Or intGrants
            Else
                AddDelegatedRightInfoToCollection(colDelegatedRights, CStr(objAce.Trustee), intGrants)
            End If
        Next
        IsCreateOrDeleteRightPresentInACL(objAcl, colExtendedRights)

        If Not OpenConnection(objConn, strDBName) Then Throw New InvalidOperationException("Could not open " & strDBName)
        Try
            For Each objEntry As AccessControlEntry In colSecurityInfo
                AddRow(objConn, "tblBRPermissions", strDN, objEntry.AccountName, "ACE Type", objEntry.ACEType, "Permission", objEntry.Permission, "Applies To", objEntry.ObjectNameToWhichACEApplies, "Inherited", objEntry.InheritedAce)
            Next
            For Each objRight As ExtendedRightInfo In colExtendedRights.Values
                If IsSelectedAccount(objRight.UserName, varAccountNames) Then
                    AddRow(objConn, "tblBRAccountRights", strDN, objRight.UserName, "Read", CStr(objRight.ReadRightPresent), "Write", CStr(objRight.WriteRightPresent), "Create Child Objects", objRight.CreateRightCount, "Delete Child Objects", objRight.DeleteRightCount)
                End If
            Next
            For Each objDelegated As DelegatedRightInfo In colDelegatedRights.Values
                InterpretDelegatedAccessMask(objDelegated)
                For Each strTask As String In objDelegated.DelegatedTasks
                    AddRow(objConn, "tblBRDelegation", strDN, objDelegated.AccountName, "Delegated Task", strTask)
                Next
            Next
        Finally
            CloseConnection(objConn)
        End Try
    End Sub

    ''' <summary>True with no account names, or when strTrustee ("CORP\SalesTeam") or its name after the "\" is one of them.</summary>
    Private Shared Function IsSelectedAccount(ByVal strTrustee As String, ByVal varAccountNames As Object) As Boolean
        If varAccountNames Is Nothing Then Return True
        For Each varAccount As Object In varAccountNames
            If String.Equals(strTrustee, CStr(varAccount(1)), StringComparison.OrdinalIgnoreCase) OrElse strTrustee.EndsWith("\" & CStr(varAccount(1)), StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>"Full Control", or the names of the rights in the mask; Read and Write stand for the rights they group.</summary>
    Private Shared Function GetPermissionText(ByVal intAccessMask As Integer) As String
        Dim strNames As New List(Of String)
        Dim intNotNamed As Integer = intAccessMask
        Dim i As Integer

        If (intAccessMask And FULL_CONTROL_PERMISSION) = FULL_CONTROL_PERMISSION Then Return Common.G_FULL_CONTROL
        For i = 0 To PermissionNames.GetUpperBound(0)
            If (intAccessMask And PermissionNames(i, 0)) = PermissionNames(i, 0) AndAlso (intNotNamed And PermissionNames(i, 0)) <> 0 Then
                strNames.Add(PermissionNames(i, 1))
                intNotNamed = intNotNamed And Not PermissionNames(i, 0)
            End If
        Next
        Return String.Join(", ", strNames)
    End Function

    ''' <summary>
    ''' The class, attribute or extended right an entry names and the class of the objects it is
    ''' inherited to ("User-Force-Change-Password, user objects"); "" for an entry on the whole object.
    ''' </summary>
    Private Function GetAppliesTo(ByVal objAce As Object) As String
        Dim strNames As New List(Of String)
        If objAce.ObjectType <> "" Then strNames.Add(GetGuidName(objAce.ObjectType))
        If objAce.InheritedObjectType <> "" Then strNames.Add(GetGuidName(objAce.InheritedObjectType) & " objects")
        Return String.Join(", ", strNames)
    End Function

    ''' <summary>
    ''' The name of the schema class or attribute, else of the extended right, property set or
    ''' validated write, that a GUID ("{...}") stands for; the GUID when the directory has none.
    ''' </summary>
    Private Function GetGuidName(ByVal strGUID As String) As String
        Dim strName As String = Nothing
        Dim strNamingContext As Object = Nothing
        Dim varErrorInfo As Object = Nothing
        Dim objRights As DirectoryEntry = Nothing

        If m_GuidNames.TryGetValue(strGUID, strName) Then Return strName
        If DirectoryNaming.GetNamingContextDistinguishedName(HostName, ConnectAsUser, ConnectAsPassword, "configurationNamingContext", strNamingContext, varErrorInfo) _
            AndAlso Not GetSchemaNameForGUID(strName, New Guid(strGUID), GetPathForDN(HostName, "CN=Schema," & strNamingContext), ConnectAsUser, ConnectAsPassword) _
            AndAlso OpenDirectoryEntryObject(GetPathForDN(HostName, "CN=Extended-Rights," & strNamingContext), ConnectAsUser, ConnectAsPassword, AuthenticationTypes.Secure, objRights) Then
            strName = GetExtendedRightNameForGUID(strGUID.Trim("{"c, "}"c), objRights)
            objRights.Dispose()
        End If
        If ISEmpty(strName) Then strName = strGUID
        m_GuidNames(strGUID) = strName
        Return strName
    End Function

    ''' <summary>Adds a row with the domain, the host, the object and the account, then the given columns and values in pairs.</summary>
    Private Sub AddRow(ByVal objConn As Object, ByVal strTable As String, ByVal strDN As String, ByVal strAccountName As String, ByVal ParamArray varColumnsAndValues() As Object)
        Dim objRS As Object = Nothing
        Dim i As Integer

        If OpenRecordSet(objRS, "SELECT * FROM [" & strTable & "] WHERE 1=2", objConn, CursorType.adOpenForwardOnly, LockType.adLockOptimistic, AdoUseLocation.adUseServer) Then
            objRS.AddNew()
            objRS("DomainName") = DomainName
            objRS("HostName") = HostName
            objRS("Object Name") = strDN
            objRS("Account Name") = strAccountName
            For i = 0 To UBound(varColumnsAndValues) Step 2
                objRS(varColumnsAndValues(i)) = varColumnsAndValues(i + 1)
            Next
            objRS.Update()
            CloseRecordset(objRS)
        End If
    End Sub

End Class
