Option Compare Text

Imports System
Imports System.DirectoryServices

Imports Microsoft.Win32
Imports System.Runtime.InteropServices

Imports Microsoft.VisualBasic

Imports ADMS

Imports COM = ARKADManager60.Connection


''' <summary>
''' COM clients create this class using this ProgID.
''' The reports of the replication connections between the domain controllers (nTDSConnection).
''' </summary>
<ProgIdAttribute("Connection_NET.Connection")> _
Public Class Connection
    Inherits ADObjectInfoBase

    Public Sub New()
        MyBase.New("(objectClass=nTDSConnection)", CONFIGURATION_PARTITION, "CN=Sites",
                   "From server", "fromServer", "Enabled", "enabledConnection", "Transport", "transportType", "Options", "options")
    End Sub
End Class
