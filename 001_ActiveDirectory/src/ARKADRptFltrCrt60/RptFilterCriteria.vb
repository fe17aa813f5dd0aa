Imports System.IO
Imports ActiveDirectory

Namespace ARKADRptFltrCrt60
''' <summary>
''' A saved report filter: the rows of [tblReportFilterCriteria] in the settings database that share
''' one [Filter Criteria Name], each holding one condition ([Field Name] [Operator] [Field Value]).
''' </summary>
Friend Class RptFilterCriteria

    Private Const MODULE_NAME As String = "RptFilterCriteria"
    Private m_strSettingsDBPath As String

    ''' <summary>Finds the settings database under the application folder; False when it is absent.</summary>
    Public Function Initialize(ByVal strAppPath As String, ByVal strErrorLogPathName As String) As Boolean
        m_strSettingsDBPath = Path.Combine(strAppPath, ActiveDirectoryConstants.DB_NAME_SETTINGS_DATABASE)
        Return File.Exists(m_strSettingsDBPath)
    End Function

    ''' <summary>
    ''' Reads the named filter. As a string it is a WHERE condition ("[f] op 'v' AND ..."); as an
    ''' array, one String() {field, operator, value} per condition. False when the filter has no rows.
    ''' </summary>
    Public Function GetFilterCriteria(ByVal strFilterCriteriaName As String, ByVal DesiredFormat As ActiveDirectoryConstants.FilterOutputFormat,
                                      ByVal iFilterConditionProcessingFlags As Short, ByRef varReportCriteria As Object) As Boolean
        Dim dtCriteria As New DataTable
        Dim conditions As New List(Of String())
        Try
            Using da As New OleDb.OleDbDataAdapter("SELECT [Field Name], [Operator], [Field Value] FROM [tblReportFilterCriteria] WHERE [Filter Criteria Name] = ?", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & m_strSettingsDBPath)
                da.SelectCommand.Parameters.AddWithValue("?", strFilterCriteriaName)
                da.Fill(dtCriteria)
            End Using
            For Each row As DataRow In dtCriteria.Rows
                conditions.Add(New String() {CStr(row("Field Name")), CStr(row("Operator")), CStr(row("Field Value"))})
            Next
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(Err.Number, ex.Message, MODULE_NAME, "GetFilterCriteria")
        End Try
        If conditions.Count = 0 Then Return False

        If DesiredFormat = ActiveDirectoryConstants.FilterOutputFormat.FilterConditionOutputFormatArray Then
            varReportCriteria = conditions.ToArray()
        Else
            varReportCriteria = String.Join(" AND ", conditions.Select(Function(c) "[" & c(0) & "] " & c(1) & " " & DirectoryHelpers.Quotes(c(2))))
        End If
        Return True
    End Function

    ''' <summary>True when every field a condition names is one of the report's fields.</summary>
    Public Function IsValidateReportCriteria(ByRef varReportCriteria As Object, ByRef varFieldList As Object) As Boolean
        Dim fields As New List(Of String)
        For Each strField As Object In varFieldList
            fields.Add(CStr(strField).Trim("["c, "]"c).ToUpperInvariant())
        Next
        For Each condition As String() In varReportCriteria
            If Not fields.Contains(condition(0).Trim("["c, "]"c).ToUpperInvariant()) Then Return False
        Next
        Return True
    End Function
End Class
End Namespace
