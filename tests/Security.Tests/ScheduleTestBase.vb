Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports ARKADCollectionCOM.Support

''' <summary>
''' What the tests of ARKADSchedule (part 005) share: a data folder of their own, named by
''' ARKADCONFIGMANAGER.xml through the install state beside the program, the settings database
''' made from its schema script, and its rows.
''' </summary>
Public MustInherit Class ScheduleTestBase
    Implements IDisposable

    Friend Shared ReadOnly Dc As DcSettings = DcSettings.Load()
    Private ReadOnly dataRoot As String = Path.Combine(Path.GetTempPath(), "schedule-" & Guid.NewGuid().ToString("N"))
    ''' <summary>The data folder that ARKADCONFIGMANAGER.xml names.</summary>
    Protected ReadOnly dataFolder As String = Path.Combine(dataRoot, "ARKAD")
    Protected ReadOnly exportFolder As String = Path.Combine(dataRoot, "export")
    ''' <summary>The test's output folder, where ARKADSchedule.exe is.</summary>
    Protected Shared ReadOnly ProgramFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly installState As String = Path.Combine(ProgramFolder, "ARKADInstaller.InstallState")
    Private ReadOnly settingsDB As String = Path.Combine(dataFolder, "ARKADSettings.src")
    Protected ReadOnly logFile As String = Path.Combine(dataFolder, "ARKADErrorLog.Log")

    Public Sub New()
        Directory.CreateDirectory(dataFolder)
        ' The install state beside the program names the folder of ARKADCONFIGMANAGER.xml, which
        ' names the data folder; this process reads that file directly.
        Dim nested As New Hashtable From {{"ProgramData", dataRoot}}
        Using stream As FileStream = File.Create(installState)
            Call New SoapFormatter().Serialize(stream, New Hashtable From {{"_reserved_nestedSavedStates", New IDictionary() {nested}}})
        End Using
        File.WriteAllText(Path.Combine(dataRoot, Common.CONFIG_FILE), "<ProductConfig><CommonAppDataPath>" & dataFolder & "</CommonAppDataPath></ProductConfig>")
        Common.mstrAppdataConfigurationFilePath = Path.Combine(dataRoot, Common.CONFIG_FILE)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(installState)
        Common.mstrAppdataConfigurationFilePath = String.Empty
        Directory.Delete(dataRoot, True)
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
