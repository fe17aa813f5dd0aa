''' <summary>
''' The selection of a built-in security report, as ARKADSchedule reads it from the settings
''' database: tblBrSecurityRptDetails gives the report (ReportType is its template), the object
''' classes (ADObjectName) and the columns (FieldName) as String() lists; tblBRSecurityRptADUserList
''' the accounts (AccountName); tblBRSecurityRptADContainerList the containers (ContainerDN with
''' ContainerLevel and IncludeSubContainers). The lists of the last two are arrays of
''' Object() {index, value} pairs; one index ties a container's three values together.
''' </summary>
Public Class BuiltinSecurityReportSelInfo
    Public Property ReportName As String
    Public Property ReportID As String
    Public Property ReportType As Object
    Public Property ADObjectName As Object
    Public Property FieldName As Object
    Public Property HostName As String
    Public Property DomainName As String
    Public Property DomainScanOption As Object
    Public Property AccountName As Object
    Public Property ContainerDN As Object
    Public Property ContainerLevel As Object
    Public Property IncludeSubContainers As Object
End Class
