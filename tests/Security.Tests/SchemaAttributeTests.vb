Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.IO
Imports ActiveDirectory
Imports ARKADCollectionCOM.Schema
Imports ARKADCollectionCOM.Support

''' <summary>
''' Part 001's schema collectors, called as a report module calls them, against the test domain
''' controller: SchemaAttributes stores an object class's attributes, AttributeInfo loads them
''' back, and DynamicPropertyValueCollector reports chosen attributes of enumerated objects. Both
''' collectors run behind the status dialog (a display and a window manager are needed).
''' </summary>
Public Class SchemaAttributeTests
    Implements IDisposable

    Private Shared ReadOnly Dc As DcSettings = DcSettings.Load()
    ''' <summary>
    ''' The GUID in "N" format gives each test instance its own temporary folder.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "schema-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly db As String

    ''' <summary>
    ''' Runs before every test: it creates report.ark, opens it, adds the default tables and the
    ''' schema attribute table, then closes it. OpenConnection fills cn by reference, so the table
    ''' steps must follow it.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(dir)
        ' This global is set to the test folder before any collector runs.
        ActiveDirectoryConstants.gstrAppPath = dir
        db = Path.Combine(dir, "report.ark")
        Dim cn As Object = Nothing
        Assert.True(DirectoryHelpers.CreateMDB(db))
        Assert.True(DirectoryHelpers.OpenConnection(cn, db))
        DirectoryHelpers.CreateDefaultTables(cn)
        DirectoryHelpers.CreateSchemaAttributeCollectionTable(cn)
        DirectoryHelpers.CloseConnection(cn)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes any other files the test made in the folder, such as
        ' ARKADEnum.ark.
        Directory.Delete(dir, True)
    End Sub

    ''' <summary>
    ''' Sets the report fields every run needs, then lets configure change them before CollectData.
    ''' It returns the status recorded for the ReportID for this realm and host; the tests expect
    ''' "Done" or "Error".
    ''' </summary>
    Private Function CollectSchema(className As String, Optional configure As Action(Of SchemaAttributes) = Nothing) As String
        Dim collector As New SchemaAttributes(Dc.Host, Dc.Realm, Dc.User, Dc.Password, className)
        collector.ReportID = "Schema-" & className
        collector.ReportName = "Attributes of " & className
        collector.DBPath = db
        collector.TableName = "tblSchemaAttributes"
        If configure IsNot Nothing Then configure(collector)
        collector.CollectData(False)
        Return DirectoryHelpers.GetReportStatus(collector.ReportID, db, Dc.Realm, Dc.Host)
    End Function

    Private Function Table(sql As String) As DataTable
        Dim found As New DataTable
        ' Fill opens and closes its own connection, so no connection is left open between queries.
        Call New OleDbDataAdapter(sql, "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & db).Fill(found)
        Return found
    End Function

    Private Function Column(sql As String, name As String) As List(Of String)
        ' Reads one column as strings. CStr throws on DBNull, so the column must have a value in
        ' every selected row.
        Return Table(sql).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(name))).ToList()
    End Function

    ''' <summary>
    ''' Listed in the order ORDER BY [Attribute LDAP Name] returns them, so the sequences can be
    ''' compared directly.
    ''' </summary>
    Private Shared ReadOnly UserMandatory As String() = {"cn", "instanceType", "objectCategory", "objectClass", "objectSid", "sAMAccountName"}

    <Fact>
    Public Sub SchemaAttributesStoresTheMandatoryAndOptionalAttributesOfAClass()
        Assert.Equal("Done", CollectSchema("user"))

        ' The priority literal, with its quotes, is appended to this prefix.
        Dim byPriority As String = "SELECT * FROM [tblSchemaAttributes] WHERE [Priority] = "
        Assert.Equal(UserMandatory, Column(byPriority & "'Mandatory' ORDER BY [Attribute LDAP Name]", "Attribute LDAP Name"))
        Dim optionals As List(Of String) = Column(byPriority & "'Optional'", "Attribute LDAP Name")
        Assert.Contains("telephoneNumber", optionals)
        Assert.Contains("memberOf", optionals)
        ' Security descriptors and the constructed "allowed" attributes are left out.
        Assert.DoesNotContain("nTSecurityDescriptor", optionals)
        Assert.DoesNotContain("allowedAttributes", optionals)
        ' Rows(0) is the single row for telephoneNumber; its stored DomainName and HostName come
        ' from the collector's realm and host.
        Dim phone As DataRow = Table("SELECT * FROM [tblSchemaAttributes] WHERE [Attribute LDAP Name] = 'telephoneNumber'").Rows(0)
        Assert.Equal({Dc.Realm, Dc.Host, "Telephone-Number", "Optional"}, {CStr(phone("DomainName")), CStr(phone("HostName")), CStr(phone("Attribute Common Name")), CStr(phone("Priority"))})
        ' Compared as Long because the stored Syntax value and the enum value are converted to the
        ' same numeric type.
        Assert.Equal(CLng(ActiveDirectorySyntax.DirectoryString), CLng(phone("Syntax")))
    End Sub

    <Fact>
    Public Sub SchemaAttributesStoresMandatoryOnlyForAnyCollectionTypeAndRecordsAnUnknownClass()
        ' A names-only collection type still fills the table (it once failed the cast and stored nothing).
        Assert.Equal("Done", CollectSchema("user", Sub(c)
                                                      ' The lambda runs after the standard settings, so
                                                      ' these two fields override them for this run only.
                                                      c.IsMandatoryPropertiesOnly = True
                                                      c.CollectionType = SchemaAttributes.CollectionTypeEnum.GenericList
                                                  End Sub))
        ' No WHERE clause: only the six mandatory attributes may be in the table.
        Assert.Equal(UserMandatory, Column("SELECT * FROM [tblSchemaAttributes] ORDER BY [Attribute LDAP Name]", "Attribute LDAP Name"))

        ' An unknown class leaves status "Error" and a tblError row keyed by ReportID,
        ' "Schema-noSuchClass".
        Assert.Equal("Error", CollectSchema("noSuchClass"))
        Dim errors As List(Of String) = Column("SELECT * FROM [tblError] WHERE [ReportName] = 'Schema-noSuchClass'", "ErrorItemName")
        Assert.Equal({"Error occured while collecting attributes for 'noSuchClass'"}, errors)
    End Sub

    ''' <summary>The attributes of class user, stored by SchemaAttributes and loaded back.</summary>
    Private Function UserCatalogue() As Dictionary(Of String, AttributeInfo)
        ' Collects class user into the table and loads it back as a dictionary keyed by LDAP name.
        Assert.Equal("Done", CollectSchema("user"))
        Dim catalogue As Dictionary(Of String, AttributeInfo) = Nothing
        Assert.True(AttributeInfo.RetrieveAttributeDataFromDataBase(db, "tblSchemaAttributes", catalogue))
        Return catalogue
    End Function

    <Fact>
    Public Sub CatalogueLoadsBackByLdapNameAndByCustomReport()
        Dim catalogue As Dictionary(Of String, AttributeInfo) = UserCatalogue()
        ' One catalogue entry for every stored row; the empty string is passed as the third
        ' argument of GetRecordCount.
        Assert.Equal(DirectoryHelpers.GetRecordCount("tblSchemaAttributes", db, ""), catalogue.Count)
        Dim phone As AttributeInfo = catalogue("telephoneNumber")
        Assert.Equal({"telephoneNumber", "Telephone-Number", "Optional"}, {phone.LDAPName, phone.CommonName, phone.Priority})
        Assert.Equal(ActiveDirectorySyntax.DirectoryString, phone.Syntax)
        Assert.True(phone.IsSingleValued)
        Assert.False(catalogue("memberOf").IsSingleValued)

        ' A custom report keeps its chosen attributes with the report's name.
        Assert.True(DirectoryHelpers.ExecuteSQLCommand(db, "SELECT *, 'Phones' AS [Custom Report Name] INTO [tblCustomAttributes] FROM [tblSchemaAttributes] WHERE [Attribute LDAP Name] IN ('facsimileTelephoneNumber', 'telephoneNumber', 'cn')", False))
        Assert.True(DirectoryHelpers.ExecuteSQLCommand(db, "UPDATE [tblCustomAttributes] SET [Custom Report Name] = 'Names' WHERE [Attribute LDAP Name] = 'cn'", False))
        Assert.Equal({"Facsimile-Telephone-Number", "Telephone-Number"}, AttributeInfo.CommonNamesFromCustomDBForReportName(db, "tblCustomAttributes", "Phones"))
        Assert.Null(AttributeInfo.CommonNamesFromCustomDBForReportName(db, "tblCustomAttributes", "No such report"))
    End Sub

    <Fact>
    Public Sub DynamicAttributesReportHasOneRowPerEnumeratedUserWithTheChosenAttributes()
        Dim catalogue As Dictionary(Of String, AttributeInfo) = UserCatalogue()
        Dim chosen As New Dictionary(Of String, AttributeInfo)
        For Each name As String In {"telephoneNumber", "userAccountControl", "objectSid"}
            ' Only these three attributes become report columns, in this order.
            chosen(name) = catalogue(name)
        Next

        ' The seeded users, enumerated as the report modules enumerate a class.
        Dim enumDb As String = Path.Combine(dir, "ARKADEnum.ark")
        Assert.True(DirectoryHelpers.CreateMDB(enumDb))
        ' The enumeration table is created by hand with the columns EnumerateDirectoryStructure
        ' fills.
        Assert.True(DirectoryHelpers.ExecuteSQLCommand(enumDb, "Create table [tblADEnum] ([HostName] Text(255), [DistinguishedName] Memo, [Name] Text(255), [ADsPath] Memo, [ClassName] Text(255), [Enumerator ID] Long)", False))
        ' The filter selects the three seeded users. "DynamicUsers" is the enumerator ID, and the
        ' collector uses the same ID as its UniqueID.
        DirectoryHelpers.EnumerateDirectoryStructure("", Dc.Host, Dc.Realm, Dc.User, Dc.Password, "User", "(&(objectClass=user)(|(sAMAccountName=jdoe)(sAMAccountName=asmith)(sAMAccountName=bwhite)))", SearchScope.Subtree, enumDb, "DynamicUsers")

        Dim collector As New DynamicPropertyValueCollector(chosen)
        collector.DCName = Dc.Host
        collector.DomainName = Dc.Realm
        collector.UserName = Dc.User
        collector.PassWord = Dc.Password
        collector.ObjectClassLDAPName = "user"
        collector.EnumDBPath = enumDb
        collector.DataBasePath = db
        ' The collector works in this temporary database, which must be gone after the run.
        collector.TemporaryDBPath = Path.Combine(dir, "Dynamic.tmp")
        collector.ReportTableName = "tblDynamicUsers"
        collector.ReportName = "Dynamic attributes of users"
        collector.UniqueID = "DynamicUsers"
        collector.CollectData(False)

        Assert.Equal("Done", DirectoryHelpers.GetReportStatus("DynamicUsers", db, Dc.Realm, Dc.Host))
        Assert.False(File.Exists(collector.TemporaryDBPath))
        Dim report As DataTable = Table("SELECT * FROM [tblDynamicUsers] ORDER BY [Object Name]")
        ' Four fixed columns come first, then one column per chosen attribute named by its common
        ' name, in the order the attributes were added.
        Assert.Equal({"HostName", "DomainName", "Object Name", "Fully qualified domain name of object", "Telephone-Number", "User-Account-Control", "Object-Sid"},
                     report.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"Alice Smith", "Bob White", "John Doe"}, report.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Object Name"))))
        ' After ORDER BY [Object Name], John Doe is row 2 and Bob White is row 1.
        Dim john As DataRow = report.Rows(2)
        ' Column 3 holds the canonical path, realm first, then the OUs, then the name.
        Assert.Equal({Dc.Host, Dc.Realm, Dc.Realm & "/Sales/East/John Doe", "+1 555 0101"}, {CStr(john(0)), CStr(john(1)), CStr(john(3)), CStr(john(4))})
        ' Normal account with a password that never expires; Bob's is disabled too.
        Assert.Equal({66048L, 66050L}, {CLng(john("User-Account-Control")), CLng(report.Rows(1)("User-Account-Control"))})
        ' The stored SID text is the domain SID followed by "-" and the account's own part.
        Assert.StartsWith(Dc.DomainSid & "-", CStr(john("Object-Sid")))

        ' The report table is made anew; when it is already there the copy fails and the run says so.
        DirectoryHelpers.DeleteTableRows("tblStatus", db, "")
        collector.CollectData(False)
        Assert.Equal("Error", DirectoryHelpers.GetReportStatus("DynamicUsers", db, Dc.Realm, Dc.Host))
    End Sub
End Class
