' Stand-in for System.Management.Automation.PSObject (Windows PowerShell): an object whose
' named properties are read through Properties("Name").Value, or a wrapped .NET object
' (BaseObject), as remoting hands back a collection.
Namespace System.Management.Automation

    Public Class PSPropertyInfo
        Public ReadOnly Property Name As String
        Public Property Value As Object

        Public Sub New(ByVal propertyName As String, ByVal propertyValue As Object)
            Name = propertyName
            Value = propertyValue
        End Sub
    End Class

    Public Class PSMemberInfoCollection
        Implements IEnumerable(Of PSPropertyInfo)

        Private ReadOnly m_Items As New List(Of PSPropertyInfo)

        Default Public ReadOnly Property Item(ByVal name As String) As PSPropertyInfo
            Get
                Return m_Items.Find(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Sub Add(ByVal member As PSPropertyInfo)
            ' A second property of the same name is added too, and the indexer finds the first;
            ' PowerShell's Add throws ExtendedTypeSystemException for a duplicate.
            m_Items.Add(member)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of PSPropertyInfo) Implements IEnumerable(Of PSPropertyInfo).GetEnumerator
            Return m_Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Items.GetEnumerator()
        End Function
    End Class

    Public Class PSObject
        Public ReadOnly Property Properties As New PSMemberInfoCollection()
        Public ReadOnly Property BaseObject As Object

        Public Sub New()
        End Sub

        Public Sub New(ByVal obj As Object)
            BaseObject = obj
        End Sub
    End Class
End Namespace
