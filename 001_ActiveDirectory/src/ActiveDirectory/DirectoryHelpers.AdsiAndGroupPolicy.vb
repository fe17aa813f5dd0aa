' These helpers wrap late-bound COM calls to WMI, ADSI, ADO with the ADsDSOObject provider, and
' the Group Policy Management objects. Most functions return a Boolean, and on failure they log
' the error and fill varErrorInfo as a two-slot array: the number in slot 0 and the text in slot
' 1. PrepareAdsPath builds an ADsPath from RootDSE, and EnumerateDirectoryPersistAdoRecordset can
' take that path as its search base. GetObjectAttributesEx depends on ADsOpenObject and
' GetGUIDAndSIDAsStringOfDN. Each GPM helper creates its own GPMgmt.GPM instance and releases it
' on exit.
Namespace ActiveDirectory
Partial Module DirectoryHelpers

    ''' <summary>
    ''' Queries WMI on the target host for IP-enabled adapters and flattens every adapter's
    ''' IPAddress array into strIPAddresses. iNumIPAddresses receives the highest index, not the
    ''' count: two addresses give 1 and none gives -1. The function returns True only when at least
    ''' one address was found.
    ''' </summary>
    Function GetIPAddressOfComputer(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strIPAddresses() As String, ByRef iNumIPAddresses As Short, ByRef varErrorInfo As Object) As Boolean

        On Error GoTo ErrorHandler

        Dim objWMIService As Object = Nothing
        Dim ColItems, objItem As Object
        Dim iEntry As Short
        ' Starting at -1 means the first increment lands on index 0, so this variable always holds
        ' the last filled index.
        Dim iIPAddresses As Short = -1
        Dim lngErrNumber As Integer
        Dim strErrDescription As String

        Dim bReturn As Boolean

        iNumIPAddresses = -1

        bReturn = False

        If Not ISEmpty(strTargetHostName) Then

            If (WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, objWMIService, varErrorInfo)) Then

                ColItems = objWMIService.ExecQuery("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True")
                For Each objItem In ColItems
                    ' An adapter can report a null IPAddress property; such adapters are skipped
                    ' rather than indexed.
                    If (Not IsDBNull(objItem.IPAddress)) Then
                        For iEntry = LBound(objItem.IPAddress) To UBound(objItem.IPAddress)
                            iIPAddresses = iIPAddresses + 1
                            ' The first address uses a plain ReDim, which discards whatever array
                            ' the caller passed in. Later addresses use Preserve to grow it by
                            ' one. For example, an adapter with one IPv4 and one IPv6 address
                            ' fills indices 0 and 1.
                            If (iIPAddresses = 0) Then
                                ReDim strIPAddresses(iIPAddresses)
                            Else
                                ReDim Preserve strIPAddresses(iIPAddresses)
                            End If
                            strIPAddresses(iIPAddresses) = objItem.IPAddress(iEntry)
                        Next iEntry
                    End If
                Next
                If (iIPAddresses >= 0) Then bReturn = True
            End If

        End If
ExitFunction:
        ' Both the normal path and the error path (through Resume) reach this point. Addresses
        ' collected before a failure stay in the array and are reflected in the index, even though
        ' the function then returns False.
        iNumIPAddresses = iIPAddresses
        GetIPAddressOfComputer = bReturn

        objWMIService = Nothing
        ColItems = Nothing

        Exit Function

ErrorHandler:

        lngErrNumber = Err.Number
        strErrDescription = Err.Description
        WriteToLog(lngErrNumber, strErrDescription, "mGlob-DataCom", "GetIPAddressOfComputer")
        ' The caller's varErrorInfo is replaced with a two-element array, whatever it held before.
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lngErrNumber
        varErrorInfo(1) = strErrDescription
        bReturn = False
        Resume ExitFunction

    End Function

    ''' <summary>
    ''' Binds the object by host and DN and prefetches its attributes in one GetInfoEx call, then
    ''' reads each value separately. Outputs that are not read keep whatever the caller passed,
    ''' except lngGroupToken, which is reset. The function returns True whenever the bind succeeds,
    ''' even if individual reads fail.
    ''' </summary>
    Public Function GetObjectAttributesEx(ByVal strobjectDistinguishedName As String, ByVal strHostName As String,
                                     ByVal strUserName As String, ByVal strPassword As String, ByRef strObjectName As String, ByRef strObjectClass As String,
                                     ByRef strObjectGuid As String, ByRef strObjectSid As String, ByRef strObjectFqdn As String, ByRef lngGroupToken As Integer,
                                     ByRef varErrorInfo As Object, Optional ByRef strLogonName As String = "", Optional ByRef strPre2000LogonName As String = "",
                                     Optional ByRef strInitials As String = "") As Boolean

        ' Under Resume Next a failed Get simply moves on to the next statement. That is why each
        ' output is preset to String.Empty and Err is cleared before every read.
        On Error Resume Next

        Dim strADsPath As String
        Dim adsObject As Object = Nothing
        Dim strAccountName As String = String.Empty
        Dim varSidInfo As Byte()
        Dim strDomain As String = String.Empty
        Dim bReturn As Boolean

        ' Only objects of class group get a non-zero token; every other class leaves 0.
        lngGroupToken = 0

        If Not ISEmpty(strobjectDistinguishedName) Then

            strADsPath = "LDAP://" & strHostName & "/" & GetValidDNSegment(strobjectDistinguishedName)
            If (ADsOpenObject(strADsPath, strUserName, strPassword, adsObject, varErrorInfo)) Then
                adsObject.GetInfoEx(New Object() {
                                    "cn",
                                    "canonicalName",
                                    "primaryGroupToken",
                                    "ObjectSID",
                                    "initials",
                                    "userPrincipalName",
                                    "sAMAccountName"
                                    }, 0)

                Err.Clear()
                ' Presetting to empty means a failed or blank cn triggers the fallback to the
                ' object's naming attribute just below.
                strObjectName = String.Empty
                strObjectName = Trim(adsObject.Get("cn"))   ' Common Name, Friendly name of object
                If (ISEmpty(strObjectName)) Then
                    Err.Clear()
                    strObjectName = adsObject.name  ' naming attribute: cn=...  ou=... 
                End If
                Err.Clear()
                strObjectClass = String.Empty
                strObjectClass = adsObject.Class    ' user / group / computer / organizationalUnit
                ' The class comparison is case-insensitive, so "Group" and "group" both match.
                If (LCase(strObjectClass) = "group") Then
                    lngGroupToken = adsObject.Get("primaryGroupToken")
                End If
                Err.Clear()
                strObjectFqdn = String.Empty
                strObjectFqdn = adsObject.Get("canonicalName")
                ' The Err check relies on the Err.Clear just above, so a failed canonicalName read
                ' falls back to the DN itself.
                If (Err.Number <> 0) Then
                    strObjectFqdn = strobjectDistinguishedName
                End If
                ' A GUID/SID lookup failure is only logged. varErrorInfo is then cleared, so the
                ' caller sees no error and the function can still return True.
                If (Not GetGUIDAndSIDAsStringOfDN(strHostName, strUserName, strPassword,
                                                strobjectDistinguishedName, strObjectGuid, strObjectSid, varErrorInfo)) Then
                    If (Not IsNothing(varErrorInfo)) Then
                        WriteToLog(varErrorInfo(0), varErrorInfo(1), "ADManager-mGlob-DataCom", "GetObjectAttributesEx")
                        varErrorInfo = Nothing
                    End If
                End If
                ' The logon names and initials are written only for user objects; for other
                ' classes these optional outputs keep their incoming values.
                If (LCase(strObjectClass) = "user") Then
                    Err.Clear()
                    strLogonName = String.Empty
                    strLogonName = Trim(adsObject.Get("userPrincipalName"))
                    Err.Clear()
                    strPre2000LogonName = String.Empty
                    strPre2000LogonName = Trim(adsObject.Get("sAMAccountName"))
                    Err.Clear()
                    strInitials = String.Empty
                    strInitials = Trim(adsObject.Get("initials"))
                End If
                ' When the cn equals the SID string (compared case-insensitively), the name is
                ' replaced with an account name resolved from the binary SID. If that resolution
                ' fails, msds-PrincipalName is used instead; this is a constructed attribute, so
                ' it must be requested explicitly through GetInfoEx before Get can return it.
                If (LCase(strObjectName) = LCase(strObjectSid)) Then
                    varSidInfo = adsObject.Get("ObjectSID")
                    If (ConvertSIDToAccountName(varSidInfo,
                                                        strAccountName, strDomain)) Then
                        strObjectName = strAccountName
                        strDomain = strDomain
                    Else
                        adsObject.GetInfoEx(New Object() {"msds-PrincipalName"}, 0)
                        strObjectName = Trim(adsObject.Get("msds-PrincipalName"))
                    End If
                End If
                bReturn = True
            End If
        End If
ExitFunction:
        GetObjectAttributesEx = bReturn
        Exit Function
ErrorHandler:

        WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "GetObjectAttributesEx")
        bReturn = False
        Resume ExitFunction
    End Function


    Public Function PrepareAdsPath(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String,
                            ByVal strNamingContextName As String, ByVal strContainerPath As String, ByVal MonikerType As ActiveDirectoryConstants.MonikerType2,
                            ByRef varErrorInfo As Object) As String

        On Error GoTo ErrorHandler

        Dim lngErrNumber As Integer
        Dim strErrDescription As String
        Dim objTemp As Object = Nothing
        Dim strDirectorySearchObject As String
        Dim strM As String

        ' Any moniker value other than GC produces an LDAP path.
        If (MonikerType = ActiveDirectoryConstants.MonikerType2.MonikerTypeLDAP) Then
            strM = "LDAP://"
        ElseIf (MonikerType = ActiveDirectoryConstants.MonikerType2.MonikerTypeGC) Then
            strM = "GC://"
        Else
            strM = "LDAP://"
        End If

        Dim strADsPath As String

        strADsPath = strM & strHostName & "/" & "RootDSE"
        If (ADsOpenObject(strADsPath, strUserName, strPassword, objTemp, varErrorInfo)) Then
            strDirectorySearchObject = objTemp.Get(strNamingContextName)
            ' A blank or whitespace-only container path yields the naming context root itself.
            If (ISEmpty(Trim(strContainerPath))) Then
                PrepareAdsPath = strM & strHostName & "/" & strDirectorySearchObject
            Else
                ' strContainerPath is joined as given, so it must be a relative DN without a
                ' trailing comma.
                PrepareAdsPath = strM & strHostName & "/" & strContainerPath & "," & strDirectorySearchObject
            End If
        End If
ExitFunction:
        Exit Function

ErrorHandler:

        lngErrNumber = Err.Number
        strErrDescription = Err.Description
        WriteToLog(lngErrNumber, strErrDescription, "mGlob-DataCom", "PrepareAdsPath")
        Resume ExitFunction

    End Function

    ''' <summary>
    ''' Closes any connection or recordset passed in, then opens a new ADO connection through the
    ''' ADSI provider. It runs an LDAP-dialect query and returns both the open connection and the
    ''' recordset through the ByRef arguments. The caller then owns both objects and is responsible
    ''' for closing them.
    ''' </summary>
    Public Function EnumerateDirectoryPersistAdoRecordset(ByVal strADsPath As String, ByVal strUserName As String, ByVal strPassword As String,
                                        ByVal strLdapFilter As String, ByVal SearchScope As ActiveDirectoryConstants.AdsScope,
                                        ByVal strAttributes As String, ByRef objAdoConnection As Object, ByRef objAdoRecordset As Object,
                                        ByRef varErrorInfo As Object) As Boolean

        Dim lngErrNumber As Integer
        Dim strErrDescription As String
        Dim strSearchScope As String
        Dim objCommand As Object = Nothing
        Dim strSearchAdsPath As String
        Dim bReturn As Boolean

        Try

            If Not (objAdoConnection Is Nothing) Then
                CloseConnection(objAdoConnection)
            End If

            If Not (objAdoRecordset Is Nothing) Then
                CloseRecordset(objAdoRecordset, True)
            End If

            bReturn = False

            objAdoConnection = CreateObject("ADODB.Connection")
            objAdoConnection.Provider = "ADsDSOObject"
            ' Credentials are set only for a non-blank user name; otherwise the provider binds
            ' with the current security context.
            If (Not ISEmpty(Trim(strUserName))) Then
                objAdoConnection.Properties("User ID") = strUserName
                objAdoConnection.Properties("Password") = strPassword
                objAdoConnection.Properties("Encrypt Password") = True
            End If
            objAdoConnection.Properties("ADSI Flag") = CShort(1)
            objAdoConnection.Open("Active Directory Provider")
            objCommand = CreateObject("ADODB.Command")
            objCommand.ActiveConnection = objAdoConnection
            ' A page size makes the provider fetch results in pages, so a search is not cut off at
            ' the server's size limit.
            objCommand.Properties("Page Size") = 1000

            strSearchAdsPath = "<" & strADsPath & ">"

            ' Any unrecognised scope falls back to subtree, the widest search.
            Select Case SearchScope
                Case ActiveDirectoryConstants.AdsScope.ADS_SCOPE_SUBTREE
                    strSearchScope = "subtree"
                Case ActiveDirectoryConstants.AdsScope.ADS_SCOPE_ONELEVEL
                    strSearchScope = "onelevel"
                Case ActiveDirectoryConstants.AdsScope.ADS_SCOPE_BASE
                    strSearchScope = "base"
                Case Else
                    strSearchScope = "subtree"
            End Select


            ' Pending window messages are pumped before and after the blocking Execute, and only
            ' when GetInputState reports input waiting.
            If ActiveDirectoryConstants.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()
            objCommand.CommandText = strSearchAdsPath & ";" & strLdapFilter & ";" & strAttributes & ";" & strSearchScope
            objAdoRecordset = objCommand.Execute

            If ActiveDirectoryConstants.GetInputState() <> 0 Then System.Windows.Forms.Application.DoEvents()

            If Not (objAdoRecordset Is Nothing) Then bReturn = True

            Exit Try

        Catch ex As Exception

            ' Inside Catch, Err reflects the caught exception, so the same number and text go both
            ' to the log and to the error array.
            lngErrNumber = Err.Number
            strErrDescription = Err.Description
            ReDim varErrorInfo(1)
            varErrorInfo(0) = lngErrNumber
            varErrorInfo(1) = strErrDescription
            WriteToLog(lngErrNumber, strErrDescription, "mGlob-DataCom", "EnumerateDirectoryPersistAdoRecordset")
            bReturn = False

        Finally

            ' The return value is assigned in Finally, so it is set on both the success and
            ' failure paths.
            EnumerateDirectoryPersistAdoRecordset = bReturn
            objCommand = Nothing
            objCommand = Nothing

        End Try


    End Function

    ''' <summary>
    ''' Creates a GPM instance and asks it for the domain object, passing the flags through
    ''' unchanged. A blank domain name returns False without touching objGPMDomain or varErrorInfo.
    ''' </summary>
    Function GetGpmDomainObject(ByVal strDNSDomainName As String, ByVal strHostName As String, ByVal lngDcFlag As Integer,
                                ByVal strModuleDisplayName As String, ByRef objGPMDomain As Object, ByRef varErrorInfo As Object) As Boolean

        'Sub shall return specified GPM Domain Object
        'lngDcFlag :              GPMCDomainFlagAuthenticate = &H1&            Perform initial Active Directory domain authentication.
        '                         GPMCDomainFlagLoadGPOs = &H2&                Load GPOs in the domain.
        '                         GPMCDomainFlagLogGPOAccessErrors = &H4&      Enable writing errors to the Group Policy trace log for any GPO.

        On Error GoTo ErrorHandler

        Dim objGPMObject As Object
        Dim iGPMErrorCode As Integer
        Dim strGPMErrorText As String
        Dim bReturn As Boolean

        If Not ISEmpty(strDNSDomainName) Then

            '--------------- create GPM object instance
            objGPMObject = CreateObject("GPMgmt.GPM")

            '----------------get GPM Domain Object              
            objGPMDomain = objGPMObject.GetDomain(strDNSDomainName, strHostName, lngDcFlag)
            bReturn = True
        End If

ExitFunction:
        GetGpmDomainObject = bReturn

        objGPMObject = Nothing
        Exit Function

ErrorHandler:

        iGPMErrorCode = Err.Number
        strGPMErrorText = Err.Description

        WriteToLog(iGPMErrorCode, strGPMErrorText, "ADManager-mGlob-DataCom", "GetGpmDomainObject")
        ' The log keeps the raw COM description, while the caller receives the text from
        ' GetErrorMessage for the module's display name.
        strGPMErrorText = GetErrorMessage(iGPMErrorCode, strModuleDisplayName)

        ReDim varErrorInfo(1)
        varErrorInfo(0) = iGPMErrorCode
        varErrorInfo(1) = strGPMErrorText
        bReturn = False
        Resume ExitFunction

    End Function

    ''' <summary>
    ''' Has no input guard, so only a failure in CreateObject or GetConstants can make it return
    ''' False.
    ''' </summary>
    Function GetGpmcConstantsObject(ByVal strModuleDisplayName As String, ByRef objGpmConstants As Object, ByRef varErrorInfo As Object) As Boolean

        'Helper Sub to get GPMC Constants-Instance

        On Error GoTo ErrorHandler

        Dim objGPMcObject As Object
        Dim iGPMErrorCode As Integer
        Dim strGPMErrorText As String
        Dim bReturn As Boolean

        '--------------- create GPM object instance
        objGPMcObject = CreateObject("GPMgmt.GPM")

        '--------------- get Constants Object
        objGpmConstants = objGPMcObject.GetConstants
        bReturn = True

ExitFunction:
        GetGpmcConstantsObject = bReturn

        ' The local GPM reference is released on both paths; the constants object handed to the
        ' caller stays alive.
        objGPMcObject = Nothing
        Exit Function

ErrorHandler:

        iGPMErrorCode = Err.Number
        strGPMErrorText = Err.Description

        WriteToLog(iGPMErrorCode, strGPMErrorText, "ADManager-mGlob-DataCom", "GetGpmcConstantsObject")
        strGPMErrorText = GetErrorMessage(iGPMErrorCode, strModuleDisplayName)

        ReDim varErrorInfo(1)
        varErrorInfo(0) = iGPMErrorCode
        varErrorInfo(1) = strGPMErrorText
        bReturn = False
        Resume ExitFunction

    End Function

    ''' <summary>
    ''' Creates a GPM instance and returns its sites container for the given forest, domain and
    ''' controller, with the flags passed through unchanged.
    ''' </summary>
    Function GetGpmcSitesContainerObject(ByVal strForestDnsName As String, ByVal strDomainDNSName As String,
            ByVal strDomainControllerName As String, ByVal lngDCFlags As Integer, ByVal strModuleDisplayName As String,
            ByRef objGpmSitesContainer As Object, ByRef varErrorInfo As Object) As Boolean

        '-------------------------------------------------------------------
        'Helper Sub to get GPMC Sites Container Object
        'lngDCFlags           GPMDomain.GPMCDomainFlagAuthenticate = &H1&     Perform initial Forest / Domain authentication.
        '-------------------------------------------------------------------

        On Error GoTo ErrorHandler

        Dim objGPMObject As Object
        Dim iGPMErrorCode As Integer
        Dim strGPMErrorText As String
        Dim bReturn As Boolean


        '--------------- create GPM object instance
        objGPMObject = CreateObject("GPMgmt.GPM")

        '--------------- get Sites Container
        objGpmSitesContainer = objGPMObject.GetSitesContainer(strForestDnsName, strDomainDNSName, strDomainControllerName, lngDCFlags)
        bReturn = True

ExitFunction:
        GetGpmcSitesContainerObject = bReturn

        objGPMObject = Nothing
        Exit Function

ErrorHandler:

        iGPMErrorCode = Err.Number
        strGPMErrorText = Err.Description

        WriteToLog(iGPMErrorCode, strGPMErrorText, "ADManager-mGlob-DataCom", "GetGpmcSitesContainerObject")

        ' As in the other GPM helpers, the raw description is logged first and then replaced by
        ' the GetErrorMessage text before it is stored for the caller.
        strGPMErrorText = GetErrorMessage(iGPMErrorCode, strModuleDisplayName)

        ReDim varErrorInfo(1)
        varErrorInfo(0) = iGPMErrorCode
        varErrorInfo(1) = strGPMErrorText
        bReturn = False
        Resume ExitFunction

    End Function

End Module
End Namespace
