Imports System.Text.RegularExpressions
Imports ActiveDirectory

''' <summary>
''' The AD summary reports of a domain: its objects counted by category (DomainSummary), the
''' direct children of each OU (OUSummary), its groups by type and scope (GroupGeneralSummary),
''' the members of each group (GroupMembersSummary) and its computers by operating system
''' (ComputerSummary). Collect has MelteRio.ADSummaryReport count one of them for its class
''' (Domain, OrganizationalUnit, Group, ComputerAccount) into the report's table; Query reads it.
''' </summary>
Public Class ADSummaryReport
    Inherits ADObjectInfoBase

    Private Const COUNT_COLUMNS As String = "[Description] Text(255), [Value] Long"
    Private Const MEMBER_COLUMNS As String = "[Object Name] Text(255), [Fully qualified domain name of object] Memo, [Distinguished Name] Memo, [Total number of members] Long, [Number of User members] Long, [Number of Group members] Long, "

    ''' <summary>Each report's table and its columns after DomainName and HostName.</summary>
    Private Shared ReadOnly ReportTables As New Dictionary(Of String, String()) From {
        {"DomainSummary", New String() {"tblDomainSummary", COUNT_COLUMNS}},
        {"OUSummary", New String() {"tblOUSummary", MEMBER_COLUMNS & "[Number of OU members] Long, [Number of Computer members] Long, [Number of Contact members] Long"}},
        {"GroupGeneralSummary", New String() {"tblGroupGeneralSummary", COUNT_COLUMNS}},
        {"GroupMembersSummary", New String() {"tblGroupMembersSummary", MEMBER_COLUMNS & "[Number of Computer members] Long, [Number of Contact members] Long"}},
        {"ComputerSummary", New String() {"tblComputerSummary", COUNT_COLUMNS}}}

    ''' <summary>
    ''' Collects the report strReportID of the class strObjectName into strDatabaseName in
    ''' AppPath, which is created when missing. strCollectionStatus gets the status the collection
    ''' left ("Done", "Canceled"); False when the report is unknown or the collection failed.
    ''' </summary>
    Public Shadows Function Collect(ByRef strCollectionStatus As String, ByVal strObjectName As String, ByVal strReportID As String, ByVal strDatabaseName As String, ByVal lngWndHandle As Integer, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean) As Boolean
        Dim strDBName As String = CurrentPath(strDatabaseName)
        Dim objAD As MelteRio.ADSummaryReport

        If Not ReportTables.ContainsKey(strReportID) OrElse Not CheckDB(strDBName) Then Return False
        Try
            ' The collector reads none of these from this object.
            objAD = New MelteRio.ADSummaryReport
            objAD.ErrorLogFile = CurrentPath("ARKADErrorLog.Log")
            objAD.AppPath = AppPath
            objAD.HostName = HostName
            objAD.DomainName = DomainName
            objAD.ConnectAsUser = ConnectAsUser
            objAD.ConnectAsPassword = ConnectAsPassword
            objAD.CollectData(strReportID, strObjectName, strDBName, ReportTables(strReportID)(0), lngWndHandle, blnRefreshData, IsScheduleMode)
            strCollectionStatus = GetReportStatus(strReportID, strDBName, DomainName, HostName)
            Return True
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "ADSummaryReport", "Collect")
            Return False
        End Try
    End Function

    ''' <summary>The query that reads the report's rows; "" for an unknown report.</summary>
    Public Shadows ReadOnly Property Query(ByVal strReportID As String) As String
        Get
            If Not ReportTables.ContainsKey(strReportID) Then Return String.Empty
            Return "Select " & String.Join(",", Regex.Matches(ReportTables(strReportID)(1), "\[[^\]]+\]").Cast(Of Match)().Select(Function(m) m.Value)) & " From [" & ReportTables(strReportID)(0) & "]"
        End Get
    End Property

    ''' <summary>
    ''' Creates the report database strDBName with the tables of every summary report when it is
    ''' missing. An existing file is kept as it is.
    ''' </summary>
    Public Shadows Function CheckDB(ByVal strDBName As String) As Boolean
        Return CreateReportDatabase(strDBName, ReportTables.Values.Select(Function(t) "Create table [" & t(0) & "] ([DomainName] Text(255), [HostName] Text(255), " & t(1) & ")").ToArray())
    End Function

End Class
