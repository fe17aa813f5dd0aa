Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' What the tests of ARKADSchedule (part 005) share: a data folder of their own
''' (TestDataFolder), the settings database made from its schema script, and its rows.
''' </summary>
Public MustInherit Class ScheduleTestBase
    Implements IDisposable

    ''' <summary>
    ''' One DcSettings instance, loaded when the class is first used, is shared by every derived
    ''' test class, so all tests talk to the same domain controller with the same credentials.
    ''' </summary>
    Friend Shared ReadOnly Dc As DcSettings = DcSettings.Load()
    ''' <summary>
    ''' Each test instance gets its own TestDataFolder. The fields below are derived from it, and
    ''' instance initializers run in declaration order, so this field must stay above them.
    ''' </summary>
    Private ReadOnly data As New TestDataFolder()
    Protected ReadOnly dataFolder As String = data.Folder
    ''' <summary>
    ''' Exports go under the folder's Root rather than the data folder. Tests pass this path to the
    ''' task and then read each report from exportFolder\&lt;task name&gt;.
    ''' </summary>
    Protected ReadOnly exportFolder As String = Path.Combine(data.Root, "export")
    Protected Shared ReadOnly ProgramFolder As String = TestDataFolder.ProgramFolder
    ''' <summary>
    ''' CreateSettingsDatabase writes this file with sqlite3 and Insert opens it through Jet OLE DB,
    ''' so both depend on this one path.
    ''' </summary>
    Private ReadOnly settingsDB As String = Path.Combine(dataFolder, "ARKADSettings.src")
    ''' <summary>
    ''' The program and the form append to this log. Tests read only the lines they need, counting
    ''' from a baseline or looking for a marker.
    ''' </summary>
    Protected ReadOnly logFile As String = Path.Combine(dataFolder, "ARKADErrorLog.Log")

    ''' <summary>
    ''' Overridable so a derived class can release more; an override should still call this so the
    ''' data folder is released.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        data.Dispose()
    End Sub

    ''' <summary>Makes the settings database from the schema script, as the README says.</summary>
    Protected Sub CreateSettingsDatabase()
        Dim root As String = ProgramFolder
        ' Climbs from ProgramFolder to the directory holding Security.slnx, where the
        ' 005_ARKADSchedule sources sit. TrimEnd removes a trailing "/" so GetDirectoryName
        ' returns the parent: for example "/repo/bin/" becomes "/repo" rather than "/repo/bin".
        Do Until File.Exists(Path.Combine(root, "Security.slnx"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        Dim script As String = File.ReadAllText(Path.Combine(root, "005_ARKADSchedule", "src", "ARKADSettings.sql"))
        ' The schema script is piped to sqlite3's standard input, and the database path is quoted
        ' so spaces survive. Redirecting input requires UseShellExecute = False.
        Using sqlite As Process = Process.Start(New ProcessStartInfo("sqlite3", """" & settingsDB & """") With {.UseShellExecute = False, .RedirectStandardInput = True})
            sqlite.StandardInput.Write(script)
            ' Closing standard input ends sqlite3's input so it can exit. Without it, WaitForExit
            ' would block.
            sqlite.StandardInput.Close()
            sqlite.WaitForExit()
            ' Any nonzero exit from sqlite3 fails the test.
            Assert.Equal(0, sqlite.ExitCode)
        End Using
    End Sub

    ''' <summary>
    ''' Inserts one row by position, so the values must match the table's column count and order.
    ''' For example, Insert("tblScheduleMain", "Computers", 0) runs "INSERT INTO [tblScheduleMain]
    ''' VALUES (?,?)". OLE DB binds "?" by order, so the parameter names don't matter.
    ''' </summary>
    Protected Sub Insert(table As String, ParamArray values As Object())
        Using cn As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & settingsDB)
            cn.Open()
            Dim cmd As New OleDb.OleDbCommand("INSERT INTO [" & table & "] VALUES (" & String.Join(",", values.Select(Function(v) "?")) & ")", cn)
            For Each value In values
                cmd.Parameters.AddWithValue("?", value)
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The fields of each line of an exported CSV report.</summary>
    Friend Shared Function CsvRows(file As String) As List(Of String())
        ' TextFieldParser keeps quoted fields whole, commas included. Each list entry holds one
        ' record's fields.
        Dim rows As New List(Of String())
        Using p As New FileIO.TextFieldParser(file) With {.Delimiters = {","}, .HasFieldsEnclosedInQuotes = True}
            While Not p.EndOfData
                rows.Add(p.ReadFields())
            End While
        End Using
        Return rows
    End Function

    ''' <summary>A local SMTP server that accepts every message and keeps its text.</summary>
    Friend NotInheritable Class SmtpSink
        Implements IDisposable
        ''' <summary>
        ''' Port 0 lets the system pick a free loopback port; the Port property reads back the real
        ''' one after Start.
        ''' </summary>
        Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
        ''' <summary>
        ''' Filled by the server thread under SyncLock on this list.
        ''' </summary>
        Public ReadOnly Messages As New List(Of String)

        Public Sub New()
            listener.Start()
            ' A background thread does not keep the test process alive. Serve runs until Dispose
            ' stops the listener.
            Call New Threading.Thread(AddressOf Serve) With {.IsBackground = True}.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        ''' <summary>
        ''' Serves one client at a time: it greets with 220, answers DATA with 354, and stores every
        ''' line up to the lone "." joined with CRLF. Every other command, and the end of each
        ''' message, gets 250. QUIT or a closed connection ends the session with 221.
        ''' </summary>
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

        ''' <summary>
        ''' Stopping the listener makes the blocked AcceptTcpClient throw, and Serve's catch blocks
        ''' end the thread quietly.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            listener.Stop()
        End Sub
    End Class

End Class
