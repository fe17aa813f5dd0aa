Option Strict Off
Option Explicit On

Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement

Namespace ActiveDirectory
Partial Module DirectoryHelpers

    ''' <summary>
    ''' Returns the domain's DNS name by binding twice: first to rootDSE to learn
    ''' defaultNamingContext, then to that naming-context object to read its canonicalName. On any
    ''' failure nothing is assigned, so the function returns Nothing.
    ''' </summary>
    Public Function GetDomainDNSName(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String) As String

        Dim objError As Object
        Dim objRootDSE As Object
        Dim objDSE As Object = Nothing
        objRootDSE = Nothing

        Dim strLDAP As String
        Dim strFQDN As String = ""

        Try


            strLDAP = "LDAP://" & strHostName & "/RootDSE"
            If ADsOpenObject(strLDAP, strUserName, strPassword, objDSE, objError) Then
                strLDAP = Replace(strLDAP, "/RootDSE", String.Empty) & "/" & objDSE.Get("defaultNamingContext")

                If ADsOpenObject(strLDAP, strUserName, strPassword, objRootDSE, objError) Then

                    ' canonicalName is a constructed attribute, so it must be requested explicitly
                    ' with GetInfoEx before Get can return it.
                    objRootDSE.GetInfoEx(New Object() {"canonicalName"}, 0)
                    strFQDN = objRootDSE.Get("canonicalName")
                    ' The canonical name of a domain head ends in "/", e.g. "corp.example.com/"
                    ' (17 characters) is cut to its first 16, "corp.example.com". An empty value
                    ' would make the length -1, which raises and is logged by the Catch.
                    strFQDN = Left$(strFQDN, Len(strFQDN) - 1)
                    GetDomainDNSName = strFQDN
                Else
                    ' objError is filled by ADsOpenObject, and its first two elements are passed
                    ' in the same positions as Err.Number and Err.Description in the Catch below.
                    Call WriteToLog(objError(0), objError(1), "ADManager-mGlob-DataCom", "GetDomianDNSName")
                End If
            Else
                Call WriteToLog(objError(0), objError(1), "ADManager-mGlob-DataCom", "GetDomianDNSName")
            End If

        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "GetDomianDNSName")
        Finally
            objDSE = Nothing
            objRootDSE = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads one attribute of a server's rootDSE, such as a naming context, and returns it as a
    ''' string. It returns Nothing when the DC name is empty, when the attribute is absent, or on
    ''' error.
    ''' </summary>
    Public Function GetDomainControllerProperties(ByVal strDCName As String, ByVal strUserName As String, ByVal strPassWord As String, ByVal strPropertyName As String) As String
        Dim objDirectoryEntry As DirectoryEntry
        Dim strADsPath As String

        Dim result As String = Nothing
        objDirectoryEntry = Nothing
        strADsPath = String.Empty

        Try
            If String.IsNullOrEmpty(strDCName) = False Then
                strADsPath = "LDAP://" & strDCName & "/rootDSE"
                ' The Boolean result is not checked; the Nothing test below covers the case where
                ' no entry was created.
                OpenDirectoryEntryObject(strADsPath, strUserName, strPassWord, AuthenticationTypes.Secure, objDirectoryEntry)

                If objDirectoryEntry IsNot Nothing Then

                    ' Constructing a DirectoryEntry does not contact the server, so bind or
                    ' credential failures first surface here and go to the Catch.
                    If (objDirectoryEntry.Properties.Contains(strPropertyName)) Then
                        result = objDirectoryEntry.Properties(strPropertyName).Value
                    Else
                        ' No runtime error is pending here, so Err.Number carries no error code
                        ' for this log entry.
                        WriteToLog(Err.Number, "Property name doesn't exists. Propertyname =" & strPropertyName + "DC Name = " + strDCName, "ADManager-mGlob-DataCom", "GetDomainControllerProperties")
                    End If

                End If
            End If
            Return result
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ADManager-mGlob-DataCom", "GetDomainControllerProperties")
            Return Nothing
        Finally
            If objDirectoryEntry IsNot Nothing Then
                objDirectoryEntry.Dispose()
            End If
            strADsPath = String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Copies the distinguishedName, name and ADsPath of every object matching strLDAPFilter under
    ''' a root path into tblADEnum. Each row is tagged with the host and strObjectClassName. The
    ''' root is either given or derived from rootDSE. Errors are recorded with SetErrorInfo, and
    ''' control reaches the True assignment after handled errors too, because the handler ends in
    ''' Resume Next.
    ''' </summary>
    Public Function EnumerateDirectoryStructure(ByVal strRootADsPath As String _
                                        , ByVal strHostName As String _
                                        , ByVal strDomainName As String _
                                        , ByVal strUserName As String _
                                        , ByVal strPassword As String _
                                        , ByVal strObjectClassName As String _
                                        , ByVal strLDAPFilter As String _
                                        , ByVal scope As SearchScope _
                                        , ByVal strEnumerationDBName As String _
                                        , ByVal strReportID As String) As Boolean



        ' Unstructured handling is used throughout, so every failing statement jumps to ErrHnd and
        ' then resumes at the statement after it.
        On Error GoTo ErrHnd
        Dim strADsPath As String

        Dim objConnection As Object = Nothing
        Dim objRS As Object = Nothing

        Dim objRootEntry As DirectoryEntry = Nothing
        Dim objDirectorySearch As DirectorySearcher = Nothing
        Dim swResults As SearchResultCollection
        Dim strDefaultNamingContext As String = String.Empty

        If String.IsNullOrEmpty(strRootADsPath) Then
            strADsPath = "LDAP://" & strHostName & "/rootDSE"
            If OpenDirectoryEntryObject(strADsPath, strUserName, strPassword, AuthenticationTypes.Secure, objRootEntry) Then
                ' The class name picks the naming context to search: "Site" and
                ' "DomainNamingMasterFSMO" use the configuration partition, "SchemaMasterFSMO" the
                ' schema partition, and anything else the domain partition.
                If strObjectClassName = "Site" _
               OrElse strObjectClassName = "DomainNamingMasterFSMO" Then
                    ' Indexing (0) on an absent attribute raises, which goes to ErrHnd.
                    strDefaultNamingContext = objRootEntry.Properties("configurationNamingContext")(0).ToString()
                ElseIf strObjectClassName = "SchemaMasterFSMO" Then
                    strDefaultNamingContext = objRootEntry.Properties("schemaNamingContext")(0).ToString()
                Else
                    strDefaultNamingContext = objRootEntry.Properties("defaultNamingContext")(0).ToString()
                End If

                ' If the context comes back empty, strADsPath keeps the rootDSE path, and the
                ' later search uses that as its base.
                If (String.IsNullOrEmpty(strDefaultNamingContext) = False) Then
                    strADsPath = "LDAP://" & strHostName & "/" & strDefaultNamingContext
                    ' The entry is released here because objRootEntry is reassigned to the search
                    ' root further down.
                    objRootEntry.Close()
                    objRootEntry.Dispose()
                End If


            End If
        Else

            If strRootADsPath.Contains("LDAP:") Then
                strADsPath = strRootADsPath

            Else
                strADsPath = "LDAP://" & strHostName & "/" & strRootADsPath

            End If
        End If


        If OpenConnection(objConnection, strEnumerationDBName) = True Then
            ' The always-false WHERE returns no rows but still exposes the table's columns, giving
            ' an updatable recordset for AddNew without loading existing data.
            Dim strSql As String = "SELECT * FROM tblADEnum WHERE 1=2"
            If OpenRecordSet(objRS, strSql, objConnection, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockOptimistic, ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then


                If OpenDirectoryEntryObject(strADsPath, strUserName, strPassword, AuthenticationTypes.Secure, objRootEntry) Then

                    ' Only these four attributes are requested, so each result carries at most
                    ' them, and the loop reads nothing else.
                    If ARKADCollectionCOM.Support.Common.OpenDirectorySearcher(objRootEntry, scope, New String() {"distinguishedName", "name", "cn", "ADsPath"}, strLDAPFilter, objDirectorySearch) Then

                        ' Err is cleared so the check below reflects only FindAll.
                        Err.Clear()
                        swResults = objDirectorySearch.FindAll()


                        If Err.Number = 0 Then
                            If swResults IsNot Nothing Then


                                ' Inside the loop an error on one result must not abandon the
                                ' rest, so each failing statement is skipped instead of jumping to
                                ' ErrHnd.
                                On Error Resume Next
                                For Each srchRes As SearchResult In swResults
                                    If srchRes Is Nothing Then
                                        Exit For
                                    End If

                                    ' Cleared per result so the check below sees only errors from
                                    ' reading cn or name.
                                    Err.Clear()
                                    Dim CommonName As String = String.Empty
                                    Dim DistinguishedName As String = String.Empty
                                    Dim ADsPath As String = String.Empty

                                    If srchRes.Properties.Contains("cn") Then
                                        CommonName = Convert.ToString(srchRes.Properties("cn")(0))
                                    ElseIf srchRes.Properties.Contains("name") Then
                                        CommonName = Convert.ToString(srchRes.Properties("name")(0))
                                    End If

                                    ' If reading cn raised, the name attribute is tried as a
                                    ' fallback.
                                    If Err.Number <> 0 Then
                                        CommonName = Convert.ToString(srchRes.Properties("name")(0))
                                    End If

                                    If srchRes.Properties.Contains("distinguishedName") Then
                                        DistinguishedName = Convert.ToString(srchRes.Properties("distinguishedName")(0))
                                    End If

                                    If srchRes.Properties.Contains("ADsPath") Then
                                        ADsPath = Convert.ToString(srchRes.Properties("ADsPath")(0))
                                    End If

                                    ' Cleared again so the test after Update reports only AddNew
                                    ' and Update failures.
                                    Err.Clear()
                                    objRS.AddNew()

                                    objRS("HostName") = strHostName
                                    objRS("DistinguishedName") = DistinguishedName
                                    objRS("Name") = CommonName
                                    objRS("ADsPath") = ADsPath
                                    objRS("ClassName") = strObjectClassName
                                    ' Every row written here gets the same constant in this
                                    ' column.
                                    objRS("Enumerator ID") = 1
                                    objRS.Update()

                                    ' A failed insert is logged with the LDAP filter as its
                                    ' context. CancelUpdate discards the pending row so the next
                                    ' AddNew starts clean.
                                    If Err.Number <> 0 Then
                                        WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", strLDAPFilter)
                                        objRS.CancelUpdate()
                                    End If

                                Next
                                ' The normal handler is restored once the per-result loop is done.
                                On Error GoTo ErrHnd
                                swResults.Dispose()


                            End If
                        Else
                            ' Reached when FindAll left an error number, recorded against the
                            ' search path.
                            SetErrorInfo(strEnumerationDBName, strHostName, strHostName, strReportID, "Connect to: " & strADsPath, Err.Number, Err.Description, "ADManager-mGlob-DataCom", "EnumerateDirectoryStructure  ")

                        End If

                        objDirectorySearch.Dispose()

                    End If


                    objRootEntry.Dispose()

                Else
                    ' Reached when the search root could not be opened.
                    SetErrorInfo(strEnumerationDBName, strHostName, strHostName, strReportID, "Connect to: " & strADsPath, Err.Number, Err.Description, "ADManager-mGlob-DataCom", "EnumerateDirectoryStructure  ")

                End If


                CloseRecordset(objRS, True)


            End If

            CloseConnection(objConnection)
        End If


        EnumerateDirectoryStructure = True
        Exit Function

' Records the error against the current path, closes the recordset and connection if they exist,
' then resumes after the failing statement.
ErrHnd:

        SetErrorInfo(strEnumerationDBName, strHostName, strHostName, strReportID, "Connect to: " & strADsPath, Err.Number, Err.Description, "ADManager-mGlob-DataCom", "EnumerateDirectoryStructure  ")
        If objRS IsNot Nothing Then
            CloseRecordset(objRS, True)
        End If
        If objConnection IsNot Nothing Then
            CloseConnection(objConnection)
        End If

Resume Next

    End Function

    ''' <summary>
    ''' Loads a saved custom query by name from tblCustomQueryFieldsList in ARKADSettings.src under
    ''' Apppath, returning it through the ByRef arguments. If several rows match, the last one read
    ''' wins. If none match, the outputs are left unchanged.
    ''' </summary>
    Public Sub GetCustomQueryDetailsFromDB(ByRef strQueryName As String _
                                           , ByRef strReportID As String _
                                           , ByRef strLDAPFilter As String _
                                           , ByRef strDN As String() _
                                           , ByRef blnIsOneLevel As String() _
                                           , ByVal Apppath As String)


        Dim objConnection As Object = Nothing
        Dim objRS As Object = Nothing      'Recordset
        Dim strADsPath As String = ""
        Dim Source As String
        Try
            Source = System.IO.Path.Combine(Apppath, "ARKADSettings.src")
            If (String.IsNullOrEmpty(Trim(strQueryName)) = False) And (String.IsNullOrEmpty(Source) = False) Then
                If OpenConnection(objConnection, Source) Then
                    If OpenRecordSet(objRS, "SELECT [LDAP Query], [Scope],[One level],[Description] FROM [tblCustomQueryFieldsList] WHERE [Custom Query Name] = " + Quotes(strQueryName), objConnection, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockReadOnly, ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then

                        While Not objRS.EOF


                            Err.Clear()
                            strLDAPFilter = objRS("LDAP Query").value
                            ' Scope and One level hold "|"-separated lists, e.g.
                            ' "OU=A,DC=x|OU=B,DC=x" splits into two DNs and "True|False" into two
                            ' strings. A null field raises here and is logged by the Catch.
                            strDN = objRS("Scope").value.Split("|")
                            blnIsOneLevel = objRS("One level").value.Split("|")
                            objRS.MoveNext()
                        End While

                        CloseRecordset(objRS, True)
                    End If
                    CloseConnection(objConnection)
                End If
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ADManager-mGlob-DataCom", "GetCustomQueryDetailsFromDB")
            CloseRecordset(objRS, True)
            CloseConnection(objConnection)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a DirectoryEntry for the path and returns True once the object exists. It does not
    ''' bind, so a True result does not prove the server or credentials are valid. An empty path
    ''' falls through and returns the default False.
    ''' </summary>
    Public Function OpenDirectoryEntryObject(ByVal ADsPath As String, ByVal strUserName As String, ByVal strPassword As String, ByVal AuthenticationMode As AuthenticationTypes, ByRef objDirectoryEntry As DirectoryEntry) As Boolean
        Try
            If (String.IsNullOrEmpty(ADsPath) = False) Then
                ' VB string comparison treats Nothing as "", so a missing user name also selects
                ' the process's own credentials, ignoring AuthenticationMode.
                If (strUserName = "") Then
                    objDirectoryEntry = New DirectoryEntry(ADsPath)
                Else
                    objDirectoryEntry = New DirectoryEntry(ADsPath, strUserName, strPassword, AuthenticationMode)
                End If
                OpenDirectoryEntryObject = True
                Exit Function
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, "OpenDirectoryEntryObject  Binding to the object path '" & ADsPath & "' using credential '" & strUserName & "'", Err.Description, "ADManager-mGlob-DataComOpenDirectoryEntryObject")
            OpenDirectoryEntryObject = False
        End Try
    End Function

    ''' <summary>
    ''' Creates a domain PrincipalContext for dcName, using the caller's own credentials when no
    ''' user name is given. Constructor failures, such as an unreachable domain, are logged and
    ''' reported as False.
    ''' </summary>
    Public Function OpenPrincipalContextObject(ByVal dcName As String,
                                               ByVal strUserName As String,
                                               ByVal strPassword As String,
                                               ByRef objContext As PrincipalContext) As Boolean


        Try
            If strUserName = "" Then
                objContext = New PrincipalContext(ContextType.Domain, dcName)
            Else
                objContext = New PrincipalContext(ContextType.Domain, dcName, strUserName, strPassword)
            End If


            OpenPrincipalContextObject = True

        Catch ex As Exception
            WriteToLog(Err.Number, "OpenPrincipalContextObject  Binding to the object path '" & dcName & "' using credential '" & strUserName & "'", Err.Description, "ADManager-mGlob-DataComOpenPrincipalContextObject")
            OpenPrincipalContextObject = False
        End Try
    End Function

    ''' <summary>
    ''' Converts an operator choice into a wildcard pattern for principal property matching, e.g.
    ''' "starts with" with "Jo" gives "Jo*" and "contains" gives "*Jo*". "not null" matches any
    ''' value with "*". Both "is null" and an unrecognised operator return Nothing. A null
    ''' valueEntered raises for the four value-based operators.
    ''' </summary>
    Public Function SetStringFilter(ByVal oprSelected As String, ByVal valueEntered As String) As String

        Dim strFilter As String = String.Empty

        Select Case oprSelected
            Case "="

                strFilter = valueEntered.ToString()
                Return strFilter

            Case "starts with"
                strFilter = valueEntered.ToString() & "*"
                Return strFilter

            Case "ends with"
                strFilter = "*" & valueEntered.ToString()
                Return strFilter

            Case "contains"
                strFilter = "*" & valueEntered.ToString() & "*"
                Return strFilter

            Case "is null"
                strFilter = Nothing
                Return strFilter

            Case "not null"
                strFilter = "*"
                Return strFilter
            Case Else

        End Select
    End Function

    ''' <summary>
    ''' Maps a comparison symbol to the MatchType used by date and integer principal filters. An
    ''' unrecognised symbol falls off the Select and returns the enum's default value.
    ''' </summary>
    Public Function SetMatchTypeForDateOrInteger(ByVal oprSelected As String) As MatchType


        Select Case oprSelected
            Case "="

                Return MatchType.Equals

            Case "<>"

                Return MatchType.NotEquals

            Case ">"

                Return MatchType.GreaterThan

            Case ">="

                Return MatchType.GreaterThanOrEquals

            Case "<"

                Return MatchType.LessThan

            Case "<="


                Return MatchType.LessThanOrEquals

            Case Else


        End Select

    End Function

    ''' <summary>
    ''' Case-insensitive mapping of "local", "global" or "universal" to a GroupScope. Other text
    ''' returns the enum's default value, and a null argument raises, since nothing here catches it.
    ''' </summary>
    Public Function SetGroupScope(ByVal valueEntered As String) As GroupScope


        Select Case valueEntered.ToLower

            Case "local"

                Return GroupScope.Local

            Case "global"

                Return GroupScope.Global

            Case "universal"

                Return GroupScope.Universal

            Case Else

        End Select


    End Function

    ''' <summary>
    ''' Runs a query-by-example search with the given principal as the template. The argument is
    ''' Object and converts late-bound to Principal. The caller owns and should dispose the returned
    ''' result. Construction or search failures are logged and return Nothing.
    ''' </summary>
    Public Function SearchAccounts(ByVal principalObj As Object) As PrincipalSearchResult(Of Principal)
        Try

            Dim search As New PrincipalSearcher(principalObj)
            Dim result As PrincipalSearchResult(Of Principal) = search.FindAll()

            Return result


        Catch ex As Exception

            WriteToLog(Err.Number, ex.Message, "ADManager-mGlob-DataCom", "SearchAccounts")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a DirectoryContext for the given type and name. Unlike the other binding helpers, the
    ''' choice of explicit credentials depends on whether a password is supplied, not on the user
    ''' name. The ByRef arguments are not modified.
    ''' </summary>
    Public Function OpenContext(ByRef ctxType As System.DirectoryServices.ActiveDirectory.DirectoryContextType, ByRef strDCName As String, ByRef strConnectAsUserName As String, ByRef strConnectAsPassword As String, ByRef ctx As Object) As Boolean
        Try
            If (String.IsNullOrEmpty(strConnectAsPassword) = False) Then
                ctx = New System.DirectoryServices.ActiveDirectory.DirectoryContext(ctxType, strDCName, strConnectAsUserName, strConnectAsPassword)
            Else

                ctx = New System.DirectoryServices.ActiveDirectory.DirectoryContext(ctxType, strDCName)
            End If
            Return True
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ADManager-mGlob-DataCom", "OpenContext")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads schemaNamingContext from an already created rootDSE entry. A bind failure first raises
    ''' here; it is logged, and the function then returns Nothing because the Catch assigns no
    ''' result.
    ''' </summary>
    Public Function GetSchemaNamingContext(ByVal RootEntry As DirectoryEntry) As String
        Try

            Dim result As String = Nothing

            If RootEntry IsNot Nothing Then
                result = CStr(RootEntry.Properties.Item("schemaNamingContext").Value)
            End If

            Return result
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ADManager-mGlob-DataCom", "GetSchemaNamingContext")
        End Try

    End Function

    ''' <summary>
    ''' Opens the server's rootDSE and fills strSchemaNamingContext through the entry-based
    ''' overload. Because that overload swallows its own errors, this returns True even when no
    ''' context was read, so callers must test the output string, as GetSchemaPathForDN does. The
    ''' Catch returns the default False.
    ''' </summary>
    Public Function GetSchemaNamingContext(ByRef strDCName As String, ByRef strUserName As String, ByRef strPassWord As String, ByRef strSchemaNamingContext As String) As Boolean
        Dim objDirectoryEntry As Object
        Dim strADsPath As String

        Try
            strADsPath = "LDAP://" & strDCName & "/rootDSE"
            OpenDirectoryEntryObject(strADsPath, strUserName, strPassWord, AuthenticationTypes.Secure, objDirectoryEntry)

            strSchemaNamingContext = GetSchemaNamingContext(CType(objDirectoryEntry, DirectoryEntry))
            If objDirectoryEntry IsNot Nothing Then
                objDirectoryEntry.Dispose()
            End If
            Return True
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "Getting SchemaNamingContext using " & objDirectoryEntry.Path & "UserName=" & strUserName, "GetSchemaNamingContext")
            strSchemaNamingContext = String.Empty
            objDirectoryEntry.Dispose()
        End Try
    End Function

    Public Function GetSchemaPathForDN(ByRef strSchemaPath As String, ByRef strDCName As String, ByRef strUserName As String, ByRef strPassword As String) As Boolean
        Dim strSchemaNamingContext As String = String.Empty
        Call GetSchemaNamingContext(strDCName, strUserName, strPassword, strSchemaNamingContext)

        If (String.IsNullOrEmpty(strSchemaNamingContext) = False) Then
            strSchemaPath = "LDAP://" & strDCName + "/" + strSchemaNamingContext
            Return True
        Else
            strSchemaPath = String.Empty
            Return False
        End If
    End Function

    ''' <summary>
    ''' Indexing (0) raises when the attribute is absent or the entry cannot bind, and the Catch
    ''' turns that into String.Empty rather than Nothing.
    ''' </summary>
    Public Function GetConfigurationNamingContext(ByRef RootEntry As DirectoryEntry) As String
        Try

            Dim result As String = Nothing
            result = CStr(RootEntry.Properties("configurationNamingContext")(0))
            Return result
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns String.Empty both when no rootDSE entry could be created and when the attribute
    ''' cannot be read. The entry is disposed here because the caller never receives it.
    ''' </summary>
    Public Function GetConfigurationNamingContext(ByVal strDCName As String, ByVal strUserName As String, ByVal strPassWord As String) As String


        Dim objDirectoryEntry As DirectoryEntry = Nothing
        Dim strADsPath As String = "LDAP://" & strDCName & "/rootDSE"
        If OpenDirectoryEntryObject(strADsPath, strUserName, strPassWord, AuthenticationTypes.Secure, objDirectoryEntry) Then
            Dim strContext As String = GetConfigurationNamingContext(objDirectoryEntry)
            objDirectoryEntry.Dispose()
            Return strContext
        End If

        Return String.Empty
    End Function

End Module
End Namespace
