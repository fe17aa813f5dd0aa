' Declares an empty public class and gives it a fixed COM programmatic identifier.
Imports System.Runtime.InteropServices

<ProgId("NTDSSite_NET.NTDSSite")> _
Public Class NTDSSite

End Class
