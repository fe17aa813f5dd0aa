Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Threading
Imports System.Xml
Imports ARKADCollectionCOM.Support
Imports AuditTaskRunner

''' <summary>
''' AuditTaskRunner (part 006): its start, which stops at the licence check, and behind that check
''' the form's worker exporting a tenant's audit events for a task.
''' </summary>
Public Class AuditTaskRunnerTests
    Implements IDisposable

    ''' <summary>
    ''' The task name holds a space, so the command line quotes it as one argument. It also names
    ''' the task's folder and settings file.
    ''' </summary>
    Private Const Task As String = "Weekly audit"
    Private ReadOnly data As New TestDataFolder()
    ''' <summary>
    ''' The test writes Recipients.xml, Events.xml and the task's own XML here, and the worker reads
    ''' them from here.
    ''' </summary>
    Private ReadOnly taskFolder As String = Path.Combine(data.Folder, "TaskSettings", "AuditReports", Task)

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it afterwards, so each test has a
    ''' TestDataFolder of its own.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        data.Dispose()
    End Sub

    <Fact>
    Public Sub StartLogsTheLicenceRefusalAndEnds()
        ' This runs the built program under mono with the quoted task name as its only argument;
        ' it has 60 seconds to exit before the test fails.
        Using program As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(TestDataFolder.ProgramFolder, "AuditTaskRunner.exe") & """ """ & Task & """") With {.UseShellExecute = False})
            Assert.True(program.WaitForExit(60000))
        End Using
        ' Single fails unless exactly one ARKADErrorLog.Log exists anywhere below TaskHistory.
        Dim log As String = Directory.GetFiles(Path.Combine(taskFolder, "TaskHistory"), "ARKADErrorLog.Log", IO.SearchOption.AllDirectories).Single()
        ' Only lines holding AuditTaskRunner_ count, and each is cut to start there, so any prefix
        ' the log adds is dropped. The refusal must come before the schedule end, with nothing
        ' between them.
        Assert.Equal({"AuditTaskRunner_TaskRunner-Main" & vbTab & "CheckEval method returned FALSE.", "AuditTaskRunner_TaskRunner-Main" & vbTab & "Schedule End:"},
                     File.ReadAllLines(log).Where(Function(l) l.Contains("AuditTaskRunner_")).Select(Function(l) l.Substring(l.IndexOf("AuditTaskRunner_"))).ToArray())
    End Sub

    <Fact>
    Public Sub WorkerExportsTheChosenEventsInEachFormat()
        Directory.CreateDirectory(taskFolder)
        Dim exportFolder As String = Path.Combine(data.Root, "export")
        Directory.CreateDirectory(exportFolder)
        ' Only ann and bob are recipients, so with ReportUserType Selected, eve's events stay out
        ' of the report.
        Call New XElement("Recipients", From user In {"ann@contoso.test", "bob@contoso.test"} Select New XElement("User", New XElement("smtpAddress", user))).Save(Path.Combine(taskFolder, "Recipients.xml"))
        ' The last entry names no event (no "/") and is left out.
        Call New XElement("Events", New XElement("Mappings", From ev In {"Azure Active Directory/UserLoggedIn", "Exchange/MailboxLogin", "Exchange"} Select New XElement("Event", New XElement("EventName", ev)))).Save(Path.Combine(taskFolder, "Events.xml"))
        Assert.True(ProfileManagerBase.AddProfile(("auditor@contoso.test"), ("Audit#2024")))

        ' The tenant's events go in AuditLogs\<TenantName>.ark, so contoso here matches TenantName
        ' in the task settings.
        Dim db As String = Path.Combine(data.Folder, "AuditLogs", "contoso.ark")
        Directory.CreateDirectory(Path.GetDirectoryName(db))
        ActiveDirectory.DirectoryHelpers.CreateMDB(db)
        Using cn As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db)
            cn.Open()
            ' Each tuple is a table name and its rows of Id, CreationTime, Operation and UserId,
            ' in the column order of the CREATE TABLE below.
            For Each events In {
                    ("AzureActiveDirectory", {("aad-1", New Date(2024, 3, 4, 0, 0, 5), "UserLoggedIn", "ann@contoso.test"),
                                              ("aad-2", New Date(2024, 3, 3, 23, 59, 0), "UserLoggedIn", "ann@contoso.test"),
                                              ("aad-3", New Date(2024, 3, 6, 23, 30, 0), "UserLoggedIn", "bob@contoso.test"),
                                              ("aad-4", New Date(2024, 3, 7, 0, 0, 30), "UserLoggedIn", "bob@contoso.test"),
                                              ("aad-5", New Date(2024, 3, 5, 12, 0, 0), "UserLoginFailed", "ann@contoso.test"),
                                              ("aad-6", New Date(2024, 3, 5, 12, 0, 0), "UserLoggedIn", "eve@contoso.test")}),
                    ("Exchange", {("exo-1", New Date(2024, 3, 5, 9, 0, 0), "MailboxLogin", "bob@contoso.test"),
                                  ("exo-2", New Date(2024, 3, 5, 9, 0, 0), "MailboxLogin", "eve@contoso.test"),
                                  ("exo-3", New Date(2024, 3, 5, 9, 0, 0), "HardDelete", "ann@contoso.test")}),
                    ("GeneralEvents", {("gen-1", New Date(2024, 3, 5, 10, 0, 0), "UserLoggedIn", "ann@contoso.test"),
                                       ("gen-2", New Date(2024, 3, 8, 10, 0, 0), "MailboxLogin", "bob@contoso.test")})}
                Call New OleDb.OleDbCommand("CREATE TABLE [" & events.Item1 & "] ([Id] Text(50), [CreationTime] DateTime, [Operation] Text(100), [UserId] Text(100))", cn).ExecuteNonQuery()
                For Each row In events.Item2
                    ' OleDb binds ? parameters by position, so the values are added in column
                    ' order.
                    Dim insert As New OleDb.OleDbCommand("INSERT INTO [" & events.Item1 & "] VALUES (?, ?, ?, ?)", cn)
                    For Each value As Object In {row.Item1, row.Item2, row.Item3, row.Item4}
                        insert.Parameters.AddWithValue("?", value)
                    Next
                    insert.ExecuteNonQuery()
                Next
            Next
        End Using

        ' Under a culture whose time separator is "." (the Jet date literals of the query must not follow it).
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("fi-FI")
        Try
            For Each extension In {"CSV", "HTML", "XLSX"}
                Dim report As String = Path.Combine(exportFolder, "Audit." & extension)
                ' The dates are month first: 03/04/2024 is 4 March, as the Date range assertion
                ' shows.
                Call New XElement("Task", New XElement("TaskProperties",
                    New XElement("ApplicationId", "7f1c"), New XElement("DateRangeOption", "Between"), New XElement("ExportChecked", "True"),
                    New XElement("ExportPath", report), New XElement("RedirectUrl", "https://localhost/"), New XElement("ReportEndDate", "03/06/2024"),
                    New XElement("ReportStartDate", "03/04/2024"), New XElement("ReportUserType", "Selected"), New XElement("TenantName", "contoso"),
                    New XElement("UserName", "auditor@contoso.test"))).Save(Path.Combine(taskFolder, Task & ".xml"))
                RunWorker()

                Dim rows As List(Of String()) = ReportRows(report)
                ' The header shows the range in the thread culture's short date form, here fi-FI.
                Assert.Equal({"Date range", "Between (" & New Date(2024, 3, 4).ToShortDateString() & " - " & New Date(2024, 3, 6).ToShortDateString() & ")"}, rows.First(Function(r) r(0) = "Date range"))
                ' The column header is the first row starting with Id, and every row after it is
                ' an event.
                Dim columns As Integer = rows.FindIndex(Function(r) r(0) = "Id")
                Assert.Equal({"Id", "CreationTime", "Operation", "UserId"}, rows(columns))
                ' Traced: aad-1 (00:00:05 on 4 March) and aad-3 (23:30 on 6 March) are inside, so
                ' the whole end day counts, while aad-2 and aad-4 fall just outside. aad-5 is
                ' UserLoginFailed, which was not chosen. aad-6 and exo-2 belong to eve. exo-3 is
                ' HardDelete, and gen-2 is on 8 March. gen-1 shows that GeneralEvents rows are
                ' matched too. Ordinal sorting keeps the check free of row order.
                Assert.Equal({"aad-1", "aad-3", "exo-1", "gen-1"}, rows.Skip(columns + 1).Select(Function(r) r(0)).OrderBy(Function(id) id, StringComparer.Ordinal))
            Next
        Finally
            ' The culture is restored in Finally so later tests on this thread keep their own
            ' culture.
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>
    ''' The form for a task, its worker's work run directly, as Load starts it behind the licence
    ''' check: Load's first log line names the task folder that the worker reads.
    ''' </summary>
    Friend Shared Sub RunWorker(Optional task As String = AuditTaskRunnerTests.Task)
        Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Using form As New TaskRunner()
            GetType(TaskRunner).GetField("taskName", Flags).SetValue(form, task)
            GetType(TaskRunner).GetMethod("WriteToLog", Flags).Invoke(form, New Object() {"AuditTaskRunner_TaskRunner", "TaskRunner_Load", "Schedule task started - " & task, 0L, ""})
            ' The DoWork handler runs synchronously on this thread with the form as sender; an
            ' exception from it reaches the test wrapped in TargetInvocationException.
            GetType(TaskRunner).GetMethod("bgWorker_DoWork", Flags).Invoke(form, New Object() {form, New DoWorkEventArgs(Nothing)})
        End Using
    End Sub

    ''' <summary>The lines of a CSV, HTML or XLSX report as text cells (empty lines left out).</summary>
    Private Shared Function ReportRows(file As String) As List(Of String())
        Dim rows As IEnumerable(Of String())
        ' The match is case-sensitive: only .CSV and .HTML are named, and any other extension,
        ' lowercase .csv included, is read as an XLSX zip.
        Select Case Path.GetExtension(file)
            Case ".CSV"
                rows = ScheduleTestBase.CsvRows(file)
            Case ".HTML"
                ' The HTML must parse as XML; DTD processing is set to Ignore because XmlReader
                ' refuses a DOCTYPE by default.
                Using reader As XmlReader = XmlReader.Create(file, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore})
                    rows = XDocument.Load(reader).Descendants("tr").Select(Function(tr) tr.Elements().Select(Function(c) c.Value).ToArray()).ToList()
                End Using
            Case Else
                Dim main As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
                Using workbook As New ZipArchive(IO.File.OpenRead(file))
                    ' Only the first worksheet is read. A cell's Value joins all the text inside
                    ' it, so inline strings read as their text.
                    rows = XDocument.Load(workbook.GetEntry("xl/worksheets/sheet1.xml").Open()).Descendants(main + "row").Select(Function(r) r.Elements(main + "c").Select(Function(c) c.Value).ToArray()).ToList()
                End Using
        End Select
        ' Rows without cells are dropped.
        Return rows.Where(Function(r) r.Length > 0).ToList()
    End Function

End Class
