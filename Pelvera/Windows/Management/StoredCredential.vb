Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Xml

Namespace Pelvera.Windows.Management

    ''' <summary>
    ''' Saved in the XML file by member name, not by number, so renaming a member leaves existing
    ''' entries unmatched by FindEntry.
    ''' </summary>
    Public Enum StoredCredentialType
        Generic = 1
        DomainPassword = 2
    End Enum

    Public Enum StoredCredentialPersistence
        Session = 1
        LocalMachine = 2
        Enterprise = 3
    End Enum

    ''' <summary>
    ''' One entry of the user's credential store. Windows' credential manager can't be had here,
    ''' so the store is an XML file under the user's profile (see <see cref="StoreFilePath"/>);
    ''' the password is kept as the caller gives it (ProfileManagerBase encrypts it first).
    ''' </summary>
    Public Class StoredCredential
        Implements IDisposable

        ''' <summary>
        ''' TargetName together with Type identifies an entry in the store; the target is matched
        ''' ignoring case.
        ''' </summary>
        Public Property TargetName As String
        Public Property Type As StoredCredentialType
        Public Property UserName As String
        Public Property Password As SecureString
        Public Property Persistence As StoredCredentialPersistence
        Public Property Description As String

        Public Sub New(ByVal target As String, ByVal credentialType As StoredCredentialType)
            TargetName = target
            Type = credentialType
        End Sub

        Public Sub New(ByVal target As String, ByVal credentialType As StoredCredentialType, ByVal user As String,
                       ByVal secret As SecureString, ByVal persist As StoredCredentialPersistence, ByVal text As String)
            Me.New(target, credentialType)
            UserName = user
            ' The entry keeps its own copy, which Dispose releases, so the caller still owns and
            ' must dispose secret. A Nothing secret throws here.
            Password = secret.Copy()
            Persistence = persist
            Description = text
        End Sub

        ''' <summary>%APPDATA%\Pelvera\StoredCredentials.xml</summary>
        Public Shared ReadOnly Property StoreFilePath As String
            Get
                ' Computed on every call; the Pelvera folder need not exist until SaveStore
                ' creates it.
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Pelvera", "StoredCredentials.xml")
            End Get
        End Property

        ''' <summary>Reads this entry from the store; throws when there is none.</summary>
        Public Sub Load()
            ' Only UserName, Description, Persistence and Password are filled. TargetName and Type
            ' must already be set by the constructor, since they are the lookup key.
            Dim node As XmlElement = FindEntry(LoadStore(), TargetName, Type)
            If node Is Nothing Then Throw New InvalidOperationException("No stored credential for " & TargetName)
            ReadFrom(node)
        End Sub

        ''' <summary>Takes this entry's values from its element of the store.</summary>
        Friend Sub ReadFrom(ByVal node As XmlElement)
            UserName = node.GetAttribute("UserName")
            Description = node.GetAttribute("Description")
            ' A missing Persistence attribute reads as an empty string, which Enum.Parse rejects
            ' with an ArgumentException.
            Persistence = CType([Enum].Parse(GetType(StoredCredentialPersistence), node.GetAttribute("Persistence")), StoredCredentialPersistence)
            Password = New SecureString()
            ' The attribute holds the text Save wrote through ToPlain; a missing attribute leaves
            ' an empty SecureString.
            For Each c As Char In node.GetAttribute("Password")
                Password.AppendChar(c)
            Next
        End Sub

        ''' <summary>Writes this entry, replacing one with the same target and type.</summary>
        Public Sub Save()
            ' Every save reloads and rewrites the whole file, so other entries are carried over as
            ' they are on disk at this moment.
            Dim doc As XmlDocument = LoadStore()
            Dim node As XmlElement = FindEntry(doc, TargetName, Type)
            If node Is Nothing Then
                ' On the first save LoadStore has built an empty StoredCredentials root, so the
                ' new element becomes its first child.
                node = doc.CreateElement("Credential")
                doc.DocumentElement.AppendChild(node)
            End If
            node.SetAttribute("TargetName", TargetName)
            node.SetAttribute("Type", Type.ToString())
            node.SetAttribute("UserName", UserName)
            node.SetAttribute("Persistence", Persistence.ToString())
            node.SetAttribute("Description", Description)
            ' Written as given. A Nothing Password, for example after Dispose, is saved as an
            ' empty string.
            node.SetAttribute("Password", ToPlain(Password))
            SaveStore(doc)
        End Sub

        Public Shared Function Exists(ByVal target As String, ByVal credentialType As StoredCredentialType) As Boolean
            Return FindEntry(LoadStore(), target, credentialType) IsNot Nothing
        End Function

        Public Shared Sub Delete(ByVal target As String, ByVal credentialType As StoredCredentialType)
            Dim doc As XmlDocument = LoadStore()
            Dim node As XmlElement = FindEntry(doc, target, credentialType)
            ' Like Load, a missing entry throws. Only the first match is removed, since FindEntry
            ' stops there.
            If node Is Nothing Then Throw New InvalidOperationException("No stored credential for " & target)
            node.ParentNode.RemoveChild(node)
            SaveStore(doc)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The entry stays usable afterwards, but Password is Nothing, so a later Save would
            ' write an empty password.
            If Password IsNot Nothing Then Password.Dispose()
            Password = Nothing
        End Sub

        Friend Shared Function LoadStore() As XmlDocument
            Dim doc As New XmlDocument()
            ' A missing file gives an in-memory document with an empty root, and nothing is
            ' written. A malformed file makes Load throw XmlException.
            If File.Exists(StoreFilePath) Then
                doc.Load(StoreFilePath)
            Else
                doc.AppendChild(doc.CreateElement("StoredCredentials"))
            End If
            Return doc
        End Function

        Private Shared Sub SaveStore(ByVal doc As XmlDocument)
            Directory.CreateDirectory(Path.GetDirectoryName(StoreFilePath))
            doc.Save(StoreFilePath)
        End Sub

        Private Shared Function FindEntry(ByVal doc As XmlDocument, ByVal target As String, ByVal credentialType As StoredCredentialType) As XmlElement
            ' Only Credential elements directly under the root are considered, and the first match
            ' is returned.
            For Each node As XmlElement In doc.DocumentElement.SelectNodes("Credential")
                ' For example TargetName "server01" matches "SERVER01", but the type must equal
                ' the enum name exactly, e.g. "Generic".
                If String.Equals(node.GetAttribute("TargetName"), target, StringComparison.OrdinalIgnoreCase) AndAlso
                   node.GetAttribute("Type") = credentialType.ToString() Then Return node
            Next
            Return Nothing
        End Function

        Private Shared Function ToPlain(ByVal secret As SecureString) As String
            If secret Is Nothing Then Return String.Empty
            ' The BSTR is an unmanaged copy of the secret; the Finally frees it even when the
            ' conversion throws.
            Dim ptr As IntPtr = Marshal.SecureStringToBSTR(secret)
            Try
                Return Marshal.PtrToStringBSTR(ptr)
            Finally
                Marshal.FreeBSTR(ptr)
            End Try
        End Function
    End Class

    ''' <summary>The stored credentials whose target matches a filter ("*" for all, or a prefix ending in "*").</summary>
    Public Class StoredCredentialCache
        Implements IEnumerable(Of StoredCredential), IDisposable

        Private ReadOnly m_Credentials As New List(Of StoredCredential)

        Public Sub New(ByVal filter As String)
            ' Trailing stars are trimmed to get the prefix: "Srv*" gives "Srv", and "*" gives an
            ' empty prefix that every target starts with.
            Dim prefix As String = If(filter, "*").TrimEnd("*"c)
            For Each node As Xml.XmlElement In StoredCredential.LoadStore().DocumentElement.SelectNodes("Credential")
                Dim target As String = node.GetAttribute("TargetName")
                ' With a trailing star, any target starting with the prefix (ignoring case) is
                ' taken. Without one, the length test leaves only targets equal to the filter,
                ' e.g. "Srv" matches "srv" but not "srv01".
                If target.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) AndAlso (filter.EndsWith("*") OrElse target.Length = prefix.Length) Then
                    ' Type comes from its stored name; an unknown name throws ArgumentException
                    ' and aborts the whole constructor.
                    Dim credential As New StoredCredential(target, CType([Enum].Parse(GetType(StoredCredentialType), node.GetAttribute("Type")), StoredCredentialType))
                    credential.ReadFrom(node)
                    m_Credentials.Add(credential)
                End If
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of StoredCredential) Implements IEnumerable(Of StoredCredential).GetEnumerator
            Return m_Credentials.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each credential As StoredCredential In m_Credentials
                credential.Dispose()
            Next
            ' Each credential's SecureString is disposed first; the list is then emptied, so
            ' enumerating afterwards yields nothing.
            m_Credentials.Clear()
        End Sub
    End Class
End Namespace
