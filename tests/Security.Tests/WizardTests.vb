Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports Pelvera.ARKAD.Wizards
Imports ARKADCollectionCOM.Support

''' <summary>
''' The uninstall wizard (part 002): its instance check, each cleanup chosen on the form, and the
''' shutdown that asks Windows Installer (the stubs/MsiExec stand-in) for the removal.
''' </summary>
Public Class WizardTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own data folder, named with a fresh GUID in "N" form (32 hex
    ''' digits, no dashes), so tests never share files; Dispose deletes it with everything inside.
    ''' </summary>
    Private ReadOnly dataFolder As String = Path.Combine(Path.GetTempPath(), "wizard-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The wizard finds its data folder through the install state beside the startup program, so
    ''' writing this file points it at dataFolder.
    ''' </summary>
    Private ReadOnly installState As String = Path.Combine(Application.StartupPath, "ARKADInstaller.InstallState")
    Private ReadOnly settingsDB As String

    Public Sub New()
        Directory.CreateDirectory(dataFolder)
        ' The state has the same shape TestDataFolder writes: a Hashtable whose
        ' _reserved_nestedSavedStates entry holds one nested dictionary mapping ProgramData to the
        ' data folder.
        Dim nested As New Hashtable From {{"ProgramData", dataFolder}}
        Using stream As FileStream = File.Create(installState)
            Call New SoapFormatter().Serialize(stream, New Hashtable From {{"_reserved_nestedSavedStates", New IDictionary() {nested}}})
        End Using
        settingsDB = Path.Combine(dataFolder, "ARKADSettings.src")
        ' ADOX creates an empty Jet database, and ExecuteSQLCommand returns True on success. The
        ' one schedule row gives the task-table cleanup something to empty.
        Dim db As Object = CreateObject("ADOX.Catalog")
        db.Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & settingsDB)
        Assert.True(ActiveDirectory.DirectoryHelpers.ExecuteSQLCommand(settingsDB, "CREATE TABLE [tblScheduleMain] ([Task Name] Text(255), [Report Type] Text(10))", False))
        Assert.True(ActiveDirectory.DirectoryHelpers.ExecuteSQLCommand(settingsDB, "INSERT INTO [tblScheduleMain] VALUES ('Nightly', '0')", False))
        ' These three empty files plus ARKADSettings.src make four *.src files for the
        ' worker-files cleanup to remove.
        For Each name As String In {"ARKADCustom.src", "SavedFilters.src", "ARKADPermissionsRpt.src"}
            File.WriteAllText(Path.Combine(dataFolder, name), "")
        Next
    End Sub

    ''' <summary>
    ''' The install state is removed before the folder; File.Delete does not throw when the file is
    ''' already gone.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(installState)
        Directory.Delete(dataFolder, True)
    End Sub

    ''' <summary>002's My.MyApplication (001 has a class of the same name too).</summary>
    Private Shared ReadOnly WizardApplication As Type = GetType(CleanupUninstallWizard).Assembly.GetType("My.MyApplication")

    ''' <summary>002's My.Application.</summary>
    Private Shared Function WizardApp() As Object
        Return GetType(CleanupUninstallWizard).Assembly.GetType("My.MyProject").GetProperty("Application", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).GetValue(Nothing)
    End Function

    ''' <summary>
    ''' Show creates the form's controls before the test ticks boxes, and PerformClick runs the
    ''' Finish handler. Using disposes the form even when that handler throws.
    ''' </summary>
    Private Shared Sub Finish(ByVal choose As Action(Of CleanupUninstallWizard))
        Using wizard As New CleanupUninstallWizard()
            wizard.Show()
            choose(wizard)
            wizard.cmdFinish.PerformClick()
        End Using
    End Sub

    <Fact>
    Public Sub ARunningScheduleProgramStopsTheWizard()
        ' A copy of sleep named ARKADSchedule runs a process with that name for 30 seconds. The
        ' 300 ms pause lets it start, so the check returns True while it runs and False once it
        ' has been killed and has exited.
        Dim fake As String = Path.Combine(dataFolder, "ARKADSchedule")
        File.Copy("/bin/sleep", fake)
        Using running As Process = Process.Start(New ProcessStartInfo(fake, "30") With {.UseShellExecute = False})
            Threading.Thread.Sleep(300)
            ' The True argument lets Activator call the class's non-public constructor.
            Assert.True(Activator.CreateInstance(WizardApplication, True).EnsureApplicationInstanceRunning())
            running.Kill()
            running.WaitForExit()
        End Using
        Assert.False(Activator.CreateInstance(WizardApplication, True).EnsureApplicationInstanceRunning())
    End Sub

    <Fact>
    Public Sub ScheduleTasksCleanupEmptiesTheTaskTables()
        Finish(Sub(w) w.chkScheduleTasks.Checked = True)
        Dim rows As Integer = ActiveDirectory.DirectoryHelpers.GetRecordCount("[tblScheduleMain]", settingsDB)
        ' The rows are gone but the database file itself must remain.
        Assert.Equal(0, rows)
        Assert.True(File.Exists(settingsDB))
    End Sub

    <Fact>
    Public Sub StoredProfilesCleanupRemovesEveryProfile()
        ' The user name is unique per run. GetProfiles must still be empty afterwards, so the
        ' cleanup has to remove every stored profile, not just this one.
        Dim user As String = "wizard-" & Guid.NewGuid().ToString("N") & "@corp.test"
        Assert.True(ProfileManagerBase.AddProfile(user, "Secret#1"))
        Finish(Sub(w) w.chkStoredProfiles.Checked = True)
        Assert.Empty(ProfileManagerBase.GetProfiles())
    End Sub

    <Fact>
    Public Sub WorkerFilesCleanupDeletesTheDataFiles()
        Finish(Sub(w) w.chkWorkerFiles.Checked = True)
        Assert.Empty(Directory.GetFiles(dataFolder, "*.src"))
    End Sub

    <Fact>
    Public Sub UninstallChoiceStartsRemovalAtShutdown()
        ' The output folder is five levels below the folder holding stubs/MsiExec. Putting that
        ' folder first on PATH makes its MsiExec the one found, and it records its command line in
        ' MsiExec.log.
        Dim msiExecFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/MsiExec"))
        Dim request As String = Path.Combine(msiExecFolder, "MsiExec.log")
        ' Deleting the old log keeps a request left by an earlier run from passing the test.
        File.Delete(request)
        Environment.SetEnvironmentVariable("PATH", msiExecFolder & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Dim log As String = Path.Combine(dataFolder, "ARKADErrorLog.txt")
        File.WriteAllText(log, "")

        Finish(Sub(w) w.chkUninstallProduct.Checked = True)
        ' The Finish click must set UninstallRequested on the wizard's application object, which
        ' is read here by reflection.
        Assert.True(CBool(WizardApplication.GetField("UninstallRequested", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(WizardApp())))
        ' OnShutdown is invoked directly because no application loop runs that would call it.
        GetType(Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase).GetMethod("OnShutdown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(WizardApp(), Nothing)

        ' The request file can appear after OnShutdown returns, so the test polls up to 50 times
        ' at 100 ms, about 5 seconds.
        For i As Integer = 1 To 50
            If File.Exists(request) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Contains("/uninstall {01A98B9E-D200-4809-B795-22ACC0D08227} /qb-", File.ReadAllText(request))
        ' Shutdown removes the error log, yet the settings database stays because no other cleanup
        ' was chosen.
        Assert.False(File.Exists(log))
        Assert.True(File.Exists(settingsDB))
    End Sub
End Class
