#Region "Imports"
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Security.Cryptography
Imports System.Management
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports Microsoft
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Windows.Forms
Imports System.ServiceProcess
Imports System.Security.AccessControl
Imports System.Collections.ObjectModel
Imports System.Data
Imports ARKADCollectionCOM.Support
Imports System.Security
Imports System.Security.Principal
Imports System.ComponentModel
Imports System.DirectoryServices
Imports System.Collections.Generic
Imports System.Web
Imports System.Data.OleDb
#End Region


Partial Public Class AzureReportCollection

#Region "Declarations"

    Private cc As String

#End Region

    ''' <summary>
    ''' Produces the report of groups none of whose members is another group. Three fills share one
    ''' open connection: the parent table's display names, its full rows, and the current report
    ''' table. Each parent row is then tested and, if kept, added to ReportTable at counter + 1. One
    ''' Update at the end inserts every added row, so a failure before Update leaves the report
    ''' table untouched.
    ''' </summary>
    Public Sub CollectGroup_that_are_not_a_member_of_anyother_group()
        Const CollectingGroupReport As String = "Collecting Group Report..."

        ' Progress is reported only when IsScheduleTask is False.
        If IsScheduleTask = False Then objStatusUpdater.ReportProgress(CollectingGroupReport, "Checking Group Data...", 0)

        ' Set when a member matches a group name. After bExit it decides whether the current row
        ' is filled in or skipped.
        Dim bIsMember As Boolean = False
        Dim gMember As String = Nothing
        ' Holds every display name read from the parent table and serves as the lookup set for
        ' member names. Contains scans it in order, so each member test is one pass over all group
        ' names.
        Dim memberCounts As New System.Collections.Generic.List(Of String)


        Dim connectionStr As String = Nothing
        Dim Location As String = Nothing
        ' Used twice, first for the name-only query and then for the full-row query. Only
        ' NewDataAdapter is later given a command builder.
        Dim DataAdapter As OleDbDataAdapter
        Dim CommandBuilder As OleDbCommandBuilder
        Dim GroupDataTable As DataTable = New DataTable
        Dim GroupMembertable As DataTable = New DataTable
        Dim ReportTable As DataTable = New DataTable

        Dim MemberArrays As String() = Nothing
        Dim framenewMemberArrays As New Generic.List(Of String)
        Dim NewDataAdapter As OleDbDataAdapter = New OleDbDataAdapter
        ' Index of the last row added to ReportTable. It starts at -1 so the first Add makes it 0,
        ' and it relies on ReportTable holding no rows after Fill.
        Dim counter As Integer = -1


        Try
            GetDataBaseLocation(Location)
            ' AzureConnectionDB acts as a prefix; the location from GetDataBaseLocation is
            ' appended with no separator.
            connectionStr = AzureConnectionDB & Location

            Using sqlConnection As OleDbConnection = New OleDbConnection(connectionStr)

                ' Opening once lets the three Fill calls and the final Update share one
                ' connection. Otherwise Fill would open and close it on each call.
                sqlConnection.Open()

                DataAdapter = New OleDbDataAdapter( _
                                "Select [DisplayName] from [" & gstrparentTableName & "]", _
                                sqlConnection)
                ' Only display names are loaded here, to test members against them; the full rows
                ' come from the next query.
                DataAdapter.Fill(GroupDataTable)

                DataAdapter = New OleDbDataAdapter( _
                              "Select * from [" & gstrparentTableName & "]", _
                              sqlConnection)
                ' The same table is read twice. memberCounts is used only as a set, so the two
                ' results need not share row order.
                DataAdapter.Fill(GroupMembertable)

                ' Filling ReportTable from the report table gives it the columns (Name, Members,
                ' Object ID and so on) that the writes below need, along with any rows already
                ' stored there.
                NewDataAdapter = New OleDbDataAdapter( _
                                 "Select * from [" & gstrTableName & "]", _
                                  sqlConnection)
                NewDataAdapter.Fill(ReportTable)

                If GroupDataTable.Rows.Count > 0 Then

                    For i As Integer = 0 To GroupDataTable.Rows.Count - 1

                        ' Item(0) is DisplayName, the only column that query selects. ToString
                        ' lets a null name add an entry instead of failing.
                        memberCounts.Add(GroupDataTable.Rows(i).Item(0).ToString)
                    Next
                End If

                If GroupMembertable.Rows.Count > 0 Then

                    ' Each parent row is visited once. It ends either with a new report row filled
                    ' at bExit or with no row added.
                    For i As Integer = 0 To GroupMembertable.Rows.Count - 1

                        ' A group with no members cannot contain a group, so it is always
                        ' reported, with Members copied as DBNull.
                        If IsDBNull(GroupMembertable.Rows(i).Item("Members")) = True Then
                            ' InsertAt at counter + 1, followed by the increment, leaves counter
                            ' on the new row. The Members write here and the column writes after
                            ' bExit all reach that same row.
                            ReportTable.Rows.InsertAt(ReportTable.NewRow(), counter + 1)
                            counter = counter + 1
                            ReportTable.Rows(counter).Item("Members") = GroupMembertable.Rows(i).Item("Members")
                        Else
                            MemberArrays = Nothing
                            ' CStr runs only on non-null values, since the DBNull case is handled
                            ' in the branch above.
                            gMember = CStr(GroupMembertable.Rows(i).Item("Members"))
                            ' Members are stored joined by "||". For example, "A||B" becomes "A,
                            ' B", splits into "A" and " B", and Trim then gives "A" and "B". A
                            ' member name that itself holds a comma is split too.
                            gMember = gMember.Replace("||", ", ")
                            MemberArrays = gMember.Split(","c)

                            ' The brackets let the keyword Single serve as the loop variable name.
                            For Each [single] As String In MemberArrays

                                ' A group is left out of the report as soon as any one of its
                                ' members exactly matches, case-sensitively, the display name of a
                                ' group in the same table.
                                If memberCounts.Contains([single].Trim()) = True Then
                                    bIsMember = True
                                    Exit For

                                End If
                            Next
                            ' Jumping to bExit adds no row, so counter still points at the last
                            ' row added and nothing is written to it.
                            If bIsMember = True Then GoTo bExit
                            ' Reaching this line means no member matched, so the group gets its
                            ' own row.
                            ReportTable.Rows.InsertAt(ReportTable.NewRow(), counter + 1)
                            counter = counter + 1
                            ' The report keeps the ", "-joined list, not the split pieces.
                            ReportTable.Rows(counter).Item("Members") = gMember
                        End If
' Worked case with group names G1 and G2. A G1 row with Members "U1||G2" splits into "U1" and "
' G2", and the trimmed "G2" matches, so no row is added and bIsMember is reset. A G2 row with
' Members "U1||U2" matches nothing, so counter becomes 0 and the columns below are filled on row
' 0.
bExit:
                        If bIsMember = False Then
                            ' The null-member branch and the non-matching branch both arrive here
                            ' with bIsMember False, so only kept groups receive these six columns.
                            ' Members was already written in its own branch.
                            ReportTable.Rows(counter).Item("Name") = GroupMembertable.Rows(i).Item("DisplayName")
                            ReportTable.Rows(counter).Item("E-Mail Address") = GroupMembertable.Rows(i).Item("EmailAddress")
                            ReportTable.Rows(counter).Item("Description") = GroupMembertable.Rows(i).Item("Description")
                            ReportTable.Rows(counter).Item("Group Type") = GroupMembertable.Rows(i).Item("GroupType")
                            ReportTable.Rows(counter).Item("Object ID") = GroupMembertable.Rows(i).Item("ObjectID")
                            ReportTable.Rows(counter).Item("Validation Status") = GroupMembertable.Rows(i).Item("ValidationStatus")

                        Else
                            ' Resetting here lets the next row be tested on its own; without it
                            ' every later group would be skipped as well.
                            bIsMember = False
                        End If
                    Next

                End If
                ' The builder wraps NewDataAdapter, whose SELECT on gstrTableName matches
                ' ReportTable, so its generated INSERT targets the report table.
                CommandBuilder = New OleDbCommandBuilder(NewDataAdapter)
                ' Report column names contain spaces and a hyphen ("E-Mail Address"), so the
                ' generated INSERT needs bracket quoting.
                CommandBuilder.QuotePrefix = "["
                CommandBuilder.QuoteSuffix = "]"
                ' Only rows added in this run are pending, so Update issues INSERTs for them
                ' alone; rows loaded by Fill stay unchanged.
                NewDataAdapter.Update(ReportTable)

                ' Close is explicit, although leaving the Using block would also close the
                ' connection.
                sqlConnection.Close()
            End Using

        Catch ex As Exception

            ' Errors are logged and swallowed here. The other report methods let them propagate
            ' once Using has closed the connection.
            WriteToLog(0, ex.Message, strReportType, "CollectGroup_that_are_not_a_member_of_anyother_group")
        Finally
            ' Clearing these locals does nothing to the database. It only drops references,
            ' whether the work succeeded or its error was logged.
            gMember = Nothing
            memberCounts = Nothing
            framenewMemberArrays = Nothing
            MemberArrays = Nothing
            GroupDataTable = Nothing
            ' Assigning Nothing to an Integer sets it to 0.
            counter = Nothing
            NewDataAdapter = Nothing
            ReportTable = Nothing
            DataAdapter = Nothing
            GroupMembertable = Nothing
            connectionStr = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Appends one report row per group whose GroupType is DistributionList. It reads the matching
    ''' parent rows and loads the report table for its columns and existing rows. For each match it
    ''' copies Name, E-Mail Address, Members, Description, Object ID and Validation Status. It then
    ''' inserts the new rows through a command builder on the report adapter.
    ''' </summary>
    Public Sub CollectDistributionGroup()
        Const CollectAzureGroup As String = "Collecting Group Report..."
        If IsScheduleTask = False Then objStatusUpdater.ReportProgress(CollectAzureGroup, "Preparing to collect report...", 0)

        Dim MemberValue As String = Nothing
        Dim connectionStr As String = Nothing
        Dim Location As String = Nothing
        Dim CommandBuilder As OleDbCommandBuilder
        Dim GroupDataTable As DataTable = New DataTable
        Dim ReportTable As DataTable = New DataTable
        Dim DataAdapter As OleDbDataAdapter = New OleDbDataAdapter
        Dim NewDataAdapter As OleDbDataAdapter

        ' The connection string is built before the Using block, from the same prefix and location
        ' the other report methods use.
        GetDataBaseLocation(Location)
        connectionStr = AzureConnectionDB & Location

        Using SqlConnection As OleDbConnection = _
                    New OleDbConnection(connectionStr)
            SqlConnection.Open()

            ' Only rows whose GroupType is exactly 'DistributionList' are reported.
            NewDataAdapter = New OleDbDataAdapter( _
            "Select * from [" & gstrparentTableName & "] where [GroupType] = 'DistributionList'", _
                             SqlConnection)
            NewDataAdapter.Fill(GroupDataTable)

            DataAdapter = New OleDbDataAdapter( _
                            "Select * from [" & gstrTableName & "]", _
                              SqlConnection)
            ' ReportTable is filled from the report table so that its columns exist for the writes
            ' below. Rows stored earlier remain after the new ones.
            DataAdapter.Fill(ReportTable)

            If GroupDataTable.Rows.Count > 0 Then
                ' Nothing is logged when no rows match. Update still runs and has nothing to
                ' write.
                WriteToLog(0, _
                       "Collected List of Group Data Report count of " & (GroupDataTable.Rows.Count), _
                       "Azure Report collection", _
                       "List of Group Data")

                For i As Integer = 0 To GroupDataTable.Rows.Count - 1

                    ReportTable.Rows.InsertAt(ReportTable.NewRow(), i)
                    ' The new row goes in at i, ahead of any rows an earlier run stored, so row i
                    ' of the report matches row i of the source.
                    ReportTable.Rows(i).Item("Name") = GroupDataTable.Rows(i).Item("DisplayName")
                    ReportTable.Rows(i).Item("E-Mail Address") = GroupDataTable.Rows(i).Item("EmailAddress")


                    If IsDBNull(GroupDataTable.Rows(i).Item("Members")) = True Then
                        ' A null member list is copied as DBNull; otherwise the "||" separators
                        ' are shown as ", ".
                        ReportTable.Rows(i).Item("Members") = GroupDataTable.Rows(i).Item("Members")
                    Else
                        ' CStr is reached only for non-null lists. The "||" separator matches the
                        ' way Group joins member names.
                        MemberValue = CStr(GroupDataTable.Rows(i).Item("Members"))
                        MemberValue = MemberValue.Replace("||", ", ")
                        ReportTable.Rows(i).Item("Members") = MemberValue
                    End If


                    ' Unlike the not-a-member report, no Group Type column is written here,
                    ' because the query filter already fixes that value.
                    ReportTable.Rows(i).Item("Description") = GroupDataTable.Rows(i).Item("Description")
                    ReportTable.Rows(i).Item("Object ID") = GroupDataTable.Rows(i).Item("ObjectID")
                    ReportTable.Rows(i).Item("Validation Status") = GroupDataTable.Rows(i).Item("ValidationStatus")

                Next

            End If

            ' The builder must wrap the adapter that filled ReportTable, because its INSERT is
            ' derived from that adapter's SELECT on gstrTableName.
            CommandBuilder = New OleDbCommandBuilder(DataAdapter)
            CommandBuilder.QuotePrefix = "["
            CommandBuilder.QuoteSuffix = "]"

            ' Each inserted row is in the Added state, so Update sends one INSERT per matching
            ' group. When nothing matched, it finds nothing to send.
            DataAdapter.Update(ReportTable)

            SqlConnection.Close()
        End Using
    End Sub


    ''' <summary>
    ''' Follows the same steps as CollectDistributionGroup but filters on GroupType = 'Security'. It
    ''' selects the matching parent rows and appends one report row per match at index i, with the
    ''' "||" list shown as ", ". It then inserts the new rows through a command builder on the
    ''' report adapter.
    ''' </summary>
    Public Sub CollectSecurityGroup()
        Const CollectAzureGroup As String = "Collecting Group Report..."
        If IsScheduleTask = False Then objStatusUpdater.ReportProgress(CollectAzureGroup, "Preparing to collect report...", 0)

        Dim MemberValue As String = Nothing
        Dim connectionStr As String = Nothing
        Dim Location As String = Nothing

        Dim CommandBuilder As OleDbCommandBuilder
        Dim NewDataAdapter As OleDbDataAdapter
        Dim GroupDataTable As DataTable = New DataTable
        Dim ReportTable As DataTable = New DataTable
        Dim DataAdapter As OleDbDataAdapter = New OleDbDataAdapter

        GetDataBaseLocation(Location)
        connectionStr = AzureConnectionDB & Location

        Using SqlConnection As OleDbConnection = _
                    New OleDbConnection(connectionStr)
            SqlConnection.Open()

            ' The match is on the exact text 'Security', so rows with any other GroupType value
            ' are left out.
            NewDataAdapter = New OleDbDataAdapter( _
           "Select * from [" & gstrparentTableName & "] where [GroupType] = 'Security'", _
                              SqlConnection)
            NewDataAdapter.Fill(GroupDataTable)

            DataAdapter = New OleDbDataAdapter( _
                            "Select * from [" & gstrTableName & "]", _
                              SqlConnection)
            DataAdapter.Fill(ReportTable)
            If GroupDataTable.Rows.Count > 0 Then
                WriteToLog(0, _
                       "Collected List of Group Data Report count of " & (GroupDataTable.Rows.Count), _
                       "Azure Report collection", _
                       "List of Group Data")

                For i As Integer = 0 To GroupDataTable.Rows.Count - 1

                    ' As in the other group reports, inserting at i keeps report row i paired with
                    ' source row i, ahead of the rows loaded by Fill.
                    ReportTable.Rows.InsertAt(ReportTable.NewRow(), i)
                    ReportTable.Rows(i).Item("Name") = GroupDataTable.Rows(i).Item("DisplayName")
                    ReportTable.Rows(i).Item("E-Mail Address") = GroupDataTable.Rows(i).Item("EmailAddress")


                    If IsDBNull(GroupDataTable.Rows(i).Item("Members")) = True Then
                        ReportTable.Rows(i).Item("Members") = GroupDataTable.Rows(i).Item("Members")
                    Else
                        MemberValue = CStr(GroupDataTable.Rows(i).Item("Members"))
                        MemberValue = MemberValue.Replace("||", ", ")
                        ReportTable.Rows(i).Item("Members") = MemberValue
                    End If


                    ReportTable.Rows(i).Item("Description") = GroupDataTable.Rows(i).Item("Description")
                    ReportTable.Rows(i).Item("Object ID") = GroupDataTable.Rows(i).Item("ObjectID")
                    ReportTable.Rows(i).Item("Validation Status") = GroupDataTable.Rows(i).Item("ValidationStatus")

                Next
            End If
            CommandBuilder = New OleDbCommandBuilder(DataAdapter)
            CommandBuilder.QuotePrefix = "["
            CommandBuilder.QuoteSuffix = "]"

            ' Update writes only rows added in this call. Rows loaded by Fill are Unchanged and
            ' produce no command.
            DataAdapter.Update(ReportTable)
            SqlConnection.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Fills the report table with groups from ParentTableName created strictly between
    ''' StartDateTime and EndDate. collectListofRecentlyCreatedGroups calls it with
    ''' tblGroupCreatedDate, which FetchGroupDetail fills from Get-Group, after GetFromDateandToDate
    ''' has set the bounds. The copied columns follow Get-Group's properties, such as Identity and
    ''' RecipientType, rather than the group columns the other reports use.
    ''' </summary>
    Public Sub RecentlyCreatedDateGroupReport(ByVal StartDateTime As DateTime, ByVal EndDate As DateTime, ByVal ParentTableName As String)
        Const CollectAzureGroup As String = "Collecting User Report..."
        If IsScheduleTask = False Then objStatusUpdater.ReportProgress(CollectAzureGroup, "Preparing to display recently created date...", 0)

        Dim connectionStr As String = Nothing
        Dim Location As String = Nothing

        Dim CommandBuilder As OleDbCommandBuilder
        Dim NewDataAdapter As OleDbDataAdapter
        Dim GroupDataTable As DataTable = New DataTable
        Dim ReportTable As DataTable = New DataTable
        Dim DataAdapter As OleDbDataAdapter = New OleDbDataAdapter

        GetDataBaseLocation(Location)
        connectionStr = AzureConnectionDB & Location

        Using SqlConnection As OleDbConnection = _
                    New OleDbConnection(connectionStr)
            SqlConnection.Open()

            ' Every "]" is removed from the table name so it cannot end the bracketed identifier
            ' early; "tbl]X" becomes "tblX". Both bounds are written in the invariant yyyy-MM-dd
            ' HH:mm:ss form between # signs, so the literal does not depend on the machine's
            ' culture. The > and < comparisons exclude groups created exactly at either bound.
            NewDataAdapter = New OleDbDataAdapter( _
           "Select * from [" & Replace(ParentTableName, "]", "") & "] where [WhenCreated] > #" & StartDateTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "# and [WhenCreated] < #" & EndDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "#", _
                              SqlConnection)
            NewDataAdapter.Fill(GroupDataTable)

            ' Only the source table is a parameter. The report still goes to gstrTableName.
            DataAdapter = New OleDbDataAdapter( _
                            "Select * from [" & gstrTableName & "]", _
                              SqlConnection)
            DataAdapter.Fill(ReportTable)
            If GroupDataTable.Rows.Count > 0 Then
                WriteToLog(0, _
                       "Collected Recently Created Group Report count of " & (GroupDataTable.Rows.Count), _
                       "Azure Report collection", _
                       "Recently Created Group")
                For i As Integer = 0 To GroupDataTable.Rows.Count - 1

                    ReportTable.Rows.InsertAt(ReportTable.NewRow(), i)
                    ' Unlike the group reports, this one takes Name from the source's Name column
                    ' and DisplayName separately.
                    ReportTable.Rows(i).Item("Name") = GroupDataTable.Rows(i).Item("Name")
                    ' Identity, RecipientType, RecipientTypeDetails, Notes and IsValid must all be
                    ' columns of the source table, because Item throws on a column name the row
                    ' does not have.
                    ReportTable.Rows(i).Item("Identity") = GroupDataTable.Rows(i).Item("Identity")
                    ReportTable.Rows(i).Item("Display Name") = GroupDataTable.Rows(i).Item("DisplayName")
                    ReportTable.Rows(i).Item("Recipient Type") = GroupDataTable.Rows(i).Item("RecipientType")
                    ReportTable.Rows(i).Item("Recipient Type Details") = GroupDataTable.Rows(i).Item("RecipientTypeDetails")
                    ReportTable.Rows(i).Item("Notes") = GroupDataTable.Rows(i).Item("Notes")
                    ReportTable.Rows(i).Item("IsValid") = GroupDataTable.Rows(i).Item("IsValid")
                    ' A null WhenCreated or WhenChanged reaches ConverFromStringtoLocalTime as an
                    ' empty string, because DBNull.ToString returns "".
                    ReportTable.Rows(i).Item("Created Date") = ConverFromStringtoLocalTime(GroupDataTable.Rows(i).Item("WhenCreated").ToString)
                    ReportTable.Rows(i).Item("Modified Date") = ConverFromStringtoLocalTime(GroupDataTable.Rows(i).Item("WhenChanged").ToString)

                Next
            End If
            CommandBuilder = New OleDbCommandBuilder(DataAdapter)
            CommandBuilder.QuotePrefix = "["
            CommandBuilder.QuoteSuffix = "]"

            ' When no group falls in the range, the loop is skipped and Update has no added rows
            ' to insert.
            DataAdapter.Update(ReportTable)
            SqlConnection.Close()
        End Using

    End Sub

    ''' <summary>
    ''' Follows the same flow as CollectSecurityGroup, filtered on GroupType =
    ''' 'MailEnabledSecurity'. It also fills the Managed By column from ManagedBy, and otherwise
    ''' copies the same columns and rewrites the "||" member separators the same way.
    ''' </summary>
    Public Sub CollectListofOfficeGroup()
        Const CollectAzureGroup As String = "Collecting Group Report..."
        If IsScheduleTask = False Then objStatusUpdater.ReportProgress(CollectAzureGroup, "Preparing to collect report...", 0)

        Dim MemberValue As String = Nothing

        Dim connectionStr As String = Nothing
        Dim Location As String = Nothing

        Dim CommandBuilder As OleDbCommandBuilder
        Dim NewDataAdapter As OleDbDataAdapter
        Dim GroupDataTable As DataTable = New DataTable
        Dim ReportTable As DataTable = New DataTable
        Dim DataAdapter As OleDbDataAdapter = New OleDbDataAdapter

        GetDataBaseLocation(Location)
        connectionStr = AzureConnectionDB & Location

        Using SqlConnection As OleDbConnection = _
                    New OleDbConnection(connectionStr)
            SqlConnection.Open()

            ' This is an exact match on 'MailEnabledSecurity', so groups of any other type are
            ' excluded here.
            NewDataAdapter = New OleDbDataAdapter( _
           "Select * from [" & gstrparentTableName & "] where [GroupType] = 'MailEnabledSecurity'", _
                              SqlConnection)
            NewDataAdapter.Fill(GroupDataTable)

            DataAdapter = New OleDbDataAdapter( _
                            "Select * from [" & gstrTableName & "]", _
                              SqlConnection)
            DataAdapter.Fill(ReportTable)
            ' The logged count is the number of matching groups, not the number of rows in the
            ' parent table.
            If GroupDataTable.Rows.Count > 0 Then
                WriteToLog(0, _
                       "Collected List of Group Data Report count of " & (GroupDataTable.Rows.Count), _
                       "Azure Report collection", _
                       "List of Group Data")

                For i As Integer = 0 To GroupDataTable.Rows.Count - 1

                    ReportTable.Rows.InsertAt(ReportTable.NewRow(), i)
                    ReportTable.Rows(i).Item("Name") = GroupDataTable.Rows(i).Item("DisplayName")
                    ReportTable.Rows(i).Item("E-Mail Address") = GroupDataTable.Rows(i).Item("EmailAddress")
                    ' Of these reports, only this one copies ManagedBy.
                    ReportTable.Rows(i).Item("Managed By") = GroupDataTable.Rows(i).Item("ManagedBy")

                    If IsDBNull(GroupDataTable.Rows(i).Item("Members")) = True Then
                        ReportTable.Rows(i).Item("Members") = GroupDataTable.Rows(i).Item("Members")
                    Else
                        MemberValue = CStr(GroupDataTable.Rows(i).Item("Members"))
                        MemberValue = MemberValue.Replace("||", ", ")
                        ReportTable.Rows(i).Item("Members") = MemberValue
                    End If


                    ReportTable.Rows(i).Item("Description") = GroupDataTable.Rows(i).Item("Description")
                    ReportTable.Rows(i).Item("Object ID") = GroupDataTable.Rows(i).Item("ObjectID")
                    ReportTable.Rows(i).Item("Validation Status") = GroupDataTable.Rows(i).Item("ValidationStatus")

                Next
            End If
            ' The builder is created after the loop, just before Update. Bracket quoting is needed
            ' here for "Managed By" as well as "E-Mail Address".
            CommandBuilder = New OleDbCommandBuilder(DataAdapter)
            CommandBuilder.QuotePrefix = "["
            CommandBuilder.QuoteSuffix = "]"

            DataAdapter.Update(ReportTable)

            SqlConnection.Close()
        End Using
    End Sub
End Class
