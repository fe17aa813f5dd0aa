' Helpers that build report database file names, check file names, run SQL against report
' databases, read and validate report filter criteria, and record errors. GetReportDatabaseName
' picks a naming pattern from the report type and passes object-based cases to
' BuildObjectReportFileName. It then strips any character that IsValidFileName rejects. The
' data-access helpers each open their own connection through OpenConnection and close it before
' returning. SetErrorInfo writes every error to a text log through AppendErrorLogFile and then
' adds a row to the report database's error table.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports ARKADRptFltrCrt60
Imports System.IO
Imports ARKADCollectionCOM.Support
Imports ARKADCollectionCOM.Support.Common

Namespace ActiveDirectory
Partial Module DirectoryHelpers

    ''' <summary>
    ''' Returns True only when a name pattern matched and any needed parts were present. An
    ''' unmatched ReportType returns False with an empty name and writes no log entry. On a runtime
    ''' error it still returns through PROC_EXIT, so strReportDatabaseName may then hold a partly
    ''' built name while the result is False.
    ''' </summary>
    Public Function GetReportDatabaseName(ByVal strHostName As String, _
            ByVal ReportType As ReportTypeEnum, ByVal strProgIDClassNameOfObject As String, _
            ByVal strReportID As String, _
            ByRef strReportDatabaseName As String) As Boolean
        'Purpose : This function returns the report database file name

        On Error GoTo PROC_ERR

        Const PROC_NAME As String = "GetReportDatabaseName"

        Dim iCtr As Short
        Dim strTemp As String
        Dim strData As String = String.Empty
        Dim strGUI_App_name As String = String.Empty

        strReportDatabaseName = String.Empty  ' Preset return value.

        GetReportDatabaseName = False  ' Preset return value.

        If Not ISEmpty(Trim(strHostName)) Then

            If ReportType = ReportTypeEnum.ReportTypeObjectReport _
                    Or ReportType = ReportTypeEnum.ReportTypeInsightReport _
                    Or ReportType = ReportTypeEnum.ReportTypeObjectBasedForestReport Then
                'Report object based database

                If ReportType = ReportTypeEnum.ReportTypeObjectReport _
                        Or ReportType = ReportTypeEnum.ReportTypeInsightReport Then
                    'Object report and Insight report
                    'To get the report data source name (DSN) for the AD object standard report.
                    strGUI_App_name = LCase("ARKAD")

                ElseIf ReportType = ReportTypeEnum.ReportTypeObjectBasedForestReport Then
                    'Forest report

                    'To get the report data source name (DSN) for the forest standard report.
                    strGUI_App_name = LCase("ARKADfr")

                End If

                ' Object and insight reports use the prefix "arkad" and forest reports use
                ' "arkadfr". For host "dc1" and class "user", the object report name is
                ' "dc1-arkad-users.ark".
                GetReportDatabaseName = BuildObjectReportFileName(strHostName, strProgIDClassNameOfObject, strGUI_App_name, strData)

            ElseIf ReportType = ReportTypeEnum.ReportTypeObjectBasedBuiltinReport Then
                'builtin report

                If ISEmpty(strReportID) Then

                    'To get the Report data source name (DSN) for the object based security report
                    strGUI_App_name = LCase("ARK for Active Directory")

                    ' With no report ID, the lower-cased application-name string becomes the
                    ' middle part, and the name is then built by object class like other object
                    ' reports.
                    GetReportDatabaseName = BuildObjectReportFileName(strHostName, strProgIDClassNameOfObject, strGUI_App_name, strData)

                Else
                    'To get the report data source name (DSN) for the object based builtin report

                    strGUI_App_name = "arkadBR"

                    ' With no object class, the name comes from the report ID alone, so host "dc1"
                    ' and ID "42" give "dc1-arkadBR-42.ark".
                    If ISEmpty(Trim(strProgIDClassNameOfObject)) Then

                        'Use the report ID to find the DSN
                        If Not ISEmpty(Trim(strReportID)) Then
                            strData = strHostName & "-" & strGUI_App_name & "-" & strReportID & ".ark"
                            GetReportDatabaseName = True
                        Else
                            WriteToLog(-1, "Builtin security report name is empty", "ADManager-mGlob-DataCom", "GetReportDatabaseName")
                        End If

                    Else
                        ' With a class, the report ID is folded into the middle part, so "dc1", ID
                        ' "42" and class "group" give "dc1-arkadBR-42-groups.ark". An empty ID
                        ' here is not checked and leaves a trailing "-".
                        strGUI_App_name = strGUI_App_name & "-" & strReportID
                        GetReportDatabaseName = BuildObjectReportFileName(strHostName, strProgIDClassNameOfObject, strGUI_App_name, strData)
                    End If

                End If

            ElseIf ReportType = ReportTypeEnum.ReportTypeObjectBasedCustomReport Then
                'Custom report

                'Custom report is not an object based document database.

                If Not ISEmpty(Trim(strReportID)) Then
                    ' Host "dc1" and ID "42" give "dc1-custom-42.ark". The object class is
                    ' ignored.
                    strData = strHostName + "-custom-" + strReportID + ".ark"
                    GetReportDatabaseName = True
                Else
                    WriteToLog(-1, "custom report name is empty", "ADManager-mGlob-DataCom", "GetReportDatabaseName")
                End If
            ElseIf ReportType = ReportTypeEnum.ReportTypeObjectQuickReports Then
                'Custom query report

                If Not ISEmpty(Trim(strReportID)) Then
                    ' Quick reports differ from custom reports only in the "-Qcustom-" part, for
                    ' example "dc1-Qcustom-42.ark".
                    strData = strHostName + "-Qcustom-" + strReportID + ".ark"
                    GetReportDatabaseName = True
                Else
                    WriteToLog(-1, "custom query name is empty", "ADManager-mGlob-DataCom", "GetReportDatabaseName")
                End If

            ElseIf ReportType = ReportTypeEnum.ReportTypeObjectBasedADSummary Then
                ' One database a class for the AD summary reports. For example,
                ' "dc1-arkadsum-groups.ark".
                GetReportDatabaseName = BuildObjectReportFileName(strHostName, strProgIDClassNameOfObject, "arkadsum", strData)

            ElseIf ReportType = ReportTypeEnum.ReportTypeTerminalServicesReport Then
                ' For example, "dc1-terminalservice.ark".
                strData = strHostName & "-" & DB_NAME_TERMINAL_SERVICE_DATABASE
                ' The name is the host plus a fixed database name constant and does not depend on
                ' class or report ID.
                GetReportDatabaseName = True

            ElseIf ReportType = ReportTypeEnum.ReportTypeObjectBasedPermissionsReport Then
                'Permission report

                strGUI_App_name = "arkadpr"

                ' Permission reports follow the same two paths as builtin reports with the prefix
                ' "arkadpr", for example "dc1-arkadpr-42.ark" or "dc1-arkadpr-42-users.ark".
                If ISEmpty(Trim(strProgIDClassNameOfObject)) Then
                    'Use the report ID to find the DSN
                    If Not ISEmpty(Trim(strReportID)) Then
                        strData = strHostName & "-" & strGUI_App_name & "-" & strReportID & ".ark"
                        GetReportDatabaseName = True
                    Else
                        WriteToLog(-1, "permissions report name is empty", "ADManager-mGlob-DataCom", "GetReportDatabaseName")
                    End If

                Else
                    strGUI_App_name = strGUI_App_name & "-" & strReportID
                    GetReportDatabaseName = BuildObjectReportFileName(strHostName, strProgIDClassNameOfObject, strGUI_App_name, strData)
                End If

            End If
        Else
            WriteToLog(-1, "Host name argument is empty", "ADManager-mGlob-DataCom", "GetReportDatabaseName")
        End If

        ' Characters not allowed in file names, for example from a host or report ID, are removed
        ' rather than rejected. Host "a:b" and ID "7" give "ab-custom-7.ark" from
        ' "a:b-custom-7.ark".
        If Not ISEmpty(strData) Then
            If Not IsValidFileName(strData) Then

                ' Walks the same nine characters that IsValidFileName tests, one at a time, so
                ' every one of them is removed.
                For iCtr = 1 To Len("\/:*?" & Chr(34) & "<>|")
                    strTemp = Mid("\/:*?" & Chr(34) & "<>|", iCtr, 1)
                    If InStr(strData, strTemp) <> 0 Then
                        strData = Replace(strData, strTemp, String.Empty)
                    End If
                Next
            End If
        End If

PROC_EXIT:
        ' The out parameter is assigned only here, so each path, including the error path, returns
        ' whatever strData holds at this point.
        strReportDatabaseName = strData
        Exit Function

PROC_ERR:

        GetReportDatabaseName = False  ' Preset return value.

        WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "GetReportDatabaseName")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Returns False for an empty string. Otherwise it returns True only when none of the nine
    ''' characters backslash, slash, colon, asterisk, question mark, double quote, less-than,
    ''' greater-than and pipe appear. The argument is only read, not changed.
    ''' </summary>
    Public Function IsValidFileName(ByRef strFileName As String) As Boolean

        IsValidFileName = False

        If Len(strFileName) = 0 Then Exit Function

        If InStr(strFileName, "\") = 0 _
                AndAlso InStr(strFileName, "/") = 0 _
                AndAlso InStr(strFileName, ":") = 0 _
                AndAlso InStr(strFileName, "*") = 0 _
                AndAlso InStr(strFileName, "?") = 0 _
                AndAlso InStr(strFileName, Chr(34)) = 0 _
                AndAlso InStr(strFileName, "<") = 0 _
                AndAlso InStr(strFileName, ">") = 0 _
                AndAlso InStr(strFileName, "|") = 0 Then
            IsValidFileName = True
        End If

    End Function

    ''' <summary>
    ''' Returns True when the file was removed or did not exist, and False only when an error was
    ''' raised and logged. The error entries include the path.
    ''' </summary>
    Public Function DeleteFile(ByVal strFileFullPath As String)
        'Purpose : This function deletes the file

        On Error GoTo PROC_ERR

        Const PROC_NAME As String = "DeleteFile"

        DeleteFile = True

        ' Passing the read-only, hidden, system and archive attributes lets Dir also find files
        ' that carry them. A non-empty result means the file exists.
        If Len(Dir(strFileFullPath, FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System Or FileAttribute.Archive)) Then
            Kill(strFileFullPath)
        End If

PROC_EXIT:
        Exit Function

PROC_ERR:
        WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "DeleteFile")
        WriteToLog(0, "File Name: " & strFileFullPath, "ADManager-mGlob-DataCom", "DeleteFile")
        DeleteFile = False
        Resume PROC_EXIT

    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows against the named database. It returns False, without
    ''' logging, for a blank database name or a failed connection. In either mode the connection is
    ''' closed in PROC_EXIT, on success and on error.
    ''' </summary>
    Public Function ExecuteSQLCommand(ByVal strDBName As String, ByVal strQuery As String, _
            ByRef blnAsynExecute As Boolean) As Boolean

        'Purpose : This function executes the SQL command

        On Error GoTo PROC_ERR

        Const PROC_NAME As String = "ExecuteSQLCommand"

        Dim dbADManager As Object = Nothing
        Dim rsResults As Object

        ExecuteSQLCommand = False

        If Not ISEmpty(Trim(strDBName)) Then

            If OpenConnection(dbADManager, strDBName) Then

                If blnAsynExecute = False Then
                    ' In synchronous mode, success is assumed once execute returns without raising
                    ' an error.
                    Call dbADManager.execute(strQuery, , ActiveDirectoryConstants.AdoExecuteOptions.adExecuteNoRecords)
                    ExecuteSQLCommand = True
                Else
                    ' In asynchronous mode the call returns at once, so the code below waits for
                    ' completion and checks the connection's Errors collection itself.
                    Call dbADManager.execute(strQuery, , ActiveDirectoryConstants.AdoExecuteOptions.adExecuteNoRecords Or ActiveDirectoryConstants.AdoExecuteOptions.adAsyncExecute)

                    ' Make sure not to interfere

                    While dbADManager.State = (ActiveDirectoryConstants.AdoStateFlags.adStateOpen Or ActiveDirectoryConstants.AdoStateFlags.adStateExecuting)
                        ' Pending window messages are pumped only when input is waiting, so the
                        ' user interface keeps responding during a long statement.
                        If ActiveDirectoryConstants.GetInputState() <> 0 Then
                            System.Windows.Forms.Application.DoEvents()
                        End If

                    End While

                    ' Each provider error is logged separately, and any error at all makes the
                    ' result False.
                    If dbADManager.Errors.Count > 0 Then

                        For Each rsResults In dbADManager.Errors
                            Call WriteToLog(rsResults.Number, CStr(rsResults.Description), "ADManager-mGlob-DataCom", "ExecuteSQLCommand")
                        Next
                        ExecuteSQLCommand = False
                    Else
                        ExecuteSQLCommand = True
                    End If

                End If

            End If

        End If

PROC_EXIT:
        If Not dbADManager Is Nothing Then
            Call CloseConnection(dbADManager)
        End If
        Exit Function

PROC_ERR:

        WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "ExecuteSQLCommand")
        WriteToLog(0, strQuery, "ADManager-mGlob-DataCom", "ExecuteSQLCommand")
        ExecuteSQLCommand = False
        Resume PROC_EXIT

    End Function

    ''' <summary>
    ''' Counts the rows of a table, with an optional WHERE condition passed without its keyword.
    ''' Table "tblError" with condition "ErrorNumber = 5" gives "Select count(*) as Field1 from
    ''' tblError Where ErrorNumber = 5". It returns 0 on any failure, which the caller cannot tell
    ''' apart from an empty table.
    ''' </summary>
    Function GetRecordCount(ByRef strTableName As String, ByRef strDatabase As String, _
      Optional ByVal strCondition As String = "") As Integer
        'Purpose: This function returns the record count

        On Error GoTo PROC_ERR

        Const PROC_NAME As String = "GetRecordCount"

        Dim dbADManager As Object = Nothing
        Dim rsTmp As Object = Nothing

        GetRecordCount = 0

        If OpenConnection(dbADManager, strDatabase) Then

            rsTmp = dbADManager.execute("Select count(*) as Field1 from " & strTableName & _
                IIf(Len(strCondition) > 0, " Where " & strCondition, ""))

            If Not rsTmp Is Nothing Then
                ' The count is read only from an open recordset that has a row, so any other state
                ' leaves the result at 0.
                If rsTmp.State Then
                    If Not rsTmp.EOF Then
                        GetRecordCount = rsTmp("Field1").Value
                    End If

                    ' close the table
                    Call CloseRecordset(rsTmp, True)
                End If
            End If

            ' close ADManager database

            Call CloseConnection(dbADManager)

        End If

PROC_EXIT:
        If Not dbADManager Is Nothing Then
            Call CloseConnection(dbADManager)
        End If

        If Not dbADManager Is Nothing Then
            Call CloseRecordset(rsTmp, True)
        End If
        Exit Function

PROC_ERR:
        WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "GetRecordCount")
        GetRecordCount = 0
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Finds the name of the filter criteria saved for a report ID, a report type and optionally a
    ''' task. It returns True only when a row is found.
    ''' </summary>
    Public Function GetReportCriteriaInfo(ByVal strDatabasePathName As String, ByVal strTaskName As String, ByVal strReportID As String, ByVal iReportType As Short, ByRef strFilterCriteriaName As String) As Boolean
        'Purpose:To find the report filter criteria name

        On Error GoTo PROC_ERR

        Const PROC_NAME As String = "GetReportCriteriaInfo"

        Dim dbConReportFilterCriteria As Object = Nothing
        Dim rsTmp As Object = Nothing
        Dim strSQL As String
        Dim strCriteria As String

        strFilterCriteriaName = String.Empty
        GetReportCriteriaInfo = False

        strSQL = "SELECT [Filter Criteria Name] FROM [tblReportFilterCriteria]" & _
                " WHERE [Report ID] = " & Quotes(strReportID) & _
                " AND [Report Type] = " & iReportType
        ' An empty task name matches only rows whose Task Name is NULL, not rows for any task.
        If Not ISEmpty(strTaskName) Then
            strCriteria = " AND [Task Name] = " & Quotes(strTaskName)
        Else
            strCriteria = " AND [Task Name] IS NULL"
        End If

        strSQL = strSQL & strCriteria

        If OpenConnection(dbConReportFilterCriteria, strDatabasePathName) Then
            ' A forward-only, read-only cursor is enough because only the first matching row is
            ' read. Any further matches are ignored.
            If OpenRecordSet(rsTmp, strSQL, dbConReportFilterCriteria, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockReadOnly, ActiveDirectoryConstants.AdoUseLocation.adUseServer) Then
                If Not rsTmp.EOF Then
                    strFilterCriteriaName = rsTmp("Filter Criteria Name").Value
                    GetReportCriteriaInfo = True
                End If
            End If
        End If

PROC_EXIT:
        ' Cleanup runs on every path, including when the connection or recordset was never opened.
        Call CloseRecordset(rsTmp, True)
        Call CloseConnection(dbConReportFilterCriteria)
        Exit Function

PROC_ERR:
        WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "GetReportCriteriaInfo")
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Asks a new filter-criteria object to validate the criteria against the field list. The
    ''' object must be initialized with the application and log paths before it is used, and failed
    ''' initialization returns False. varErrorInfo is filled only when a runtime error occurs, not
    ''' when validation simply returns False.
    ''' </summary>
    Public Function IsValidReportCriteria(ByRef varReportCriteria As Object, _
        ByRef varFieldList As Object, ByRef varErrorInfo As Object, _
        ByVal strAppPath As String, _
        ByVal strErrorLogPathName As String) As Boolean
        'Purpose: Validate the report criteria

        On Error GoTo PROC_ERR

        Dim objRptFilterCriteria As ARKADRptFltrCrt60.RptFilterCriteria
        Dim lngErrorNumber As Integer
        Dim strErrorDescription As String

        Const PROC_NAME As String = "IsValidReportCriteria"

        objRptFilterCriteria = New RptFilterCriteria
        IsValidReportCriteria = False
        If objRptFilterCriteria.Initialize(strAppPath, strErrorLogPathName) Then
            IsValidReportCriteria = objRptFilterCriteria.IsValidateReportCriteria(varReportCriteria, varFieldList)
        End If

PROC_EXIT:
        objRptFilterCriteria = Nothing
        Exit Function

PROC_ERR:
        lngErrorNumber = Err.Number
        strErrorDescription = Err.Description
        ' The error detail is returned as a two-element array: index 0 holds the error number and
        ' index 1 holds its description.
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = lngErrorNumber
        varErrorInfo(1) = strErrorDescription
        WriteToLog(lngErrorNumber, strErrorDescription, "ADManager-mGlob-DataCom", "IsValidReportCriteria")
        IsValidReportCriteria = False
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Follows the same initialize-then-call pattern as IsValidReportCriteria. It loads the named
    ''' criteria into varReportCriteria in the requested format, using the given processing flags.
    ''' </summary>
    Public Function GetReportFilterCriteria(ByVal strFilterCriteriaName As String, ByVal DesiredFormat As ActiveDirectoryConstants.FilterOutputFormat, ByVal iFilterConditionProcessingFlags As Short, ByRef varReportCriteria As Object, ByVal strAppPath As String, ByVal strErrorLogPathName As String) As Boolean
        'Purpose : To get the report filter criteria

        On Error GoTo PROC_ERR

        Const PROC_NAME As String = "GetReportFilterCriteria"

        Dim objRptFilterCriteria As ARKADRptFltrCrt60.RptFilterCriteria

        objRptFilterCriteria = New RptFilterCriteria
        GetReportFilterCriteria = False
        If objRptFilterCriteria.Initialize(strAppPath, strErrorLogPathName) Then
            GetReportFilterCriteria = objRptFilterCriteria.GetFilterCriteria(strFilterCriteriaName, DesiredFormat, iFilterConditionProcessingFlags, varReportCriteria)
        End If

PROC_EXIT:
        objRptFilterCriteria = Nothing
        Exit Function

PROC_ERR:
        WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "GetReportFilterCriteria")
        GetReportFilterCriteria = False
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Records one error in two places: a text log file first, then a new row in the report
    ''' database's error table. The text log is written even when the database cannot be opened. The
    ''' module and function names go only to the text log.
    ''' </summary>
    Public Sub SetErrorInfo(ByVal strReportDBName As String, ByVal strHostName As String, ByVal strTargetHostName As String, ByVal strReportID As String, ByVal strErrorItemDesc As String, ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strModuleName As String, ByVal strFunctionName As String)
        'Purpose : Populates error in Error table

        On Error GoTo PROC_ERR

        Dim dbADMReportDB As Object = Nothing
        Dim rsError As Object = Nothing

        Const PROC_NAME As String = "SetErrorInfo"

        ' The target host is the host written to the text log. strHostName is stored only in the
        ' table's Src column.
        Call AppendErrorLogFile(strTargetHostName, lngErrorNumber, strErrorMessage, strErrorItemDesc, strModuleName, strFunctionName)

        ' Open the report database

        If OpenConnection(dbADMReportDB, strReportDBName) = True Then

            ' Open the recordset for the Error table

            If OpenRecordSet(rsError, "Select * from [tblError] where 1=2", dbADMReportDB, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockOptimistic, ActiveDirectoryConstants.AdoUseLocation.adUseServer) = True Then
                ' The "where 1=2" query returns an empty recordset that serves only as an
                ' updatable cursor for adding the new row.
                rsError.AddNew()
                rsError("Src") = strHostName
                rsError("TargetHost") = strTargetHostName
                rsError("ReportName") = strReportID
                rsError("ErrorNumber") = lngErrorNumber
                rsError("ErrorItemName") = strErrorItemDesc
                rsError("ErrorMessage") = strErrorMessage
                rsError.Update()
                Call CloseRecordset(rsError, True)
            End If
            Call CloseConnection(dbADMReportDB)
        End If

PROC_EXIT:
        If Not dbADMReportDB Is Nothing Then
            Call CloseConnection(dbADMReportDB)
        End If

        If Not rsError Is Nothing Then
            Call CloseRecordset(rsError, True)
        End If

        Exit Sub

PROC_ERR:

        WriteToLog(Err.Number, Err.Description, "ADManager-mGlob-DataCom", "SetErrorInfo")
        Resume PROC_EXIT
    End Sub

    ''' <summary>
    ''' Appends one error line to a log file at a path built by CurrentPath. On Error Resume Next
    ''' means any failure, such as a locked file, is skipped silently.
    ''' </summary>
    Private Sub AppendErrorLogFile(ByVal strHostName As String, ByVal lngErrorNumber As Integer, ByVal strErrorMessage As String, ByVal strErrorItemDesc As String, ByVal strModuleName As String, ByVal strFunctionName As String)
        'Purpose : Populate error into error file (ARKADErrorLog.Log)

        On Error Resume Next

        Const strErrorLogFileName As String = "ARKADErrorLog.Log"

        Dim iFilenumber As Short
        Dim nOffset As Short
        Dim blnWriteHeader As Boolean

        ' The header is written only when the file is not found. The attributes passed make Dir
        ' find read-only, hidden and system files too.
        If Len(Dir(CurrentPath(strErrorLogFileName), FileAttribute.ReadOnly Or FileAttribute.Hidden Or FileAttribute.System)) = 0 Then
            blnWriteHeader = True
        Else
            blnWriteHeader = False
        End If

        'Get the next freenumber for storing the error information
        iFilenumber = FreeFile()

        'Open the error information file
        FileOpen(iFilenumber, CurrentPath(strErrorLogFileName), OpenMode.Append)

        If blnWriteHeader = True Then
            ' Write the heading for error log file
            PrintLine(iFilenumber, Space(24) & "ARK for Active Directory (ARKAD) v9.0" & Space(1) & "Error Log")
            PrintLine(iFilenumber, "-----------------------------------------------------------------------------------------------------------")
            PrintLine(iFilenumber, "Copyright (c) 2006 - 2017 Pelvera Software Systems Private Limited. All Rights Reserved.")
            PrintLine(iFilenumber, "-----------------------------------------------------------------------------------------------------------")
        End If

        nOffset = 90 - Len(strModuleName & "-" & strFunctionName & Space(8) & strHostName)
        ' Print writes without ending the line, so the date, the time and the detail text form a
        ' single line such as "03-07-2015 09:05:02   Mod-Func<TAB>dc1<TAB>5<TAB>message<TAB>item".
        Print(iFilenumber, Format(Month(Now), "0#") & "-" & Format(DateAndTime.Day(Now), "0#") & "-" & Format(Year(Now), "####"))

        Print(iFilenumber, " " & Format(Hour(Now), "0#") & ":" & Format(Minute(Now), "0#") & ":" & Format(Second(Now), "0#"))

        ' Fields are tab-separated in the order host, error number, message and item description,
        ' which keeps the log easy to split.
        PrintLine(iFilenumber, Space(3) & strModuleName & "-" & strFunctionName & vbTab & strHostName & vbTab & lngErrorNumber & vbTab & strErrorMessage & vbTab & strErrorItemDesc)

        FileClose(iFilenumber)

    End Sub

    ''' <summary>
    ''' Maps an object class name, compared case-insensitively, to "host-middle-plural.ark" and
    ''' returns True. Any unlisted or empty class gives an empty name and False.
    ''' </summary>
    Private Function BuildObjectReportFileName(ByVal strHostName As String, _
            ByVal strProgIDClassNameOfObject As String, _
            ByVal strGUI_App_name As String, _
            ByRef strDSNName As String) As Boolean

        strDSNName = String.Empty
        BuildObjectReportFileName = True
        'objADClassName
        Select Case LCase(strProgIDClassNameOfObject)
            Case "domain"
                strDSNName = strHostName & "-" & strGUI_App_name & "-domains.ark"

            Case "organizationalunit"
                strDSNName = strHostName & "-" & strGUI_App_name & "-ous.ark"

            Case "computeraccount"
                strDSNName = strHostName & "-" & strGUI_App_name & "-computers.ark"

            Case "site"
                strDSNName = strHostName & "-" & strGUI_App_name & "-sites.ark"

            Case "user"
                strDSNName = strHostName & "-" & strGUI_App_name & "-users.ark"

            Case "group"
                strDSNName = strHostName & "-" & strGUI_App_name & "-groups.ark"

            Case "contact"
                strDSNName = strHostName & "-" & strGUI_App_name & "-contacts.ark"

            Case "rsopreport"
                strDSNName = strHostName & "-" & strGUI_App_name & "-rsop.ark"

            Case "grouppolicyobject"
                strDSNName = strHostName & "-" & strGUI_App_name & "-gpos.ark"

            Case "wmifilter"
                strDSNName = strHostName & "-" & strGUI_App_name & "-wmifilters.ark"

            Case "passwordsettingsobject"
                strDSNName = strHostName & "-" & strGUI_App_name & "-psos.ark"

            Case "foreignsecurityprincipal"
                strDSNName = strHostName & "-" & strGUI_App_name & "-fsps.ark"

            Case "startergpo"
                strDSNName = strHostName & "-" & strGUI_App_name & "-startergpos.ark"

            ' The other report classes that ARKADSchedule creates by object name.
            Case "server", "ntdssite", "ntdsserver", "licensingsite", "sitelink", "sitelinkbridge", "connection", "intersitetransport"
                ' These classes form their plural by appending "s" to the lower-cased class name,
                ' so "SiteLink" with host "dc1" and middle "arkad" gives
                ' "dc1-arkad-sitelinks.ark".
                strDSNName = strHostName & "-" & strGUI_App_name & "-" & LCase(strProgIDClassNameOfObject) & "s.ark"

            Case Else
                strDSNName = String.Empty
                BuildObjectReportFileName = False

        End Select

    End Function

End Module
End Namespace
