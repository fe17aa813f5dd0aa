' Stand-in for System.DirectoryServices.DirectorySearcher, SearchResultCollection, SearchResult,
' ResultPropertyCollection, ResultPropertyValueCollection and the SearchScope enum, over LDAP.
' Results carry "adspath" like Windows; values are typed as in a Windows SearchResult.
Imports System.Collections.Specialized
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices

    ''' <summary>
    ''' Base (0), which the real SearchScope has, is not defined here, and Run searches any scope
    ''' other than OneLevel as a subtree.
    ''' </summary>
    Public Enum SearchScope
        OneLevel = 1
        Subtree = 2
    End Enum

    Public Class DirectorySearcher
        Implements IDisposable

        Private ReadOnly mPropertiesToLoad As New StringCollection()

        Public Sub New(searchRoot As DirectoryEntry)
            Me.SearchRoot = searchRoot
        End Sub

        Public Property SearchRoot As DirectoryEntry
        Public Property Filter As String = "(objectClass=*)"
        Public Property PageSize As Integer
        Public Property SizeLimit As Integer
        Public Property SearchScope As SearchScope = SearchScope.Subtree
        ''' <summary>
        ''' Run never reads this property, so no time limit reaches the server; the real searcher
        ''' passes it to the server as the time limit for each page of results.
        ''' </summary>
        Public Property ServerPageTimeLimit As TimeSpan = TimeSpan.FromSeconds(-1)
        Public Property Tombstone As Boolean

        Public ReadOnly Property PropertiesToLoad As StringCollection
            Get
                Return mPropertiesToLoad
            End Get
        End Property

        Public Function FindAll() As SearchResultCollection
            Return New SearchResultCollection(Run(SizeLimit))
        End Function

        ''' <summary>The first result, or Nothing.</summary>
        Public Function FindOne() As SearchResult
            Dim found As List(Of SearchResult) = Run(1)
            Return If(found.Count = 0, Nothing, found(0))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Private Function Run(limit As Integer) As List(Of SearchResult)
            Dim root As DirectoryEntry = SearchRoot
            Dim conn As LdapConnection = root.Connection()
            Dim attrs As String() = Nothing
            If mPropertiesToLoad.Count > 0 Then
                Dim wanted As New List(Of String)
                For Each p As String In mPropertiesToLoad
                    If Not String.Equals(p, "ADsPath", StringComparison.OrdinalIgnoreCase) Then wanted.Add(p)
                Next
                If wanted.Count = 0 Then wanted.Add(LdapConnection.NO_ATTRS)
                attrs = wanted.ToArray()
            End If
            Dim text As String = If(String.IsNullOrEmpty(Filter), "(objectClass=*)", Filter.Trim())
            If Not text.StartsWith("(") Then text = "(" & text & ")"
            Dim scope As Integer = If(SearchScope = SearchScope.OneLevel, LdapConnection.SCOPE_ONE, LdapConnection.SCOPE_SUB)
            Dim schema As SchemaInfo = root.Schema
            Dim results As New List(Of SearchResult)
            For Each e As LdapEntry In LdapServer.Search(conn, root.DistinguishedName(), scope, text, attrs, limit, PageSize, Tombstone)
                results.Add(New SearchResult(root, e, schema))
            Next
            Return results
        End Function
    End Class

    Public Class SearchResultCollection
        Implements IEnumerable, IDisposable

        Private ReadOnly mResults As List(Of SearchResult)

        Friend Sub New(results As List(Of SearchResult))
            mResults = results
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mResults.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As SearchResult
            Get
                Return mResults(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mResults.GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SearchResult
        Private ReadOnly mRoot As DirectoryEntry
        Private ReadOnly mPath As String
        Private ReadOnly mProperties As New ResultPropertyCollection()

        Friend Sub New(root As DirectoryEntry, entry As LdapEntry, schema As SchemaInfo)
            mRoot = root
            mPath = root.Target.PathOf(entry.DN)
            For Each a As LdapAttribute In entry.getAttributeSet()
                mProperties.Add(LdapValues.BaseName(a.Name), LdapValues.Convert(a, schema, LargeIntegerForm.AsLong))
            Next
            mProperties.Add("adspath", New List(Of Object) From {mPath})
        End Sub

        Public ReadOnly Property Path As String
            Get
                Return mPath
            End Get
        End Property

        Public ReadOnly Property Properties As ResultPropertyCollection
            Get
                Return mProperties
            End Get
        End Property

        Public Function GetDirectoryEntry() As DirectoryEntry
            Return New DirectoryEntry(mPath, mRoot.UserName, mRoot.Password)
        End Function
    End Class

    ''' <summary>Property names are kept in lower case and looked up without regard to case, as on Windows.</summary>
    Public Class ResultPropertyCollection
        Private ReadOnly mValues As New Dictionary(Of String, ResultPropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

        Friend Sub Add(name As String, values As List(Of Object))
            mValues(name.ToLowerInvariant()) = New ResultPropertyValueCollection(values)
        End Sub

        ''' <summary>An empty collection for a property the result does not hold.</summary>
        Default Public ReadOnly Property Item(name As String) As ResultPropertyValueCollection
            Get
                Dim v As ResultPropertyValueCollection = Nothing
                If mValues.TryGetValue(name, v) Then Return v
                Return New ResultPropertyValueCollection(New List(Of Object))
            End Get
        End Property

        Public Function Contains(propertyName As String) As Boolean
            Return mValues.ContainsKey(propertyName)
        End Function
    End Class

    Public Class ResultPropertyValueCollection
        Inherits ObjectModel.ReadOnlyCollection(Of Object)

        Friend Sub New(items As List(Of Object))
            MyBase.New(items)
        End Sub
    End Class

End Namespace
