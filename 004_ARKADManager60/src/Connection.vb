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
''' </summary>
<ProgIdAttribute("Connection_NET.Connection")> _
Public Class Connection
End Class
