' Modal progress dialog that runs a data collector's callback on a BackgroundWorker and shows its
' progress reports. On first activation it disables Cancel and starts the worker. DoWork finds the
' method named in gProcessingInfo by reflection and calls it with the worker as its only argument.
' ProgressChanged reads the late-bound UserState to update the labels, enable Cancel and step the
' bar, which is why Option Strict is Off. Cancel raises OnCancelClicked, requests cancellation and
' closes the dialog; completion closes it too, after a message if an error was reported.
Option Strict Off
Option Explicit On 

Imports ARKADCollectionCOM.Support
Imports System.Reflection

Namespace ActiveDirectory
Friend Class ProgressDialog
    Inherits System.Windows.Forms.Form

    Dim m_strModName As String = "frmprogressDialog1"
    Private m_intProcessCompleted As Boolean
    Private m_dialogAlreadyLoaded As Boolean
    Private m_blnIsDialogCancelled As Boolean
    Private m_strCurentCount As String
    ''' <summary>
    ''' Must be set before the dialog is shown, because DoWork reads its DataCollectorObject and
    ''' CallBackProcedureName.
    ''' </summary>
    Public gProcessingInfo As StatusUpdaterInfo
    Private m_blnIncludeProgressBar As Boolean
    Public Event OnCancelClicked As ProgressCancelHandler

    Public Delegate Sub ProgressCancelHandler()

    Private Sub cmdOK_OK(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub frmProgressDialog1_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated

        ' Activated fires each time the form regains focus; this flag, reset in Load, starts the
        ' worker only on the first activation.
        If m_dialogAlreadyLoaded Then
            Exit Sub
        End If

        m_dialogAlreadyLoaded = True

        Me.Refresh()

        Me.Cursor = System.Windows.Forms.Cursors.Default

        System.Windows.Forms.Application.DoEvents()

        ' Cancel stays disabled until a progress report enables it, and by then DoWork has turned
        ' on WorkerSupportsCancellation, so CancelAsync cannot throw.
        cmdCancel.Enabled = False

        ' Start the asynchronous operation.
        If (Not BackgroundWorker1.IsBusy) Then
            ' The IsBusy guard avoids the InvalidOperationException that RunWorkerAsync throws
            ' while the worker is already running.
            BackgroundWorker1.RunWorkerAsync()
            m_intProcessCompleted = True
        End If
    End Sub

    Private Sub frmProgressDialog1_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        m_dialogAlreadyLoaded = False

    End Sub

    Public Property IncludeProgressBar() As Boolean
        Get
            Return m_blnIncludeProgressBar
        End Get
        Set(ByVal value As Boolean)
            ' Setting False stores the flag but leaves the bar's visibility as it is.
            If (value = True) Then
                Me.ProgressBar1.Visible = value
            End If
            m_blnIncludeProgressBar = value
        End Set
    End Property

    Public Sub InitializeProgressBar(ByVal maxCount As Long)
        Me.ProgressBar1.Style = Windows.Forms.ProgressBarStyle.Continuous
        ' Maximum is an Integer, so the Long is narrowed implicitly and a count above
        ' Int32.MaxValue raises OverflowException.
        Me.ProgressBar1.Maximum = maxCount
        Me.ProgressBar1.Step = 1
    End Sub

    Private Sub cmdCancel_OK(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles BackgroundWorker1.Disposed
        Me.Close()
    End Sub

    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Try
            Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)
            ' Both flags must be set before the callback runs, because ReportProgress and
            ' CancelAsync throw when their flag is False.
            worker.WorkerSupportsCancellation = True
            worker.WorkerReportsProgress = True

            Dim strCallBackProcedureName As String
            strCallBackProcedureName = Me.gProcessingInfo.CallBackProcedureName

            Dim objType As Type = gProcessingInfo.DataCollectorObject.GetType()
            ' GetMethod matches only a public method of this name and returns Nothing if there is
            ' none, so Invoke then throws. The callback must take one parameter that accepts a
            ' BackgroundWorker.
            Dim m As MethodInfo = objType.GetMethod(gProcessingInfo.CallBackProcedureName)

            ' Pass in list of required arguments
            Dim MyArgs(0) As Object

            ' First argument is the background worker
            MyArgs(0) = worker

            m.Invoke(gProcessingInfo.DataCollectorObject, MyArgs)
            If (worker.CancellationPending = True) Then
                e.Cancel = True
            End If

        Catch ex As System.Exception
            ' Exceptions are logged and swallowed here, so RunWorkerCompleted sees no Error and
            ' just closes the dialog.
            Call DirectoryHelpers.WriteToLog(0, ex.Message, m_strModName, " backgroundWorker1_DoWork")
        End Try

    End Sub

    Private Sub backgroundWorker1_Progresschanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        Try
            ' UserState is the object the callback passed to ReportProgress; its members are bound
            ' at run time, so a missing member throws and is logged.
            If (e.UserState.IsCancelButtonEnabled) Then
                Me.cmdCancel.Enabled = True
            End If

            Me.m_strCurentCount = "(" & e.ProgressPercentage.ToString() & "% Completed)"
            Me._lblOverAllProcessDescription.Text = e.UserState.OverAllProcessInfo & " " & Me.m_strCurentCount
            Me.lblCurrentProcessDescription.Text = e.UserState.CurrentProcessInfo

            ' The bar is sized from OverAllCount only while Maximum is 0, then steps once per
            ' report, whatever the percentage. With OverAllCount 200, it fills after 200 such
            ' reports.
            If (e.UserState.OverAllCount > 0 And Me.IncludeProgressBar) Then
                If (Me.ProgressBar1.Maximum = 0) Then
                    Me.InitializeProgressBar(e.UserState.OverAllCount)
                End If
                Me.ProgressBar1.PerformStep()

            End If

        Catch ex As System.Exception
            Call DirectoryHelpers.WriteToLog(Err.Number, ex.Message, m_strModName, "BackgroundWorker1_ProgressChanged")
        End Try
    End Sub

    Private Sub backgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ' Nothing to do on cancel, because the Cancel click has already closed the dialog.
        If (e.Cancelled = True) Then
        ElseIf (Not e.Error Is Nothing) Then
            Dim msg As String = String.Format("An error occurred: {0}", e.Error.Message)
            MessageBox.Show(msg)
            Me.Close()
        Else

            Me.Close()

        End If

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        RaiseEvent OnCancelClicked()

        Me.BackgroundWorker1.CancelAsync()
        ' Gives the ShowDialog caller a Cancel result; the callback keeps running until it checks
        ' CancellationPending.
        DialogResult = DialogResult.Cancel ' set a return value for Dialog    
        Me.Close()

    End Sub

    Public Function CancelButtonEnabled(ByVal blnCancelEnabled As Boolean)
        If (blnCancelEnabled = True) Then
            Me.cmdCancel.Enabled = True
        Else
            Me.cmdCancel.Enabled = False
        End If
    End Function

End Class
End Namespace
