' Declaration of the members of AzureReportCollection that ARKADSchedule (005) calls, until issue
' 16 brings the class's 11 files into the build; this file then leaves.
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
