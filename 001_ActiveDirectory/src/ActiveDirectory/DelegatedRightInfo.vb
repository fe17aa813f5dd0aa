Namespace ActiveDirectory
''' <summary>
''' The access delegated to one account: its cumulative access mask and the tasks that
''' InterpretDelegatedAccessMask reads from it.
''' </summary>
Friend Class DelegatedRightInfo
    Public Property AccountName As String
    Public Property AccountSID As String
    Public Property CumulativeAccessMaskValue As Integer
    Public Property DelegatedTasks As New List(Of String)
End Class
End Namespace
