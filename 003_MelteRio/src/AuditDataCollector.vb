Imports System.Data.OleDb
Imports System.IO
Imports ARKADCollectionCOM.Support

''' <summary>
''' Collects a tenant's audit ("traffic") logs of a period into its audit database,
''' AuditLogs\&lt;Tenant&gt;.ark in the data folder, which AuditTaskRunner's reports read: one table a
''' source (AzureActiveDirectory, Exchange, GeneralEvents for the other workloads) with the
''' [CreationTime], [UserId], [Operation], [RecordType] and [AuditData] of each event. The events
''' come through AzureReportCollection's Search-UnifiedAuditLog collection, signed in as the user
''' with the password stored for that profile; the period's events replace those already there,
''' unless none could be collected.
''' </summary>
Public Class AuditDataCollector

    Private Const COLLECTED_TABLE As String = "tblCollectedAuditLogs"
    Private ReadOnly SourceTables As String() = {"AzureActiveDirectory", "Exchange", "GeneralEvents"}

    ''' <summary>
    ''' strSourceName names the one source table to fill (empty: all). The events are those of
    ''' every operation and user; blnSelectedEvents, the tenant domain, the application and the MFA
    ''' choice of an interactive sign-in are not used by the password sign-in.
    ''' </summary>
    Public Sub InitiateDataCollection(ByVal strSourceName As String, ByVal dtFromDate As Date, ByVal dtToDate As Date, ByVal blnSelectedEvents As Boolean, ByVal strUserName As String, ByVal strTenantName As String, ByVal strTenantDomain As String, ByVal strApplicationId As String, ByVal strRedirectUrl As String, ByVal blnUseMFA As Boolean)
        Dim objCollection As New AzureReportCollection
        Dim strDBPath As String = Nothing
        Dim dtEvents As New DataTable
        Try
            Directory.CreateDirectory(Common.CurrentPath("AuditLogs"))
            objCollection.AppPath = Common.CurrentPath("AuditLogs")
            objCollection.TenantName = strTenantName
            objCollection.UserName = strUserName
            objCollection.IsScheduleTask = True
            objCollection.SelectedReportTableName = COLLECTED_TABLE
            objCollection.GetDataBaseLocation(strDBPath)
            If Not objCollection.CheckDB(strDBPath) Then Exit Sub
            If Common.TableExists(strDBPath, COLLECTED_TABLE) Then objCollection.DeleteTable(COLLECTED_TABLE)

            objCollection.CollectAuditLog(New List(Of String), New List(Of String), dtFromDate, dtToDate)
            ' Nothing collected (a refused sign-in makes no table): the stored events stay.
            If Not Common.TableExists(strDBPath, COLLECTED_TABLE) Then Exit Sub
            objCollection.GetResultedTable(COLLECTED_TABLE, dtEvents)
            objCollection.DeleteTable(COLLECTED_TABLE)

            Using conn As New OleDbConnection(objCollection.AzureConnectionDB & strDBPath)
                conn.Open()
                For Each strTable As String In SourceTables
                    If Not String.IsNullOrEmpty(strSourceName) AndAlso strSourceName <> strTable Then Continue For
                    If Not Common.TableExists(strDBPath, strTable) Then
                        Call New OleDbCommand("Create table [" & strTable & "] ([CreationTime] DateTime, [UserId] LongText, [Operation] LongText, [RecordType] LongText, [AuditData] LongText)", conn).ExecuteNonQuery()
                    End If
                    Dim cmdDelete As New OleDbCommand("Delete from [" & strTable & "] where [CreationTime] >= ? and [CreationTime] <= ?", conn)
                    cmdDelete.Parameters.AddWithValue("?", dtFromDate)
                    cmdDelete.Parameters.AddWithValue("?", dtToDate)
                    cmdDelete.ExecuteNonQuery()
                    For Each row As DataRow In dtEvents.Rows
                        If SourceOf(CStr(row("RecordType"))) <> strTable Then Continue For
                        Dim cmdInsert As New OleDbCommand("Insert into [" & strTable & "] ([CreationTime], [UserId], [Operation], [RecordType], [AuditData]) values (?, ?, ?, ?, ?)", conn)
                        For Each value As Object In {CDate(row("CreationDate")), row("UserIds"), row("Operations"), row("RecordType"), row("AuditData")}
                            cmdInsert.Parameters.AddWithValue("?", value)
                        Next
                        cmdInsert.ExecuteNonQuery()
                    Next
                Next
            End Using
            DirectoryHelpers.WriteToLog(0, dtEvents.Rows.Count & " audit events of " & strTenantName & " collected", "AuditDataCollector", "InitiateDataCollection")
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(0, ex.Message, "AuditDataCollector", "InitiateDataCollection")
        End Try
    End Sub

    ''' <summary>The source table of an event's record type: its workload's, else GeneralEvents.</summary>
    Private Function SourceOf(ByVal strRecordType As String) As String
        For Each strTable As String In SourceTables
            If strRecordType.StartsWith(strTable, StringComparison.OrdinalIgnoreCase) Then Return strTable
        Next
        Return "GeneralEvents"
    End Function
End Class
