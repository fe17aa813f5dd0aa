Imports System.IO
Imports ActiveDirectory
Imports ARKADCollectionCOM.Support

''' <summary>
''' Part 003's account search called as a caller of the library calls it, and the AD summary's
''' record of a failed bind, against the test DC.
''' </summary>
Public Class DirectoryCollectorTests
    Implements IDisposable

    ''' <summary>
    ''' Loaded once per class and shared by every test in it, since the field is Shared ReadOnly.
    ''' </summary>
    Private Shared ReadOnly Dc As DcSettings = DcSettings.Load()
    ''' <summary>
    ''' Each test instance gets its own folder, named with a fresh GUID in "N" form (32 hex digits,
    ''' no hyphens), so the databases and error log of one test never meet another's.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "collectors-" & Guid.NewGuid().ToString("N"))

    ''' <summary>The columns AccountSearch writes for users.</summary>
    Private Const UserColumns As String = "[Object Name] Text(255), [Account Name] Text(255), [Display Name] Text(255), [Description] Text(255), " &
        "[Object GUID] Text(50), [Object SID] Text(100), [Distinguished Name] Memo, [Last Bad Logon] Date, [Last Password Set Time] Date, " &
        "[Account Lockout Time] Date, [Account Expiration Date] Date, [Bad Logon Count] Text(10), [Enabled] Text(6), [User Principal Name] Text(255), " &
        "[Email Address] Text(255), [Employee Id] Text(50), [Surname] Text(100), [Middle Name] Text(100), [First Name] Text(100), " &
        "[Telephone Number] Text(50), [Password Never Expires] Text(6), [Password Not Required] Text(6), [Home Directory] Memo, [Home Drive] Text(10), " &
        "[Script Path] Memo, [Delegation Permitted] Text(6), [Allow Reversible Password Encryption] Text(6), [Smartcard Logon Required] Text(6)"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the folder is created before every test and
    ''' removed again in Dispose.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete (True) also removes the .ark files and the error log that the
        ' collectors leave in the folder.
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Searches users with the filters into tblAccounts of a new database, which the caller makes
    ''' with the power search's tblStatus and tblError; returns the names found.
    ''' </summary>
    Private Function SearchUsers(ByRef status As String, ByRef done As Boolean, ParamArray filters As String()()) As List(Of String)
        ' A new file per call keeps the several searches of one test from reading each other's
        ' rows.
        Dim db As String = Path.Combine(dir, Guid.NewGuid().ToString("N") & ".ark")
        Dim cn As Object = Nothing
        ' AndAlso runs OpenConnection only after CreateMDB succeeded, and either returning False
        ' fails the test here.
        Assert.True(DirectoryHelpers.CreateMDB(db) AndAlso DirectoryHelpers.OpenConnection(cn, db))
        ' The report table must exist before CollectData writes to it, with the column list from
        ' UserColumns.
        cn.Execute("Create table [tblAccounts] (" & UserColumns & ")")
        ' The default tables are added on the same connection, which is closed before the search
        ' runs.
        DirectoryHelpers.CreateDefaultTablesForPowerSearch(cn)
        DirectoryHelpers.CloseConnection(cn)

        ' Each filter is one {column, operator, value} array, and the ParamArray of them goes to
        ' SearchFilterList in the given order.
        Dim search As New MelteRio.AccountSearch(Dc.HostName & "." & Dc.Realm, Dc.Realm, Dc.User, Dc.Password) With {
            .AppPath = dir & "/", .DataBasePath = db, .ReportTableName = "tblAccounts", .ReportName = "Accounts", .ReportID = "Accounts1",
            .SelectedAccount = Common.AccountType.User, .SearchFilterList = filters.ToList()}
        ' done takes CollectData's Boolean result and status the text it writes back; after a
        ' successful run the tests expect "Done".
        done = search.CollectData(status, 0, True, True)
        ' Rows returns the names sorted ordinally, so the expected arrays are written in that
        ' order.
        Return DirectoryTests.Rows(db, "Select [Object Name] from [tblAccounts]", "Object Name")
    End Function

    <Fact>
    Public Sub AccountSearchFindsTheAccountsThatMatchEveryFilter()
        Dim status As String = Nothing, done As Boolean
        ' A user is returned only if both filters hold.
        Assert.Equal({"Alice Smith", "John Doe"}, SearchUsers(status, done, {"[Description]", "ends with", "account"}, {"[Enabled]", "=", "True"}))
        Assert.True(done)
        Assert.Equal("Done", status)

        ' A filter that matches nobody still completes the run, giving an empty list and done =
        ' True.
        Assert.Empty(SearchUsers(status, done, {"[Object Name]", "=", "Nobody"}))
        Assert.True(done)
        ' "is null": the enabled users without a telephone number
        Dim withoutPhone As List(Of String) = SearchUsers(status, done, {"[Telephone Number]", "is null", ""}, {"[Enabled]", "=", "True"})
        Assert.Contains("Administrator", withoutPhone)
        Assert.DoesNotContain("Alice Smith", withoutPhone)
        Assert.DoesNotContain("John Doe", withoutPhone)
    End Sub

    <Fact>
    Public Sub AccountSearchLogsAFilterItCannotApplyAndAppliesTheOthers()
        Dim status As String = Nothing, done As Boolean
        ' "maybe" is not a value the Enabled filter can take. The test expects that filter to be
        ' logged and skipped, and the Surname filter alone to decide, leaving John Doe.
        Assert.Equal({"John Doe"}, SearchUsers(status, done, {"[Enabled]", "=", "maybe"}, {"[Surname]", "=", "Doe"}))
        ' The log is read from the folder given as AppPath.
        Assert.Contains("AssignAppropriateFilter", File.ReadAllText(Path.Combine(dir, "ARKADErrorLog.Log")))
    End Sub

    <Fact>
    Public Sub SummaryRecordsABindThatFails()
        ' The password is wrong on purpose, so the bind fails.
        Dim summary As New ARKADManager60.ADSummaryReport With {.AppPath = dir & "/", .HostName = Dc.HostName & "." & Dc.Realm, .DomainName = Dc.Realm,
            .ConnectAsUser = "CORP\" & Dc.AdminUser, .ConnectAsPassword = "wrong"}
        Dim status As String = Nothing
        ' Collect still returns True. The failure shows up only in the tables of summary.ark,
        ' checked below.
        Assert.True(summary.Collect(status, "Domain", "DomainSummary", "summary.ark", 0, False, True))

        Dim db As String = Path.Combine(dir, "summary.ark")
        ' A failed bind leaves the summary table with no rows.
        Assert.Empty(DirectoryTests.Rows(db, "Select [Description] from [tblDomainSummary]", "Description"))
        ' Exactly one nonzero error row is expected for this report, with "Bind to: " as its item
        ' name.
        Assert.Equal({"Bind to: "}, DirectoryTests.Rows(db, "Select [ErrorItemName] from [tblError] where [ReportName] = 'DomainSummary' and [ErrorNumber] <> 0", "ErrorItemName"))
    End Sub

End Class
