' Stand-in for System.Management as the parts use it: ManagementObjectSearcher(scope, query).Get()
' and the ManagementObject("Property") indexer, over this machine's WMI stand-in (LocalWmi).
Namespace System.Management

    Public Class ManagementObjectSearcher
        Private ReadOnly mScope As String
        Private ReadOnly mQuery As String

        Public Sub New(scope As String, queryString As String)
            mScope = scope
            mQuery = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            ' A scope naming another host, such as \\server\root\cimv2, fails here as an invalid
            ' namespace, whereas System.Management would connect to that host.
            LocalWmi.Connect(".", mScope, Nothing)
            Dim items As New List(Of ManagementObject)
            For Each o As Object In LocalWmi.Query(mQuery)
                items.Add(New ManagementObject(o))
            Next
            Return New ManagementObjectCollection(items)
        End Function
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable

        Private ReadOnly mItems As List(Of ManagementObject)

        Friend Sub New(items As List(Of ManagementObject))
            mItems = items
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.GetEnumerator()
        End Function
    End Class

    Public Class ManagementObject
        Private ReadOnly mInstance As Object

        Friend Sub New(instance As Object)
            mInstance = instance
        End Sub

        ''' <summary>The property's value; Nothing where WMI holds null.</summary>
        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Dim value As Object = CallByName(mInstance, propertyName, CallType.Get)
                Return If(TypeOf value Is DBNull, Nothing, value)
            End Get
        End Property
    End Class

End Namespace
