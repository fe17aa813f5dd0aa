Imports System.Text.RegularExpressions
Imports ActiveDirectory

''' <summary>
''' The Terminal Services settings report: CollectData has MelteRio.TerminalServices store the
''' settings of every user of the domain into tblTerminalServices of DatabasePath; DefaultQuery
''' reads them.
''' </summary>
Public Class TerminalServices
    Inherits ADObjectInfoBase

    Private Const TABLE_NAME As String = "tblTerminalServices"
    Private Const REPORT_NAME As String = "Terminal Services Reports"
    ''' <summary>The table's columns after DomainName and HostName.</summary>
    Private Const COLUMNS As String = "[Object Name] Text(255), [Object GUID] Text(50), [Object SID] Text(100), [Fully qualified domain name of object] Memo, " &
        "[Terminal Services Profile Path] Memo, [Terminal Services Home Directory] Memo, [Terminal Services Home Drive] Text(10), [Allow Logon] Long, " &
        "[Enable Remote Control] Long, [Max Disconnection Time] Long, [Max Connection Time] Long, [Max Idle Time] Long, [Broken Connection Action] Long, " &
        "[Reconnection Action] Long, [Terminal Services Initial Program] Memo, [Terminal Services Work Directory] Memo, " &
        "[Connect Client Drives At Logon] Long, [Connect Client Printers At Logon] Long, [Default To Main Printer] Long"

    Public Property ReportID As String
    Public Property DatabasePath As String

    Public Sub New(ByVal strHostName As String, ByVal strDomainName As String, ByVal strUserName As String, ByVal strPassword As String)
        HostName = strHostName
        DomainName = strDomainName
        ConnectAsUser = strUserName
        ConnectAsPassword = strPassword
    End Sub

    ''' <summary>
    ''' Creates the report database strDBName with tblTerminalServices when it is missing. An
    ''' existing file is kept as it is.
    ''' </summary>
    Public Shadows Function CheckDB(ByVal strDBName As String) As Boolean
        Return CreateReportDatabase(strDBName, "Create table [" & TABLE_NAME & "] ([DomainName] Text(255), [HostName] Text(255), " & COLUMNS & ")")
    End Function

    ''' <summary>
    ''' Collects the report into DatabasePath; a refresh first empties its table and its status and
    ''' error rows (the database holds this report only). strCollectionStatus gets the status the
    ''' collection left ("Done", "Canceled", "Error"); False when the collection failed.
    ''' </summary>
    Public Function CollectData(ByRef strCollectionStatus As String, ByVal blnRefreshData As Boolean, ByVal IsScheduleMode As Boolean) As Boolean
        Dim objTS As MelteRio.TerminalServices

        Try
            If blnRefreshData Then
                For Each strTable As String In {TABLE_NAME, "tblStatus", "tblError"}
                    DeleteTableRows(strTable, DatabasePath)
                Next
            End If
            ' The collector reads none of these from this object.
            objTS = New MelteRio.TerminalServices(HostName, DomainName, ConnectAsUser, ConnectAsPassword)
            objTS.AppPath = AppPath
            objTS.DatabasePath = DatabasePath
            objTS.TableName = TABLE_NAME
            objTS.ReportName = REPORT_NAME
            objTS.UniqueID = ReportID
            objTS.CollectData(IsScheduleMode)
            strCollectionStatus = GetReportStatus(ReportID, DatabasePath, DomainName, HostName)
            Return True
        Catch ex As Exception
            WriteToLog(Err.Number, ex.Message, "TerminalServices", "CollectData")
            Return False
        End Try
    End Function

    Public ReadOnly Property DefaultQuery As String
        Get
            Return "Select " & String.Join(",", Regex.Matches(COLUMNS, "\[[^\]]+\]").Cast(Of Match)().Select(Function(m) m.Value)) & " From [" & TABLE_NAME & "]"
        End Get
    End Property

End Class
