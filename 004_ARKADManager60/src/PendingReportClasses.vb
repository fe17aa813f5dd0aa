' Declarations of the report classes that ARKADSchedule (005) names and that later issues write
' (14: QuickReports, BuiltinSecurityReports). Only what compiling 005 needs; each class leaves
' this file when it is written. Their Collect and Query, of other shapes than ADObjectInfoBase's,
' are declared Shadows.

Public Class QuickReports : Inherits ADObjectInfoBase
    Public Shadows Function Collect(ByRef strCollectionStatus As String, ByVal strReportName As String, ByVal strReportID As String, ByVal strDatabaseName As String, ByVal lngWndHandle As Integer, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Shadows ReadOnly Property Query(ByVal strReportID As String, ByVal strReportName As String) As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property
    Public ReadOnly Property CustomQuery(ByVal strKey As String) As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class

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

Public Class BuiltinSecurityReports : Inherits ADObjectInfoBase
    Public Property BuiltinSecurityReportItemObject As BuiltinSecurityReportSelInfo
    Public Shadows Function Collect(ByRef strCollectionStatus As String, ByVal strObjectName As String, ByVal iReportType As Short, ByVal strDatabaseName As String, ByVal lngWndHandle As Integer, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function
    Public Shadows ReadOnly Property Query(ByVal strReportID As String) As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class
