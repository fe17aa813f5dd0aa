' Stand-in for System.DirectoryServices.AccountManagement: PrincipalContext, the user, computer
' and group principals as query-by-example filters and as results, AdvancedFilters,
' PrincipalSearcher/PrincipalSearchResult and the ContextType, MatchType and GroupScope enums,
' over LDAP.
Imports System.Security.Principal
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices.AccountManagement

    ''' <summary>
    ''' Only Domain is defined here; the library's enum also has Machine and ApplicationDirectory.
    ''' </summary>
    Public Enum ContextType
        Domain = 1
    End Enum

    Public Enum MatchType
        [Equals] = 0
        NotEquals = 1
        GreaterThan = 2
        GreaterThanOrEquals = 3
        LessThan = 4
        LessThanOrEquals = 5
    End Enum

    Public Enum GroupScope
        Local = 0
        [Global] = 1
        Universal = 2
    End Enum

    Public Class PrincipalContext
        Implements IDisposable

        Friend ReadOnly Name As String
        Friend ReadOnly UserName As String
        Friend ReadOnly Password As String

        Public Sub New(contextType As ContextType, name As String)
            Me.New(contextType, name, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' contextType is ignored and no server is contacted here. The name and credentials are
        ''' only kept for Connect, which treats the name as an LDAP host on port 389.
        ''' </summary>
        Public Sub New(contextType As ContextType, name As String, userName As String, password As String)
            Me.Name = name
            Me.UserName = userName
            Me.Password = password
        End Sub

        ''' <summary>
        ''' Empty here, whereas the library's Dispose releases the context's connections;
        ''' connections from Connect are not tracked by this class.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Friend Function Connect() As LdapConnection
            Return LdapServer.Open(Name, 389, UserName, Password)
        End Function
    End Class

    ''' <summary>
    ''' A principal is either a query filter (properties set by the caller become LDAP filter
    ''' terms) or a search result (properties read from the directory entry).
    ''' </summary>
    Public MustInherit Class Principal
        Implements IDisposable

        ''' <summary>
        ''' Unlike the library's Principal, there is no Save, Delete or FindByIdentity. Properties
        ''' set on a principal only become filter terms for PrincipalSearcher.
        ''' </summary>
        Friend ReadOnly Context As PrincipalContext
        Friend ReadOnly Terms As New Dictionary(Of String, String)
        Private ReadOnly mSet As New Dictionary(Of String, Object)
        Private mEntry As Dictionary(Of String, LdapAttribute)

        Friend Sub New(context As PrincipalContext)
            Me.Context = context
        End Sub

        Friend MustOverride ReadOnly Property ClassFilter As String
        Friend MustOverride Function NewResult(context As PrincipalContext) As Principal

        Public Property Name As String
            Get
                Return GetText("Name", "name")
            End Get
            Set(value As String)
                SetText("Name", "name", value)
            End Set
        End Property

        Public Property SamAccountName As String
            Get
                Return GetText("SamAccountName", "sAMAccountName")
            End Get
            Set(value As String)
                SetText("SamAccountName", "sAMAccountName", value)
            End Set
        End Property

        Public Property DisplayName As String
            Get
                Return GetText("DisplayName", "displayName")
            End Get
            Set(value As String)
                SetText("DisplayName", "displayName", value)
            End Set
        End Property

        Public Property Description As String
            Get
                Return GetText("Description", "description")
            End Get
            Set(value As String)
                SetText("Description", "description", value)
            End Set
        End Property

        Public Property UserPrincipalName As String
            Get
                Return GetText("UserPrincipalName", "userPrincipalName")
            End Get
            Set(value As String)
                SetText("UserPrincipalName", "userPrincipalName", value)
            End Set
        End Property

        Public ReadOnly Property DistinguishedName As String
            Get
                Return Text("distinguishedName")
            End Get
        End Property

        Public ReadOnly Property Guid As Nullable(Of Guid)
            Get
                Dim b As Byte() = Bytes("objectGUID")
                If b Is Nothing Then Return Nothing
                Return New Guid(b)
            End Get
        End Property

        Public ReadOnly Property Sid As SecurityIdentifier
            Get
                Dim b As Byte() = Bytes("objectSid")
                If b Is Nothing Then Return Nothing
                Return New SecurityIdentifier(b, 0)
            End Get
        End Property

        ''' <summary>
        ''' Empty here; the library's Principal.Dispose releases its underlying directory entry.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ' ---- query terms ----

        Friend Function GetText(propertyName As String, attribute As String) As String
            If mSet.ContainsKey(propertyName) Then Return CStr(mSet(propertyName))
            Return Text(attribute)
        End Function

        ''' <summary>
        ''' A string term; "*" stays a wildcard, the other filter characters are escaped. Nothing
        ''' finds the principals without the attribute.
        ''' </summary>
        Friend Sub SetText(propertyName As String, attribute As String, value As String)
            mSet(propertyName) = value
            If value Is Nothing Then
                Terms(propertyName) = "(!(" & attribute & "=*))"
                Return
            End If
            Dim escaped As String = value.Replace("\", "\5c").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
            Terms(propertyName) = "(" & attribute & "=" & escaped & ")"
        End Sub

        Friend Function GetFlag(propertyName As String, attribute As String, bit As Long, setMeansTrue As Boolean) As Boolean
            If mSet.ContainsKey(propertyName) Then Return CBool(mSet(propertyName))
            Dim v As Long? = Number(attribute)
            Dim isSet As Boolean = v.HasValue AndAlso (v.Value And bit) <> 0
            Return If(setMeansTrue, isSet, Not isSet)
        End Function

        ''' <summary>A term on one bit of a flags attribute (userAccountControl, groupType).</summary>
        Friend Sub SetFlag(propertyName As String, attribute As String, bit As Long, setMeansTrue As Boolean, value As Boolean)
            mSet(propertyName) = value
            Dim term As String = "(" & attribute & ":1.2.840.113556.1.4.803:=" & bit & ")"
            Terms(propertyName) = If(value = setMeansTrue, term, "(!" & term & ")")
        End Sub

        Friend Function IsSet(propertyName As String) As Boolean
            Return mSet.ContainsKey(propertyName)
        End Function

        Friend Function SetValue(propertyName As String) As Object
            Return mSet(propertyName)
        End Function

        Friend Sub Remember(propertyName As String, value As Object)
            mSet(propertyName) = value
        End Sub

        ' ---- result values ----

        Friend Sub Fill(entry As LdapEntry)
            mEntry = New Dictionary(Of String, LdapAttribute)(StringComparer.OrdinalIgnoreCase)
            For Each a As LdapAttribute In entry.getAttributeSet()
                mEntry(LdapValues.BaseName(a.Name)) = a
            Next
            mEntry("distinguishedName") = New LdapAttribute("distinguishedName", entry.DN)
        End Sub

        Friend Function Text(attribute As String) As String
            Dim a As LdapAttribute = Nothing
            If mEntry Is Nothing OrElse Not mEntry.TryGetValue(attribute, a) Then Return Nothing
            Return a.StringValue
        End Function

        Friend Function Bytes(attribute As String) As Byte()
            Dim a As LdapAttribute = Nothing
            If mEntry Is Nothing OrElse Not mEntry.TryGetValue(attribute, a) Then Return Nothing
            Return Ber.ToBytes(a.ByteValue)
        End Function

        Friend Function Number(attribute As String) As Long?
            Dim t As String = Text(attribute)
            If t Is Nothing Then Return Nothing
            Return Long.Parse(t)
        End Function

        ''' <summary>A FILETIME attribute as a UTC date; 0 and "never" give Nothing.</summary>
        Friend Function FileTime(attribute As String) As Date?
            Dim v As Long? = Number(attribute)
            If Not v.HasValue OrElse v.Value <= 0 OrElse v.Value = Long.MaxValue Then Return Nothing
            Return Date.FromFileTimeUtc(v.Value)
        End Function

        Friend Shared ReadOnly ResultAttributes As String() = {
            "name", "sAMAccountName", "displayName", "description", "userPrincipalName", "objectGUID", "objectSid",
            "userAccountControl", "accountExpires", "badPasswordTime", "pwdLastSet", "lockoutTime", "badPwdCount",
            "homeDirectory", "homeDrive", "scriptPath", "mail", "employeeID", "sn", "middleName", "givenName",
            "telephoneNumber", "groupType"}
    End Class

    Public MustInherit Class AuthenticablePrincipal
        Inherits Principal

        Private mAdvanced As AdvancedFilters

        Friend Sub New(context As PrincipalContext)
            MyBase.New(context)
        End Sub

        Public Property Enabled As Nullable(Of Boolean)
            Get
                If IsSet("Enabled") Then Return CType(SetValue("Enabled"), Boolean?)
                If Text("userAccountControl") Is Nothing Then Return Nothing
                Return GetFlag("Enabled", "userAccountControl", &H2, False)
            End Get
            Set(value As Nullable(Of Boolean))
                If value.HasValue Then
                    SetFlag("Enabled", "userAccountControl", &H2, False, value.Value)
                Else
                    Remember("Enabled", value)
                    Terms.Remove("Enabled")
                End If
            End Set
        End Property

        Public Property AccountExpirationDate As Nullable(Of Date)
            Get
                If IsSet("AccountExpirationDate") Then Return CType(SetValue("AccountExpirationDate"), Date?)
                Return FileTime("accountExpires")
            End Get
            Set(value As Nullable(Of Date))
                Remember("AccountExpirationDate", value)
                If value.HasValue Then
                    Terms("AccountExpirationDate") = "(accountExpires=" & value.Value.ToFileTimeUtc() & ")"
                Else
                    Terms.Remove("AccountExpirationDate")
                End If
            End Set
        End Property

        Public ReadOnly Property LastBadPasswordAttempt As Nullable(Of Date)
            Get
                Return FileTime("badPasswordTime")
            End Get
        End Property

        Public ReadOnly Property LastPasswordSet As Nullable(Of Date)
            Get
                Return FileTime("pwdLastSet")
            End Get
        End Property

        Public ReadOnly Property AccountLockoutTime As Nullable(Of Date)
            Get
                Return FileTime("lockoutTime")
            End Get
        End Property

        Public ReadOnly Property BadLogonCount As Integer
            Get
                Dim v As Long? = Number("badPwdCount")
                Return If(v.HasValue, CInt(v.Value), 0)
            End Get
        End Property

        Public Property PasswordNeverExpires As Boolean
            Get
                Return GetFlag("PasswordNeverExpires", "userAccountControl", &H10000, True)
            End Get
            Set(value As Boolean)
                SetFlag("PasswordNeverExpires", "userAccountControl", &H10000, True, value)
            End Set
        End Property

        Public Property PasswordNotRequired As Boolean
            Get
                Return GetFlag("PasswordNotRequired", "userAccountControl", &H20, True)
            End Get
            Set(value As Boolean)
                SetFlag("PasswordNotRequired", "userAccountControl", &H20, True, value)
            End Set
        End Property

        Public Property DelegationPermitted As Boolean
            Get
                Return GetFlag("DelegationPermitted", "userAccountControl", &H100000, False)
            End Get
            Set(value As Boolean)
                SetFlag("DelegationPermitted", "userAccountControl", &H100000, False, value)
            End Set
        End Property

        Public Property AllowReversiblePasswordEncryption As Boolean
            Get
                Return GetFlag("AllowReversiblePasswordEncryption", "userAccountControl", &H80, True)
            End Get
            Set(value As Boolean)
                SetFlag("AllowReversiblePasswordEncryption", "userAccountControl", &H80, True, value)
            End Set
        End Property

        Public Property SmartcardLogonRequired As Boolean
            Get
                Return GetFlag("SmartcardLogonRequired", "userAccountControl", &H40000, True)
            End Get
            Set(value As Boolean)
                SetFlag("SmartcardLogonRequired", "userAccountControl", &H40000, True, value)
            End Set
        End Property

        Public Property HomeDirectory As String
            Get
                Return GetText("HomeDirectory", "homeDirectory")
            End Get
            Set(value As String)
                SetText("HomeDirectory", "homeDirectory", value)
            End Set
        End Property

        Public Property HomeDrive As String
            Get
                Return GetText("HomeDrive", "homeDrive")
            End Get
            Set(value As String)
                SetText("HomeDrive", "homeDrive", value)
            End Set
        End Property

        Public Property ScriptPath As String
            Get
                Return GetText("ScriptPath", "scriptPath")
            End Get
            Set(value As String)
                SetText("ScriptPath", "scriptPath", value)
            End Set
        End Property

        Public ReadOnly Property AdvancedSearchFilter As AdvancedFilters
            Get
                If mAdvanced Is Nothing Then mAdvanced = New AdvancedFilters(Me)
                Return mAdvanced
            End Get
        End Property
    End Class

    ''' <summary>Comparisons on the account's counters and times, added to the query as filter terms.</summary>
    Public Class AdvancedFilters
        Private ReadOnly mOwner As Principal

        ''' <summary>
        ''' The library's AdvancedFilters also offers LastLogonTime and other members; here only the
        ''' five comparisons below exist. Each adds one term under its own key, so a later call for
        ''' the same value replaces the earlier term.
        ''' </summary>
        Friend Sub New(owner As Principal)
            mOwner = owner
        End Sub

        Public Sub BadLogonCount(badLogonCount As Integer, match As MatchType)
            Add("BadLogonCount", "badPwdCount", badLogonCount, match)
        End Sub

        Public Sub AccountExpirationDate(expirationTime As Date, match As MatchType)
            Add("AccountExpirationDate", "accountExpires", expirationTime.ToFileTimeUtc(), match)
        End Sub

        Public Sub LastBadPasswordAttempt(lastAttempt As Date, match As MatchType)
            Add("LastBadPasswordAttempt", "badPasswordTime", lastAttempt.ToFileTimeUtc(), match)
        End Sub

        Public Sub LastPasswordSetTime(lastSetTime As Date, match As MatchType)
            Add("LastPasswordSetTime", "pwdLastSet", lastSetTime.ToFileTimeUtc(), match)
        End Sub

        Public Sub AccountLockoutTime(lockoutTime As Date, match As MatchType)
            Add("AccountLockoutTime", "lockoutTime", lockoutTime.ToFileTimeUtc(), match)
        End Sub

        Private Sub Add(key As String, attribute As String, value As Long, match As MatchType)
            Dim eq As String = "(" & attribute & "=" & value & ")"
            Dim term As String
            Select Case match
                Case MatchType.NotEquals : term = "(!" & eq & ")"
                Case MatchType.GreaterThan : term = "(&(" & attribute & ">=" & value & ")(!" & eq & "))"
                Case MatchType.GreaterThanOrEquals : term = "(" & attribute & ">=" & value & ")"
                Case MatchType.LessThan : term = "(&(" & attribute & "<=" & value & ")(!" & eq & "))"
                Case MatchType.LessThanOrEquals : term = "(" & attribute & "<=" & value & ")"
                Case Else : term = eq
            End Select
            mOwner.Terms("Advanced." & key) = term
        End Sub
    End Class

    Public Class UserPrincipal
        Inherits AuthenticablePrincipal

        Public Sub New(context As PrincipalContext)
            MyBase.New(context)
        End Sub

        Friend Overrides ReadOnly Property ClassFilter As String
            Get
                Return "(&(objectCategory=person)(objectClass=user))"
            End Get
        End Property

        Friend Overrides Function NewResult(context As PrincipalContext) As Principal
            Return New UserPrincipal(context)
        End Function

        Public Property EmailAddress As String
            Get
                Return GetText("EmailAddress", "mail")
            End Get
            Set(value As String)
                SetText("EmailAddress", "mail", value)
            End Set
        End Property

        Public Property EmployeeId As String
            Get
                Return GetText("EmployeeId", "employeeID")
            End Get
            Set(value As String)
                SetText("EmployeeId", "employeeID", value)
            End Set
        End Property

        Public Property Surname As String
            Get
                Return GetText("Surname", "sn")
            End Get
            Set(value As String)
                SetText("Surname", "sn", value)
            End Set
        End Property

        Public Property MiddleName As String
            Get
                Return GetText("MiddleName", "middleName")
            End Get
            Set(value As String)
                SetText("MiddleName", "middleName", value)
            End Set
        End Property

        Public Property GivenName As String
            Get
                Return GetText("GivenName", "givenName")
            End Get
            Set(value As String)
                SetText("GivenName", "givenName", value)
            End Set
        End Property

        Public Property VoiceTelephoneNumber As String
            Get
                Return GetText("VoiceTelephoneNumber", "telephoneNumber")
            End Get
            Set(value As String)
                SetText("VoiceTelephoneNumber", "telephoneNumber", value)
            End Set
        End Property
    End Class

    Public Class ComputerPrincipal
        Inherits AuthenticablePrincipal

        Public Sub New(context As PrincipalContext)
            MyBase.New(context)
        End Sub

        Friend Overrides ReadOnly Property ClassFilter As String
            Get
                Return "(objectClass=computer)"
            End Get
        End Property

        Friend Overrides Function NewResult(context As PrincipalContext) As Principal
            Return New ComputerPrincipal(context)
        End Function
    End Class

    Public Class GroupPrincipal
        Inherits Principal

        Private Const SecurityBit As Long = &H80000000L

        Public Sub New(context As PrincipalContext)
            MyBase.New(context)
        End Sub

        Friend Overrides ReadOnly Property ClassFilter As String
            Get
                Return "(objectClass=group)"
            End Get
        End Property

        Friend Overrides Function NewResult(context As PrincipalContext) As Principal
            Return New GroupPrincipal(context)
        End Function

        ''' <summary>From groupType: 4 domain local, 2 global, 8 universal.</summary>
        Public Property GroupScope As Nullable(Of GroupScope)
            Get
                If IsSet("GroupScope") Then Return CType(SetValue("GroupScope"), GroupScope?)
                Dim t As Long? = Number("groupType")
                If Not t.HasValue Then Return Nothing
                If (t.Value And &H2) <> 0 Then Return AccountManagement.GroupScope.Global
                If (t.Value And &H8) <> 0 Then Return AccountManagement.GroupScope.Universal
                Return AccountManagement.GroupScope.Local
            End Get
            Set(value As Nullable(Of GroupScope))
                Remember("GroupScope", value)
                If Not value.HasValue Then
                    Terms.Remove("GroupScope")
                    Return
                End If
                Dim bit As Integer = 4
                If value.Value = AccountManagement.GroupScope.Global Then bit = 2
                If value.Value = AccountManagement.GroupScope.Universal Then bit = 8
                Terms("GroupScope") = "(groupType:1.2.840.113556.1.4.803:=" & bit & ")"
            End Set
        End Property

        Public Property IsSecurityGroup As Nullable(Of Boolean)
            Get
                If IsSet("IsSecurityGroup") Then Return CType(SetValue("IsSecurityGroup"), Boolean?)
                If Text("groupType") Is Nothing Then Return Nothing
                Return (Number("groupType").Value And SecurityBit) <> 0
            End Get
            Set(value As Nullable(Of Boolean))
                If value.HasValue Then
                    SetFlag("IsSecurityGroup", "groupType", SecurityBit, True, value.Value)
                Else
                    Remember("IsSecurityGroup", value)
                    Terms.Remove("IsSecurityGroup")
                End If
            End Set
        End Property
    End Class

    Public Class PrincipalSearcher
        Implements IDisposable

        Private ReadOnly mQuery As Principal

        Public Sub New(queryFilter As Principal)
            mQuery = queryFilter
        End Sub

        ''' <summary>Every principal of the filter's kind in the context's domain that matches all the terms set on it.</summary>
        Public Function FindAll() As PrincipalSearchResult(Of Principal)
            ' Each call opens a new connection through Connect, which is not closed here, and
            ' always searches the subtree of the server's defaultNamingContext. All results are
            ' read into a list before FindAll returns.
            Dim ctx As PrincipalContext = mQuery.Context
            Dim conn As LdapConnection = ctx.Connect()
            Dim baseDn As String = LdapServer.RootDse(conn, "defaultNamingContext")
            Dim filter As String = "(&" & mQuery.ClassFilter & String.Concat(mQuery.Terms.Values) & ")"
            Dim found As New List(Of Principal)
            For Each e As LdapEntry In LdapServer.Search(conn, baseDn, LdapConnection.SCOPE_SUB, filter, Principal.ResultAttributes, 0, 1000)
                Dim p As Principal = mQuery.NewResult(ctx)
                p.Fill(e)
                found.Add(p)
            Next
            Return New PrincipalSearchResult(Of Principal)(found)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class PrincipalSearchResult(Of T)
        Implements IEnumerable(Of T), IDisposable

        Private ReadOnly mItems As List(Of T)

        Friend Sub New(items As List(Of T))
            mItems = items
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return mItems.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function

        ''' <summary>
        ''' Empty here; the result only wraps a list and holds no connection to release.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
