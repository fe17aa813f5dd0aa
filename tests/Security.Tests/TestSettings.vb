Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports ARKADCollectionCOM.Support

' The parts keep process-wide state (the credential store, report-export counters, the
' application folder), so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The settings database ARKADSettings.src of a task run.</summary>
Friend NotInheritable Class SettingsDatabase
    ''' <summary>Makes the database from the schema script, as the README says.</summary>
    Public Shared Sub Create(file As String)
        Dim root As String = TestDataFolder.ProgramFolder
        Do Until IO.File.Exists(Path.Combine(root, "Security.slnx"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        Dim script As String = IO.File.ReadAllText(Path.Combine(root, "005_ARKADSchedule", "src", "ARKADSettings.sql"))
        Using sqlite As Process = Process.Start(New ProcessStartInfo("sqlite3", """" & file & """") With {.UseShellExecute = False, .RedirectStandardInput = True})
            sqlite.StandardInput.Write(script)
            sqlite.StandardInput.Close()
            sqlite.WaitForExit()
            Assert.Equal(0, sqlite.ExitCode)
        End Using
    End Sub

    ''' <summary>Adds a row to a table, the values in the table's column order.</summary>
    Public Shared Sub Insert(file As String, table As String, ParamArray values As Object())
        Using cn As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file)
            cn.Open()
            Dim cmd As New OleDb.OleDbCommand("INSERT INTO [" & table & "] VALUES (" & String.Join(",", values.Select(Function(v) "?")) & ")", cn)
            For Each value In values
                cmd.Parameters.AddWithValue("?", value)
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class

''' <summary>The test DC's settings: the environment first, then the settings file.</summary>
Friend NotInheritable Class DcSettings
    Public Host, Realm, HostName, AdminUser, Password, DomainSid As String

    Public Shared Function Load() As DcSettings
        Dim values As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim file As String = Environment.GetEnvironmentVariable("DC_SETTINGS")
        If String.IsNullOrEmpty(file) Then file = Path.Combine(Path.GetTempPath(), "security-dc", "dc.settings")
        If IO.File.Exists(file) Then
            For Each line As String In IO.File.ReadAllLines(file)
                Dim eq As Integer = line.IndexOf("="c)
                If eq > 0 Then values(line.Substring(0, eq).Trim()) = line.Substring(eq + 1).Trim()
            Next
        End If
        Dim s As New DcSettings
        s.Host = Setting(values, "DC_HOST")
        s.Realm = Setting(values, "DC_REALM").ToLowerInvariant()
        s.HostName = Setting(values, "DC_HOSTNAME").ToLowerInvariant()
        s.AdminUser = Setting(values, "DC_ADMIN_USER")
        s.Password = Setting(values, "DC_ADMIN_PASSWORD")
        s.DomainSid = Setting(values, "DC_DOMAIN_SID")
        Return s
    End Function

    Private Shared Function Setting(values As Dictionary(Of String, String), name As String) As String
        Dim v As String = Environment.GetEnvironmentVariable(name)
        If String.IsNullOrEmpty(v) AndAlso Not values.TryGetValue(name, v) Then
            Throw New InvalidOperationException(name & " is not set: start the test DC with scripts/dc.sh start")
        End If
        Return v
    End Function

    ''' <summary>The administrator as a user principal name, e.g. Administrator@corp.test.</summary>
    Public ReadOnly Property User As String
        Get
            Return AdminUser & "@" & Realm
        End Get
    End Property

    ''' <summary>DC=corp,DC=test</summary>
    Public ReadOnly Property BaseDn As String
        Get
            Return "DC=" & String.Join(",DC=", Realm.Split("."c))
        End Get
    End Property

    Public Function Dn(relative As String) As String
        Return relative & "," & BaseDn
    End Function

    Public Function AdsPath(dnOrRelative As String) As String
        Return "LDAP://" & Host & "/" & dnOrRelative
    End Function
End Class

''' <summary>
''' A data folder for the programs in a temporary folder: ARKADCONFIGMANAGER.xml names it; this
''' process reads that file directly, a program started from the test's output folder finds it
''' through the install state beside the program.
''' </summary>
Friend NotInheritable Class TestDataFolder
    Implements IDisposable

    ''' <summary>The test's output folder, where the programs are.</summary>
    Public Shared ReadOnly ProgramFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "data-" & Guid.NewGuid().ToString("N"))
    ''' <summary>The data folder that ARKADCONFIGMANAGER.xml names.</summary>
    Public ReadOnly Folder As String = Path.Combine(Root, "ARKAD")
    Private ReadOnly installState As String = Path.Combine(ProgramFolder, "ARKADInstaller.InstallState")

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim nested As New Hashtable From {{"ProgramData", Root}}
        Using stream As FileStream = IO.File.Create(installState)
            Call New SoapFormatter().Serialize(stream, New Hashtable From {{"_reserved_nestedSavedStates", New IDictionary() {nested}}})
        End Using
        IO.File.WriteAllText(Path.Combine(Root, Common.CONFIG_FILE), "<ProductConfig><CommonAppDataPath>" & Folder & "</CommonAppDataPath></ProductConfig>")
        Common.mstrAppdataConfigurationFilePath = Path.Combine(Root, Common.CONFIG_FILE)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(installState)
        Common.mstrAppdataConfigurationFilePath = String.Empty
        Directory.Delete(Root, True)
    End Sub
End Class
