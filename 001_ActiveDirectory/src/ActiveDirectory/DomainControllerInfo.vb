' Holds a domain controller's name together with its FSMO role flags.
Imports System
Namespace ActiveDirectory
Friend Class DomainControllerInfo
    Public Property DCName As String = String.Empty
    Public Property FSMORoleFlags As Int32 = 0


End Class

End Namespace
