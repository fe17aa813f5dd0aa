' Stand-in for the hosting API of Windows PowerShell's System.Management.Automation: PowerShell,
' PSCommand, PSCredential, Runspace, RunspaceFactory, InitialSessionState and WSManConnectionInfo,
' the members the parts call. A local runspace with the MSOnline module imported runs
' Connect-MsolService and the Get-Msol cmdlets; a remote one (WSManConnectionInfo, Exchange Online)
' signs in when it opens and runs the Exchange cmdlets. Both reach the tenant of OnlineTenant.
Imports System.Collections.ObjectModel
Imports System.Management.Automation.Runspaces
Imports System.Security

Namespace System.Management.Automation

    ''' <summary>An error of a cmdlet or of the runspace.</summary>
    Public Class RuntimeException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public NotInheritable Class PSCredential
        Public ReadOnly Property UserName As String
        Public ReadOnly Property Password As SecureString

        Public Sub New(ByVal userName As String, ByVal password As SecureString)
            Me.UserName = userName
            Me.Password = password
        End Sub

        Public Function GetNetworkCredential() As Net.NetworkCredential
            Return New Net.NetworkCredential(UserName, Password)
        End Function
    End Class

    ''' <summary>A pipeline: its commands, each with its parameters (a switch has the value True).</summary>
    Public NotInheritable Class PSCommand
        Friend ReadOnly Commands As New List(Of KeyValuePair(Of String, Dictionary(Of String, Object)))

        Public Function AddCommand(ByVal cmdlet As String) As PSCommand
            Commands.Add(New KeyValuePair(Of String, Dictionary(Of String, Object))(cmdlet, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)))
            Return Me
        End Function

        Public Function AddParameter(ByVal parameterName As String) As PSCommand
            Return AddParameter(parameterName, True)
        End Function

        Public Function AddParameter(ByVal parameterName As String, ByVal value As Object) As PSCommand
            If Commands.Count = 0 Then Throw New InvalidOperationException("A command is required to add a parameter.")
            Commands(Commands.Count - 1).Value(parameterName) = value
            Return Me
        End Function
    End Class

    Public NotInheritable Class PowerShell
        Implements IDisposable

        Public Property Commands As New PSCommand()
        Public Property Runspace As Runspace

        Private Sub New()
        End Sub

        Public Shared Function Create() As PowerShell
            Return New PowerShell()
        End Function

        ''' <summary>Runs the commands in the runspace, one after the other; the output is the last one's.</summary>
        Public Function Invoke() As Collection(Of PSObject)
            ' No runspace is an error here; Windows PowerShell runs in a default local runspace
            ' when none is set.
            If Runspace Is Nothing Then Throw New InvalidOperationException("The PowerShell object has no runspace.")
            Dim output As Collection(Of PSObject) = Nothing
            ' Each command runs alone with its own parameters, and only the last output is kept;
            ' PowerShell pipes each command's output into the next.
            For Each cmdlet In Commands.Commands
                output = Runspace.Run(cmdlet.Key, cmdlet.Value)
            Next
            ' With no commands this gives an empty collection, where PowerShell's Invoke throws
            ' because no command is given.
            Return If(output, New Collection(Of PSObject)())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Runspace = Nothing
        End Sub
    End Class
End Namespace

Namespace System.Management.Automation.Remoting
    Public Enum ProxyAccessType
        None = 0
        IEConfig = 1
        WinHttpConfig = 2
        AutoDetect = 4
        NoProxyServer = 8
    End Enum
End Namespace

Namespace System.Management.Automation.Runspaces

    Public Enum AuthenticationMechanism
        [Default] = 0
        Basic = 1
        Negotiate = 2
        NegotiateWithImplicitCredential = 3
        Credssp = 4
        Digest = 5
        Kerberos = 6
    End Enum

    Public Enum RunspaceState
        BeforeOpen = 0
        Opening = 1
        Opened = 2
        Closed = 3
        Closing = 4
        Broken = 5
    End Enum

    Public NotInheritable Class WSManConnectionInfo
        Public ReadOnly Property ConnectionUri As Uri
        Public ReadOnly Property ShellUri As String
        Public ReadOnly Property Credential As PSCredential
        ''' <summary>
        ''' Authentication, proxy, certificate-check and timeout settings are kept but never read:
        ''' Open signs in against the tenant file whatever they hold, and contacts no host.
        ''' </summary>
        Public Property AuthenticationMechanism As AuthenticationMechanism
        Public Property ProxyAccessType As Remoting.ProxyAccessType
        Public Property SkipRevocationCheck As Boolean
        Public Property SkipCACheck As Boolean
        Public Property SkipCNCheck As Boolean
        Public Property MaximumConnectionRedirectionCount As Integer
        Public Property OpenTimeout As Integer
        Public Property OperationTimeout As Integer

        Public Sub New(ByVal uri As Uri, ByVal shellUri As String, ByVal credential As PSCredential)
            ConnectionUri = uri
            Me.ShellUri = shellUri
            Me.Credential = credential
        End Sub
    End Class

    Public NotInheritable Class InitialSessionState
        Friend ReadOnly Modules As New List(Of String)

        Public Shared Function CreateDefault() As InitialSessionState
            Return New InitialSessionState()
        End Function

        Public Sub ImportPSModule(ByVal name As String())
            Modules.AddRange(name)
        End Sub
    End Class

    Public NotInheritable Class RunspaceFactory
        Public Shared Function CreateRunspace(ByVal connectionInfo As WSManConnectionInfo) As Runspace
            Return New Runspace(connectionInfo, Nothing)
        End Function

        Public Shared Function CreateRunspace(ByVal initialSessionState As InitialSessionState) As Runspace
            Return New Runspace(Nothing, initialSessionState)
        End Function
    End Class

    Public NotInheritable Class Runspace
        Implements IDisposable

        Private ReadOnly m_Remote As WSManConnectionInfo
        Private ReadOnly m_Session As InitialSessionState
        ''' <summary>The tenant signed in to: on Open (remote) or by Connect-MsolService (local).</summary>
        Private m_Tenant As OnlineTenant

        Public ReadOnly Property State As RunspaceState = RunspaceState.BeforeOpen

        Friend Sub New(ByVal remote As WSManConnectionInfo, ByVal session As InitialSessionState)
            m_Remote = remote
            m_Session = session
        End Sub

        Public Sub Open()
            If State <> RunspaceState.BeforeOpen Then Throw New InvalidOperationException("The runspace state is not valid for this operation: " & State.ToString())
            If m_Remote IsNot Nothing Then
                Try
                    m_Tenant = OnlineTenant.SignIn(m_Remote.Credential)
                Catch ex As RuntimeException
                    _State = RunspaceState.Broken
                    ' Windows PowerShell reports a failed remote open as
                    ' PSRemotingTransportException; here it is a RuntimeException carrying the
                    ' sign-in message.
                    Throw New RuntimeException("Connecting to remote server " & m_Remote.ConnectionUri.Host & " failed with the following error message : " & ex.Message)
                End Try
            End If
            _State = RunspaceState.Opened
        End Sub

        Public Sub Close()
            _State = RunspaceState.Closed
            m_Tenant = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>Runs one cmdlet: an MSOnline one here when the module is imported, an Exchange one in a remote runspace.</summary>
        Friend Function Run(ByVal cmdlet As String, ByVal parameters As Dictionary(Of String, Object)) As Collection(Of PSObject)
            If State <> RunspaceState.Opened Then Throw New InvalidOperationException("The runspace is not opened: " & State.ToString())
            Dim service As String = OnlineTenant.ServiceOf(cmdlet)
            Dim available As Boolean
            If m_Remote IsNot Nothing Then
                available = service = OnlineTenant.ExchangeOnline
            Else
                ' A local runspace here knows only the MSOnline cmdlets, and only once the module
                ' is imported; built-in cmdlets such as Get-Command are not recognized.
                available = service = OnlineTenant.MSOnline AndAlso m_Session.Modules.Contains(OnlineTenant.MSOnline, StringComparer.OrdinalIgnoreCase)
            End If
            If Not available Then Throw New RuntimeException("The term '" & cmdlet & "' is not recognized as the name of a cmdlet, function, script file, or operable program.")
            If String.Equals(cmdlet, "Connect-MsolService", StringComparison.OrdinalIgnoreCase) Then
                OnlineTenant.CheckParameters(cmdlet, parameters)
                m_Tenant = OnlineTenant.SignIn(TryCast(parameters("Credential"), PSCredential))
                Return New Collection(Of PSObject)()
            End If
            If m_Tenant Is Nothing Then Throw New RuntimeException("You must call the Connect-MsolService cmdlet before calling any other cmdlets.")
            Return m_Tenant.Run(cmdlet, parameters)
        End Function
    End Class
End Namespace
