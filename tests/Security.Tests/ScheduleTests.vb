Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports ARKADCollectionCOM.Support
Imports ScheduleReporter

''' <summary>
''' ARKADSchedule (part 005): its start, which stops at the settings database, the task row and
''' the licence check, and behind that check the form's run of an Active Directory task against
''' the test DC, which exports and mails the reports.
''' </summary>
Partial Public Class ScheduleTests
    Inherits ScheduleTestBase

    ''' <summary>Runs ARKADSchedule.exe for a task (Nothing: no argument) and returns the log lines it wrote.</summary>
    Private Function RunProgram(task As String) As String()
        ' Counts the existing log lines first, so that only lines from this run are returned; a
        ' missing log counts as 0.
        Dim before As Integer = If(File.Exists(logFile), File.ReadAllLines(logFile).Length, 0)
        ' Runs the program under mono. The task name is passed quoted, and no argument at all is
        ' passed when task is Nothing.
        Using program As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(ProgramFolder, "ARKADSchedule.exe") & """" & If(task Is Nothing, "", " """ & task & """")) With {.UseShellExecute = False})
            ' Fails the test if the program has not exited within 60 seconds.
            Assert.True(program.WaitForExit(60000))
        End Using
        ' Keeps only the new lines carrying the SCHEDULE-Main tag, cut so they start at the tag,
        ' which drops whatever prefix the log writes before it.
        Return File.ReadAllLines(logFile).Skip(before).Where(Function(l) l.Contains("SCHEDULE-Main")).Select(Function(l) l.Substring(l.IndexOf("SCHEDULE-Main"))).ToArray()
    End Function

    <Fact>
    Public Sub StartStopsAtTheSettingsDatabaseTheTaskAndTheLicence()
        Assert.Equal({"SCHEDULE-Main" & vbTab & "No task name was given on the command line."}, RunProgram(Nothing))
        Assert.Equal({"SCHEDULE-Main" & vbTab & "Schedule Start: Computers", "SCHEDULE-Main" & vbTab & "Could not find the schedule information database.", "SCHEDULE-Main" & vbTab & "Schedule End: Computers"}, RunProgram("Computers"))

        CreateSettingsDatabase()
        Insert("tblScheduleMain", "Computers", 0)
        Assert.Equal("SCHEDULE-Main" & vbTab & "Could not find task info in schedlue database.", RunProgram("Nightly")(1))

        Assert.Equal({"SCHEDULE-Main" & vbTab & "Schedule Start: Computers", "SCHEDULE-Main" & vbTab & "CheckEval method returned FALSE.", "SCHEDULE-Main" & vbTab & "Schedule End: Computers"}, RunProgram("Computers"))
    End Sub

    <Fact>
    Public Sub FormEndsATaskWithoutADomainController()
        CreateSettingsDatabase()
        Insert("tblScheduleMain", "Computers", 0)
        Insert("tblScheduledReports", "Computers", "ComputerAccountReport1", "ComputerAccount", "General", 0)
        ScheduleGlobals.gstrCurrentTaskName = "Computers"
        Dim thrown As Exception = Nothing
        ' An exception on the UI thread would reach Application.ThreadException. This handler
        ' catches it so the test can assert none happened.
        Dim handler As Threading.ThreadExceptionEventHandler = Sub(sender, e) thrown = e.Exception
        AddHandler Application.ThreadException, handler
        Application.Run(New ScheduleReportForm())
        ' Removing the handler keeps it from catching exceptions in later tests.
        RemoveHandler Application.ThreadException, handler

        Assert.Null(thrown)
        ' Takes the text after the first tab of each tabbed line; exactly these two lines must
        ' have been logged.
        Assert.Equal({"DC name Empty.", "Schedule End: Computers"}, File.ReadAllLines(logFile).Where(Function(l) l.Contains(vbTab)).Select(Function(l) l.Substring(l.IndexOf(vbTab) + 1)).ToArray())
    End Sub

    <Fact>
    Public Sub FormRunsAnActiveDirectoryTaskIntoExportsAndMail()
        ' The fully qualified host name is built from the host name and the realm.
        Dim host As String = Dc.HostName & "." & Dc.Realm
        ' The credentials profile must exist before the form connects as Dc.User.
        Assert.True(ProfileManagerBase.AddProfile((Dc.User), (Dc.Password)))
        ' Disposing the sink at the end stops its listener thread.
        Using sink As New SmtpSink()
            CreateSettingsDatabase()
            Insert("tblScheduleMain", "Computers", 0)
            Insert("tblScheduledReports", "Computers", "ComputerAccountReport1", "ComputerAccount", "General", 0)
            Insert("tblScheduledReports", "Computers", "ComputerAccountReport3", "ComputerAccount", "Operating System", 0)
            Insert("tblScheduledHosts", "Computers", Dc.Realm, host, Dc.User)
            ' no printer and no time-stamp choice: both take their defaults
            Insert("tblExportSettings", "Computers", 1, exportFolder, "CSV", DBNull.Value, DBNull.Value, 1, "HTML", "admin@corp.test", "arkad@corp.test", "Computers", "Scheduled report.", "127.0.0.1:" & sink.Port, 1)

            ' The form takes its task name from this global, so it must be set before
            ' Application.Run.
            ScheduleGlobals.gstrCurrentTaskName = "Computers"
            Application.Run(New ScheduleReportForm())

            ' Each report is exported as <Report Title>.CSV under exportFolder\<task>.
            Dim exported As String = Path.Combine(exportFolder, "Computers")
            Dim general As String = File.ReadAllText(Path.Combine(exported, "General.CSV"))
            For Each computer As String In {"WS01", "WS02", "SRV01", "SRV02"}
                Assert.Contains("""" & computer & """", general)
            Next
            Assert.Contains("Windows Server 2019 Standard", File.ReadAllText(Path.Combine(exported, "Operating System.CSV")))
            ' The report databases are removed when the run ends.
            Assert.Empty(Directory.GetFiles(exported, "*.ark"))
            Assert.EndsWith("Schedule End: Computers", File.ReadAllLines(logFile).Last())

            ' One mail a report, each with its report as HTML in a zip.
            Assert.Equal(2, sink.Messages.Count)
            Dim mail As String = sink.Messages(0)
            Assert.Contains("Subject: Computers", mail)
            ' Finds the General.zip attachment, with or without quotes around the name, skips its
            ' part headers up to the blank line, and captures the base64 body that follows.
            Dim zip As Match = Regex.Match(mail, "name=""?General\.zip""?.*?\r\n\r\n([A-Za-z0-9+/=\r\n]+)", RegexOptions.Singleline)
            Assert.True(zip.Success, mail)
            ' Decodes the base64 into a zip held in memory and opens its General.HTML entry.
            Using archive As New ZipArchive(New MemoryStream(Convert.FromBase64String(zip.Groups(1).Value)))
                Using reader As New StreamReader(archive.GetEntry("General.HTML").Open())
                    Assert.Contains("<td>WS01</td>", reader.ReadToEnd())
                End Using
            End Using
        End Using
    End Sub

End Class
