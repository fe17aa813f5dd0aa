''' <summary>
''' One built-in report of the Computer Accounts module, as GetBRItemObjectForSelectedBRReport
''' fills it for the report screens.
''' </summary>
Public Class BuiltinReportItem
    Public Property ReportID As String
    Public Property ReportName As String
    Public Property SourceDBName As String
    Public Property PrimaryReportID As Object
    Public Property ReportType As Integer
    Public Property IsParameterized As Boolean
    Public Property ReportItemParameterType As Integer
    Public Property IsContainerSelectionBRItem As Boolean
    Public Property ParameterName As Object
    Public Property ParameterType As Object
    Public Property ParameterInfo As String
    Public Property SelectedContainerNames As List(Of String)
    Public Property SourceSQLQuery As String
    Public Property ReportDisplaySQLQuery As String
    Public Property DetailReportDisplaySQLQuery As String
End Class
