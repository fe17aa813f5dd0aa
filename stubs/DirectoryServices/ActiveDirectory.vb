' Stand-in for System.DirectoryServices.ActiveDirectory: DirectoryContext, DomainController,
' ActiveDirectorySchema and its class/property types, the ActiveDirectorySyntax enum and
' ActiveDirectoryServerDownException, answered from the directory over LDAP.
Imports System.Runtime.InteropServices
Imports System.Security.Authentication
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices.ActiveDirectory

    Public Enum DirectoryContextType
        ''' <summary>
        ''' Only Domain and DirectoryServer exist in this stub, with the same numbers as in .NET,
        ''' whose enum also has Forest, ConfigurationSet and ApplicationPartition.
        ''' </summary>
        Domain = 0
        DirectoryServer = 2
    End Enum

    Public Enum ActiveDirectorySyntax
        CaseExactString = 0
        CaseIgnoreString = 1
        NumericString = 2
        DirectoryString = 3
        OctetString = 4
        SecurityDescriptor = 5
        Int = 6
        Int64 = 7
        Bool = 8
        Oid = 9
        GeneralizedTime = 10
        UtcTime = 11
        DN = 12
        DNWithBinary = 13
        DNWithString = 14
        Enumeration = 15
        IA5String = 16
        PrintableString = 17
        Sid = 18
        AccessPointDN = 19
        ORName = 20
        PresentationAddress = 21
        ReplicaLink = 22
    End Enum

    Public Class DirectoryContext
        Private ReadOnly mType As DirectoryContextType
        Private ReadOnly mName As String
        Private ReadOnly mUser As String
        Private ReadOnly mPassword As String

        Public Sub New(contextType As DirectoryContextType, name As String)
            Me.New(contextType, name, Nothing, Nothing)
        End Sub

        Public Sub New(contextType As DirectoryContextType, name As String, username As String, password As String)
            mType = contextType
            mName = name
            mUser = username
            mPassword = password
        End Sub

        ''' <summary>
        ''' These accessors are Friend here, while .NET exposes Name, UserName and ContextType
        ''' publicly.
        ''' </summary>
        Friend ReadOnly Property ContextType As DirectoryContextType
            Get
                Return mType
            End Get
        End Property

        Friend ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        Friend ReadOnly Property UserName As String
            Get
                Return mUser
            End Get
        End Property

        Friend ReadOnly Property Password As String
            Get
                Return mPassword
            End Get
        End Property

        ''' <summary>
        ''' A connection to the server the context names (a domain name resolves to its domain
        ''' controllers). Errors come as the System.DirectoryServices.ActiveDirectory exceptions.
        ''' </summary>
        Friend Function Connect() As LdapConnection
            Try
                Return LdapServer.Open(mName, 389, mUser, mPassword)
            Catch ex As COMException When ex.ErrorCode = LdapErrors.LogonFailure
                Throw New AuthenticationException(ex.Message, ex)
            Catch ex As COMException
                Throw New ActiveDirectoryServerDownException(ex.Message, ex, ex.ErrorCode, mName)
            End Try
        End Function
    End Class

    Public Class ActiveDirectoryServerDownException
        Inherits Exception

        ''' <summary>
        ''' The stub stores the server name and error code but gives no way to read them, unlike the
        ''' .NET exception, which has public Name and ErrorCode properties.
        ''' </summary>
        Private ReadOnly mName As String
        Private ReadOnly mErrorCode As Integer

        Public Sub New(message As String, inner As Exception, errorCode As Integer, name As String)
            MyBase.New(message, inner)
            mErrorCode = errorCode
            mName = name
        End Sub
    End Class

    Public Class DomainController
        Private ReadOnly mName As String
        Private ReadOnly mDomainDn As String
        Private ReadOnly mContext As DirectoryContext

        Private Sub New(name As String, domainDn As String, context As DirectoryContext)
            mName = name
            mDomainDn = domainDn
            mContext = context
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        ''' <summary>The domain controllers of the context's domain: its computer objects marked as DCs.</summary>
        Public Shared Function FindAll(context As DirectoryContext) As DomainControllerCollection
            Dim conn As LdapConnection = context.Connect()
            Dim domainDn As String = LdapServer.RootDse(conn, "defaultNamingContext")
            Dim found As New List(Of DomainController)
            For Each e As LdapEntry In LdapServer.Search(conn, domainDn, LdapConnection.SCOPE_SUB,
                    "(&(objectCategory=computer)(userAccountControl:1.2.840.113556.1.4.803:=8192))", New String() {"dNSHostName"}, 0, 1000)
                Dim host As String = SchemaInfo.Text(e, "dNSHostName")
                If host IsNot Nothing Then found.Add(New DomainController(host, domainDn, context))
            Next
            Return New DomainControllerCollection(found)
        End Function

        ''' <summary>A searcher rooted at this DC's domain partition, with the context's credentials.</summary>
        Public Function GetDirectorySearcher() As DirectorySearcher
            Dim root As New DirectoryEntry("LDAP://" & mName & "/" & mDomainDn.Replace("/", "\/"), mContext.UserName, mContext.Password)
            Return New DirectorySearcher(root)
        End Function
    End Class

    Public Class DomainControllerCollection
        Inherits ObjectModel.ReadOnlyCollection(Of DomainController)

        Friend Sub New(items As List(Of DomainController))
            MyBase.New(items)
        End Sub
    End Class

    Public Class ActiveDirectorySchema
        Private Sub New()
        End Sub

        ''' <summary>Reaches the server and reads where its schema is; a server out of reach raises ActiveDirectoryServerDownException.</summary>
        Public Shared Function GetSchema(context As DirectoryContext) As ActiveDirectorySchema
            Dim conn As LdapConnection = context.Connect()
            If LdapServer.RootDse(conn, "schemaNamingContext") Is Nothing Then
                Throw New ActiveDirectoryServerDownException("The schema of " & context.Name & " cannot be read.", Nothing, LdapErrors.ServerNotOperational, context.Name)
            End If
            ' The returned schema object carries no state in this stub, so it is useful only as
            ' proof that the schema location could be read; the .NET object exposes the schema's
            ' classes and properties.
            Return New ActiveDirectorySchema()
        End Function
    End Class

    Public Class ActiveDirectorySchemaClass
        Implements IDisposable

        Private ReadOnly mMandatory As ActiveDirectorySchemaPropertyCollection
        Private ReadOnly mOptional As ActiveDirectorySchemaPropertyCollection

        Private Sub New(mandatory As List(Of ActiveDirectorySchemaProperty), [optional] As List(Of ActiveDirectorySchemaProperty))
            mMandatory = New ActiveDirectorySchemaPropertyCollection(mandatory)
            mOptional = New ActiveDirectorySchemaPropertyCollection([optional])
        End Sub

        ''' <summary>
        ''' The class by its lDAPDisplayName, with the mandatory and optional properties of the class,
        ''' its superclasses and auxiliary classes.
        ''' </summary>
        Public Shared Function FindByName(context As DirectoryContext, ldapDisplayName As String) As ActiveDirectorySchemaClass
            Dim conn As LdapConnection = context.Connect()
            Dim schema As SchemaInfo = SchemaInfo.For(conn, context.Name, 389)
            If schema Is Nothing Then Throw New InvalidOperationException("The schema of " & context.Name & " cannot be read.")
            Dim must As New List(Of String)
            Dim may As New List(Of String)
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If Not Collect(conn, schema.SchemaDN, ldapDisplayName, must, may, seen) Then
                ' A class that is not in the schema raises InvalidOperationException in this stub,
                ' unlike .NET, which throws ActiveDirectoryObjectNotFoundException.
                Throw New InvalidOperationException("The schema class " & ldapDisplayName & " does not exist.")
            End If
            Return New ActiveDirectorySchemaClass(PropertiesOf(schema, must), PropertiesOf(schema, may.Except(must, StringComparer.OrdinalIgnoreCase)))
        End Function

        Public ReadOnly Property MandatoryProperties As ActiveDirectorySchemaPropertyCollection
            Get
                Return mMandatory
            End Get
        End Property

        Public ReadOnly Property OptionalProperties As ActiveDirectorySchemaPropertyCollection
            Get
                Return mOptional
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Shared Function Collect(conn As LdapConnection, schemaDn As String, className As String,
                                       must As List(Of String), may As List(Of String), seen As HashSet(Of String)) As Boolean
            If Not seen.Add(className) Then Return True
            Dim attrs As String() = {"mustContain", "systemMustContain", "mayContain", "systemMayContain", "subClassOf", "auxiliaryClass", "systemAuxiliaryClass"}
            Dim found As List(Of LdapEntry) = LdapServer.Search(conn, schemaDn, LdapConnection.SCOPE_ONE,
                "(&(objectClass=classSchema)(lDAPDisplayName=" & className & "))", attrs, 0, 0)
            If found.Count = 0 Then Return False
            Dim e As LdapEntry = found(0)
            AddAll(must, e, "mustContain", "systemMustContain")
            AddAll(may, e, "mayContain", "systemMayContain")
            Dim parents As New List(Of String)
            AddAll(parents, e, "subClassOf", "auxiliaryClass", "systemAuxiliaryClass")
            For Each parent As String In parents
                Collect(conn, schemaDn, parent, must, may, seen)
            Next
            Return True
        End Function

        Private Shared Sub AddAll(target As List(Of String), e As LdapEntry, ParamArray names As String())
            For Each n As String In names
                Dim a As LdapAttribute = e.getAttribute(n)
                If a Is Nothing Then Continue For
                For Each v As String In a.StringValueArray
                    If Not target.Contains(v, StringComparer.OrdinalIgnoreCase) Then target.Add(v)
                Next
            Next
        End Sub

        Private Shared Function PropertiesOf(schema As SchemaInfo, names As IEnumerable(Of String)) As List(Of ActiveDirectorySchemaProperty)
            Dim result As New List(Of ActiveDirectorySchemaProperty)
            For Each n As String In names
                Dim d As AttributeDef = Nothing
                If schema.Attributes.TryGetValue(n, d) Then result.Add(New ActiveDirectorySchemaProperty(d))
            Next
            Return result
        End Function
    End Class

    Public Class ActiveDirectorySchemaProperty
        Implements IDisposable

        Private ReadOnly mDef As AttributeDef

        Friend Sub New(def As AttributeDef)
            mDef = def
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mDef.Name
            End Get
        End Property

        Public ReadOnly Property CommonName As String
            Get
                Return mDef.CommonName
            End Get
        End Property

        Public ReadOnly Property IsInGlobalCatalog As Boolean
            Get
                Return mDef.IsInGlobalCatalog
            End Get
        End Property

        Public ReadOnly Property IsSingleValued As Boolean
            Get
                Return mDef.IsSingleValued
            End Get
        End Property

        Public ReadOnly Property Syntax As ActiveDirectorySyntax
            Get
                Return mDef.Syntax
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ActiveDirectorySchemaPropertyCollection
        Inherits ObjectModel.ReadOnlyCollection(Of ActiveDirectorySchemaProperty)

        Friend Sub New(items As List(Of ActiveDirectorySchemaProperty))
            MyBase.New(items)
        End Sub
    End Class

End Namespace
