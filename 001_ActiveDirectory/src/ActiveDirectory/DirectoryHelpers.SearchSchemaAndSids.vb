' Helpers for directory reporting: running LDAP searches, building search filters from object-type
' names, converting GUIDs and SIDs between binary, string and filter forms, looking up schema and
' extended-right names, turning delegated-access masks into task text, and passing progress to a
' BackgroundWorker. GetFilterForObjects outputs the same eight lowercase class tokens that
' ConstructCombinedFilter accepts. GetFilterForGUID supplies the escaped byte filter used by
' GetSchemaNameForGUID. GetPathForDN depends on GetValidDNSegment. Most failures are caught and
' logged through WriteToLog, so callers get Nothing, an empty string or False instead of an
' exception.
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.DirectoryServices.AccountManagement
Imports System.Text
Imports System.IO
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Management.Automation.Runspaces
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Threading

Imports Pelvera.Windows.Management
Imports ARKADCollectionCOM
Imports ARKADCollectionCOM.Support

Imports System.Data.OleDb
Imports System.Data.Sql

Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace ActiveDirectory
Partial Module DirectoryHelpers


#Region "Search Base Report"

    ''' <summary>
    ''' Runs one search against Ddomainentry and returns an Object whose type depends on
    ''' IsSingleObjectSearch: a SearchResult (or Nothing when nothing matches) from FindOne, or a
    ''' SearchResultCollection from FindAll. Nothing is also returned when the search raises one of
    ''' the handled exceptions. The searcher is disposed when the Using block ends, but a returned
    ''' SearchResultCollection is not, so the caller owns it and should dispose it.
    ''' </summary>
    Public Function SearchTheDirectory(ByVal Ddomainentry As System.DirectoryServices.DirectoryEntry, _
                            ByVal strFilter As String, ByVal pageSize As Integer, _
                            ByVal TimeLimit As TimeSpan, _
                            Optional ByVal arrPropertiesTOLoad() As String = Nothing, _
                            Optional ByVal PropertiesTOCache() As String = Nothing, _
                            Optional ByRef SearchScope As System.DirectoryServices.SearchScope = directoryservices.SearchScope.Subtree, _
                            Optional ByVal IsSingleObjectSearch As Boolean = False) As Object
        'alink searches having SearchScope.Onelevel throw invalidoperation exception sometimes and other times no error even if the searchbase is samr

        Dim mSearchResultCollection As System.DirectoryServices.SearchResultCollection = Nothing
        Dim SearchResult As System.DirectoryServices.SearchResult = Nothing
        Dim Dsearch As DirectorySearcher = Nothing

        Try
            ' Created outside the Using statement so that a failing constructor is handled by the
            ' outer Catch, which logs the error and returns Nothing.
            Dsearch = New DirectorySearcher(Ddomainentry)
            Using Dsearch
                With Dsearch
                    ' When no list is given, PropertiesToLoad stays empty and the searcher loads
                    ' every attribute.
                    If arrPropertiesTOLoad IsNot Nothing Then .PropertiesToLoad.AddRange(arrPropertiesTOLoad)
                    ' A nonzero PageSize turns on paged results so large result sets are not cut
                    ' off at the server's size limit. ServerPageTimeLimit applies to each page.
                    .PageSize = pageSize
                    .ServerPageTimeLimit = TimeLimit
                    .SearchScope = SearchScope
                    ' A Nothing filter keeps the searcher's default filter, which matches every
                    ' object in scope.
                    If strFilter IsNot Nothing Then .Filter = strFilter

                    Try
                        If IsSingleObjectSearch Then
                            SearchResult = .FindOne
                            Return SearchResult
                        Else
                            mSearchResultCollection = .FindAll()
                            Return mSearchResultCollection
                        End If


                    Catch ex As InvalidOperationException
                        ' Each handled search exception is logged with its type name, message and
                        ' inner message (or error code). Execution then falls out of the Using
                        ' block to the final Return Nothing.
                        Dim str As String

                        str = "InvalidOperationException - " & ex.Message & "InnerException - " & CStr(If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.Message))

                        Call WriteToLog(Err.Number, str, "ADManager-mGlob-DataCom", "SearchTheDirectory")
                    Catch ex As NotSupportedException
                        Dim str As String

                        str = "NotSupportedException - " & ex.Message & "InnerException - " & CStr(If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.Message))

                        Call WriteToLog(Err.Number, str, "ADManager-mGlob-DataCom", "SearchTheDirectory")

                    Catch ex As COMException
                        Dim str As String
                        str = String.Concat("COMException - ", ex.Message, "ErrorCode - " & CStr(ex.ErrorCode))
                        Call WriteToLog(Err.Number, str, "ADManager-mGlob-DataCom", "SearchTheDirectory")

                    End Try

                End With
            End Using
            ' Reached only when one of the inner Catch blocks handled a search failure.
            Return Nothing

        Catch ex As Exception
            Call WriteToLog(Err.Number, ex.Message, "ADManager-mGlob-DataCom", "SearchTheDirectory")
            mSearchResultCollection = Nothing : SearchResult = Nothing
            Return Nothing
        End Try
    End Function
#End Region

#Region "Reporting Helper Functions"

    ''' <summary>
    ''' Builds the LDAP binary-match form of a GUID: every one of the 16 bytes from ToByteArray, in
    ''' that array's order, is written as a backslash and two uppercase hex digits, which gives 48
    ''' characters. For example, bytes 0A and FF at the start give "\0A\FF...". Guid.Empty gives an
    ''' empty string instead of a filter.
    ''' </summary>
    Public Function GetFilterForGUID(ByVal objGUID As System.Guid) As String
        Dim arrByte() As Byte
        Dim sb As StringBuilder
        Dim j As Integer
        Try
            If objGUID <> Guid.Empty Then

                arrByte = objGUID.ToByteArray
                sb = New StringBuilder
                For j = 0 To (arrByte.Length - 1)
                    sb.AppendFormat("\{0}", arrByte(j).ToString("X2"))
                Next
                Return sb.ToString()
            End If

        Catch ex As Exception
        End Try
        Return String.Empty

    End Function

    ''' <summary>
    ''' Turns a 16-byte array into the GUID's standard hyphenated string, lowercase unless IsToUpper
    ''' is set. An empty array gives an empty string. Any other length makes the Guid constructor
    ''' throw ArgumentException, which is logged and also gives an empty string. The array itself
    ''' must not be Nothing, because its Length is read before the Try block.
    ''' </summary>
    Public Function GetGUIDForByteArray(ByVal bytArray As Byte(), Optional ByVal IsToUpper As Boolean = False) As String

        If bytArray.Length <> 0 Then

            Try
                'Get the guid in standard format for the given byte array
                Dim objGuid As Guid = New Guid(bytArray)
                Dim strGUID As String
                'Get the string representation for the _
                'calculated GUID 
                strGUID = objGuid.ToString()

                If IsToUpper Then strGUID = strGUID.ToUpper

                Return strGUID

            Catch ex As ArgumentException

                Call WriteToLog(Err.Number, "Not an byte array " & ex.Message, "ADManager-mGlob-DataCom", _
                                          "GetGUIDForByteArray")
                Return String.Empty

            End Try

        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Looks up the extended-right entry under ExtedndeRightsEntry whose rightsGUID equals the
    ''' given text and returns that entry's cn. The GUID string goes into the filter unchanged. A
    ''' Nothing GUID or entry, no match, or any exception returns Nothing.
    ''' </summary>
    Public Function GetExtendedRightNameForGUID(ByVal GUID As String, ByVal ExtedndeRightsEntry As DirectoryEntry) As String

        'takes in the guid of the extended rights and returns the extended rights name
        'this extended rights name can be used for display purposes and it was stick according to wat we see in the AD splus and ADUc MMC

        Dim strxtRightName As String = Nothing

        Try

            If GUID IsNot Nothing Then

                If ExtedndeRightsEntry IsNot Nothing Then

                    Dim Extedndersearcher As New DirectorySearcher(ExtedndeRightsEntry)
                    Dim strXtendFilter As String = "rightsGUID=" & GUID

                    Extedndersearcher.Filter = strXtendFilter

                    Extedndersearcher.PropertiesToLoad.Add("cn")

                    Dim xtsearchResult As SearchResult = Extedndersearcher.FindOne()

                    If xtsearchResult IsNot Nothing Then
                        ' Only cn is loaded, and the first value of the first match is taken as
                        ' the display name.
                        strxtRightName = xtsearchResult.Properties("cn").Item(0).ToString
                        Return strxtRightName
                    Else
                        Return Nothing
                    End If

                End If


            End If

        Catch ex As Exception


        End Try


        Return Nothing


    End Function

    ''' <summary>
    ''' Maps each known display name ("User", "Group", ... "DomainController") to its
    ''' lowercase-initial class token, keyed by the display name. Matching is case-sensitive and
    ''' unknown names are skipped. An empty list returns Nothing, not an empty dictionary. A Nothing
    ''' list, or a repeated name (which makes Add throw), is caught and also returns Nothing.
    ''' </summary>
    Public Function GetFilterForObjects(ByVal ObjectsCollection As List(Of String)) As Dictionary(Of String, String)

        Dim dicFltrSchema As Dictionary(Of String, String) = Nothing

        Try

            ' Count is used as a Boolean, so any nonzero count goes on to build the dictionary.
            If ObjectsCollection.Count Then

                dicFltrSchema = New Dictionary(Of String, String)

                For Each mObjFilter As String In ObjectsCollection

                    If mObjFilter = "User" Then dicFltrSchema.Add(mObjFilter, "user")
                    If mObjFilter = "Group" Then dicFltrSchema.Add(mObjFilter, "group")
                    If mObjFilter = "Contact" Then dicFltrSchema.Add(mObjFilter, "contact")
                    If mObjFilter = "OrganizationalUnit" Then dicFltrSchema.Add(mObjFilter, "organizationalUnit")
                    If mObjFilter = "Computer" Then dicFltrSchema.Add(mObjFilter, "computer")
                    If mObjFilter = "Domain" Then dicFltrSchema.Add(mObjFilter, "domain")
                    If mObjFilter = "Container" Then dicFltrSchema.Add(mObjFilter, "container")
                    If mObjFilter = "DomainController" Then dicFltrSchema.Add(mObjFilter, "domainController")

                Next

            End If

            Return dicFltrSchema

        Catch ex As Exception


            Return Nothing
        End Try


    End Function

    Public Function GetPathForDN(ByVal ServerName As String, ByVal strDN As String) As String
        'To get the valid path for the given DN and server name
        Dim strDNPath As String = Nothing
        Try


            If ServerName IsNot Nothing AndAlso ServerName <> Nothing Then

                If strDN IsNot Nothing AndAlso strDN <> Nothing Then

                    strDNPath = "LDAP://" & ServerName & "/" & GetValidDNSegment(strDN)

                    Return strDNPath

                Else

                    Return String.Empty

                End If

            Else

                Return String.Empty

            End If

        Catch ex As Exception

            Call WriteToLog(Err.Number, ex.Message, "ADManager-mGlob-DataCom", "GetPathForDN")

            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Matches the five common class names without regard to case and returns them in fixed
    ''' spelling. Any other non-empty class is passed to DataUtilities.ConvertFirstLetterToCapital,
    ''' and the returned tmpstr is whatever that call leaves in it. For a Nothing or empty input the
    ''' function returns Nothing, the default value of a String result.
    ''' </summary>
    Public Function GetStandardizedObjectClassNamesAsDefinedPreviously(ByVal strObjectClass As String) As String

        'Used to get standard representation of the object
        'Consider ADUC MMC - when we see properties page for computer objects - we see Computer header display in the capital
        'In this function it will return Computer
        'Same applicable for objects like OU

        If Not String.IsNullOrEmpty(strObjectClass) Then

            If String.Compare(strObjectClass, "OrganizationalUnit", True) = 0 Then
                Return ("OrganizationalUnit")
            ElseIf String.Compare(strObjectClass, "Computer", True) = 0 Then
                Return ("Computer")
            ElseIf String.Compare(strObjectClass, "Contact", True) = 0 Then
                Return ("Contact")
            ElseIf String.Compare(strObjectClass, "User", True) = 0 Then
                Return ("User")
            ElseIf String.Compare(strObjectClass, "Group", True) = 0 Then
                Return ("Group")
            Else
                Dim tmpstr As String = strObjectClass
                Call DataUtilities.ConvertFirstLetterToCapital(tmpstr)
                Return (tmpstr)
            End If

        End If

    End Function


#End Region

#Region "Account SID Functions"

    ''' <summary>
    ''' Resolves a SID to "DOMAIN\account", or to the bare account name when no domain comes back,
    ''' using LookupAccountSid on ServerName. The return value is set in the Finally block, so every
    ''' Exit Function path still reports namedomain. It is True only after a successful lookup. On a
    ''' failed lookup strAccountName becomes "Account Unknown(&lt;sid&gt;)" and the function returns
    ''' False. On an exception strAccountName is left unchanged.
    ''' </summary>
    Public Function ConvertSIDToAccountName( _
                         ByVal SID As System.Security.Principal.SecurityIdentifier, _
                         ByVal ServerName As String, _
                         ByRef strAccountName As String) As Boolean

        Dim SIDBuffer() As Byte
        Dim accountname As String = ""
        Dim domain As String = ""
        Dim lookupResult As Integer
        Dim eSIDType As Short
        Dim namedomain As Boolean

        SIDBuffer = New Byte(100) {}

        Try

            namedomain = False

            ' Copies the SID's binary form to the start of the 101-byte buffer. Only the leading
            ' bytes matter to the lookup.
            SID.GetBinaryForm(SIDBuffer, 0)


            ' This first call passes zero-length buffers. Its result is overwritten by the second
            ' call, which uses fixed 255-character buffers.
            lookupResult = ActiveDirectoryConstants.LookupAccountSid( _
                                                 ServerName, _
                                                 SIDBuffer, _
                                                 accountname, _
                                                 Len(accountname), _
                                                 domain, _
                                                 Len(domain), _
                                                 eSIDType)

            accountname = StrDup(255, " ")
            domain = StrDup(255, " ")

            lookupResult = ActiveDirectoryConstants.LookupAccountSid( _
                                                 ServerName, _
                                                 SIDBuffer, _
                                                 accountname, _
                                                 Len(accountname), _
                                                 domain, _
                                                 Len(domain), _
                                                 eSIDType)


            If lookupResult Then
                ' The API writes null-terminated text into the space-filled buffers, so each value
                ' is cut just before the first Chr(0). If no Chr(0) is found, Left receives -1 and
                ' throws. The Catch block then makes the function return False.
                domain = Left(domain, _
                       InStr(domain, Chr(0)) - 1)
                accountname = Left(accountname, _
                       InStr(accountname, Chr(0)) - 1)
                If Not String.IsNullOrEmpty(domain) Then
                    strAccountName = domain & "\" & accountname
                Else
                    strAccountName = accountname
                End If
                namedomain = True
                Exit Function
            Else
                strAccountName = "Account Unknown(" & SID.Value & ")"
                namedomain = False
                Exit Function
            End If

        Catch ex As Exception

            namedomain = False
            Exit Function

        Finally

            ConvertSIDToAccountName = namedomain

        End Try

    End Function


    ''' <summary>
    ''' Turns a "|"-separated list of class tokens into one LDAP OR filter. For example,
    ''' "user|group" becomes
    ''' "(|(&amp;(objectCategory=person)(objectClass=user))(objectCategory=group))". Tokens are
    ''' matched case-sensitively and are not trimmed one by one, so " group" is ignored. Empty
    ''' tokens from doubled or trailing separators are dropped. A Nothing input is caught and
    ''' returns an empty string.
    ''' </summary>
    Public Function ConstructCombinedFilter(ByVal CombinedFilter As String) As String
        Dim strSchemaFilter As String
        Try
            CombinedFilter = CombinedFilter.Trim()
            Dim arrFilter As String() = CombinedFilter.Split("|")


            Dim arrfltrstr As New List(Of String)

            For Each str As String In arrFilter
                If Not String.IsNullOrEmpty(str) Then
                    arrfltrstr.Add(str)
                End If
            Next

            strSchemaFilter = "(|"

            For Each str As String In arrfltrstr

                If str = "user" Then strSchemaFilter = strSchemaFilter & "(&(objectCategory=person)(objectClass=user))"
                If str = "contact" Then strSchemaFilter = strSchemaFilter & "(&(objectCategory=person)(objectClass=contact))"
                If str = "computer" Then strSchemaFilter = strSchemaFilter & "(objectCategory=Computer)"
                If str = "group" Then strSchemaFilter = strSchemaFilter & "(objectCategory=group)"
                If str = "organizationalUnit" Then strSchemaFilter = strSchemaFilter & "(objectCategory=organizationalUnit)"
                ' Selects computer objects whose useraccountcontrol has every bit of the given
                ' mask set. The OID is the LDAP bitwise-AND matching rule.
                If str = "domainController" Then strSchemaFilter = strSchemaFilter & "(&(objectclass=computer)(useraccountcontrol:1.2.840.113556.1.4.803:=532480))"
                If str = "domain" Then strSchemaFilter = strSchemaFilter & "(objectclass=domain)"
                If str = "container" Then strSchemaFilter = strSchemaFilter & "(objectclass=container)"


            Next

            ' If no token was recognized, only "(|" is left, so an empty string is returned
            ' instead of an unclosed filter.
            If strSchemaFilter <> "(|" Then
                strSchemaFilter = strSchemaFilter & ")"
            Else
                strSchemaFilter = String.Empty
            End If

            Return strSchemaFilter

        Catch ex As Exception
            Return String.Empty
        End Try


    End Function

    ''' <summary>
    ''' Binds to strSchemaPath with the given credentials and finds the schema object whose
    ''' schemaIDGUID matches the escaped bytes from GetFilterForGUID. On a match it puts that
    ''' object's ldapDisplayName into strObject and returns True. When nothing matches it returns
    ''' False. On an exception strObject is cleared and the Boolean result stays at its default,
    ''' False. The Finally block disposes the bound entry on every path.
    ''' </summary>
    Public Function GetSchemaNameForGUID(ByRef strObject As String, ByRef objGUID As System.Guid, ByRef strSchemaPath As String, ByVal strUserName As String, ByVal strPassWord As String) As Boolean
        Dim DE As DirectoryEntry
        Dim strFilter As String
        Dim specialSearcher As DirectorySearcher
        Dim allItemCollection As SearchResultCollection
        Dim res As SearchResult

        Try
            OpenDirectoryEntryObject(strSchemaPath, strUserName, strPassWord, AuthenticationTypes.Secure, DE)
            specialSearcher = New DirectorySearcher(DE)
            allItemCollection = Nothing

            strFilter = GetFilterForGUID(objGUID)


            Using specialSearcher
                With specialSearcher
                    .PropertiesToLoad.Add("ldapDisplayName")
                    .Filter = String.Format("schemaIDGUID={0}", strFilter)
                    res = .FindOne
                    If res IsNot Nothing Then
                        strObject = res.Properties("ldapDisplayName").Item(0)
                        Return True
                    Else
                        Return False
                    End If
                End With
            End Using
        Catch ex As Exception
            strObject = String.Empty
        Finally
            If DE IsNot Nothing Then DE.Dispose()
        End Try
        ' Return Objectentry object for the given objectname
    End Function

    ''' <summary>
    ''' Forwards the percentage and the detail object to ReportProgress, where it becomes the
    ''' progress event's UserState. The worker must have WorkerReportsProgress enabled, or
    ''' ReportProgress throws InvalidOperationException.
    ''' </summary>
    Public Sub UpdateBackGroundWorker(ByRef bw As System.ComponentModel.BackgroundWorker, ByRef mProcessDetail As ProcessDetailInfo, _
                                   Optional ByRef Percentage As Integer = 0)

        bw.ReportProgress(Percentage, mProcessDetail)

    End Sub

    ''' <summary>
    ''' The / operator divides as Double, and converting to Integer rounds to the nearest even
    ''' number. So 1 of 3 gives 33.33 and then 33, while 1 of 8 gives 12.5 and then 12. A BigCount
    ''' of 0 gives infinity or NaN, the conversion throws, and the result is 0.
    ''' </summary>
    Public Function Percentage(ByRef BigCount As Integer, ByRef SmallCount As Integer) As Integer
        Try
            Return CType(SmallCount / BigCount * 100, Integer)
        Catch ex As Exception
            Return 0
        End Try
    End Function

#End Region

#Region "Interpret the delegated access"

    ''' <summary>
    ''' Copies the descriptions, cancel flag and overall count into processInfo, which is the same
    ''' ProcessDetailInfo type that UpdateBackGroundWorker reports as progress state.
    ''' </summary>
    Public Sub GetProcessInfo(ByRef strOverallDescription As String, _
                                   ByRef strCurrentDescription As String, _
                                   ByRef blnCancelButtonEnabled As Boolean, _
                                   ByRef processInfo As ProcessDetailInfo, _
                                   Optional ByVal lngOverallCount As Long = 0)

        processInfo.CurrentProcessInfo = strCurrentDescription
        processInfo.OverAllProcessInfo = strOverallDescription
        processInfo.IsCancelButtonEnabled = blnCancelButtonEnabled
        processInfo.OverAllCount = lngOverallCount

    End Sub

    ''' <summary>
    ''' Checks CumulativeAccessMaskValue against fixed bit combinations. A task's text is added to
    ''' DelegatedTasks only when every bit of its combination is set. For example, a mask of
    ''' &amp;H8009 adds the user-account management text and "Read all user information", and
    ''' nothing else. Checks are independent, so one mask can add several tasks. The same text can
    ''' also be added twice, because more than one combination carries the same wording.
    ''' </summary>
    Public Sub InterpretDelegatedAccessMask(ByRef objDelegatedRight As DelegatedRightInfo)
        'Takes in the accessmask and get the equivalent delegated tasks
        'Refer the technet article for lookup table
        'http://technet.microsoft.com/en-us/library/cc732524(WS.10).aspx
        Dim strTaskDescription As String

        If (objDelegatedRight.CumulativeAccessMaskValue And &H8001) = &H8001 Then

            strTaskDescription = "Create, delete, and manage user accounts"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If

        If (objDelegatedRight.CumulativeAccessMaskValue And &H10010) = &H10010 Then

            strTaskDescription = "Create, delete and manage groups"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If
        'http://msdn.microsoft.com/library/en-us/adschema/adschema/c_inetorgperson.asp

        If (objDelegatedRight.CumulativeAccessMaskValue And &H20400) = &H20400 Then


            strTaskDescription = "Create, delete, and manage inetOrgPerson accounts"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If

        ' The two password-reset checks are exclusive: the broader text is used when both bits of
        ' 6 are set, and the narrower text only when bit 4 is set alone.
        If (objDelegatedRight.CumulativeAccessMaskValue And 6) = 6 Then


            strTaskDescription = "Reset user passwords and force password change at next logon"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        ElseIf (objDelegatedRight.CumulativeAccessMaskValue And 4) = 4 Then

            strTaskDescription = "Reset user passwords on user accounts (For Windows Server 2000 only)"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If

        If (objDelegatedRight.CumulativeAccessMaskValue And &H20) = &H20 Then


            strTaskDescription = "Modify the membership of a group"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If

        If (objDelegatedRight.CumulativeAccessMaskValue And &H8) = &H8 Then


            strTaskDescription = "Read all user information"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If

        If (objDelegatedRight.CumulativeAccessMaskValue And &HC0) = &HC0 Then


            strTaskDescription = "Manage Group Policy links"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If

        If (objDelegatedRight.CumulativeAccessMaskValue And &H100) = &H100 Then


            strTaskDescription = "Generate Resultant Set of Policy (Planning)"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If

        If (objDelegatedRight.CumulativeAccessMaskValue And &H200) = &H200 Then


            strTaskDescription = "Generate Resultant Set of Policy (Logging)"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If
        'This task is supported from Windows Server Active Directory 2008
        If (objDelegatedRight.CumulativeAccessMaskValue And &H1800) = &H1800 Then


            strTaskDescription = "Reset inetOrgPerson passwords and force password change at next logon"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If
        'http://msdn.microsoft.com/library/en-us/adschema/adschema/c_inetorgperson.asp


        If (objDelegatedRight.CumulativeAccessMaskValue And &H2000) = &H2000 Then

            strTaskDescription = "Read all inetOrgPerson information"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If

        If (objDelegatedRight.CumulativeAccessMaskValue And &H43000) = &H43000 Then


            strTaskDescription = "Reset inetOrgPerson passwords and force password change at next logon"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If

        If (objDelegatedRight.CumulativeAccessMaskValue And &H80008) = &H80008 Then

            strTaskDescription = "Reset user passwords and force password change at next logon"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If

        If (objDelegatedRight.CumulativeAccessMaskValue And &H300000) = &H300000 Then


            strTaskDescription = "Create, delete, and manage WMI filters (For Windows Server 2008 and its successive versions only)"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If

        If (objDelegatedRight.CumulativeAccessMaskValue And &H4000) = &H4000 Then

            strTaskDescription = "Join a computer to the domain"
            objDelegatedRight.DelegatedTasks.Add(strTaskDescription)

        End If
    End Sub

#End Region

#Region "Get Account SID"

    ''' <summary>
    ''' Resolves an account name on systemname to its string SID (the "S-1-..." form) with the usual
    ''' two-call pattern. The first LookupAccountName call passes no buffers so that sidCb and
    ''' domainCb receive the required sizes. The second call fills a block of that size. Any failure
    ''' is logged, and the function returns whatever SID string was produced, possibly empty.
    ''' </summary>
    Public Function GetAccountSid(ByVal username As String, ByVal systemname As String) As String

        Dim stringSid As String = String.Empty
        Dim sid As IntPtr = IntPtr.Zero
        Dim sidCb As Integer = 0
        Dim refDomain As New StringBuilder
        Dim domainCb As Integer = 0
        Dim accountType As Integer
        Dim errMessage As String
        Dim res As Boolean
        Try
            res = LookupAccountName(systemname, username, IntPtr.Zero, sidCb, Nothing, domainCb, accountType)
            sid = Marshal.AllocHGlobal(sidCb)
            refDomain.EnsureCapacity(domainCb)
            res = LookupAccountName(systemname, username, sid, sidCb, Space(domainCb), domainCb, accountType)

            Dim sidPointer As IntPtr = IntPtr.Zero

            ' ConvertSidToStringSid is called only after a successful lookup. The native string it
            ' allocates is copied into managed memory and then freed.
            If (res) AndAlso (ConvertSidToStringSid(sid, sidPointer)) Then
                stringSid = Marshal.PtrToStringAuto(sidPointer)
                Marshal.FreeHGlobal(sidPointer)
            End If
            Marshal.FreeHGlobal(sid)
            ' When the first attempt gives no string, the whole size-query, allocate and lookup
            ' sequence is run once more.
            If stringSid = "" Then
                If stringSid = "" Then
                    res = LookupAccountName(systemname, username, IntPtr.Zero, sidCb, Nothing, domainCb, accountType)
                    sid = Marshal.AllocHGlobal(sidCb)
                    refDomain.EnsureCapacity(domainCb)
                    res = LookupAccountName(systemname, username, sid, sidCb, Space(domainCb), domainCb, accountType)

                    If (res) AndAlso (ConvertSidToStringSid(sid, sidPointer)) Then
                        errMessage = Marshal.PtrToStringAuto(sidPointer)
                        stringSid = errMessage
                        Marshal.FreeHGlobal(sidPointer)
                    End If
                    Marshal.FreeHGlobal(sid)
                End If
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "GetAccountSid")
        End Try

        Return stringSid

    End Function
#End Region

#Region "Group Members - Sub Groups"

    ''' <summary>
    ''' Escapes every "/" in a DN as "\/", because "/" separates the server from the DN in an
    ''' ADsPath and would otherwise split it. A Nothing or empty DN is returned as it is.
    ''' </summary>
    Public Function GetValidDNSegment(ByVal strDN As String) As String
        Dim strBuffer As String = String.Empty
        If Not String.IsNullOrEmpty(strDN) Then

            If strDN.Contains("/") Then
                strBuffer = strDN.Replace("/", "\/")
            Else
                strBuffer = strDN
            End If

            Return strBuffer
        Else
            Return strDN

        End If

    End Function

    ''' <summary>
    ''' Returns the relative ID, the part after the last "-". For example, "S-1-5-21-1-2-3-513"
    ''' gives "513". Building a SecurityIdentifier first checks the format: a malformed SID throws
    ''' ArgumentException and returns an empty string. An empty input is logged and also returns an
    ''' empty string.
    ''' </summary>
    Public Function GetPrimaryGroupIDForGroupSID(ByVal strGroupSID As String) As String
        Dim strGroupRelativeID As String = String.Empty
        If Not String.IsNullOrEmpty(strGroupSID) Then
            Try
                Dim objSecurityIdentifier As New SecurityIdentifier(strGroupSID)

                Dim intLastIndex As Integer = strGroupSID.LastIndexOf("-")

                If intLastIndex <> -1 Then

                    strGroupRelativeID = strGroupSID.Substring(intLastIndex + 1)

                End If

            Catch ex As ArgumentException


                Return String.Empty

            End Try
        Else
            Call WriteToLog(0, "empty sid string", "ADManager-mGlob-DataCom", " GetPrimaryGroupIDForGroupSID")
        End If


        Return strGroupRelativeID

    End Function


    ''' <summary>
    ''' Joins the member name, one space and the UPN passed through DataUtilities.GetBoundedWord
    ''' with the delimiters "(" and ")". When the UPN is empty, the result is the member name
    ''' followed by a trailing space.
    ''' </summary>
    Public Function GetSubGroupMemberRepresentation(ByVal Member As String, _
                                                        ByVal MemberUPN As String) As String
        'similar to the ADUC - MMC in this case the sub group member will be represented with member samaccountnam appended with enclosing parenthesis of upn

        Dim strBoundedMemberUPN As String = String.Empty

        If Not String.IsNullOrEmpty(MemberUPN) Then
            strBoundedMemberUPN = DataUtilities.GetBoundedWord(MemberUPN, New String() {"(", ")"})
        End If

        Return Member & Space(1) & strBoundedMemberUPN

    End Function

#End Region

#Region "Get Suitable DirectoryContext"
    ''' <summary>
    ''' Opens a DirectoryServer context for strDCName and proves that it works by reading the
    ''' schema; the schema object is then discarded. If the server is reported down, the DC's
    ''' dnsHostName is looked up and the same steps are repeated with that name. An error from this
    ''' retry happens inside a Catch block, so the later Catch clauses do not handle it and it
    ''' reaches the caller. Access denial is rethrown as a new UnauthorizedAccessException. Other
    ''' errors are logged and the function returns Nothing.
    ''' </summary>
    Public Function SelectSuitableConnectionFormat(ByVal strDCName As String, ByVal strUserName As String, ByVal strPassword As String) As DirectoryContext

        Dim DirectoryObjectContext As DirectoryContext = Nothing
        Dim DirectorySchema As Object = Nothing
        Dim strDNSHostName As String = (String.Empty)

        Const mStrIdentifier As String = "selectsuitableconnectionformat"

        ' Called before the Try block, so an exception from OpenContext goes straight to the
        ' caller.
        OpenContext(DirectoryContextType.DirectoryServer, strDCName, strUserName, _
                  strPassword, DirectoryObjectContext)

        Try

            If DirectoryObjectContext IsNot Nothing Then

                'test
                DirectorySchema = ActiveDirectorySchema.GetSchema(DirectoryObjectContext)

                Return DirectoryObjectContext


            End If

        Catch ex As ActiveDirectoryServerDownException


            'retrieving dnshostname of the dc
            Call WriteToLog(Err.Number, ex.Message & "-using the dc name" & strDCName, "ADManager-mGlob-DataCom", mStrIdentifier)

            DirectoryObjectContext = Nothing
            DirectorySchema = Nothing

            strDNSHostName = GetDomainControllerProperties(strDCName, strUserName, strPassword, _
                                    "dnsHostName")

            ' The retry uses the host name only when the property lookup returned something. If it
            ' did not, the Nothing context from before is returned.
            If strDNSHostName IsNot Nothing Then

                OpenContext(DirectoryContextType.DirectoryServer, strDNSHostName, strUserName, _
                                        strPassword, DirectoryObjectContext)

                DirectorySchema = ActiveDirectorySchema.GetSchema(DirectoryObjectContext)

            End If

            Return DirectoryObjectContext


        Catch ex As UnauthorizedAccessException
            Throw New UnauthorizedAccessException

        Catch ex As Exception

            Call WriteToLog(Err.Number, ex.Message & "-using the dc name" & strDCName, "ADManager-mGlob-DataCom", mStrIdentifier)

            DirectoryObjectContext = Nothing


        Finally

            DirectorySchema = Nothing

        End Try

    End Function

#End Region

#Region "   Open Attribute Editor    "
    Public Sub GetObjectAttributeEditor(ByVal strDCName As String, _
                                            ByVal strUserName As String, _
                                            ByVal strPassword As String, _
                                            ByVal strObjectName As String, _
                                            ByVal strADEnumerationDBName As String, _
                                            ByRef strReportDBName As String, _
                                            ByRef strAccountName As String)


    End Sub
#End Region
#Region "Registry Entries for Different Settings"


#End Region
End Module
End Namespace
