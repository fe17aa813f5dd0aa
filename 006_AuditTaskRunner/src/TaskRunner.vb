' Runs one scheduled audit task as a form. On load it reads the task name from the first
' command-line argument and stops early if CheckEval returns False; otherwise it starts a
' stopwatch, a display timer and a background worker, and closes itself when the worker completes.
' For task names containing the traffic-logs schedule marker, the worker reads a
' TaskProperties.xml file and starts an AuditDataCollector over roughly the last ten days. For
' other names it reads the task, Recipients and Events XML files, queries three tables of a tenant
' database file through OLE DB, and exports the merged rows to CSV, HTML or XLSX. Steps share
' state through fields: strTaskFolder is set only as a side effect of GetCurrentPath, which
' WriteToLog calls, so a log write must come before any task XML is read. Errors are logged to a
' per-run file and swallowed, so each later step works with whatever state the earlier ones left.
#Region "Imports"

Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports System.Reflection
Imports ARKADCollectionCOM.Support
Imports MelteRio
Imports System.ComponentModel
Imports System.Net
Imports Pelvera.ReportServices

#End Region

#Region "TaskRunner Class"

''' <summary>
''' Field initializers run once when the form is constructed, so strTimeStamp and strStartTime hold
''' the construction moment for the whole run and every default log write of the run lands in the
''' same history folder.
''' </summary>
Public Class TaskRunner
#Region "Constants and Data Members"

    ''' <summary>
    ''' String module name
    ''' </summary>
    ''' <remarks></remarks>
    Private strModName As String = "AuditTaskRunner_TaskRunner"
    ''' <summary>
    ''' Object list
    ''' </summary>
    ''' <remarks></remarks>
    Private objRecipientsList As List(Of String) = New List(Of String)()

    ''' <summary>
    ''' Filled by GetEvents with raw EventName values. Getdatafromdatabase uses only entries that
    ''' split on "/" into exactly two parts, and filters on the second part.
    ''' </summary>
    Private objEventSelected As List(Of String) = New List(Of String)()

    Public Const DB_NAME_SETTINGS_DATABASE As String = "ARKADSettings.src"

    Private objStopwatch As Stopwatch = New Stopwatch()
    ''' <summary>
    ''' Names the per-run TaskHistory subfolder built in GetCurrentPath; the yyyyMMddHHmmss form
    ''' sorts run folders chronologically by name.
    ''' </summary>
    Private strTimeStamp As String = Date.Now.ToString("yyyyMMddHHmmss")
    Private strEndTime As String = String.Empty
    Private taskName As String = String.Empty
    Private strStartTime As String = Date.Now.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
    ''' <summary>
    ''' Empty until GetCurrentPath runs with a non-empty configuration path; Loadxmldetails,
    ''' GetRecipients and GetEvents all build their file paths from it.
    ''' </summary>
    Private strTaskFolder As String = String.Empty
    Private objXmlDetails As XmlDetails = New XmlDetails()
    ''' <summary>
    ''' The database file path is appended directly after "data source =" to form the full
    ''' connection string; GetDataBaseLocation supplies that path.
    ''' </summary>
    Private strConnectionPrefix As String = "Provider = Microsoft.jet.oledb.4.0; data source ="
    Public gblnIsEvalVersion As Boolean
    Public gblnEvalPeriodExpired As Boolean
    Public gLicenseTypeValue As Common.LicenseTypeEnum
    ''' <summary>
    ''' Written by Getdatafromdatabase as "from - to" in short-date form and read by the three
    ''' exporters for the "Date range" header, so the query must run before any export.
    ''' </summary>
    Private mstrSrcParam2 As String = String.Empty
    ''' <summary>
    ''' The exporters read this as either "Unlimited" (any case), which becomes -1, or a numeric
    ''' string passed through CLng; any other text makes CLng throw and that export is abandoned.
    ''' </summary>
    Public gstrTotalNumberOfUnits As String
    Public strUnitDisplayName As String
    Public gstrCustomerName As String
    Public gstrLicenseDescription As String
    Public gstrLicenseDisplayName As String
    Public gstrLicenseType As String
    Public giCheckEval As Int16

    Public Enum VSSEvalType
        VssEvalTypeExpired = 0
        VssEvalTypeEval = 1
        VssEvalTypeFull = 2
        VssEvalTypeFullFeature = 3
        VssEvalTypeCorporate = 4
    End Enum
    Public gVssEvalType As VSSEvalType

    Public Shared taskCanceled As Boolean = False
    Private Shared gblnCompleted As Boolean = False

#End Region

#Region "Methods"

    ''' <summary>
    ''' Form load
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param Name="e"></param>
    ''' <remarks></remarks>
    Private Sub TaskRunner_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' With no command-line argument the index 1 access throws; the exception is swallowed
            ' so taskName stays empty and the default name below applies.
            Try
                taskName = Environment.GetCommandLineArgs()(1)
            Catch ex As Exception

            End Try

            If String.IsNullOrEmpty(taskName) Then
                taskName = "arkad audit schedule"
            End If

            ' A False result ends the run before any UI text, timer or worker starts; these log
            ' writes still go through GetCurrentPath and create the history folder.
            If CheckEval() = False Then
                WriteToLog(strModName, "Main", "CheckEval method returned FALSE.")
                WriteToLog(strModName, "Main", "Schedule End:")
                Me.Close()
                Exit Sub
            End If

            lblDateTime.Text = "Start Time : " + Date.Now.ToLongDateString() + " " + Date.Now.ToLongTimeString()

            txtTaskValue.Text = taskName
            ' This is the first default-path log write on the normal path, and through
            ' GetCurrentPath it sets strTaskFolder; it must stay before RunWorkerAsync because the
            ' worker's first step reads files from that folder.
            WriteToLog(strModName, "TaskRunner_Load", "Schedule task started - " & taskName)

            ' Timing starts before the worker so the elapsed display covers the whole job; both
            ' are stopped in bgWorker_RunWorkerCompleted.
            objStopwatch.Start()
            ElapseTimer.Start()
            ' DoWork runs on a thread-pool thread, so it must not touch form controls;
            ' RunWorkerCompleted is raised back on the UI thread that started it.
            bgWorker.RunWorkerAsync()
        Catch ex As Exception
            WriteToLog(strModName, "TaskRunner_Load", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Write to log
    ''' </summary>
    ''' <param Name="strModName"></param>
    ''' <param Name="strFunName"></param>
    ''' <param Name="strMessage"></param>
    ''' <param Name="lErrNumber"></param>
    ''' <param Name="strErrSource"></param>
    ''' <remarks></remarks>
    Private Sub WriteToLog(strModName As String, strFunName As String, strMessage As String, Optional lErrNumber As Long = 0, Optional strErrSource As String = "")
        ' An empty source means the default ARKADErrorLog.Log in this run's history folder. If the
        ' configuration path is empty, GetCurrentPath returns "", opening that path throws, and
        ' the catch discards the message.
        If String.IsNullOrEmpty(strErrSource) Then
            strErrSource = GetCurrentPath("ARKADErrorLog.Log")
        End If
        Dim st As StreamWriter = Nothing
        Try
            'Check whether the error log file exists, if the file does not exist create the file and the write the error message. Otherwise append the error
            ' message to the error log file
            If Not File.Exists(strErrSource) Then
                Common.InitializeErrorLog(strErrSource)
            End If
            ' AppendText creates the file when absent and otherwise appends, so repeated calls in
            ' one run add lines to a single file.
            st = File.AppendText(strErrSource)
            ' With a zero error number the number column is left out. For example, (m, "f", "x",
            ' 5) writes the timestamp, three spaces, "m-f", a tab, "5", a tab, then "x"; with 0
            ' the "5" and its tab are absent.
            If lErrNumber = 0 Then
                st.WriteLine(Now.ToString() & Space(3) & strModName & "-" & strFunName & vbTab & strMessage)
            Else
                st.WriteLine(Now.ToString() & Space(3) & strModName & "-" & strFunName & vbTab & lErrNumber & vbTab & strMessage)
            End If
            st.Flush()
            st.Close()
        Catch
            'Eat the Exception
        Finally
            ' Dispose in Finally releases the file handle even when WriteLine throws; after a
            ' successful Close the extra Dispose has no further effect.
            If st IsNot Nothing Then st.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Gets current path
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GetCurrentPath(ByRef checkFor As String) As String
        ' The root comes from configuration; checkFor is passed ByRef but never changed, so
        ' callers' values are untouched.
        Dim applicationPath As String = Common.RetrieveDataFromConfiguration()
        ' On an empty root the method returns "" without setting strTaskFolder, so later task-file
        ' reads use a path relative to the working directory.
        If String.IsNullOrEmpty(applicationPath) Then
            Common.WriteToLog(strModName, "CurrentPath", "Configuration state file returning empty path")
            Return ""
        End If

        ' Layout is root\TaskSettings\AuditReports\<taskName>\TaskHistory\<strTimeStamp>; only
        ' this folder is created, and strTaskFolder is its ancestor four levels up.
        Dim pathLog As String = String.Format("{0}\{1}\{2}\{3}\{4}\{5}", applicationPath, "TaskSettings", "AuditReports", taskName, "TaskHistory", strTimeStamp)
        strTaskFolder = String.Format("{0}\{1}\{2}\{3}", applicationPath, "TaskSettings", "AuditReports", taskName)

        Dim checkAtLog As String = String.Format("{0}\{1}", pathLog, checkFor)

        ' CreateDirectory also creates every missing parent, so the first call in a run builds the
        ' task folder and the history chain together.
        If Not Directory.Exists(pathLog) Then
            Directory.CreateDirectory(pathLog)
        End If

        Return checkAtLog
    End Function

    ''' <summary>
    ''' Reads &lt;strTaskFolder&gt;\&lt;taskName&gt;.xml into a fresh objXmlDetails. A missing
    ''' element throws NullReferenceException on .Value and the outer catch stops the load there, so
    ''' fields later in the sequence keep their defaults.
    ''' </summary>
    Private Sub Loadxmldetails()
        Try
            ' loading xml task file
            Dim xdoTaskProperties As XDocument = XDocument.Load(String.Format("{0}\{1}.xml", strTaskFolder, taskName))

            '  get task related information from xml task file
            Dim feedData = xdoTaskProperties.Descendants("TaskProperties")

            ' storing data from xml in globals
            objXmlDetails = New XmlDetails()
            ' Every TaskProperties element overwrites the same fields, so when several are present
            ' the last one wins.
            For Each item In feedData
                objXmlDetails.ApplicationId = item.Element("ApplicationId").Value
                objXmlDetails.DateRangeOption = item.Element("DateRangeOption").Value
                objXmlDetails.ExportChecked = item.Element("ExportChecked").Value
                objXmlDetails.ExportPath = item.Element("ExportPath").Value
                objXmlDetails.RedirectUrl = item.Element("RedirectUrl").Value
                ' Dates are parsed with the invariant culture, so the file format does not depend
                ' on the machine's regional settings; a bad value throws and skips ReportStartDate
                ' and every field after it.
                objXmlDetails.ReportEndDate = Date.Parse(item.Element("ReportEndDate").Value, CultureInfo.InvariantCulture)
                objXmlDetails.ReportStartDate = Date.Parse(item.Element("ReportStartDate").Value, CultureInfo.InvariantCulture)
                objXmlDetails.ReportUserType = item.Element("ReportUserType").Value
                objXmlDetails.TenantName = item.Element("TenantName").Value
                objXmlDetails.UserName = item.Element("UserName").Value
                If Not String.IsNullOrEmpty(objXmlDetails.UserName) Then
                    ' The password is never stored in the XML; it is fetched by user name through
                    ' ProfileManagerBase.GetNetworkCredential and only when a user name is
                    ' present.
                    objXmlDetails.Password = CType(ProfileManagerBase.GetNetworkCredential(objXmlDetails.UserName), NetworkCredential).Password
                End If
            Next
        Catch ex As Exception
            WriteToLog(strModName, "Loadxmldetails", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Get recipients list
    ''' </summary>
    Private Sub GetRecipients()
        ' Adds each User's smtpAddress from Recipients.xml to objRecipientsList without clearing
        ' it first, and keeps duplicates; each address becomes one UserId parameter in the query.
        Try
            ' loading mail notification xml file
            Dim xdoMail As XDocument = XDocument.Load(String.Format("{0}\{1}.xml", strTaskFolder, "Recipients"))
            ' Taking child nodes from the xml
            Dim feedData = xdoMail.Descendants("User")
            For Each users In feedData
                Try
                    ' The per-user Try means a User element without smtpAddress is logged and
                    ' skipped while the rest are still added.
                    objRecipientsList.Add(users.Element("smtpAddress").Value)
                Catch ex As Exception
                    WriteToLog(strModName, "GetRecipients", ex.Message)
                End Try
            Next
        Catch ex As Exception
            WriteToLog(strModName, "GetRecipients", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds each Event's EventName from Events.xml to objEventSelected, skipping and logging
    ''' entries without that element; a missing file leaves the list empty.
    ''' </summary>
    Private Sub GetEvents()
        Try
            ' loading events xml file
            Dim xdoEvent As XDocument = XDocument.Load(String.Format("{0}\{1}.xml", strTaskFolder, "Events"))
            ' Taking child nodes from the xml
            Dim feedData = xdoEvent.Descendants("Event")

            For Each events As XElement In feedData
                Try
                    objEventSelected.Add(events.Element("EventName").Value)
                Catch ex As Exception
                    WriteToLog(strModName, "GetEvents", ex.Message)
                End Try
            Next
        Catch ex As Exception
            WriteToLog(strModName, "GetEvents", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a DateRangeOption name to a from/to pair. Preset ranges start at 00:00:01 and end at
    ''' 23:59:59 plus 59 ms, built from local calendar fields; DateTimeKind.Utc only labels the
    ''' values and no time-zone conversion happens. An unmatched name leaves both ByRef arguments as
    ''' the caller passed them.
    ''' </summary>
    Public Sub GetFromDateandToDate(FilterType As String, ByRef FromDateValue As Date, ByRef ToDateValue As Date)
        ' Both ends fall on the current local day.
        If FilterType = "Today" Then
            FromDateValue = Date.Now
            ToDateValue = Date.Now
            FromDateValue = New DateTime(FromDateValue.Year, FromDateValue.Month, FromDateValue.Day, 0, 0, 1, 0, DateTimeKind.Utc)
            ToDateValue = New DateTime(ToDateValue.Year, ToDateValue.Month, ToDateValue.Day, 23, 59, 59, 59, DateTimeKind.Utc)
        ElseIf FilterType = "Yesterday" Then
            FromDateValue = Today.AddDays(-1)
            ToDateValue = Today.AddDays(-1)
            FromDateValue = New DateTime(FromDateValue.Year, FromDateValue.Month, FromDateValue.Day, 0, 0, 1, 0, DateTimeKind.Utc)
            ToDateValue = New DateTime(ToDateValue.Year, ToDateValue.Month, ToDateValue.Day, 23, 59, 59, 59, DateTimeKind.Utc)
        ElseIf FilterType = "Last 7 Days" Then
            ' Seven days back through today inclusive spans eight calendar days.
            FromDateValue = Today.AddDays(-7)
            ToDateValue = Today
            FromDateValue = New DateTime(FromDateValue.Year, FromDateValue.Month, FromDateValue.Day, 0, 0, 1, 0, DateTimeKind.Utc)
            ToDateValue = New DateTime(ToDateValue.Year, ToDateValue.Month, ToDateValue.Day, 23, 59, 59, 59, DateTimeKind.Utc)
        ElseIf FilterType = "This Week" Then
            ' Walks back one day at a time from now to the most recent Sunday; on a Sunday the
            ' loop does not run, and on a Wednesday it steps back three days.
            Dim firstDayOfWeek As DayOfWeek = DayOfWeek.Sunday
            Dim dtCheck1 As Date = DateTime.Now
            Dim Check1 = DateTime.Now
            While dtCheck1.DayOfWeek <> firstDayOfWeek
                dtCheck1 = dtCheck1.AddDays(-1)
            End While
            FromDateValue = New DateTime(dtCheck1.Year, dtCheck1.Month, dtCheck1.Day, 0, 0, 1, 0, DateTimeKind.Utc)
            ToDateValue = New DateTime(Check1.Year, Check1.Month, Check1.Day, 23, 59, 59, 59, DateTimeKind.Utc)
        ElseIf FilterType = "Last Week" Then
            ' Finds this week's Sunday the same way, then takes the full Sunday-to-Saturday week
            ' before it. Run on a Wednesday, the Sunday is 3 days back, so the range runs from 10
            ' days back to 4 days back.
            Dim firstDayOfWeek As DayOfWeek = DayOfWeek.Sunday
            Dim dtCheck1 As Date = Date.Today
            Dim Check1 As Date = Date.Today
            While dtCheck1.DayOfWeek <> firstDayOfWeek
                dtCheck1 = dtCheck1.AddDays(-1)
            End While
            FromDateValue = dtCheck1.AddDays(-7)
            ToDateValue = dtCheck1.AddDays(-1)
            FromDateValue = New DateTime(FromDateValue.Year, FromDateValue.Month, FromDateValue.Day, 0, 0, 1, 0, DateTimeKind.Utc)
            ToDateValue = New DateTime(ToDateValue.Year, ToDateValue.Month, ToDateValue.Day, 23, 59, 59, 59, DateTimeKind.Utc)
        ElseIf FilterType = "This Month" Then
            ' The first day of the current month through today.
            Dim dtCheck As New Date(Date.Now.Year, Date.Now.Month, 1)
            Dim Check1 As Date = Date.Today

            FromDateValue = dtCheck
            ToDateValue = Date.Today
            FromDateValue = New DateTime(FromDateValue.Year, FromDateValue.Month, FromDateValue.Day, 0, 0, 1, 0, DateTimeKind.Utc)
            ToDateValue = New DateTime(ToDateValue.Year, ToDateValue.Month, ToDateValue.Day, 23, 59, 59, 59, DateTimeKind.Utc)
        ElseIf FilterType = "Last Month" Then
            ' Todate ends up as the first day of the previous month and FromDate as that month's
            ' last day, and they are assigned to the from and to values in that order.
            ' AddMonths(-1) on day 1 crosses year boundaries correctly.
            Dim Todate As Date = New Date(Date.Now.Year, Date.Now.Month, 1)
            Todate = Todate.AddMonths(-1)
            ' DaysInMonth gives 28 or 29 for February, depending on the year, so the last day of
            ' the previous month is exact.
            Dim FromDate As Date = New Date(Todate.Year, Todate.Month, Date.DaysInMonth(Todate.Year, Todate.Month))
            FromDateValue = Todate
            ToDateValue = FromDate
            FromDateValue = New DateTime(FromDateValue.Year, FromDateValue.Month, FromDateValue.Day, 0, 0, 1, 0, DateTimeKind.Utc)
            ToDateValue = New DateTime(ToDateValue.Year, ToDateValue.Month, ToDateValue.Day, 23, 59, 59, 59, DateTimeKind.Utc)
        ElseIf FilterType = "Last 90 Days" Then
            ' Subtracting 89 days and including today gives 90 calendar days.
            Dim FromNinetyDate As Date = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day)
            FromNinetyDate = FromNinetyDate.AddDays(-89)

            Dim FromEndtDate As Date = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day)

            FromDateValue = FromNinetyDate
            ToDateValue = FromEndtDate

            FromDateValue = New DateTime(FromDateValue.Year, FromDateValue.Month, FromDateValue.Day, 0, 0, 1, 0, DateTimeKind.Utc)
            ToDateValue = New DateTime(ToDateValue.Year, ToDateValue.Month, ToDateValue.Day, 23, 59, 59, 59, DateTimeKind.Utc)
        ElseIf FilterType = "On" Then
            ' The two custom options take their days from the task XML and run from 00:00:00 to
            ' 23:59:59, keeping the parsed dates' Kind.
            FromDateValue = objXmlDetails.ReportStartDate.Date
            ToDateValue = objXmlDetails.ReportStartDate.Date.AddHours(23).AddMinutes(59).AddSeconds(59)
        ElseIf FilterType = "Between" Then
            FromDateValue = objXmlDetails.ReportStartDate.Date
            ToDateValue = objXmlDetails.ReportEndDate.Date.AddHours(23).AddMinutes(59).AddSeconds(59)
        End If
    End Sub

    ''' <summary>
    ''' Gets data from database
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Getdatafromdatabase(ByRef objCompleteData As DataTable)
        ' Builds one WHERE clause from the loaded events, recipients and date range, runs it
        ' against three tables, and merges every result into objCompleteData.
        Try
            Dim FromDateValue As Date
            Dim ToDateValue As Date

            ' These act as defaults and are overwritten whenever DateRangeOption matches a case in
            ' GetFromDateandToDate.
            FromDateValue = objXmlDetails.ReportStartDate
            ToDateValue = objXmlDetails.ReportEndDate

            GetFromDateandToDate(objXmlDetails.DateRangeOption, FromDateValue, ToDateValue)

            ' The invariant yyyy-MM-dd format keeps the #...# literals below readable to the
            ' database regardless of machine culture.
            Dim FromDate As String = FromDateValue.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            Dim ToDate As String = ToDateValue.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)

            ' The header text uses the current culture's short date, unlike the query literals.
            mstrSrcParam2 = String.Format("{0} - {1}", FromDateValue.ToShortDateString(), ToDateValue.ToShortDateString())

            Dim strOperationAzure As String = String.Empty
            Dim strUserid As String = String.Empty
            Dim SrtCreationTime As String = String.Empty
            ' OLE DB parameters bind by position, so the values here must be added in the same
            ' order as the "?" marks appear: operations first, then user ids.
            Dim lstQueryValues As New List(Of String)()

            For Each ctr As String In objEventSelected
                Dim lstEventAzure() As String = ctr.Split("/"c)
                ' Only "part/part" entries count: for {"P/Q", "R"} the clause becomes
                ' "([Operation] = ?)" with the single value "Q".
                If lstEventAzure.Length = 2 Then
                    If strOperationAzure.Length > 0 Then
                        strOperationAzure += " or "
                    End If
                    strOperationAzure += "[Operation] = ?"
                    lstQueryValues.Add(lstEventAzure(1))
                End If
            Next

            ' With no qualifying event the clause is "()", the statement cannot run, and each
            ' table's Fill fails into the per-table catch, leaving objCompleteData empty.
            strOperationAzure = String.Format("({0})", strOperationAzure)

            For Each ctr As String In objRecipientsList
                ' The last recipient gets no trailing " or "; two recipients give "([UserId] = ?
                ' or [UserId] = ?)".
                If ctr Is objRecipientsList.Last Then
                    strUserid += "[UserId] = ?"
                Else
                    strUserid += "[UserId] = ? or "
                End If
                lstQueryValues.Add(ctr)
            Next
            strUserid = String.Format("({0})", strUserid)
            ' Both bounds are inclusive and written inline as # date literals rather than
            ' parameters, so they add nothing to lstQueryValues.
            SrtCreationTime = String.Format("([CreationTime] >= #{0}# and [CreationTime] <= #{1}#)", FromDate, ToDate)

            ' fetches data from tables
            Dim strSelectData As String = String.Empty
            ' The same WHERE clause is applied to each of the three tables, so every table needs
            ' Operation, UserId and CreationTime columns for its query to succeed.
            Dim tablename As String() = New String() {"AzureActiveDirectory", "Exchange", "GeneralEvents"}
            For Each ctrTable As String In tablename
                Dim objPointDataTable As New DataTable()
                ' With no recipients the user filter is dropped and all users match;
                ' lstQueryValues then holds only operation values, matching the remaining
                ' placeholders.
                If objRecipientsList.Count > 0 Then
                    strSelectData = String.Format("select * from [{0}] where {1} and {2} and {3}", ctrTable, strOperationAzure, strUserid, SrtCreationTime)
                Else
                    strSelectData = String.Format("select * from [{0}] where {1} and {2}", ctrTable, strOperationAzure, SrtCreationTime)
                End If
                Dim strDBConn As String = Nothing
                Dim objDa As OleDbDataAdapter = New OleDbDataAdapter()
                Dim strSrcPath As String = Nothing
                Try
                    GetDataBaseLocation(strSrcPath)
                    strDBConn = strConnectionPrefix + strSrcPath
                    ' taking data from database based on select query
                    Using con As New OleDb.OleDbConnection(strDBConn)
                        con.Open()
                        ' The adapter is given the connection string rather than con, so Fill
                        ' opens and closes its own connection.
                        objDa = New OleDbDataAdapter(strSelectData, strDBConn)
                        For Each strValue As String In lstQueryValues
                            ' Names are generated as @p0, @p1 and so on only to be unique; the
                            ' provider ignores them and binds by order.
                            objDa.SelectCommand.Parameters.AddWithValue("@p" & objDa.SelectCommand.Parameters.Count, strValue)
                        Next
                        objDa.Fill(objPointDataTable)
                        con.Close()
                    End Using
                    ' MissingSchemaAction.Add adds any columns objCompleteData lacks, so tables
                    ' with different columns combine into one wider table. A table whose query
                    ' failed adds nothing, but the other tables still merge.
                    objCompleteData.Merge(objPointDataTable, True, MissingSchemaAction.Add)
                Catch ex As Exception
                    WriteToLog(strModName, "Getdatafromdatabase", ex.Message)
                Finally
                    strSrcPath = Nothing
                    strDBConn = Nothing
                    ' The adapter is disposed on every iteration, including failed ones, before
                    ' the next table creates a new one.
                    objDa.Dispose()
                    objDa = Nothing
                End Try
            Next
        Catch ex As Exception
            WriteToLog(strModName, "Getdatafromdatabase", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Produces &lt;CurrentPath&gt;\AuditLogs\&lt;TenantName&gt;.ark. defaultPath is always empty
    ''' at the check, so Common.CurrentPath is called each time; on an exception the result stays
    ''' Nothing and the connection string ends at "data source =".
    ''' </summary>
    Public Sub GetDataBaseLocation(ByRef DataBaseLocation As String)
        Try
            DataBaseLocation = Nothing
            Dim defaultPath As String = Nothing
            If String.IsNullOrEmpty(Trim(defaultPath)) Then
                Dim confCheckFor As String = ""
                defaultPath = Common.CurrentPath(confCheckFor)
            End If
            DataBaseLocation = defaultPath + "\AuditLogs\" + objXmlDetails.TenantName + ".ark"
        Catch ex As Exception
            WriteToLog(strModName, "GetDataBaseLocation", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the exporter from the export path's extension, case-insensitively through ToUpper;
    ''' any other extension, or none, exports nothing and logs nothing. The export path is also
    ''' passed as the exporter's error log path.
    ''' </summary>
    Private Sub Exportdata(ObjComplData As DataTable)
        Try
            ''Code to check the Export path extension
            Dim ExportExtension As String = Path.GetExtension(objXmlDetails.ExportPath)
            If ExportExtension.ToUpper() = ".CSV" Then
                ExportToCSV(ObjComplData, ExportPath:=objXmlDetails.ExportPath, ReportName:="Audit Reports", IsEval:=gblnIsEvalVersion,
                             ErrLogfilePath:=objXmlDetails.ExportPath)
            ElseIf ExportExtension.ToUpper() = ".HTML" Then
                ExportToHTML(ObjComplData, ExportPath:=objXmlDetails.ExportPath, ReportName:="Audit Reports", IsEval:=gblnIsEvalVersion,
                            ErrLogfilePath:=objXmlDetails.ExportPath)
            ElseIf ExportExtension.ToUpper() = ".XLSX" Then
                ExportToExcel(ObjComplData, ExportPath:=objXmlDetails.ExportPath, ReportName:="Audit Reports", IsEval:=gblnIsEvalVersion,
                            ErrLogfilePath:=objXmlDetails.ExportPath)
            End If
        Catch ex As Exception
            WriteToLog(strModName, "ExportTableData", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ReportServices for HTML file
    ''' </summary>
    ''' <param Name="ObjComplData"></param>
    ''' <param Name="ExportPath"></param>
    ''' <param Name="ReportName"></param>
    ''' <param Name="IsEval"></param>
    ''' <param Name="ErrLogfilePath"></param>
    ''' <remarks></remarks>
    Private Sub ExportToHTML(ObjComplData As DataTable, ExportPath As String, ReportName As String, IsEval As Boolean, ErrLogfilePath As String)

        ' Sets mGlob state and report properties, then calls start, append and end once each in
        ' that order to write the table as HTML.
        Try
            Dim objCustomHtmlExport As New CustomHTMLExport
            mGlob.ErrLogFilePath = ErrLogfilePath

            ' ** to reset the Eval counter
            mGlob.EvalCounter = 0

            ''Setting properties of the report objects
            objCustomHtmlExport.Productname = "ARK for Active Directory"
            objCustomHtmlExport.ProductVersion = "9.2.1"
            objCustomHtmlExport.InputFileName = ExportPath
            objCustomHtmlExport.ReportName = ReportName
            Dim TotalFilteredRecordCount As Long
            ' "Unlimited" becomes -1; any numeric text becomes that count. Text that is neither
            ' makes CLng throw, and the catch ends the export before any processing starts.
            If String.Equals(gstrTotalNumberOfUnits, "Unlimited", StringComparison.InvariantCultureIgnoreCase) Then
                TotalFilteredRecordCount = -1
            Else
                TotalFilteredRecordCount = CLng(gstrTotalNumberOfUnits)
            End If
            objCustomHtmlExport.AddReportHeader("Report Name", ReportName)
            objCustomHtmlExport.AddReportHeader("Source", "Azure AD Reports")
            objCustomHtmlExport.AddReportHeader("Date range", String.Format("{0} ({1})", objXmlDetails.DateRangeOption, mstrSrcParam2))
            objCustomHtmlExport.IsEval = IsEval
            ' Trace for the record count. Units "0" with IsEval False gives IsEval False and
            ' EVAL_RECORD_COUNT -1. Units "0" with IsEval True also sets -1 first, then the next
            ' block overwrites it with 0. Units "50" gives 50, and "Unlimited" gives -1.
            If TotalFilteredRecordCount = 0 Then
                objCustomHtmlExport.IsEval = False
                mGlob.EVAL_RECORD_COUNT = -1
            End If

            If IsEval OrElse TotalFilteredRecordCount <> 0 Then
                mGlob.EVAL_RECORD_COUNT = TotalFilteredRecordCount
            End If

            ''   Report processing should be started here
            objCustomHtmlExport.StartReportProcessing()
            ''  Append the results which are to be exported
            objCustomHtmlExport.AppendDataFromDataTable(ObjComplData)
            ''  Done with the report. Finish it.
            ''  Call the report end marker while export
            objCustomHtmlExport.EndReportProcessing("")
        Catch ex As Exception
            WriteToLog(strModName, "ExportToHTMLFile", ex.Message, Err.Number)
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence and record-count rules as ExportToHTML, using the CSV exporter.
    ''' </summary>
    Private Sub ExportToCSV(ObjComplData As DataTable, ExportPath As String, ReportName As String, IsEval As Boolean, ErrLogfilePath As String)

        Try
            Dim objCustomCsvExport As New CustomCSVExport
            mGlob.ErrLogFilePath = ErrLogfilePath

            ' ** to reset the Eval counter
            mGlob.EvalCounter = 0

            ''Setting properties of the report objects
            objCustomCsvExport.Productname = "ARK for Active Directory"
            objCustomCsvExport.ProductVersion = "9.2.1"
            objCustomCsvExport.InputFileName = ExportPath
            objCustomCsvExport.ReportName = ReportName
            Dim TotalFilteredRecordCount As Long
            If String.Equals(gstrTotalNumberOfUnits, "Unlimited", StringComparison.InvariantCultureIgnoreCase) Then
                TotalFilteredRecordCount = -1
            Else
                TotalFilteredRecordCount = CLng(gstrTotalNumberOfUnits)
            End If

            objCustomCsvExport.AddReportHeader("Report Name", ReportName)
            objCustomCsvExport.AddReportHeader("Source", "Azure AD Reports")
            objCustomCsvExport.AddReportHeader("Date range", String.Format("{0} ({1})", objXmlDetails.DateRangeOption, mstrSrcParam2))

            objCustomCsvExport.IsEval = IsEval
            ' As in the HTML export, a zero unit count turns IsEval off on the exporter, while
            ' mGlob's count is set to 0 instead of -1 when IsEval was passed as True.
            If TotalFilteredRecordCount = 0 Then
                objCustomCsvExport.IsEval = False
                mGlob.EVAL_RECORD_COUNT = -1
            End If
            If IsEval OrElse TotalFilteredRecordCount <> 0 Then
                mGlob.EVAL_RECORD_COUNT = TotalFilteredRecordCount
            End If

            ''  Report processing should be started here
            objCustomCsvExport.StartReportProcessing()
            ''  Append the results which are to be exported
            objCustomCsvExport.AppendDataFromDatatable(ObjComplData)
            ''  Call the report end marker while export
            objCustomCsvExport.EndReportProcessing("")
        Catch ex As Exception
            WriteToLog(strModName, "ExportToHTMLFile", ex.Message, Err.Number)
        End Try
    End Sub

    ''' <summary>
    ''' ReportServices for Excel file
    ''' </summary>
    ''' <param Name="ObjComplData"></param>
    ''' <param Name="ExportPath"></param>
    ''' <param Name="ReportName"></param>
    ''' <param Name="IsEval"></param>
    ''' <param Name="ErrLogfilePath"></param>
    ''' <remarks></remarks>
    Private Sub ExportToExcel(ObjComplData As DataTable, ExportPath As String, ReportName As String, IsEval As Boolean, ErrLogfilePath As String)
        ' Same sequence and record-count rules as ExportToHTML, using the Excel exporter for .xlsx
        ' paths.
        Try
            ''Report components used to accomplish the process
            Dim ObjXlExport As New CustomExcelExport
            ''  Setting the input file path and report name as property
            mGlob.ErrLogFilePath = ErrLogfilePath
            ' ** to reset the Eval counter
            mGlob.EvalCounter = 0

            ''Setting properties of the report objects
            ObjXlExport.Productname = "ARK for Active Directory"
            ObjXlExport.productVersion = "9.2.1"
            ObjXlExport.InputFileName = ExportPath
            ObjXlExport.Reportname = ReportName
            Dim TotalFilteredRecordCount As Long
            If String.Equals(gstrTotalNumberOfUnits, "Unlimited", StringComparison.InvariantCultureIgnoreCase) Then
                TotalFilteredRecordCount = -1
            Else
                TotalFilteredRecordCount = CLng(gstrTotalNumberOfUnits)
            End If

            ObjXlExport.AddReportHeader("Report Name", ReportName)
            ObjXlExport.AddReportHeader("Source", "Azure AD Reports")
            ObjXlExport.AddReportHeader("Date range", String.Format("{0} ({1})", objXmlDetails.DateRangeOption, mstrSrcParam2))
            ObjXlExport.IsEval = IsEval
            mGlob.LicenseType = mGlob.LicenseType
            If TotalFilteredRecordCount = 0 Then
                ObjXlExport.IsEval = False
                mGlob.EVAL_RECORD_COUNT = -1
            End If
            If IsEval OrElse TotalFilteredRecordCount <> 0 Then
                mGlob.EVAL_RECORD_COUNT = TotalFilteredRecordCount
            End If
            ''   Report processing should be started here
            ObjXlExport.StartReportProcessing()
            ''  Append the results which are to be exported in XLS format
            ObjXlExport.AppendDataFromDataTable(ObjComplData)
            ''  Done with the report. Finish it.
            ''  Call the report end marker while export
            ObjXlExport.EndReportProcessing("")
        Catch ex As Exception
            WriteToLog(strModName, "ExportToHTMLFile", ex.Message, Err.Number)
        End Try
    End Sub

    ''' <summary>
    ''' Loadxmldetails always runs first; in the traffic-logs branch its result is replaced by the
    ''' settings-folder XML. The empty outer catch means any failure just ends the work, and
    ''' RunWorkerCompleted still closes the form.
    ''' </summary>
    Private Sub bgWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles bgWorker.DoWork
        Try
            Loadxmldetails()
            ' The text after the "ARKAD_TrafficLogs_Schedule_" marker selects the settings folder.
            ' For "ARKAD_TrafficLogs_Schedule_Nightly" the suffix is "Nightly" and the folder is
            ' AuditLogs\ARKAD_AuditLogs_Schedule_Nightly under the application settings path.
            If taskName.Contains("ARKAD_TrafficLogs_Schedule") Then
                Try
                    Dim strScheduleName As String = taskName.Replace("ARKAD_TrafficLogs_Schedule_", "")

                    Dim appDataPath As String = Common.ApplicationSettingsPath(String.Format("{0}\ARKAD_AuditLogs_Schedule_{1}", "AuditLogs", strScheduleName))
                    Dim filePath As String = String.Format("{0}\\ARKAD_AuditLogs_Schedule.xml", appDataPath)
                    Dim xmlPath As String = String.Format("{0}\\TaskProperties.xml", appDataPath)

                    Try
                        ' loading xml task file
                        Dim xdoTaskProperties As XDocument = XDocument.Load(xmlPath)

                        '  get task related information from xml task file
                        Dim feedData = xdoTaskProperties.Descendants("TaskProperties")
                        ' storing data from xml in globals
                        objXmlDetails = New XmlDetails()
                        ' Only the collection fields are read here, and the user name comes from
                        ' TaskUserName rather than UserName; export and date fields keep their
                        ' defaults.
                        For Each item In feedData
                            objXmlDetails.ApplicationId = item.Element("ApplicationId").Value
                            objXmlDetails.DateRangeOption = item.Element("DateRangeOption").Value

                            objXmlDetails.RedirectUrl = item.Element("RedirectUrl").Value

                            objXmlDetails.TenantName = item.Element("TenantName").Value
                            objXmlDetails.UserName = item.Element("TaskUserName").Value
                            Try
                                ' Boolean.Parse accepts "True" or "False" in any case; a missing
                                ' element or other text is swallowed, and UseMFA keeps whatever
                                ' value it already has.
                                objXmlDetails.UseMFA = Boolean.Parse(item.Element("UseMFA").Value)
                            Catch ex As Exception

                            End Try

                            If Not String.IsNullOrEmpty(objXmlDetails.UserName) Then
                                objXmlDetails.Password = CType(ProfileManagerBase.GetNetworkCredential(objXmlDetails.UserName), NetworkCredential).Password
                            End If
                        Next
                    Catch ex As Exception
                        WriteToLog(strModName, "Loadxmldetails", ex.Message)
                    End Try

                    Dim objDataCollection As AuditDataCollector = New AuditDataCollector()

                    Dim fromDate As Date = Date.Now
                    Dim toDate As Date = Date.Now
                    Dim selectedSourceName As String = String.Empty
                    Dim selectedEvents As Boolean = True

                    ' The window runs from midnight ten days ago to 23:59:59 today, so it always
                    ' covers eleven calendar days regardless of DateRangeOption.
                    Dim Fromdate1 As DateTime = DateTime.Now
                    Fromdate1 = Fromdate1.AddDays(-10)
                    fromDate = Fromdate1.Date
                    Fromdate1 = DateTime.Now
                    Fromdate1 = Fromdate1.Date.AddHours(23).AddMinutes(59)
                    toDate = Fromdate1.AddSeconds(59)
                    objDataCollection.InitiateDataCollection(selectedSourceName, fromDate, toDate, selectedEvents, objXmlDetails.UserName, objXmlDetails.TenantName, objXmlDetails.TenantName, objXmlDetails.ApplicationId, objXmlDetails.RedirectUrl, objXmlDetails.UseMFA)

                Catch ex As Exception
                    WriteToLog(strModName, "bgWorker_DoWork", ex.Message, 0, "")
                End Try
            Else
                ' Order matters: recipients and events must be loaded before the query uses them,
                ' and the query sets mstrSrcParam2 before the export reads it.
                GetRecipients()

                GetEvents()

                ' The table starts with no columns; its schema comes from the first merged result.
                Dim objdataTable As New Data.DataTable

                Getdatafromdatabase(objdataTable)

                Exportdata(objdataTable)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Raised after DoWork returns, whether or not work succeeded. It stops both timers before
    ''' recording the end time and closing the form.
    ''' </summary>
    Private Sub bgWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bgWorker.RunWorkerCompleted

        objStopwatch.Stop()
        ElapseTimer.Stop()

        strEndTime = Date.Now.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)

        Me.Close()

    End Sub

    ''' <summary>
    ''' Shows elapsed time as days.hours:minutes:seconds with two digits each: 1 hour 5 minutes 3
    ''' seconds reads "00.01:05:03". The IsRunning check stops updates once the stopwatch has been
    ''' stopped.
    ''' </summary>
    Private Sub ElapseTimer_Tick(sender As Object, e As EventArgs) Handles ElapseTimer.Tick
        Try
            If objStopwatch.IsRunning Then
                Dim elapsed As TimeSpan = objStopwatch.Elapsed
                TimeLabel.Text = String.Format("{0:00}.{1:00}:{2:00}:{3:00}", elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds)
            End If
        Catch ex As Exception
            WriteToLog(strModName, "ElapseTimer_Tick", ex.Message)
        End Try
    End Sub

#End Region

End Class

#End Region
