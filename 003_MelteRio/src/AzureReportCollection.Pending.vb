' Declarations of the members of AzureReportCollection that ARKADSchedule (005) calls and of the
' AuditDataCollector that AuditTaskRunner (006) calls, until issue 16 brings the class's 11 files
' into the build and writes the audit-log collector; this file then leaves.
Public Class AzureReportCollection
    Public Property AppPath As String
    Public Property SelectedReportTableName As String
    Public Property SelectedReportParentTableName As String
    Public Property TenantName As String
    Public Property ReportNodeName As String
    Public Property ReportNodeValue As String
    Public Property selectedUser As List(Of String)
    Public Property DaySelection As String
    Public Property FromDate As DateTime
    Public Property ToDate As DateTime
    Public Property UserName As String
    Public IsCustomReport As Boolean
    Public SettingsPath As String
    Public IsScheduleTask As Boolean
    Public Sub PrepareReport()
        Throw New NotImplementedException()
    End Sub
    Public Sub GetResultedTable(ByVal strTableName As String, ByRef dt As DataTable)
        Throw New NotImplementedException()
    End Sub
End Class

Public Class AuditDataCollector
    Public Sub InitiateDataCollection(ByVal strSourceName As String, ByVal dtFromDate As Date, ByVal dtToDate As Date, ByVal blnSelectedEvents As Boolean, ByVal strUserName As String, ByVal strTenantName As String, ByVal strTenantDomain As String, ByVal strApplicationId As String, ByVal strRedirectUrl As String, ByVal blnUseMFA As Boolean)
        Throw New NotImplementedException()
    End Sub
End Class
