Imports System.Data.OleDb

Namespace ScheduleReporter
''' <summary>
''' Fills a report grid with the rows of one query run on each of a report's databases.
''' </summary>
Friend Class ReportDataLoader

    ''' <summary>
    ''' varReportDatabaseList holds {index, database path} pairs, as GetPermissionsReportDatabaseList
    ''' gives them; varReportSqlQuery is run on each database and the rows shown together in
    ''' objSourceGrid. False when there is no database or a query fails.
    ''' </summary>
    Public Function LoadReportData(ByVal objSourceGrid As DataGridView, ByVal varReportDatabaseList As Object, ByVal varReportSqlQuery As Object, ByVal strReportDisplayName As String) As Boolean
        Dim dtReport As New DataTable(strReportDisplayName)
        If varReportDatabaseList Is Nothing Then Return False
        Try
            For Each varDatabase As Object In varReportDatabaseList
                Using cn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & CStr(varDatabase(1)))
                    Using da As New OleDbDataAdapter(CStr(varReportSqlQuery), cn)
                        da.Fill(dtReport)
                    End Using
                End Using
            Next
        Catch exc As Exception
            WriteToLog(Err.Number, exc.Message, "SCHEDULE", "LoadReportData", "")
            Return False
        End Try
        objSourceGrid.DataSource = dtReport
        Return True
    End Function

End Class
End Namespace
