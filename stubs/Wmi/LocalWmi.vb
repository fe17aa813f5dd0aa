' Stand-in for the WMI service of this machine (root\cimv2): answers the WQL queries the parts run
' ("SELECT * FROM <class> [WHERE <property> = <value>]") for Win32_OperatingSystem,
' Win32_TimeZone, Win32_NetworkAdapterConfiguration and Win32_PingStatus from the local machine.
' Used by the WbemScripting and System.Management stand-ins; other hosts are out of reach.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Friend NotInheritable Class LocalWmi
    Public Const RpcServerUnavailable As Integer = &H800706BA
    Public Const LocalCredentials As Integer = &H80041064
    Public Const InvalidNamespace As Integer = &H8004100E
    Public Const InvalidClass As Integer = &H80041010
    Public Const InvalidQuery As Integer = &H80041017

    ''' <summary>This machine by name, "." or one of its addresses (names resolved).</summary>
    Public Shared Function IsLocal(host As String) As Boolean
        If String.IsNullOrEmpty(host) OrElse host = "." Then Return True
        If String.Equals(host, "localhost", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(host, Environment.MachineName, StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(host, Dns.GetHostName(), StringComparison.OrdinalIgnoreCase) Then Return True
        Dim addresses As IPAddress()
        Try
            addresses = Dns.GetHostAddresses(host)
        Catch ex As Exception
            Return False
        End Try
        Dim own As New List(Of IPAddress)
        For Each ni As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            For Each u As UnicastIPAddressInformation In ni.GetIPProperties().UnicastAddresses
                own.Add(u.Address)
            Next
        Next
        For Each a As IPAddress In addresses
            If IPAddress.IsLoopback(a) OrElse own.Contains(a) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Checks the host and namespace as a connection to WMI does.</summary>
    Public Shared Sub Connect(host As String, ns As String, user As String)
        ' Any host other than this machine fails here with RPC server unavailable, whereas real
        ' WMI can connect to remote machines.
        If Not IsLocal(host) Then Throw New COMException("The RPC server is unavailable. (" & host & ")", RpcServerUnavailable)
        If Not String.IsNullOrEmpty(user) Then Throw New COMException("User credentials cannot be used for local connections", LocalCredentials)
        Dim name As String = If(ns, "").Trim("\"c, "/"c).Replace("/", "\")
        ' Only root\cimv2 or an empty namespace passes here; real WMI serves other namespaces too.
        If name.Length > 0 AndAlso Not String.Equals(name, "root\cimv2", StringComparison.OrdinalIgnoreCase) Then
            Throw New COMException("Invalid namespace " & ns, InvalidNamespace)
        End If
    End Sub

    Public Shared Function Query(wql As String) As List(Of Object)
        ' Real WQL also accepts property lists and AND/OR. Here WHERE is ignored except as the
        ' ping target, whatever property it names.
        Dim m As Match = Regex.Match(wql, "^\s*select\s+\*\s+from\s+(\w+)(?:\s+where\s+(\w+)\s*=\s*(.+?))?\s*$", RegexOptions.IgnoreCase)
        If Not m.Success Then Throw New COMException("Invalid query", InvalidQuery)
        Dim value As String = m.Groups(3).Value.Trim().Trim("'"c, """"c)
        Dim rows As New List(Of Object)
        Select Case m.Groups(1).Value.ToLowerInvariant()
            Case "win32_operatingsystem"
                rows.Add(New WbemScripting.Win32_OperatingSystem())
            Case "win32_timezone"
                rows.Add(New WbemScripting.Win32_TimeZone())
            Case "win32_networkadapterconfiguration"
                For Each ni As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                    If ni.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
                    Dim ips As New List(Of String)
                    For Each u As UnicastIPAddressInformation In ni.GetIPProperties().UnicastAddresses
                        ips.Add(u.Address.ToString())
                    Next
                    If ips.Count > 0 Then rows.Add(New WbemScripting.Win32_NetworkAdapterConfiguration(ips.ToArray()))
                Next
            Case "win32_pingstatus"
                rows.Add(New WbemScripting.Win32_PingStatus(value))
            Case Else
                Throw New COMException("Invalid class " & m.Groups(1).Value, InvalidClass)
        End Select
        Return rows
    End Function
End Class
