' Stand-in for the GPMC COM library (gpmgmt.dll): GPM (ProgId "GPMgmt.GPM"), GPMConstants,
' GPMSearchCriteria, GPMDomain and GPMSitesContainer with the members the parts call. A domain
' or sites container is handed out only after the domain controller's RootDSE (over LDAP)
' confirms the domain and forest names, as GPMC checks them when it binds.
Imports System.DirectoryServices
Imports System.Runtime.InteropServices

Namespace GPMgmt

    <ProgId("GPMgmt.GPM")>
    Public Class GPM
        Private Const NoSuchDomain As Integer = &H8007054B

        ''' <summary>The domain, checked against the DC named (or, with none, a DC the domain name resolves to).</summary>
        Public Function GetDomain(bstrDomain As String, bstrDomainController As String, lDCFlags As Integer) As GPMDomain
            Dim names As RootNames = Check(bstrDomain, bstrDomainController)
            If Not String.Equals(names.Domain, bstrDomain, StringComparison.OrdinalIgnoreCase) Then
                Throw New COMException("The specified domain either does not exist or could not be contacted. (" & bstrDomain & ")", NoSuchDomain)
            End If
            Return New GPMDomain()
        End Function

        ''' <summary>The sites container of the forest, checked against the DC's forest and domain names.</summary>
        Public Function GetSitesContainer(bstrForest As String, bstrDomain As String, bstrDomainController As String, lDCFlags As Integer) As GPMSitesContainer
            Dim names As RootNames = Check(If(String.IsNullOrEmpty(bstrDomain), bstrForest, bstrDomain), bstrDomainController)
            If Not String.Equals(names.Forest, bstrForest, StringComparison.OrdinalIgnoreCase) OrElse
               (Not String.IsNullOrEmpty(bstrDomain) AndAlso Not String.Equals(names.Domain, bstrDomain, StringComparison.OrdinalIgnoreCase)) Then
                Throw New COMException("The specified domain either does not exist or could not be contacted. (" & bstrForest & ")", NoSuchDomain)
            End If
            Return New GPMSitesContainer()
        End Function

        Public Function GetConstants() As GPMConstants
            Return New GPMConstants()
        End Function

        Public Function CreateSearchCriteria() As GPMSearchCriteria
            Return New GPMSearchCriteria()
        End Function

        Private Structure RootNames
            Public Domain As String
            Public Forest As String
        End Structure

        ''' <summary>The DNS names of the domain and forest the DC serves, from its RootDSE.</summary>
        Private Shared Function Check(domain As String, dc As String) As RootNames
            Dim server As String = If(String.IsNullOrEmpty(dc), domain, dc)
            Try
                Using root As New DirectoryEntry("LDAP://" & server & "/RootDSE")
                    Dim names As New RootNames
                    names.Domain = DnsName(CStr(root.Properties("defaultNamingContext").Value))
                    names.Forest = DnsName(CStr(root.Properties("rootDomainNamingContext").Value))
                    Return names
                End Using
            Catch ex As COMException
                Throw New COMException("The specified domain either does not exist or could not be contacted. (" & server & ")", NoSuchDomain)
            End Try
        End Function

        Private Shared Function DnsName(dn As String) As String
            Dim parts As New List(Of String)
            For Each rdn As String In If(dn, "").Split(","c)
                If rdn.Trim().StartsWith("DC=", StringComparison.OrdinalIgnoreCase) Then parts.Add(rdn.Trim().Substring(3))
            Next
            Return String.Join(".", parts)
        End Function
    End Class

    ''' <summary>The GPMC enumeration values (GPMSearchProperty, GPMSearchOperation) the parts read.</summary>
    Public Class GPMConstants
        Public ReadOnly Property SearchPropertyGPODisplayName As Integer
            Get
                Return 2
            End Get
        End Property

        Public ReadOnly Property SearchPropertyGPOWMIFilter As Integer
            Get
                Return 3
            End Get
        End Property

        Public ReadOnly Property SearchPropertyGPOID As Integer
            Get
                Return 4
            End Get
        End Property

        Public ReadOnly Property SearchPropertySOMLinks As Integer
            Get
                Return 7
            End Get
        End Property

        Public ReadOnly Property SearchOpEquals As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property SearchOpContains As Integer
            Get
                Return 1
            End Get
        End Property

        Public ReadOnly Property SearchOpNotContains As Integer
            Get
                Return 2
            End Get
        End Property

        Public ReadOnly Property SearchOpNotEquals As Integer
            Get
                Return 3
            End Get
        End Property
    End Class

    Public Class GPMSearchCriteria
        Implements GPMGMTLib.GPMSearchCriteria

        Private ReadOnly mCriteria As New List(Of Object())

        Public Sub Add(searchProperty As Object, searchOperation As Object, value As Object) Implements GPMGMTLib.GPMSearchCriteria.Add
            mCriteria.Add(New Object() {searchProperty, searchOperation, value})
        End Sub
    End Class

    Public Class GPMDomain
    End Class

    Public Class GPMSitesContainer
    End Class

End Namespace
