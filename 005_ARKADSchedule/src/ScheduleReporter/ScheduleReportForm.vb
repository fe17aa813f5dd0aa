' Runs one scheduled export task, named by gstrCurrentTaskName, inside a progress form. Load
' decides which of two paths applies: a task with rows in tblScheduledReports uses the domain
' path, while a task found only in the tblConnectionMGRSettings table of ServerSettings.XML
' becomes an Azure report. Activated then reads the task's export settings, runs the chosen
' collection path and closes the form. The domain path groups the task's scheduled reports by
' object name and sends each group to an exporter for its report type; each exporter collects into
' a database under the export folder, then hands a query and database path to ExportReportDetails
' or ExportReportDetailsEx for file export and e-mail. The Azure path builds a tenant database,
' prepares the report into a DataTable, writes CSV, HTML or XLSX files and can mail a copy, zipped
' or not, through SendEmail and the zip helpers, which share the rootFolder field.
Imports System.Globalization
Imports System.IO
Imports System.IO.Packaging
Imports System.Net.Mail
Imports MelteRio
Imports ARKADCollectionCOM.Support.Common
Imports ARKADCollectionCOM.Support
Imports ARKADManager60
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Namespace ScheduleReporter
Partial Friend Class ScheduleReportForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Win32 SetActiveWindow, called once at the end of Load to bring this form to the front; the
    ''' window handle is passed as a 32-bit Integer through Handle.ToInt32.
    ''' </summary>
    Private Declare Function SetActiveWindow Lib "user32" (ByVal hwnd As Integer) As Integer
    ''' <summary>
    ''' Guard for Activated: it is False after Load and set True on the first activation, so the
    ''' collection body runs once even though Activated fires again when the form is shown or
    ''' refocused.
    ''' </summary>
    Dim blnNoKeys As Boolean
    ''' <summary>
    ''' Set True near the start of Load and never reset; the domain branch of Activated ends the
    ''' whole process when it is still False.
    ''' </summary>
    Dim bFormLoad As Boolean
    Dim MDbPassword As String
    ''' <summary>
    ''' Task settings for the domain path, filled by GetTasksHostsInfo in Load and
    ''' GetTaskExportSettings in Activated. The per-kind exporters pass this field, not their own
    ''' sTaskInfo argument, to ExportReportDetails, so it must already hold the export and e-mail
    ''' settings when they run.
    ''' </summary>
    Dim objTaskInfo As ScheduleTaskInfo
    ''' <summary>
    ''' Chooses the path in Activated. Load sets it True only when the task has no
    ''' tblScheduledReports rows and a row with the same Task Name exists in the XML settings table.
    ''' </summary>
    Public IsAzureReport As Boolean = False
    ''' <summary>
    ''' Azure report settings filled by GetTasksHostsInfoNew. CollectAllAzureScheduledReports and
    ''' GetAzureReportResult read this field directly as well as through their parameter.
    ''' </summary>
    Dim ObjTaskInfonew As ARKADSchedule.AzureTaskInfo
    Private xcelt As Object
    ''' <summary>
    ''' Query handed to the exporter for the current report row; every exporter clears it and sets
    ''' it again for each row it processes.
    ''' </summary>
    Dim sQuery As String = String.Empty

    ''' <summary>
    ''' Activated
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <param name="eventArgs"></param>
    Private Sub ScheduleReportForm_Activated(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Activated

        ' With Resume Next, a failing step below is skipped and execution goes on, so the final
        ' Me.Close still runs after any error in settings, collection or export.
        On Error Resume Next
        ' Activated can fire several times; only the first pass does the work, and the flag is set
        ' before any long-running call so a re-entrant activation returns at once.
        If blnNoKeys Then
            Exit Sub
        End If
        blnNoKeys = True
        ' Azure path: export path, format and e-mail options still come from tblExportSettings
        ' into objTaskInfo, while the report itself comes from ObjTaskInfonew; the collector needs
        ' both objects.
        If IsAzureReport Then
            objTaskInfo.TaskName = gstrCurrentTaskName
            Me.Refresh()
            SetDescription("Retrieving settings...")
            GetTaskExportSettings(gstrCurrentTaskName, objTaskInfo)
            ' Show and Refresh make the form and its labels paint before the long collection call,
            ' which runs on this same UI thread.
            Me.Show()
            Me.Refresh()
            CollectAllAzureScheduledReports(ObjTaskInfonew, objTaskInfo)

        Else
            ' End stops the application at once, so a domain task whose Load never set bFormLoad
            ' does no collection and never reaches Me.Close.
            If Not bFormLoad Then
                End
            End If
            objTaskInfo.TaskName = gstrCurrentTaskName
            Me.Refresh()
            SetDescription("Retrieving settings...")
            GetTaskExportSettings(gstrCurrentTaskName, objTaskInfo)
            Me.Show()
            Me.Refresh()
            CollectAllScheduledReports(objTaskInfo)
        End If
        ' Closing after the work lets FormClosed release objTaskInfo; for a scheduled run, the
        ' form exists only for this single task.
        Me.Close()
    End Sub
    ''' <summary>
    ''' Load
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <param name="eventArgs"></param>
    Private Sub ScheduleReportForm_Load(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles MyBase.Load
        ' Load fills the labels and progress range, then decides the task kind. The task's row
        ' count in tblScheduledReports selects the domain path; with zero rows the XML settings
        ' are searched, and a match makes the task an Azure report. The host or user information
        ' is then read, and the form closes early when the required name is empty.
        Dim iRecordcount As Integer
        Dim dtLocal As DataTable = New DataTable
        gblnEvalPeriodExpired = False
        objTaskInfo = New ScheduleTaskInfo
        ObjTaskInfonew = New ARKADSchedule.AzureTaskInfo()
        objTaskInfo.TaskName = gstrCurrentTaskName
        blnNoKeys = False
        bFormLoad = True
        ' Start time shown as day, month name and year from VB6.Format, followed by the current
        ' time of day.
        lblStartTime.Text = VB6.Format(Today, "dd MMMM, yyyy") & Space(1) & TimeOfDay
        pbrStatus.Minimum = 0
        pbrStatus.Maximum = 100
        pbrStatus.Value = 0
        ' Progress is first set to 0 of 100; the real maximum is set below once the number of
        ' report rows is known.
        SetDescription("Initializing...")
        Me.Text = "ARKAD - Power Export Task - " & gstrCurrentTaskName
        ' Counts this task's rows in tblScheduledReports of ARKADSettings.src; the count sizes the
        ' progress bar and, when zero, sends the search to the XML settings.
        iRecordcount = GetRecordCount("tblScheduledReports", CurrentPath("ARKADSettings.src", True), "[Task Name] = " & Quotes(gstrCurrentTaskName))
        ' No scheduled report rows: every XML row whose Task Name equals the task marks it as
        ' Azure and fixes the count at 2, so the maximum below is 4, the number of progress steps
        ' CollectAllAzureScheduledReports takes. A Nothing table ends the process.
        If iRecordcount = 0 Then
            ARKADCollectionCOM.Support.Common.GetDataFromXML(CurrentPath("ServerSettings.XML", True), dtLocal, "tblConnectionMGRSettings")
            If dtLocal IsNot Nothing Then
                For Each dr As DataRow In dtLocal.Rows
                    If dr("Task Name").ToString = gstrCurrentTaskName Then
                        IsAzureReport = True
                        iRecordcount = 2
                    End If
                Next
            Else
                End
            End If
        End If
        ' Two progress steps per report row, one after collection and one after export; for
        ' example, 3 rows give a maximum of 6. A count of zero leaves a maximum of 0.
        pbrStatus.Maximum = iRecordcount * 2
        If IsAzureReport Then
            ' For Azure reports the two labels are reused to show the user name and the report's
            ' display text instead of domain and DC names.
            GetTasksHostsInfoNew(gstrCurrentTaskName, ObjTaskInfonew)
            Label2.Text = "User Name: "
            Label3.Text = "Report Name: "
            lblDomainName.Text = ObjTaskInfonew.UserName
            lblDCName.Text = ObjTaskInfonew.SelectedReportText
            ' An Azure task without a user name cannot be collected, so the run is logged as ended
            ' and the form closes before any work.
            If String.IsNullOrEmpty(ObjTaskInfonew.UserName) Then
                WriteToLog(0, "User name Empty.", "SCHEDULE", "Main", "")
                WriteToLog(0, "Schedule End: " & gstrCurrentTaskName, "SCHEDULE", "Main", "")
                Me.Close()
                Exit Sub
            End If
        Else
            ' The domain path needs a DC name; GetTasksHostsInfo leaves it empty when
            ' tblScheduledHosts has no row for the task.
            GetTasksHostsInfo(gstrCurrentTaskName, objTaskInfo)
            If String.IsNullOrEmpty(objTaskInfo.DomainControllerName) Then
                WriteToLog(0, "DC name Empty.", "SCHEDULE", "Main", "")
                WriteToLog(0, "Schedule End: " & gstrCurrentTaskName, "SCHEDULE", "Main", "")
                Me.Close()
                Exit Sub
            Else
                lblDomainName.Text = objTaskInfo.DomainName
                lblDCName.Text = objTaskInfo.DomainControllerName
            End If
        End If

        ' Brings this form to the foreground once the labels are filled.
        Call SetActiveWindow(Me.Handle.ToInt32)

    End Sub

    ''' <summary>
    ''' Reads the Azure report settings of the task
    ''' </summary>
    ''' <param name="strTaskName"></param>
    ''' <param name="objAzureTaskInfo"></param>
    Private Sub GetTasksHostsInfoNew(ByVal strTaskName As String, ByRef objAzureTaskInfo As ARKADSchedule.AzureTaskInfo)
        'Read the report details and tenant name from the server settings.
        Dim dtLocal As DataTable = New DataTable
        ' Copies the first tblConnectionMGRSettings row whose Task Name matches into
        ' objAzureTaskInfo; later rows with the same name are ignored because of Exit For. With no
        ' match or an empty table, the object keeps its constructed values.
        Dim dtRow As DataRow
        Try
            GetDataFromXML(CurrentPath("ServerSettings.XML", True), dtLocal, "tblConnectionMGRSettings")
            If dtLocal IsNot Nothing AndAlso dtLocal.Rows.Count > 0 Then
                For Each dtRow In dtLocal.Rows
                    ' Comparison of the row's value with the task name as text; the first match
                    ' wins.
                    If dtRow("Task Name") = strTaskName Then
                        objAzureTaskInfo.UserName = CStr(dtRow("User Name"))
                        objAzureTaskInfo.TaskName = CStr(dtRow("Task Name"))
                        objAzureTaskInfo.TenantName = CStr(dtRow("Tenant Name"))
                        objAzureTaskInfo.ParentName = CStr(dtRow("Parent Name"))
                        objAzureTaskInfo.ParentText = CStr(dtRow("Parent Text"))
                        objAzureTaskInfo.SelectedReportName = CStr(dtRow("Report Name"))
                        objAzureTaskInfo.SelectedReportText = CStr(dtRow("Report Text"))
                        objAzureTaskInfo.ParentTableName = CStr(dtRow("Parent TableName"))
                        objAzureTaskInfo.SelectedReportTableName = CStr(dtRow("Report TableName"))
                        objAzureTaskInfo.SelectedNodeText = CStr(dtRow("Report Text"))
                        ' Writes the form field instead of the parameter; the only caller passes
                        ' that same field, so both name one object.
                        ObjTaskInfonew.IsCutomReport = CBool(dtRow("IsCustomReport"))
                        objAzureTaskInfo.UserPermission = CStr(dtRow("User Permission"))
                        ' An empty From Date or To Date becomes Date.MinValue; otherwise the text
                        ' is parsed in the current culture and .Date drops any time part. The
                        ' collector receives whichever value results.
                        If dtRow("From Date") = "" Then
                            objAzureTaskInfo.FromDate = Date.MinValue
                        Else
                            objAzureTaskInfo.FromDate = ConvertoDateTime(CStr(dtRow("From Date"))).Date
                        End If
                        If dtRow("To Date") = "" Then
                            objAzureTaskInfo.ToDate = Date.MinValue
                        Else
                            objAzureTaskInfo.ToDate = ConvertoDateTime(CStr(dtRow("To Date"))).Date
                        End If
                        ' Day Selection is copied as text and handed unchanged to the collection.
                        objAzureTaskInfo.DaySelection = CStr(dtRow("Day Selection"))
                        Exit For
                    End If
                Next
            End If
        Catch oExecutionHostException As System.ExecutionEngineException
            'ignore the exception and continue with the next task name
            WriteToLog(Err.Number, oExecutionHostException.Message, "SCHEDULE", "GetTasksHostsInfo", "")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Convert to date time
    ''' </summary>
    ''' <param name="DateinString"></param>
    ''' <returns></returns>
    Public Function ConvertoDateTime(ByVal DateinString As String) As DateTime

        ' Null or empty text gives Nothing, which for a DateTime is DateTime.MinValue. Other text
        ' goes to Convert.ToDateTime under the current culture, which throws FormatException when
        ' it cannot parse, so the same stored text can give different days on machines with
        ' day-first and month-first cultures.
        If String.IsNullOrEmpty(DateinString) Then
            ConvertoDateTime = Nothing
        Else
            ConvertoDateTime = Convert.ToDateTime(DateinString, CultureInfo.CurrentCulture)
        End If

        Return ConvertoDateTime
    End Function

    ''' <summary>
    ''' Collects and exports all reports of the task
    ''' </summary>
    ''' <param name="objTaskInfo"></param>
    Private Sub CollectAllScheduledReports(ByRef objTaskInfo As ScheduleTaskInfo)
        ' Domain-path driver: prepares the export folder, makes sure ARKADEnum.ark exists there,
        ' reads the task's report type and sends each distinct object name of the task to the
        ' exporter for that type. With Resume Next, any failing step, including a missing
        ' directory or file, is skipped, so CleanUp always runs and logs the end of the schedule.
        On Error Resume Next
        Dim udtReportTypeBuiltin As BuiltinReportKind
        Dim objADInfo As Object
        Dim cn As Object = Nothing
        Dim rs2 As Object = Nothing
        Dim udtReportType As ReportTypeEnum
        Dim strExportSubFolder As String = String.Empty


        SetDescription("Preparing to collect data...")

        '------------------------------------
        'Create Export Path
        '------------------------------------
        If objTaskInfo.DomainName = vbNullString Then
            ' Both domain and DC names are required; without them the routine jumps to CleanUp,
            ' which still runs DeleteTempDB on the still-empty folder path and writes the
            ' end-of-schedule log line.
            GoTo CleanUp
        End If
        If objTaskInfo.DomainControllerName = vbNullString Then
            GoTo CleanUp
        End If


        strExportSubFolder = objTaskInfo.ExportPath
        ' Dir$ with the Directory attribute returns a name when the path exists; an empty result
        ' means the export root is missing and is created first.
        If Len(Dir$(objTaskInfo.ExportPath, FileAttribute.ReadOnly + FileAttribute.Hidden + FileAttribute.System + FileAttribute.Directory)) = 0 Then
            MkDir(objTaskInfo.ExportPath)
            Err.Clear() 'Ignore Directory already Exist error
        End If
        ' Timestamp layout is ExportPath\TaskName\yyyy-MM-dd HH.mm.ss; for example, a task Weekly
        ' run at 14:05:09 gets a folder whose name ends in " 14.05.09" under ExportPath\Weekly.
        ' Year.ToString("00") keeps all four digits.
        If objTaskInfo.ExportToTimeStampFolder Then
            'Create a MainExportFolder
            strExportSubFolder = objTaskInfo.ExportPath & "\" & objTaskInfo.TaskName
            MkDir(strExportSubFolder)
            Err.Clear() 'Ignore Directory already exist error
            strExportSubFolder = strExportSubFolder & "\" & System.DateTime.Now.Year.ToString("00") & "-" & System.DateTime.Now.Month.ToString("00") & "-" & System.DateTime.Now.Day.ToString("00") & " " & System.DateTime.Now.Hour.ToString("00") & "." & System.DateTime.Now.Minute.ToString("00") & "." & System.DateTime.Now.Second.ToString("00")
            MkDir(strExportSubFolder)
            Err.Clear()

        Else


            ' Without timestamp folders, any error log left in the export root by an earlier run
            ' is removed before this run writes again.
            Kill(strExportSubFolder & "\ARKADErrorLog.Log")
            'Create a MainExportFolder 
            strExportSubFolder = objTaskInfo.ExportPath & "\" & objTaskInfo.TaskName
            MkDir(strExportSubFolder)
            ' When reports are not kept, a timestamped work folder is still used under the task
            ' folder, so each run's collected databases land in a folder of their own.
            If Not objTaskInfo.ExportReports Then
                strExportSubFolder = strExportSubFolder & "\" & System.DateTime.Now.Year.ToString("00") & "-" & System.DateTime.Now.Month.ToString("00") & "-" & System.DateTime.Now.Day.ToString("00") & " " & System.DateTime.Now.Hour.ToString("00") & "." & System.DateTime.Now.Minute.ToString("00") & "." & System.DateTime.Now.Second.ToString("00")
                MkDir(strExportSubFolder)
                Err.Clear()

            End If
        End If

        'Check for the Enum.ark file in the path. If it is present, donot create the file. If it is not present, create.
        If Len(Dir$(strExportSubFolder & "\ARKADEnum.ark", FileAttribute.ReadOnly + FileAttribute.Hidden + FileAttribute.System)) = 0 Then
            ' ARKADEnum.ark is missing in the folder, so a fresh ADObjectInfoBase is pointed at
            ' the export folder and at the install folder, and CheckDB("ADEnum") is called on it.
            objADInfo = New ADObjectInfoBase
            With objADInfo
                .AppPath = strExportSubFolder & "\"
                .AppInstallFolderPath = CurrentPath("", True)
                .CheckDB("ADEnum")
            End With
            objADInfo = Nothing
        End If

        ' GetReportTypeForTask returns -1 both when the task has no tblScheduleMain row and when
        ' reading it fails; in both cases nothing is collected.
        udtReportType = GetReportTypeForTask(objTaskInfo.TaskName)
        If udtReportType = -1 Then
            WriteToLog(-1, "Invalid report type.", "SCHEDULE", "CollectAllScheduledReports", "")
            GoTo CleanUp
        End If
        'Open the reports file and read the report titles
        If OpenConnection(cn, CurrentPath("ARKADSettings.src", True)) Then
            ' One pass per distinct object name, sorted; each exporter re-queries the rows for its
            ' object name and report type itself.
            If OpenRecordSet(rs2, "Select distinct [Object Name] from tblScheduledReports where [Task Name] = " & Quotes(objTaskInfo.TaskName) & " order by [Object Name]", cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                Do While Not rs2.EOF
                    ' Dispatch on the task's single report type; every object name of the task
                    ' goes to the same exporter kind.
                    If udtReportType = ReportTypeEnum.RPT_Active_Directory_Objects Then
                        Me.ExportAllADObjects(rs2("Object Name").Value, udtReportType, strExportSubFolder, objTaskInfo)
                    ElseIf udtReportType = ReportTypeEnum.RPT_FSMORolesHolder Then
                        Me.ExportAllFSMORolesHolder(rs2("Object Name").Value, udtReportType, strExportSubFolder, objTaskInfo)
                    ElseIf udtReportType = ReportTypeEnum.RPT_ADObjectPermissions Then
                        Me.ExportADObjectPermissions(rs2("Object Name").Value, udtReportType, strExportSubFolder, objTaskInfo)
                    ElseIf udtReportType = ReportTypeEnum.RPT_ADObjectPermissionsSecurity Then
                        Me.ExportADObjectPermissionsSecurity(rs2("Object Name").Value, udtReportType, strExportSubFolder, objTaskInfo)
                    ElseIf udtReportType = ReportTypeEnum.RPT_Security_Permissions Then
                        Me.ExportSecurityPermissions(rs2("Object Name").Value, udtReportType, strExportSubFolder, objTaskInfo)
                    ElseIf udtReportType = ReportTypeEnum.RPT_QuickReports Then
                        Me.ExportQuickReports(rs2("Object Name").Value, udtReportType, strExportSubFolder, objTaskInfo)
                    ElseIf udtReportType = 10 Then
                        Me.ExportQuickReports(rs2("Object Name").Value, udtReportType, strExportSubFolder, objTaskInfo)
                    ElseIf udtReportType = ReportTypeEnum.RPT_Builtin_Security_TemplateReports Then
                        ' The task's first object name row decides the builtin kind:
                        ' BuiltinSecurityReports gives the security exporter, any other name the
                        ' object exporter. Unknown, returned when there are no rows or on error,
                        ' also ends in the security exporter, because only the Object kind is
                        ' tested.
                        udtReportTypeBuiltin = GetBuiltinReportTypeTaskName(objTaskInfo.TaskName)
                        If udtReportTypeBuiltin = BuiltinReportKind.BuiltinReportTypeObject Then
                            Me.ExportBuiltinReports(rs2("Object Name").Value, udtReportType, strExportSubFolder, objTaskInfo)
                        Else
                            Me.ExportBuiltinSecurityReports(rs2("Object Name").Value, udtReportType, strExportSubFolder, objTaskInfo)
                        End If
                    ElseIf udtReportType = ReportTypeEnum.RPT_TerminalServices Then
                        ' This exporter takes no object name; each call reads all of the task's
                        ' terminal-services rows, once for every distinct object name in this
                        ' loop.
                        ExportTerminalServices(udtReportType, strExportSubFolder, objTaskInfo)
                    End If
                    rs2.MoveNext()
                Loop
                Call CloseRecordset(rs2, True)
            End If
            Call CloseConnection(cn)
        End If

' Reached both by the early GoTo jumps and after the loop; recordset and connection are closed
' here when still set.
CleanUp:
        If Not (rs2 Is Nothing) Then
            Call CloseRecordset(rs2, True)
        End If
        If Not (cn Is Nothing) Then
            Call CloseConnection(cn)
        End If
        ' Removes every .ark file in the run's export folder, including ARKADEnum.ark and the
        ' per-report databases, so the next run creates ARKADEnum.ark again.
        DeleteTempDB(strExportSubFolder)
        objADInfo = Nothing
        WriteToLog(0, "Schedule End: " & gstrCurrentTaskName, "SCHEDULE", "CollectAllScheduledReports", "")
        Exit Sub
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' Collects the Azure report data and exports it
    ''' </summary>
    ''' <param name="objAzureTaskInfo"></param>
    ''' <param name="objTaskInfo"></param>
    Private Sub CollectAllAzureScheduledReports(ByRef objAzureTaskInfo As ARKADSchedule.AzureTaskInfo, ByVal objTaskInfo As ScheduleTaskInfo)
        ' Azure-path driver: prepares the same folder layout as the domain path, creates the
        ' tenant database when missing, configures an AzureReportCollection from ObjTaskInfonew,
        ' prepares the report, reads the result table, then writes files and sends mail according
        ' to objTaskInfo. Four progress steps match the maximum of 4 set in Load, and CleanUp
        ' deletes the tenant database afterwards.
        On Error Resume Next


        Dim dtReportData As New DataTable
        Dim strExportSubFolder As String = Nothing

        SetDescription("Preparing to collect data...")

        '------------------------------------
        'Create Export Path
        '------------------------------------
        If String.IsNullOrEmpty(objAzureTaskInfo.TenantName) OrElse String.IsNullOrEmpty(objAzureTaskInfo.UserName) Then
            ' Tenant and user name are both needed to collect; without them only CleanUp runs.
            GoTo CleanUp
        End If

        strExportSubFolder = objTaskInfo.ExportPath
        If Len(Dir$(objTaskInfo.ExportPath, FileAttribute.ReadOnly + FileAttribute.Hidden + FileAttribute.System + FileAttribute.Directory)) = 0 Then
            MkDir(objTaskInfo.ExportPath)
            Err.Clear() 'Ignore Directory already Exist error
        End If
        ' Same folder rules as the domain path, except the task folder is named from the Azure
        ' settings' TaskName.
        If objTaskInfo.ExportToTimeStampFolder Then
            'Create a MainExportFolder
            strExportSubFolder = objTaskInfo.ExportPath & "\" & objAzureTaskInfo.TaskName
            MkDir(strExportSubFolder)
            Err.Clear() 'Ignore Directory already exist error
            strExportSubFolder = strExportSubFolder & "\" & System.DateTime.Now.Year.ToString("00") & "-" & System.DateTime.Now.Month.ToString("00") & "-" & System.DateTime.Now.Day.ToString("00") & " " & System.DateTime.Now.Hour.ToString("00") & "." & System.DateTime.Now.Minute.ToString("00") & "." & System.DateTime.Now.Second.ToString("00")
            MkDir(strExportSubFolder)
            Err.Clear()

        Else
            ' Removes an earlier error log from the export root before this run.
            Kill(strExportSubFolder & "\ARKADErrorLog.Log")

            'Create a MainExportFolder
            strExportSubFolder = objTaskInfo.ExportPath & "\" & objAzureTaskInfo.TaskName
            MkDir(strExportSubFolder)
            If Not objTaskInfo.ExportReports Then
                strExportSubFolder = strExportSubFolder & "\" & System.DateTime.Now.Year.ToString("00") & "-" & System.DateTime.Now.Month.ToString("00") & "-" & System.DateTime.Now.Day.ToString("00") & " " & System.DateTime.Now.Hour.ToString("00") & "." & System.DateTime.Now.Minute.ToString("00") & "." & System.DateTime.Now.Second.ToString("00")
                MkDir(strExportSubFolder)
                Err.Clear()

            End If
        End If
        ' First of the four progress steps.
        pbrStatus.Value = pbrStatus.Value + 1
        'Check for the Tenantname.ark file in the path. If it is present, donot create the file. If it is not present, create.
        If Len(Dir$(CurrentPath(ObjTaskInfonew.TenantName & ".ark", True), FileAttribute.ReadOnly + FileAttribute.Hidden + FileAttribute.System)) = 0 Then

            ' The tenant database file is only created here when it is missing; CreateDB creates
            ' the file and CreateDataBase is then given the tenant name, that path and the parent
            ' name.
            Dim objArkDB As ADObjectInfoBase
            Dim strPath As String
            Dim strArkName As String

            objArkDB = New ADObjectInfoBase
            strPath = CurrentPath("", True)
            ' The tenant database lives in the data folder as <TenantName>.ark, where the collection
            ' reads it (its AppPath below), not in the export folder. CleanUp deletes the same path.
            strArkName = CurrentPath(ObjTaskInfonew.TenantName & ".ark", True)
            objArkDB.AppInstallFolderPath = CurrentPath("", True)
            CreateDB(strArkName)
            ADObjectInfoBase.CreateDataBase(ObjTaskInfonew.TenantName.ToString(), strArkName, ObjTaskInfonew.ParentName)
            objArkDB = Nothing
        End If

        Dim strReportName As String = Nothing
        Dim objnew As AzureReportCollection = Nothing
        ' Collection settings come from the saved task: data folder, report and parent table
        ' names, tenant, parent node and report node, with the report name as the node value.
        objnew = New AzureReportCollection
        objnew.AppPath = CurrentPath("", True)
        objnew.SelectedReportTableName = ObjTaskInfonew.SelectedReportTableName 'SelectedTableName
        objnew.SelectedReportParentTableName = ObjTaskInfonew.ParentTableName 'ParentTableName
        objnew.TenantName() = ObjTaskInfonew.TenantName
        objnew.ReportNodeName() = ObjTaskInfonew.ParentName
        objnew.ReportNodeValue = ObjTaskInfonew.SelectedReportName 'SelectedReportList.
        ' Three permission cases: Nothing gives a Nothing user list, an empty string gives an
        ' empty list, and other text is split on "|" with empty pieces dropped; for example,
        ' "a|b||c" gives the list a, b, c.
        If ObjTaskInfonew.UserPermission Is Nothing Then
            objnew.selectedUser = Nothing
        Else
            If ObjTaskInfonew.UserPermission = "" Then
                objnew.selectedUser = New List(Of String)
            Else
                Dim lstUserPermission As New List(Of String)
                For Each strPermission As String In ObjTaskInfonew.UserPermission.Split("|"c)
                    If strPermission <> "" Then
                        lstUserPermission.Add(strPermission)
                    End If
                Next
                objnew.selectedUser = lstUserPermission
            End If
        End If

        objnew.DaySelection = ObjTaskInfonew.DaySelection
        objnew.FromDate = ObjTaskInfonew.FromDate
        objnew.ToDate = ObjTaskInfonew.ToDate
        ' For a custom report, the saved node text replaces the report name as the node value.
        If ObjTaskInfonew.IsCutomReport = True Then
            objnew.ReportNodeValue = ObjTaskInfonew.SelectedNodeText
        End If

        objnew.UserName = ObjTaskInfonew.UserName
        objnew.IsCustomReport = ObjTaskInfonew.IsCutomReport
        objnew.SettingsPath = CurrentPath("ServerSettings.XML", True)
        pbrStatus.Value = pbrStatus.Value + 1
        ' Marks the run as scheduled before PrepareReport; the result table is only read after
        ' PrepareReport returns.
        objnew.IsScheduleTask = True
        objnew.PrepareReport()
        ' Fills dtReportData from the tenant database through a second, separate collection
        ' object; see GetAzureReportResult.
        GetAzureReportResult(dtReportData)
        ' Third progress step, after the data has been read.
        pbrStatus.Value = pbrStatus.Value + 1
        SetDescription("Exporting " & ObjTaskInfonew.SelectedReportText & " report...")
        'Export 
        If objTaskInfo.ExportReports Then
            ' Kept files go straight into the run folder, named from the report text; the format
            ' must equal "CSV", "HTML" or "XLSX" exactly, and any other value writes no file.
            If objTaskInfo.ExportFormat = "CSV" Then
                ExportToCSVFileNew(dtReportData, strExportSubFolder, ObjTaskInfonew.SelectedReportText, gblnIsEvalVersion, strExportSubFolder)
            ElseIf objTaskInfo.ExportFormat = "HTML" Then
                ExportToHTMLFileNew(dtReportData, strExportSubFolder, ObjTaskInfonew.SelectedReportText, gblnIsEvalVersion, strExportSubFolder)
            ElseIf objTaskInfo.ExportFormat = "XLSX" Then
                ExportToExcelFileNew(dtReportData, strExportSubFolder, ObjTaskInfonew.SelectedReportText, gblnIsEvalVersion, strExportSubFolder)
            End If
        End If

        ' The mail copy is written again in the attachment format into a subfolder named after the
        ' report text; for XLSX, ExportToExcelFileNew writes Folder\Text.XLSX, which is the
        ' attachment path built here.
        If objTaskInfo.EmailReport Then
            Dim strAttachFolderName As String = strExportSubFolder & "\" & ObjTaskInfonew.SelectedReportText
            Dim strAttachFileName As String = strExportSubFolder & "\" & ObjTaskInfonew.SelectedReportText & "\" & ObjTaskInfonew.SelectedReportText & "." & objTaskInfo.EMailAttachFormat
            'Create the target directory if not exists
            If Not Directory.Exists(strAttachFolderName) Then
                Directory.CreateDirectory(strAttachFolderName)
            End If
            If objTaskInfo.EMailAttachFormat = "CSV" Then
                ExportToCSVFileNew(dtReportData, strAttachFolderName, ObjTaskInfonew.SelectedReportText, gblnIsEvalVersion, strExportSubFolder)
            ElseIf objTaskInfo.EMailAttachFormat = "HTML" Then
                ExportToHTMLFileNew(dtReportData, strAttachFolderName, ObjTaskInfonew.SelectedReportText, gblnIsEvalVersion, strExportSubFolder)
            ElseIf objTaskInfo.EMailAttachFormat = "XLSX" Then
                ExportToExcelFileNew(dtReportData, strAttachFolderName, ObjTaskInfonew.SelectedReportText, gblnIsEvalVersion, strExportSubFolder)
            End If
            Dim ReportStatus As Object = Nothing
            Dim AttachedZipFilePath As String = Nothing
            ' With compression, the zip is written into the same subfolder as the attachment,
            ' named from the report text with a .zip extension.
            If objTaskInfo.EMailCanCompress Then
                AttachedZipFilePath = strExportSubFolder & "\" & ObjTaskInfonew.SelectedReportText & "\" & ObjTaskInfonew.SelectedReportText & ".zip"
                'Create the target directory if not exists
                If Not Directory.Exists(strExportSubFolder & "\" & ObjTaskInfonew.SelectedReportText) Then
                    Directory.CreateDirectory(strExportSubFolder & "\" & ObjTaskInfonew.SelectedReportText)
                End If
            End If
            SetDescription("Sending " & ObjTaskInfonew.SelectedReportText & " report to " & objTaskInfo.EMailToAddress & "...")

            ' The From address is also passed as the sender's display name; SendEmail's result is
            ' not used, and its error text goes into ReportStatus.
            SendEmail(objTaskInfo.EMailFromAddress, objTaskInfo.EMailToAddress, objTaskInfo.EMailSubjectText, objTaskInfo.EMailBodyText, objTaskInfo.EMailAttachFormat, objTaskInfo.SMTPServerName, strAttachFileName, objTaskInfo.EMailCanCompress, AttachedZipFilePath, ReportStatus, objTaskInfo.EMailFromAddress)
            ' Directory.Delete without recursion fails while the attachment is still in the
            ' folder; that failure is skipped under Resume Next, and the block below removes the
            ' attachment and then the folder.
            If objTaskInfo.EMailCanCompress Then
                'Delete Zip file
                If Directory.Exists(strExportSubFolder & "\" & ObjTaskInfonew.SelectedReportText) Then
                    If File.Exists(AttachedZipFilePath) Then
                        File.Delete(AttachedZipFilePath)
                    End If
                    Directory.Delete(strExportSubFolder & "\" & ObjTaskInfonew.SelectedReportText)
                End If
            End If
            ' Removes the attachment copy and its subfolder; kept export files lie in the run
            ' folder itself and are not touched.
            If objTaskInfo.EmailReport Then
                'delete the email attachment if it exists
                If Directory.Exists(strAttachFolderName) Then
                    If File.Exists(strAttachFileName) Then
                        File.Delete(strAttachFileName)
                    End If
                    Directory.Delete(strAttachFolderName)
                End If
            End If
            ' When reports are not kept, the run folder is removed too; Directory.Delete without
            ' recursion succeeds only if the folder is empty by now.
            If Not objTaskInfo.ExportReports Then
                If Directory.Exists(strExportSubFolder) Then
                    'Remove the Report sub folder also
                    Directory.Delete(strExportSubFolder)
                End If
            End If
        End If
        ' Fourth progress step, reaching the maximum set in Load.
        pbrStatus.Value = pbrStatus.Value + 1
' Reached both after the work and by the early GoTo; deleting a tenant file that does not exist
' raises an error that Resume Next skips.
CleanUp:

        Kill(CurrentPath(ObjTaskInfonew.TenantName & ".ark", True)) 'BUG-432 Remove the ark file created for export report result export. so that it is not appear in schedule export folder.

    End Sub


    ''' <summary>
    ''' Pass the resulted datatable
    ''' </summary>
    ''' <param name="dt"></param>
    Private Sub GetAzureReportResult(ByRef dt As DataTable)
        ' Reads the prepared report back: a new AzureReportCollection, given only the data folder
        ' and tenant name, fills the caller's table through GetResultedTable from the table named
        ' SelectedReportTableName in the form's Azure settings.
        Dim objnew As New AzureReportCollection
        Dim ReportTableName As String = Nothing
        Dim dt1 As New DataTable
        ReportTableName = ObjTaskInfonew.SelectedReportTableName
        With objnew
            .AppPath = CurrentPath("", True)
            .TenantName = ObjTaskInfonew.TenantName
            .GetResultedTable(ReportTableName, dt)
        End With

    End Sub

    ''' <summary>
    ''' Deletes all ark files in a given folder
    ''' </summary>
    ''' <param name="tempFolder"></param>
    Private Sub DeleteTempDB(ByRef tempFolder As String)
        ' The outer handler covers a path that cannot be listed, such as an empty or missing
        ' folder; the inner one logs a file that cannot be deleted and goes on with the rest.
        Try
            Dim tempDBFile As String
            ' Only files matching *.ark directly in the folder are removed; subfolders are not
            ' searched.
            For Each tempDBFile In Directory.GetFiles(tempFolder, "*.ark")
                Try
                    If File.Exists(tempDBFile) Then
                        File.Delete(tempDBFile)
                    End If
                Catch oFileExp As Exception
                    WriteToLog(Err.Number, oFileExp.Message, "SCHEDULE", "DeleteTempDB", "")
                End Try
            Next
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "SCHEDULE", "DeleteTempDB", "")
        End Try
    End Sub
    ''' <summary>
    ''' Delete the file
    ''' </summary>
    ''' <param name="strFileFullPath"></param>
    ''' <returns></returns>
    Public Function DeleteFile(ByVal strFileFullPath As String)
        ' Returns True when the file was deleted or did not exist, and False after logging when
        ' Dir$ or Kill raises an error; the attributes passed to Dir$ let hidden, system and
        ' read-only files be found.
        On Error GoTo ErrorHandler
        Dim bResult As Boolean
        bResult = True
        ' A non-zero name length is taken as True, meaning the file exists.
        If Len(Dir$(strFileFullPath, FileAttribute.System + FileAttribute.Archive + FileAttribute.ReadOnly + FileAttribute.Hidden)) Then
            Kill(strFileFullPath)
        End If
GoHere:
        DeleteFile = bResult
        Exit Function
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "SCHEDULE", "DeleteFile", "")
        WriteToLog(0, "File Name: " & strFileFullPath, "SCHEDULE", "DeleteFile", "")
        bResult = False
        Resume GoHere
    End Function

    ''' <summary>
    ''' Exports all objects
    ''' </summary>
    ''' <param name="strADObjectName"></param>
    ''' <param name="udtReportType"></param>
    ''' <param name="strExportPath"></param>
    ''' <param name="sTaskInfo"></param>
    Private Sub ExportAllADObjects(ByVal strADObjectName As String, ByVal udtReportType As ReportTypeEnum, ByVal strExportPath As String, ByRef sTaskInfo As ScheduleTaskInfo)
        ' Processes every report row of this task, object name and report type in Report ID order:
        ' builds the collector class for the object name, collects into a database folder under
        ' the export path, asks that object for the report query, then exports and mails through
        ' ExportReportDetails. Errors are skipped under Resume Next, so a failing row does not
        ' stop the rows after it.
        On Error Resume Next

        Dim bRetVal As Boolean
        Dim objADObjectInfo As Object
        Dim rs As Object = Nothing
        Dim cn As Object = Nothing
        Dim strReportTitle As String
        Dim strReportID As String
        Dim strADObjectFolderName As String = ""
        Dim strErrorMessage As String = ""
        Dim strADObjectFolderPath As String


        If OpenConnection(cn, CurrentPath("ARKADSettings.src", True)) Then
            ' The report type is concatenated as its numeric value; the Report ID order fixes the
            ' order of collection and export.
            If OpenRecordSet(rs, "Select [Task Name], [Report ID], [Object Name], [Report Title] from tblScheduledReports where [Task Name] = " & Quotes(sTaskInfo.TaskName) & " and [Object Name] = " & Quotes(strADObjectName) & " and [Report Type] = " & udtReportType & " order by [Report ID]", cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                Do While Not rs.EOF
                    strReportTitle = rs("Report Title").Value

                    SetDescription("Collecting data for " & strReportTitle & " report...")
                    ' CreateAppropriteClassObject returns Nothing for an unknown object name;
                    ' every member call on it then fails and is skipped under Resume Next.
                    objADObjectInfo = CreateAppropriteClassObject(CStr(rs("Object Name").Value))
                    objADObjectInfo.AppPath = strExportPath & "\"
                    objADObjectInfo.AppInstallFolderPath = CurrentPath("", True)
                    ' The report's database folder name comes back through the last argument; the
                    ' full database path is the export folder joined with that name.
                    Call GetReportDatabaseName(sTaskInfo.DomainControllerName, udtReportType, rs("Object Name").Value, "", strADObjectFolderName)
                    strADObjectFolderPath = strExportPath & "\" & strADObjectFolderName
                    objADObjectInfo.HostName = sTaskInfo.DomainControllerName
                    objADObjectInfo.TargetHostName = sTaskInfo.DomainControllerName
                    objADObjectInfo.DomainName = sTaskInfo.DomainName
                    ' Credentials are passed only when a password exists; GetTasksHostsInfo clears
                    ' the user name when no password was found, and empty strings are passed
                    ' otherwise.
                    If sTaskInfo.Password <> vbNullString Then
                        objADObjectInfo.ConnectAsUser = sTaskInfo.UserName
                        objADObjectInfo.ConnectAsPassword = sTaskInfo.Password
                    Else
                        objADObjectInfo.ConnectAsUser = ""
                        objADObjectInfo.ConnectAsPassword = ""
                    End If
                    bRetVal = 0
                    strErrorMessage = String.Empty
                    strReportID = rs("Report ID").Value

                    ' Collects this report into the database folder; the first of the two progress
                    ' steps for the row follows.
                    bRetVal = objADObjectInfo.Collect(strErrorMessage, strReportID, udtReportType, strADObjectFolderName, 0, False, True)
                    pbrStatus.Value = pbrStatus.Value + 1
                    SetDescription("Exporting " & strReportTitle & " report...")

                    sQuery = String.Empty 'Clear the previous query
                    ' The query the collector gives for this report ID is run against the report's
                    ' database during export; the source text reads DomainName(DCName).
                    sQuery = objADObjectInfo.Query(strReportID)
                    ExportReportDetails(objTaskInfo, strExportPath, strADObjectFolderPath, sQuery, strReportTitle, sTaskInfo.DomainName & "(" & sTaskInfo.DomainControllerName & ")")
                    pbrStatus.Value = pbrStatus.Value + 1
                    SetDescription(vbNullString)

                    rs.MoveNext()
                Loop
                Call CloseRecordset(rs, True)
            End If
            Call CloseConnection(cn)
        End If

CleanUp:
        If Not (rs Is Nothing) Then
            Call CloseRecordset(rs, True)
        End If
        If Not (cn Is Nothing) Then
            Call CloseConnection(cn)
        End If

        objADObjectInfo = Nothing
        Exit Sub
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' Export Security permissions
    ''' </summary>
    ''' <param name="strADObjectName"></param>
    ''' <param name="udtReportType"></param>
    ''' <param name="strExportPath"></param>
    ''' <param name="sTaskInfo"></param>
    Private Sub ExportSecurityPermissions(ByVal strADObjectName As String, ByVal udtReportType As ReportTypeEnum, ByVal strExportPath As String, ByRef sTaskInfo As ScheduleTaskInfo)
        ' Same row loop as ExportAllADObjects, but every row uses an ADSummaryReport collector, no
        ' target host is set, and Collect receives the object name before the report ID.
        On Error Resume Next

        Dim bRetVal As Boolean
        Dim objADObjectInfo As ARKADManager60.ADSummaryReport
        Dim rs As Object = Nothing
        Dim cn As Object = Nothing
        Dim strReportTitle As String
        Dim strReportID As String
        Dim strADObjectFolderName As String = ""
        Dim strErrorMessage As String = ""
        Dim strADObjectFolderPath As String

        If OpenConnection(cn, CurrentPath("ARKADSettings.src", True)) Then
            If OpenRecordSet(rs, "Select [Task Name], [Report ID], [Object Name], [Report Title] from tblScheduledReports where [Task Name] = " & Quotes(sTaskInfo.TaskName) & " and [Object Name] = " & Quotes(strADObjectName) & " and [Report Type] = " & udtReportType & " order by [Report ID]", cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                Do While Not rs.EOF
                    strReportTitle = rs("Report Title").Value

                    SetDescription("Collecting data for " & strReportTitle & " report...")
                    objADObjectInfo = New ARKADManager60.ADSummaryReport
                    objADObjectInfo.AppPath = strExportPath & "\"
                    objADObjectInfo.AppInstallFolderPath = CurrentPath("", True)
                    Call GetReportDatabaseName(sTaskInfo.DomainControllerName, udtReportType, rs("Object Name").Value, "", strADObjectFolderName)
                    ' Path.Combine joins the export folder and the database folder name with a
                    ' separator.
                    strADObjectFolderPath = IO.Path.Combine(strExportPath, strADObjectFolderName)

                    objADObjectInfo.HostName = sTaskInfo.DomainControllerName
                    objADObjectInfo.DomainName = sTaskInfo.DomainName
                    If sTaskInfo.Password <> vbNullString Then
                        objADObjectInfo.ConnectAsUser = sTaskInfo.UserName
                        objADObjectInfo.ConnectAsPassword = sTaskInfo.Password
                    Else
                        objADObjectInfo.ConnectAsUser = ""
                        objADObjectInfo.ConnectAsPassword = ""
                    End If
                    bRetVal = 0
                    strErrorMessage = String.Empty
                    strReportID = rs("Report ID").Value
                    ' The row's object name and report ID are both passed to Collect.
                    bRetVal = objADObjectInfo.Collect(strErrorMessage, rs("Object Name").Value, strReportID, strADObjectFolderName, 0, False, True)
                    pbrStatus.Value = pbrStatus.Value + 1
                    SetDescription("Exporting " & strReportTitle & " report...")

                    sQuery = String.Empty
                    sQuery = objADObjectInfo.Query(strReportID)
                    ExportReportDetails(objTaskInfo, strExportPath, strADObjectFolderPath, sQuery, strReportTitle, sTaskInfo.DomainName & "(" & sTaskInfo.DomainControllerName & ")")
                    pbrStatus.Value = pbrStatus.Value + 1
                    SetDescription(vbNullString)

                    rs.MoveNext()
                Loop
                Call CloseRecordset(rs, True)
            End If
            Call CloseConnection(cn)
        End If

CleanUp:
        If Not (rs Is Nothing) Then
            Call CloseRecordset(rs, True)
        End If
        If Not (cn Is Nothing) Then
            Call CloseConnection(cn)
        End If

        objADObjectInfo = Nothing
        Exit Sub
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' Export Quick Reports
    ''' </summary>
    ''' <param name="strADObjectName"></param>
    ''' <param name="udtReportType"></param>
    ''' <param name="strExportPath"></param>
    ''' <param name="sTaskInfo"></param>
    Private Sub ExportQuickReports(ByVal strADObjectName As String, ByVal udtReportType As ReportTypeEnum, ByVal strExportPath As String, ByRef sTaskInfo As ScheduleTaskInfo)
        ' Quick reports follow the same row loop, with a QuickReports collector that is also given
        ' the task name; the database folder is named from the report ID, and the query comes
        ' either from Query or, for custom queries, from CustomQuery.
        On Error Resume Next

        Dim bRetVal As Boolean
        Dim objADObjectInfo As ARKADManager60.QuickReports
        Dim rs As Object = Nothing
        Dim cn As Object = Nothing
        Dim strReportTitle As String
        Dim strReportID As String
        Dim strADObjectFolderName As String = ""
        Dim strErrorMessage As String = ""
        Dim strReportName As String = ""
        Dim strADObjectFolderPath As String
        Dim columnList As String = ""
        Dim SelectColumns() As String

        If OpenConnection(cn, CurrentPath("ARKADSettings.src", True)) Then
            If OpenRecordSet(rs, "Select [Task Name], [Report ID], [Object Name], [Report Title] from tblScheduledReports where [Task Name] = " & Quotes(sTaskInfo.TaskName) & " and [Object Name] = " & Quotes(strADObjectName) & " and [Report Type] = " & udtReportType & " order by [Report ID]", cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                Do While Not rs.EOF
                    strReportTitle = rs("Report Title").Value
                    ' A Null object name becomes an empty string, which then does not equal
                    ' "Custom Queries".
                    strReportName = ValueOrDefault(rs("Object Name").Value, "")

                    SetDescription("Collecting data for " & strReportTitle & " report...")
                    objADObjectInfo = New ARKADManager60.QuickReports
                    objADObjectInfo.AppPath = strExportPath & "\"
                    objADObjectInfo.TaskName = sTaskInfo.TaskName
                    objADObjectInfo.AppInstallFolderPath = CurrentPath("", True)
                    ' The quick-reports type is passed here whatever type the row was selected
                    ' with, so rows routed from type 10 also get quick-report database names.
                    Call GetReportDatabaseName(sTaskInfo.DomainControllerName, ReportTypeEnum.RPT_QuickReports, strReportName, rs("Report ID").Value, strADObjectFolderName)
                    strADObjectFolderPath = System.IO.Path.Combine(strExportPath, strADObjectFolderName)
                    objADObjectInfo.HostName = sTaskInfo.DomainControllerName
                    objADObjectInfo.TargetHostName = sTaskInfo.DomainControllerName
                    objADObjectInfo.DomainName = sTaskInfo.DomainName
                    If sTaskInfo.Password <> vbNullString Then
                        objADObjectInfo.ConnectAsUser = sTaskInfo.UserName
                        objADObjectInfo.ConnectAsPassword = sTaskInfo.Password
                    Else
                        objADObjectInfo.ConnectAsUser = ""
                        objADObjectInfo.ConnectAsPassword = ""
                    End If
                    bRetVal = 0
                    strErrorMessage = String.Empty
                    strReportID = rs("Report ID").Value
                    ' Collect receives the object name as the report name and True where the other
                    ' exporters pass False.
                    bRetVal = objADObjectInfo.Collect(strErrorMessage, strReportName, strReportID, strADObjectFolderName, 0, True, True)

                    ' Built-in quick reports take their query from the object by report ID and
                    ' name; custom queries take it by the query's key.
                    If strReportName <> "Custom Queries" Then

                        columnList = objADObjectInfo.Query(strReportID, strReportName)

                    Else
                        ' The custom query key is the second hyphen-separated piece of the report
                        ' ID; for example, "Q-7-a" gives "7".
                        SelectColumns = strReportID.Split("-"c)

                        columnList = objADObjectInfo.CustomQuery(SelectColumns(1))

                    End If

                    pbrStatus.Value = pbrStatus.Value + 1
                    SetDescription("Exporting " & strReportTitle & " report...")
                    sQuery = String.Empty
                    sQuery = columnList

                    ExportReportDetails(objTaskInfo, strExportPath, strADObjectFolderPath, sQuery, strReportTitle, sTaskInfo.DomainName & "(" & sTaskInfo.DomainControllerName & ")")
                    pbrStatus.Value = pbrStatus.Value + 1
                    SetDescription(vbNullString)

                    rs.MoveNext()
                Loop
                Call CloseRecordset(rs, True)
            End If
            Call CloseConnection(cn)
        End If

CleanUp:
        If Not (rs Is Nothing) Then
            Call CloseRecordset(rs, True)
        End If
        If Not (cn Is Nothing) Then
            Call CloseConnection(cn)
        End If

        objADObjectInfo = Nothing
        Exit Sub
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' Exports built in security reports
    ''' </summary>
    ''' <param name="strADObjectName"></param>
    ''' <param name="udtReportType"></param>
    ''' <param name="strExportPath"></param>
    ''' <param name="sTaskInfo"></param>
    Private Sub ExportBuiltinSecurityReports(ByVal strADObjectName As String, ByVal udtReportType As ReportTypeEnum, ByVal strExportPath As String, ByRef sTaskInfo As ScheduleTaskInfo)
        ' Built-in security reports: for each row, the selection (objects, fields, accounts,
        ' containers) is read from three settings tables, collected into a database named from the
        ' selection's report ID, and then every report database listed for that report is exported
        ' through ExportReportDetailsEx with one query.
        On Error Resume Next
        Dim bRetVal As Boolean
        Dim MDBFileList As List(Of String) = Nothing
        Dim objADObjectInfo As ARKADManager60.BuiltinSecurityReports
        Dim objReportSelInfo As ARKADManager60.BuiltinSecurityReportSelInfo
        Dim cn As Object = Nothing
        Dim GroupPolicyObjects As Object = Nothing
        Dim rs As Object = Nothing
        Dim strErrorMessage As String = ""
        Dim strADObjectFolderPath As String
        Dim strADObjectFolderName As String = ""
        Dim strReportID As String
        Dim strReportQuery As String
        Dim strReportTitle As String

        ' All reads below use ARKADSettings.src; the databases to export come later from the
        ' collected database itself.
        If OpenConnection(cn, CurrentPath("ARKADSettings.src", True)) Then
            'Get the list of targets to be scanned
            'Get the the container definitions

            If OpenRecordSet(rs, "Select [Task Name], [Report ID], [Object Name], [Report Title] from tblScheduledReports where [Task Name] = " & Quotes(sTaskInfo.TaskName) & " and [Object Name] = " & Quotes(strADObjectName) & " and [Report Type] = " & udtReportType & " order by [Report ID]", cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                ' One pass per report row of this task and object name in Report ID order.
                Do While Not rs.EOF
                    strReportTitle = rs("Report Title").Value

                    SetDescription("Collecting data for " & strReportTitle & " report...")

                    ' Get the report formulation specific data
                    objReportSelInfo = New ARKADManager60.BuiltinSecurityReportSelInfo
                    ' Fills objReportSelInfo from tblBrSecurityRptDetails,
                    ' tblBRSecurityRptADUserList and tblBRSecurityRptADContainerList.
                    GetBuiltinSecurityReportItemObject(sTaskInfo.TaskName, rs("Report ID").Value, objReportSelInfo)

                    objADObjectInfo = New ARKADManager60.BuiltinSecurityReports
                    objADObjectInfo.AppPath = strExportPath & "\"
                    objADObjectInfo.TaskName = sTaskInfo.TaskName
                    objADObjectInfo.AppInstallFolderPath = CurrentPath("", True)
                    ' The database name is keyed by the selection's ReportID read from
                    ' tblBrSecurityRptDetails, with no object name.
                    Call GetReportDatabaseName(sTaskInfo.DomainControllerName, udtReportType, String.Empty, objReportSelInfo.ReportID, strADObjectFolderName)
                    strADObjectFolderPath = strExportPath & "\" & strADObjectFolderName
                    objADObjectInfo.HostName = sTaskInfo.DomainControllerName
                    objADObjectInfo.TargetHostName = sTaskInfo.DomainControllerName
                    objADObjectInfo.BuiltinSecurityReportItemObject = objReportSelInfo
                    objADObjectInfo.DomainName = sTaskInfo.DomainName
                    If sTaskInfo.Password <> vbNullString Then
                        objADObjectInfo.ConnectAsUser = sTaskInfo.UserName
                        objADObjectInfo.ConnectAsPassword = sTaskInfo.Password
                    Else
                        objADObjectInfo.ConnectAsUser = ""
                        objADObjectInfo.ConnectAsPassword = ""
                    End If
                    bRetVal = 0
                    strErrorMessage = String.Empty
                    strReportID = rs("Report ID").Value
                    'Archives the data even when the result has no rows.
                    bRetVal = objADObjectInfo.Collect(strErrorMessage, CStr(rs("Object Name").Value), 4, strADObjectFolderName, 0, False, True)
                    ' Collection is done; next comes the list of report databases recorded inside
                    ' the collected database.
                    SetDescription("Generating " & strReportTitle & " report...")
                    ' Reads tblReportInfo in the collected database for rows of this report,
                    ' domain and DC, and sets GroupPolicyObjects to index-and-path pairs, or
                    ' Nothing when there are none.
                    GetPermissionsReportDatabaseList(objReportSelInfo.ReportID, sTaskInfo.DomainName, sTaskInfo.DomainControllerName, strADObjectFolderPath, GroupPolicyObjects)
                    strReportQuery = objADObjectInfo.Query(objReportSelInfo.ReportID)
                    pbrStatus.Value = pbrStatus.Value + 1
                    SetDescription("Exporting " & strReportTitle & " report...")
                    sQuery = String.Empty
                    sQuery = strReportQuery
                    ' The list is this row's own: Nothing, as GroupPolicyObjects, when the row finds
                    ' no report database.
                    MDBFileList = Nothing
                    ' Each pair holds its index at 0 and the database path at 1; only the paths go
                    ' into MDBFileList.
                    If Not GroupPolicyObjects Is Nothing Then
                        MDBFileList = New List(Of String)
                        For Each item As Object In GroupPolicyObjects
                            MDBFileList.Add(CStr(item(1)))
                        Next
                    End If

                    ' Exports every listed database with the same query; the progress step
                    ' follows.
                    ExportReportDetailsEx(objTaskInfo, strExportPath, MDBFileList, sQuery, strReportTitle, sTaskInfo.DomainName & "(" & sTaskInfo.DomainControllerName & ")")
                    pbrStatus.Value = pbrStatus.Value + 1
                    SetDescription(vbNullString)

                    rs.MoveNext()
                Loop
                Call CloseRecordset(rs, True)
            End If
            Call CloseConnection(cn)
        End If
CleanUp:
        If Not (rs Is Nothing) Then
            Call CloseRecordset(rs, True)
        End If
        If Not (cn Is Nothing) Then
            Call CloseConnection(cn)
        End If

        objADObjectInfo = Nothing

    End Sub

    ''' <summary>
    ''' Exports Terminal Services
    ''' </summary>
    ''' <param name="udtReportType"></param>
    ''' <param name="sExportPath"></param>
    ''' <param name="sTaskInfo"></param>
    Private Sub ExportTerminalServices(ByVal udtReportType As ReportTypeEnum, ByVal sExportPath As String, ByRef sTaskInfo As ScheduleTaskInfo)
        ' Terminal-services rows of the task, with no object-name filter or ordering: each row
        ' builds a TerminalServices collector with the task's DC, domain and credentials, collects
        ' into a database folder named from the report ID and exports that collector's default
        ' query. Only one progress step is taken per row.
        On Error Resume Next
        Dim objTermServ As ARKADManager60.TerminalServices
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim strErrMsg As String = ""
        Dim strADObjectFolderPath As String
        Dim strADObjectFolderName As String = ""
        Dim strReportID As String = ""
        Dim strReportQuery As String
        Dim strReportTitle As String
        Dim objVersions As Object = Nothing

        If OpenConnection(cn, CurrentPath("ARKADSettings.src", True)) Then
            ' Only task name and report type filter the rows, so every terminal-services row of
            ' the task is processed on each call.
            If OpenRecordSet(rs, "Select [Task Name], [Report ID], [Object Name], [Report Title] from tblScheduledReports where [Task Name] = " & Quotes(sTaskInfo.TaskName) & " and [Report Type] = " & udtReportType, cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                Do While Not rs.EOF
                    strReportTitle = "Terminal Services Reports"
                    SetDescription("Collecting data for Terminal Services Reports...")
                    With sTaskInfo
                        ' Credentials go to the constructor, including when they are empty.
                        objTermServ = New ARKADManager60.TerminalServices(.DomainControllerName, .DomainName, .UserName, .Password)
                    End With
                    objTermServ.AppPath = sExportPath & "\"
                    ' A Null report ID becomes an empty string before it names the database.
                    strReportID = ValueOrDefault(CStr(rs("Report ID").Value), "")
                    objTermServ.ReportID = strReportID
                    ' The report ID is passed as both the object-name and report-ID arguments.
                    Call GetReportDatabaseName(sTaskInfo.DomainControllerName, udtReportType, strReportID, strReportID, strADObjectFolderName)
                    strADObjectFolderPath = sExportPath & "\" & strADObjectFolderName
                    objTermServ.DatabasePath = strADObjectFolderPath
                    ' The database at the folder path is checked before CollectData fills it.
                    objTermServ.CheckDB(strADObjectFolderPath)
                    objTermServ.CollectData(strErrMsg, True, False)
                    SetDescription("Generating Terminal Services Reports...")
                    ' The export query is the collector's DefaultQuery, not a per-report query.
                    strReportQuery = objTermServ.DefaultQuery
                    pbrStatus.Value = pbrStatus.Value + 1
                    SetDescription("Exporting Terminal Services Reports...")
                    sQuery = ""
                    sQuery = strReportQuery
                    ExportReportDetails(objTaskInfo, sExportPath, strADObjectFolderPath, sQuery, strReportTitle, sTaskInfo.DomainName & "(" & sTaskInfo.DomainControllerName & ")")
                    SetDescription(vbNullString)
                    rs.MoveNext()
                Loop
                Call CloseRecordset(rs, True)
            End If
            Call CloseConnection(cn)
        End If

CleanUp:
        If Not (rs Is Nothing) Then
            Call CloseRecordset(rs, True)
        End If
        If Not (cn Is Nothing) Then
            Call CloseConnection(cn)
        End If
        objTermServ = Nothing
        If Not (IsNothing(objVersions)) Then
            objVersions = Nothing
        End If
        Exit Sub
        Resume CleanUp
    End Sub

    ''' <summary>
    ''' GetBuiltinSecurityReportItemObject
    ''' </summary>
    ''' <param name="sTaskName"></param>
    ''' <param name="sReportID"></param>
    ''' <param name="objReportSelInfo"></param>
    Private Sub GetBuiltinSecurityReportItemObject(ByVal sTaskName As String, ByVal sReportID As String, ByRef objReportSelInfo As Object)
        ' All three readers take the selection by ByRef; objReportSelInfo is typed Object here but
        ' holds the BuiltinSecurityReportSelInfo made by the caller.
        Try
            ' Each reader catches and logs its own errors, so a failure in one leaves its part of
            ' the selection unset while the others still run. The accounts and containers are the
            ' task's, the details the report's.
            SetBuiltinSecurityDetails(sTaskName, sReportID, objReportSelInfo)
            SetBuiltinSecurityAccount(sTaskName, sReportID, objReportSelInfo)
            SetContainersDetails(sTaskName, sReportID, objReportSelInfo)
        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "GetBuiltinSecurityReportItemObject", "")
        End Try
    End Sub

    ''' <summary>
    ''' SetBuiltinSecurityDetails "table tblBrSecurityRptDetails"
    ''' </summary>
    ''' <param name="sTaskName"></param>
    ''' <param name="sReportID"></param>
    ''' <param name="objReportSelInfo"></param>
    Private Sub SetBuiltinSecurityDetails(ByVal sTaskName As String, ByVal sReportID As String, ByRef objReportSelInfo As ARKADManager60.BuiltinSecurityReportSelInfo)

        ' Reads the tblBrSecurityRptDetails rows of the task and copies the fields of the row
        ' whose Report ID matches into the selection; list-valued columns are split on commas.
        ' Errors are logged, and the connection and recordset are closed in the handler.
        Dim separator(0) As Char
        Dim arrADObjectName As Object

        Dim cn As Object = Nothing

        Dim varFields As Object

        Dim rs As Object = Nothing
        Dim exc As Exception

        ' Comma is the list separator for Object Name and Field Names; with RemoveEmptyEntries,
        ' "a,,b," gives the two entries a and b.
        separator(0) = CChar(",")


        Try
            ' A server-side forward-only cursor is used, since the rows are only walked once.
            If OpenConnection(cn, CurrentPath("ARKADSettings.src", True)) = True Then
                ' Open the regitory records from the BrSecurityRptDetails table

                If OpenRecordSet(rs, "Select * From tblBrSecurityRptDetails WHERE [Task Name]=" & Quotes(sTaskName), cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseServer) Then
                    ' Read the selection data from table.
                    Do While (Not rs.EOF)
                        ' The row of this report's ID gives its selection.
                        If rs("Report ID").Value <> sReportID Then
                            rs.MoveNext()
                            Continue Do
                        End If
                        ' Each matching row overwrites the earlier one, so with duplicate report
                        ' IDs the last row read wins.
                        objReportSelInfo.ReportName = rs("Report Name").Value
                        objReportSelInfo.ReportID = rs("Report ID").Value
                        ' The template ID column supplies ReportType.
                        objReportSelInfo.ReportType = rs("Report Template ID").Value

                        ' The object names become a string array; an empty column gives an empty
                        ' array.
                        arrADObjectName = rs("Object Name").Value.ToString.Split(separator, StringSplitOptions.RemoveEmptyEntries)
                        objReportSelInfo.ADObjectName = arrADObjectName

                        varFields = rs("Field Names").Value.ToString.Split(separator, StringSplitOptions.RemoveEmptyEntries)
                        objReportSelInfo.FieldName = varFields
                        objReportSelInfo.HostName = rs("Host Name").Value
                        objReportSelInfo.DomainName = rs("Domain Name").Value
                        objReportSelInfo.DomainScanOption = rs("Scan Option").Value
                        rs.MoveNext()
                    Loop
                    Call CloseRecordset(rs, True)
                End If
                Call CloseConnection(cn)
            End If
        Catch exc
            If Not (rs Is Nothing) Then
                Call CloseRecordset(rs, True)
            End If
            If Not (cn Is Nothing) Then
                Call CloseConnection(cn)
            End If
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "SetBuiltinSecurityDetails", "")
        Finally
            cn = Nothing
            rs = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' SetBuiltinSecurityAccount "table tblBRSecurityRptADUserList"
    ''' </summary>
    ''' <param name="sTaskName"></param>
    ''' <param name="sReportID"></param>
    ''' <param name="objReportSelInfo"></param>
    Private Sub SetBuiltinSecurityAccount(ByVal sTaskName As String, ByVal sReportID As String, ByRef objReportSelInfo As ARKADManager60.BuiltinSecurityReportSelInfo)

        ' Reads every account row of the task into AccountName as index-and-name pairs; the filter
        ' is the task name only. With no rows, AccountName keeps its previous value.
        Dim k As Short
        Dim varDataList As Object
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim exc As Exception

        Try

            If OpenConnection(cn, CurrentPath("ARKADSettings.src", True)) = True Then

                ' Open the account records from the tblBRSecurityRptADUserList table
                If OpenRecordSet(rs, "Select * From tblBRSecurityRptADUserList WHERE [Task Name]=" & Quotes(sTaskName), cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then

                    ' Read the account names from table.
                    If Not rs.EOF Then
                        k = 0
                        ' For example, three account rows give three pairs, with indices 0, 1 and
                        ' 2.
                        ReDim varDataList(rs.RecordCount - 1)
                        Do While (Not rs.EOF)
                            ' A Null account name is stored as an empty string.
                            varDataList(k) = New Object() {k, ValueOrDefault(CStr(rs("Account Name").Value), "")}
                            ' This structure will directly update the values to class property   
                            k += CShort(1)
                            rs.MoveNext()
                        Loop

                        objReportSelInfo.AccountName = varDataList
                    End If

                    Call CloseRecordset(rs, True)
                End If

                Call CloseConnection(cn)

            End If

        Catch exc

            If Not (rs Is Nothing) Then
                Call CloseRecordset(rs, True)
            End If
            If Not (cn Is Nothing) Then
                Call CloseConnection(cn)
            End If
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "SetBuiltinSecurityAccount", "")

        Finally

            cn = Nothing
            rs = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' SetContainersDetails
    ''' </summary>
    ''' <param name="sTaskName"></param>
    ''' <param name="sReportID"></param>
    ''' <param name="objReportSelInfo"></param>
    Private Sub SetContainersDetails(ByVal sTaskName As String, ByVal sReportID As String, ByRef objReportSelInfo As ARKADManager60.BuiltinSecurityReportSelInfo)
        ' Reads every container row of the task into three arrays that share indices: for row k,
        ' ContainerDN, ContainerLevel and IncludeSubContainers each hold {k, value}. With no rows,
        ' the three properties keep their previous values.
        Dim k As Short
        Dim cn As Object = Nothing
        Dim ContainerDNList As Object
        Dim ContainerLevelList As Object
        Dim IncludeSubContainersList As Object
        Dim rs As Object = Nothing
        Dim exc As Exception

        Try

            If OpenConnection(cn, CurrentPath("ARKADSettings.src", True)) = True Then

                ' Open the container definitions records from the tblBRSecurityRptADContainerList table
                If OpenRecordSet(rs, "Select * From tblBRSecurityRptADContainerList WHERE [Task Name]=" & Quotes(sTaskName), cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then

                    ' Read the container definitions from table.
                    If Not rs.EOF Then
                        k = 0
                        ' The client-side cursor gives the exact row count used to size all three
                        ' arrays alike.
                        ReDim ContainerDNList(rs.RecordCount - 1)
                        ReDim IncludeSubContainersList(rs.RecordCount - 1)
                        ReDim ContainerLevelList(rs.RecordCount - 1)

                        Do While Not rs.EOF
                            ' Values are copied as stored, with no conversion or Null handling.
                            ContainerDNList(k) = New Object() {k, rs("Container DN").value}
                            ContainerLevelList(k) = New Object() {k, rs("Container Level").value}
                            'modifying for Inserting as boolean format rather than 0,1.
                            IncludeSubContainersList(k) = New Object() {k, rs("Include SubContainers").value}
                            ' This structure will directly update the values to class property   
                            k += CShort(1)
                            rs.MoveNext()
                        Loop
                        objReportSelInfo.ContainerDN = ContainerDNList
                        objReportSelInfo.ContainerLevel = ContainerLevelList
                        objReportSelInfo.IncludeSubContainers = IncludeSubContainersList

                    End If
                    Call CloseRecordset(rs, True)
                End If

                Call CloseConnection(cn)

            End If

        Catch exc

            If Not (rs Is Nothing) Then
                Call CloseRecordset(rs, True)
            End If
            If Not (cn Is Nothing) Then
                Call CloseConnection(cn)
            End If
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "SetContainersDetails", "")

        Finally
            cn = Nothing
            rs = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Lists the Report Database Path Name values of the tblReportInfo rows in the database at
    ''' strPermissionsReportHdrDBName that match domain, host and report name, as {index, path}
    ''' pairs. The output is reset to Nothing first, so with no rows it stays Nothing and the
    ''' function returns False; it returns True only when at least one row was read.
    ''' </summary>
    Public Function GetPermissionsReportDatabaseList(ByVal strReportID As String, ByVal strDomainName As String, ByVal strHostName As String, ByVal strPermissionsReportHdrDBName As String, ByRef varDatabasePathNameList As Object) As Boolean
        Dim ilIndex As Short
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim exc As Exception
        Dim sSQL As String
        Try
            If Not IsNothing(varDatabasePathNameList) Then
                varDatabasePathNameList = Nothing
            End If
            If OpenConnection(cn, strPermissionsReportHdrDBName) Then
                sSQL = "SELECT * FROM [tblReportInfo] WHERE [Domain Name] = " & Quotes(strDomainName) & " AND [Host Name] = " & Quotes(strHostName) & " AND [Report Name] = " & Quotes(strReportID)
                If OpenRecordSet(rs, sSQL, cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                    If Not rs.EOF Then
                        ' The array is sized from the client-side cursor's RecordCount before the
                        ' loop.
                        varDatabasePathNameList = New Object(rs.RecordCount - 1) {}
                        ilIndex = 0
                        Do While Not rs.EOF
                            varDatabasePathNameList(ilIndex) = New Object() {ilIndex, CStr(rs("Report Database Path Name").Value)}
                            ilIndex = CShort(ilIndex + 1)
                            rs.MoveNext()
                        Loop
                        ' Set only on the path where rows were found; other paths keep the default
                        ' False.
                        GetPermissionsReportDatabaseList = True
                    End If
                    Call CloseRecordset(rs, True)
                End If
                Call CloseConnection(cn)
            End If
        Catch exc
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "GetPermissionsReportDatabaseList", "")
            GetPermissionsReportDatabaseList = False
        Finally
            If Not (rs Is Nothing) Then
                Call CloseRecordset(rs, True)
            End If
            If Not (cn Is Nothing) Then
                Call CloseConnection(cn)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Load Permission Report Data
    ''' </summary>
    ''' <param name="strReportDisplayName"></param>
    ''' <param name="objSourceGrid"></param>
    ''' <param name="varReportDatabaseList"></param>
    ''' <param name="varReportSqlQuery"></param>
    ''' <returns></returns>
    Public Function LoadPermissionsReportData(ByRef strReportDisplayName As String, ByRef objSourceGrid As DataGridView, ByRef varReportDatabaseList As Object, ByRef varReportSqlQuery As Object) As Boolean
        ' Loads report data into a grid while screen updates of its form are held back:
        ' LockWindowUpdate locks the form's window, the loader fills the grid from the database
        ' list and query, and Finally always unlocks with 0, resets the cursor and left-aligns the
        ' column headers. A Nothing grid returns False.
        Dim objLocalReportData As ReportDataLoader
        Dim exc As Exception
        Try
            If Not objSourceGrid Is Nothing Then
                objSourceGrid.Parent.Refresh()
                ' The grid's parent is refreshed first, so it paints once before updates are
                ' locked.
                Call LockWindowUpdate(objSourceGrid.FindForm.Handle.ToInt32())
                objLocalReportData = New ReportDataLoader
                Cursor.Current = Cursors.WaitCursor
                'Load the report data into the ReportGrid Data Grid
                LoadPermissionsReportData = objLocalReportData.LoadReportData(objSourceGrid, varReportDatabaseList, varReportSqlQuery, strReportDisplayName)
            End If
        Catch exc
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "LoadPermissionsReportData", "")
            LoadPermissionsReportData = False
        Finally
            objLocalReportData = Nothing
            If Not (objSourceGrid Is Nothing) Then
                objSourceGrid.ColumnHeadersDefaultCellStyle.Alignment = Windows.Forms.DataGridViewContentAlignment.TopLeft

            End If
            Cursor.Current = Cursors.Default
            Call LockWindowUpdate(0)
        End Try

    End Function


    ''' <summary>
    ''' Read Export Settings
    ''' </summary>
    ''' <param name="TaskName"></param>
    ''' <param name="objTaskInfo"></param>
    Private Sub GetTaskExportSettings(ByVal TaskName As String, ByRef objTaskInfo As ScheduleTaskInfo)
        ' Copies the tblExportSettings row of the task into objTaskInfo: export flag, path,
        ' format, printer, timestamp folder and, when e-mail is on, the mail settings. With no row
        ' the object keeps its current values; errors are logged, and Finally closes what is still
        ' open.
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim sSQL As String

        Try

            ' Open the export settings of the task
            If OpenConnection(cn, CurrentPath("ARKADSettings.src", True)) = True Then
                sSQL = "Select * from tblExportSettings Where [Task Name] = " & Quotes(TaskName)
                If OpenRecordSet(rs, sSQL, cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                    If Not rs.EOF Then
                        With objTaskInfo
                            ' Get the  Settings of the service
                            ' In existing table the values for to set false
                            If Not CBool(CStr(rs("Export").Value)) Then
                                ' The Export column is converted through text, so stored True or
                                ' False and numeric values both work; a Null value throws and is
                                ' logged by the handler.
                                .ExportReports = False
                            Else
                                .ExportReports = True
                            End If
                            .ExportPath = ValueOrDefault(rs("Export Path").Value, "")
                            .ExportFormat = ValueOrDefault(rs("Export Format").Value, "")
                            .PrinterName = ValueOrDefault(rs("Printer").Value, String.Empty)
                            ' Timestamp folders are used only when the column text is exactly
                            ' "Yes".
                            If ValueOrDefault(rs("Create time stamp folder").Value, "") = "Yes" Then
                                .ExportToTimeStampFolder = True
                            Else
                                .ExportToTimeStampFolder = False
                            End If

                            ' Zero turns e-mail off, and the mail fields below are then left
                            ' unchanged.
                            If rs("E-mail").Value = 0 Then
                                .EmailReport = False
                            Else
                                .EmailReport = True
                                .EMailAttachFormat = ValueOrDefault(rs("E-mail Format").Value, "")
                                .EMailToAddress = ValueOrDefault(rs("To Address").Value, "")
                                .EMailFromAddress = ValueOrDefault(rs("From Address").Value, "")
                                .EMailSubjectText = ValueOrDefault(rs("Mail Subject").Value, "")
                                .EMailBodyText = ValueOrDefault(rs("Mail Body Text").Value, "")
                                .SMTPServerName = ValueOrDefault(rs("SMTP Server").Value, "")
                                ' The compression flag is assigned from the column value, with an
                                ' empty string as the default.
                                .EMailCanCompress = ValueOrDefault(rs("Is Zip Format").Value, "")
                            End If

                        End With
                    End If
                    Call CloseRecordset(rs, True)
                End If
                Call CloseConnection(cn)
            End If

        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "GetTaskExportSettings", "")
        Finally
            If Not rs Is Nothing Then
                Call CloseRecordset(rs, True)
            End If
            If Not cn Is Nothing Then
                Call CloseConnection(cn)
            End If

        End Try
    End Sub
    ''' <summary>
    ''' Read DC host name
    ''' </summary>
    ''' <param name="TaskName"></param>
    ''' <param name="objTaskInfo"></param>
    Private Sub GetTasksHostsInfo(ByVal TaskName As String, ByRef objTaskInfo As ScheduleTaskInfo)
        ' Reads domain, host and user from the task's first tblScheduledHosts row, then the user's
        ' password from the saved profile. A user without a password is cleared, so the exporters,
        ' which test the password, pass empty credentials.
        Dim ActiveConnection As Object = Nothing
        Dim objHostRecordSet As Object = Nothing
        Dim sSQL As String

        Try
            If OpenConnection(ActiveConnection, CurrentPath("ARKADSettings.src", True)) = True Then
                ' Only the first host row is used.
                sSQL = "Select [Domain Name], [Host Name],[User Name] from tblScheduledHosts Where [Task Name] = " & Quotes(TaskName)
                If OpenRecordSet(objHostRecordSet, sSQL, ActiveConnection, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                    If Not objHostRecordSet.EOF Then
                        With objTaskInfo
                            .DomainName = ValueOrDefault(CStr(objHostRecordSet("Domain Name").Value), "")
                            .DomainControllerName = ValueOrDefault(CStr(objHostRecordSet("Host Name").Value), "")
                            .UserName = ValueOrDefault(CStr(objHostRecordSet("User Name").value), "")
                        End With
                        ' An empty password means no credential was found; the user name is then
                        ' emptied as well.
                        objTaskInfo.Password = GetPasswordForProfile(objTaskInfo.UserName)
                        If String.IsNullOrEmpty(objTaskInfo.Password) Then
                            objTaskInfo.UserName = String.Empty
                        End If
                    End If
                    Call CloseRecordset(objHostRecordSet, True)
                End If
                Call CloseConnection(ActiveConnection)
            End If
        Catch oExecutionHostException As System.ExecutionEngineException
            'ignore the exception and continue with the next task name
            WriteToLog(Err.Number, oExecutionHostException.Message, "SCHEDULE", "GetTasksHostsInfo", "")
        Finally
            If Not (objHostRecordSet Is Nothing) Then
                Call CloseRecordset(objHostRecordSet, True)
            End If
            If Not (ActiveConnection Is Nothing) Then
                Call CloseConnection(ActiveConnection)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Get Password For Profile
    ''' </summary>
    ''' <param name="strLoginUser"></param>
    ''' <returns></returns>
    Private Function GetPasswordForProfile(ByVal strLoginUser As String) As String
        Dim strPassword As String
        ' The default credentials are cast only to give both variables an initial value; the
        ' result comes from the saved profile below.
        Dim ncred As System.Net.ICredentials = System.Net.CredentialCache.DefaultCredentials
        Dim nCred_new As System.Net.NetworkCredential = CType(ncred, System.Net.NetworkCredential)
        strPassword = String.Empty
        Try

            ' Any failure to read the profile, including the cast, is logged and yields an empty
            ' password.
            ncred = ProfileManagerBase.GetNetworkCredential(strLoginUser)
            nCred_new = CType(ncred, System.Net.NetworkCredential)
            strPassword = nCred_new.Password

        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "GetPasswordForProfile", "")
        End Try

        Return strPassword

    End Function

    ''' <summary>
    ''' Form Un Load
    ''' </summary>
    ''' <param name="eventSender"></param>
    ''' <param name="eventArgs"></param>
    Private Sub ScheduleReportForm_FormClosed(ByVal eventSender As Object, ByVal eventArgs As FormClosedEventArgs) Handles Me.FormClosed

        ' Releases the task settings when the form closes.
        objTaskInfo = Nothing

    End Sub

    ''' <summary>
    ''' Displays the Status of the export
    ''' </summary>
    ''' <param name="strDescription"></param>
    Private Sub SetDescription(ByVal strDescription As String)
        ' Shows a progress message; the explicit Refresh is needed because the work runs on the UI
        ' thread and would otherwise delay painting until the run ends.
        LblStatus.Text = strDescription
        Me.LblStatus.Refresh()
    End Sub

    ''' <summary>
    ''' Retrieve the report type from Export Tab
    ''' </summary>
    ''' <param name="TaskName"></param>
    ''' <returns></returns>
    Private Function GetReportTypeForTask(ByVal TaskName As String) As ReportTypeEnum
        ' Reads the task's report type from tblScheduleMain; the value is converted through text
        ' to an integer, for example "3" gives 3.
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim udtReportType As ReportTypeEnum


        Try
            ' -1 is the not-found value; it stays when the connection or recordset fails to open
            ' or no row exists, and it is set again on error.
            udtReportType = -1
            ' Open the Report Category and Reports Selected from SQLSvr table
            If OpenConnection(cn, CurrentPath("ARKADSettings.src", True)) = True Then
                If OpenRecordSet(rs, "SELECT [Report Type] FROM tblScheduleMain WHERE [Task Name] = " & Quotes(TaskName), cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseServer) Then
                    If Not rs.EOF Then
                        udtReportType = CType(CInt(CStr(rs("Report Type").Value)), ReportTypeEnum)
                    End If
                    Call CloseRecordset(rs, True)
                End If
                Call CloseConnection(cn)
            End If

        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "GetReportTypeForTask", "")
            udtReportType = -1
        Finally
            ' The return value is set in Finally, so every path, including the error path, returns
            ' the current value.
            GetReportTypeForTask = udtReportType
            If Not (rs Is Nothing) Then
                Call CloseRecordset(rs, True)
            End If
            If Not (cn Is Nothing) Then
                Call CloseConnection(cn)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Retrieve Builtin Report Type For Task
    ''' </summary>
    ''' <param name="strTaskName"></param>
    ''' <returns></returns>
    Private Function GetBuiltinReportTypeTaskName(ByVal strTaskName As String) As BuiltinReportKind
        ' Looks only at the first tblScheduledReports row of the task: object name
        ' BuiltinSecurityReports gives the security kind, any other name the object kind, and no
        ' rows or an error give Unknown.
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim sSQL As String

        Try
            GetBuiltinReportTypeTaskName = BuiltinReportKind.BuiltinReportTypeUnknown
            sSQL = "Select [Object Name] From tblScheduledReports WHERE [Task Name]=" & Quotes(strTaskName)
            If OpenConnection(cn, CurrentPath("ARKADSettings.src", True)) = True Then
                If OpenRecordSet(rs, sSQL, cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseServer) Then
                    Do While (Not rs.EOF)
                        If rs("Object Name").value = "BuiltinSecurityReports" Then
                            GetBuiltinReportTypeTaskName = BuiltinReportKind.BuiltinReportTypeSecurity
                        Else
                            GetBuiltinReportTypeTaskName = BuiltinReportKind.BuiltinReportTypeObject
                        End If
                        ' Exit Do stops after the first row, so later rows do not affect the
                        ' result.
                        Exit Do
                    Loop
                    Call CloseRecordset(rs, True)
                End If
                Call CloseConnection(cn)
            End If
        Catch exc As Exception
            If Not (rs Is Nothing) Then
                Call CloseRecordset(rs, True)
            End If
            If Not (cn Is Nothing) Then
                Call CloseConnection(cn)
            End If
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "GetBuiltinReportTypeForTask", "")
            GetBuiltinReportTypeTaskName = BuiltinReportKind.BuiltinReportTypeUnknown
        Finally
            cn = Nothing
            rs = Nothing
        End Try
    End Function

    ''' <summary>
    ''' this will collect the data and update the report record in database
    ''' </summary>
    ''' <param name="ADObjectName"></param>
    ''' <param name="ReportName"></param>
    ''' <param name="ReportID"></param>
    ''' <param name="udtReportType"></param>
    ''' <param name="ReportFolder"></param>
    ''' <param name="sHostName"></param>
    ''' <param name="sDomainName"></param>
    ''' <param name="sUserName"></param>
    ''' <param name="sPwd"></param>
    ''' <param name="blnDomainSelected"></param>
    ''' <returns></returns>
    Private Function CollectData(ByVal ADObjectName As String, ByVal ReportName As String, ByVal ReportID As String, ByVal udtReportType As ReportTypeEnum, ByVal ReportFolder As String, ByVal sHostName As String, ByVal sDomainName As String, ByVal sUserName As String, ByVal sPwd As String, Optional ByVal blnDomainSelected As Boolean = True) As Boolean
    End Function

    ''' <summary>
    ''' Get the selected report index
    ''' </summary>
    ''' <param name="strTaskName"></param>
    ''' <param name="strADObjectName"></param>
    ''' <param name="CndbFileName"></param>
    ''' <param name="strReportidValue"></param>
    ''' <returns></returns>
    Private Function GetSelectedReportIndex(ByVal strTaskName As String, ByVal strADObjectName As String, ByVal CndbFileName As String, ByRef strReportidValue As Object) As Boolean
        ' Reads the distinct Report Index values of the task and object from
        ' tblBuiltinReportSettings in the given database into {index, value} pairs. It returns
        ' True whenever no exception occurs, including when the connection does not open.
        Dim m As Short
        Dim cn As Object = Nothing
        Dim rs As Object = Nothing
        Dim sSQL As String
        Try
            'Get all report records of the object
            sSQL = "SELECT Distinct [Report Index] FROM [tblBuiltinReportSettings] Where [Task Name] = " & Quotes(strTaskName) & " and [Object Name] = " & Quotes(strADObjectName)

            If OpenConnection(cn, CndbFileName) Then
                If OpenRecordSet(rs, sSQL, cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                    ' An empty result sizes the array with upper bound -1, which gives an array
                    ' with no elements.
                    ReDim strReportidValue(rs.RecordCount - 1)
                    m = 0
                    While Not rs.EOF
                        strReportidValue(m) = New Object() {m, rs("Report Index").value}
                        m = CShort(m + 1)
                        rs.MoveNext()
                    End While
                    Call CloseRecordset(rs, True)
                End If
                Call CloseConnection(cn)
            End If
            GetSelectedReportIndex = True


        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "GetSelectedReportIndex", "")
            GetSelectedReportIndex = False
        Finally
            If Not (rs Is Nothing) Then
                Call CloseRecordset(rs, True)
            End If

            If Not (cn Is Nothing) Then
                Call CloseConnection(cn)
            End If
        End Try
    End Function

    ''' <summary>
    ''' 'This function will update the parameterValue table for scheduled literal AD query 
    ''' </summary>
    ''' <param name="strTaskName"></param>
    ''' <param name="strADObjectName"></param>
    ''' <param name="strReportId"></param>
    ''' <param name="CndbFileName"></param>
    ''' <param name="strInsightDBName"></param>
    ''' <returns></returns>
    Private Function InsertInto_InsightParameterTable(ByVal strTaskName As String, ByVal strADObjectName As String, ByVal strReportId As String, ByVal CndbFileName As String, ByVal strInsightDBName As String) As Boolean
        ' For each tblBuiltinReportSettings row of the task, object and report, a connection is
        ' opened to the second database and the matching tblInsightParameters row is updated with
        ' the stored parameter value; the connection is closed again for each row.
        Dim cn As Object = Nothing
        Dim ActivCon As Object = Nothing
        Dim rs As Object = Nothing
        Dim rs2 As Object = Nothing
        Dim sSQL As String
        Try
            'Get all report records of the object
            sSQL = "SELECT [Parameter value], [parameter Type],[Parameter Name] FROM [tblBuiltinReportSettings] Where [Task Name] = " & Quotes(strTaskName) & " and [Object Name] = " & Quotes(strADObjectName) & " and [Report ID] = " & Quotes(strReportId)

            If OpenConnection(cn, CndbFileName) Then
                If OpenRecordSet(rs, sSQL, cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient) Then
                    While Not rs.EOF
                        If OpenConnection(ActivCon, strInsightDBName) Then
                            ' Value and name are quoted; Parameter Type is inserted without
                            ' quotes, as a number.
                            ActivCon.Execute("Update [tblInsightParameters] SET [Parameter Value] = " & Quotes(CStr(rs("Parameter Value").value)) & " Where [Report ID] = " & Quotes(strReportId) & " AND [Parameter Name] = " & Quotes(CStr(rs("Parameter Name").Value)) & " AND [Parameter Type] = " & rs("Parameter Type").Value)
                            InsertInto_InsightParameterTable = True
                            Call CloseConnection(ActivCon)

                        End If
                        rs.movenext()
                    End While
                    Call CloseRecordset(rs, True)
                End If
                Call CloseConnection(cn)
            End If
            ' Set True after the loop whether or not any row was updated.
            InsertInto_InsightParameterTable = True


        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "GetSelectedReportIndex", "")
            InsertInto_InsightParameterTable = False
        Finally
            If Not (rs Is Nothing) Then
                Call CloseRecordset(rs, True)
            End If

            If Not (cn Is Nothing) Then
                Call CloseConnection(cn)
            End If
        End Try
    End Function


    ''' <summary>
    ''' Initialize the report specific configuration and structure information
    ''' </summary>
    ''' <param name="strReportIDClassName"></param>
    ''' <returns></returns>
    Public Function CreateAppropriteClassObject(ByRef strReportIDClassName As String) As Object
        ' Maps a trimmed object-name string to a new collector instance; the comparison is exact
        ' and case-sensitive, and any other name gives Nothing.
        Dim strClassName As String
        Dim objReturnObject As Object = Nothing

        strClassName = Trim(strReportIDClassName)

        If strClassName = "OrganizationalUnit" Then
            objReturnObject = New ARKADManager60.OrganizationalUnit
        ElseIf strClassName = "ComputerAccount" Then
            objReturnObject = New ARKADManager60.ComputerAccount
        ElseIf strClassName = "Domain" Then
            objReturnObject = New ARKADManager60.Domain
        ElseIf strClassName = "Site" Then
            objReturnObject = New ARKADManager60.Site
        ElseIf strClassName = "User" Then
            objReturnObject = New ARKADManager60.User
        ElseIf strClassName = "Group" Then
            ' Group is the only class built with a constructor argument.
            objReturnObject = New ARKADManager60.Group(False)
        ElseIf strClassName = "Contact" Then
            objReturnObject = New ARKADManager60.Contact
        ElseIf strClassName = "RSoPReport" Then
            objReturnObject = New ARKADManager60.RSoPReport
        ElseIf strClassName = "GroupPolicyObject" Then
            objReturnObject = New ARKADManager60.GroupPolicyObject
        ElseIf strClassName = "WMIFilter" Then
            objReturnObject = New ARKADManager60.WMIFilter
        ElseIf strClassName = "PasswordSettingsObject" Then
            objReturnObject = New ARKADManager60.PasswordSettingsObject
        ElseIf strClassName = "StarterGPO" Then
            objReturnObject = New ARKADManager60.StarterGPO
        ElseIf strClassName = "ForeignSecurityPrincipal" Then
            objReturnObject = New ARKADManager60.ForeignSecurityPrincipal
        ElseIf strClassName = "Server" Then
            objReturnObject = New ARKADManager60.Server
        ElseIf strClassName = "NTDSSite" Then
            objReturnObject = New ARKADManager60.NTDSSite
        ElseIf strClassName = "NTDSServer" Then
            objReturnObject = New ARKADManager60.NTDSServer
        ElseIf strClassName = "LicensingSite" Then
            objReturnObject = New ARKADManager60.LicensingSite

        ElseIf strClassName = "SiteLink" Then
            objReturnObject = New ARKADManager60.SiteLink
        ElseIf strClassName = "SiteLinkBridge" Then
            objReturnObject = New ARKADManager60.SiteLinkBridge
        ElseIf strClassName = "Connection" Then
            objReturnObject = New ARKADManager60.Connection
        ElseIf strClassName = "IntersiteTransport" Then
            objReturnObject = New ARKADManager60.IntersiteTransport

        Else
            objReturnObject = Nothing
        End If
        CreateAppropriteClassObject = objReturnObject

    End Function

    ''' <summary>
    ''' Save Permission Data In MDB For Report Viwer
    ''' </summary>
    ''' <param name="objGrid"></param>
    ''' <param name="strDOmainName"></param>
    ''' <param name="strHostName"></param>
    ''' <returns></returns>
    Public Function SavePermissionDataInMDBForReportViwer(ByVal objGrid As DataGridView, Optional ByVal strDOmainName As String = "", Optional ByVal strHostName As String = "") As Boolean
        ' Rebuilds TempPermissionForPrint.ark in the data folder with a fixed tblPermissions table
        ' and copies every grid row into it, with domain and host name added to each row. The
        ' grid's header texts are used as the field names, so they must match the table's other
        ' columns.
        Dim i, j As Integer
        Dim cn As Object = Nothing
        Dim CnString As Object
        Dim rs As Object = Nothing
        Dim strField As String
        Dim tblTitle As String
        Dim strMDbPath As String
        strMDbPath = CurrentPath("TempPermissionForPrint.ark", True)
        SavePermissionDataInMDBForReportViwer = False
        Try
            ' Any earlier temporary file is deleted, so the table is created in a new database
            ' each time.
            If Len(Dir$(strMDbPath, FileAttribute.Normal)) Then Kill(strMDbPath)
            ' The header names come back unbracketed and comma-joined; they are split on commas
            ' and trimmed per column below.
            strField = Me.GetColumnsNamesPermission(objGrid, True)
            CnString = strField.Split(","c)
            ' DomainName holds at most 25 characters and Inherited 6, so longer values fail the
            ' row's Update.
            tblTitle = "Create table [tblPermissions] ([DomainName] Text(25), [HostName] Text(255),[Object Name] Text(255), " _
              & " [Object Type] Text(255),[Fully qualified domain name of object] Text(255), [Owner] Text(255),[Name] Text(255), [Type] Text(25), [Permissions] Text(255), " _
              & "[Inherited] Text(6), [Apply To] Text(50))"
            If CreateMDB(strMDbPath) Then
                If OpenConnection(cn, strMDbPath) Then
                    cn.execute(tblTitle, , CShort(128))
                    ' The WHERE 1=2 condition opens an empty recordset that is only used to add
                    ' rows.
                    If OpenRecordSet(rs, "SELECT * FROM [tblPermissions] WHERE 1=2", cn, CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockOptimistic, CursorLocationEnum.adUseServer) Then

                        For i = 0 To objGrid.RowCount - 1
                            Err.Clear()
                            rs.AddNew()
                            rs("DomainName") = strDOmainName
                            rs("HostName") = strHostName
                            For j = 0 To objGrid.ColumnCount - 1
                                rs(Trim(CnString(j))) = objGrid.Rows(i).Cells(j).Value
                            Next
                            rs.Update()
                            ' A failed row is logged and ends the copy loop.
                            If Err.Number Then
                                SavePermissionDataInMDBForReportViwer = False
                                WriteToLog(Err.Number, Err.Description, "SCHEDULE", "SaveInsightDataInMDBForReportViwer", "")
                                Exit For
                            End If
                        Next
                        SavePermissionDataInMDBForReportViwer = True
                        Call CloseRecordset(rs, True)
                    End If
                    Call CloseConnection(cn)

                End If
            End If
        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "frmInsightReports", "SavePermissionDataInMDBForReportViwer", "")
            SavePermissionDataInMDBForReportViwer = False
        Finally
            If Not (rs Is Nothing) Then
                Call CloseRecordset(rs, True)
            End If
            If Not (cn Is Nothing) Then
                Call CloseConnection(cn)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Retrieve Column Names
    ''' </summary>
    ''' <param name="objGrid"></param>
    ''' <param name="SkipFirstcolumn"></param>
    ''' <returns></returns>
    Private Function GetColumnsNamesPermission(ByRef objGrid As Object, Optional ByVal SkipFirstcolumn As Boolean = False) As String
        ' Joins the grid's column header texts with commas; the flag only decides bracketing, and
        ' every column, including the first, is listed. For headers Name and Type, False gives
        ' "[Name],[Type]" and True gives "Name,Type".
        Dim strLoop As Short
        GetColumnsNamesPermission = String.Empty
        Dim strTempString As String = String.Empty
        ' A grid without columns gives an empty string.
        If objGrid.ColumnCount > 0 Then
            If Not SkipFirstcolumn Then
                strTempString = strTempString & "[" & objGrid.Columns(0).HeaderText & "]"
                For strLoop = 1 To objGrid.ColumnCount - 1
                    strTempString = strTempString & "," & "[" & objGrid.Columns(strLoop).HeaderText & "]"
                Next
            Else
                strTempString = strTempString & objGrid.Columns(0).HeaderText
                For strLoop = 1 To objGrid.ColumnCount - 1
                    strTempString = strTempString & "," & objGrid.Columns(strLoop).HeaderText
                Next strLoop
            End If
        End If
        GetColumnsNamesPermission = strTempString

    End Function

    ''' <summary>
    ''' Exports Report Info
    ''' </summary>
    ''' <param name="objTaskInfo"></param>
    ''' <param name="ExportPath"></param>
    ''' <param name="ReportName"></param>
    ''' <param name="ReportSource"></param>
    ''' <param name="objGrd"></param>
    Public Sub ExportReportInfo(ByVal objTaskInfo As ScheduleTaskInfo, ByVal ExportPath As String, ByVal ReportName As String, ByVal ReportSource As String, ByRef objGrd As DataGridView)
    End Sub

    ''' <summary>
    ''' Export Report and EmailReport
    ''' </summary>
    ''' <param name="objTaskInfo"></param>
    ''' <param name="ExportPath"></param>
    ''' <param name="MDBFileName"></param>
    ''' <param name="strExportQuery"></param>
    ''' <param name="ReportName"></param>
    ''' <param name="ReportSource"></param>
    Public Sub ExportReportDetails(ByVal objTaskInfo As ScheduleTaskInfo, ByVal ExportPath As String, ByVal MDBFileName As String, ByVal strExportQuery As String, ByVal ReportName As String, ByVal ReportSource As String)
        ' Exports one report database with the given query and, when the task mails reports, sends
        ' it by e-mail. A Nothing query skips both; any exception is logged by the outer handler,
        ' so the caller's loop goes on with the next row.
        Dim columnCount As Integer = 0
        Dim objCustomerDetail As Object = Nothing
        Dim objExporter As Pelvera.ReportServices.ScheduleExporter = Nothing
        Dim objReportDetails As Dictionary(Of String, String) = Nothing
        Dim sProductVersion As String = ""
        Try

            Cursor.Current = Cursors.WaitCursor
            If strExportQuery IsNot Nothing Then
                If Not String.IsNullOrEmpty(strExportQuery) Then
                    ' The check is case-sensitive: a query that uses [Object Name] and has no
                    ' "ORDER BY" gets one appended, so "SELECT [Object Name], X FROM T" becomes
                    ' "SELECT [Object Name], X FROM T ORDER BY [Object Name]".
                    If Not strExportQuery.Contains("ORDER BY") AndAlso strExportQuery.Contains("[Object Name]") Then
                        strExportQuery = strExportQuery & Space(1) & "ORDER BY [Object Name]"
                    End If
                End If

                columnCount = FindColumnCountforMDB(MDBFileName, strExportQuery)
                sProductVersion = objTaskInfo.ExportFormat

                ' The report headers keep the original report name; the characters are replaced
                ' only afterwards, in the name used for files.
                objReportDetails = New Dictionary(Of String, String)
                With objReportDetails
                    .Add("Report Name", ReportName)
                    .Add("Source", ReportSource)
                End With

                'TFS902
                '-------------------------------------------------------
                ReportName = ReportName.Replace(":", "-")
                ' Colon, slash and equals sign each become a hyphen in the name; for example,
                ' "Users: A/B" becomes "Users- A-B".
                ReportName = ReportName.Replace("/", "-")
                ReportName = ReportName.Replace("=", "-")
                '------------------------------------------------------------

                Dim sTotalNoUnit As Long
                ' "Unlimited" in any casing gives -1; other text must parse as a number, and a
                ' failure there is caught by the outer handler, so neither export nor mail
                ' happens.
                If String.Equals(gstrTotalNumberOfUnits, "Unlimited", StringComparison.InvariantCultureIgnoreCase) Then
                    sTotalNoUnit = -1
                Else
                    sTotalNoUnit = CLng(gstrTotalNumberOfUnits)
                End If

                If objTaskInfo.ExportReports = True Then
                    ' The run time is formatted with the invariant culture; export only goes ahead
                    ' if objCustomerDetail is non-Nothing after this constructor call.
                    objExporter = New Pelvera.ReportServices.ScheduleExporter("ARK for Active Directory", "ARKAD", "9.0", ExportPath, CurrentPath("ARKADErrorLog.Log", True), gblnIsEvalVersion, ReportName, System.DateTime.Now.ToString(System.Globalization.CultureInfo.InvariantCulture), sProductVersion, objCustomerDetail, objReportDetails, sTotalNoUnit, 0, gstrLicenseType)
                    Try
                        ' Export of the database, then EndCustomExportprocess closes the export
                        ' for this report.
                        If Not (objCustomerDetail Is Nothing) Then
                            SetDescription("Expoting " + ReportName + " report...")
                            objExporter.ScheduleReportExportMDB(objCustomerDetail, MDBFileName, strExportQuery, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "")
                            objExporter.EndCustomExportprocess(objCustomerDetail, "") ' To close the excel sheer. 
                        End If
                    Catch exc As Exception
                        ' This inner handler keeps an export failure from stopping the e-mail step
                        ' below.
                        WriteToLog(Err.Number, "Error Occurred in exporting the report:" + ReportName & vbTab & exc.Message, "SCHEDULE", "ExportReportInfo", "")
                    End Try
                End If



                If objTaskInfo.EmailReport = True Then
                    Dim strSMTPServer As String = objTaskInfo.SMTPServerName
                    Dim strZipFilePAth As String = ""
                    Dim AttachedFilePath As String = ""
                    Dim strEmailReportStatus As String = ""
                    'Email Report
                    SetDescription("E-mailing " & ReportName & " report...")
                    ' Mail needs an SMTP server name; with none, the failure is only logged.
                    If strSMTPServer <> vbNullString Then
                        With objTaskInfo
                            ' The zip path is empty here; the row count passed is taken from the
                            ' form's ReportGrid.
                            SendEmailReportDetails(ReportName, .EMailFromAddress, .EMailToAddress, .EMailSubjectText, .EMailBodyText, .EMailAttachFormat, .SMTPServerName, strZipFilePAth, .EMailCanCompress, ReportSource, strExportQuery, MDBFileName, "", ReportGrid.Rows.Count)
                        End With
                    Else
                        WriteToLog(Err.Number, "Send E-mail failed: SMTP Server is empty", "SCHEDULE", "ExportReportInfo", "")
                    End If

                End If

            End If
            ' The cursor is reset on the success path only.
            Cursor.Current = Cursors.Default
        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "ExporttheReport", "")
        Finally
            If Not objExporter Is Nothing Then
                objExporter = Nothing
            End If

            If Not objCustomerDetail Is Nothing Then
                objCustomerDetail = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Export Report And Emailreport
    ''' </summary>
    ''' <param name="objTaskInfo"></param>
    ''' <param name="ExportPath"></param>
    ''' <param name="LstMDBFiles"></param>
    ''' <param name="strExportQuery"></param>
    ''' <param name="ReportName"></param>
    ''' <param name="ReportSource"></param>
    Public Sub ExportReportDetailsEx(ByVal objTaskInfo As ScheduleTaskInfo, ByVal ExportPath As String, ByVal LstMDBFiles As List(Of String), ByVal strExportQuery As String, ByVal ReportName As String, ByVal ReportSource As String)
        ' Same steps as ExportReportDetails, but for a list of databases: all of them are exported
        ' with one query through a single exporter, which is ended once after the loop, and the
        ' list is handed to SendEmailReportDetailsEx.
        Dim columnCount As Integer = 0
        Dim objCustomerDetail As Object = Nothing
        Dim objExporter As Pelvera.ReportServices.ScheduleExporter = Nothing
        Dim objReportDetails As Dictionary(Of String, String) = Nothing
        Dim sProductVersion As String = ""
        Dim varGPO As String
        Try

            Cursor.Current = Cursors.WaitCursor

            If Not strExportQuery Is Nothing Then
                If Not String.IsNullOrEmpty(strExportQuery) Then
                    If Not strExportQuery.Contains("ORDER BY") AndAlso strExportQuery.Contains("[Object Name]") Then
                        strExportQuery = strExportQuery & Space(1) & "ORDER BY [Object Name]"
                    End If
                End If

                ' Runs the column count for each database in turn; a database that cannot be
                ' opened or queried is logged inside FindColumnCountforMDB.
                For Each varGPO In LstMDBFiles
                    columnCount = FindColumnCountforMDB(varGPO, strExportQuery)
                Next

                sProductVersion = objTaskInfo.ExportFormat

                objReportDetails = New Dictionary(Of String, String)
                With objReportDetails
                    .Add("Report Name", ReportName)
                    .Add("Source", ReportSource)
                End With

                'TFS902
                '-------------------------------------------------------
                ReportName = ReportName.Replace(":", "-")
                ReportName = ReportName.Replace("/", "-")
                ReportName = ReportName.Replace("=", "-")
                '------------------------------------------------------------

                Dim sTotalNoUnit As Long
                If String.Equals(gstrTotalNumberOfUnits, "Unlimited", StringComparison.InvariantCultureIgnoreCase) Then
                    sTotalNoUnit = -1
                Else
                    sTotalNoUnit = CLng(gstrTotalNumberOfUnits)
                End If

                If objTaskInfo.ExportReports = True Then
                    objExporter = New Pelvera.ReportServices.ScheduleExporter("ARK for Active Directory", "ARKAD", "9.0", ExportPath, CurrentPath("ARKADErrorLog.Log", True), gblnIsEvalVersion, ReportName, System.DateTime.Now.ToString(System.Globalization.CultureInfo.InvariantCulture), sProductVersion, objCustomerDetail, objReportDetails, sTotalNoUnit, 0, gstrLicenseType)

                    Try
                        If Not (objCustomerDetail Is Nothing) Then

                            SetDescription("Expoting " + ReportName + " report...")
                            ' Every listed database goes through the same exporter and customer
                            ' detail, one after another, in list order.
                            For Each varGPO In LstMDBFiles
                                objExporter.ScheduleReportExportMDB(objCustomerDetail, varGPO, strExportQuery, False, Nothing, "", Nothing, Nothing, Nothing, False, Nothing, "")
                            Next
                            objExporter.EndCustomExportprocess(objCustomerDetail, "") ' To close the excel sheer. 

                        End If
                    Catch exc As Exception
                        WriteToLog(Err.Number, "Error Occurred in exporting the report:" + ReportName & vbTab & exc.Message, "SCHEDULE", "ExportReportInfo", "")
                    End Try

                End If

                If objTaskInfo.EmailReport = True Then
                    Dim strSMTPServer As String = objTaskInfo.SMTPServerName
                    Dim strZipFilePAth As String = ""
                    Dim AttachedFilePath As String = ""
                    Dim strEmailReportStatus As String = ""
                    'Email Report
                    SetDescription("E-mailing " & ReportName & " report...")
                    If strSMTPServer <> vbNullString Then
                        With objTaskInfo
                            ' Mail receives the whole database list, not a single path.
                            SendEmailReportDetailsEx(ReportName, .EMailFromAddress, .EMailToAddress, .EMailSubjectText, .EMailBodyText, .EMailAttachFormat, .SMTPServerName, strZipFilePAth, .EMailCanCompress, ReportSource, strExportQuery, LstMDBFiles, "", ReportGrid.Rows.Count)
                        End With
                    Else
                        WriteToLog(Err.Number, "Send E-mail failed: SMTP Server is empty", "SCHEDULE", "ExportReportInfo", "")
                    End If
                End If
            End If
            Cursor.Current = Cursors.Default
        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "ExportReportDetailsEx", "")
        Finally
            If Not objExporter Is Nothing Then
                objExporter = Nothing
            End If

            If Not objCustomerDetail Is Nothing Then
                objCustomerDetail = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Find column count for MDB
    ''' </summary>
    ''' <param name="MDBFileName"></param>
    ''' <param name="exportQuery"></param>
    ''' <returns></returns>
    Private Function FindColumnCountforMDB(ByVal MDBFileName As String, ByVal exportQuery As String) As Int16
        ' Opens the database with the Jet 4.0 OLE DB provider, runs the query and returns its
        ' number of columns; on any error it logs and returns 0, the function's default.
        Dim objDbConnection As New System.Data.OleDb.OleDbConnection
        Try
            Dim sConnString As String
            Dim objOledCommand As New System.Data.OleDb.OleDbCommand
            Dim iColumnCount As Integer
            Dim objDataReader As System.Data.OleDb.OleDbDataReader
            Dim colNamelst As New List(Of String)

            sConnString = String.Empty
            iColumnCount = 0
            ' The file path goes straight into the connection string.
            sConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & MDBFileName & ";"
            objDbConnection.ConnectionString = sConnString
            objDbConnection.Open()
            objOledCommand.Connection = objDbConnection
            objOledCommand.CommandText = exportQuery
            objOledCommand.CommandType = CommandType.Text
            objDataReader = objOledCommand.ExecuteReader()
            ' FieldCount is known as soon as the reader is open, with no rows read.
            iColumnCount = objDataReader.FieldCount

            objDbConnection.Close()
            Return CShort(iColumnCount)
        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "FindColumnCountforMDB", "")
        Finally
            objDbConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Export array to a file in XLSX format
    ''' </summary>
    ''' <param name="dt"></param>
    ''' <param name="ExportPath"></param>
    ''' <param name="ReportName"></param>
    ''' <param name="IsEval"></param>
    ''' <param name="strErrLogFilePath"></param>
    Private Sub ExportToExcelFileNew(ByVal dt As DataTable, ByVal ExportPath As String, ByVal ReportName As String, ByVal IsEval As Boolean, ByVal strErrLogFilePath As String)
        ' Writes a DataTable to ExportPath\ReportName.XLSX through CustomExcelExport, with report
        ' name and a fixed source header; the evaluation record limit is set from the licensed
        ' unit count. Errors are logged, and no file may result.
        Try
            Dim objReport As New Pelvera.ReportServices.CustomExcelExport
            Pelvera.ReportServices.mGlob.ErrLogFilePath = strErrLogFilePath
            Pelvera.ReportServices.mGlob.EvalCounter = 0
            objReport.Productname = "ARK for Active Directory"
            objReport.productVersion = "9.0"
            ' The upper-case .XLSX extension matches the attachment path built in
            ' CollectAllAzureScheduledReports for the XLSX format.
            objReport.InputFileName = ExportPath & "\" & ReportName & ".XLSX"
            objReport.Reportname = ReportName
            Dim sTotalNoUnit As Long
            ' "Unlimited" gives -1; other text is parsed as a number.
            If String.Equals(gstrTotalNumberOfUnits, "Unlimited", StringComparison.InvariantCultureIgnoreCase) Then
                sTotalNoUnit = -1
            Else
                sTotalNoUnit = CLng(gstrTotalNumberOfUnits)
            End If

            objReport.AddReportHeader("Report Name", ReportName)
            objReport.AddReportHeader("Source", "Azure AD Reports")
            objReport.IsEval = IsEval
            Pelvera.ReportServices.mGlob.LicenseType = Pelvera.ReportServices.mGlob.LicenseType
            ' Worked cases: "Unlimited" sets the record count to -1; "500" sets it to 500 with
            ' IsEval as passed; "0" clears IsEval and sets -1, unless IsEval was True, in which
            ' case the next step sets the count to 0.
            If sTotalNoUnit = 0 Then
                objReport.IsEval = False
                Pelvera.ReportServices.mGlob.EVAL_RECORD_COUNT = -1
            End If
            If IsEval OrElse sTotalNoUnit <> 0 Then
                Pelvera.ReportServices.mGlob.EVAL_RECORD_COUNT = sTotalNoUnit
            End If

            ' Start, append and end must run in this order for a single report file.
            objReport.StartReportProcessing()
            objReport.AppendDataFromDataTable(dt)
            objReport.EndReportProcessing("")
        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "ExportToHTMLFile", "")
        End Try
    End Sub

    ''' <summary>
    ''' SendEmail
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="recipients"></param>
    ''' <param name="subject"></param>
    ''' <param name="body"></param>
    ''' <param name="attachmentFormat"></param>
    ''' <param name="smtpServerName"></param>
    ''' <param name="attachmentPath"></param>
    ''' <param name="IsZipNeeded"></param>
    ''' <param name="ZipfilePathName"></param>
    ''' <param name="ReportStatus"></param>
    ''' <param name="SenderDisplayName"></param>
    ''' <returns></returns>
    Public Function SendEmail(ByVal sender As String, ByVal recipients As String, ByVal subject As String, ByVal body As String, ByVal attachmentFormat As String, ByVal smtpServerName As String, ByVal attachmentPath As String, ByVal IsZipNeeded As Boolean, ByVal ZipfilePathName As String, ByRef ReportStatus As String, ByVal SenderDisplayName As String) As Boolean
        ' Sends one mail through SmtpClient with plain-text and HTML bodies, each followed by a
        ' footer, and one attachment, zipped when requested and the zip succeeds. It returns True
        ' only after Send succeeds; every error is logged and collected into ReportStatus, which
        ' Finally sets on all paths.
        Dim addresses As String = String.Empty
        Dim attachment As Attachment
        Dim smtp As SmtpClient
        Dim bCanZIPAttachment As Boolean
        Dim seperator As Char = ";"c
        Dim strError As String = String.Empty
        Dim mMessage As MailMessage
        Dim strSMTPServer As String = String.Empty
        Dim mailBodyHTML As AlternateView
        Dim mailBodyText As AlternateView
        SendEmail = False
        Try

            ' Create a signature message constructed of two strings:
            ' The first is an HTML message with the product link
            ' The second is a plain text message with the product link
            Dim htmlMsg As String = "<br /><br /><br /><hr color=""#0000ff"" style=""font-size: 12pt; font-family: Times New Roman"" /><span style=""font-size: 10pt; font-family: Tahoma"">This is automatically generated mail from ARK for Active Directory 9.0 Please visit </span><a href=""http://www.reportvendor.example/""><span style=""font-size: 10pt; font-family: Tahoma"">www.reportvendor.example</span></a><span style=""font-size: 10pt; font-family: Tahoma""> for updates and more products.</span>"
            Dim textMsg As String = Environment.NewLine & Environment.NewLine & Environment.NewLine _
            + "This is automatically generated mail from ARK for Active Directory 9.0 Please visit www.reportvendor.example for updates and more products."


            bCanZIPAttachment = False
            ' An empty server name becomes the host name "Default".
            If String.IsNullOrEmpty(smtpServerName) Then
                smtpServerName = "Default"
            End If
            'Collect Valid SMTP Server
            strSMTPServer = smtpServerName
            If Not String.IsNullOrEmpty(strSMTPServer) Then
                mMessage = New MailMessage

                ' Without a display name, the sender address also serves as its own display name.
                If Not String.IsNullOrEmpty(SenderDisplayName) Then
                    mMessage.From = New MailAddress(sender, SenderDisplayName)
                Else
                    mMessage.From = New MailAddress(sender, sender)
                End If

                ' Recipients are separated by ";" and empty pieces are skipped, so
                ' "first;;second;" gives two recipients.
                For Each mailAddress As String In recipients.Split(seperator)
                    If Not String.IsNullOrEmpty(mailAddress) Then
                        mMessage.To.Add(mailAddress)
                    End If
                Next
                mMessage.Subject = subject
                ' The plain view gets the text footer; the HTML view gets the body with line
                ' breaks turned into <br /> and the HTML footer; Body keeps the bare text.
                mailBodyText = AlternateView.CreateAlternateViewFromString(body & textMsg, Nothing, "text/plain")
                ' CRLF pairs are replaced before single LF, so a CRLF gives one break rather than
                ' two.
                Dim htmlStringBody As String = body.Replace(Environment.NewLine, "<br />")
                htmlStringBody = htmlStringBody.Replace(vbLf, "<br />")
                mailBodyHTML = AlternateView.CreateAlternateViewFromString(htmlStringBody & htmlMsg, Nothing, "text/html")
                mMessage.AlternateViews.Add(mailBodyText)
                mMessage.AlternateViews.Add(mailBodyHTML)
                mMessage.Body = body
                ' Zipping is tried only when asked; if it fails, the unzipped file is attached
                ' instead.
                If IsZipNeeded Then
                    bCanZIPAttachment = ZipFilesAndFolders(attachmentPath, ZipfilePathName)
                End If
                If bCanZIPAttachment Then
                    attachment = New Attachment(ZipfilePathName)
                Else
                    ' Attachment throws when the file is missing; the outer handler logs this, and
                    ' no mail is sent.
                    attachment = New Attachment(attachmentPath)
                End If

                mMessage.Attachments.Add(attachment)

                Try

                    ' The server may name its port as "host:port"; otherwise the SMTP port 25.
                    smtp = New SmtpClient(strSMTPServer.Split(":"c)(0))
                    ' A "host:port" value sets the port from the part after the colon; without a
                    ' colon the client's default port is kept.
                    If strSMTPServer.Contains(":") Then smtp.Port = CInt(strSMTPServer.Split(":"c)(1))

                    smtp.Send(mMessage)

                    ' The attachment is released only after a successful send.
                    SendEmail = True
                    smtp = Nothing
                    attachment.Dispose()
                    mMessage.Attachments.Clear()
                Catch SMTPEx As SmtpFailedRecipientsException
                    ' This handler must come before the SmtpException one, because
                    ' SmtpFailedRecipientsException derives from SmtpException and would otherwise
                    ' be caught there.
                    SendEmail = False
                    WriteToLog(Err.Number, strError, "SCHEDULE", "SendEmail - SMTPException", "")
                    strError = "Failed to deliver message to following recipients."

                    ' Each failed recipient is logged and added on its own line to the error text.
                    For i As Integer = 0 To SMTPEx.InnerExceptions.Length - 1
                        WriteToLog(Err.Number, strError, "SCHEDULE", "SendEmail - Failed to deliver message to " + SMTPEx.InnerExceptions(i).FailedRecipient, "")
                        strError = strError + Environment.NewLine + SMTPEx.InnerExceptions(i).FailedRecipient
                    Next
                Catch exc As SmtpException
                    SendEmail = False
                    strError += exc.Message
                    WriteToLog(Err.Number, exc.Message, "SCHEDULE", "SendEmail - SMTPException", "")
                Catch exc As Exception
                    SendEmail = False
                    strError += exc.Message
                    WriteToLog(Err.Number, exc.Message, "SCHEDULE", "SendEmail", "")
                End Try

            Else
                strError += "SMTP Server name is not set."
                WriteToLog(Err.Number, strError, "SCHEDULE", "SendEmail", "SMTP Server name is not set.")
                SendEmail = False
                Exit Function
            End If
        Catch exc As Exception
            SendEmail = False
            strError += exc.Message
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "SendEmail", "")
        Finally
            ' ReportStatus receives the collected error text on every path, and an empty string
            ' when the mail was sent.
            ReportStatus = strError
        End Try

    End Function

    ''' <summary>
    ''' Base folder for zip entry names, shared by ZipFilesAndFolders and AddFilesAndFolders; it is
    ''' set before each item is added and read by every recursive call.
    ''' </summary>
    Dim rootFolder As String
    ''' <summary>
    ''' Zip Files and Folders
    ''' </summary>
    ''' <param name="itemToZip"></param>
    ''' <param name="zipFilePath"></param>
    ''' <returns></returns>
    Public Function ZipFilesAndFolders(ByVal itemToZip As String, ByVal zipFilePath As String) As Boolean
        ' Builds a zip package at zipFilePath from ";"-separated files and folders: an existing
        ' zip is deleted first, because OpenOrCreate would otherwise add to the old package. It
        ' returns True when packaging finishes without an exception; items that do not exist are
        ' skipped.
        Dim seperator As Char = ";"c
        Dim fileInfo As FileInfo
        Dim zip_package As Package
        Dim CanZIPAttachment As Boolean
        ZipFilesAndFolders = False
        Try

            CanZIPAttachment = False
            If Not IsNothing(zipFilePath) AndAlso (zipFilePath <> "") Then

                Try
                    If File.Exists(zipFilePath) Then
                        File.Delete(zipFilePath)
                    End If

                Catch exc As Exception
                    WriteToLog(Err.Number, exc.Message, "SCHEDULE", "ZipFilesAndFolders", "")
                End Try
            End If
            ' Package.Open over the path creates the zip, including the content-types part that
            ' System.IO.Packaging writes.
            zip_package = ZipPackage.Open(zipFilePath, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite)
            For Each fileNames As String In itemToZip.Split(seperator)

                If Directory.Exists(fileNames) Then

                    ' For a folder, entry names are relative to the folder itself, so the folder's
                    ' name does not appear in the zip.
                    rootFolder = fileNames

                    AddFilesAndFolders(fileNames, zip_package)

                ElseIf File.Exists(fileNames) Then

                    fileInfo = New FileInfo(fileNames)

                    ' For a file, the root is its folder, so the entry is the bare file name; for
                    ' example, Out\Users\Users.CSV becomes Users.CSV.
                    rootFolder = fileInfo.Directory.FullName

                    AddFilesAndFolders(fileNames, zip_package)

                End If

            Next
            ' Flush and Close write the package to disk; the success flag is returned through
            ' Finally.
            CanZIPAttachment = True
            zip_package.Flush()
            zip_package.Close()
            zip_package = Nothing

        Catch exc As Exception
            CanZIPAttachment = False
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "ZipFilesAndFolders", "")
        Finally
            ZipFilesAndFolders = CanZIPAttachment
        End Try
    End Function

    ''' <summary>
    ''' Add folders and files
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="zip_package"></param>
    Private Sub AddFilesAndFolders(ByVal path As String, ByVal zip_package As Package)
        Dim relativeFilePath As String = ""
        Try
            ' Adds a file, or every file under a folder recursively, naming each entry by its path
            ' after rootFolder and the separator; for example, with root Out\Rep,
            ' Out\Rep\Sub\a.csv becomes Sub\a.csv.
            If Directory.Exists(path) Then
                If Directory.GetFiles(path).Length > 0 Then
                    For Each filenameWithPath As String In Directory.GetFiles(path)

                        ' The path must start with rootFolder; the extra 1 skips the separator
                        ' after it.
                        relativeFilePath = filenameWithPath.Substring(rootFolder.Length + 1, filenameWithPath.Length - rootFolder.Length - 1)
                        AddFileToZip(relativeFilePath, filenameWithPath, zip_package)

                    Next
                End If
                If Directory.GetDirectories(path).Length > 0 Then
                    For Each subFolder As String In Directory.GetDirectories(path)

                        ' Subfolders keep the same rootFolder, so their entries keep their
                        ' subfolder path.
                        AddFilesAndFolders(subFolder, zip_package)

                    Next
                End If
            ElseIf File.Exists(path) Then

                relativeFilePath = path.Substring(rootFolder.Length + 1, path.Length - rootFolder.Length - 1)

                AddFileToZip(relativeFilePath, path, zip_package)

            End If
        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "AddFilesAndFolder", "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds the File To Zip
    ''' </summary>
    ''' <param name="relativeFilePath"></param>
    ''' <param name="filenameWithPath"></param>
    ''' <param name="zip_package"></param>
    Private Sub AddFileToZip(ByVal relativeFilePath As String, ByVal filenameWithPath As String, ByVal zip_package As Package)
        Dim documentType As String = ""
        Dim relativeFilePath_URL As String = ""
        Try
            ' Spaces become underscores before the part URI is built; for example, "My Report.csv"
            ' becomes "My_Report.csv".
            If relativeFilePath.Contains(" ") Then
                relativeFilePath_URL = relativeFilePath.Replace(" ", "_")
            Else
                relativeFilePath_URL = relativeFilePath
            End If
            ' CreatePartUri turns the relative name into a package part URI with a leading slash.
            Dim zip_packagePartUri As Uri = PackUriHelper.CreatePartUri(New Uri(relativeFilePath_URL, UriKind.Relative))

            ' An entry with the same URI is replaced, so two names that differ only by space
            ' versus underscore end as one part holding the later file.
            If zip_package.PartExists(zip_packagePartUri) Then

                zip_package.DeletePart(zip_packagePartUri)

            End If

            ' The default type stays for .doc, .docx and .ppt, whose Case branches set nothing.
            documentType = "application/zip"

            Select Case System.IO.Path.GetExtension(filenameWithPath).ToLower()
                Case ".xml"

                    documentType = "text/xml"

                Case ".txt"
                    documentType = "text/plain"

                Case ".rtf"
                    documentType = "application/rtf"

                Case ".gif"

                    documentType = "image/gif"

                Case ".jpeg"

                    documentType = "image/jpeg"

                Case ".tiff"

                    documentType = "image/tiff"

                Case ".pdf"

                    documentType = "application/pdf"

                Case ".doc", ".docx"

                Case ".ppt"

                Case ".xls"

                    ' Only .xls reaches this assignment; any extension not listed gets
                    ' octet-stream.
                    documentType = "text/richtext"
                Case Else

                    documentType = "application/octet-stream"

            End Select

            ' Each part is stored with normal compression.
            Dim zip_part As PackagePart = zip_package.CreatePart(zip_packagePartUri, documentType, CompressionOption.Normal)

            Dim bites As Byte() = File.ReadAllBytes(filenameWithPath)

            ' The whole file is read into memory and written to the part in one call.
            zip_part.GetStream().Write(bites, 0, bites.Length)
        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "AddFileToZip", "")
        End Try
    End Sub

End Class
End Namespace
