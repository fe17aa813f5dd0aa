Imports System.IO

''' <summary>
''' What the tests of ARKADSchedule (part 005) share: a data folder of their own
''' (TestDataFolder), the settings database made from its schema script, and its rows.
''' </summary>
Public MustInherit Class ScheduleTestBase
    Implements IDisposable

    Friend Shared ReadOnly Dc As DcSettings = DcSettings.Load()
    Private ReadOnly data As New TestDataFolder()
    Protected ReadOnly dataFolder As String = data.Folder
    Protected ReadOnly exportFolder As String = Path.Combine(data.Root, "export")
    Protected Shared ReadOnly ProgramFolder As String = TestDataFolder.ProgramFolder
    Private ReadOnly settingsDB As String = Path.Combine(dataFolder, "ARKADSettings.src")
    Protected ReadOnly logFile As String = Path.Combine(dataFolder, "ARKADErrorLog.Log")

    Public Sub Dispose() Implements IDisposable.Dispose
        data.Dispose()
    End Sub

    ''' <summary>Makes the settings database from the schema script, as the README says.</summary>
    Protected Sub CreateSettingsDatabase()
        Dim root As String = ProgramFolder
        Do Until File.Exists(Path.Combine(root, "Security.slnx"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        Dim script As String = File.ReadAllText(Path.Combine(root, "005_ARKADSchedule", "src", "ARKADSettings.sql"))
        Using sqlite As Process = Process.Start(New ProcessStartInfo("sqlite3", """" & settingsDB & """") With {.UseShellExecute = False, .RedirectStandardInput = True})
            sqlite.StandardInput.Write(script)
            sqlite.StandardInput.Close()
            sqlite.WaitForExit()
            Assert.Equal(0, sqlite.ExitCode)
        End Using
    End Sub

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

End Class
