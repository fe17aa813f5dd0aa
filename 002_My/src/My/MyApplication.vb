' Runs the application-level events for the uninstall wizard: startup, shutdown and exception
' reporting. Startup sets the working folder, hooks the UI-thread exception handler, starts the
' error log and cancels the run when logging cannot start or a process named ARKAD or
' ARKADSchedule is running. At shutdown, if UninstallRequested has been set to True, it launches
' Windows Installer to remove the product. It then closes the error log writer and deletes the log
' file from the program data folder. Exceptions on the UI thread and those left unhandled both end
' in a message box and, when a writer is active, a log entry.
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.IO
Imports Microsoft.Win32
Imports Pelvera.Windows.Application.Logging
Imports ArkadCommon

Imports Pelvera.ARKAD.Wizards

Namespace My
Partial Friend Class MyApplication

#Region " Variables "
    ''' <summary>
    ''' Filled by StartupErrorLog and closed in the Shutdown handler before the log file it writes
    ''' is deleted.
    ''' </summary>
    Dim m_objErrorLogWriter As Pelvera.Windows.Application.Logging.IErrorLogWriter
#End Region

    ''' <summary>
    ''' Read only when the application shuts down; leaving it False skips the uninstaller launch and
    ''' the log deletion.
    ''' </summary>
    Friend UninstallRequested As Boolean = False

#Region " Application Events "
    Private Sub MyApplication_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown
        If UninstallRequested = True Then
            Try
                ' Process.Start returns without waiting, so Windows Installer keeps running while
                ' this process goes on to exit.
                Diagnostics.Process.Start("MsiExec.exe", "/uninstall  {01A98B9E-D200-4809-B795-22ACC0D08227} /qb-")

                ' The folder comes from the installer state, e.g. with no state file the path is
                ' the default folder plus "\ARKADErrorLog.txt", the same name as
                ' UNINSTALL_ERROR_LOG_FILE_NAME.
                If System.IO.File.Exists(RetrieveDataFromInstallState("ProgramData") + "\ARKADErrorLog.txt") = True Then
                    ' The writer is closed first so that the file is released before the delete.
                    ErrorLog.CloseErrorLogWriter(m_objErrorLogWriter)
                    System.IO.File.Delete(RetrieveDataFromInstallState("ProgramData") + "\ARKADErrorLog.txt")
                End If
            Catch ex As System.Exception
                MessageBox.Show("ARKAD Uninstall Wizard is unable to invoke Windows Installer program to remove ARKAD application" + vbNewLine + vbNewLine + ex.Message + "Please uninstall ARKAD application manually using 'Add/Remove programs' applet available in the Control Panel", "ARKAD Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Try
                    ' Opens the Control Panel's program removal page as a manual route; a failure
                    ' here is ignored so shutdown still completes.
                    Diagnostics.Process.Start("control.exe", "appwiz.cpl")
                Catch
                End Try
            End Try
        End If
    End Sub

    Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
        ' Relative paths used later resolve against the Desktop, made first where the profile has none.
        Environment.CurrentDirectory = IO.Directory.CreateDirectory(Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)).FullName
        ' Windows Forms raises this event for exceptions on the UI thread; exceptions from other
        ' sources reach OnUnhandledException instead.
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf OnThreadException
        Control.CheckForIllegalCrossThreadCalls = False
        System.Windows.Forms.Application.EnableVisualStyles()

        ApplicationVersion()
        ' Logging starts before the running-instance check because that check's Catch blocks write
        ' to ErrorLog.ActiveErrorLogWriter.
        Dim bStartLogging As Boolean = StartupErrorLog()

        If bStartLogging = False Then
            ' Cancelling the Startup event ends the application before any main form is shown.
            e.Cancel = True
            Exit Sub
        End If

        If EnsureApplicationInstanceRunning() = True Then 'Uninstall program cannot be run when the application is running
            MessageBox.Show("ARKAD Uninstall Wizard is unable to proceed as ARKAD application is running currently. Close all ARKAD application instances and try again.", "ARKAD Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            e.Cancel = True
        End If
    End Sub

    Private Sub ApplicationVersion()
        Dim fvi As FileVersionInfo = Nothing
        Try
            fvi = FileVersionInfo.GetVersionInfo(System.Windows.Forms.Application.ExecutablePath)
        Catch exp As Exception
            fvi = Nothing
        End Try
    End Sub

    Private Function StartupErrorLog() As Boolean
        Dim bSuccess As Boolean = False
        Try
            ' Any exception while creating or configuring the writer leaves bSuccess False, which
            ' cancels startup; the two library-specific exceptions only change the message text.
            m_objErrorLogWriter = ErrorLog.CreateErrorLogWriter(LogFileType.Text)
            m_objErrorLogWriter.ProductName = "ARKAD"
            m_objErrorLogWriter.ProductLongName = "ARK for Active Directory"
            m_objErrorLogWriter.ProductVersion = "9.0.00"
            m_objErrorLogWriter.ErrorLogPath = ARKADCollectionCOM.Support.Common.RetrieveDataFromConfiguration()

            bSuccess = True
        Catch ex1 As Pelvera.Windows.Application.Logging.FileOpenFailedException
            MessageBox.Show("ARKAD is unable to proceed." + vbNewLine + vbNewLine + "The following error occurred while opening error log file:" + vbNewLine + ex1.Message, "ARKAD", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex2 As Pelvera.Windows.Application.Logging.HeaderCheckingFailedException
            MessageBox.Show("ARKAD is unable to proceed." + vbNewLine + vbNewLine + "The following error occurred while retrieving log file header information:" + vbNewLine + ex2.Message, "ARKAD", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MessageBox.Show("ARKAD is unable to proceed." + vbNewLine + vbNewLine + "The following error occurred while creating error log file:" + vbNewLine + ex.Message, "ARKAD", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return bSuccess
    End Function

#End Region

    ''' <summary>
    ''' Processes named ARKAD are checked first and ARKADSchedule only when none is found. Any
    ''' exception counts as running, so the uninstall is blocked whenever the check cannot complete.
    ''' </summary>
    Public Function EnsureApplicationInstanceRunning() As Boolean
        Dim bExisting As Boolean = False
        Dim processList As System.Diagnostics.Process() = Nothing
        Try
            processList = System.Diagnostics.Process.GetProcessesByName("ARKAD")
            If (processList IsNot Nothing) AndAlso (processList.Length > 0) Then
                bExisting = True
                ' Exit Try jumps past End Try straight to the Return with bExisting set.
                Exit Try
            Else
                processList = Nothing
                processList = System.Diagnostics.Process.GetProcessesByName("ARKADSchedule")
                If (processList IsNot Nothing) AndAlso (processList.Length > 0) Then
                    bExisting = True
                    Exit Try
                End If
            End If
        Catch exp1 As InvalidOperationException
            bExisting = True
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "EnsureApplicationInstanceRunning", exp1.Message)
        Catch exp As Exception
            bExisting = True
            ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "EnsureApplicationInstanceRunning", exp.Message)
        End Try

        Return bExisting
    End Function

#Region " Exception Events "
    Private Sub OnThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        Try
            Dim coreExp As System.Exception = e.Exception
            System.Windows.Forms.MessageBox.Show("The following error occurred: " + vbNewLine + vbNewLine + coreExp.Message, "ARK for Active Directory Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' This handler can fire before logging started or after it failed, so the active
            ' writer is checked for Nothing first.
            If ErrorLog.ActiveErrorLogWriter IsNot Nothing Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "OnThreadException", coreExp)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The empty Catch blocks in both handlers keep a failing message box or log write from raising
    ''' a second exception.
    ''' </summary>
    Private Sub OnUnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
        Try
            Dim coreExp As System.Exception = e.Exception
            System.Windows.Forms.MessageBox.Show("An unhandled exception occurred: " + vbNewLine + vbNewLine + coreExp.Message, "ARK for Active Directory Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            If ErrorLog.ActiveErrorLogWriter IsNot Nothing Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Startup", "OnUnhandledException", coreExp)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region
End Class
End Namespace
