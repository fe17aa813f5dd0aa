Imports ARKADCollectionCOM.Support

''' <summary>
''' The run's globals, log and paths, shared by the start (My.MyApplication) and
''' ScheduleReportForm. Declared in the global namespace, so these names come before the same
''' names of the imported 001 modules.
''' </summary>
Public Module ScheduleGlobals

    ''' <summary>The task named by the first argument.</summary>
    Public gstrCurrentTaskName As String
    Public gblnEvalPeriodExpired As Boolean
    Public gblnIsEvalVersion As Boolean
    ''' <summary>Licensed units: "Unlimited", a number (the evaluation row limit), or empty (no limit).</summary>
    Public gstrTotalNumberOfUnits As String
    Public gstrLicenseType As String

    ''' <summary>
    ''' Report types of a task ([Report Type] of tblScheduleMain and tblScheduledReports), with
    ''' the values of 001's Common.ReportTypeEnum of the same kind.
    ''' </summary>
    Public Enum ReportTypeEnum As Integer
        RPT_Active_Directory_Objects = Common.ReportTypeEnum.ReportTypeObjectReport
        RPT_FSMORolesHolder = Common.ReportTypeEnum.ReportTypeObjectBasedForestReport
        RPT_ADObjectPermissions = Common.ReportTypeEnum.ReportTypeObjectBasedPermissionsReport
        RPT_ADObjectPermissionsSecurity = Common.ReportTypeEnum.ReportTypeObjectBasedPermissionsReport
        RPT_Builtin_Security_TemplateReports = Common.ReportTypeEnum.ReportTypeObjectBasedBuiltinReport
        RPT_Security_Permissions = Common.ReportTypeEnum.ReportTypeObjectBasedADSummary
        RPT_QuickReports = Common.ReportTypeEnum.ReportTypeObjectQuickReports
        RPT_TerminalServices = Common.ReportTypeEnum.ReportTypeTerminalServicesReport
    End Enum

    ''' <summary>Kind of a built-in report task, from its first report row.</summary>
    Public Enum BuiltinReportKind As Integer
        BuiltinReportTypeUnknown = -1
        BuiltinReportTypeObject = 0
        BuiltinReportTypeSecurity = 1
    End Enum

    Public Declare Function LockWindowUpdate Lib "user32" (ByVal hwndLock As Integer) As Integer

    ''' <summary>
    ''' Writes a line to the program's log, CurrentPath("ARKADErrorLog.Log", True); strExtraText,
    ''' when given, follows the message.
    ''' </summary>
    Public Sub WriteToLog(ByVal lngErrorNumber As Long, ByVal strMessage As String, ByVal strModuleName As String, ByVal strFunctionName As String, ByVal strExtraText As String)
        If Not String.IsNullOrEmpty(strExtraText) Then strMessage = strMessage & " " & strExtraText
        Common.WriteToLog(strModuleName, strFunctionName, strMessage, lngErrorNumber, CurrentPath(Common.ERROR_LOG_FILE_NAME, True))
    End Sub

    ''' <summary>
    ''' The path of a file in the product's data folder (True: 001's Common.CurrentPath, the
    ''' folder that ARKADCONFIGMANAGER.xml names, where the settings database, ServerSettings.XML,
    ''' the tenant databases and the log are) or in the application folder of the report modules
    ''' (False: DirectoryHelpers.CurrentPath).
    ''' </summary>
    Public Function CurrentPath(ByVal strFileName As String, ByVal blnDataFolder As Boolean) As String
        If blnDataFolder Then Return Common.CurrentPath(strFileName)
        Return ActiveDirectory.DirectoryHelpers.CurrentPath(strFileName)
    End Function

End Module
