' Stand-in for the MSOnline module's Microsoft.Online.Administration types that
' Common.GetAdministrationResource reads.
Namespace Microsoft.Online.Administration

    Public Class ServiceInformation
        Public Property ServiceInstance As String
    End Class

    Public Class ServiceInstanceInformation
        Public Property ServiceInstance As String
    End Class

    Public Class AuthorizedService
        Public Property Name As String

        Public Shared Operator &(ByVal service As AuthorizedService, ByVal text As String) As String
            Return service.Name & text
        End Operator
    End Class
End Namespace
