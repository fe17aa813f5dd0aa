Namespace ActiveDirectory
''' <summary>
''' The progress a collector reports to ProgressDialog through BackgroundWorker.ReportProgress.
''' </summary>
Friend Class ProcessDetailInfo
    Public Property CurrentProcessInfo As String
    Public Property OverAllProcessInfo As String
    Public Property IsCancelButtonEnabled As Boolean
    Public Property OverAllCount As Long
End Class
End Namespace
