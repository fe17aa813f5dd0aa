Namespace ActiveDirectory
Partial Friend Module DirectoryHelpers

    Public Sub PingHostStatus(ByVal strTargetHostName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef lngPingStatusCode As Integer)
        On Error GoTo Error_Handler

        Dim objWMIService As Object
        Dim objItems As Object
        Dim objItem As Object
        Dim bolIsSessionEstablished As Boolean


        'Bind to the CIMV2 namespace
        objWMIService = GetObject("winmgmts:" & "{impersonationLevel=impersonate}!\\" & "." & "\root\cimv2")
        objItems = objWMIService.ExecQuery("SELECT * FROM Win32_PingStatus WHERE Address = " & Quotes(strTargetHostName))

        ' If the query returns several rows, the last row's code wins. If it returns none, the
        ' caller's value is left exactly as passed in. The same holds when an error is raised,
        ' because the handler only logs.
        For Each objItem In objItems
            If Not IsDBNull(objItem.StatusCode) Then
                lngPingStatusCode = CInt(objItem.StatusCode)
            Else
                ' A missing status code is stored as a nonzero value so the session fallback below
                ' still runs.
                lngPingStatusCode = 11003
            End If
        Next

        If lngPingStatusCode <> 0 Then
            ' A nonzero code, including one from an unanswered ping, falls back to opening a
            ' session with the supplied credentials. If that succeeds the host is reported as
            ' reachable (0), so hosts that block ping still count as up.
            bolIsSessionEstablished = EstablishSession(strTargetHostName, strUserName, strPassword)
            If bolIsSessionEstablished Then
                lngPingStatusCode = 0
            End If
        End If

        ' Only a session opened by this call is removed, so a session opened elsewhere is left
        ' alone.
        If bolIsSessionEstablished Then
            RemoveSession(strTargetHostName)
        End If

Exit_Procedure:
        objWMIService = Nothing
        objItems = Nothing
        Exit Sub
Error_Handler:
        Call WriteToLog(Err.Number, Err.Description, "mGlob-DataCom", "PingHostStatus")
        Resume Exit_Procedure
    End Sub

    Public Function CreateMDB(ByRef strPath As String) As Boolean

        On Error GoTo Error_Handler
        ' The result stays True unless Create raises. On failure the error is logged and the
        ' result is False.
        CreateMDB = True
        Dim objCatalog As Object

        objCatalog = CreateObject("ADOX.Catalog")
        objCatalog.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strPath)
        objCatalog.ActiveConnection.Close()
        objCatalog = Nothing
Exit_Procedure:
        Exit Function
Error_Handler:
        Call WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "CreateMDB")
        CreateMDB = False
    End Function
    '-----------------------------------------------------------------------------
    'Procedure Name: CurrentPath
    'Purpose       : Get the Database Path (Provide the File Name With Extension)
    'Inputs        : String (File Name with extension)
    'Outputs       : Return the Current DB Path
    'Created On    : 10 /7/08
    '-----------------------------------------------------------------------------

    Public Function CurrentPath(ByRef strFileName As String) As String
        ' If strFileName is already rooted, Path.Combine returns it unchanged and the application
        ' path is ignored.
        CurrentPath = IO.Path.Combine(gstrAppPath, strFileName)
    End Function

    '-----------------------------------------------------------------------------
    'Procedure Name: Quotes
    'Purpose       : Purpose This procedure used to add the Quotes
    'Inputs        : varData as Variant
    'Outputs       : Return a formatted string with required quotes
    'Created On    : 10 /7/08
    '-----------------------------------------------------------------------------
    Public Function Quotes(ByVal varData As Object) As String

        ' Embedded single quotes are doubled for SQL and WQL literals. For example, it's becomes
        ' 'it''s'.
        Quotes = "'" & Replace(varData, "'", "''") & "'"
    End Function

    '-----------------------------------------------------------------------------
    'Procedure Name: OpenConnection
    'Purpose       : Enables the Data-Access Object (ADO/DAO) Connection Object
    '                to open
    'Inputs        : objConnection as Object (By Ref)
    '                strDatabaseName as String (By Ref)
    'Outputs       : Return Bool Value
    'Created On    : 10 /7/08
    '-----------------------------------------------------------------------------
    Public Function OpenConnection(ByRef objConnection As Object, ByVal strDatabaseName As String) As Boolean
        On Error GoTo Error_Handler
        OpenConnection = False

        'Initialize the object if necessary
        If objConnection Is Nothing Then objConnection = CreateObject("ADODB.Connection")

        If Not objConnection Is Nothing Then

            With objConnection

                ' The provider must be set before Open.
                .Provider = "Microsoft.Jet.OLEDB.4.0"
                .Open(strDatabaseName)

            End With

            OpenConnection = True
        End If
Exit_Procedure:
        Exit Function
Error_Handler:
        OpenConnection = False
        ' The database name is logged so a failed open can be traced to its file.
        Call WriteToLog(Err.Number, Err.Description, "mGlob -ADManager", "OpenConnection" & " - " & strDatabaseName)
        Resume Exit_Procedure

    End Function

    '-----------------------------------------------------------------------------
    'Procedure Name: CloseConnection
    'Purpose       : Enables the Data-Access Object (ADO) Connection Object to
    '                close
    'Inputs        : objConnection as Object (By Ref)
    'Outputs       : Nothing
    'Created On    : 10 /7/08
    '-----------------------------------------------------------------------------
    Public Sub CloseConnection(ByRef objConnection As Object)
        On Error GoTo Error_Handler

        ' Errors resume at the next line, so the reference below is cleared even when Close fails.
        If objConnection Is Nothing Then Exit Sub

        'Close the object
        If objConnection.State = 1 Then
            objConnection.Close()
        End If

Exit_Procedure:
        'Destroy the object
        objConnection = Nothing

        Exit Sub
Error_Handler:
        Resume Next
    End Sub

    '-----------------------------------------------------------------------------
    'Procedure Name: ValueOrDefault
    'Purpose       : Purpose this procedure as the Nvl Function in Database
    'Inputs        : varData As Object (By Val)
    '                strDefaultValue As String (By Val)
    'Outputs       : Return the strDefaultValue if varData is null
    'Created On    : 10 /7/08
    '-----------------------------------------------------------------------------
    Public Function ValueOrDefault(ByVal varData As Object, ByVal strDefaultValue As String) As Object

        ' Only DBNull is replaced. Nothing and every other value are returned unchanged, keeping
        ' their own type.
        If IsDBNull(varData) Then
            ValueOrDefault = strDefaultValue
        Else
            ValueOrDefault = varData
        End If

    End Function
    '-----------------------------------------------------------------------------
    'Procedure Name: DoubleQuotes
    'Purpose       : Purpose this Procedure add the Double Quotation
    'Inputs        : Data As Variant
    'Outputs       : varData in String Variable with Double Quotation
    'Created On    : 10 /7/08
    '-----------------------------------------------------------------------------
    Public Function DoubleQuotes(ByVal Data As Object) As String

        ' Embedded double quotes are doubled. For example, a"b becomes "a""b".
        DoubleQuotes = """" & Replace(Data, """", """""") & """"

    End Function

    '------------------------------------------------------------------------------
    ' Procedure Name: DeleteTableRows
    ' Purpose       : Purpose is to delete all values in the required table
    ' Inputs        : ByVal strTableName As String, _
    '                 ByVal strDBName As String, _
    '                 Optional ByVal strCondition As String = ""
    ' Outputs       : Returns true
    ' Created On    : 15 /05/08
    '------------------------------------------------------------------------------

    Public Function DeleteTableRows(ByVal strTableName As String, _
     ByVal strDBName As String, _
     Optional ByVal strCondition As String = "") As Boolean

        On Error GoTo HandleError
        Dim objDB As Object = Nothing

        objDB = CreateObject("ADODB.Connection")

        If OpenConnection(objDB, strDBName) Then
            ' The table name and condition are inserted as raw SQL. The caller must pass valid
            ' SQL, and an empty condition deletes every row.
            objDB.execute("Delete from " & strTableName & IIf(Len(strCondition) > 0, " Where " & strCondition, ""), , AdoExecuteOptions.adExecuteNoRecords)
            CloseConnection(objDB)
            Return (True)
        End If
        ' This is reached only when the connection could not be opened, so the result is False.
        Exit Function

HandleError:
        If Not objDB Is Nothing Then
            Call CloseConnection(objDB)
        End If
        Return (False)

    End Function

    '------------------------------------------------------------------------------
    ' Procedure Name: GetReportStatus
    ' Purpose       : This function is used to Collecting the Current Report Status
    '                 Scanning or Done or Canceled or Error or Not Collected
    ' Inputs        : ByRef strReportID As String, _
    '                 ByRef strReportDBName As String, _
    '                 ByRef strDomainName As String
    ' Outputs       : Returns Report Status
    ' Created On    : 15 /05/08
    '------------------------------------------------------------------------------

    Public Function GetReportStatus(ByRef strReportID As String, ByRef strReportDBName As String, ByRef strDomainName As String, ByRef strHostName As String) As String
        Dim objConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim strReportStatus As String

        objConnection = CreateObject("ADODB.Connection")
        Try
            If OpenConnection(objConnection, strReportDBName) Then
                objRecordSet = objConnection.execute("Select [ReportStatus] from tblStatus where [DomainName] = " & Quotes(strDomainName) & " and [ReportID] = " & Quotes(strReportID) & " And [HostName] = " & Quotes(strHostName))
                If Not objRecordSet Is Nothing Then
                    If objRecordSet.State Then
                        If Not objRecordSet.EOF Then
                            ' Only D, C and E are mapped. Any other stored code leaves the result
                            ' unset, so the function returns Nothing. It also returns Nothing when
                            ' the connection cannot be opened. Only the first matching row is
                            ' read.
                            If objRecordSet("ReportStatus").value = "D" Then
                                strReportStatus = "Done"
                            End If
                            If objRecordSet("ReportStatus").value = "C" Then
                                strReportStatus = "Canceled"
                            End If
                            If objRecordSet("ReportStatus").value = "E" Then
                                strReportStatus = "Error"
                            End If
                        Else
                            strReportStatus = "Not collected"
                        End If
                        objRecordSet.Close()
                        objRecordSet = Nothing
                    End If
                End If
                ' The recordset was already closed and set to Nothing above, so this call only
                ' does work when the State check failed.
                CloseRecordset(objRecordSet)
                CloseConnection(objConnection)
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, ex.Message, "Connection", "Get Report Status")
            CloseRecordset(objRecordSet)
            CloseConnection(objConnection)
        End Try

        Return strReportStatus
    End Function

    '------------------------------------------------------------------------------
    ' Procedure Name: GetReportStatusForPowerSearch
    ' Purpose       : This function is used to get the Threading Report current status
    ' Inputs        : ByRef strReportTableName As String, _
    '                 ByRef strReportDBName As String, _
    '                 ByRef strDomainName As String
    ' Outputs       : Returns Report Status
    ' Created On    : 15 /05/08
    '------------------------------------------------------------------------------

    Public Function GetReportStatusForPowerSearch(ByRef strReportTableName As String, ByRef strReportDBName As String, ByRef strDomainName As String, ByRef strHostName As String) As String

        Dim objConnection As Object = Nothing
        Dim objRecordSet As Object = Nothing
        Dim strReportStatus As String

        objConnection = CreateObject("ADODB.Connection")
        Try
            If OpenConnection(objConnection, strReportDBName) Then
                ' Rows are matched by TableName instead of ReportID. This requires the tblStatus
                ' layout made by CreateDefaultTablesForPowerSearch.
                objRecordSet = objConnection.execute("Select [ReportStatus] from tblStatus where [DomainName] = " & Quotes(strDomainName) & " and [TableName] = " & Quotes(strReportTableName) & " And [HostName] = " & Quotes(strHostName))
                If Not objRecordSet Is Nothing Then
                    If objRecordSet.State Then
                        If Not objRecordSet.EOF Then
                            ' Only D, C and E are mapped. Other codes, or a failed connection,
                            ' return Nothing.
                            If objRecordSet("ReportStatus").value = "D" Then
                                strReportStatus = "Done"
                            End If
                            If objRecordSet("ReportStatus").value = "C" Then
                                strReportStatus = "Canceled"
                            End If
                            If objRecordSet("ReportStatus").value = "E" Then
                                strReportStatus = "Error"
                            End If
                        Else
                            strReportStatus = "Not collected"
                        End If
                        objRecordSet.Close()
                        objRecordSet = Nothing
                    End If
                End If
                CloseConnection(objConnection)
            End If
        Catch ex As Exception
            Call WriteToLog(Err.Number, ex.Message, "ADManager-mGlob-DataCom", "GetReportStatusForPowerSearch")
        Finally
            ' CloseConnection and CloseRecordset set their ByRef argument to Nothing, so after a
            ' normal run these repeated calls do nothing.
            CloseRecordset(objRecordSet)
            CloseConnection(objConnection)
        End Try
        Return strReportStatus

    End Function
    '------------------------------------------------------------------------------
    ' Procedure Name: CreateDefaultTables
    ' Purpose       : Create ARKADTempTables(tblError and tblStatus) in ARKADCollection.mdb file
    ' Inputs        : ByRef objConnection As Object
    ' Outputs       : Create ARKADTempTables
    ' Created On    : 15 /05/08
    '------------------------------------------------------------------------------
    Public Sub CreateDefaultTables(ByRef objConnection As Object)

        If objConnection Is Nothing Then
            Exit Sub
        End If
        ' State 0 means closed. A missing or closed connection makes this a silent no-op.
        If objConnection.State = 0 Then
            Exit Sub
        End If
        ' There is no error handler here. If a table already exists, Create Table raises to the
        ' caller, and tables created before the failure stay in place.
        objConnection.execute("Create Table [tblError]  ([Src] Text(255), [TargetHost] Text(255), [ReportName] Text(100), ErrorNumber Long, ErrorItemName Memo, ErrorMessage Memo)", , AdoExecuteOptions.adExecuteNoRecords)
        ' ReportStatus holds the one-letter codes that GetReportStatus translates.
        objConnection.execute("Create Table [tblStatus] ([DomainName] Text(255), [HostName] Text(255), ReportID Text(110), ReportName Text(100), ReportStatus Text(2))", , AdoExecuteOptions.adExecuteNoRecords)
    End Sub

    '------------------------------------------------------------------------------
    ' Procedure Name: CreateDefaultTablesForPowerSearch
    ' Purpose       : Create ARKADTempTables(tblError, tblStatus and tblDCList) in ARKADCollection.mdb file
    ' Inputs        : ByRef objConnection As Object
    ' Outputs       : Create ARKADTempTables
    ' Created On    : 15 /05/08
    '------------------------------------------------------------------------------
    Public Sub CreateDefaultTablesForPowerSearch(ByRef objConnection As Object)

        If objConnection Is Nothing Then
            Exit Sub
        End If
        If objConnection.State = 0 Then
            Exit Sub
        End If
        objConnection.execute("Create Table [tblError]  ([Src] Text(255), [TargetHost] Text(255), [ReportName] Text(100), ErrorNumber Long, ErrorItemName Memo, ErrorMessage Memo)", , AdoExecuteOptions.adExecuteNoRecords)
        ' TableName is the column that GetReportStatusForPowerSearch filters on.
        objConnection.execute("Create Table [tblStatus] ([DomainName] Text(255), [HostName] Text(255), ReportID Text(110), ReportName Text(100),TableName Text(255), ReportStatus Text(2))", , AdoExecuteOptions.adExecuteNoRecords)
        objConnection.execute("Create table [tblDCList] ([Domain Name] Text(25), [DC Name] Text(35), [DC Type] Text(5))", , AdoExecuteOptions.adExecuteNoRecords)
    End Sub

    '=================================================================
    ' Procedure Name: [Sub]WriteToLog
    ' Purpose       : This sub is used to write an error entry to the log file
    ' Inputs        : Error number, error message, object name, function name
    ' Outputs       : return void
    ' Created on    : 10 /7/08
    '=================================================================
    Public Sub WriteToLog(ByVal aErrorNumber As Integer, ByVal aErrorMessage As String, ByVal aObjectName As String, ByVal aFunctionName As String)
        Dim flag As Boolean
        Dim logfilenum As Short
        Dim spaceleft As Short
        ' Every failure while logging is swallowed. Every error handler here calls this routine,
        ' so it must never raise.
        On Error Resume Next
        ' Check the log file is exist or not.
        If Len(Dir(CurrentPath("ARKADErrorLog.Log"), FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System)) = 0 Then
            flag = True
        Else
            flag = False
        End If
        Err.Clear()

        logfilenum = CType(FreeFile(), Short)
        FileOpen(logfilenum, CurrentPath("ARKADErrorLog.Log"), OpenMode.Append)

        ' If the log file is new, write the header first
        If flag Then
            PrintLine(logfilenum, Space(24) & "ARK for Active Directory (ARKAD) v9.0" & Space(1) & "Error Log")
            PrintLine(logfilenum, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(logfilenum, "Copyright (c) 2006 - 2017 Pelvera Software Systems Private Limited. All Rights Reserved.")
            PrintLine(logfilenum, "-----------------------------------------------------------------------------------------------------------")

        End If
        ' The object and function name are padded to 90 columns so error numbers line up. For
        ' example, "mGlob-DataCom" (13) plus "-" plus "PingHostStatus" (14) is 28 characters,
        ' which leaves 62 spaces.
        spaceleft = CShort(90 - Len(aObjectName & "-" & aFunctionName))
        ' Print writes no line break, so the MM-dd-yyyy date, the HH:mm:ss time and the message
        ' all land on one log line.
        Print(logfilenum, Format(Month(Now), "0#") & "-" & Format(Microsoft.VisualBasic.Day(Now), "0#") & "-" & Format(Microsoft.VisualBasic.Year(Now), "####"))
        Print(logfilenum, " " & Format(Hour(Now), "0#") & ":" & Format(Minute(Now), "0#") & ":" & Format(Second(Now), "0#"))
        PrintLine(logfilenum, Space(3) & aObjectName & "-" & aFunctionName & Space(spaceleft) & CStr(aErrorNumber) & vbTab & aErrorMessage)
        FileClose(logfilenum)

    End Sub
    '-----------------------------------------------------------------------------
    'Procedure Name: OpenRecordSet
    'Purpose       : Enables the Data-Access Object (ADO/DAO) Recordset Container
    '                Object to open
    'Inputs        : objRecordSet as Object (By Ref)
    '                strQuery as Object (By Ref)
    'Outputs       : Return the Bool Value
    'Created On    : 10 /7/08
    '-----------------------------------------------------------------------------
    Public Function OpenRecordSet(ByRef objRecordset As Object, _
                                  ByVal strQuery As String, _
                                  ByVal objConnection As Object, _
                                  Optional ByVal CursorType As ActiveDirectoryConstants.CursorType = ActiveDirectoryConstants.CursorType.adOpenDynamic, _
                                  Optional ByVal LockType As ActiveDirectoryConstants.LockType = ActiveDirectoryConstants.LockType.adLockPessimistic, _
                                  Optional ByVal CurorLocation As ActiveDirectoryConstants.AdoUseLocation = ActiveDirectoryConstants.AdoUseLocation.adUseServer) As Boolean
        On Error GoTo Error_Handler
        OpenRecordSet = True
        'Initialize the object if necessary
        If objRecordset Is Nothing Then objRecordset = CreateObject("ADODB.Recordset")

        If Not objRecordset Is Nothing Then
            With objRecordset

                'Set the Lock Type
                .LockType = LockType

                'Set the Cursor Type
                .CursorType = CursorType

                'Set the Cursor Location
                .CursorLocation = CurorLocation

                'Assign the Active Connection
                .ActiveConnection = objConnection

                .Open(strQuery)

            End With
        End If
Exit_Procedure:
        Exit Function
Error_Handler:
        OpenRecordSet = False
        ' The query text is logged on a second line so the failing statement can be seen.
        Call WriteToLog(Err.Number, Err.Description, "mGlob-ADManager", "OpenRecordset")
        Call WriteToLog(Err.Number, strQuery, "mGlob-ADManager", "OpenRecordset")
        Resume Exit_Procedure
    End Function

    '-----------------------------------------------------------------------------
    'Procedure Name: CloseRecordset
    'Purpose       : Enables the Data-Access Object (ADO/DAO) Recordset Container
    '                Object to close
    'Inputs        : objRecordset as Object (By Ref)
    '                Optional blnSetNothing as Boolean (By Ref)
    'Outputs       : Nothing
    'Created On    : 10 /7/08
    '-----------------------------------------------------------------------------
    Public Sub CloseRecordset(ByRef objRecordset As Object, Optional ByRef blnSetNothing As Boolean = True)
        On Error GoTo Error_Handler
        If objRecordset Is Nothing Then Exit Sub

        If objRecordset.State = 1 Then
            objRecordset.Close()
            If Err.Number Then
                objRecordset.CancelUpdate()
            End If
        End If

        ' Passing False keeps the closed object so the caller can reopen it.
        If blnSetNothing Then
            objRecordset = Nothing
        End If

        Exit Sub
' The error is logged and execution continues, so the reference is still cleared.
Error_Handler:
        Call WriteToLog(Err.Number, Err.Description, "ADManager-mGlob", "CloseRecordset")
        Resume Next
    End Sub
    '=================================================================
    'Function        : GetSQLDateFieldCondition
    'Date Last Modify: 1 July, 2008
    '=================================================================

    Public Function GetSQLDateFieldCondition(ByVal strFieldName As String, ByVal strRelationalOperator As String, ByRef varInsightReportItemParamValue As Object) As String
        Dim strSQLFieldCondition As String
        'Convert the date in the YYYYMMDD format and do the comparision with the database date field
        GetSQLDateFieldCondition = String.Empty
        strSQLFieldCondition = String.Empty
        ' An empty string is returned when the operator is empty or the value is Nothing, so
        ' callers can append the result only when it is non-empty.
        If Not ISEmpty(strRelationalOperator) Then
            If Not IsNothing(varInsightReportItemParamValue) Then

                'Convert the date in the YYYYMMDD format and do the comparision with the database date field
                strSQLFieldCondition = "FORMAT" & "(" & strFieldName & ", " & "'yyyymmdd') " & strRelationalOperator & Space(1) & Quotes(varInsightReportItemParamValue) & Space(1)

            End If
        End If
        GetSQLDateFieldCondition = strSQLFieldCondition
    End Function

End Module
End Namespace
