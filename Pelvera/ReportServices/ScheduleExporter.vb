Imports System.Data.OleDb
Imports System.IO

Namespace Pelvera.ReportServices
    ''' <summary>
    ''' Export of a scheduled report from report databases (Jet, through System.Data.OleDb) to
    ''' &lt;exportPath&gt;\&lt;reportName&gt;.&lt;exportFormat&gt; (CSV, HTML or XLSX): the constructor
    ''' hands back the writer in objCustomerDetail (Nothing for any other format),
    ''' ScheduleReportExportMDB appends one database's query rows, EndCustomExportprocess writes the file.
    ''' </summary>
    Public Class ScheduleExporter

        ''' <param name="productCode">Short product name ("ARKAD"); not used.</param>
        ''' <param name="reportDate">Shown in the header as "Date".</param>
        ''' <param name="totalNoUnit">Licensed units: -1 unlimited, 0 no evaluation limit, n the evaluation limit.</param>
        ''' <param name="evalCounter">Rows already counted; the callers pass 0.</param>
        Public Sub New(ByVal productName As String, ByVal productCode As String, ByVal productVersion As String, ByVal exportPath As String,
                       ByVal errLogFilePath As String, ByVal isEval As Boolean, ByVal reportName As String, ByVal reportDate As String,
                       ByVal exportFormat As String, ByRef objCustomerDetail As Object, ByVal reportDetails As Dictionary(Of String, String),
                       ByVal totalNoUnit As Long, ByVal evalCounter As Long, ByVal licenseType As String)
            Dim exporter As CustomExport
            Select Case exportFormat
                Case "CSV" : exporter = New CustomCSVExport()
                Case "HTML" : exporter = New CustomHTMLExport()
                Case "XLSX" : exporter = New CustomExcelExport()
                Case Else : Return
            End Select
            mGlob.ErrLogFilePath = errLogFilePath
            mGlob.EvalCounter = evalCounter
            mGlob.LicenseType = licenseType
            exporter.Productname = productName
            exporter.productVersion = productVersion
            exporter.Reportname = reportName
            exporter.InputFileName = Path.Combine(exportPath, reportName & "." & exportFormat)
            If reportDetails IsNot Nothing Then
                For Each kv In reportDetails
                    exporter.AddReportHeader(kv.Key, kv.Value)
                Next
            End If
            exporter.AddReportHeader("Date", reportDate)
            ' The same unit rule as the callers' own exports.
            exporter.IsEval = isEval
            If totalNoUnit = 0 Then
                exporter.IsEval = False
                mGlob.EVAL_RECORD_COUNT = -1
            End If
            If isEval OrElse totalNoUnit <> 0 Then mGlob.EVAL_RECORD_COUNT = totalNoUnit
            exporter.StartReportProcessing()
            objCustomerDetail = exporter
        End Sub

        ''' <summary>
        ''' Appends the rows of exportQuery run on the Jet database mdbFileName. The callers pass
        ''' False, Nothing or "" for the last nine arguments; they are not used.
        ''' </summary>
        Public Sub ScheduleReportExportMDB(ByVal objCustomerDetail As Object, ByVal mdbFileName As String, ByVal exportQuery As String,
                                           ByVal option4 As Boolean, ByVal option5 As Object, ByVal option6 As String, ByVal option7 As Object,
                                           ByVal option8 As Object, ByVal option9 As Object, ByVal option10 As Boolean, ByVal option11 As Object,
                                           ByVal option12 As String)
            Dim dt As New DataTable()
            Using cn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mdbFileName)
                Using da As New OleDbDataAdapter(exportQuery, cn)
                    da.Fill(dt)
                End Using
            End Using
            DirectCast(objCustomerDetail, CustomExport).AppendDataFromDataTable(dt)
        End Sub

        ''' <summary>Writes the export file. The callers pass "" as the second argument; it is not used.</summary>
        Public Sub EndCustomExportprocess(ByVal objCustomerDetail As Object, ByVal unused As String)
            DirectCast(objCustomerDetail, CustomExport).EndReportProcessing(unused)
        End Sub
    End Class
End Namespace
