' Stand-in for ADSI's LDAP provider as the parts reach it late-bound: GetObject("LDAP:") and
' GetObject("LDAP://...") (and "winmgmts:" monikers, handed to the WbemScripting stand-in),
' the namespace object's OpenDSObject, the IADs members the parts call (Get, GetInfoEx, Class,
' Name), IADsLargeInteger values, and the ADsDSOObject (ADO "Active Directory Provider") query
' entry point. Built over the DirectoryEntry stand-in.
Imports System.Data
Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports Novell.Directory.Ldap

''' <summary>
''' Stand-in for Microsoft.VisualBasic.Interaction.GetObject. A module of the global namespace, so
''' an unqualified GetObject in any namespace of a project that references this assembly binds
''' here before the Microsoft.VisualBasic import. Other monikers go on to Interaction.GetObject.
''' </summary>
Public Module ComMonikers
    Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        If PathName IsNot Nothing Then
            Dim upper As String = PathName.ToUpperInvariant()
            If upper = "LDAP:" OrElse upper = "GC:" Then Return New ActiveDs.AdsNamespace()
            If upper.StartsWith("LDAP://") OrElse upper.StartsWith("GC://") Then Return ActiveDs.AdsObject.Open(PathName, Nothing, Nothing)
            If upper.StartsWith("WINMGMTS:") Then Return Wmi(PathName.Substring("winmgmts:".Length))
        End If
        Return Interaction.GetObject(PathName, [Class])
    End Function

    ''' <summary>"{security}!\\host\namespace": the locator's ConnectServer(host, namespace).</summary>
    Private Function Wmi(moniker As String) As Object
        Dim bang As Integer = moniker.IndexOf("!"c)
        If moniker.StartsWith("{") AndAlso bang >= 0 Then moniker = moniker.Substring(bang + 1)
        Dim host As String = "."
        If moniker.StartsWith("\\") OrElse moniker.StartsWith("//") Then
            Dim rest As String = moniker.Substring(2)
            Dim cut As Integer = rest.IndexOfAny(New Char() {"\"c, "/"c})
            host = If(cut < 0, rest, rest.Substring(0, cut))
            moniker = If(cut < 0, "", rest.Substring(cut + 1))
        End If
        Dim ns As String = If(moniker.Length = 0, "root\cimv2", moniker.TrimStart("\"c, "/"c))
        Return Interaction.CreateObject("WbemScripting.SWbemLocator").ConnectServer(host, ns)
    End Function
End Module

Namespace ActiveDs

    ''' <summary>The "LDAP:" / "GC:" namespace object.</summary>
    Public Class AdsNamespace
        ''' <summary>Binds to the object with the credentials (simple bind) and checks that it exists.</summary>
        Public Function OpenDSObject(lpszDNName As String, lpszUserName As String, lpszPassword As String, lnReserved As Integer) As Object
            Return AdsObject.Open(lpszDNName, lpszUserName, lpszPassword)
        End Function
    End Class

    ''' <summary>A bound directory object with its property cache (IADs).</summary>
    Partial Public Class AdsObject
        Private ReadOnly mEntry As DirectoryEntry

        Friend Sub New(entry As DirectoryEntry)
            mEntry = entry
        End Sub

        Friend Shared Function Open(path As String, user As String, password As String) As AdsObject
            Dim entry As New DirectoryEntry(path, user, password)
            entry.Bind()
            Return New AdsObject(entry)
        End Function

        ''' <summary>
        ''' One value as is, several as an Object(), a security descriptor as IADsSecurityDescriptor;
        ''' a property not in the cache raises E_ADS_PROPERTY_NOT_FOUND.
        ''' </summary>
        Public Function [Get](bstrName As String) As Object
            Dim values As List(Of Object) = mEntry.Values(bstrName, LargeIntegerForm.AsLargeInteger)
            If values.Count = 0 Then Throw New COMException("The directory property cannot be found in the cache.", LdapErrors.PropertyNotFound)
            Dim def As AttributeDef = Nothing
            If mEntry.Schema.Attributes.TryGetValue(bstrName, def) AndAlso def.Syntax = ActiveDirectory.ActiveDirectorySyntax.SecurityDescriptor Then Return New SecurityDescriptor(CType(values(0), Byte()), mEntry)
            If values.Count = 1 Then Return values(0)
            Return values.ToArray()
        End Function

        ''' <summary>Loads the named properties, constructed ones included, into the cache.</summary>
        Public Sub GetInfoEx(vProperties As Object, lnReserved As Integer)
            Dim names As New List(Of String)
            For Each n As Object In CType(vProperties, IEnumerable)
                names.Add(CStr(n))
            Next
            mEntry.Load(names.ToArray())
        End Sub

        ''' <summary>The object's most specific class.</summary>
        Public ReadOnly Property [Class] As String
            Get
                Dim classes As List(Of Object) = mEntry.Values("objectClass", LargeIntegerForm.AsLargeInteger)
                Return If(classes.Count = 0, Nothing, CStr(classes(classes.Count - 1)))
            End Get
        End Property

        ''' <summary>The relative name, e.g. "CN=John Doe".</summary>
        Public ReadOnly Property Name As String
            Get
                Dim dn As String = mEntry.DistinguishedName()
                If String.IsNullOrEmpty(dn) Then Return dn
                Return LdapDN.explodeDN(dn, False)(0)
            End Get
        End Property
    End Class

    ''' <summary>An Int64 directory value as IADsLargeInteger: HighPart and LowPart are the signed halves.</summary>
    Public Class LargeInteger
        Implements IADsLargeInteger

        Private mHigh As Integer
        Private mLow As Integer

        Friend Sub New(value As Long)
            mHigh = CInt(value >> 32)
            Dim low As Long = value And &HFFFFFFFFL
            mLow = CInt(If(low > Integer.MaxValue, low - 4294967296L, low))
        End Sub

        Public Property HighPart As Integer Implements IADsLargeInteger.HighPart
            Get
                Return mHigh
            End Get
            Set(value As Integer)
                mHigh = value
            End Set
        End Property

        Public Property LowPart As Integer Implements IADsLargeInteger.LowPart
            Get
                Return mLow
            End Get
            Set(value As Integer)
                mLow = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Entry point for the ADsDSOObject OLE DB provider ("Active Directory Provider") that ADO
    ''' connections open: runs one query in the ADSI LDAP dialect and returns its rows.
    ''' </summary>
    Public Module ADsDSOObject
        ''' <summary>
        ''' commandText is "&lt;LDAP://server/DN&gt;;filter;attr1,attr2,...;scope" (scope base, onelevel or
        ''' subtree; subtree when left out). Returns one column per attribute, in the order asked,
        ''' ADsPath included when asked; a single-valued attribute holds its value, a multi-valued
        ''' one an Object() of its values, a missing one DBNull. Int64 values are IADsLargeInteger,
        ''' octet strings Byte(), times Date. userName Nothing or "" searches anonymously; pageSize
        ''' &gt; 0 pages the search. Failures raise COMException with the ADSI error number.
        ''' </summary>
        Public Function Execute(commandText As String, userName As String, password As String, Optional pageSize As Integer = 0) As DataTable
            Dim parts As String() = commandText.Split(";"c)
            Dim path As String = parts(0).Trim().TrimStart("<"c).TrimEnd(">"c)
            Dim filter As String = If(parts.Length > 1 AndAlso parts(1).Trim().Length > 0, parts(1).Trim(), "(objectClass=*)")
            Dim names As New List(Of String)
            If parts.Length > 2 Then
                For Each n As String In parts(2).Split(","c)
                    If n.Trim().Length > 0 Then names.Add(n.Trim())
                Next
            End If
            Dim scopeText As String = If(parts.Length > 3, parts(3).Trim().ToLowerInvariant(), "subtree")
            Dim scope As Integer = LdapConnection.SCOPE_SUB
            If scopeText = "base" Then scope = LdapConnection.SCOPE_BASE
            If scopeText = "onelevel" Then scope = LdapConnection.SCOPE_ONE

            Dim root As New DirectoryEntry(path, userName, password)
            Dim attrs As New List(Of String)
            For Each n As String In names
                If Not String.Equals(n, "ADsPath", StringComparison.OrdinalIgnoreCase) Then attrs.Add(n)
            Next
            If attrs.Count = 0 Then attrs.Add(LdapConnection.NO_ATTRS)
            If Not filter.StartsWith("(") Then filter = "(" & filter & ")"

            Dim table As New DataTable()
            For Each n As String In names
                table.Columns.Add(n, GetType(Object))
            Next
            Dim schema As SchemaInfo = root.Schema
            For Each e As LdapEntry In LdapServer.Search(root.Connection(), root.DistinguishedName(), scope, filter, attrs.ToArray(), 0, pageSize)
                Dim row As DataRow = table.NewRow()
                For Each n As String In names
                    If String.Equals(n, "ADsPath", StringComparison.OrdinalIgnoreCase) Then
                        row(n) = root.Target.PathOf(e.DN)
                        Continue For
                    End If
                    Dim a As LdapAttribute = e.getAttribute(n)
                    If a Is Nothing Then
                        row(n) = DBNull.Value
                        Continue For
                    End If
                    Dim values As List(Of Object) = LdapValues.Convert(a, schema, LargeIntegerForm.AsLargeInteger)
                    Dim def As AttributeDef = Nothing
                    Dim singleValued As Boolean = schema IsNot Nothing AndAlso schema.Attributes.TryGetValue(n, def) AndAlso def.IsSingleValued
                    row(n) = If(singleValued, values(0), CObj(values.ToArray()))
                Next
                table.Rows.Add(row)
            Next
            Return table
        End Function
    End Module

End Namespace
