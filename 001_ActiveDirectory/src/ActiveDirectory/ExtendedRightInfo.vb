Namespace ActiveDirectory
''' <summary>
''' The rights one trustee holds in an ACL, as IsCreateOrDeleteRightPresentInACL counts them.
''' </summary>
Friend Class ExtendedRightInfo
    Public Property UserName As String
    Public Property ExtendedRightPresent As Boolean
    Public Property ReadRightPresent As Boolean
    Public Property WriteRightPresent As Boolean
    Public Property CreateRightCount As Integer
    Public Property DeleteRightCount As Integer
    Public Property ExtendedRightCount As Integer
End Class
End Namespace
