' Gathers Active Directory and host information in several ways. System.DirectoryServices scans
' every domain controller for the latest value of one attribute. ADSI binds through ADsOpenObject
' validate controllers, read object GUIDs and SIDs, and read the domain maximum password age. WMI,
' through WMIOpenObjectEx or System.Management, returns time zone, operating system and ping data.
' GetValidDCListFromDBForDomain reads candidate controller names from a report database and keeps
' those that ValidateDomainController can bind to, and GetGUIDAndSIDAsStringOfDN passes its raw
' attribute bytes to GetStringGUID and GetStringSID. Most routines return a Boolean success flag,
' pass results back through ByRef arguments and log failures with WriteToLog.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.DirectoryServices.ActiveDirectory
Imports System.Management
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Windows.Forms
Imports ActiveDirectory.ActiveDirectoryConstants

Namespace ActiveDirectory
Partial Module DirectoryHelpers

    ''' <summary>
    ''' Asks each domain controller in the domain for the same attribute, since each controller may
    ''' hold its own value, and keeps the latest date. dtDateTimeValue is written only when some
    ''' controller returns a non-zero value, so callers should preset it. Because of On Error Resume
    ''' Next, a controller that fails to answer is skipped silently instead of ending the scan.
    ''' </summary>
    Public Sub GetAccurateLastLogonValue(ByVal NonReplicatAttributeName As String, ByVal DirectoryFilterString As String, ByVal strUserName As String, ByVal strPassword As String, ByVal DstromainDNSNAme As String, ByRef dtDateTimeValue As Date)
        'This function will get the Most accurate value for the given attribute
        Dim objDirectoryContext As DirectoryContext

        On Error Resume Next
        ' With an empty user name the bind uses the current process credentials. Otherwise it uses
        ' the explicit user name and password.
        If String.IsNullOrEmpty(strUserName) Then
            objDirectoryContext = New DirectoryContext(DirectoryContextType.Domain, DstromainDNSNAme)
        Else
            objDirectoryContext = New DirectoryContext(DirectoryContextType.Domain, DstromainDNSNAme, strUserName, strPassword)
        End If
        Dim MostAccurateDatetime As Date = Date.MinValue
        Dim MostAccurateDomainController As String = ""
        If objDirectoryContext IsNot Nothing Then
            Dim dcColl As System.DirectoryServices.ActiveDirectory.DomainControllerCollection
            dcColl = System.DirectoryServices.ActiveDirectory.DomainController.FindAll(objDirectoryContext)
            ' ErrorLogFlag is shared module state. Once it is True, this message is not written
            ' again. Err.Number may be 0 at this point because no exception was raised.
            If dcColl.Count <= 0 Then
                If ErrorLogFlag = False Then
                    WriteToLog(Err.Number, "Unable to resolve DNS name: '" & DstromainDNSNAme & "'", "ADManager-mGlob-DataCom", "GetAccurateLastLogonValue")
                End If
                ErrorLogFlag = True
            End If
            For Each dc As DomainController In dcColl
                With dc
                    Using objSrch As DirectorySearcher = dc.GetDirectorySearcher
                        With objSrch
                            ' The caller's LDAP filter is expected to match a single object.
                            ' SizeLimit 1 and FindOne take only the first match from each
                            ' controller.
                            .Filter = String.Format(DirectoryFilterString)
                            .PropertiesToLoad.Add(NonReplicatAttributeName)
                            .SizeLimit = 1
                            Dim objDirEntryResult As SearchResult = .FindOne
                            If objDirEntryResult IsNot Nothing Then
                                Dim dtDateTime As Date = Date.MinValue
                                If (objDirEntryResult.Properties.Contains(NonReplicatAttributeName)) Then
                                    ' A stored zero is treated as never set and leaves dtDateTime
                                    ' at Date.MinValue, so it can never win. A non-zero value is a
                                    ' Windows file time (100-nanosecond intervals since 1601 UTC),
                                    ' and FromFileTime converts it to local time.
                                    If (objDirEntryResult.Properties(NonReplicatAttributeName)(0) <> 0) Then
                                        dtDateTime = Date.FromFileTime(Convert.ToInt64(objDirEntryResult.Properties(NonReplicatAttributeName)(0)))
                                    End If
                                End If
                                ' Strict greater-than keeps the earlier controller on ties.
                                ' Example: DC1 returns 10:00, DC2 returns 12:00 and DC3 returns 0,
                                ' so the result is 12:00 from DC2.
                                If dtDateTime > MostAccurateDatetime Then
                                    MostAccurateDatetime = dtDateTime
                                    MostAccurateDomainController = dc.Name
                                End If
                            End If
                        End With
                    End Using
                End With
            Next
            dcColl = Nothing
            objDirectoryContext = Nothing
        Else
            WriteToLog(Err.Number, "Unable to DNS name: '" & DstromainDNSNAme & "'", "ADManager-mGlob-DataCom", "GetAccurateLastLogonValue")
        End If
        ' Date.MinValue here means no controller gave a usable value, so the caller's value is
        ' left alone.
        If MostAccurateDatetime <> Date.MinValue Then
            dtDateTimeValue = MostAccurateDatetime
        End If
    End Sub

    ''' <summary>
    ''' Returns the number of controllers that pass ValidateDomainController and fills strDCList
    ''' with their names. strDCList is left untouched when none pass or when an error occurs before
    ''' the split. varErrorInfo is cleared after each check and again on exit, so no validation
    ''' error reaches the caller.
    ''' </summary>
    Public Function GetValidDCListFromDBForDomain(ByVal strReportDBName As String, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strDCList As String(), ByRef varErrorInfo As Object) As Short
        Dim objRSFromDB As Object
        Dim objADCON As Object = Nothing
        Dim strTempDCList As String = vbNullString
        Dim iCount As Short
        Dim strDCName As String
        Dim varErrorSource As Object

        On Error GoTo ErrHandler

        objADCON = Nothing
        iCount = 0
        If OpenConnection(objADCON, strReportDBName) = True Then
            ' A forward-only, read-only client cursor fits here because each row is read once in
            ' order.
            If OpenRecordSet(objRSFromDB, "Select * from tblDCList where [Domain Name] = " & Quotes(strDomainName), objADCON, CursorType.adOpenForwardOnly, LockType.adLockReadOnly, AdoUseLocation.adUseClient) = True Then
                Do While Not objRSFromDB.EOF
                    strDCName = objRSFromDB("DC Name").Value
                    If ValidateDomainController(strDCName, strUserName, strPassword, varErrorInfo) = True Then
                        ' Names are joined with a trailing pipe. Example: if DC1 and DC3 pass, the
                        ' text is "DC1|DC3|" and iCount is 2. The trailing pipe is removed later
                        ' and Split yields {"DC1","DC3"}.
                        strTempDCList = strTempDCList & strDCName & "|"
                        iCount = iCount + 1
                    End If
                    If (Not IsNothing(varErrorInfo)) Then
                        varErrorInfo = Nothing
                    End If
                    ' Pumps window messages only when the Win32 input state shows pending input,
                    ' so the UI stays responsive during slow binds.
                    If ActiveDirectoryConstants.GetInputState() <> 0 Then Application.DoEvents()
                    objRSFromDB.MoveNext()
                Loop
                CloseRecordset(objRSFromDB, True)
            End If

            CloseConnection(objADCON)
        End If
        If ISEmpty(strTempDCList) = False Then
            strTempDCList = Left(strTempDCList, Len(strTempDCList) - 1)
            strDCList = Split(strTempDCList, "|", , vbBinaryCompare)
        End If

ExitProcedure:
        objRSFromDB = Nothing
        GetValidDCListFromDBForDomain = iCount
        If (Not IsNothing(varErrorInfo)) Then
            varErrorInfo = Nothing
        End If
        Exit Function
' Any error logs and jumps to the exit, which returns the count gathered so far without building
' strDCList.
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "GetValidDCListFromDBForDomain")
        Resume ExitProcedure
    End Function

    ''' <summary>
    ''' A controller counts as valid when an authenticated bind to its RootDSE succeeds. RootDSE
    ''' needs no naming context, so only the host name is required. If an error is raised, the
    ''' result stays at the default False.
    ''' </summary>
    Public Function ValidateDomainController(ByRef strDCName As String, ByRef strUserName As String, ByRef strPassword As String, ByRef varErrorInfo As Object) As Boolean
        Dim ObjADC As Object = Nothing
        Dim strDCPath As String
        Dim varErrorSource As Object

        On Error GoTo ErrHandler

        strDCPath = "LDAP://" & strDCName & "/RootDSE"
        If ADsOpenObject(strDCPath, strUserName, strPassword, ObjADC, varErrorInfo) = True Then
            ValidateDomainController = True
        Else
            ValidateDomainController = False
        End If

ExitProcedure:
        ObjADC = Nothing
        Exit Function
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "ValidateDomainController")
        Resume ExitProcedure
    End Function

    ''' <summary>
    ''' Reads the local machine's Win32_TimeZone through WMI with no credentials. Bias is in
    ''' minutes. The daylight bias is taken only when DaylightDay is above 0, meaning a daylight
    ''' transition is defined; otherwise it stays 0. On error the function returns False and fills
    ''' varErrorInfo with {number, description} without logging.
    ''' </summary>
    Public Function GetTimeZoneInformation(ByRef lngTimeZoneBias As Integer, ByRef lngTimeZoneDaylightBias As Integer, ByRef varErrorInfo As Object) As Boolean

        Dim lngErrorNo As Integer
        Dim strErrorDesc As String
        Dim objCollection As Object
        Dim objRS As Object
        Dim strStmt As String
        Dim varErrorSource As Object
        Dim objWMI As Object = Nothing

        On Error GoTo ErrHandler

        lngTimeZoneBias = 0
        lngTimeZoneDaylightBias = 0

        If WMIOpenObjectEx("", "root\cimv2", "", "", objWMI, varErrorInfo) = True Then

            strStmt = "Select * From Win32_TimeZone"
            objCollection = objWMI.ExecQuery(strStmt)
            For Each objRS In objCollection
                lngTimeZoneBias = objRS.Bias
                If objRS.DaylightDay > 0 Then
                    lngTimeZoneDaylightBias = objRS.DaylightBias
                End If
            Next
            GetTimeZoneInformation = True
        End If

ExitProcedure:
        ' The result keeps whatever was set before, so it is True only when the query ran.
        GetTimeZoneInformation = GetTimeZoneInformation
        objWMI = Nothing
        Exit Function

ErrHandler:
        lngErrorNo = Err.Number
        strErrorDesc = Err.Description
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lngErrorNo
        varErrorInfo(1) = strErrorDesc
        GetTimeZoneInformation = False
        Resume ExitProcedure

    End Function

    ''' <summary>
    ''' An element that is False marks a controller without an error. The function returns True as
    ''' soon as one is found. Example: {True, False, True} returns True at index 1. Nothing, or an
    ''' array whose UBound is -1, returns False.
    ''' </summary>
    Public Function IsAnyDCAvailable(ByRef blnDCErrorStatus As Boolean()) As Boolean
        Dim blnDCAvailable As Boolean
        Dim i As Short

        IsAnyDCAvailable = False
        If IsNothing(blnDCErrorStatus) = True Then Exit Function
        blnDCAvailable = False
        For i = 0 To UBound(blnDCErrorStatus)
            If blnDCErrorStatus(i) = False Then
                blnDCAvailable = True : Exit For
            End If
        Next
        IsAnyDCAvailable = blnDCAvailable
    End Function

    ''' <summary>
    ''' New Guid(bytes) needs exactly 16 bytes. Any other length raises an error, which the handler
    ''' logs, and the function returns False with an empty string. The constructor reads the first
    ''' three groups little-endian, so the text differs from a plain hex dump of the bytes.
    ''' </summary>
    Public Function GetStringGUID(ByRef bySrcGUID() As Byte, ByRef strConvertedGUID As String) As Boolean

        Dim varReturnValue As Boolean
        Dim objGuid As System.Guid
        Dim bySrcGUID_temp() As Byte
        On Error GoTo ErrHandler
        strConvertedGUID = ""
        varReturnValue = False
        If IsNothing(bySrcGUID) = False Then
            'Then convert the byte array to string literal representation of GUID.
            'Hex conversion logic is not working in different time zone. This logic works perfectly.

            objGuid = New Guid(bySrcGUID)
            strConvertedGUID = objGuid.ToString()


            If ISEmpty(strConvertedGUID) = False Then
                varReturnValue = True
            Else
                varReturnValue = False
            End If
        End If

ExitProcedure:
        If IsNothing(bySrcGUID_temp) = False Then bySrcGUID_temp = Nothing
        GetStringGUID = varReturnValue
        Exit Function

ErrHandler:

        WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "GetStringGUID")
        strConvertedGUID = ""
        varReturnValue = False
        Resume ExitProcedure

    End Function

    ''' <summary>
    ''' varSID must hold a binary SID as a Byte array. With Option Strict Off the assignment
    ''' converts it, and a value that cannot convert raises an error that is logged and returns
    ''' False. SecurityIdentifier parses from offset 0, and ToString gives the "S-1-…" string form.
    ''' </summary>
    Public Function GetStringSID(ByVal varSID As Object, ByRef strStringSID As String) As Boolean
        Dim varReturnValue As Boolean
        Dim bySID As Byte()
        Dim objSecurityIdentifier As SecurityIdentifier
        On Error GoTo ErrHandler
        strStringSID = ""
        varReturnValue = False
        If IsNothing(varSID) = False Then
            'SID= [byte type array]
            'The code is following: If result from GADS the value is a byte array datatype [Byte(0 To X)]. 
            'Then convert the byte array to string literal representation of SID.
            bySID = varSID
            'These two methods are OS level inbuilt utility, so we don't need to load CPY library.
            'It is working fine from XP, 2003 and higher Operating Systems.
            objSecurityIdentifier = New SecurityIdentifier(bySID, 0)
            strStringSID = objSecurityIdentifier.ToString

            If ISEmpty(strStringSID) = False Then
                varReturnValue = True
            Else
                varReturnValue = False
            End If
        End If
ExitProcedure:
        ' varSID is passed ByVal, so clearing it only drops the local reference.
        If IsNothing(varSID) = False Then varSID = Nothing
        GetStringSID = varReturnValue
        Exit Function
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "GetStringSID")
        varReturnValue = False
        strStringSID = ""
        Resume ExitProcedure
    End Function

    Public Function GetGUIDAndSIDAsStringOfDN(ByVal strServerNameWithPortNo As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strDNValue As String, ByRef strConvertedGUID As String, ByRef strConvertedSID As String, ByRef varErrorInfo As Object) As Boolean


        Dim objADSObject As Object = Nothing
        Dim strDNName As String
        Dim byObjectGUID() As Byte
        Dim byObjectSID() As Byte
        Dim strGUID As String
        Dim strSID As String
        Dim varReturnValue As Boolean


        On Error Resume Next
        varReturnValue = False
        strConvertedGUID = ""
        strConvertedSID = ""
        If ISEmpty(strDNValue) = True Then
            GoTo ExitProcedure
        End If
        Err.Clear()
        If Left(strDNValue, 7) <> "LDAP://" Then
            strDNName = "LDAP://" & strServerNameWithPortNo & "/" & GetValidDNSegment(strDNValue)
        Else
            strDNName = strDNValue
        End If
        If ADsOpenObject(strDNName, strUserName, strPassword, objADSObject, varErrorInfo) = True Then
            ' GetInfoEx loads both attributes into the ADSI property cache in one request before
            ' the Get calls read them.
            objADSObject.GetInfoEx(New Object() {"objectGUID", "objectSID"}, 0)
            Err.Clear()
            strGUID = ""
            byObjectGUID = objADSObject.Get("objectGUID")
            If Err.Number = 0 Then
                GetStringGUID(byObjectGUID, strGUID)
                If IsNothing(byObjectGUID) = False Then byObjectGUID = Nothing
            End If
            Err.Clear()
            strSID = ""
            byObjectSID = objADSObject.Get("objectSID")
            If Err.Number = 0 Then
                GetStringSID(byObjectSID, strSID)
                If IsNothing(byObjectSID) = False Then byObjectSID = Nothing
            End If
            strConvertedGUID = strGUID
            strConvertedSID = strSID
            varReturnValue = True
        End If

ExitProcedure:
        If IsNothing(byObjectGUID) = False Then byObjectGUID = Nothing
        If IsNothing(byObjectSID) = False Then byObjectSID = Nothing
        objADSObject = Nothing
        GetGUIDAndSIDAsStringOfDN = varReturnValue
        Exit Function

    End Function

    ''' <summary>
    ''' Finds the domain root through RootDSE defaultNamingContext and reads maxPwdAge. That value
    ''' is a 64-bit count of 100-nanosecond intervals, stored negative and exposed as two signed
    ''' 32-bit halves. On success the outputs hold the period split into days, hours, minutes and
    ''' seconds. Any error logs and returns False.
    ''' </summary>
    Public Function GetDomainPasswordAge(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef lngPasswordAgeDays As Integer, ByRef lngPasswordAgeHours As Integer, ByRef lngPasswordAgeMinutes As Integer, ByRef lngPasswordAgeSeconds As Integer, ByRef varErrorInfo As Object) As Boolean
        Dim strPath As String
        Dim intHighPart As Integer
        Dim intLowPart As Integer
        Dim dblCalc As Double
        Dim dblTimeInSeconds As Double
        Dim blnGetPassword As Boolean
        Dim blnForever As Boolean
        Dim objRootDSE As Object = Nothing
        Dim objADS As Object = Nothing
        Dim objGADSMaxPwdAge As Object

        On Error GoTo ErrHandler

        blnGetPassword = False
        blnForever = False

        lngPasswordAgeDays = 0
        lngPasswordAgeHours = 0
        lngPasswordAgeMinutes = 0
        lngPasswordAgeSeconds = 0

        If ISEmpty(Trim(strHostName)) = True Then GoTo ExitProcedure

        strPath = "LDAP://" & strHostName & "/RootDSE"
        If ADsOpenObject(strPath, strUserName, strPassword, objRootDSE, varErrorInfo) = True Then
            strPath = "LDAP://" & strHostName & "/" & CStr(objRootDSE.Get("defaultNamingContext"))
            If ADsOpenObject(strPath, strUserName, strPassword, objADS, varErrorInfo) = True Then
                objADS.GetInfoEx(New Object() {"maxPwdAge"}, 0)
                objGADSMaxPwdAge = objADS.Get("maxPwdAge")
                intHighPart = objGADSMaxPwdAge.HighPart
                intLowPart = objGADSMaxPwdAge.LowPart

                ' LowPart is a signed Int32. When its top bit is set, its signed value is 2^32
                ' below the unsigned one, and adding 1 to HighPart, which is worth 2^32, makes up
                ' for this. Example: the 64-bit value -2 arrives as HighPart -1, LowPart -2. After
                ' the adjustment HighPart is 0, and 0*2^32 + (-2) = -2.
                If intLowPart < 0 Then
                    intHighPart = intHighPart + 1
                End If

                ' A zero low half with the sign bit of the high half set is treated as no expiry
                ' limit: the outputs stay 0 and True is returned.
                If intLowPart = 0 Then
                    If (intHighPart And &H80000000) Then
                        blnForever = True
                        blnGetPassword = True
                    End If
                End If

                If blnForever = False Then

                    ' Example: 42 days is stored as -36,288,000,000,000. Abs and the factor 10^-7
                    ' give 3,628,800 seconds.
                    dblCalc = System.Math.Abs((intHighPart * (2 ^ 32)) + intLowPart)
                    dblTimeInSeconds = dblCalc * 10 ^ -7

                    ' Splits the seconds with integer division and Mod. Example: 90,061 seconds
                    ' gives 1 day, 1 hour, 1 minute and 1 second.
                    lngPasswordAgeDays = dblTimeInSeconds \ (24 * 3600)
                    dblTimeInSeconds = dblTimeInSeconds Mod (24 * 3600)
                    lngPasswordAgeHours = dblTimeInSeconds \ 3600
                    dblTimeInSeconds = dblTimeInSeconds Mod 3600
                    lngPasswordAgeMinutes = dblTimeInSeconds \ 60
                    dblTimeInSeconds = dblTimeInSeconds Mod 60
                    lngPasswordAgeSeconds = dblTimeInSeconds

                    blnGetPassword = True

                End If
            End If
        End If

ExitProcedure:
        objADS = Nothing
        objRootDSE = Nothing
        GetDomainPasswordAge = blnGetPassword
        Exit Function

ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "GetDomainPasswordAge")
        blnGetPassword = False
        Resume ExitProcedure

    End Function

    ''' <summary>
    ''' Queries Win32_OperatingSystem on the named host with the given credentials. An empty host
    ''' returns False at once. The outputs are not reset first, so the caller's values remain if no
    ''' row is returned. Errors are logged and also returned in varErrorInfo as {number,
    ''' description}.
    ''' </summary>
    Public Function GetOperatingSystemProperties(ByVal strHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strOSName As String, ByRef strOSVersion As String, ByRef strOSServicePack As String, ByRef varErrorInfo As Object) As Boolean
        Dim lngErrorNo As Integer
        Dim strErrorDesc As String
        Dim objCollection As Object
        Dim objWMIRs As Object
        Dim objWMI As Object = Nothing
        Dim strStmt As String
        Dim blnGetProperties As Boolean
        Dim varErrorSource As Object

        On Error GoTo ErrHandler

        If ISEmpty(strHostName) = True Then GoTo ExitProcedure

        If WMIOpenObjectEx(strHostName, "\root\cimv2", strUserName, strPassword, objWMI, varErrorInfo) = True Then
            strStmt = "Select * from Win32_OperatingSystem"
            objCollection = objWMI.ExecQuery(strStmt)
            For Each objWMIRs In objCollection
                strOSName = objWMIRs.Caption
                strOSVersion = objWMIRs.Version
                'CSDVersion was giving VT_NULL
                If objWMIRs.CSDVersion.GetType IsNot GetType(System.DBNull) Then
                    strOSServicePack = objWMIRs.CSDVersion
                End If

            Next
            blnGetProperties = True
        End If

ExitProcedure:
        GetOperatingSystemProperties = blnGetProperties
        objWMI = Nothing
        Exit Function

ErrHandler:
        lngErrorNo = Err.Number
        strErrorDesc = Err.Description
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lngErrorNo
        varErrorInfo(1) = strErrorDesc
        WriteToLog(lngErrorNo, strErrorDesc, "mGlob-DataCom", "GetOperatingSystemProperties")
        blnGetProperties = False
        Resume ExitProcedure

    End Function

    ''' <summary>
    ''' Counts case-sensitive matches. The search restarts one character after each match start, so
    ''' overlapping matches count. Example: Occurs("aaa","aa") finds positions 1 and 2 and returns
    ''' 2. If a position exceeds the Short range, CShort raises an error and the handler returns 0.
    ''' </summary>
    Public Function Occurs(ByVal strSource As String, ByVal strSearch As String) As Short
        On Error GoTo ErrHandler
        Dim intReturn As Short
        Dim intOccurs As Short
        intOccurs = 0
        Do
            intReturn = CShort(InStr(intReturn + 1, strSource, strSearch, vbBinaryCompare))
            If intReturn <> 0 Then intOccurs = intOccurs + 1
        Loop Until intReturn = 0
ExitProcedure:
        Occurs = intOccurs
        Exit Function
ErrHandler:
        WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "Occurs")
        intOccurs = 0
        Resume ExitProcedure
    End Function

    ''' <summary>
    ''' Pings from the local machine through Win32_PingStatus. True means the query ran;
    ''' reachability must be read from lngStatusCode, which stays -1 if no row comes back. A null
    ''' StatusCode is replaced by the fixed code 11003, the same value IsHostAvailableEx uses.
    ''' </summary>
    Public Function IsHostAvailable(ByVal strTargetHostName As String, ByRef lngStatusCode As Integer, ByRef varErrorInfo As Object) As Boolean
        Dim lngErrorNo As Integer
        Dim strErrorDesc As String
        Dim varErrorSource As Object

        Dim objCollection As Object
        Dim objWMIRs As Object
        Dim objPingStatus As Object = Nothing
        Dim objWMI As Object = Nothing
        Dim strStmt As String
        Dim blnGetPingStatus As Boolean
        On Error GoTo ErrHandler


        lngStatusCode = -1
        If WMIOpenObjectEx("", "root\cimv2", "", "", objWMI, varErrorInfo) = True Then
            strStmt = "SELECT * FROM Win32_PingStatus WHERE Address = " & Quotes(strTargetHostName)
            objCollection = objWMI.ExecQuery(strStmt)
            For Each objWMIRs In objCollection
                If IsDBNull(objWMIRs.StatusCode) = False Then
                    lngStatusCode = objWMIRs.StatusCode
                Else
                    lngStatusCode = 11003
                End If
            Next
            blnGetPingStatus = True
        End If

ExitProcedure:
        IsHostAvailable = blnGetPingStatus
        objWMI = Nothing
        objCollection = Nothing
        Exit Function

ErrHandler:
        lngErrorNo = Err.Number
        strErrorDesc = Err.Description
        WriteToLog(lngErrorNo, strErrorDesc, "mGlob-DataCom", "IsHostAvailable")
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lngErrorNo
        varErrorInfo(1) = strErrorDesc
        blnGetPingStatus = False
        Resume ExitProcedure
    End Function

    ''' <summary>
    ''' Works like IsHostAvailable but uses System.Management directly. When the first result is
    ''' 11003, the ping query runs one more time, and that second code replaces the first.
    ''' </summary>
    Public Function IsHostAvailableEx(ByVal strTargetHostName As String, ByRef lngStatusCode As Integer, ByRef varErrorInfo As Object) As Boolean

        On Error GoTo ErrHandler


        lngStatusCode = -1
        Dim strStmt As String = "SELECT * FROM Win32_PingStatus WHERE Address = " & Quotes(strTargetHostName)
        Dim searcher As New System.Management.ManagementObjectSearcher("root\CIMV2", strStmt)
        For Each queryObj As System.Management.ManagementObject In searcher.Get()
            If queryObj("StatusCode") IsNot Nothing Then
                lngStatusCode = CType(queryObj("StatusCode"), Integer)
                If lngStatusCode = 11003 Then
                    strStmt = "SELECT * FROM Win32_PingStatus WHERE Address = " & Quotes(strTargetHostName)
                    searcher = New System.Management.ManagementObjectSearcher("root\CIMV2", strStmt)
                    For Each queryObj2 As System.Management.ManagementObject In searcher.Get()
                        If queryObj2("StatusCode") IsNot Nothing Then
                            lngStatusCode = CType(queryObj2("StatusCode"), Integer)
                        End If
                    Next
                End If
            Else
                lngStatusCode = 11003
            End If
        Next

        ' Reached only without an error. The handler sets False and fills varErrorInfo with
        ' {number, description}.
        IsHostAvailableEx = True
ExitProcedure:
        searcher = Nothing
        Exit Function

ErrHandler:
        Dim lngErrorNo As Integer = Err.Number
        Dim strErrorDesc As String = Err.Description
        WriteToLog(lngErrorNo, strErrorDesc, "mGlob-DataCom", "IsHostAvailableEx")
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lngErrorNo
        varErrorInfo(1) = strErrorDesc
        IsHostAvailableEx = False
        Resume ExitProcedure
    End Function
End Module
End Namespace
