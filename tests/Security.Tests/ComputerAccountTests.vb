Imports System.IO
Imports ActiveDirectory
Imports ARKADCollectionCOM.Support

''' <summary>
''' Part 004's Computer Accounts report module driven as the schedule program drives it
''' (properties, Collect, Query), against the test domain controller of scripts/dc.sh and the Jet
''' stand-in.
''' </summary>
Public Class ComputerAccountTests
    Implements IDisposable

    ''' <summary>
    ''' The computers the tests expect in the domain; with the DC1 controller they make five
    ''' computer accounts.
    ''' </summary>
    Private Shared ReadOnly SeededComputers As String() = {"WS01", "WS02", "SRV01", "SRV02"}
    ''' <summary>
    ''' A separate temp folder for each instance keeps the report and enumeration databases of
    ''' different tests apart.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "computers-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly settings As New Dictionary(Of String, String)
    ''' <summary>
    ''' These are ReadOnly but set in the constructor, which VB allows. dbName gets its value
    ''' through GetReportDatabaseName's ByRef argument.
    ''' </summary>
    Private ReadOnly host, domain, user, password, dbName, db As String

    Public Sub New()
        Directory.CreateDirectory(dir)
        ' DC_SETTINGS names the settings file when set. Otherwise the file is
        ' security-dc/dc.settings under TMPDIR, or under /tmp when TMPDIR is unset.
        Dim file As String = If(Environment.GetEnvironmentVariable("DC_SETTINGS"), Path.Combine(If(Environment.GetEnvironmentVariable("TMPDIR"), "/tmp"), "security-dc", "dc.settings"))
        For Each line In IO.File.ReadAllLines(file)
            ' The key is the text before the first "=". The value is everything after it, so a
            ' value may itself contain "=".
            settings(line.Split("="c)(0)) = line.Substring(line.IndexOf("="c) + 1)
        Next
        ' The realm is lowercased, and the host name becomes a fully qualified name in that
        ' domain. The user is written as DOMAIN\admin.
        domain = settings("DC_REALM").ToLowerInvariant()
        host = settings("DC_HOSTNAME") & "." & domain
        user = settings("DC_DOMAIN") & "\" & settings("DC_ADMIN_USER")
        password = settings("DC_ADMIN_PASSWORD")
        ' The report database name the schedule program asks for; the enumeration database it
        ' makes before collecting.
        Assert.True(DirectoryHelpers.GetReportDatabaseName(host, Common.ReportTypeEnum.ReportTypeObjectReport, "ComputerAccount", "", dbName))
        ' The report database lives in the temp folder under the name the helper returned.
        db = Path.Combine(dir, dbName)
        Dim enumDb As String = Path.Combine(dir, "ARKADEnum.ark")
        Dim cn As Object = Nothing
        Assert.True(DirectoryHelpers.CreateMDB(enumDb))
        Assert.True(DirectoryHelpers.OpenConnection(cn, enumDb))
        DirectoryHelpers.CreateDefaultTables(cn)
        DirectoryHelpers.CloseConnection(cn)
        ' After CreateDefaultTables, the enumeration database also gets tblADEnum and
        ' tblADGroupEnum, which collection fills.
        Assert.True(DirectoryHelpers.ExecuteSQLCommand(enumDb, "Create table [tblADEnum] ([HostName] Text(255), [DistinguishedName] Memo, [Name] Text(255), [ADsPath] Memo, [ClassName] Text(255), [Enumerator ID] Long)", False))
        Assert.True(DirectoryHelpers.ExecuteSQLCommand(enumDb, "Create table [tblADGroupEnum] ([Name] Text(255), [distinguishedName] Memo, [PrimaryGroupToken] Long)", False))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    Private Function NewComputerAccount() As ARKADManager60.ComputerAccount
        Dim ca As New ARKADManager60.ComputerAccount
        ' AppPath carries a trailing "/" while AppInstallFolderPath does not. Both point at the
        ' temp folder.
        ca.AppPath = dir & "/"
        ca.AppInstallFolderPath = dir
        ca.HostName = host
        ca.TargetHostName = host
        ca.DomainName = domain
        ca.ConnectAsUser = user
        ca.ConnectAsPassword = password
        Return ca
    End Function

    ''' <summary>
    ''' Opens a forward-only, read-only recordset and returns one column of each row as text, in
    ''' recordset order. Failing to open either the connection or the recordset fails the test, and
    ''' the message for the recordset case is the SQL.
    ''' </summary>
    Private Shared Function Rows(database As String, sql As String, column As String) As List(Of String)
        Dim cn As Object = Nothing, rs As Object = Nothing
        Dim found As New List(Of String)
        Assert.True(DirectoryHelpers.OpenConnection(cn, database))
        Assert.True(DirectoryHelpers.OpenRecordSet(rs, sql, cn, ActiveDirectoryConstants.CursorType.adOpenForwardOnly, ActiveDirectoryConstants.LockType.adLockReadOnly, ActiveDirectoryConstants.AdoUseLocation.adUseServer), sql)
        Do While Not rs.EOF
            found.Add(CStr(rs(column).Value))
            rs.MoveNext()
        Loop
        DirectoryHelpers.CloseRecordset(rs)
        DirectoryHelpers.CloseConnection(cn)
        Return found
    End Function

    ''' <summary>
    ''' Every collection uses the object-report type and dbName. Only the report ID varies, and
    ''' items returns the insight report's items by reference.
    ''' </summary>
    Private Function Collect(ca As ARKADManager60.ComputerAccount, reportID As String, Optional ByRef items As Object = Nothing) As Boolean
        Dim status As String = String.Empty
        Return ca.Collect(status, reportID, Common.ReportTypeEnum.ReportTypeObjectReport, dbName, 0, False, True, items)
    End Function

    <Fact>
    Public Sub CatalogNamesTheReportsTheirColumnsAndQueries()
        Dim ca As ARKADManager60.ComputerAccount = NewComputerAccount()
        ' Each tab entry is "Display name;ReportID". Group 0 holds ten reports, and group 2 lacks
        ' Deleted Objects.
        Assert.Equal(10, ca.GetTabNames(0).Length)
        Assert.Equal("Member Of;ComputerAccountReport2", ca.GetTabNames(0)(1))
        Assert.DoesNotContain("Deleted Objects;ComputerAccountReport9", ca.GetTabNames(2))
        Assert.Equal("Insight Summary;ComputerAccountInsightReport", ca.GetInsightReportName)
        Assert.Equal(New String() {"tblComputerOS"}, ca.GetTableName("ComputerAccountReport3"))
        ' Report queries are limited to the collected domain and host.
        Assert.Equal("Select [Object Name],[Fully qualified domain name of object],[Location] From tblComputerLocation where [DomainName] = '" & domain & "' and [HostName] = '" & host & "'", ca.Query("ComputerAccountReport4"))
        Assert.EndsWith(" ORDER BY [OBJECT NAME], [NAME]", ca.Query("ComputerAccountReport7"))
        Assert.Equal(String.Empty, ca.Query("ComputerAccountInsightReport"))
        Assert.Equal(9, ca.GetBuiltinReportNames.Length)
        Assert.Equal("Displays the list of domain controllers.", ca.GetReportDescription("BRComputerAccountReportItem5"))
    End Sub

    ''' <summary>Runs the DC's own admin tool, as an administrator would.</summary>
    Private Sub SambaTool(arguments As String)
        ' Runs samba-tool against DC_HOST over LDAP with the "user%password" credential form. It
        ' waits for the tool to finish and fails the test on a non-zero exit code.
        Using tool As Process = Process.Start(New ProcessStartInfo("samba-tool", arguments & " -H ldap://" & settings("DC_HOST") & " -U """ & user & "%" & password & """") With {.UseShellExecute = False})
            tool.WaitForExit()
            Assert.Equal(0, tool.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub CollectFillsEachReportWithTheDomainsComputers()
        ' A computer deleted from the domain, for the Deleted Objects report.
        Dim deleted As String = "DEL" & Guid.NewGuid().ToString("N").Substring(0, 8).ToUpperInvariant()
        SambaTool("computer create " & deleted)
        SambaTool("computer delete " & deleted)
        Dim ca As ARKADManager60.ComputerAccount = NewComputerAccount()
        ' Collects every group-0 report in turn, and each must end with status "Done".
        For Each tab As String In ca.GetTabNames(0)
            Dim reportID As String = tab.Split(";"c)(1)
            Assert.True(Collect(ca, reportID), reportID)
            Assert.Equal("Done", DirectoryHelpers.GetReportStatus(reportID, db, domain, host))
            If reportID = "ComputerAccountReport9" Then
                Assert.Contains(deleted, Rows(db, ca.Query(reportID), "Object Name"))
            Else
                ' Superset allows extra rows, such as DC1, but requires every seeded computer to
                ' appear.
                Assert.Superset(New HashSet(Of String)(SeededComputers), New HashSet(Of String)(Rows(db, ca.Query(reportID), "Object Name")))
            End If
        Next

        Dim general As String = "SELECT * FROM [tblComputerGeneral] WHERE [Object Name] = "
        Assert.Equal({"Domain Controller"}, Rows(db, general & "'DC1'", "Role"))
        Assert.Equal({"Yes"}, Rows(db, general & "'DC1'", "Trust computer for delegation"))
        Assert.Equal({"Workstation or Server"}, Rows(db, general & "'WS01'", "Role"))
        Assert.Equal({"WS01"}, Rows(db, general & "'WS01'", "Computer name (pre-Windows 2000)"))
        Assert.Equal({"False"}, Rows(db, general & "'WS01'", "Account is disabled"))
        Assert.Equal({domain & "/Workstations/WS01"}, Rows(db, general & "'WS01'", "Fully qualified domain name of object"))
        Assert.Equal({"Windows Server 2019 Standard"}, Rows(db, "SELECT * FROM [tblComputerOS] WHERE [Object Name] = 'SRV01'", "Operating System"))
        Assert.Equal({"Domain Computers"}, Rows(db, "SELECT * FROM [tblComputerMemberOf] WHERE [Object Name] = 'WS01'", "Member of"))
        Assert.Equal({domain & "/Users"}, Rows(db, "SELECT * FROM [tblComputerMemberOf] WHERE [Object Name] = 'WS01'", "Active Directory Folder"))
        Assert.Equal({"Domain Controllers"}, Rows(db, "SELECT * FROM [tblComputerMemberOf] WHERE [Object Name] = 'DC1'", "Primary group name"))
        Assert.Equal({"computer"}, Rows(db, "SELECT * FROM [tblComputerObject] WHERE [Object Name] = 'WS02'", "Object class"))
        Assert.Contains("Full Control", Rows(db, "SELECT * FROM [tblComputerSecurity] WHERE [Object Name] = 'WS02'", "Permissions"))
        Assert.NotEmpty(Rows(db, "SELECT * FROM [tblComputerAuditing] WHERE [Object Name] = 'WS02'", "Type"))
        ' Every computer is listed once in the enumeration database.
        Assert.Equal(SeededComputers.Length + 1, DirectoryHelpers.GetRecordCount("[tblADEnum]", Path.Combine(dir, "ARKADEnum.ark"), "[ClassName] = 'Computer'"))
    End Sub

    <Fact>
    Public Sub InsightItemNamesListTheDomainsOperatingSystems()
        ' Each name is "label;ID". Operating-system items use "Others~" followed by the system
        ' name as their ID, and Single requires exactly one item for each system.
        Dim names As String() = NewComputerAccount().GetInsightReportItemNames(host, domain, user, password)
        Assert.Contains("Total number of Computer Accounts;ComputerAccountInsightReportItem1", names)
        For Each os As String In {"Windows 10 Enterprise", "Windows 11 Pro", "Windows Server 2019 Standard"}
            Assert.Single(names, "Computers running " & os & ";Others~" & os)
        Next
    End Sub

    <Fact>
    Public Sub InsightReportCollectsItsPrimaryReportsAndCountsItsItems()
        Dim ca As ARKADManager60.ComputerAccount = NewComputerAccount()
        Dim items As Object = Nothing
        ' Collecting the insight report also collects reports 1, 3, 6 and 9, whose status is
        ' checked below.
        Assert.True(Collect(ca, "ComputerAccountInsightReport", items))
        For Each reportID As String In {"ComputerAccountReport1", "ComputerAccountReport3", "ComputerAccountReport6", "ComputerAccountReport9", "ComputerAccountInsightReport"}
            Assert.Equal("Done", DirectoryHelpers.GetReportStatus(reportID, db, domain, host))
        Next

        Dim values As New Dictionary(Of String, String)
        For Each item As Object In items
            ' Each item's display query yields its value; if a query returns several rows, the
            ' last one is kept under the item's name.
            For Each value As String In Rows(db, item.ReportDisplaySQLQuery, "Property ValueText")
                values(item.ReportName) = value
            Next
        Next
        ' 5 = four seeded computers plus DC1, split into 1 domain controller and 4 workstations
        ' and servers.
        Assert.Equal("5", values("Total number of Computer Accounts"))
        Assert.Equal("1", values("Number of Domain Controllers"))
        Assert.Equal("4", values("Number of workstations and servers"))
        Assert.Equal("0", values("Number of disabled Computer Accounts"))
        Assert.Equal("1", values("Number of computers trusted for delegation"))
        Assert.Equal("2", values("Computers running Windows Server 2019 Standard"))
    End Sub

    <Fact>
    Public Sub BuiltinReportItemSelectsItsComputers()
        Dim ca As ARKADManager60.ComputerAccount = NewComputerAccount()
        Assert.True(Collect(ca, "ComputerAccountReport1"))
        Dim item As Object = Nothing
        ' The item comes back through the ByRef argument. Item 5 selects domain controllers, so
        ' only DC1 is returned.
        ca.GetBRItemObjectForSelectedBRReport("BRComputerAccountReportItem5", item)
        Assert.Equal("Domain Controllers", item.ReportName)
        Assert.Equal({"DC1"}, Rows(db, item.SourceSQLQuery, "Object Name"))

        ' The container parameter is stored before item 15 is built, so that item's display query
        ' is limited to the Workstations container and returns WS01 and WS02.
        DirectoryHelpers.StoreInsightReportItemParamValueInDB(db, domain, "BRComputerAccountReportItem15", ActiveDirectoryConstants.PARAMETER_NAME_CONTAINER, ActiveDirectoryConstants.ParameterType.ParameterTypeContainerSelection, domain & "/Workstations")
        ca.GetBRItemObjectForSelectedBRReport("BRComputerAccountReportItem15", item)
        Assert.Equal(New Object() {"Container Name", "Includesubcontainers"}, item.ParameterName)
        Assert.Equal("(Container Name " & domain & "/Workstations)", item.ParameterInfo)
        Assert.Equal({"WS01", "WS02"}, Rows(db, item.ReportDisplaySQLQuery, "Object Name"))
    End Sub

End Class
