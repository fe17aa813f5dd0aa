' Declarations of the members of AzureReportCollection that ARKADSchedule (005) calls and of the
' AuditDataCollector that AuditTaskRunner (006) calls, until issue 16 brings the class's 11 files
' into the build and writes the audit-log collector; this file then leaves.
Public Class AuditDataCollector
    Public Sub InitiateDataCollection(ByVal strSourceName As String, ByVal dtFromDate As Date, ByVal dtToDate As Date, ByVal blnSelectedEvents As Boolean, ByVal strUserName As String, ByVal strTenantName As String, ByVal strTenantDomain As String, ByVal strApplicationId As String, ByVal strRedirectUrl As String, ByVal blnUseMFA As Boolean)
        Throw New NotImplementedException()
    End Sub
End Class
