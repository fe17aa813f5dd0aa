Imports System.ComponentModel
Imports ARKADCollectionCOM.Support
Imports ActiveDirectory

Namespace ARKADUIUtilsCOM60
    ''' <summary>
    ''' The progress dialog of the collectors: shows its ProgressDialog, which runs the collector's
    ''' PrepareReport on a BackgroundWorker (with the worker when PrepareReport takes one) and
    ''' closes when PrepareReport returns. A collector without the worker reports its progress
    ''' through SetReportDescription, SetReportItemDescription and EnableCancelButton.
    ''' </summary>
    Friend Class ProgressDlg

        Public WithEvents ProgressDialog As ProgressDialog
        Public DataCollectorObject As Object
        Public Event onReportCollectionCanceled()

        Private m_Worker As BackgroundWorker
        Private ReadOnly m_Progress As New ProcessDetailInfo

        Public Sub ShowCancelButton(ByVal blnShow As Boolean)
            ProgressDialog.cmdCancel.Visible = blnShow
        End Sub

        Public WriteOnly Property CancelButtonEnabled As Boolean
            Set(ByVal value As Boolean)
                ProgressDialog.CancelButtonEnabled(value)
            End Set
        End Property

        ''' <summary>
        ''' Modal in schedule mode too: the collection is over when this returns.
        ''' </summary>
        Public Sub ShowDialog(ByVal IsScheduleMode As Boolean)
            ProgressDialog.gProcessingInfo = New StatusUpdaterInfo With {.DataCollectorObject = Me, .CallBackProcedureName = "PrepareReport"}
            ProgressDialog.ShowDialog()
        End Sub

        ''' <summary>The dialog's callback, on its BackgroundWorker.</summary>
        Public Sub PrepareReport(ByVal worker As BackgroundWorker)
            m_Worker = worker
            If DataCollectorObject.GetType().GetMethod("PrepareReport").GetParameters().Length = 0 Then
                DataCollectorObject.PrepareReport()
            Else
                DataCollectorObject.PrepareReport(worker)
            End If
        End Sub

        Public Sub SetReportDescription(ByVal strDescription As String)
            m_Progress.OverAllProcessInfo = strDescription
            UpdateBackGroundWorker(m_Worker, m_Progress)
        End Sub

        Public Sub SetReportItemDescription(ByVal strDescription As String)
            m_Progress.CurrentProcessInfo = strDescription
            UpdateBackGroundWorker(m_Worker, m_Progress)
        End Sub

        Public Sub EnableCancelButton(ByVal blnEnable As Boolean)
            m_Progress.IsCancelButtonEnabled = blnEnable
            UpdateBackGroundWorker(m_Worker, m_Progress)
        End Sub

        ''' <summary>
        ''' The dialog closes itself when PrepareReport returns, so that what the collector writes
        ''' after this call is written before ShowDialog returns.
        ''' </summary>
        Public Sub CloseDialog()
        End Sub

        Private Sub ProgressDialog_OnCancelClicked() Handles ProgressDialog.OnCancelClicked
            RaiseEvent onReportCollectionCanceled()
        End Sub

    End Class
End Namespace
