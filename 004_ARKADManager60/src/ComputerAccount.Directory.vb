' Active Directory helpers for the ComputerAccount class: one builds an LDAP path to a server's
' default naming context, one binds to a directory object with the current or explicit
' credentials, and one gathers the distinct operating system names of computer objects. The two
' Boolean functions share an error pattern: they return False and fill varErrorInfo with a
' two-element array holding the error number and description.
Option Compare Text

Imports System.DirectoryServices


Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Windows.Forms


Imports ActiveDirectory
Imports MelteRio


Partial Public Class ComputerAccount

    ''' <summary>
    ''' Gets the default naming context from DirectoryNaming and prefixes it with the LDAP scheme
    ''' and server, so the result can be passed straight to ADsOpenObject or
    ''' GetAllOperatingSystemName.
    ''' </summary>
    Public Function GetDefaultNamingContext(ByVal strServerName As String, ByVal strUserName As String, ByVal strPassword As String, ByRef strDefaultNamingContext As String,
                                      ByRef varErrorInfo As Object) As Boolean
        On Error GoTo GetComputerDefaultNamingContextError

        Dim bSuccess As Boolean
        Dim strDefaultNC As String = ""

        ' Cleared first so the caller sees an empty string whenever the lookup fails.
        strDefaultNamingContext = String.Empty

        bSuccess = DirectoryNaming.GetNamingContextDistinguishedName(strServerName, strUserName, strPassword, "defaultNamingContext", strDefaultNC, varErrorInfo)

        If bSuccess = True Then
            strDefaultNamingContext = String.Concat("LDAP://", strServerName, "/", strDefaultNC)
            GetDefaultNamingContext = True
        End If

GetDefaultNamingContextExit:
        Exit Function

GetComputerDefaultNamingContextError:
        Dim lErrNumber As Integer
        Dim strErrDescription As String
        lErrNumber = Err.Number
        strErrDescription = Err.Description
        WriteToLog(lErrNumber, strErrDescription, "ComputerAccount", "GetDefaultNamingContext")

        GetDefaultNamingContext = False

        strDefaultNamingContext = String.Empty
        ' Makes a two-slot array, index 0 for the error number and 1 for the description.
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lErrNumber
        varErrorInfo(1) = strErrDescription
        Resume GetDefaultNamingContextExit
    End Function

    ''' <summary>
    ''' Returns True unless binding raises an error, in which case it returns False and fills
    ''' varErrorInfo.
    ''' </summary>
    Public Function ADsOpenObject(ByVal strADsPath As String, ByVal strUserName As String, ByVal strPassword As String, ByRef objBindedObjectReference As Object,
                               ByRef varErrorInfo As Object) As Boolean
        On Error GoTo ADsOpenObjectError

        ADsOpenObject = True

        Dim objADsOpenObject As Object
        Dim mstrCurrentUserName As String

        If (String.IsNullOrEmpty(strUserName)) Then
            mstrCurrentUserName = String.Concat(Environ("USERDOMAIN"), "\", Environ("USERNAME"))
            ' With no user name, binding uses the credentials of the running process.
            objBindedObjectReference = GetObject(strADsPath)
        Else
            objADsOpenObject = GetObject("LDAP:")
            mstrCurrentUserName = strUserName
            ' OpenDSObject flag 1 is the ADSI secure-authentication option, so the supplied user
            ' name and password are used.
            objBindedObjectReference = objADsOpenObject.OpenDSObject(strADsPath, strUserName, strPassword, 1)
        End If


ADsOpenObjectExit:
        ' Reached on success by falling through the label and on failure through Resume.
        objADsOpenObject = Nothing
        Exit Function

ADsOpenObjectError:
        Dim lErrNumber As Integer
        Dim strErrDescription As String
        lErrNumber = Err.Number
        strErrDescription = Err.Description
        ADsOpenObject = False
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lErrNumber
        varErrorInfo(1) = strErrDescription
        Resume ADsOpenObjectExit
    End Function

    Public Function GetAllOperatingSystemName(strDCADsPath As String, mstrUserName As String, mstrPassword As String) As List(Of String)
        ' A failing statement is skipped rather than raised, so the caller gets whatever was
        ' collected, possibly an empty list.
        On Error Resume Next
        Dim arrFilter() As String = New String(0) {"(objectclass=computer);Computers"}
        Dim strFilter As String
        Dim colOsName As New List(Of String)
        Dim colDistoOs As New List(Of String)
        Dim objDESearchRoot As DirectoryEntry
        If Not (String.IsNullOrEmpty(mstrUserName)) Then
            objDESearchRoot = New DirectoryEntry(strDCADsPath, mstrUserName, mstrPassword)
        Else
            objDESearchRoot = New DirectoryEntry(strDCADsPath)
        End If

        Dim objDESearcher As New DirectorySearcher(objDESearchRoot)
        objDESearcher.PropertiesToLoad.AddRange(New String() {"operatingSystem"})
        ' A nonzero page size makes the search paged, so results past the server's size limit are
        ' still returned.
        objDESearcher.PageSize = 1000
        Dim objSRColl As SearchResultCollection
        Dim objSearchResult As SearchResult
        For Each strFilter In arrFilter
            ' Messages are pumped only when mouse or keyboard input is waiting, which keeps the
            ' form responsive during long searches.
            If GetInputState() <> InputState.iisNoInput Then
                Application.DoEvents        'Prevent lockup
            End If
            ' Drops the label after the semicolon: "(objectclass=computer);Computers" becomes
            ' "(objectclass=computer)".
            strFilter = strFilter.Remove(strFilter.IndexOf(";"))
            objDESearcher.Filter = strFilter
            objSRColl = objDESearcher.FindAll
            For Each objSearchResult In objSRColl
                ' A computer without an operatingSystem value raises here, and Resume Next skips
                ' it.
                colOsName.Add(objSearchResult.Properties("operatingsystem")(0).ToString)
            Next
            colDistoOs = colOsName.Distinct().ToList()
            objSRColl.Dispose()
        Next
        objDESearcher.Dispose()
        objDESearchRoot.Dispose()
        Return colDistoOs
    End Function

    ''' <summary>
    ''' What user32 GetInputState returns: 0 when no mouse or keyboard input is waiting.
    ''' </summary>
    Private Enum InputState
        iisNoInput = 0
    End Enum

End Class
