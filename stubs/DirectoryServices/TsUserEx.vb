' Stand-in for the Terminal Services ADSI extension (tsuserex.dll) on the LDAP provider's objects:
' IADsTSUserEx over the userParameters attribute, where Terminal Services keeps a user's settings
' (MS-TSTS 2.3.1): 96 reserved bytes, the signature "P", the number of properties, then for each
' the lengths, the name (UTF-16) and the value (its bytes as hexadecimal digits: numbers as
' 32-bit little-endian, times in milliseconds, texts ASCII with a terminating zero). The
' directory gives those bytes as UTF-16 text. A user without settings gets the defaults: logon
' allowed, remote control with the user's permission, no time limits, client drives and printers
' connected.
Imports System.DirectoryServices
Imports System.Text

Namespace ActiveDs

    Partial Public Class AdsObject
        Implements TSUSEREXLib.IADsTSUserEx

        ' bits of CtxCfgFlags1
        Private Const LOGON_DISABLED As Integer = &H10000
        Private Const RECONNECT_SAME As Integer = &H20000
        Private Const RESET_BROKEN As Integer = &H40000
        Private Const AUTO_CLIENT_DRIVES As Integer = &H8000
        Private Const AUTO_CLIENT_LPTS As Integer = &H4000
        Private Const FORCE_CLIENT_LPT_DEF As Integer = &H2000

        Private mTsSettings As Dictionary(Of String, Byte())

        ''' <summary>The properties in userParameters by name, each value as its bytes.</summary>
        Private Function TsSettings() As Dictionary(Of String, Byte())
            If mTsSettings IsNot Nothing Then Return mTsSettings
            mTsSettings = New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
            Dim values As List(Of Object) = mEntry.Values("userParameters", LargeIntegerForm.AsLargeInteger)
            If values.Count = 0 Then Return mTsSettings
            Dim blob As Byte() = Encoding.Unicode.GetBytes(CStr(values(0)))
            If blob.Length < 100 OrElse BitConverter.ToUInt16(blob, 96) <> AscW("P"c) Then Return mTsSettings
            Dim pos As Integer = 100
            For i As Integer = 1 To BitConverter.ToUInt16(blob, 98)
                Dim nameLength As Integer = BitConverter.ToUInt16(blob, pos)
                Dim valueLength As Integer = BitConverter.ToUInt16(blob, pos + 2)
                Dim hex As String = Encoding.ASCII.GetString(blob, pos + 6 + nameLength, valueLength)
                Dim value(hex.Length \ 2 - 1) As Byte
                For b As Integer = 0 To value.Length - 1
                    value(b) = Convert.ToByte(hex.Substring(2 * b, 2), 16)
                Next
                mTsSettings(Encoding.Unicode.GetString(blob, pos + 6, nameLength)) = value
                pos += 6 + nameLength + valueLength
            Next
            Return mTsSettings
        End Function

        Private Function TsNumber(name As String, defaultValue As Integer) As Integer
            Dim value As Byte() = Nothing
            If Not TsSettings().TryGetValue(name, value) Then Return defaultValue
            Return BitConverter.ToInt32(value, 0)
        End Function

        Private Function TsText(name As String) As String
            Dim value As Byte() = Nothing
            If Not TsSettings().TryGetValue(name, value) Then Return ""
            Return Encoding.ASCII.GetString(value).TrimEnd(ChrW(0))
        End Function

        Private Function TsFlag(mask As Integer) As Integer
            Return If((TsNumber("CtxCfgFlags1", AUTO_CLIENT_DRIVES Or AUTO_CLIENT_LPTS Or FORCE_CLIENT_LPT_DEF) And mask) <> 0, 1, 0)
        End Function

        Public ReadOnly Property TerminalServicesProfilePath As String Implements TSUSEREXLib.IADsTSUserEx.TerminalServicesProfilePath
            Get
                Return TsText("CtxWFProfilePath")
            End Get
        End Property

        Public ReadOnly Property TerminalServicesHomeDirectory As String Implements TSUSEREXLib.IADsTSUserEx.TerminalServicesHomeDirectory
            Get
                Return TsText("CtxWFHomeDir")
            End Get
        End Property

        Public ReadOnly Property TerminalServicesHomeDrive As String Implements TSUSEREXLib.IADsTSUserEx.TerminalServicesHomeDrive
            Get
                Return TsText("CtxWFHomeDirDrive")
            End Get
        End Property

        Public ReadOnly Property TerminalServicesInitialProgram As String Implements TSUSEREXLib.IADsTSUserEx.TerminalServicesInitialProgram
            Get
                Return TsText("CtxInitialProgram")
            End Get
        End Property

        Public ReadOnly Property TerminalServicesWorkDirectory As String Implements TSUSEREXLib.IADsTSUserEx.TerminalServicesWorkDirectory
            Get
                Return TsText("CtxWorkDirectory")
            End Get
        End Property

        ''' <summary>1 when the user may log on to a terminal server.</summary>
        Public ReadOnly Property AllowLogon As Integer Implements TSUSEREXLib.IADsTSUserEx.AllowLogon
            Get
                Return 1 - TsFlag(LOGON_DISABLED)
            End Get
        End Property

        ''' <summary>0 disabled, 1 control with permission, 2 control, 3 view with permission, 4 view.</summary>
        Public ReadOnly Property EnableRemoteControl As Integer Implements TSUSEREXLib.IADsTSUserEx.EnableRemoteControl
            Get
                Return TsNumber("CtxShadow", 1)
            End Get
        End Property

        ''' <summary>Minutes; 0 is no limit.</summary>
        Public ReadOnly Property MaxDisconnectionTime As Integer Implements TSUSEREXLib.IADsTSUserEx.MaxDisconnectionTime
            Get
                Return TsNumber("CtxMaxDisconnectionTime", 0) \ 60000
            End Get
        End Property

        Public ReadOnly Property MaxConnectionTime As Integer Implements TSUSEREXLib.IADsTSUserEx.MaxConnectionTime
            Get
                Return TsNumber("CtxMaxConnectionTime", 0) \ 60000
            End Get
        End Property

        Public ReadOnly Property MaxIdleTime As Integer Implements TSUSEREXLib.IADsTSUserEx.MaxIdleTime
            Get
                Return TsNumber("CtxMaxIdleTime", 0) \ 60000
            End Get
        End Property

        ''' <summary>0 disconnects the session, 1 ends it.</summary>
        Public ReadOnly Property BrokenConnectionAction As Integer Implements TSUSEREXLib.IADsTSUserEx.BrokenConnectionAction
            Get
                Return TsFlag(RESET_BROKEN)
            End Get
        End Property

        ''' <summary>0 from any client, 1 from the originating client only.</summary>
        Public ReadOnly Property ReconnectionAction As Integer Implements TSUSEREXLib.IADsTSUserEx.ReconnectionAction
            Get
                Return TsFlag(RECONNECT_SAME)
            End Get
        End Property

        Public ReadOnly Property ConnectClientDrivesAtLogon As Integer Implements TSUSEREXLib.IADsTSUserEx.ConnectClientDrivesAtLogon
            Get
                Return TsFlag(AUTO_CLIENT_DRIVES)
            End Get
        End Property

        Public ReadOnly Property ConnectClientPrintersAtLogon As Integer Implements TSUSEREXLib.IADsTSUserEx.ConnectClientPrintersAtLogon
            Get
                Return TsFlag(AUTO_CLIENT_LPTS)
            End Get
        End Property

        Public ReadOnly Property DefaultToMainPrinter As Integer Implements TSUSEREXLib.IADsTSUserEx.DefaultToMainPrinter
            Get
                Return TsFlag(FORCE_CLIENT_LPT_DEF)
            End Get
        End Property
    End Class

End Namespace
