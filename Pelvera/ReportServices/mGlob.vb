Namespace Pelvera.ReportServices
    ''' <summary>
    ''' Settings shared by every export of the process. The callers set them before each export:
    ''' EvalCounter counts the rows written (reset to 0 per export); with IsEval on, an exporter
    ''' stops at EVAL_RECORD_COUNT rows (-1 = no limit).
    ''' </summary>
    Public Module mGlob
        Public ErrLogFilePath As String = ""
        Public EvalCounter As Long = 0
        Public LicenseType As String = ""
        Public EVAL_RECORD_COUNT As Long = -1
    End Module
End Namespace
