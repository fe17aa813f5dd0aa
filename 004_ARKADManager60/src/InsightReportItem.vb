''' <summary>
''' One item of the Computer Accounts insight report. ComputerAccount fills it; the collector
''' and the report screens read it late bound.
''' </summary>
Public Class InsightReportItem
    Public Property ReportID As String
    Public Property ReportName As String
    Public Property SourceDBName As String
    Public Property ReportType As Short
    Public Property SetGridSortOrder As Boolean
    Public Property IsParameterized As Boolean
    Public Property ReportItemParameterType As Short
    Public Property ParameterName As Object
    Public Property ParameterType As Object
    Public Property PrimaryReportID As Object
    Public Property PrimaryReportFullName As Object
    Public Property PrimaryReportCollectionStatus As Object
    Public Property SourceSQLQuery As String
    Public Property ReportDisplaySQLQuery As String

    ''' <summary>
    ''' Status of the primary report at intIndex of PrimaryReportID.
    ''' </summary>
    Public Sub SetPrimaryReportCollectionStatus(ByVal intIndex As Short, ByVal strStatus As String)
        PrimaryReportCollectionStatus(intIndex) = strStatus
    End Sub
End Class
