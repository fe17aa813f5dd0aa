' Stand-in for System.DirectoryServices.DirectoryEntry and its property collections (and the
' AuthenticationTypes enum), over LDAP. Binding is deferred to the first property access, as on
' Windows; values are typed as Windows types them (large integers as IADsLargeInteger).
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    <Flags>
    Public Enum AuthenticationTypes
        Secure = 1
    End Enum

    Public Class DirectoryEntry
        Implements IDisposable

        Private mPath As String
        Private ReadOnly mUser As String
        Private ReadOnly mPassword As String
        Private mTarget As LdapPath
        Private mDn As String
        Private mConn As LdapConnection
        Private mLoadedAll As Boolean
        Friend ReadOnly Cache As New Dictionary(Of String, LdapAttribute)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
        End Sub

        Public Sub New(path As String)
            mPath = path
        End Sub

        Public Sub New(path As String, username As String, password As String)
            Me.New(path, username, password, AuthenticationTypes.Secure)
        End Sub

        Public Sub New(path As String, username As String, password As String, authenticationType As AuthenticationTypes)
            mPath = path
            mUser = username
            mPassword = password
        End Sub

        Public Property Path As String
            Get
                Return mPath
            End Get
            Set(value As String)
                mPath = value
                mTarget = Nothing
                mDn = Nothing
                mConn = Nothing
                Cache.Clear()
                mLoadedAll = False
            End Set
        End Property

        Public ReadOnly Property Properties As PropertyCollection
            Get
                Return New PropertyCollection(Me)
            End Get
        End Property

        ''' <summary>The object's most specific class, e.g. "user".</summary>
        Public ReadOnly Property SchemaClassName As String
            Get
                Return CType(NativeObject, Global.ActiveDs.AdsObject).Class
            End Get
        End Property

        ''' <summary>The ADSI object behind the entry (late-bound IADs members).</summary>
        Public ReadOnly Property NativeObject As Object
            Get
                Bind()
                Return New Global.ActiveDs.AdsObject(Me)
            End Get
        End Property

        Public Sub RefreshCache()
            Load(Nothing)
        End Sub

        Public Sub RefreshCache(propertyNames As String())
            Load(propertyNames)
        End Sub

        Public Sub Close()
            Cache.Clear()
            mLoadedAll = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ' ---- shared with the searcher, the ADSI objects and the other stand-ins ----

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

        Friend ReadOnly Property Target As LdapPath
            Get
                If mTarget Is Nothing Then mTarget = LdapPath.Parse(mPath)
                Return mTarget
            End Get
        End Property

        Friend Function Connection() As LdapConnection
            If mConn Is Nothing OrElse Not mConn.Connected Then
                mConn = LdapServer.Open(Target.Server, Target.Port, mUser, mPassword)
            End If
            Return mConn
        End Function

        Friend ReadOnly Property Schema As SchemaInfo
            Get
                Return SchemaInfo.For(Connection(), Target.Server, Target.Port)
            End Get
        End Property

        ''' <summary>The object's DN ("" for the RootDSE); a path without DN names the default naming context.</summary>
        Friend Function DistinguishedName() As String
            If mDn Is Nothing Then
                mDn = Target.DN
                If mDn Is Nothing Then mDn = LdapServer.RootDse(Connection(), "defaultNamingContext")
            End If
            Return mDn
        End Function

        ''' <summary>Binds and checks that the object exists, as ADSI does when it opens an object.</summary>
        Friend Sub Bind()
            If mLoadedAll OrElse Cache.Count > 0 Then Return
            Load(New String() {"objectClass"})
        End Sub

        ''' <summary>Reads the named attributes (Nothing: all of them) into the property cache.</summary>
        Friend Sub Load(names As String())
            Dim e As LdapEntry = LdapServer.Read(Connection(), DistinguishedName(), names)
            If e Is Nothing Then Throw LdapErrors.NotFound()
            If names Is Nothing Then
                mLoadedAll = True
            Else
                For Each n As String In names
                    Cache.Remove(n)
                Next
            End If
            For Each a As LdapAttribute In e.getAttributeSet()
                Cache(LdapValues.BaseName(a.Name)) = a
            Next
        End Sub

        ''' <summary>The values of one attribute; an attribute not in the cache loads the whole object first.</summary>
        Friend Function Values(name As String, form As LargeIntegerForm) As List(Of Object)
            If Not Cache.ContainsKey(name) AndAlso Not mLoadedAll Then Load(Nothing)
            Dim a As LdapAttribute = Nothing
            If Not Cache.TryGetValue(name, a) Then Return New List(Of Object)
            ' the RootDSE's attributes are not schema attributes: they come as text
            Return LdapValues.Convert(a, If(Target.IsRootDse, Nothing, Schema), form)
        End Function

        Friend Function HasValue(name As String) As Boolean
            If Not Cache.ContainsKey(name) AndAlso Not mLoadedAll Then Load(Nothing)
            Return Cache.ContainsKey(name)
        End Function
    End Class

    Public Class PropertyCollection
        Private ReadOnly mEntry As DirectoryEntry

        Friend Sub New(entry As DirectoryEntry)
            mEntry = entry
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As PropertyValueCollection
            Get
                Return New PropertyValueCollection(mEntry.Values(propertyName, LargeIntegerForm.AsLargeInteger))
            End Get
        End Property

        Public Function Contains(propertyName As String) As Boolean
            Return mEntry.HasValue(propertyName)
        End Function
    End Class

    Public Class PropertyValueCollection
        Inherits ObjectModel.ReadOnlyCollection(Of Object)

        Friend Sub New(items As List(Of Object))
            MyBase.New(items)
        End Sub

        ''' <summary>Nothing without values, the value itself with one, an Object() with several.</summary>
        Public ReadOnly Property Value As Object
            Get
                Select Case Count
                    Case 0 : Return Nothing
                    Case 1 : Return Me(0)
                    Case Else : Return Items.ToArray()
                End Select
            End Get
        End Property
    End Class

End Namespace
