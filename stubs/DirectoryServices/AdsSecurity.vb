' Stand-in for ADSI's security descriptor objects as IADs.Get("nTSecurityDescriptor") gives them
' (IADsSecurityDescriptor, IADsAccessControlList, IADsAccessControlEntry: the members the parts
' call), over the binary descriptor read from LDAP. Trustees are named as ADSI names them,
' "CORP\SalesTeam", "BUILTIN\Administrators", "NT AUTHORITY\System", from the accounts the
' directory holds; a SID the directory does not hold stays its SID string.
Imports System.DirectoryServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports Novell.Directory.Ldap

Namespace ActiveDs

    Public Class SecurityDescriptor
        Private ReadOnly mDacl As AccessControlList

        Friend Sub New(bytes As Byte(), entry As DirectoryEntry)
            mDacl = New AccessControlList(New RawSecurityDescriptor(bytes, 0).DiscretionaryAcl, New TrusteeNames(entry))
        End Sub

        Public ReadOnly Property DiscretionaryAcl As Object
            Get
                Return mDacl
            End Get
        End Property
    End Class

    ''' <summary>The entries of an ACL, in their order (For Each).</summary>
    Public Class AccessControlList
        Implements IEnumerable

        Private ReadOnly mAces As New List(Of AccessControlEntry)

        Friend Sub New(acl As RawAcl, names As TrusteeNames)
            If acl Is Nothing Then Return
            For Each ace As GenericAce In acl
                If TypeOf ace Is QualifiedAce Then mAces.Add(New AccessControlEntry(CType(ace, QualifiedAce), names))
            Next
        End Sub

        Public ReadOnly Property AceCount As Integer
            Get
                Return mAces.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mAces.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' One entry: AceType (0 allow, 1 deny, 5 allow object, 6 deny object), AceFlags (2 inherit,
    ''' 8 inherit only, &amp;H10 inherited), Flags (1 ObjectType present, 2 InheritedObjectType
    ''' present), the GUIDs as "{BF967ABA-0DE6-11D0-A285-00AA003049E2}" or "" when absent.
    ''' </summary>
    Public Class AccessControlEntry
        Public ReadOnly Property AccessMask As Integer
        Public ReadOnly Property AceType As Integer
        Public ReadOnly Property AceFlags As Integer
        Public ReadOnly Property Flags As Integer
        Public ReadOnly Property ObjectType As String = ""
        Public ReadOnly Property InheritedObjectType As String = ""
        Public ReadOnly Property Trustee As String

        Friend Sub New(ace As QualifiedAce, names As TrusteeNames)
            AccessMask = ace.AccessMask
            AceType = CInt(ace.AceType)
            AceFlags = CInt(ace.AceFlags)
            Trustee = names.Name(ace.SecurityIdentifier)
            Dim objectAce As ObjectAce = TryCast(ace, ObjectAce)
            If objectAce Is Nothing Then Return
            Flags = CInt(objectAce.ObjectAceFlags)
            If (objectAce.ObjectAceFlags And ObjectAceFlags.ObjectAceTypePresent) <> 0 Then ObjectType = objectAce.ObjectAceType.ToString("B").ToUpperInvariant()
            If (objectAce.ObjectAceFlags And ObjectAceFlags.InheritedObjectAceTypePresent) <> 0 Then InheritedObjectType = objectAce.InheritedObjectAceType.ToString("B").ToUpperInvariant()
        End Sub
    End Class

    ''' <summary>Account names of SIDs, looked up in the domain and among the well-known principals.</summary>
    Friend NotInheritable Class TrusteeNames
        Private ReadOnly mEntry As DirectoryEntry
        Private ReadOnly mNames As New Dictionary(Of String, String)
        Private mDomainName As String

        Public Sub New(entry As DirectoryEntry)
            mEntry = entry
        End Sub

        Public Function Name(sid As SecurityIdentifier) As String
            Dim found As String = Nothing
            If mNames.TryGetValue(sid.Value, found) Then Return found
            Dim conn As LdapConnection = mEntry.Connection()
            Dim domainDn As String = LdapServer.RootDse(conn, "defaultNamingContext")
            Dim configDn As String = LdapServer.RootDse(conn, "configurationNamingContext")
            Dim filter As String = "(objectSid=" & sid.Value & ")"
            For Each e As LdapEntry In LdapServer.Search(conn, domainDn, LdapConnection.SCOPE_SUB, "(&(sAMAccountName=*)" & filter & ")", New String() {"sAMAccountName"}, 1, 0)
                If mDomainName Is Nothing Then
                    For Each crossRef As LdapEntry In LdapServer.Search(conn, "CN=Partitions," & configDn, LdapConnection.SCOPE_ONE, "(nCName=" & domainDn & ")", New String() {"nETBIOSName"}, 1, 0)
                        mDomainName = SchemaInfo.Text(crossRef, "nETBIOSName")
                    Next
                End If
                found = If(sid.Value.StartsWith("S-1-5-32-"), "BUILTIN", mDomainName) & "\" & SchemaInfo.Text(e, "sAMAccountName")
            Next
            If found Is Nothing Then
                For Each e As LdapEntry In LdapServer.Search(conn, "CN=WellKnown Security Principals," & configDn, LdapConnection.SCOPE_ONE, filter, New String() {"cn"}, 1, 0)
                    found = If(sid.Value.StartsWith("S-1-5-"), "NT AUTHORITY\", "") & SchemaInfo.Text(e, "cn")
                Next
            End If
            If found Is Nothing Then found = sid.Value
            mNames(sid.Value) = found
            Return found
        End Function
    End Class

End Namespace
