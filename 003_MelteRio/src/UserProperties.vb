Imports Newtonsoft.Json

''' <summary>
''' Class for the User Property Object
''' </summary>
''' <remarks></remarks>
Public Class UserProperties
#Region "User"

    'Generated with http://json2csharp.com/#  
    ''' <summary>
    ''' Class for a single entry of user information
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PropertyBag
        Public Property id As String
        Public Property deletedDateTime As String
        Public Property accountEnabled As String
        Public Property ageGroup As String
        Public Property city As String
        ''' <summary>
        ''' With no element type given, each item stays an untyped JSON token.
        ''' </summary>
        Public Property businessPhones As List(Of Object)
        Public Property displayName As String
        Public Property givenName As String
        Public Property jobTitle As String
        Public Property mail As String
        Public Property mobilePhone As String
        Public Property officeLocation As String
        Public Property preferredLanguage As String
        Public Property surname As String
        Public Property userPrincipalName As String
        Public Property createdDateTime As String
        Public Property companyName As String
        Public Property country As String
        Public Property department As String
        Public Property employeeId As String
        Public Property mailNickname As String
        Public Property onPremisesDomainName As String
        Public Property onPremisesLastSyncDateTime As String
        Public Property onPremisesUserPrincipalName As String
        Public Property postalCode As String
        Public Property preferredDataLocation As String
        Public Property refreshTokensValidFromDateTime As String
        Public Property state As String
        Public Property streetAddress As String
        Public Property usageLocation As String
        Public Property userType As String
        Public Property assignedLicenses As List(Of Object)
    End Class

    ''' <summary>
    ''' Class for the JSON response from the Graph
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RootObject
        ''' <summary>
        ''' Property names follow the JSON keys, which is how Newtonsoft binds them; renaming one
        ''' without a JsonProperty attribute leaves it Nothing. This list is Nothing if the reply
        ''' has no "value" key.
        ''' </summary>
        Public Property value As List(Of PropertyBag)
        <JsonProperty("@odata.nextLink")>
        Public Property nextPage As String
    End Class
#End Region

#Region "Admin Roles"
    ''' <summary>
    ''' Class for a single entry of a role object
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RolePropertyBag
        Public Property id As String
        Public Property name As String
    End Class

    ''' <summary>
    ''' Class for the JSON response from the Graph
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RoleRootObject
        Public Property value As List(Of RolePropertyBag)
        ''' <summary>
        ''' Same paging rule as the user reply: keep requesting this link until it is Nothing.
        ''' </summary>
        <JsonProperty("@odata.nextLink")>
        Public Property nextPage As String
    End Class

    ''' <summary>
    ''' Class for a single entry of a role member
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RoleMemberPropertyBag
        Public Property id As String
        Public Property userId As String
        Public Property roleId As String
        Public Property isElevated As String
    End Class

    ''' <summary>
    ''' Class for the JSON response from the Graph
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RoleMemberRootObject
        Public Property value As List(Of RoleMemberPropertyBag)
        ''' <summary>
        ''' Same paging rule: a Nothing link means the last page has been read.
        ''' </summary>
        <JsonProperty("@odata.nextLink")>
        Public Property nextPage As String
    End Class
#End Region
End Class
