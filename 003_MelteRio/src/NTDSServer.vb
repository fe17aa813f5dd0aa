' Declares an empty public class and gives it a fixed COM programmatic identifier.
Imports System.Runtime.InteropServices

<ProgId("NTDSServer_NET.NTDSServer")> _
Public Class NTDSServer

End Class
