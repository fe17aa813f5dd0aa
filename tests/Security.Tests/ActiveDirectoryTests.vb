Imports System.DirectoryServices.ActiveDirectory
Imports System.IO
Imports System.Security.Principal
Imports ActiveDirectory
Imports ARKADCollectionCOM.Support

''' <summary>Part 001's own jobs that need no directory or database.</summary>
Public Class ActiveDirectoryTests

    ''' <summary>
    ''' This is a minimal IADsLargeInteger, so the parser's Int64 branch can be fed two signed
    ''' 32-bit halves without a directory.
    ''' </summary>
    Private Class LargeInteger
        Implements ActiveDs.IADsLargeInteger
        Public Property HighPart As Integer Implements ActiveDs.IADsLargeInteger.HighPart
        Public Property LowPart As Integer Implements ActiveDs.IADsLargeInteger.LowPart
    End Class

    <Fact>
    Public Sub ReportDatabaseNameFollowsReportTypeAndClass()
        Dim name As String = Nothing
        ' Object reports and forest reports differ in the prefix ("arkad" against "arkadfr"). The
        ' class picks a plural file name, so User gives users and ComputerAccount gives computers,
        ' and the server name comes first.
        Assert.True(DirectoryHelpers.GetReportDatabaseName("dc1", Common.ReportTypeEnum.ReportTypeObjectReport, "User", "", name))
        Assert.Equal("dc1-arkad-users.ark", name)
        Assert.True(DirectoryHelpers.GetReportDatabaseName("dc1", Common.ReportTypeEnum.ReportTypeObjectBasedForestReport, "ComputerAccount", "", name))
        Assert.Equal("dc1-arkadfr-computers.ark", name)
        ' A class outside the known set, here Printer, and a blank server name both make the call
        ' return False; name is not checked in those cases.
        Assert.False(DirectoryHelpers.GetReportDatabaseName("dc1", Common.ReportTypeEnum.ReportTypeObjectReport, "Printer", "", name))
        Assert.False(DirectoryHelpers.GetReportDatabaseName(" ", Common.ReportTypeEnum.ReportTypeObjectReport, "User", "", name))
    End Sub

    <Fact>
    Public Sub ActiveDirectoryFolderReadsFromTheDomainDown()
        ' The DN is read right to left: the DC parts joined with dots give the domain, then each
        ' OU name follows after a slash, and the CN leaf is dropped.
        Assert.Equal("corp.local/East/Sales", DirectoryHelpers.GetActiveDirectoryFolder("CN=John,OU=Sales,OU=East,DC=corp,DC=local"))
        ' A leaf whose name holds "DC", and a leaf right under the domain.
        Assert.Equal("corp.local/Domain Controllers", DirectoryHelpers.GetActiveDirectoryFolder("CN=DC1,OU=Domain Controllers,DC=corp,DC=local"))
        Assert.Equal("corp.local", DirectoryHelpers.GetActiveDirectoryFolder("CN=Sales Team,DC=corp,DC=local"))
    End Sub

    <Fact>
    Public Sub ParserTurnsRawValuesIntoDisplayValues()
        Dim sid As New SecurityIdentifier("S-1-5-21-1004336348-1177238915-682003330-512")
        Dim sidBytes(sid.BinaryLength - 1) As Byte
        sid.GetBinaryForm(sidBytes, 0)
        ' A SID in binary form comes back as its S-1-5-... string.
        Assert.Equal(sid.Value, ActiveDirectoryObjectParser.Parse(sidBytes, ActiveDirectorySyntax.Sid, True))

        Dim guid As New Guid("0bfc3a3e-2f6e-4b6d-9d5c-8c0d0b1b2a77")
        ' An Object-Guid octet string comes back as GUID text; braces and letter case are stripped
        ' before comparing, so either form passes.
        Assert.Equal(guid.ToString(), ActiveDirectoryObjectParser.Parse(guid.ToByteArray(), ActiveDirectorySyntax.OctetString, True, "Object-Guid").ToString().Trim("{"c, "}"c).ToLowerInvariant())
        ' Any other octet string becomes hyphenated hex bytes, so 1 and 171 give 01-AB.
        Assert.Equal("01-AB", ActiveDirectoryObjectParser.Parse(New Byte() {1, 171}, ActiveDirectorySyntax.OctetString, True, "other"))

        ' A negative low half carries into the high half; a file time becomes a date.
        Assert.Equal(4294967295.0, ActiveDirectoryObjectParser.Parse(New LargeInteger With {.HighPart = 0, .LowPart = -1}, ActiveDirectorySyntax.Int64, True))
        Dim fileTime As Long = New DateTime(2024, 1, 2, 3, 4, 5, DateTimeKind.Utc).ToFileTime()
        ' HighPart is the top 32 bits, which fit in Integer for a 2024 file time. LowPart is the
        ' bottom 32 bits made signed, so 2^32 is taken off when bit 31 is set. For example, bits
        ' FFFFFFFF give 4294967295 - 4294967296 = -1.
        Dim parsed As Object = ActiveDirectoryObjectParser.Parse(New LargeInteger With {.HighPart = CInt(fileTime >> 32), .LowPart = CInt(fileTime And &HFFFFFFFFL) - If((fileTime And &H80000000L) <> 0, 4294967296L, 0)}, ActiveDirectorySyntax.Int64, True)
        ' The expected value comes from FromFileTime, which gives local time, so the parser turns
        ' the UTC file time into local time.
        Assert.Equal(DateTime.FromFileTime(fileTime), parsed)
        Assert.Equal(0, ActiveDirectoryObjectParser.Parse(New LargeInteger(), ActiveDirectorySyntax.Int64, False))
    End Sub

    <Fact>
    Public Sub SettingsTableIsReadFromXml()
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".XML")
        Dim ds As New DataSet("Settings")
        Dim source As DataTable = ds.Tables.Add("tblConnectionMGRSettings")
        source.Columns.Add("Task Name")
        source.Rows.Add("Nightly")
        ds.WriteXml(file)
        Try
            Dim table As DataTable = Nothing
            ' GetDataFromXML fills table from the named table of the saved DataSet and returns
            ' True; a missing table or a missing file gives False.
            Assert.True(Common.GetDataFromXML(file, table, "tblConnectionMGRSettings"))
            Assert.Equal("Nightly", table.Rows(0)("Task Name"))
            Assert.False(Common.GetDataFromXML(file, table, "tblMissing"))
            Assert.False(Common.GetDataFromXML(file & ".none", table, "tblConnectionMGRSettings"))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub StoredProfileGivesBackItsCredential()
        ' A fresh user name on each run keeps this test clear of credentials left by earlier runs.
        Dim user As String = "profile-" & Guid.NewGuid().ToString("N") & "@corp.test"
        Dim password As String = "Secret#1"
        Assert.True(ProfileManagerBase.AddProfile(user, password))
        Try
            ' AddProfile changes the caller's password variable, yet the asserts below still get
            ' Secret#1 back from the store.
            Assert.NotEqual("Secret#1", password)
            Assert.True(ProfileManagerBase.IsProfileExists(user))
            Assert.Contains(user, ProfileManagerBase.GetProfiles())
            Dim credential = CType(ProfileManagerBase.GetNetworkCredential(user), Net.NetworkCredential)
            Assert.Equal(user, credential.UserName)
            Assert.Equal("Secret#1", credential.Password)
            Assert.Equal("Secret#1", ProfileManagerBase.GetPasswordForProfile(user))
        Finally
            ' This removes the stored generic credential named after the user, which is where the
            ' profile is kept.
            Pelvera.Windows.Management.StoredCredential.Delete(user, Pelvera.Windows.Management.StoredCredentialType.Generic)
        End Try
        Assert.False(ProfileManagerBase.IsProfileExists(user))
        ' Without a profile, GetNetworkCredential falls back to the very DefaultCredentials
        ' instance.
        Assert.Same(Net.CredentialCache.DefaultCredentials, ProfileManagerBase.GetNetworkCredential(user))
    End Sub
End Class
