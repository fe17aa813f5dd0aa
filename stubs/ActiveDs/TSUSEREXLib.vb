' Stand-in for the Terminal Services ADSI extension's type library (tsuserex.dll, TSUSEREXLib):
' the user settings that TerminalServices (003) reads from a user object's native ADSI object.
Namespace TSUSEREXLib

    Public Interface IADsTSUserEx
        ReadOnly Property TerminalServicesProfilePath As String
        ReadOnly Property TerminalServicesHomeDirectory As String
        ReadOnly Property TerminalServicesHomeDrive As String
        ReadOnly Property AllowLogon As Integer
        ReadOnly Property EnableRemoteControl As Integer
        ReadOnly Property MaxDisconnectionTime As Integer
        ReadOnly Property MaxConnectionTime As Integer
        ReadOnly Property MaxIdleTime As Integer
        ReadOnly Property BrokenConnectionAction As Integer
        ReadOnly Property ReconnectionAction As Integer
        ReadOnly Property TerminalServicesInitialProgram As String
        ReadOnly Property TerminalServicesWorkDirectory As String
        ReadOnly Property ConnectClientDrivesAtLogon As Integer
        ReadOnly Property ConnectClientPrintersAtLogon As Integer
        ReadOnly Property DefaultToMainPrinter As Integer
    End Interface
End Namespace
