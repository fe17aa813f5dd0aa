' Stand-in for the plumbing under System.DirectoryServices and ADSI's LDAP provider: ADsPaths,
' connections, searches, the schema and the typing of values, over Novell.Directory.Ldap (Mono).
' Friend to this assembly; the public stand-in types are in the other files.
Imports System.Runtime.InteropServices
Imports Novell.Directory.Ldap
Imports System.DirectoryServices.ActiveDirectory

Namespace System.DirectoryServices

    ''' <summary>An ADsPath: LDAP://server[:port]/DN, GC://..., LDAP://server/RootDSE, LDAP://DN.</summary>
    Friend NotInheritable Class LdapPath
        Public Scheme As String
        ''' <summary>The server as written in the path; Nothing when the path names none.</summary>
        Public WrittenServer As String
        Public Server As String
        Public Port As Integer
        ''' <summary>The object's DN; "" for the RootDSE; Nothing for the server's default naming context.</summary>
        Public DN As String
        Public IsRootDse As Boolean

        Public Shared Function Parse(path As String) As LdapPath
            If String.IsNullOrEmpty(path) Then Throw LdapErrors.BadPath(path)
            Dim i As Integer = path.IndexOf("://", StringComparison.Ordinal)
            If i < 0 Then Throw LdapErrors.BadPath(path)
            Dim p As New LdapPath
            p.Scheme = path.Substring(0, i).ToUpperInvariant()
            If p.Scheme <> "LDAP" AndAlso p.Scheme <> "GC" Then Throw LdapErrors.BadPath(path)
            p.Port = If(p.Scheme = "GC", 3268, 389)
            Dim rest As String = path.Substring(i + 3)
            ' the server ends at the first "/" that is not escaped as "\/"
            Dim cut As Integer = -1
            Dim k As Integer = 0
            While k < rest.Length
                If rest(k) = "\"c Then
                    k += 2
                    Continue While
                End If
                If rest(k) = "/"c Then
                    cut = k
                    Exit While
                End If
                k += 1
            End While
            Dim first As String = If(cut < 0, rest, rest.Substring(0, cut))
            Dim dn As String = If(cut < 0, Nothing, rest.Substring(cut + 1))
            If dn Is Nothing AndAlso (first.Contains("=") OrElse String.Equals(first, "RootDSE", StringComparison.OrdinalIgnoreCase)) Then
                dn = first
                first = Nothing
            End If
            If Not String.IsNullOrEmpty(first) Then
                p.WrittenServer = first
                Dim colon As Integer = first.LastIndexOf(":"c)
                If colon > 0 AndAlso first.IndexOf(":"c) = colon Then
                    p.Port = Integer.Parse(first.Substring(colon + 1))
                    first = first.Substring(0, colon)
                End If
                p.Server = first
            End If
            If dn IsNot Nothing Then
                dn = dn.Replace("\/", "/")
                If String.Equals(dn, "RootDSE", StringComparison.OrdinalIgnoreCase) Then
                    p.IsRootDse = True
                    dn = ""
                ElseIf dn.Length = 0 Then
                    dn = Nothing
                End If
            End If
            p.DN = dn
            If p.Server Is Nothing Then
                ' serverless: the domain that the DN's DC= components name
                p.Server = DnsNameOfDN(dn)
                If String.IsNullOrEmpty(p.Server) Then Throw LdapErrors.ServerDown(path, Nothing)
            End If
            Return p
        End Function

        ''' <summary>"CN=x,DC=corp,DC=test" gives "corp.test".</summary>
        Public Shared Function DnsNameOfDN(dn As String) As String
            If String.IsNullOrEmpty(dn) Then Return Nothing
            Dim parts As New List(Of String)
            For Each rdn As String In LdapDN.explodeDN(dn, False)
                If rdn.StartsWith("DC=", StringComparison.OrdinalIgnoreCase) Then parts.Add(rdn.Substring(3))
            Next
            Return String.Join(".", parts)
        End Function

        ''' <summary>The ADsPath of another object on the same server, written the way this path names the server.</summary>
        Public Function PathOf(objectDn As String) As String
            Dim dnPart As String = objectDn.Replace("/", "\/")
            If WrittenServer Is Nothing Then Return Scheme & "://" & dnPart
            Return Scheme & "://" & WrittenServer & "/" & dnPart
        End Function
    End Class

    ''' <summary>Windows error numbers (HRESULTs) for directory failures, as ADSI raises them.</summary>
    Friend NotInheritable Class LdapErrors
        Public Const ServerNotOperational As Integer = &H8007203A
        Public Const LogonFailure As Integer = &H8007052E
        Public Const NoSuchObject As Integer = &H80072030
        Public Const AccessDenied As Integer = &H80070005
        Public Const OperationsError As Integer = &H80072020
        Public Const PropertyNotFound As Integer = &H8000500D
        Public Const BadPathName As Integer = &H80005000
        Public Const Failure As Integer = &H80004005

        Public Shared Function BadPath(path As String) As COMException
            Return New COMException("An invalid directory pathname was passed: " & path, BadPathName)
        End Function

        Public Shared Function ServerDown(server As String, inner As Exception) As COMException
            ' The inner argument is not used, so the returned exception has no InnerException and
            ' carries only this message and the HRESULT.
            Return New COMException("The server is not operational. (" & server & ")", ServerNotOperational)
        End Function

        Public Shared Function NotFound() As COMException
            Return New COMException("There is no such object on the server.", NoSuchObject)
        End Function

        Public Shared Function FromLdap(ex As LdapException) As COMException
            Select Case ex.ResultCode
                Case LdapException.INVALID_CREDENTIALS
                    Return New COMException("Logon failure: unknown user name or bad password.", LogonFailure)
                Case LdapException.NO_SUCH_OBJECT
                    Return NotFound()
                Case LdapException.INSUFFICIENT_ACCESS_RIGHTS
                    Return New COMException("Access is denied.", AccessDenied)
                Case LdapException.CONNECT_ERROR, LdapException.SERVER_DOWN
                    Return New COMException("The server is not operational.", ServerNotOperational)
                Case LdapException.OPERATIONS_ERROR
                    Return New COMException("An operations error occurred. " & ex.LdapErrorMessage, OperationsError)
                Case Else
                    Return New COMException(ex.Message & " " & ex.LdapErrorMessage, Failure)
            End Select
        End Function
    End Class

    ''' <summary>Open LDAP connections, one per server and credentials, reused as ADSI reuses them.</summary>
    Friend NotInheritable Class LdapServer
        Private Shared ReadOnly Pool As New Dictionary(Of String, LdapConnection)(StringComparer.OrdinalIgnoreCase)
        Private Const PagedResultsOid As String = "1.2.840.113556.1.4.319"
        Private Const ShowDeletedOid As String = "1.2.840.113556.1.4.417"

        ''' <summary>Connects and, with a user name, binds (simple bind); without one the connection stays anonymous.</summary>
        Public Shared Function Open(server As String, port As Integer, user As String, password As String) As LdapConnection
            Dim key As String = server & ":" & port & "|" & user & "|" & password
            SyncLock Pool
                Dim conn As LdapConnection = Nothing
                If Pool.TryGetValue(key, conn) AndAlso conn.Connected Then Return conn
                conn = New LdapConnection()
                Try
                    conn.Connect(server, port)
                Catch ex As Exception
                    Throw LdapErrors.ServerDown(server, ex)
                End Try
                ' Without a user name the connection stays anonymous here. A real DirectoryEntry
                ' without credentials binds as the current Windows user instead.
                If Not String.IsNullOrEmpty(user) Then
                    Try
                        ' This is always a simple bind with the password as given, whatever
                        ' AuthenticationTypes the entry was made with. ADSI with
                        ' AuthenticationTypes.Secure, which DirectoryEntry uses by default,
                        ' authenticates through Windows security (Negotiate) instead.
                        conn.Bind(3, user, password)
                    Catch ex As LdapException
                        conn.Disconnect()
                        Throw LdapErrors.FromLdap(ex)
                    End Try
                End If
                Pool(key) = conn
                Return conn
            End SyncLock
        End Function

        ''' <summary>
        ''' Runs a search and returns every entry. Referrals (continuation references) are skipped,
        ''' a size limit ends the search without error, pageSize &gt; 0 pages with the paged-results control,
        ''' showDeleted adds the show-deleted control (deleted objects come back too).
        ''' </summary>
        Public Shared Function Search(conn As LdapConnection, baseDn As String, scope As Integer, filter As String,
                                      attrs As String(), sizeLimit As Integer, pageSize As Integer,
                                      Optional showDeleted As Boolean = False) As List(Of LdapEntry)
            Dim found As New List(Of LdapEntry)
            Dim cookie As Byte() = New Byte() {}
            SyncLock conn
                Do
                    Dim cons As LdapSearchConstraints = CType(conn.SearchConstraints.Clone(), LdapSearchConstraints)
                    cons.MaxResults = sizeLimit
                    ' References to other servers are always dropped here. The real
                    ' DirectorySearcher chases external referrals by default (ReferralChasing
                    ' External).
                    cons.ReferralFollowing = False
                    Dim controls As New List(Of LdapControl)
                    If pageSize > 0 Then controls.Add(PagedControl(pageSize, cookie))
                    If showDeleted Then controls.Add(New LdapControl(ShowDeletedOid, True, Nothing))
                    If controls.Count > 0 Then cons.setControls(controls.ToArray())
                    Dim results As LdapSearchResults
                    Try
                        results = conn.Search(baseDn, scope, filter, attrs, False, cons)
                        While results.hasMore()
                            Try
                                found.Add(results.next())
                            Catch ex As LdapReferralException
                                ' a reference into another partition: not followed
                            End Try
                        End While
                    Catch ex As LdapException When ex.ResultCode = LdapException.SIZE_LIMIT_EXCEEDED
                        Exit Do
                    Catch ex As LdapException
                        Throw LdapErrors.FromLdap(ex)
                    End Try
                    If pageSize <= 0 Then Exit Do
                    cookie = PagedCookie(results.ResponseControls)
                Loop While cookie IsNot Nothing AndAlso cookie.Length > 0
            End SyncLock
            Return found
        End Function

        ''' <summary>Reads one object (base scope); Nothing when it is not there.</summary>
        Public Shared Function Read(conn As LdapConnection, dn As String, attrs As String()) As LdapEntry
            Dim found As List(Of LdapEntry) = Search(conn, dn, LdapConnection.SCOPE_BASE, "(objectClass=*)", attrs, 0, 0)
            Return If(found.Count = 0, Nothing, found(0))
        End Function

        ''' <summary>A RootDSE attribute as text.</summary>
        Public Shared Function RootDse(conn As LdapConnection, name As String) As String
            Dim e As LdapEntry = Read(conn, "", New String() {name})
            If e Is Nothing Then Return Nothing
            Dim a As LdapAttribute = e.getAttribute(name)
            Return If(a Is Nothing, Nothing, a.StringValue)
        End Function

        Private Shared Function PagedControl(size As Integer, cookie As Byte()) As LdapControl
            Dim body As New List(Of Byte)
            body.AddRange(Ber.Tlv(&H2, Ber.IntegerBytes(size)))
            body.AddRange(Ber.Tlv(&H4, cookie))
            Return New LdapControl(PagedResultsOid, False, Ber.ToSBytes(Ber.Tlv(&H30, body.ToArray())))
        End Function

        Private Shared Function PagedCookie(controls As LdapControl()) As Byte()
            If controls Is Nothing Then Return Nothing
            For Each c As LdapControl In controls
                If c.ID = PagedResultsOid Then
                    Dim value As Byte() = Ber.ToBytes(c.getValue())
                    Dim pos As Integer = 0
                    Ber.ReadHeader(value, pos)          ' SEQUENCE
                    Dim n As Integer = Ber.ReadHeader(value, pos)   ' INTEGER size estimate
                    pos += n
                    n = Ber.ReadHeader(value, pos)      ' OCTET STRING cookie
                    Dim result(n - 1) As Byte
                    Array.Copy(value, pos, result, 0, n)
                    Return result
                End If
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>The little BER the paged-results control needs.</summary>
    Friend NotInheritable Class Ber
        Public Shared Function Tlv(tag As Byte, content As Byte()) As Byte()
            Dim out As New List(Of Byte)
            out.Add(tag)
            If content.Length < &H80 Then
                out.Add(CByte(content.Length))
            Else
                Dim len As New List(Of Byte)
                Dim n As Integer = content.Length
                While n > 0
                    len.Insert(0, CByte(n And &HFF))
                    n >>= 8
                End While
                out.Add(CByte(&H80 Or len.Count))
                out.AddRange(len)
            End If
            out.AddRange(content)
            Return out.ToArray()
        End Function

        Public Shared Function IntegerBytes(value As Integer) As Byte()
            Dim b As New List(Of Byte)
            Do
                b.Insert(0, CByte(value And &HFF))
                value >>= 8
            Loop While value > 0
            If (b(0) And &H80) <> 0 Then b.Insert(0, 0)
            Return b.ToArray()
        End Function

        ''' <summary>Reads a tag and length at pos, leaves pos at the content and returns its length.</summary>
        Public Shared Function ReadHeader(data As Byte(), ByRef pos As Integer) As Integer
            pos += 1
            Dim first As Integer = data(pos)
            pos += 1
            If first < &H80 Then Return first
            Dim n As Integer = 0
            For i As Integer = 1 To first And &H7F
                n = (n << 8) Or data(pos)
                pos += 1
            Next
            Return n
        End Function

        Public Shared Function ToBytes(value As SByte()) As Byte()
            If value Is Nothing Then Return New Byte() {}
            Dim b(value.Length - 1) As Byte
            Buffer.BlockCopy(value, 0, b, 0, value.Length)
            Return b
        End Function

        Public Shared Function ToSBytes(value As Byte()) As SByte()
            Dim b(value.Length - 1) As SByte
            Buffer.BlockCopy(value, 0, b, 0, value.Length)
            Return b
        End Function
    End Class

    ''' <summary>One attributeSchema object.</summary>
    Friend NotInheritable Class AttributeDef
        Public Name As String
        Public CommonName As String
        Public Syntax As ActiveDirectorySyntax
        Public IsSingleValued As Boolean
        Public IsInGlobalCatalog As Boolean
    End Class

    ''' <summary>The schema of one server: every attribute's syntax, read once from the schema partition.</summary>
    Friend NotInheritable Class SchemaInfo
        Private Shared ReadOnly Cache As New Dictionary(Of String, SchemaInfo)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Attributes As New Dictionary(Of String, AttributeDef)(StringComparer.OrdinalIgnoreCase)
        Public SchemaDN As String

        ''' <summary>Nothing when the schema cannot be read with this connection (anonymous).</summary>
        Public Shared Function [For](conn As LdapConnection, server As String, port As Integer) As SchemaInfo
            Dim key As String = server & ":" & port
            SyncLock Cache
                Dim s As SchemaInfo = Nothing
                If Cache.TryGetValue(key, s) Then Return s
                Try
                    s = Load(conn)
                Catch ex As Exception
                    Return Nothing
                End Try
                If s.Attributes.Count > 0 Then Cache(key) = s
                Return s
            End SyncLock
        End Function

        Private Shared Function Load(conn As LdapConnection) As SchemaInfo
            Dim s As New SchemaInfo
            s.SchemaDN = LdapServer.RootDse(conn, "schemaNamingContext")
            Dim attrs As String() = {"lDAPDisplayName", "cn", "attributeSyntax", "oMSyntax", "oMObjectClass", "isSingleValued", "isMemberOfPartialAttributeSet"}
            For Each e As LdapEntry In LdapServer.Search(conn, s.SchemaDN, LdapConnection.SCOPE_ONE, "(objectClass=attributeSchema)", attrs, 0, 1000)
                Dim d As New AttributeDef
                d.Name = Text(e, "lDAPDisplayName")
                If d.Name Is Nothing Then Continue For
                d.CommonName = Text(e, "cn")
                d.IsSingleValued = String.Equals(Text(e, "isSingleValued"), "TRUE", StringComparison.OrdinalIgnoreCase)
                d.IsInGlobalCatalog = String.Equals(Text(e, "isMemberOfPartialAttributeSet"), "TRUE", StringComparison.OrdinalIgnoreCase)
                Dim omClass As LdapAttribute = e.getAttribute("oMObjectClass")
                d.Syntax = SyntaxOf(Text(e, "attributeSyntax"), CInt(Val(Text(e, "oMSyntax"))),
                                    If(omClass Is Nothing, Nothing, Ber.ToBytes(omClass.ByteValue)))
                s.Attributes(d.Name) = d
            Next
            Return s
        End Function

        Public Shared Function Text(e As LdapEntry, name As String) As String
            Dim a As LdapAttribute = e.getAttribute(name)
            Return If(a Is Nothing, Nothing, a.StringValue)
        End Function

        ' oMObjectClass of DN-Binary and DN-String (1.2.840.113556.1.1.1.11 / .12)
        Private Shared ReadOnly DnBinaryClass As Byte() = {&H2A, &H86, &H48, &H86, &HF7, &H14, &H1, &H1, &H1, &HB}
        Private Shared ReadOnly DnStringClass As Byte() = {&H2A, &H86, &H48, &H86, &HF7, &H14, &H1, &H1, &H1, &HC}

        ''' <summary>attributeSyntax + oMSyntax (+ oMObjectClass) to the ActiveDirectorySyntax value.</summary>
        Private Shared Function SyntaxOf(attributeSyntax As String, omSyntax As Integer, omObjectClass As Byte()) As ActiveDirectorySyntax
            Select Case attributeSyntax
                Case "2.5.5.1" : Return ActiveDirectorySyntax.DN
                Case "2.5.5.2" : Return ActiveDirectorySyntax.Oid
                Case "2.5.5.3" : Return ActiveDirectorySyntax.CaseExactString
                Case "2.5.5.4" : Return ActiveDirectorySyntax.CaseIgnoreString
                Case "2.5.5.5" : Return If(omSyntax = 22, ActiveDirectorySyntax.IA5String, ActiveDirectorySyntax.PrintableString)
                Case "2.5.5.6" : Return ActiveDirectorySyntax.NumericString
                Case "2.5.5.7" : Return If(SameBytes(omObjectClass, DnBinaryClass), ActiveDirectorySyntax.DNWithBinary, ActiveDirectorySyntax.ORName)
                Case "2.5.5.8" : Return ActiveDirectorySyntax.Bool
                Case "2.5.5.9" : Return If(omSyntax = 10, ActiveDirectorySyntax.Enumeration, ActiveDirectorySyntax.Int)
                Case "2.5.5.10" : Return If(omSyntax = 127, ActiveDirectorySyntax.ReplicaLink, ActiveDirectorySyntax.OctetString)
                Case "2.5.5.11" : Return If(omSyntax = 23, ActiveDirectorySyntax.UtcTime, ActiveDirectorySyntax.GeneralizedTime)
                Case "2.5.5.12" : Return ActiveDirectorySyntax.DirectoryString
                Case "2.5.5.13" : Return ActiveDirectorySyntax.PresentationAddress
                Case "2.5.5.14" : Return If(SameBytes(omObjectClass, DnStringClass), ActiveDirectorySyntax.DNWithString, ActiveDirectorySyntax.AccessPointDN)
                Case "2.5.5.15" : Return ActiveDirectorySyntax.SecurityDescriptor
                Case "2.5.5.16" : Return ActiveDirectorySyntax.Int64
                Case "2.5.5.17" : Return ActiveDirectorySyntax.Sid
                Case Else : Return ActiveDirectorySyntax.DirectoryString
            End Select
        End Function

        Private Shared Function SameBytes(a As Byte(), b As Byte()) As Boolean
            If a Is Nothing OrElse a.Length <> b.Length Then Return False
            For i As Integer = 0 To a.Length - 1
                If a(i) <> b(i) Then Return False
            Next
            Return True
        End Function
    End Class

    ''' <summary>How a value comes back: SearchResult gives Int64 as Long, DirectoryEntry and ADSI as IADsLargeInteger.</summary>
    Friend Enum LargeIntegerForm
        AsLong
        AsLargeInteger
    End Enum

    ''' <summary>Turns an LDAP attribute into values typed as Windows gives them, by the attribute's syntax.</summary>
    Friend NotInheritable Class LdapValues
        Public Shared Function Convert(attr As LdapAttribute, schema As SchemaInfo, form As LargeIntegerForm) As List(Of Object)
            Dim values As New List(Of Object)
            Dim def As AttributeDef = Nothing
            Dim syntax As ActiveDirectorySyntax = ActiveDirectorySyntax.DirectoryString
            If schema IsNot Nothing AndAlso schema.Attributes.TryGetValue(BaseName(attr.Name), def) Then syntax = def.Syntax
            Select Case syntax
                ' Security descriptors come back as byte arrays in both forms, as a SearchResult
                ' gives them. Through DirectoryEntry.Properties, ADSI gives an
                ' IADsSecurityDescriptor COM object instead.
                Case ActiveDirectorySyntax.OctetString, ActiveDirectorySyntax.Sid, ActiveDirectorySyntax.SecurityDescriptor, ActiveDirectorySyntax.ReplicaLink
                    For Each v As SByte() In attr.ByteValueArray
                        values.Add(Ber.ToBytes(v))
                    Next
                Case Else
                    For Each s As String In attr.StringValueArray
                        values.Add(Typed(s, syntax, form))
                    Next
            End Select
            Return values
        End Function

        Private Shared Function Typed(s As String, syntax As ActiveDirectorySyntax, form As LargeIntegerForm) As Object
            Select Case syntax
                Case ActiveDirectorySyntax.Bool
                    Return String.Equals(s, "TRUE", StringComparison.OrdinalIgnoreCase)
                Case ActiveDirectorySyntax.Int, ActiveDirectorySyntax.Enumeration
                    Dim l As Long = Long.Parse(s)
                    If l > Integer.MaxValue Then l -= 4294967296L
                    Return CInt(l)
                Case ActiveDirectorySyntax.Int64
                    Dim l As Long = Long.Parse(s)
                    If form = LargeIntegerForm.AsLargeInteger Then Return New Global.ActiveDs.LargeInteger(l)
                    Return l
                Case ActiveDirectorySyntax.GeneralizedTime, ActiveDirectorySyntax.UtcTime
                    Return ParseTime(s)
                ' DN-Binary and DN-String values stay plain strings here even in the
                ' DirectoryEntry form. In that form ADSI gives IADsDNWithBinary and
                ' IADsDNWithString COM objects.
                Case Else
                    Return s
            End Select
        End Function

        ''' <summary>Generalized time "20240131120000.0Z" or UTC time "240131120000Z", as a UTC Date.</summary>
        Public Shared Function ParseTime(s As String) As Date
            Dim digits As String = s.TrimEnd("Z"c, "z"c)
            Dim dot As Integer = digits.IndexOf("."c)
            If dot >= 0 Then digits = digits.Substring(0, dot)
            Dim year As Integer, at As Integer
            If digits.Length >= 14 Then
                year = Integer.Parse(digits.Substring(0, 4)) : at = 4
            Else
                year = Integer.Parse(digits.Substring(0, 2)) : at = 2
                year += If(year < 50, 2000, 1900)
            End If
            Return New Date(year, Integer.Parse(digits.Substring(at, 2)), Integer.Parse(digits.Substring(at + 2, 2)),
                            Integer.Parse(digits.Substring(at + 4, 2)), Integer.Parse(digits.Substring(at + 6, 2)),
                            If(digits.Length >= at + 10, Integer.Parse(digits.Substring(at + 8, 2)), 0), DateTimeKind.Utc)
        End Function

        ''' <summary>"member;range=0-1499" gives "member".</summary>
        Public Shared Function BaseName(name As String) As String
            Dim semi As Integer = name.IndexOf(";"c)
            Return If(semi < 0, name, name.Substring(0, semi))
        End Function
    End Class

End Namespace
