' Reads naming contexts from a server's RootDSE, bound with the given credentials through
' ADsOpenObject. GetDefaultNamingContext asks GetNamingContextDistinguishedName for
' "defaultNamingContext" and makes an LDAP path from it. A raised error is logged and returned in
' varErrorInfo.
Namespace ActiveDirectory
''' <summary>
''' Naming contexts read from a directory server's RootDSE.
''' </summary>
Friend Module DirectoryNaming

    Private Const MssgClassName As String = "ARKADDataCOM-DirectoryNaming"

    Public Function GetNamingContextDistinguishedName(ByVal strServerName As String, ByVal strUserName As String, ByVal strPassword As String, ByVal strNamingContextName As String, ByRef strNamingContextDistinguishedName As Object, ByRef varErrorInfo As Object) As Boolean
        On Error GoTo L1
        Dim IADs As Object = Nothing
        Dim strLDAPPath As String
        GetNamingContextDistinguishedName = False

        strNamingContextDistinguishedName = Nothing
        strLDAPPath = "LDAP://" & strServerName & "/RootDSE"

        ' If the bind fails without raising an error, the result is False, the output stays
        ' Nothing, and varErrorInfo is whatever ADsOpenObject left.
        If ADsOpenObject(strLDAPPath, strUserName, strPassword, IADs, varErrorInfo) Then
            strNamingContextDistinguishedName = IADs.Get(strNamingContextName)
            GetNamingContextDistinguishedName = True
        End If
L0:
        Exit Function

L1:
        ' Err is copied first, because the calls below can change it.
        Dim nErrorNum As Integer = Err.Number
        Dim strErrorDesc As String = Err.Description
        WriteToLog(nErrorNum, strErrorDesc, MssgClassName, "GetNamingContextDistinguishedName")
        GetNamingContextDistinguishedName = False
        strNamingContextDistinguishedName = Nothing
        ' Callers read this two-element array as varErrorInfo(0) for the number and
        ' varErrorInfo(1) for the description.
        varErrorInfo = New Object(1) {}
        varErrorInfo(0) = nErrorNum
        varErrorInfo(1) = strErrorDesc
        ' Resume clears the error state and leaves through Exit Function.
        Resume L0
    End Function

    ''' <summary>
    ''' The LDAP path of the server's default naming context, "LDAP://server/DC=...". On failure
    ''' the path is empty and varErrorInfo holds the error number and description.
    ''' </summary>
    Public Function GetDefaultNamingContext(ByVal strServerName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strDefaultNamingContext As String, ByRef varErrorInfo As Object) As Boolean
        Dim strDefaultNC As Object = Nothing
        strDefaultNamingContext = String.Empty
        If Not GetNamingContextDistinguishedName(strServerName, strUserName, strPassword, "defaultNamingContext", strDefaultNC, varErrorInfo) Then Return False
        strDefaultNamingContext = "LDAP://" & strServerName & "/" & strDefaultNC
        Return True
    End Function
End Module
End Namespace
