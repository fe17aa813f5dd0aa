' Stand-in for the WbemScripting COM library (Microsoft WMI Scripting): SWbemLocator (ProgId
' "WbemScripting.SWbemLocator", so CreateObject finds it), SWbemServices, SWbemSecurity,
' SWbemObjectSet and the instances of the WMI classes the parts query, with the properties they
' read. Answers come from this machine (LocalWmi).
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices

Namespace WbemScripting

    <ProgId("WbemScripting.SWbemLocator")>
    Public Class SWbemLocator
        ''' <summary>A connection to WMI on this machine; another host raises "RPC server unavailable".</summary>
        Public Function ConnectServer(Optional strServer As String = "", Optional strNamespace As String = "",
                                      Optional strUser As String = "", Optional strPassword As String = "") As SWbemServices
            LocalWmi.Connect(strServer, strNamespace, strUser)
            Return New SWbemServices()
        End Function
    End Class

    Public Class SWbemServices
        Private ReadOnly mSecurity As New SWbemSecurity()

        Public ReadOnly Property Security_ As SWbemSecurity
            Get
                Return mSecurity
            End Get
        End Property

        Public Function ExecQuery(strQuery As String) As SWbemObjectSet
            Return New SWbemObjectSet(LocalWmi.Query(strQuery))
        End Function
    End Class

    Public Class SWbemSecurity
        ''' <summary>
        ''' Setting this level changes nothing here; in WMI it governs how the connection
        ''' impersonates the caller.
        ''' </summary>
        Public Property ImpersonationLevel As Integer = 3
    End Class

    Public Class SWbemObjectSet
        Implements IEnumerable

        Private ReadOnly mItems As List(Of Object)

        Friend Sub New(items As List(Of Object))
            mItems = items
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    ''' <summary>This machine's operating system; no service pack (CSDVersion is null).</summary>
    Public Class Win32_OperatingSystem
        ''' <summary>
        ''' Caption here is the Linux PRETTY_NAME or the .NET OS version string, not the Windows
        ''' edition name that WMI reports.
        ''' </summary>
        Public ReadOnly Property Caption As String
            Get
                Try
                    For Each line As String In File.ReadAllLines("/etc/os-release")
                        If line.StartsWith("PRETTY_NAME=") Then Return line.Substring(12).Trim(""""c)
                    Next
                Catch ex As IOException
                End Try
                Return Environment.OSVersion.VersionString
            End Get
        End Property

        Public ReadOnly Property Version As String
            Get
                Return Environment.OSVersion.Version.ToString()
            End Get
        End Property

        Public ReadOnly Property CSDVersion As Object
            Get
                Return DBNull.Value
            End Get
        End Property

        Public ReadOnly Property OSLanguage As Integer
            Get
                Return Globalization.CultureInfo.InstalledUICulture.LCID
            End Get
        End Property

        ''' <summary>
        ''' Service pack numbers are fixed at 0 here, whereas WMI reports those of the installed
        ''' system.
        ''' </summary>
        Public ReadOnly Property ServicePackMajorVersion As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property ServicePackMinorVersion As Integer
            Get
                Return 0
            End Get
        End Property
    End Class

    ''' <summary>This machine's time zone, in WMI's signs: Bias = offset from UTC in minutes.</summary>
    Public Class Win32_TimeZone
        Public ReadOnly Property Bias As Integer
            Get
                Return CInt(TimeZoneInfo.Local.BaseUtcOffset.TotalMinutes)
            End Get
        End Property

        Public ReadOnly Property DaylightBias As Integer
            Get
                Dim rule As TimeZoneInfo.AdjustmentRule = CurrentRule()
                Return If(rule Is Nothing, 0, CInt(rule.DaylightDelta.TotalMinutes))
            End Get
        End Property

        ''' <summary>The week (1-5) or day the daylight time starts; 0 without daylight time.</summary>
        Public ReadOnly Property DaylightDay As Integer
            Get
                Dim rule As TimeZoneInfo.AdjustmentRule = CurrentRule()
                If rule Is Nothing Then Return 0
                Dim start As TimeZoneInfo.TransitionTime = rule.DaylightTransitionStart
                Return If(start.IsFixedDateRule, start.Day, start.Week)
            End Get
        End Property

        Private Shared Function CurrentRule() As TimeZoneInfo.AdjustmentRule
            Dim today As Date = Date.Today
            For Each r As TimeZoneInfo.AdjustmentRule In TimeZoneInfo.Local.GetAdjustmentRules()
                If r.DateStart <= today AndAlso r.DateEnd >= today AndAlso r.DaylightDelta <> TimeSpan.Zero Then Return r
            Next
            Return Nothing
        End Function
    End Class

    Public Class Win32_NetworkAdapterConfiguration
        Private ReadOnly mAddresses As String()

        Friend Sub New(addresses As String())
            mAddresses = addresses
        End Sub

        Public ReadOnly Property IPAddress As String()
            Get
                Return mAddresses
            End Get
        End Property
    End Class

    ''' <summary>One ICMP echo: StatusCode 0 replied, 11010 timed out ...; null when the name does not resolve.</summary>
    Public Class Win32_PingStatus
        Private ReadOnly mStatus As Object

        Friend Sub New(address As String)
            Try
                Using p As New Ping()
                    mStatus = CInt(p.Send(address, 1000).Status)
                End Using
            Catch ex As Exception
                mStatus = DBNull.Value
            End Try
        End Sub

        Public ReadOnly Property StatusCode As Object
            Get
                Return mStatus
            End Get
        End Property
    End Class

End Namespace
