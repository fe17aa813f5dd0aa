Imports System.DirectoryServices
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports ActiveDirectory

''' <summary>
''' The Resultant Set of Policy report of the domain: the group policy objects linked to its
''' containers (the gPLink of the domain and of its organizational units), one row a link.
''' </summary>
Public Class RSoPReport
    Inherits ADObjectInfoBase

    ''' <summary>The options of a link in gPLink: bit 0 disables it, bit 1 enforces it.</summary>
    Private Const LINK_DISABLED As Integer = 1
    Private Const LINK_ENFORCED As Integer = 2

    Public Sub New()
        MyBase.New("(gPLink=*)", DOMAIN_PARTITION, "",
                   "Group Policy Object", "gPLink", "GPO distinguished name", "gPLink", "Link enabled", "gPLink", "Enforced", "gPLink")
    End Sub

    ''' <summary>
    ''' One row for each link in the container's gPLink ("[LDAP://&lt;GPO DN&gt;;&lt;options&gt;]"
    ''' one after another), with the linked object's display name.
    ''' </summary>
    Protected Overrides Sub AddObjectRows(ByVal objRS As Object, ByVal objResult As SearchResult)
        Dim intOptions As Integer

        For Each objLink As Match In Regex.Matches(AttributeText(objResult, "gPLink"), "\[LDAP://([^;\]]+);(\d+)\]", RegexOptions.IgnoreCase)
            intOptions = CInt(objLink.Groups(2).Value)
            AddRow(objRS, objResult, "Group Policy Object", GetDisplayName(objLink.Groups(1).Value), "GPO distinguished name", objLink.Groups(1).Value,
                   "Link enabled", IIf((intOptions And LINK_DISABLED) = 0, "Yes", "No"), "Enforced", IIf((intOptions And LINK_ENFORCED) <> 0, "Yes", "No"))
        Next
    End Sub

    ''' <summary>
    ''' The display name of the group policy object strDN, or Nothing when the link names an object
    ''' that is gone.
    ''' </summary>
    Private Function GetDisplayName(ByVal strDN As String) As Object
        Dim objGPO As DirectoryEntry = Nothing

        Try
            If OpenDirectoryEntryObject("LDAP://" & HostName & "/" & strDN, ConnectAsUser, ConnectAsPassword, AuthenticationTypes.Secure, objGPO) Then
                Return objGPO.Properties("displayName").Value
            End If
        Catch ex As COMException
        Finally
            If objGPO IsNot Nothing Then objGPO.Dispose()
        End Try
        Return Nothing
    End Function
End Class
