Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports Microsoft.VisualBasic.Compatibility
Imports GPMGMTLib


Namespace ActiveDirectory
Partial Module DirectoryHelpers
    ''' <summary>
    ''' Returns True only when both binds and the canonicalName read succeed. On a runtime error
    ''' varErrorInfo becomes a two-element array holding the error number and description.
    ''' </summary>
    Public Function GetDnsDomainName(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strDNSDomainName As String, ByRef varErrorInfo As Object) As Boolean
        On Error GoTo ErrorHandler

        Dim iLastError As Integer
        Dim strErrorDescription As String
        Dim strRootDSEPath As String
        Dim pobjADsPathName As String
        Dim pobjADsDomain As String
        Dim pobjRootDSE As Object = Nothing
        Dim pobjDomain As Object = Nothing

        ' Cleared first so every failure leaves an empty name.
        strDNSDomainName = String.Empty

        strRootDSEPath = "LDAP://" & strHostName & "/RootDSE"

        If ADsOpenObject(strRootDSEPath, strUserName, strPassword, pobjRootDSE, varErrorInfo) Then
            'bind successful - get domain object to obtain the canonical name attribute
            pobjADsDomain = "LDAP://" & strHostName & "/" & pobjRootDSE.Get("defaultNamingContext")
            If ADsOpenObject(pobjADsDomain, strUserName, strPassword, pobjDomain, varErrorInfo) Then
                ' canonicalName is a constructed attribute that a plain property cache load does
                ' not include, so GetInfoEx must request it before Get can read it.
                pobjDomain.GetInfoEx(New Object() {"canonicalName"}, 0)
                '~~> THE DOMAIN CANONICAL PATH STARTING FROM THE DNS NAME.EG., DOMAIN.COM/
                pobjADsPathName = pobjDomain.Get("canonicalName")
                '~~> GET ONLY THE DOMAIN NAME
                strDNSDomainName = Left(pobjADsPathName, Len(pobjADsPathName) - 1)
                GetDnsDomainName = True
            End If
        End If

EndRoutine:
        ' The error handler resumes here too, so both COM references are released on success and
        ' on failure.
        pobjRootDSE = Nothing
        pobjDomain = Nothing
        Exit Function
ErrorHandler:
        '~~> NOTE DIFFERENT VARIABLE NAMES ARE BEING USED TO STORE ERR.NUMBER AND ERR.DESCRIPTION.
        '~~> THIS WAS DONE TO NOT OVER WRITE THESE VALUES DUE TO SUBSEQUENT "ON ERROR GOTO" STATEMENTS.
        iLastError = Err.Number
        strErrorDescription = Err.Description
        '~~> PASS BACK ERROR INFORMATION
        ReDim varErrorInfo(1)
        varErrorInfo(0) = iLastError
        varErrorInfo(1) = strErrorDescription

        GetDnsDomainName = False
        '~~> CONTINUE PROCESSING
        Resume EndRoutine
    End Function

    '*************************************************************************
    '~~>
    '     Name: PrepareSearchCriteria
    '     Outputs: TRUE or FALSE depending upon success failure
    '     Inputs: Search Criteria Values
    Public Function PrepareSearchCriteria(ByVal strReportID As String, ByRef objGPMSearchCriteria As GPMSearchCriteria, ByRef varErrorInfo As Object, Optional ByRef varSearchProperty As Object = Nothing, Optional ByRef varSearchOperation As Object = Nothing, Optional ByRef varSearchValue As Object = Nothing) As Boolean

        ' With no property or operation arrays, the criteria is created empty and True is
        ' returned. Otherwise the loop runs from 0 to UBound of varSearchProperty, so the
        ' operation and value arrays need at least as many elements. A shorter array raises an
        ' error and the result is False.
        On Error GoTo ErrorHandler

        Dim iCnt As Integer
        Dim iLastError As Integer
        Dim objGPM As Object
        Dim objGPMConstants As Object
        Dim strErrorMsg As String
        Dim iSearchProperty As Integer
        Dim iSearchOperation As Integer
        Dim varVariantValue As Object

        ' CreateObject raises error 429 when the Group Policy Management COM objects are not
        ' registered. GetErrorMessage turns 429 into the GPMC-required message.
        objGPM = CreateObject("GPMgmt.GPM")
        '~~> DECLARE CONSTANTS
        objGPMConstants = objGPM.GetConstants
        '~~> DECLARE NEW SEARCH CRITERIA
        objGPMSearchCriteria = objGPM.CreateSearchCriteria()

        '~~> PROCESS SEARCH PROPERTIES AND SEARCH OPERATION IF THERE IS ANY
        If Not IsNothing(varSearchProperty) And Not IsNothing(varSearchOperation) Then

            For iCnt = 0 To UBound(varSearchProperty)
                '~~> PROCESS SPECIFIC SEARCH PROPERTIES FOLLOWING A LATE BOUND FORMAT
                iSearchProperty = -1                    '~~> INITIALIZE
                ' A property or operator that matches no case keeps this -1 and is still passed to
                ' Add. Any error raised there ends in the handler.
                iSearchOperation = -1                   '~~> INITIALIZE

                '~~> ESTABLISH THE SEARCH PROPERTIES TYPE
                Select Case varSearchProperty(iCnt)
                    ' The project's own enum values are mapped to the numbers GPM reports through
                    ' GetConstants, since the GPM object is late bound.
                    Case ActiveDirectoryConstants.GpmSearchProperty.GPMSearchPropGPOID
                        iSearchProperty = objGPMConstants.SearchPropertyGPOID
                    Case ActiveDirectoryConstants.GpmSearchProperty.GPMSearchPropGPODisplayName
                        iSearchProperty = objGPMConstants.SearchPropertyGPODisplayName
                    Case ActiveDirectoryConstants.GpmSearchProperty.GPMSearchPropGPOWMIFilter
                        iSearchProperty = objGPMConstants.SearchPropertyGPOWMIFilter
                    Case ActiveDirectoryConstants.GpmSearchProperty.GPMSearchPropSOMLinks
                        iSearchProperty = objGPMConstants.SearchPropertySOMLinks
                    Case Else
                        '~~> DON'T DO ANYTHING FOR THESE
                End Select

                '~~> ESTABLISH THE SEARCH OPERATOR
                Select Case varSearchOperation(iCnt)
                    Case ActiveDirectoryConstants.GpmSearchOperator.GPMSearchOperatorEquals
                        iSearchOperation = objGPMConstants.SearchOpEquals
                    Case ActiveDirectoryConstants.GpmSearchOperator.GPMSearchOperatorNotEquals
                        iSearchOperation = objGPMConstants.SearchOpNotEquals
                    Case ActiveDirectoryConstants.GpmSearchOperator.GPMSearchOperatorContains
                        iSearchOperation = objGPMConstants.SearchOpContains
                    Case ActiveDirectoryConstants.GpmSearchOperator.GPMSearchOperatorNotContains
                        iSearchOperation = objGPMConstants.SearchOpNotContains
                    Case Else
                        '~~> DON'T DO ANYTHING FOR THESE
                End Select

                ' Without a value array varVariantValue is never assigned, so Nothing is added for
                ' every condition.
                If Not IsNothing(varSearchValue) Then
                    '~~> SEARCH VALUE
                    If VarType(varSearchValue(iCnt)) = vbObject Then
                        varVariantValue = varSearchValue(iCnt)
                    Else
                        varVariantValue = varSearchValue(iCnt)
                    End If
                End If

                '~~> ADD THE SEARCH CONDITIONS
                objGPMSearchCriteria.Add(iSearchProperty, iSearchOperation, varVariantValue)

            Next iCnt
        End If

        '~~> RETURN SUCCESS
        PrepareSearchCriteria = True

EndRoutine:
        Exit Function
ErrorHandler:
        iLastError = Err.Number
        strErrorMsg = GetErrorMessage(iLastError, strReportID)

        '~~> PASS BACK ERROR INFORMATION
        ReDim varErrorInfo(1)
        varErrorInfo(0) = iLastError
        varErrorInfo(1) = strErrorMsg
        '~~> LOG THE ERROR
        WriteToLog(iLastError, strErrorMsg, "ADManager-mGlob-DataCom", "PrepareSearchCriteria")

        '~~> RETURN FAILURE
        PrepareSearchCriteria = False
        ' Resume clears the error state before leaving.
        Resume EndRoutine
    End Function

    '*****************************************************************
    '~~>
    '     Name: GetErrorMessage
    '     Outputs: ERROR MESSAGE DESCRIPTION
    '     Inputs: ERROR NUMBER AND DECLARE FUNCTION
    Public Function GetErrorMessage(ByVal lngErrorNumber As Integer, ByVal strModuleDisplayName As String) As String

        Dim strSystemErrorMessage As String

        Select Case lngErrorNumber
            Case 429
                strSystemErrorMessage = strModuleDisplayName & " reports require GPMC to be installed on the local computer where ARKAD is running." & Space(1) & "However, for generating Security, Auditing and Deleted Objects reports GPMC is not required."
            Case 70
                strSystemErrorMessage = "Permission denied."                        '~~> Otherwise Permission Denied
            Case Else
                ' GetSystemErrorMessage always returns some text, at worst the unknown-error text
                ' with the code in hex.
                GetSystemErrorMessage(lngErrorNumber, strSystemErrorMessage)        '~~> Get the system error message
        End Select

        '~~> Pass Back Error Description
        GetErrorMessage = strSystemErrorMessage

    End Function

    '*****************************************************************
    '~~>
    '     Name: GetCanonicalName
    Public Function GetCanonicalName(ByVal strobjectDistinguishedName As String, ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strObjectFqdn As String, ByRef varErrorInfo As Object) As Boolean

        ' Errors never jump out of this routine; the only check is Err.Number after Get. The
        ' function returns True once the bind succeeds, even when the DN had to stand in for the
        ' canonical name.
        On Error Resume Next

        Dim objADObject As Object
        Dim boolResult As Boolean

        strObjectFqdn = String.Empty

        If Not ISEmpty(strobjectDistinguishedName) Then
            If ADsOpenObject("LDAP://" & strHostName & "/" & GetValidDNSegment(strobjectDistinguishedName), strUserName, strPassword, objADObject, varErrorInfo) Then
                'INVOKE GET INFO EX TO OBTAIN THE CANONICAL NAME ATTRIBUTE
                objADObject.GetInfoEx(New Object() {"canonicalName"}, 0)
                ' Clearing here means only an error from the Get below decides the fallback. An
                ' error from GetInfoEx alone is discarded.
                Err.Clear()

                strObjectFqdn = String.Empty
                strObjectFqdn = objADObject.Get("canonicalName")
                'HANDLE ERRORS IN CASE THE CANONICAL NAME ATTRIBUTE CANNOT BE RETRIEVED
                If Err.Number Then
                    ' For example, when the canonical name cannot be read,
                    ' "CN=Printers,DC=corp,DC=example,DC=com" is passed back as is.
                    strObjectFqdn = strobjectDistinguishedName
                End If

                boolResult = True
            End If
        End If

EndRoutine:
        GetCanonicalName = boolResult
        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "GetCanonicalName")
        boolResult = False
        '~~> CONTINUE PROCESSING
        Resume EndRoutine
    End Function

    '*****************************************************************
    '~~>
    '     Name: GetForestDnsName
    '     Outputs: TRUE FOR SUCCESS
    '     Purpose: RETRIEVE THE DNS FOREST DNS NAME
    Public Function GetForestDnsName(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strForestDnsName As String, ByRef varErrorInfo As Object) As Boolean
        ' Returns False with an empty name when the host name is empty or the RootDSE bind fails.
        ' varErrorInfo is filled here only on a runtime error.
        On Error GoTo ErrorHandler
        Dim iLastError As Integer
        Dim strErrorDescription As String
        Dim strRootDSEPath As String
        Dim objRootDSE As Object = Nothing
        Dim strRootDomainNamingContext As String
        Dim bResult As Boolean

        strForestDnsName = String.Empty

        If Not ISEmpty(strHostName) Then
            strRootDSEPath = "LDAP://" & strHostName & "/" & "RootDSE"
            '~~>CALL ADSOPENOBJECT FUNCTION TO BIND TO THE RootDSE CONTAINER
            If ADsOpenObject(strRootDSEPath, strUserName, strPassword, objRootDSE, varErrorInfo) Then
                'RETRIEVE THE LDAP DN OF THE ROOT DOMAIN
                strRootDomainNamingContext = objRootDSE.Get("RootDomainNamingContext")
                'CONVERT THE DN OF THE ROOT DOMAIN TO A DNS NAME
                bResult = GetDomainDNSNameFromDN(strRootDomainNamingContext, strForestDnsName)
            End If
        End If

EndRoutine:
        objRootDSE = Nothing
        GetForestDnsName = bResult
        Exit Function
ErrorHandler:
        '~~> NOTE DIFFERENT VARIABLE NAMES ARE BEING USED TO STORE ERR.NUMBER AND ERR.DESCRIPTION.
        '~~> THIS WAS DONE TO NOT OVER WRITE THESE VALUES DUE TO SUBSEQUENT "ON ERROR GOTO" STATEMENTS.
        iLastError = Err.Number
        strErrorDescription = Err.Description
        WriteToLog(iLastError, strErrorDescription, "ADManager-mGlob-DataCom", "GetForestDnsName")
        '~~> PASS BACK ERROR INFORMATION
        ReDim varErrorInfo(1)
        varErrorInfo(0) = iLastError
        varErrorInfo(1) = strErrorDescription

        bResult = False
        '~~> CONTINUE PROCESSING
        Resume EndRoutine
    End Function

    '*****************************************************************
    '~~>
    '     Name: GetDomainDNSNameFromDN
    '     Outputs: Domain DNS Name(String) and TRUE for success
    '     Inputs: Domain Distinguished Name(String)
    '     Purpose: RETRIEVE THE DOMAIN DNS NAME FROM DN
    Public Function GetDomainDNSNameFromDN(ByVal strDomainDistinguishedName As String, ByRef strDomainDNSName As String) As Boolean
        On Error GoTo ErrorHandler

        Dim strTempObject As String
        Dim strTempObjectDomainPath As String
        Dim iCharacterPosition As Integer

        strDomainDNSName = String.Empty

        'GET POSITION OF FIRST DC COMPONENT
        iCharacterPosition = InStr(strDomainDistinguishedName, "DC=")
        ' A DN with no DC= component returns False with an empty DNS name.
        If Not iCharacterPosition = 0 Then
            'GET THE DOMAIN DISTINGUISHED NAME BASED ON THE POSITION OF THE DC COMPONENT
            strTempObjectDomainPath = Mid(strDomainDistinguishedName, iCharacterPosition)
            strTempObject = strTempObjectDomainPath
            'CHANGE THE FORMAT OF THE DOMAIN DN TO THAT OF A DNS NAME
            strTempObject = Replace(strTempObject, "DC=", "")
            strTempObject = Replace(strTempObject, ",", ".")
            'PASS THE DOMAIN DNS NAME AS AN OUTPUT PARAMETER
            strDomainDNSName = strTempObject

            GetDomainDNSNameFromDN = True
        End If

EndRoutine:
        Exit Function
ErrorHandler:
        GetDomainDNSNameFromDN = False
        '~~> CONTINUE PROCESSING
        Resume EndRoutine
    End Function

    '*****************************************************************
    '~~>
    '     Name: GetSystemErrorMessage
    '     Outputs: System error description and TRUE for success
    '     Inputs: System error numbers
    '     Purpose: RETRIEVE THE SYSTEM ERROR DESCRIPTION
    Public Function GetSystemErrorMessage(ByVal lngErrorNumber As Integer, ByRef strSystemErrorMsg As String) As Boolean
        '~~> HANDLE ERRORS

        On Error GoTo ErrorHandler

        Dim iReturnCode As Integer
        Dim iLastDLLError As Integer
        Dim iCharacterPos As Integer
        Dim strMessagebuffer As VB6.FixedLengthString

        ' FormatMessage writes into this 512-character buffer; the &H1000 flag below asks it to
        ' take the text from the system message table.
        strMessagebuffer = New VB6.FixedLengthString(512)

        '~~> INITIALIZE THE SYSTEM ERROR MESSAGE BUFFER
        strSystemErrorMsg = String.Empty
        '~~> INITIAL STATE, SET TO FALSE
        GetSystemErrorMessage = False

        '~~> LOOKUP THE ERROR CODE USING THE 32-BIT IMPLEMENTATION OF THIS API

        '~~> CALL THE API TO GET THE CORRESPONDING ERROR MESSAGE
        iReturnCode = ActiveDirectoryConstants.FormatMessage(&H1000, 0, lngErrorNumber, 0, strMessagebuffer.Value, 512, 0)
        '~~> IMMEDIATELY SAVE THE LAST ERROR INFORMATION
        iLastDLLError = Err.LastDllError

        ' FormatMessage returns the number of characters written, or 0 on failure. Only a nonzero
        ' count with no last DLL error is used.
        If Not iReturnCode = 0 Then
            '~~> THE CALL APPEARS SUCCESSFUL
            If iLastDLLError = 0 Then
                '~~> LOOK FOR THE TERMINATING NULL CHARACTER
                iCharacterPos = InStr(strMessagebuffer.Value, vbNullChar)
                If Not iCharacterPos = 0 Then
                    '~~> RETURN THE FIRST "PART OF..UNTIL THE FIRST NULL CHARACTER, THE BUFFER TO THE CALLER
                    strSystemErrorMsg = Left(strMessagebuffer.Value, iCharacterPos - 1)
                End If
                ' This cut to the returned character count replaces the result of the
                ' null-character cut above. The final text is always the first iReturnCode
                ' characters of the buffer.
                strSystemErrorMsg = Left(strMessagebuffer.Value, iReturnCode)
                GetSystemErrorMessage = True
            Else
                '~~> SOMETHING WENT WRONG
                WriteToLog(iLastDLLError, "FormatMessage: Last error", "ADManager-mGlob-DataCom", "GetSystemErrorMessage")
            End If
        End If

EndRoutine:
        ' Every path, including the error handler, ends here, so the caller never gets an empty
        ' string. For example, error 5 gives "An unknown error occurred: 0x5" and -1 gives
        ' "0xFFFFFFFF".
        If ISEmpty(strSystemErrorMsg) Then
            strSystemErrorMsg = "An unknown error occurred: 0x" & Hex(lngErrorNumber)
        End If
        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "GetSystemErrorMessage")
        strSystemErrorMsg = String.Empty
        GetSystemErrorMessage = False
        '~~> CONTINUE PROCESSING
        Resume EndRoutine
    End Function

    '*****************************************************************
    '~~>
    '     Name: HasCriticalErrorOccurred
    '     Outputs: TRUE or FALSE depending upon success failure
    '     Inputs: Database Path, Host Name (Entire Forest or Domain Specific) & Report Id
    Public Function HasCriticalErrorOccurred(ByRef strDatabasePathName As String, ByRef strHostName As String, ByRef strReportID As String) As Boolean

        ' All three inputs must be non-empty, otherwise no query runs and the result is False.
        ' True means tblError holds at least one row for this host and report with one of the
        ' listed numbers. Codes 429 and 70 are the same ones GetErrorMessage treats specially.
        Dim strSQL As String
        Dim bHasData As Boolean

        '~~> QUERY THE DATABASE
        If Not ISEmpty(strDatabasePathName) And Not ISEmpty(strHostName) And Not ISEmpty(strReportID) Then
            '~~> COMPOSE SQL STATEMENT
            strSQL = "SELECT [ReportName] FROM [tblError] " & _
                     "WHERE [Src] = " & Quotes(strHostName) & _
                     " AND [ReportName] = " & Quotes(strReportID) & _
                     " AND ( [ErrorNumber] = -2147016646 " & _
                     "OR [ErrorNumber] = -2147016689 " & _
                     "OR [ErrorNumber] = -2147016672 " & _
                     "OR [ErrorNumber] = 429 " & _
                     "OR [ErrorNumber] = 70)"

            bHasData = HasData(strSQL, strDatabasePathName)
        End If

        HasCriticalErrorOccurred = bHasData

    End Function

    '*****************************************************************
    '~~>
    '     Name: GetUserDefinedMessageForErrorNumber
    '     Outputs: Custom Message for error number
    '     Inputs: Error Number for which a user defined message is required
    Public Function GetUserDefinedMessageForErrorNumber(ByVal iErrorNumber As Integer, ByRef strErrorMsg As String) As Boolean

        Dim sbTempMessage As New System.Text.StringBuilder
        Try
            '~~> If an error number is given
            If Not iErrorNumber = Nothing Then
                '~~> Select the message to be returned based upon the error number
                Select Case iErrorNumber
                    Case -2147463155
                        sbTempMessage.Append("Access denied")
                        '~~> Return custom error message for specific error number
                        strErrorMsg = sbTempMessage.ToString
                        '~~> Return success
                        GetUserDefinedMessageForErrorNumber = True
                        Exit Function
                    Case Else
                        '~~> Any other case is to be handled here
                        '~~>Return failure
                        GetUserDefinedMessageForErrorNumber = False
                        Exit Function

                End Select
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ADManager-mGlob-DataCom", "GetMessageForErrorNumber")
            '~~> Return failure
            GetUserDefinedMessageForErrorNumber = False
        Finally
            sbTempMessage = Nothing
        End Try

    End Function

    '*****************************************************************
    '~~>
    '     Name: SavePermissionsReportHeaderInfo
    '     Outputs: TRUE or FALSE depending upon success failure
    '     Inputs: Database Path, Domain Name, Host Name (Entire Forest or Domain Specific) & Report Id
    Public Function SavePermissionsReportHeaderInfo(ByVal strReportHeaderDatabaseName As String, ByVal strDomainName As String, _
                                                    ByVal strHostName As String, ByVal strReportID As String, ByVal strPermissionRptDBName As String) As Boolean

        On Error GoTo ErrorHandler

        Dim pobjConnHdr As Object = Nothing
        Dim pobjRecordsetHdr As Object = Nothing

        If OpenConnection(pobjConnHdr, strReportHeaderDatabaseName) Then
            ' The condition 1=2 matches no rows, so the recordset opens empty and only supplies
            ' the column layout for AddNew. With optimistic locking, Update then inserts exactly
            ' one header row.
            If OpenRecordSet(pobjRecordsetHdr, "SELECT * FROM [tblReportInfo] WHERE 1=2", pobjConnHdr, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockOptimistic, ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then
                pobjRecordsetHdr.AddNew()
                pobjRecordsetHdr("Domain Name") = strDomainName
                pobjRecordsetHdr("Host Name") = strHostName
                pobjRecordsetHdr("Report Name") = strReportID
                pobjRecordsetHdr("Report Database Path Name") = strPermissionRptDBName
                pobjRecordsetHdr.Update()
                SavePermissionsReportHeaderInfo = True
            End If
        End If

EndRoutine:
        ' The error handler resumes here too, so the recordset and connection are closed whether
        ' or not the insert succeeded.
        Call CloseRecordset(pobjRecordsetHdr, True)
        Call CloseConnection(pobjConnHdr)

        Exit Function

ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "SavePermissionsReportHeaderInfo")
        SavePermissionsReportHeaderInfo = False

        Resume EndRoutine
    End Function

    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    '~~CONVERT A SID TO AN ACCOUNT NAME
    '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    Public Function ConvertSIDToAccountName(ByRef bSID() As Byte, _
                                        ByRef strAccountName As Object, ByRef strAccountType As Object) As Boolean
        On Error GoTo ErrorHandler

        '~~> DECLARE VARIABLE
        Dim lngRetVal As Integer
        Dim iAccountType As Short
        Dim strBuffer As String
        Dim strDomainName As String
        Dim strUserName As String

        ConvertSIDToAccountName = False

        strBuffer = ""
        '~~> FIRST CALL...TO RETRIEVE THE STRING SIZE
        lngRetVal = CInt(ActiveDirectoryConstants.LookupAccountSid(strBuffer, bSID, strUserName, Len(strUserName), strDomainName, Len(strDomainName), iAccountType))
        '~~> FORMAT BUFFERS TO CONTAIN THE INFO
        strUserName = Space(255)
        ' The second call relies on these fixed 255-character buffers; the first call's outcome is
        ' overwritten.
        strDomainName = Space(255)
        strBuffer = ""
        '~~> SECOND CALL...GET THE DESIRED RESULTS
        lngRetVal = CInt(ActiveDirectoryConstants.LookupAccountSid(strBuffer, bSID, strUserName, Len(strUserName), strDomainName, Len(strDomainName), iAccountType))
        '~~> RETVAL HOLDS A BOOLEAN:
        '     SUCCESSFUL = TRUE
        If lngRetVal Then
            '~~> PASS STRING USER NAME, DOMAIN AND ACCOUNT TYPE BACK TO THE CALLER
            strDomainName = Left(strDomainName, InStr(strDomainName, vbNullChar) - 1)
            ' LookupAccountSid ends each name with a null, and anything after it is buffer
            ' padding. Without a null, InStr gives 0, Left gets -1 and raises an error, and the
            ' handler returns False. For example, "CORP" and "svc_report" become
            ' "CORP\svc_report".
            strUserName = Left(strUserName, InStr(strUserName, vbNullChar) - 1)

            strAccountName = strDomainName & "\" & strUserName

            strAccountType = GetAccountTypeFromSIDType(iAccountType)

            ConvertSIDToAccountName = True
        Else
            ConvertSIDToAccountName = False
        End If

EndRoutine:
        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "ConvertSIDToAccountName")
        ConvertSIDToAccountName = False
        '~~> CONTINUE PROCESSING
        GoTo EndRoutine
    End Function

    '~~~~~~~~~~~~~~~~~~~~
    '~~MyLookupAccountSid
    '~~~~~~~~~~~~~~~~~~~~
    Public Function MyLookupAccountSid(ByRef i_Sid() As Byte, ByRef UserName As String, ByRef Domain As String) As Boolean
        ' The first call passes zero sizes, so LookupAccountSid fails but writes the required
        ' lengths, counting the terminating null, into userSize and domainSize. The second call
        ' uses those sizes as buffer lengths.
        Dim userSize, domainSize As Integer
        Dim result, dwUse As Long

        MyLookupAccountSid = False

        Try
            ' FIRST CALL ASKING TO FILL THE SIZE VARIABLES
            userSize = 0
            domainSize = 0
            result = ActiveDirectoryConstants.LookupAccountSid("", i_Sid, UserName, userSize, Domain, domainSize, dwUse)

            ' HERE THE SIZE VARIABLES CONTAIN REQUIRED SIZES
            ' INITIALIZE BUFFERS
            UserName = StrDup(userSize + 1, " ")
            Domain = StrDup(domainSize + 1, " ")

            ' SECOND CALL, PROPERLY SIZED BUFFERS
            result = ActiveDirectoryConstants.LookupAccountSid("", i_Sid, UserName, userSize, Domain, domainSize, dwUse)

            If result Then
                ' After a successful call the sizes hold the lengths without the null. For
                ' example, a 4-character domain reported as 5 on the first call gets a 6-character
                ' buffer and keeps 4 characters.
                Domain = Domain.Substring(0, domainSize)
                UserName = UserName.Substring(0, userSize)
            End If

            ' True is returned only when the second lookup succeeds and the names are trimmed;
            ' otherwise False is returned and the names are not to be used.
            MyLookupAccountSid = CBool(result)
            Exit Function
        Catch e As Exception
            MyLookupAccountSid = False
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' The numbering follows the Windows SID_NAME_USE values that LookupAccountSid returns, 1 for a
    ''' user through 9 for a computer. GetAccountTypeFromSIDType depends on this order.
    ''' </summary>
    Public Enum SID_NAME_USE
        SidTypeUser = 1
        SidTypeGroup
        SidTypeDomain
        SidTypeAlias
        SidTypeWellKnownGroup
        SidTypeDeletedAccount
        SidTypeInvalid
        SidTypeUnknown
        SidTypeComputer
    End Enum

    '*****************************************************************
    '~~>
    '     Name: GetAccountTypeFromSIDType
    '     Outputs: THE ACCOUNT TYPE DESCRIPTION
    '     Inputs:  THE ACCOUNT NAME TYPE (INTEGER)
    Public Function GetAccountTypeFromSIDType(ByVal iUse As Short) As String
        ' A type outside 1 to 9 matches no case and Nothing is returned.
        Dim strSIDType As String

        Select Case iUse
            Case SID_NAME_USE.SidTypeUser
                strSIDType = "User"
            Case SID_NAME_USE.SidTypeGroup
                strSIDType = "Group"
            Case SID_NAME_USE.SidTypeDomain
                strSIDType = "Domain"
            Case SID_NAME_USE.SidTypeAlias
                strSIDType = "Alias"
            Case SID_NAME_USE.SidTypeWellKnownGroup
                strSIDType = "Well-known Group"
            Case SID_NAME_USE.SidTypeDeletedAccount
                strSIDType = "Deleted Account"
            Case SID_NAME_USE.SidTypeInvalid
                strSIDType = "Invalid " 'a trailing space is a must
            Case SID_NAME_USE.SidTypeUnknown
                strSIDType = "Unknown " 'a trailing space is a must
            Case SID_NAME_USE.SidTypeComputer
                strSIDType = "computer"
        End Select

        GetAccountTypeFromSIDType = strSIDType
    End Function

    ' Retrieve data from installstate file
    Public Function RetrieveDataFromInstallState(ByVal propertyName As String) As String
        Dim resultText As String = String.Empty

        ' The return value is always a folder path: the propertyName value from the first nested
        ' saved state that has it, otherwise the default under the common application data folder.
        Dim ARKADInstallDir As String = String.Empty
        Dim installStateFilePath As String

        Try
            ARKADInstallDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ARKAD", "9.x")
            installStateFilePath = Path.Combine(System.Windows.Forms.Application.StartupPath, "ARKADInstaller.InstallState")

            If File.Exists(installStateFilePath) Then
                Dim fs As Stream = Nothing
                Dim successful As Boolean = False
                Dim formatter As SoapFormatter
                Dim savedState As Hashtable

                Try
                    ' FileShare.None makes the open fail while another process has the file open.
                    ' That exception is caught and the default folder is returned.
                    fs = New FileStream(installStateFilePath, FileMode.Open, FileAccess.Read, FileShare.None)
                    formatter = New SoapFormatter

                    ' The saved state must deserialize to a Hashtable; any other content throws
                    ' and falls back to the default folder.
                    savedState = DirectCast(formatter.Deserialize(fs), Hashtable)

                    If savedState IsNot Nothing And savedState.ContainsKey("_reserved_nestedSavedStates") Then
                        ' Each nested installer keeps its own state dictionary under this reserved
                        ' key, so the property is searched for there rather than in the top-level
                        ' table.
                        Dim nestedStates As System.Collections.IDictionary() = _
                            DirectCast(savedState("_reserved_nestedSavedStates"), System.Collections.IDictionary())

                        If nestedStates IsNot Nothing Then
                            For Each nestedSS As System.Collections.IDictionary In nestedStates
                                ' The first nested state that has the key wins; later ones are not
                                ' checked.
                                If nestedSS.Contains(propertyName) Then
                                    ARKADInstallDir = nestedSS(propertyName).ToString
                                    successful = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    If Not successful Then
                        resultText = String.Format("The INSTALLSTATE file '{0}' does not contain '{1}' information.", installStateFilePath, propertyName)
                    End If
                Catch ex As Exception
                    resultText = ex.Message
                    ARKADInstallDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ARKAD", "9.x")
                Finally
                    If fs IsNot Nothing Then
                        fs.Close()
                        fs = Nothing
                    End If
                    formatter = Nothing
                    savedState = Nothing
                End Try
            Else
                resultText = String.Format("The INSTALLSTATE file '{0}' is not found in the installation folder.", installStateFilePath)
                ARKADInstallDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ARKAD", "9.x")
            End If
        Catch ex As Exception
            '' Exceptions are not important so much. Goes to default folder ProgramData folder
            resultText = ex.Message
            ARKADInstallDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ARKAD", "9.x")
        End Try

        Return ARKADInstallDir
    End Function

End Module
End Namespace
