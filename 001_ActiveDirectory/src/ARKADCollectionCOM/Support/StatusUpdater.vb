' Wraps a StatusUpdaterForm for callers. It caches the total item count and cancel-button state,
' hands them and the StatusUpdaterInfo to a fresh form in ShowDialog, forwards progress and
' completion calls, and re-raises the form's cancel click as OnCancelClicked. StatusUpdaterInfo
' must be assigned before ShowDialog, because it decides how the form is shown.
#Region "Imports"
Imports System.Windows.Forms
Imports ActiveDirectory
#End Region
Namespace ARKADCollectionCOM.Support
	Public Class StatusUpdater
#Region "Declarations"
		Private objStatusUpdaterInfo As StatusUpdaterInfo
		Private WithEvents objfrmStatusUpdater As StatusUpdaterForm = New StatusUpdaterForm()
		Private intTotalItemCount As Integer
		''' <summary>
		''' Nullable, so ShowDialog reapplies the cancel state only after EnableCancelButton has
		''' been called.
		''' </summary>
		Private blnCancelEnabled As Boolean?
		Public Event OnCancelClicked()
		Public Event OnWorkCompleted()
#End Region
		Public Property StatusUpdaterInfo() As StatusUpdaterInfo
			Get
				Return Me.objStatusUpdaterInfo
			End Get
			Set(ByVal value As StatusUpdaterInfo)
				Me.objStatusUpdaterInfo = value
			End Set
		End Property
		Public Sub ShowDialog()
			' Each call disposes the current form and builds a new one. Cached values are copied
			' across, but anything set directly on the old form is lost.
			If Not objfrmStatusUpdater Is Nothing Then objfrmStatusUpdater.Dispose()
			objfrmStatusUpdater = New StatusUpdaterForm()
			'init the task
			objfrmStatusUpdater.StatusUpdaterInfo = objStatusUpdaterInfo
			If intTotalItemCount > 0 Then objfrmStatusUpdater.CollectionTotalCount(intTotalItemCount)
			If blnCancelEnabled.HasValue Then objfrmStatusUpdater.SetCancelEnabled(blnCancelEnabled.Value)
			'show the dialog
			If Me.StatusUpdaterInfo.ISSynchronousMode = True Then
				' In synchronous mode the form is shown modeless and this call returns at once;
				' otherwise ShowDialog blocks until the form closes.
				objfrmStatusUpdater.Show()
			Else
				objfrmStatusUpdater.ShowDialog()
			End If
		End Sub
		Public Sub CloseDialog()
			objfrmStatusUpdater.NotifyProcessCompleted()
		End Sub
		Public Sub StatusUpdater_CancelClicked() Handles objfrmStatusUpdater.OnCancelClicked
			RaiseEvent OnCancelClicked()
		End Sub
		Public Sub ReportProgress(ByVal OverAllDescription As String, ByVal CurrentDescription As String, ByVal ProcessedItems As Integer)
			objfrmStatusUpdater.UpdateStatus(OverAllDescription, CurrentDescription, ProcessedItems)
		End Sub
		Public Property TotalItemsCount() As Integer
			Get
				Return intTotalItemCount
			End Get
			Set(ByVal value As Integer)
				intTotalItemCount = value
				' The count is also pushed to the current form, so a count set after ShowDialog
				' takes effect immediately.
				If Not objfrmStatusUpdater Is Nothing Then objfrmStatusUpdater.CollectionTotalCount(intTotalItemCount)
			End Set
		End Property
		Public Sub EnableCancelButton(ByVal blnEnable As Boolean)
			blnCancelEnabled = blnEnable
			objfrmStatusUpdater.SetCancelEnabled(blnEnable)
		End Sub
	End Class
End Namespace
