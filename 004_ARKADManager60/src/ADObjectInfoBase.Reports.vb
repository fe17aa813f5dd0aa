Imports System.IO
Imports ActiveDirectory

''' <summary>
''' What the quick, custom-query and built-in security reports share: their report databases and
''' the saved filter of a report.
''' </summary>
Partial Public Class ADObjectInfoBase

    ''' <summary>The scheduled task the report runs for, whose saved filters apply to it.</summary>
    Public Property TaskName As String

    ''' <summary>
    ''' strQuery, whose last clause is its WHERE clause, with the report's saved filter added: the
    ''' filter that tblReportFilterCriteria of the settings database (in AppInstallFolderPath)
    ''' names for the task, report and report type, when every field it tests is one of varFields.
    ''' </summary>
    Protected Function AddReportFilterCriteria(ByVal strQuery As String, ByVal strReportID As String, ByVal iReportType As Short, ByVal varFields As Object) As String
        Dim strFilterCriteriaName As String = String.Empty
        Dim varReportCriteria As Object = Nothing
        Dim varCondition As Object = Nothing
        Dim varErrorInfo As Object = Nothing
        Dim strLogFile As String = CurrentPath("ARKADErrorLog.Log")

        If GetReportCriteriaInfo(Path.Combine(AppInstallFolderPath, ActiveDirectoryConstants.DB_NAME_SETTINGS_DATABASE), TaskName, strReportID, iReportType, strFilterCriteriaName) _
            AndAlso GetReportFilterCriteria(strFilterCriteriaName, ActiveDirectoryConstants.FilterOutputFormat.FilterConditionOutputFormatArray, 0, varReportCriteria, AppInstallFolderPath, strLogFile) _
            AndAlso IsValidReportCriteria(varReportCriteria, varFields, varErrorInfo, AppInstallFolderPath, strLogFile) _
            AndAlso GetReportFilterCriteria(strFilterCriteriaName, ActiveDirectoryConstants.FilterOutputFormat.FilterConditionOutputFormatString, 0, varCondition, AppInstallFolderPath, strLogFile) Then
            Return strQuery & " and (" & varCondition & ")"
        End If
        Return strQuery
    End Function

End Class
