Namespace ActiveDirectory
Partial Module DirectoryHelpers

    Private Const DataComponentKey As String = "ADManager-mGlob-DataCom"

    Public ErrorLogFlag As Boolean

#Region " APIs "

    Private Declare Auto Function LookupAccountName Lib "advapi32.dll" (ByVal lpSystemName As String, _
                                                                         ByVal lpAccountName As String, _
                                                                         ByVal Sid As IntPtr, _
                                                                         ByRef cbSid As Integer, _
                                                                         ByVal ReferencedDomainName As String, _
                                                                         ByRef cchReferencedDomainName As Integer, _
                                                                         ByRef peUse As Integer) As Boolean

    ''' <summary>
    ''' The string returned through ptrSid is allocated by the system and must be released with
    ''' LocalFree.
    ''' </summary>
    Public Declare Auto Function ConvertSidToStringSid Lib "advapi32.dll" (ByVal pSID As IntPtr, _
                                                                            ByRef ptrSid As IntPtr) As Boolean

#End Region

#Region " Fucntions and Procedures "

    ''' <summary>
    ''' adds mandatory security info to PermissionsInfo collection.
    ''' </summary>
    ''' <param name="strACEType">Allow or Deny.</param>
    ''' <param name="strPermission">Permission Allowed or Denied.</param>
    ''' <param name="strAccountName">User Account 'trustee' name.</param>
    ''' <param name="strObjectNameToWhichACEAppliesTo">Possibly an attrib name to which permission applies To.</param>
    ''' <param name="strACEInheritFlagValue">Explicit.</param>
    ''' <param name="colSecurityInfo">Target collection of objects|object instances.</param>
    Public Sub AddSecurityInfoToCollection(ByRef strACEType As String, _
                                           ByRef strPermission As String, _
                                           ByRef strAccountName As String, _
                                           ByRef strObjectNameToWhichACEAppliesTo As String, _
                                           ByRef strACEInheritFlagValue As String, _
                                           ByRef colSecurityInfo As List(Of AccessControlEntry))
        ' A Nothing collection is ignored without error.
        If colSecurityInfo IsNot Nothing Then
            Dim objPermissionsInfo As New AccessControlEntry
            objPermissionsInfo.ACEType = strACEType
            objPermissionsInfo.Permission = strPermission
            objPermissionsInfo.AccountName = strAccountName
            objPermissionsInfo.ObjectNameToWhichACEApplies = strObjectNameToWhichACEAppliesTo
            objPermissionsInfo.InheritedAce = strACEInheritFlagValue
            colSecurityInfo.Add(objPermissionsInfo)
        End If
    End Sub

    ''' <summary>
    ''' This function can be used for getting IADs object reference for given ADS path, primarily
    ''' in case of delegation of authentication for IADs API's. 
    ''' </summary>
    ''' <param name="strADsPath">ADs specific path (LDAP://x.x.x.xx/rootDSE OR Schema path or root can also be used) to be opened.</param>
    ''' <param name="strUserName">User name with sufficient rights on AD to open ADs path (Explicit UPN)</param>
    ''' <param name="strPassword">Login password for 'strUserName'</param>
    ''' <param name="objBindedObjectReference">IADs object that is obtained by openning ADs path.</param>
    ''' <param name="varErrorInfo">Error information object, in case 'false' value is returned.</param>
    ''' <returns>
    ''' True  - If operation succeeds, 
    ''' False - If operation fails.
    ''' </returns>
    ''' <remarks>
    ''' This function should be used when Windows Authentication has to be
    ''' overridden due to trust relationship issue.
    ''' </remarks>
    Public Function ADsOpenObject(ByVal strADsPath As String, _
                                  ByVal strUserName As String, _
                                  ByVal strPassword As String, _
                                  ByRef objBindedObjectReference As Object, _
                                  ByRef varErrorInfo As Object) As Boolean
        On Error GoTo ErrTrapMain
        ADsOpenObject = True
        Dim objOpenDSObjectReference As Object, lngErrorNumber As Integer, strErrorDescription As String
        Dim strLoginName As String
        If String.IsNullOrEmpty(strUserName) Then
            strLoginName = Environ$("USERDOMAIN") & "\" & Environ$("USERNAME")
            ' With no user name, the bind uses the credentials of the current process.
            objBindedObjectReference = GetObject(strADsPath)
        Else
            objOpenDSObjectReference = GetObject("LDAP:")
            strLoginName = strUserName
            ' Flag 1 is ADS_SECURE_AUTHENTICATION, which requests secure authentication with the
            ' supplied credentials.
            objBindedObjectReference = objOpenDSObjectReference.OpenDSObject(strADsPath, strUserName, strPassword, 1)
        End If

ExitRoutine:
        objOpenDSObjectReference = Nothing
        Exit Function

' On failure the result is False and varErrorInfo becomes a two-element array holding the error
' number and description. objBindedObjectReference is left as the caller passed it, and
' varErrorInfo is not touched on success.
ErrTrapMain:
        lngErrorNumber = Err.Number
        strErrorDescription = Err.Description
        ADsOpenObject = False
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = lngErrorNumber
        varErrorInfo(1) = strErrorDescription
        Resume ExitRoutine
    End Function

    ''' <summary>
    ''' This function will be used for checking existence of Read Right for ACE/Permission Entry.
    ''' </summary>
    ''' <param name="IadsACE">Iads ACE being checked for Read Right.</param>
    ''' <returns>
    ''' True - If Read Right is present,
    ''' False - If Read Right is not present, 
    ''' </returns>
    Public Function IsReadRight(ByRef IadsACE As Object) As Boolean
        ' True converts to -1, so this branch holds only when the mask is -1, with all bits set.
        ' Any other mask falls through to the single-right tests, where any nonzero And result
        ' counts as True. If nothing matches, the function returns False.
        If (IadsACE.AccessMask And True) = True Then
            IsReadRight = True
        ElseIf (IadsACE.AccessMask And ActiveDirectoryConstants.AccessRights.ADS_RIGHT_ACTRL_DS_LIST) Then
            IsReadRight = True
        ElseIf (IadsACE.AccessMask And ActiveDirectoryConstants.AccessRights.ADS_RIGHT_DS_READ_PROP) Then
            IsReadRight = True
        ElseIf (IadsACE.AccessMask And ActiveDirectoryConstants.AccessRights.ADS_RIGHT_READ_CONTROL) Then
            IsReadRight = True
        End If
    End Function

    ''' <summary>
    ''' This function will be used to check presence of Write Right.
    ''' </summary>
    ''' <param name="IadsACE">Iads ACE being checked for Write Right.</param>
    ''' <returns>
    ''' True - If Write Right is present,
    ''' False - If Write Right is not present, 
    ''' </returns>
    Public Function IsWriteRight(ByRef IadsACE As Object) As Boolean
        ' This is the same all-bits test as in IsReadRight. Otherwise only the write-property and
        ' self bits count.
        If (IadsACE.AccessMask And True) = True Then
            IsWriteRight = True
        ElseIf (IadsACE.AccessMask And ActiveDirectoryConstants.AccessRights.ADS_RIGHT_DS_WRITE_PROP) Then
            IsWriteRight = True
        ElseIf (IadsACE.AccessMask And ActiveDirectoryConstants.AccessRights.ADS_RIGHT_DS_SELF) Then
            IsWriteRight = True
        End If
    End Function

    ''' <summary>
    ''' Check if Create or Delete Right is present in ACL.
    ''' </summary>
    ''' <param name="IadsACL">An instance of Iads ACL containing ACE(s)</param>
    Public Function IsCreateOrDeleteRightPresentInACL(ByRef IadsACL As Object, _
                                                      ByRef colExtendedRights As Dictionary(Of String, ExtendedRightInfo)) As Boolean
        On Error Resume Next

        Dim strUserName As String = String.Empty
        Dim objUserExtendedRight As ExtendedRightInfo, objExtendedRight As ExtendedRightInfo, objIadsACE As Object

        ' On Error Resume Next swallows every runtime error here, including a Nothing ACL or
        ' dictionary.
        For Each objIadsACE In IadsACL
            ' An ACE whose mask is exactly &HF01FF is skipped and adds no entry. Masks are
            ' compared for equality below, so create or delete child combined with any other bit
            ' goes to the read/write branch.
            strUserName = objIadsACE.Trustee
            'Check for 'DACL' ACE deployed on the object.
            If objIadsACE.AccessMask <> &HF01FF Then
                'As per the inclusive condition supplied below, 
                'only Create or Delete Right sort of inheritance is checked.

                'THOUGH CREATION of any one sort OF CHILD OBJECT BY USER has no(zero) implication on his/HER
                'PARENT OBJECT MANAGEMENT, BUT UNLESS EVERY OU or CONTAINER OBJECT WITH CREATE AND DELETE SUB object RIGHT(s)
                'get's replaced with Manage Organizational Unit (or Container) SUB object RIGHT
                'such conditional assignment will not be flagged as a part of the routine.

                If (objIadsACE.AccessMask = ActiveDirectoryConstants.AccessRights.ADS_RIGHT_DS_CREATE_CHILD) Or _
                (objIadsACE.AccessMask = ActiveDirectoryConstants.AccessRights.ADS_RIGHT_DS_DELETE_CHILD) Or _
                (objIadsACE.AccessMask = (ActiveDirectoryConstants.AccessRights.ADS_RIGHT_DS_CREATE_CHILD Or ActiveDirectoryConstants.AccessRights.ADS_RIGHT_DS_DELETE_CHILD)) Then

                    ' Err is cleared first so that a nonzero Err.Number after the lookup can only
                    ' come from Item failing on a missing key. Under On Error Resume Next, that
                    ' failure is how an unseen trustee is detected.
                    Err.Clear()
                    objExtendedRight = colExtendedRights.Item(strUserName)
                    If Err.Number <> 0 Then
                        Err.Clear()
                        strUserName = objIadsACE.Trustee
                        objUserExtendedRight = New ExtendedRightInfo
                        ' The result becomes True at the first create or delete ACE of any
                        ' trustee, whether new or already recorded. Otherwise it stays False.
                        If IsCreateOrDeleteRightPresentInACL = False Then IsCreateOrDeleteRightPresentInACL = True
                        objUserExtendedRight.ExtendedRightPresent = True
                        objUserExtendedRight.UserName = objIadsACE.Trustee
                        If objIadsACE.AccessMask = ActiveDirectoryConstants.AccessRights.ADS_RIGHT_DS_CREATE_CHILD Then
                            objUserExtendedRight.CreateRightCount += 1
                        ElseIf objIadsACE.AccessMask = ActiveDirectoryConstants.AccessRights.ADS_RIGHT_DS_DELETE_CHILD Then
                            objUserExtendedRight.DeleteRightCount += 1
                        Else
                            objUserExtendedRight.CreateRightCount += 1
                            objUserExtendedRight.DeleteRightCount += 1
                        End If
                        objUserExtendedRight.ExtendedRightCount += 1
                        colExtendedRights.Add(objIadsACE.Trustee, objUserExtendedRight)
                        objUserExtendedRight = Nothing
                    Else
                        If IsCreateOrDeleteRightPresentInACL = False Then IsCreateOrDeleteRightPresentInACL = True
                        objExtendedRight.ExtendedRightPresent = True
                        objExtendedRight.UserName = objIadsACE.Trustee
                        If objIadsACE.AccessMask <> ActiveDirectoryConstants.AccessRights.ADS_RIGHT_DS_DELETE_CHILD Then objExtendedRight.CreateRightCount += 1
                        If objIadsACE.AccessMask <> ActiveDirectoryConstants.AccessRights.ADS_RIGHT_DS_CREATE_CHILD Then objExtendedRight.DeleteRightCount += 1
                        objExtendedRight.ExtendedRightCount += 1
                    End If
                    Err.Clear()
                Else
                    Err.Clear()
                    objExtendedRight = colExtendedRights.Item(strUserName)
                    If Err.Number <> 0 Then
                        Err.Clear()
                        strUserName = objIadsACE.Trustee
                        objUserExtendedRight = New ExtendedRightInfo
                        objUserExtendedRight.UserName = objIadsACE.Trustee
                        objUserExtendedRight.ReadRightPresent = IsReadRight(objIadsACE)
                        ' The write flag is tested only while no read right has been found. Once
                        ' ReadRightPresent is True, WriteRightPresent keeps the value it had at
                        ' that point.
                        If objUserExtendedRight.ReadRightPresent = False Then
                            objUserExtendedRight.WriteRightPresent = IsWriteRight(objIadsACE)
                        End If
                        colExtendedRights.Add(objIadsACE.Trustee, objUserExtendedRight)
                        objUserExtendedRight = Nothing
                    Else
                        If objExtendedRight.ReadRightPresent = False Then
                            objExtendedRight.ReadRightPresent = IsReadRight(objIadsACE)
                        End If
                        If objExtendedRight.ReadRightPresent = False Then
                            If objExtendedRight.WriteRightPresent = False Then
                                objExtendedRight.WriteRightPresent = IsWriteRight(objIadsACE)
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Adds delegated rights info to 'DelegatedRightsInfo'
    ''' object instance.
    ''' </summary>
    ''' <param name="colDelegatedRights">Collection of Object References.</param>
    ''' <param name="strUserName">User Account through which right is delegated [trustee name].</param>
    ''' <param name="lngAccessMaskValue">The potent Access Mask value.</param>
    ''' <param name="strAccountSID">Account SID.</param>
    Public Sub AddDelegatedRightInfoToCollection(ByRef colDelegatedRights As Dictionary(Of String, DelegatedRightInfo), _
                                                 ByRef strUserName As String, _
                                                 ByRef lngAccessMaskValue As Integer, _
                                                 Optional ByRef strAccountSID As String = Nothing)
        Dim objDelegatedRightsInfo As New DelegatedRightInfo
        objDelegatedRightsInfo.AccountName = strUserName
        objDelegatedRightsInfo.CumulativeAccessMaskValue = lngAccessMaskValue
        objDelegatedRightsInfo.AccountSID = strAccountSID
        ' Dictionary.Add throws on a key already present or a Nothing key. Nothing here catches
        ' it, so the caller must not add the same trustee twice.
        colDelegatedRights.Add(strUserName, objDelegatedRightsInfo)
        objDelegatedRightsInfo = Nothing
    End Sub

    ''' <summary>
    ''' This function gets adminDisplayName / commonName value for Given DN Value.
    ''' </summary>
    ''' <param name="strServerNameWithPortNo">AD Server Name + : + Port Number.</param>
    ''' <param name="strUserName">
    ''' Explicit UPN.</param>
    ''' <param name="strPassword">
    ''' User Sign-On Password for explicit UPN.</param>
    ''' <param name="strDNValue">DistinguishedName Of Object.</param>
    Public Function GetDisplayNameofDN(ByVal strServerNameWithPortNo As String, _
                                       ByVal strUserName As String, _
                                       ByVal strPassword As String, _
                                       ByVal strDNValue As String)
        On Error Resume Next

        GetDisplayNameofDN = vbNullString
        Dim objAttributeReference As Object = Nothing
        Dim objVarErr As Object = Nothing
        Dim strFullDNValue As String, strDispName As String

        If ISEmpty(strDNValue) = False Then
            ' Clears Err so the check below reflects only errors raised while building the path or
            ' binding.
            Err.Clear()
            If Left$(strDNValue, 7) <> "LDAP://" Then
                strFullDNValue = "LDAP://" & strServerNameWithPortNo & "/" & _
                                 GetValidDNSegment(strDNValue)
            Else
                strFullDNValue = strDNValue
            End If

            ' The return value and objVarErr are ignored. A failed bind leaves
            ' objAttributeReference at Nothing, which selects the strDNValue fallback.
            ADsOpenObject(strFullDNValue, strUserName, strPassword, objAttributeReference, objVarErr)

            If Err.Number = 0 Then
                If Not objAttributeReference Is Nothing Then
                    ' Under Resume Next, a failing Get leaves strDispName unchanged. A missing or
                    ' empty adminDisplayName therefore falls back to cn and then to name, and if
                    ' all three fail the result is Nothing.
                    strDispName = objAttributeReference.Get("adminDisplayName")
                    If strDispName = vbNullString Then
                        strDispName = objAttributeReference.Get("cn")
                    End If
                    If strDispName = vbNullString Then strDispName = objAttributeReference.Get("name")
                Else
                    strDispName = strDNValue
                End If
            Else
                strDispName = strDNValue
            End If

            objAttributeReference = Nothing
            GetDisplayNameofDN = strDispName
        End If
    End Function

    Public Function GetDNForGroupFromDB(ByRef strGroupListDBName As String, _
                                        ByRef strPrimaryGroupName As String) As String
        On Error GoTo ExitRoutine
        Dim objAdoDB As Object = Nothing, objAdoRS As Object = Nothing
        Dim objAdoCmd As Object = Nothing

        GetDNForGroupFromDB = vbNullString

        objAdoDB = CreateObject("ADODB.Connection")
        objAdoDB.Open("Provider=Microsoft.Jet.OLEDB.4.0;" & _
                      "Data Source= " & strGroupListDBName)
        ' A nonzero State (adStateOpen) counts as True.
        If objAdoDB.state Then
            objAdoCmd = CreateObject("ADODB.Command")
            objAdoCmd.ActiveConnection = objAdoDB
            objAdoCmd.CommandText = "Select * from tblADGroupEnum" & _
                                    " where [Name] = ?"
            ' 202 and 1 are the ADO constants adVarWChar and adParamInput. The size is the name
            ' length plus one, so an empty name still gives a size of 1.
            objAdoCmd.Parameters.Append(objAdoCmd.CreateParameter("Name", 202, 1, Len(strPrimaryGroupName) + 1, strPrimaryGroupName))

            objAdoRS = CreateObject("ADODB.Recordset")
            ' The cursor is forward-only and read-only, and only the first matching row is read.
            objAdoRS.Open(objAdoCmd, Type.Missing, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockReadOnly)

            If objAdoRS.state Then
                If Not objAdoRS.EOF Then
                    GetDNForGroupFromDB = objAdoRS("distinguishedName").value
                End If
                objAdoRS.Close()
            End If
            objAdoDB.Close()
        End If

' This is also reached on any error, in which case the result is whatever was set before the
' error. A closed connection or recordset has State 0 and is not closed again.
ExitRoutine:
        If objAdoDB.state Then objAdoDB.Close()
        If objAdoRS IsNot Nothing AndAlso objAdoRS.state Then objAdoRS.Close()
        objAdoDB = Nothing : objAdoRS = Nothing : objAdoCmd = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' 'This function gets Folder portion of given Distinguished name.
    ''' </summary>
    ''' <param name="varDistinguishedName">DistinguishedName.</param>
    ''' <returns>String value.</returns>
    Public Function GetActiveDirectoryFolder(ByRef varDistinguishedName As Object) As String
        'Path expression as supplied by AD is reversed for folders
        '(e.g. DC=x may occur as the topmost logical container under which all other OUs/CN falls)

        Dim iIndex As Integer
        ' InStr is case-sensitive here and finds the first ",DC=" component; the index points
        ' just past its comma. Everything from that point on is treated as the domain.
        Dim iDomainStartIndex As Integer = InStr(varDistinguishedName, ",DC=") + 1
        Dim iOUFirstAppearenceIndex As Integer = InStr(varDistinguishedName, ",")

        ' A DN with no comma makes the length -1, and Left raises an ArgumentException.
        Dim strFirstAppearingOU As String = Left(varDistinguishedName, iOUFirstAppearenceIndex - 1)
        strFirstAppearingOU = Mid(strFirstAppearingOU, 4)

        Dim strDomainName As String = Mid(varDistinguishedName, iDomainStartIndex)
        ' Turns "DC=corp,DC=local" into "corp.local".
        strDomainName = Replace(strDomainName, "DC=", "")
        strDomainName = Replace(strDomainName, ",", ".")

        Dim strFolder As String
        ' Takes the text between the first comma and the first "DC", without the comma before
        ' "DC", and splits it into containers. For "CN=John,OU=Sales,OU=East,DC=corp,DC=local",
        ' iOUFirstAppearenceIndex is 8 and iDomainStartIndex is 26, so Mid(dn, 9, 16) gives
        ' "OU=Sales,OU=East". If no container sits between the leaf and the first DC, the length
        ' is -1 and the list of containers is empty.
        Dim varOUArray() As String = If(iDomainStartIndex - iOUFirstAppearenceIndex - 2 < 0, New String() {}, Split(Mid(varDistinguishedName, iOUFirstAppearenceIndex + 1, iDomainStartIndex - iOUFirstAppearenceIndex - 2), ","))
        ' Walks the containers from last to first so the path reads from the domain down. The
        ' example yields "corp.local/East/Sales". Mid(..., 4) drops the three-character "OU=" or
        ' "CN=" prefix, and the leaf itself never appears in the path.
        For iIndex = UBound(varOUArray) To 0 Step -1
            strFolder = strFolder & "/" & Mid(varOUArray(iIndex), 4)
        Next

        GetActiveDirectoryFolder = strDomainName & strFolder
    End Function

    ''' <summary>
    ''' This function takes two input variables, primary group ID of an user account as
    ''' stored in Active Directory, backend database of the utility(Group list database name).
    ''' </summary>
    ''' <returns>
    ''' Primary group name.
    ''' </returns>
    Public Function LookupPrimaryGroupName(ByRef strGroupListDBName As String, _
                                                     ByRef lngPrimaryGroupID As Integer) As String
        On Error GoTo ExitRoutine
        Dim objAdoDB As Object = Nothing, objAdoRS As Object = Nothing

        LookupPrimaryGroupName = vbNullString

        objAdoDB = CreateObject("ADODB.Connection")
        objAdoDB.Open("Provider=Microsoft.Jet.OLEDB.4.0;" & _
                      "Data Source= " & strGroupListDBName)
        If objAdoDB.state Then
            objAdoRS = CreateObject("ADODB.Recordset")
            ' lngPrimaryGroupID is an Integer, so only its digits and sign enter the SQL text. The
            ' result is the Name of the first row with a matching PrimaryGroupToken, or
            ' vbNullString when no row matches or an error occurs.
            objAdoRS.Open("Select * from tblADGroupEnum" & _
                          " where [PrimaryGroupToken] = " & lngPrimaryGroupID, objAdoDB, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockReadOnly)

            If objAdoRS.state Then
                If Not objAdoRS.EOF Then
                    LookupPrimaryGroupName = objAdoRS("Name").value
                End If
                objAdoRS.Close()
            End If
            objAdoDB.Close()
        End If

ExitRoutine:
        If objAdoDB.state Then objAdoDB.Close()
        If objAdoRS IsNot Nothing AndAlso objAdoRS.state Then objAdoRS.Close()
        objAdoDB = Nothing : objAdoRS = Nothing
        Exit Function
    End Function

#End Region

End Module
End Namespace
