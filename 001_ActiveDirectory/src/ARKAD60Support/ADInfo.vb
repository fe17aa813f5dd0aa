' ARKAD60Support.ADInfo: the project's own directory component that DirectoryHelpers creates
' late-bound (CreateObject("ARKAD60Support.ADInfo")), written over the System.DirectoryServices
' stand-in: sessions to hosts (a bind with the credentials, kept for later calls to that host),
' a host's operating system version, and a domain's domain controllers written to a report
' database's tblDCList. Results and failures come back as Win32 error codes where the callers
' expect them.
Imports System.DirectoryServices
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices

Namespace ARKAD60Support

    <ProgId("ARKAD60Support.ADInfo")>
    Public Class ADInfo
        Private Const ErrorNotConnected As Integer = 2250
        Private Shared ReadOnly Sessions As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)

        Public Property ClientWindowHandle As Integer
        Public Property ErrorLogFileName As String

        ''' <summary>Binds to the host with the credentials; 0, or the Win32 error code of the failure.</summary>
        Public Function EstablishSession(strHostName As String, strUserName As String, strPassword As String) As Integer
            Try
                Using root As New DirectoryEntry("LDAP://" & strHostName & "/RootDSE", strUserName, strPassword)
                    root.RefreshCache()
                End Using
                SyncLock Sessions
                    Sessions(strHostName) = New String() {strUserName, strPassword}
                End SyncLock
                Return 0
            Catch ex As COMException
                Log("EstablishSession", strHostName & ": " & ex.Message)
                Return ex.ErrorCode And &HFFFF
            End Try
        End Function

        ''' <summary>Forgets the session; 0, or ERROR_NOT_CONNECTED when there was none.</summary>
        Public Function RemoveSession(strHostName As String) As Integer
            SyncLock Sessions
                Return If(Sessions.Remove(strHostName), 0, ErrorNotConnected)
            End SyncLock
        End Function

        ''' <summary>
        ''' The major operating system version of a domain controller host, from its computer object
        ''' (operatingSystemVersion "10.0 (17763)" gives 10), read with the host's session
        ''' credentials; 0 when the directory records none.
        ''' </summary>
        Public Function GetOSVersion(strHostName As String) As Integer
            Dim session As String() = Nothing
            SyncLock Sessions
                Sessions.TryGetValue(strHostName, session)
            End SyncLock
            Dim user As String = If(session Is Nothing, Nothing, session(0))
            Dim password As String = If(session Is Nothing, Nothing, session(1))
            Try
                Dim dnsHostName As String, domainDn As String
                Using root As New DirectoryEntry("LDAP://" & strHostName & "/RootDSE", user, password)
                    dnsHostName = CStr(root.Properties("dnsHostName").Value)
                    domainDn = CStr(root.Properties("defaultNamingContext").Value)
                End Using
                Using domain As New DirectoryEntry("LDAP://" & strHostName & "/" & domainDn, user, password)
                    Using searcher As New DirectorySearcher(domain)
                        searcher.Filter = "(&(objectCategory=computer)(dNSHostName=" & dnsHostName & "))"
                        searcher.PropertiesToLoad.Add("operatingSystemVersion")
                        Dim found As SearchResult = searcher.FindOne()
                        If found Is Nothing OrElse found.Properties("operatingSystemVersion").Count = 0 Then Return 0
                        Dim version As String = CStr(found.Properties("operatingSystemVersion")(0))
                        Return CInt(Val(version.Split("."c)(0)))
                    End Using
                End Using
            Catch ex As COMException
                Log("GetOSVersion", strHostName & ": " & ex.Message)
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Writes the domain controllers of the domain into tblDCList of the report database
        ''' ([Domain Name] as given, [DC Name] the DC's DNS host name, [DC Type] "DC"), replacing the
        ''' domain's earlier rows. The DCs are the hosts the domain's DNS name resolves to whose RootDSE
        ''' says they serve that domain. Raises an error when none is found; with a report ID the
        ''' error is also written to tblError.
        ''' </summary>
        Public Sub EnumAllDomainControllersInDomain(strDomainName As String, strReportDBName As String, Optional strReportID As String = "")
            Try
                Dim controllers As New List(Of String)
                For Each address As IPAddress In Dns.GetHostAddresses(strDomainName)
                    Try
                        Using root As New DirectoryEntry("LDAP://" & address.ToString() & "/RootDSE")
                            Dim served As String = Nothing
                            Global.ActiveDirectory.DirectoryHelpers.GetDomainDNSNameFromDN(CStr(root.Properties("defaultNamingContext").Value), served)
                            Dim host As String = CStr(root.Properties("dnsHostName").Value)
                            If String.Equals(served, strDomainName, StringComparison.OrdinalIgnoreCase) AndAlso
                               Not controllers.Contains(host, StringComparer.OrdinalIgnoreCase) Then controllers.Add(host)
                        End Using
                    Catch ex As COMException
                        Log("EnumAllDomainControllersInDomain", address.ToString() & ": " & ex.Message)
                    End Try
                Next
                If controllers.Count = 0 Then
                    Throw New COMException("The specified domain either does not exist or could not be contacted. (" & strDomainName & ")", &H8007054B)
                End If

                Using cn As New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strReportDBName)
                    cn.Open()
                    Dim cmdDelete As New OleDb.OleDbCommand("DELETE FROM [tblDCList] WHERE [Domain Name] = ?", cn)
                    cmdDelete.Parameters.AddWithValue("?", strDomainName)
                    cmdDelete.ExecuteNonQuery()
                    For Each host As String In controllers
                        Dim cmdInsert As New OleDb.OleDbCommand("INSERT INTO [tblDCList] ([Domain Name], [DC Name], [DC Type]) VALUES (?, ?, 'DC')", cn)
                        cmdInsert.Parameters.AddWithValue("?", strDomainName)
                        cmdInsert.Parameters.AddWithValue("?", host)
                        cmdInsert.ExecuteNonQuery()
                    Next
                End Using
            Catch ex As Exception
                Log("EnumAllDomainControllersInDomain", strDomainName & ": " & ex.Message)
                If Not String.IsNullOrEmpty(strReportID) Then
                    Global.ActiveDirectory.DirectoryHelpers.SetErrorInfo(strReportDBName, strDomainName, strDomainName, strReportID,
                        "Domain controllers of " & strDomainName, Err.Number, ex.Message, "ADInfo", "EnumAllDomainControllersInDomain")
                End If
                Throw
            End Try
        End Sub

        Private Sub Log(functionName As String, message As String)
            If String.IsNullOrEmpty(ErrorLogFileName) Then Return
            Try
                File.AppendAllText(ErrorLogFileName, Now.ToString("yyyy-MM-dd HH:mm:ss") & " ARKAD60Support.ADInfo." & functionName & ": " & message & Environment.NewLine)
            Catch ex As IOException
            End Try
        End Sub
    End Class

End Namespace
