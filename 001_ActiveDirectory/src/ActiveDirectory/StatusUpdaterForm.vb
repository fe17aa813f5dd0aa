' Status window that runs a data collector's callback, found by name through reflection and called
' with StatusUpdaterInfo.ArgParams, and shows its progress. OnLoad hands the form to a
' StatusDialogInitializer. The first activation then runs the callback either on the UI thread in
' synchronous mode or on a new thread. The callback reaches the form through the Friend methods,
' which marshal to the UI thread with Invoke when needed, and the form closes when
' NotifyProcessCompleted is called. In synchronous mode, label and button events pump messages
' with DoEvents so the window stays responsive.
Option Strict On
Option Explicit On

Imports ARKADCollectionCOM.Support
Imports ARKADCollectionCOM.Support.Common
Imports System.Reflection
Imports System.Threading

Namespace ActiveDirectory
Friend Class StatusUpdaterForm
    Dim m_strModName As String = "frmstatusUpdater"

    Public Event OnProgressCompleted As ProgressCompletedHandler
    Public Event OnCancelClicked As StatusCancelHandler
    ''' <summary>
    ''' Must be assigned before the form loads, because OnLoad, Activated and the update paths all
    ''' dereference it.
    ''' </summary>
    Public StatusUpdaterInfo As StatusUpdaterInfo

    Public Delegate Sub StatusCancelHandler()
    Public Delegate Sub ProgressCompletedHandler()

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' The initializer gets the form before the base OnLoad raises Load, so its setup is in
        ' place for Load handlers.
        Dim dataCollector As StatusDialogs.StatusDialogInitializer = New StatusDialogs.StatusDialogInitializer(Me.StatusUpdaterInfo)
        dataCollector.InitializeStatusUpdater(Me)
        MyBase.OnLoad(e)

    End Sub
    Private m_dialogAlreadyLoaded As Boolean
    Private Sub StatusUpdaterForm_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Activated

        ' This guard runs the body once only, since Activated fires each time the window regains
        ' focus.
        If m_dialogAlreadyLoaded Then
            Exit Sub
        End If

        m_dialogAlreadyLoaded = True

        Me.Refresh()
        Me.Cursor = System.Windows.Forms.Cursors.Default

        ' In synchronous mode the callback blocks the UI thread, so DoEvents first lets the window
        ' paint.
        If (StatusUpdaterInfo.ISSynchronousMode = True) Then
            System.Windows.Forms.Application.DoEvents()
            Me.ProcessData()
        Else
            ' On this thread the callback must touch the form only through the Friend methods,
            ' which marshal to the UI thread.
            Dim thrProcessData As Thread = New Thread(AddressOf Me.ProcessData)
            thrProcessData.Start()
        End If

    End Sub

    Friend Sub CollectionTotalCount(ByVal intCount As Integer)
        If (Me.InvokeRequired = True) Then
            Dim cmd As Common.TotalCount = New Common.TotalCount(AddressOf ApplyTotalCount)
            ' Invoke is synchronous, so the calling thread waits until the UI thread has applied
            ' the total.
            Me.Invoke(cmd, New Object() {intCount})
        Else
            ApplyTotalCount(intCount)
        End If
    End Sub

    Private m_intTotal As Integer = 0
    Private Sub ApplyTotalCount(ByVal intCount As Integer)

        ' Totals matter only for the percentage bar style; other styles ignore them.
        If (Me.StatusUpdaterInfo.StatusUpdaterType = StatusUpdaterTypeEnum.ShowProgressBarWithPercentage) Then
            m_intTotal = intCount
            InitializeProgressBar(intCount)
        End If

    End Sub

    Friend Sub UpdateStatus(ByVal strStatusDescription As String, ByVal strProcessingInfo As String, ByVal intCurrentCount As Integer)
        If (Me.InvokeRequired = True) Then
            Dim cmd As Common.OnProcessStatusUpdate = New Common.OnProcessStatusUpdate(AddressOf ShowStatusUpdate)
            Me.Invoke(cmd, New Object() {strStatusDescription, strProcessingInfo, intCurrentCount})
        Else
            ShowStatusUpdate(strStatusDescription, strProcessingInfo, intCurrentCount)
        End If
    End Sub

    Private Sub ShowStatusUpdate(ByVal strStatusDescription As String, ByVal strProcessingInfo As String, ByVal intCurrentCount As Integer)
        Dim strPercentageCompleted, strCurrentCount As String
        strPercentageCompleted = String.Empty
        strCurrentCount = String.Empty

        Me._lblDescription.Text = strStatusDescription

        Me._lblCurrentProgress.Text = strProcessingInfo
        If (Me.StatusUpdaterInfo.StatusUpdaterType = StatusUpdaterTypeEnum.ShowProgressBarWithPercentage) Then
            ' intCurrentCount only decides whether to step; its value is never used as the bar's
            ' position. After InitializeProgressBar(50) the bar is a marquee. The first update
            ' with a positive count switches it to continuous, and each such update adds 1, so 50
            ' updates fill it.
            If (intCurrentCount > 0) Then
                Me._pgBar.Style = ProgressBarStyle.Continuous
                Me._pgBar.PerformStep()
            End If
        End If

    End Sub

    Friend Sub SetCancelEnabled(ByVal blnEnableButton As Boolean)
        If (Me.InvokeRequired = True) Then
            Dim cmd As Common.OnEnableCancelButton = New Common.OnEnableCancelButton(AddressOf EnableCancelButton)
            Me.Invoke(cmd, New Object() {blnEnableButton})
        Else
            EnableCancelButton(blnEnableButton)
        End If
    End Sub

    Private Sub EnableCancelButton(ByVal blnEnableButton As Boolean)
        ' The button is changed only while it is one of the form's direct child controls.
        If (Me.Controls.Contains(Me.cmdCancel) = True) Then
            Me.cmdCancel.Enabled = blnEnableButton
        End If
    End Sub
    Friend Sub NotifyProcessCompleted()

        If (Me.InvokeRequired = True) Then
            Dim cmd As Common.OnProcessCompleted = New Common.OnProcessCompleted(AddressOf ProcessCompleted)
            Me.Invoke(cmd)
        Else
            ProcessCompleted()
        End If
    End Sub
    Private Sub ProcessCompleted()
        Try
            ' Within this class this is the only place the form closes itself; ProcessData
            ' returning does not close it.
            Me.Close()

        Catch ex As System.Exception
            Call DirectoryHelpers.WriteToLog(Err.Number, ex.Message, "frmstatusUpdater", "ProcessCompleted")
        End Try
    End Sub


    Private Sub ProcessData()
        Dim objType As Type = Me.StatusUpdaterInfo.DataCollectorObject.GetType()
        Dim m As MethodInfo = objType.GetMethod(StatusUpdaterInfo.CallBackProcedureName)
        ' ArgParams must match the callback's parameters. GetMethod returns Nothing when no public
        ' method has this name. Callback exceptions arrive wrapped in TargetInvocationException
        ' and are not caught here.
        m.Invoke(StatusUpdaterInfo.DataCollectorObject, StatusUpdaterInfo.ArgParams)
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        ' These label changes raise TextChanged, and in synchronous mode that calls DoEvents, so
        ' the text shows while the callback still holds the UI thread.
        Me._lblDescription.Text = "Stopping current progress..."
        Me._lblCurrentProgress.Text = "Displaying collected data..."
        ' The click does not stop the callback itself; subscribers to OnCancelClicked have to do
        ' that.
        RaiseEvent OnCancelClicked()


    End Sub

    Private Sub InitializeProgressBar(ByVal intMaxValue As Integer)
        Me._pgBar.Maximum = intMaxValue
        Me._pgBar.Step = 1
        Me._pgBar.Minimum = 0
        Me._pgBar.Style = ProgressBarStyle.Marquee
    End Sub

    ''' <summary>
    ''' This handler also runs on cmdCancel's Click and EnabledChanged events, and the null check
    ''' lets it run while StatusUpdaterInfo is unassigned.
    ''' </summary>
    Private Sub Control_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click, cmdCancel.EnabledChanged, _lblCurrentProgress.TextChanged, _lblDescription.TextChanged
        If ((Me.StatusUpdaterInfo IsNot Nothing AndAlso _
             Me.StatusUpdaterInfo.ISSynchronousMode = True)) Then
            Application.DoEvents()
        End If
    End Sub

    Private Function GetCallBackMethod(ByVal objDataCollector As Object, ByVal strCallBackProcedure As String) As MethodInfo
        Dim objType As Type = objDataCollector.GetType()
        ' This is the same lookup ProcessData does: Nothing if no public method has the name, and
        ' AmbiguousMatchException if the name is overloaded.
        Dim objMethodInfo As MethodInfo = objType.GetMethod(strCallBackProcedure)
        Return objMethodInfo
    End Function
End Class
End Namespace
