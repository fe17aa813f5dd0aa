' Writes error and collection-status rows into a report database through ADO, and wraps a COM
' support component and the WMI scripting locator for remote work: OS version lookup, session
' setup and removal, and domain controller enumeration. It also reads directory objects for a GPO
' display name and for 64-bit large-integer timestamps converted to dates. Each routine creates
' and releases its own connection or COM object, so no state is shared between calls. Most
' failures are caught inside the routine and written through WriteToLog. The caller sees a failure
' as a False or 0 return, or as a two-element varErrorInfo array holding the error number and
' description.
Namespace ActiveDirectory
Partial Module DirectoryHelpers

    ''' <summary>
    ''' Records one error twice: first as a line in the error log file, then as a row in tblError of
    ''' the report database named by strReportDBName.
    ''' </summary>
    Public Sub SetErrorInfoForPowerSearch(strReportDBName As String, strHostName As String, _
                                                strTargetHostName As String, strReportTableName As String, _
                                                strErrorItemDesc As String, lngErrorNumber As Integer, _
                                                strErrorMessage As String, strModuleName As String, _
                                                strFunctionName As String)
        On Error GoTo respond
        Dim ADOCN As Object
        Dim ADORS As Object


        ' Runs before the database is touched, so the error is still kept in the file when the
        ' connection or recordset cannot be opened.
        Call AppendErrorLogFile(strTargetHostName, lngErrorNumber, strErrorMessage, strErrorItemDesc, strModuleName, strFunctionName)


        If OpenConnection(ADOCN, strReportDBName) = True Then
            ' The condition 1=2 matches no rows, giving an empty updatable recordset that carries
            ' tblError's columns for AddNew.
            If OpenRecordSet(ADORS, "Select * from [tblError] where 1=2", ADOCN, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockOptimistic, ActiveDirectoryConstants.AdoUseLocation.adUseServer) = True Then

                ADORS.AddNew()
                ADORS("Src") = strHostName
                ADORS("TargetHost") = strTargetHostName
                ADORS("TableName") = strReportTableName
                ADORS("ErrorNumber") = lngErrorNumber
                ADORS("ErrorItemName") = strErrorItemDesc
                ADORS("ErrorMessage") = strErrorMessage
                ' Only the host, target, table, number, item and message are stored; strModuleName
                ' and strFunctionName reach only the log file.
                ADORS.Update()
                CloseRecordset(ADORS, True)
            End If
            CloseConnection(ADOCN)
        End If
' Reached after normal completion and through Resume goout from the handler, so whatever object is
' still set gets closed whichever step failed.
goout:
        If Not ADOCN Is Nothing Then Call CloseConnection(ADOCN)
        If Not ADORS Is Nothing Then Call CloseRecordset(ADORS, True)

        Exit Sub
respond:
        ' The failure is only logged; the caller gets no indication that the row was not written.
        Call WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "SetErrorInfo")
        Resume goout
    End Sub

    ''' <summary>
    ''' Appends one status row to tblStatus for a report run, identified by domain, host, report ID
    ''' and report name.
    ''' </summary>
    Public Sub SetReportCollectionStatus( _
    ByRef strDomainName As String, _
    ByRef strHostName As String, _
    ByRef strReportID As String, _
    ByRef strReportName As String, _
    ByRef strReportDBName As String, _
    ByRef strStatus As String _
    )
        On Error GoTo respond
        Dim ADOCN As Object

        ADOCN = CreateObject("ADODB.Connection")

        If OpenConnection(ADOCN, strReportDBName) = True Then

            ' Builds a literal SQL insert in which each value is wrapped by Quotes before
            ' concatenation; no recordset is opened and no rows are read back.
            ADOCN.Execute("Insert into tblStatus ([DomainName], [HostName], [ReportID], [ReportName], [ReportStatus]) Values(" & Quotes(strDomainName) & "," & Quotes(strHostName) & "," & Quotes(strReportID) & "," & Quotes(strReportName) & "," & Quotes(strStatus) & ")", , 128S)
            CloseConnection(ADOCN)
        End If

goout:
        If Not ADOCN Is Nothing Then Call CloseConnection(ADOCN)
        Exit Sub
respond:
        Call WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "SetReportCollectionStatus")
        Resume goout
    End Sub

    ''' <summary>
    ''' Same status insert as SetReportCollectionStatus, but keyed by a table name instead of a
    ''' report ID and name, and using Try/Catch rather than On Error.
    ''' </summary>
    Public Sub SetReportCollectionStatusForPowerSearch( _
    ByRef strDomainName As String, _
    ByRef strHostName As String, _
    ByRef strReportDBName As String, _
    ByRef strTableName As String, _
    ByRef strStatus As String _
    )
        Dim ADOCN As Object
        ADOCN = Nothing
        Try
            If OpenConnection(ADOCN, strReportDBName) = True Then
                ADOCN.Execute("Insert into tblStatus ([DomainName], [HostName], [TableName], [ReportStatus]) Values(" & Quotes(strDomainName) & "," & Quotes(strHostName) & "," & Quotes(strTableName) & "," & Quotes(strStatus) & ")", , 128S)
                CloseConnection(ADOCN)
            End If
        Catch ex As Exception
            ' A failure is shown to the user in a message box and also logged; the Finally block
            ' then closes the connection on every path.
            MsgBox(ex.Message)
            Call WriteToLog(Err.Number, ex.Message, "mGlob-DataCom", "SetReportCollectionStatusForPowerSearch")
        Finally
            Call CloseConnection(ADOCN)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the OS version that the support component reports for strHostName, or 0 when the
    ''' host is blank or any call fails.
    ''' </summary>
    Public Function GetOSVersion( _
    ByRef strHostName As String, _
    ByRef lngClientHWND As Integer _
    ) As Integer
        On Error GoTo respond
        Dim intOSVersion As Integer
        Dim obj As Object
        intOSVersion = 0
        ' An empty or whitespace-only host name returns 0 without creating the COM object.
        If Len(Trim(strHostName)) = 0 Then Return intOSVersion

        obj = CreateObject("ARKAD60Support.ADInfo")
        obj.ClientWindowHandle = lngClientHWND
        ' The component is pointed at its own error log file under the current path, so its
        ' internal failures go there rather than to WriteToLog.
        obj.ErrorLogFileName = CurrentPath("ARKADErrorLog.Log")
        intOSVersion = obj.GetOSVersion(strHostName)
        obj = Nothing
        Return intOSVersion
goout:
        obj = Nothing
        Exit Function
respond:
        ' The function's return value is never assigned on this path, so the caller receives 0.
        Call WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "GetOSVersion")
        intOSVersion = 0
        Resume goout
    End Function
    ''' <summary>
    ''' Returns True only when the code equals exactly one of the six listed values; every other
    ''' code, including 0, returns False.
    ''' </summary>
    Public Function IsCriticalErrorCode(lngErrorCode As Integer) As Boolean

        Dim bolIsCriticalError As Boolean = False


        'Check the error code is in the list of User Permission Denied error codes
        '-2147016646  Access is denied.
        '-2147016672   The user's password must be changed before signing on
        '-2147016671   Logon failure: account is disabled.
        '-2147016670   Logon failure: account expired.
        '-2147016689   A security package specific error occurred.
        '-2147023570   Access Denied.

        If lngErrorCode = -2147016646 Or lngErrorCode = -2147016689 Or lngErrorCode = -2147016672 Or lngErrorCode = -2147023570 Or lngErrorCode = -2147016671 Or lngErrorCode = -2147016670 Then
            bolIsCriticalError = True
        End If

        Return bolIsCriticalError

    End Function
    ''' <summary>
    ''' Binds to the GPO at strADsGPLink and returns its display name only when the bound object's
    ''' distinguished name matches strDNGPLink.
    ''' </summary>
    Public Function GetGPOName(ByVal strADsGPLink As String, _
                                       ByVal strDNGPLink As String, _
                                       ByVal strAccountName As String, ByVal strPassword As String, _
                                       ByRef strGPOName As String, _
                   Optional ByRef varErrorInfo As Object = Nothing) As Boolean

        Dim bolSuccess As Boolean
        Dim strCurrentDN As String
        Dim oGPO As Object


        Err.Clear()

        bolSuccess = True
        oGPO = Nothing
        strGPOName = String.Empty

        If ADsOpenObject(strADsGPLink, strAccountName, strPassword, oGPO, varErrorInfo) = True Then

            Err.Clear()

            ' Loads distinguishedName into the property cache before Get, so the value read comes
            ' from the directory.
            oGPO.GetInfoEx(New Object() {"distinguishedName"}, 0)

            Err.Clear()
            strCurrentDN = Trim(oGPO.Get("distinguishedName"))

            ' The comparison is trimmed and case-insensitive. When the names differ, strGPOName
            ' stays empty but the function still returns True.
            If LCase(strCurrentDN) = LCase(strDNGPLink) Then
                strGPOName = oGPO.Get("displayName")
            End If
        Else
            ' False means only that the bind failed; any error details come back through
            ' varErrorInfo as passed to ADsOpenObject.
            bolSuccess = False
        End If


        oGPO = Nothing
        Return bolSuccess
    End Function
    ''' <summary>
    ''' Asks the support component to open a session to strHostName with the given credentials, and
    ''' returns True only when it reports code 0.
    ''' </summary>
    Public Function EstablishSession(strHostName As String, strUserName As String, _
                                        strPassword As String) As Boolean
        On Error GoTo respond
        Dim lngError As Integer
        Dim obj As Object
        EstablishSession = False
        ' A blank host, user name or password returns False without contacting the host.
        If Len(Trim(strHostName)) = 0 Then Exit Function
        If Len(Trim(strUserName)) = 0 Then Exit Function
        If Len(Trim(strPassword)) = 0 Then Exit Function
        obj = CreateObject("ARKAD60Support.ADInfo")

        lngError = obj.EstablishSession(strHostName, strUserName, strPassword)
        ' A nonzero return is treated as a Win32 error code and logged with the host name.
        If lngError <> 0 Then Call WriteToLog(lngError, "This WIN32 error code was returned when establishing session to " & strHostName & " .", "mGlob-DataCom", "EstablishSession")
        obj = Nothing

        If lngError = 0 Then
            EstablishSession = True
        Else
            EstablishSession = False
        End If

        Exit Function
respond:
        Call WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "EstablishSession")
        lngError = -1
        Resume Next
    End Function
    ''' <summary>
    ''' Removes a session previously opened for strHostName; a nonzero component code is logged, and
    ''' nothing is reported to the caller.
    ''' </summary>
    Public Sub RemoveSession(strHostName)
        On Error GoTo respond
        Dim lngError As Integer
        Dim obj As Object
        obj = CreateObject("ARKAD60Support.ADInfo")

        lngError = obj.RemoveSession(strHostName)
        If lngError <> 0 Then Call WriteToLog(lngError, "This WIN32 error code was returned when removing session of " & strHostName & " .", "mFunctions", "RemoveSession")
        obj = Nothing
        Exit Sub
respond:
        Call WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "RemoveSession")
        lngError = -1
        Resume Next
    End Sub
    ''' <summary>
    ''' Connects to a WMI namespace on strHostName with the given credentials and returns the
    ''' services object through objBindedObjectReference.
    ''' </summary>
    Public Function WMIOpenObjectEx(ByVal strHostName As String, _
                                    ByVal strWMINameSpace As String, _
                                    ByVal strUserName As String, ByVal strPassword As String, _
                                    ByRef objBindedObjectReference As Object, _
                                    ByRef varErrorInfo As Object) As Boolean

        Dim lngError As Integer
        Dim strErrorDesc As String

        Dim objTemp As Object
        Dim bolSuccess As Boolean
        ' turn on error ignoring
        On Error Resume Next
        ' no error occur at this stage
        bolSuccess = True
        WMIOpenObjectEx = True

        objTemp = CreateObject("WbemScripting.SWbemLocator")

        If objTemp IsNot Nothing Then
            ' clear error buffer
            Err.Clear()
            ' connect to the specified server
            objBindedObjectReference = objTemp.ConnectServer(strHostName, strWMINameSpace, strUserName, strPassword)
            ' When the connect fails with this specific code, it is retried with no server name
            ' and no credentials, which lets the locator use its defaults.
            If Err.Number = &H80041064 Then
                Err.Clear()
                objBindedObjectReference = objTemp.ConnectServer(, strWMINameSpace, Nothing, Nothing)
            End If

            ' if error occurs
            If Err.Number <> 0 Then

                lngError = Err.Number
                strErrorDesc = Err.Description
                ' On failure varErrorInfo becomes a two-element array, with the error number at
                ' index 0 and the description at index 1, and the result is False.
                ReDim varErrorInfo(1)
                varErrorInfo(0) = lngError
                varErrorInfo(1) = strErrorDesc
                bolSuccess = False
            End If

            ' escalate the impersonation level to secure the connection
            If Not objBindedObjectReference Is Nothing Then objBindedObjectReference.Security_.ImpersonationLevel = 3

        End If
        ' return status of connecting result
        WMIOpenObjectEx = bolSuccess
        Exit Function
    End Function

    ''' <summary>
    ''' Has the support component enumerate every domain controller of strDomainName, passing the
    ''' report database name and, when present, the report ID.
    ''' </summary>
    Public Function GetAllDomainControllersInDomain(ByRef strDomainName As String, _
                                ByRef strReportDBName As String, _
                           Optional ByRef strReportID As String = "") As Boolean
        On Error GoTo respond
        Dim bolRes As Boolean
        Dim obj As Object
        obj = CreateObject("ARKAD60Support.ADInfo")
        obj.ErrorLogFileName = CurrentPath("ARKADErrorLog.Log")
        ' The report ID is forwarded only when ISEmpty says it is not empty; otherwise the
        ' two-argument overload is called.
        If Not ISEmpty(strReportID) Then
            obj.EnumAllDomainControllersInDomain(strDomainName, strReportDBName, strReportID)
        Else
            obj.EnumAllDomainControllersInDomain(strDomainName, strReportDBName)
        End If
        ' True means only that the enumeration call raised no error; the handler turns any error
        ' into False.
        bolRes = True
goout:
        obj = Nothing
        GetAllDomainControllersInDomain = bolRes
        Exit Function
respond:
        Call WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "GetAllDomainControllersInDomain")
        bolRes = False
        Resume goout
    End Function
    ''' <summary>
    ''' Reads a large-integer directory property (high and low 32-bit halves) and converts it to a
    ''' local DateTime with DateTime.FromFileTime.
    ''' </summary>
    Public Function GetDateTimeValueOfProperty(ByRef objBindedObject As Object, _
                                               ByVal strPropertyName As String, _
                                               ByVal lngTimeZoneBias As Integer, _
                                               ByVal lngDaylightBias As Integer, _
                                               ByRef dtDateTimeValue As Date, _
                                               ByRef varErrorInfo As Object) As Boolean

        Dim objPropertyValue As Object
        ' The low half is signed, so a negative low part adds 1 to the high part to compensate.
        ' Example: high 0, low -1 gives high 1, and 1 * 4294967296 + (-1) = 4294967295.
        Dim dblLargeIntegerValue As Double
        Dim bolSuccess, bolRes As Boolean
        Dim lngHighPart, lngLowPart As Integer
        ' turn on error ignoring
        On Error Resume Next
        ' initiate variables
        bolRes = False
        bolSuccess = False
        ' 1/1/1601 is the FILETIME epoch. It stays in place when the object is Nothing, the read
        ' fails, or the stored value is zero.
        dtDateTimeValue = #1/1/1601#
        ' check the object reference
        If objBindedObject Is Nothing Then Return bolSuccess
        ' clear error
        Err.Clear()
        ' get the specified property
        objBindedObject.GetInfoEx(New Object() {strPropertyName}, 0)
        ' clear error
        Err.Clear()
        ' get the specified property
        objPropertyValue = objBindedObject.Get(strPropertyName)
        ' if no error occurs during getting property value
        If Err.Number = 0 Then
            ' indicate the reading is successful
            bolRes = True
            ' get the high part value
            lngHighPart = objPropertyValue.HighPart
            ' get the low part value
            lngLowPart = objPropertyValue.LowPart
            ' do some processing on the low part
            If lngLowPart < 0 Then lngHighPart = lngHighPart + 1
            ' get the summed double value
            dblLargeIntegerValue = Math.Abs(lngHighPart * 4294967296.0 + lngLowPart)
            ' if the value is not zero
            If dblLargeIntegerValue <> 0 Then
                ' convert the 64bit value to date time
                dtDateTimeValue = DateTime.FromFileTime(dblLargeIntegerValue)
            End If
        Else
            ' The read failed, so the error number and description are returned in a two-element
            ' array and the result stays False.
            ReDim varErrorInfo(1)
            varErrorInfo(0) = Err.Number
            varErrorInfo(1) = Err.Description
        End If
        ' clear error
        Err.Clear()
        ' refresh return value
        bolSuccess = bolRes
        ' True whenever the property value was read, even if it was zero and the date kept its
        ' default.
        Return bolSuccess
    End Function
    ''' <summary>
    ''' Resolves the domain DNS name from the host, then has GetAccurateLastLogonValue fill
    ''' dtDateTimeValue for the named non-replicated attribute using the filter.
    ''' </summary>
    Public Function GetDateTimeValueOfNonReplicateProperty(strHostName As String, strUserName As String, _
                                                 strPassword As String, NonReplicatAttributeName As String, _
                                                 DirectoryFilterString As String, _
                                                 ByRef dtDateTimeValue As Date) As Boolean
        Dim strDomainDnsName As String
        On Error Resume Next
        ' Errors are ignored here. An empty DNS name skips the lookup, leaving the result at its
        ' default False and the date unchanged.
        strDomainDnsName = GetDomainDNSName(strHostName, strUserName, strPassword)

        If Not String.IsNullOrEmpty(strDomainDnsName) Then
            Err.Clear()
            Call GetAccurateLastLogonValue(NonReplicatAttributeName, DirectoryFilterString, strUserName, strPassword, strDomainDnsName, dtDateTimeValue)
            ' Success is judged only by whether GetAccurateLastLogonValue raised an error.
            GetDateTimeValueOfNonReplicateProperty = (Err.Number = 0)
        End If
    End Function
End Module
End Namespace
