Imports System.Data.OleDb
Imports System.IO
Imports ActiveDirectory
Imports ARKADCollectionCOM.Support

''' <summary>
''' The Jet stand-in (stubs/Jet) driven through part 001's own database code: ADOX and ADODB by
''' ProgId, System.Data.OleDb, and the Jet SQL the parts send, on SQLite files.
''' </summary>
Public Class JetTests
    Implements IDisposable
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "jet-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(dir)
        ActiveDirectoryConstants.gstrAppPath = dir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ' A report database as the collectors make it: CreateMDB, then tblError and tblStatus.
    Private Function NewReportDb(name As String) As String
        Dim db = Path.Combine(dir, name)
        Assert.True(DirectoryHelpers.CreateMDB(db))
        Dim cn As Object = Nothing
        Assert.True(DirectoryHelpers.OpenConnection(cn, db))
        DirectoryHelpers.CreateDefaultTables(cn)
        DirectoryHelpers.CloseConnection(cn)
        Return db
    End Function

    Private Shared Sub Sql(db As String, ParamArray statements As String())
        For Each s In statements
            Assert.True(DirectoryHelpers.ExecuteSQLCommand(db, s, False), s)
        Next
    End Sub

    <Fact>
    Public Sub CreatedDatabaseListsItsTablesThroughAdoxAndOleDb()
        Dim db = NewReportDb("r.ark")
        Assert.False(DirectoryHelpers.CreateMDB(db))
        Assert.True(Common.TableExists(db, "TBLSTATUS"))
        Assert.False(Common.TableExists(db, "tblDCList"))
        Assert.Equal(New String() {"tblError", "tblStatus"}, New Common().GetTablesFromDataBase(db).ToArray())

        Dim empty = Path.Combine(dir, "e.ark")
        Common.CreateDB(empty)
        Assert.True(File.Exists(empty))
        Assert.Null(New Common().GetTablesFromDataBase(empty))

        Dim missing = Path.Combine(dir, "missing.ark")
        Dim cn As Object = Nothing
        Assert.False(DirectoryHelpers.OpenConnection(cn, missing))
        Assert.False(File.Exists(missing))
    End Sub

    <Fact>
    Public Sub StatusAndErrorRowsAreWrittenAndReadBack()
        Dim db = NewReportDb("s.ark")
        Assert.Equal("Not collected", DirectoryHelpers.GetReportStatus("R1", db, "corp", "dc1"))
        DirectoryHelpers.SetReportCollectionStatus("corp", "dc1", "R1", "Users", db, "D")
        Assert.Equal("Done", DirectoryHelpers.GetReportStatus("R1", db, "corp", "dc1"))

        DirectoryHelpers.SetErrorInfo(db, "dc1", "dc2", "R1", "item", 5, "it's broken", "M", "F")
        Assert.Equal(1, DirectoryHelpers.GetRecordCount("[tblError]", db, "ErrorNumber = 5 AND [ErrorMessage] = 'it''s broken'"))
    End Sub

    <Fact>
    Public Sub AddNewStoresEachValueAsItsColumnType()
        Dim db = NewReportDb("a.ark")
        Sql(db, "Create table [tblComputerObject] ([Object Name] Text(255), [Created] Date, [Note] Memo, [Size] Long)")
        Dim cn As Object = Nothing, rs As Object = Nothing
        Assert.True(DirectoryHelpers.OpenConnection(cn, db))
        Assert.True(DirectoryHelpers.OpenRecordSet(rs, "SELECT * FROM [tblComputerObject] WHERE 1=2", cn, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockOptimistic, ActiveDirectoryConstants.AdoUseLocation.adUseServer))
        For Each name In {"pc1", "pc2"}
            rs.AddNew()
            rs("Object Name") = name
            rs("Created") = "2024-03-15 10:30:00"
            rs.Fields("Note").Value = "007"
            rs("Size") = "12"
            rs.Update()
        Next
        DirectoryHelpers.CloseRecordset(rs)

        Assert.True(DirectoryHelpers.OpenRecordSet(rs, "SELECT [Created], [Note], [Size] FROM [tblComputerObject ] WHERE [Object Name] = 'pc1'", cn, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockReadOnly, ActiveDirectoryConstants.AdoUseLocation.adUseClient))
        Assert.Equal(1, rs.RecordCount)
        Assert.Equal(New Date(2024, 3, 15, 10, 30, 0), rs("Created").Value)
        Assert.Equal("007", rs.Fields(1).Value)
        Assert.Equal(12, rs("Size").Value)
        DirectoryHelpers.CloseRecordset(rs)
        DirectoryHelpers.CloseConnection(cn)

        Assert.True(DirectoryHelpers.DeleteTableRows("[tblComputerObject]", db, "[Object Name] = 'pc1'"))
        Assert.False(DirectoryHelpers.HasData("SELECT * FROM [tblComputerObject] WHERE [Object Name] = 'pc1'", db))
        Assert.Equal(1, DirectoryHelpers.GetRecordCount("[tblComputerObject]", db))
    End Sub

    <Fact>
    Public Sub InsightDateRangeCountsThroughFormatAndDerivedTable()
        Dim db = NewReportDb("i.ark")
        Sql(db, "Create table [tblInsightParameters] ([DomainName] Text(25), [Report ID] Text(55), [Parameter Name] Text(25), [Parameter Type] Integer, [Parameter Value] Text(100))",
                "Create table [tblComputerObject] ([DomainName] Text(25), [HostName] Text(255), [Fully qualified domain name of object] Text(255), [Created] Date)",
                "INSERT INTO [tblComputerObject] VALUES ('corp', 'dc1', 'a', #6/1/2023#)",
                "INSERT INTO [tblComputerObject] VALUES ('corp', 'dc1', 'b', #2024-05-05 08:00:00#)",
                "INSERT INTO [tblComputerObject] VALUES ('corp', 'dc1', 'c', #2024-12-31 23:00:00#)",
                "INSERT INTO [tblComputerObject] VALUES ('corp', 'dc1', 'd', #2025-01-01#)")
        DirectoryHelpers.StoreInsightReportItemParamValueInDB(db, "corp", "R2", "From", 1, "20240101")
        DirectoryHelpers.StoreInsightReportItemParamValueInDB(db, "corp", "R2", "To", 1, "20241231")

        Dim query = DirectoryHelpers.GetSQLObjectCountQueryForDateRangeInsightReport(db, "[tblComputerObject]", "R2", "corp", "dc1", "[Created]")
        Dim cn As Object = Nothing, rs As Object = Nothing
        Assert.True(DirectoryHelpers.OpenConnection(cn, db))
        Assert.True(DirectoryHelpers.OpenRecordSet(rs, query, cn, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockReadOnly, ActiveDirectoryConstants.AdoUseLocation.adUseServer))
        Assert.Equal(2, CInt(rs("CountOfItems").Value))
        DirectoryHelpers.CloseRecordset(rs)
        DirectoryHelpers.CloseConnection(cn)
    End Sub

    <Fact>
    Public Sub MakeTableQueryCopiesIntoTheFileNamedByIn()
        Dim temp = Path.Combine(dir, "tmp.ark")
        Dim report = NewReportDb("rep.ark")
        Assert.True(DirectoryHelpers.CreateMDB(temp))
        Sql(temp, "Create table [tblmail] ([HostName] Text(255), [FQDN] Text(255), [mail] Memo)",
                  "Create table [tbltitle] ([FQDN] Text(255), [title] Memo)",
                  "INSERT INTO [tblmail] VALUES ('dc1', 'cn=a', 'a@x')",
                  "INSERT INTO [tblmail] VALUES ('dc1', 'cn=b', 'b@x')",
                  "INSERT INTO [tbltitle] VALUES ('cn=a', 'Boss')")

        ' As the dynamic-attribute collector runs them: asynchronously, the first into the
        ' temporary file itself (named relative to it), the last into the report file.
        Assert.True(DirectoryHelpers.ExecuteSQLCommand(temp, "SELECT [tblmail].*,[tbltitle].[title] INTO [TemptblDynamic1] IN 'tmp.ark' FROM [tblmail],[tbltitle] WHERE [tblmail].[FQDN]=[tbltitle].[FQDN]", True))
        Assert.True(DirectoryHelpers.ExecuteSQLCommand(temp, "Create Index [IDX_TemptblDynamic1] on [TemptblDynamic1] ([FQDN])", True))
        Dim final = "SELECT [TemptblDynamic1].*INTO [Report] IN " & DirectoryHelpers.Quotes(report) & " FROM [TemptblDynamic1]"
        Assert.True(DirectoryHelpers.ExecuteSQLCommand(temp, final, True))
        Assert.Equal(1, DirectoryHelpers.GetRecordCount("[Report]", report, "[title] = 'Boss' AND [mail] = 'a@x'"))
        Assert.False(DirectoryHelpers.ExecuteSQLCommand(temp, final, True))
    End Sub

    <Fact>
    Public Sub CommandAndRecordsetFindGroups()
        Dim db = NewReportDb("g.ark")
        Sql(db, "Create table [tblADGroupEnum] ([Name] Text(255), [distinguishedName] Memo, [PrimaryGroupToken] Long)",
                "INSERT INTO [tblADGroupEnum] VALUES ('Domain Users', 'CN=Domain Users,DC=corp', 513)",
                "INSERT INTO [tblADGroupEnum] VALUES ('O''Neil', 'CN=O''Neil,DC=corp', 1105)")
        Dim name = "O'Neil"
        Assert.Equal("CN=O'Neil,DC=corp", DirectoryHelpers.GetDNForGroupFromDB(db, name))
        Assert.Equal("Domain Users", DirectoryHelpers.LookupPrimaryGroupName(db, 513))
    End Sub

    <Fact>
    Public Sub OleDbAdapterFillsAndWritesBackThroughCommandBuilder()
        Dim db = NewReportDb("o.ark")
        Dim cs = "Provider = Microsoft.jet.oledb.4.0; data source =" & db
        Using conn As New OleDbConnection(cs)
            conn.Open()
            Call New OleDbCommand("Create Table [tblUser] ([Display Name] LongText, [WhenCreated] DateTime)", conn).ExecuteNonQuery()
            Dim da As New OleDbDataAdapter("Select * from [tblUser]", conn)
            Dim users As New DataTable
            da.Fill(users)
            users.Rows.Add("Ann", New Date(2024, 1, 2))
            users.Rows.Add("Bob", New Date(2024, 2, 3))
            Dim builder As New OleDbCommandBuilder(da)
            builder.QuotePrefix = "["
            builder.QuoteSuffix = "]"
            Assert.Equal(2, da.Update(users))
        End Using

        Dim byName As New OleDbDataAdapter("select * from [tblUser] where ([Display Name] = ? or [Display Name] = ?)", cs)
        byName.SelectCommand.Parameters.AddWithValue("@p0", "Bob")
        byName.SelectCommand.Parameters.AddWithValue("@p1", "Nobody")
        Dim found As New DataTable
        byName.Fill(found)
        Assert.Equal(New Date(2024, 2, 3), found.Rows.Cast(Of DataRow).Single()("WhenCreated"))

        ' 001's own OleDb helpers (typed with its linked copy of OleDbConnection).
        Dim ds As DataSet = Nothing, dbConn As Object = Nothing
        Assert.True(DirectoryHelpers.OpenOLEDBConnection(dbConn, db))
        Assert.True(DirectoryHelpers.OpenOLEDBDataset(ds, "SELECT [Display Name] FROM [tblUser] ORDER BY [Display Name]", dbConn))
        Assert.Equal("Ann", ds.Tables("ResultTable").Rows(0)(0))
        DirectoryHelpers.CloseOLEDBConnection(dbConn)
    End Sub
End Class
