' Defines plain classes that Newtonsoft.Json fills from the JSON pages of audit and domain
' listings. Each root object pairs one page's records in value with the @odata.nextLink URL in
' nextPage, so a caller can read pages one after another until nextPage is empty. Property names
' match the JSON keys, which Newtonsoft binds without regard to case by default. The bags have no
' behaviour or shared state.
Imports Newtonsoft.Json.Linq

''' <summary>
''' Types to hold Audit objects from the Azure API
''' </summary>
Public Class AzureADProperties
    ''' <summary>
    ''' Types to hold the Azure Audit objects
    ''' </summary>
    Public Class AzurePropertyBag
        Public Property Id As String
        Public Property RecordType As String
        ''' <summary>
        ''' Newtonsoft parses the timestamp text into a Date here, so a value it cannot read fails
        ''' the whole deserialization.
        ''' </summary>
        Public Property CreationTime As Date
        Public Property Operation As String
        Public Property OrganizationId As String
        Public Property UserType As String
        Public Property UserKey As String
        Public Property Workload As String
        Public Property ResultStatus As String
        Public Property ObjectId As String
        Public Property UserId As String
        Public Property ClientIp As String
        Public Property Scope As String
        Public Property AzureActiveDirectoryEventType As String
        ''' <summary>
        ''' JArray keeps nested lists as raw JSON tokens, so their shape is never fixed by a typed
        ''' class.
        ''' </summary>
        Public Property ExtendedProperties As JArray
        Public Property Application As String
        Public Property Client As String
        ''' <summary>
        ''' A record without this key leaves LoginStatus at 0.
        ''' </summary>
        Public Property LoginStatus As Integer
        Public Property UserDomain As String
        Public Property ApplicationId As String
        Public Property LogonError As String
        Public Property Actor As JArray
        Public Property ActorContextId As String
        Public Property ActorIpAddress As String
        Public Property InterSystemsId As String
        Public Property IntraSystemsId As String
        Public Property SupportTicketId As String
        Public Property Target As JArray
        Public Property TargetContextId As String
    End Class

    Public Class AzureRootObject
        Public Property value As List(Of AzureADProperties.AzurePropertyBag)
        <Newtonsoft.Json.JsonProperty("@odata.nextLink")>
        Public Property nextPage As String
    End Class

End Class


''' <summary>
''' Class to hold Compliance Audit objects
''' </summary>
Public Class AuditGeneralProperties


    ''' <summary>
    ''' Holds the same first thirteen fields as AzurePropertyBag, and Newtonsoft skips any other
    ''' keys by default.
    ''' </summary>
    Public Class AuditGeneralPropertyBag
        Public Property Id As String
        Public Property RecordType As String
        Public Property CreationTime As Date
        Public Property Operation As String
        Public Property OrganizationId As String
        Public Property UserType As String
        Public Property UserKey As String
        Public Property Workload As String
        Public Property ResultStatus As String
        Public Property ObjectId As String
        Public Property UserId As String
        Public Property ClientIp As String
        Public Property Scope As String
    End Class


    Public Class AuditGeneralRootObject
        Public Property value As List(Of AuditGeneralProperties.AuditGeneralPropertyBag)
        <Newtonsoft.Json.JsonProperty("@odata.nextLink")>
        Public Property nextPage As String
    End Class


End Class


''' <summary>
''' For gathering domains
''' </summary>
Public Class DomainProperties

    Public Class DomainPropertyBag
        Public Property authenticationType As String
        Public Property availabilityStatus As String
        Public Property id As String
        ''' <summary>
        ''' The flags are typed String rather than Boolean, so callers must compare them as text.
        ''' </summary>
        Public Property isAdminManaged As String
        Public Property isDefault As String
        Public Property isInitial As String
        Public Property isRoot As String
        Public Property isVerified As String
        ''' <summary>
        ''' Elements stay untyped Object values, as Newtonsoft produces them.
        ''' </summary>
        Public Property supportedServices As List(Of Object)
        Public Property state As String
    End Class

    Public Class DomainRootObject
        Public Property value As List(Of DomainProperties.DomainPropertyBag)
        <Newtonsoft.Json.JsonProperty("@odata.nextLink")>
        Public Property nextPage As String
    End Class

End Class
