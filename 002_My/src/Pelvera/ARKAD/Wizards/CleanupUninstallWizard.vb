Imports System.IO
Imports ARKADCollectionCOM.Support
Imports ArkadCommon
Imports Pelvera.Windows.Application.Logging
Imports Pelvera.Windows.Management

Namespace Pelvera.ARKAD.Wizards
''' <summary>
''' The uninstall wizard: one choice for each CleanupSettings flag. Finish carries out the chosen
''' cleanups; choosing uninstall leaves the removal to the application's Shutdown.
''' </summary>
Public Class CleanupUninstallWizard

    Private Const MODULE_NAME As String = "CleanupUninstallWizard"

    ''' <summary>The settings-database tables that hold scheduled tasks, keyed by [Task Name].</summary>
    Private Shared ReadOnly ScheduleTaskTables As String() = {"tblScheduleMain", "tblScheduledReports", "tblScheduledHosts", "tblExportSettings",
                                                              "tblBrSecurityRptDetails", "tblBRSecurityRptADUserList", "tblBRSecurityRptADContainerList"}

    ''' <summary>
    ''' Each checkbox maps to one CleanupSettings flag. Cleanup runs on the UI thread under the wait
    ''' cursor, and the wizard closes once it returns.
    ''' </summary>
    Private Sub cmdFinish_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdFinish.Click
        Dim settings As New CleanupSettings()
        settings.CleanupScheduleTasks = chkScheduleTasks.Checked
        settings.CleanupStoredProfiles = chkStoredProfiles.Checked
        settings.CleanupWorkerFiles = chkWorkerFiles.Checked
        settings.UninstallProduct = chkUninstallProduct.Checked
        Cursor = Cursors.WaitCursor
        Cleanup(settings)
        Cursor = Cursors.Default
        Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Close()
    End Sub

    ''' <summary>Carries out the chosen cleanups in the data folder named by the install state.</summary>
    Friend Shared Sub Cleanup(ByVal settings As CleanupSettings)
        ' The settings database and the worker files are all found in this one folder, so every
        ' file step below depends on this value.
        Dim strDataFolder As String = RetrieveDataFromInstallState("ProgramData")
        If settings.CleanupScheduleTasks Then
            Dim strSettingsDB As String = Path.Combine(strDataFolder, DB_NAME_SETTINGS_DATABASE)
            ' Without a settings database there are no task tables to empty, so the whole step is
            ' skipped. A table that fails to empty is logged, and the remaining tables are still
            ' tried.
            If File.Exists(strSettingsDB) Then
                For Each strTable As String In ScheduleTaskTables
                    If Not ActiveDirectory.DirectoryHelpers.DeleteTableRows("[" & strTable & "]", strSettingsDB) Then Log("CleanupScheduleTasks", "Could not empty " & strTable)
                Next
            End If
        End If
        If settings.CleanupStoredProfiles Then
            ' Profiles are handled one at a time. A credential that can't be deleted is logged,
            ' and the loop moves on to the next profile.
            For Each strProfile As String In ProfileManagerBase.GetProfiles()
                Try
                    StoredCredential.Delete(strProfile, StoredCredentialType.Generic)
                Catch ex As Exception
                    Log("CleanupStoredProfiles", ex.Message)
                End Try
            Next
        End If
        If settings.CleanupWorkerFiles Then
            ' This runs after the task tables are emptied, so choosing both empties the settings
            ' database's tables before the file itself is deleted. Each failed delete is logged
            ' separately.
            For Each strFile As String In New String() {DB_NAME_SETTINGS_DATABASE, DB_NAME_CUSTOM_REPORTS_DATABASE, DB_NAME_SAVED_FILTERS_DATABASE, DB_NAME_PERMISSIONS_REPORTS_DATABASE}
                Try
                    File.Delete(Path.Combine(strDataFolder, strFile))
                Catch ex As Exception
                    Log("CleanupWorkerFiles", ex.Message)
                End Try
            Next
        End If
        ' The flag is set last, after all the file cleanups have finished.
        If settings.UninstallProduct Then My.Application.UninstallRequested = True
    End Sub

    Private Shared Sub Log(ByVal strFunctionName As String, ByVal strMessage As String)
        ' With no active error log writer the message is dropped, so cleanup failures then go
        ' unrecorded.
        If ErrorLog.ActiveErrorLogWriter IsNot Nothing Then ErrorLog.ActiveErrorLogWriter.WriteToLog(MODULE_NAME, strFunctionName, strMessage)
    End Sub
End Class
End Namespace
