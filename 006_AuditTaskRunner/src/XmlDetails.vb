''' <summary>
''' Plain container of auto-properties, with no logic, holding a report date range, user type,
''' export choice and path, and sign-in values including a password and MFA flag.
''' </summary>
Public Class XmlDetails

    Public Property DateRangeOption As String
    Public Property ReportStartDate As DateTime
    Public Property ReportEndDate As DateTime
    Public Property ReportUserType As String
    ''' <summary>
    ''' Typed as String, unlike the Boolean UseMFA, so its value is text rather than a flag.
    ''' </summary>
    Public Property ExportChecked As String
    Public Property ExportPath As String
    Public Property UserName As String
    Public Property TenantName As String
    Public Property ApplicationId As String
    Public Property RedirectUrl As String
    Public Property Password As String
    Public Property UseMFA As Boolean


End Class
