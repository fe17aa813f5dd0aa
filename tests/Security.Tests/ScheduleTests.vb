Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports ARKADCollectionCOM.Support
Imports ScheduleReporter

''' <summary>
''' ARKADSchedule (part 005): its start, which stops at the settings database, the task row and
''' the licence check, and behind that check the form's run of an Active Directory task against
''' the test DC, which exports and mails the reports.
''' </summary>
Public Class ScheduleTests
    Implements IDisposable

    Private Shared ReadOnly Dc As DcSettings = DcSettings.Load()
    Private ReadOnly data As New TestDataFolder()
    Private ReadOnly dataFolder As String = data.Folder
    Private ReadOnly exportFolder As String = Path.Combine(data.Root, "export")
    Private Shared ReadOnly ProgramFolder As String = TestDataFolder.ProgramFolder
    Private ReadOnly settingsDB As String = Path.Combine(dataFolder, "ARKADSettings.src")
    Private ReadOnly logFile As String = Path.Combine(dataFolder, "ARKADErrorLog.Log")

    Public Sub Dispose() Implements IDisposable.Dispose
        data.Dispose()
    End Sub

    Private Sub CreateSettingsDatabase()
        SettingsDatabase.Create(settingsDB)
    End Sub

    Private Sub Insert(table As String, ParamArray values As Object())
        SettingsDatabase.Insert(settingsDB, table, values)
    End Sub

    ''' <summary>Runs ARKADSchedule.exe for a task and returns the log lines it wrote.</summary>
    Private Function RunProgram(task As String) As String()
        Dim before As Integer = If(File.Exists(logFile), File.ReadAllLines(logFile).Length, 0)
        Using program As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(ProgramFolder, "ARKADSchedule.exe") & """ """ & task & """") With {.UseShellExecute = False})
            Assert.True(program.WaitForExit(60000))
        End Using
        Return File.ReadAllLines(logFile).Skip(before).Where(Function(l) l.Contains("SCHEDULE-Main")).Select(Function(l) l.Substring(l.IndexOf("SCHEDULE-Main"))).ToArray()
    End Function

    <Fact>
    Public Sub StartStopsAtTheSettingsDatabaseTheTaskAndTheLicence()
        Assert.Equal({"SCHEDULE-Main" & vbTab & "Schedule Start: Computers", "SCHEDULE-Main" & vbTab & "Could not find the schedule information database.", "SCHEDULE-Main" & vbTab & "Schedule End: Computers"}, RunProgram("Computers"))

        CreateSettingsDatabase()
        Insert("tblScheduleMain", "Computers", 0)
        Assert.Equal("SCHEDULE-Main" & vbTab & "Could not find task info in schedlue database.", RunProgram("Nightly")(1))

        Assert.Equal({"SCHEDULE-Main" & vbTab & "Schedule Start: Computers", "SCHEDULE-Main" & vbTab & "CheckEval method returned FALSE.", "SCHEDULE-Main" & vbTab & "Schedule End: Computers"}, RunProgram("Computers"))
    End Sub

    <Fact>
    Public Sub FormRunsAnActiveDirectoryTaskIntoExportsAndMail()
        Dim host As String = Dc.HostName & "." & Dc.Realm
        Assert.True(ProfileManagerBase.AddProfile((Dc.User), (Dc.Password)))
        Using sink As New SmtpSink()
            CreateSettingsDatabase()
            Insert("tblScheduleMain", "Computers", 0)
            Insert("tblScheduledReports", "Computers", "ComputerAccountReport1", "ComputerAccount", "General", 0)
            Insert("tblScheduledReports", "Computers", "ComputerAccountReport3", "ComputerAccount", "Operating System", 0)
            Insert("tblScheduledHosts", "Computers", Dc.Realm, host, Dc.User)
            Insert("tblExportSettings", "Computers", 1, exportFolder, "CSV", "", "No", 1, "HTML", "admin@corp.test", "arkad@corp.test", "Computers", "Scheduled report.", "127.0.0.1:" & sink.Port, 1)

            ScheduleGlobals.gstrCurrentTaskName = "Computers"
            Application.Run(New ScheduleReportForm())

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
            Dim zip As Match = Regex.Match(mail, "name=""?General\.zip""?.*?\r\n\r\n([A-Za-z0-9+/=\r\n]+)", RegexOptions.Singleline)
            Assert.True(zip.Success, mail)
            Using archive As New ZipArchive(New MemoryStream(Convert.FromBase64String(zip.Groups(1).Value)))
                Using reader As New StreamReader(archive.GetEntry("General.HTML").Open())
                    Assert.Contains("<td>WS01</td>", reader.ReadToEnd())
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>A local SMTP server that accepts every message and keeps its text.</summary>
    Private NotInheritable Class SmtpSink
        Implements IDisposable
        Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
        Public ReadOnly Messages As New List(Of String)

        Public Sub New()
            listener.Start()
            Call New Threading.Thread(AddressOf Serve) With {.IsBackground = True}.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Private Sub Serve()
            Try
                Do
                    Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                        Dim reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                        writer.WriteLine("220 sink")
                        Dim line As String = reader.ReadLine()
                        Do While line IsNot Nothing AndAlso Not line.StartsWith("QUIT")
                            If line.StartsWith("DATA") Then
                                writer.WriteLine("354 go on")
                                Dim text As New Text.StringBuilder()
                                line = reader.ReadLine()
                                Do Until line = "."
                                    text.Append(line).Append(vbCrLf)
                                    line = reader.ReadLine()
                                Loop
                                SyncLock Messages
                                    Messages.Add(text.ToString())
                                End SyncLock
                            End If
                            writer.WriteLine("250 OK")
                            line = reader.ReadLine()
                        Loop
                        writer.WriteLine("221 bye")
                    End Using
                Loop
            Catch ex As SocketException
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            listener.Stop()
        End Sub
    End Class

End Class
