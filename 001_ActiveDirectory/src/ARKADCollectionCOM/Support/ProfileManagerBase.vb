' Stores and retrieves named credential profiles as generic stored credentials. Passwords are
' AES-encrypted by the Cryptographer before saving and decrypted after loading. An entry counts as
' a profile only when its description matches the profile description text, which AddProfile
' writes and IsProfileExists and GetProfiles check. GetNetworkCredential turns a profile into a
' NetworkCredential and falls back to the default credentials when the profile is absent or
' unreadable, and GetPasswordForProfile builds on it. Both directions share the encryption
' constants, so changing them leaves existing stored passwords undecryptable.
Imports Pelvera.Windows.Management
Imports Pelvera.Windows.Application
Imports Pelvera.Windows.Application.Text
Imports System.Collections.Generic
Imports System.Security
Imports System.Windows.Forms
Imports ActiveDirectory


Namespace ARKADCollectionCOM.Support
Public Class ProfileManagerBase


#Region " Variable Declaration"


    Private Const s_ClassName As String = "PROFILE MANAGER BASE" ''Holds the Class Name 

    Private Const s_Salt As String = "YOUR-PASSPHRASE"                  ''   The word to be used as Salt
    Private Const s_HashType As String = "YOUR-SALT"                    ''   Hash Type 

    ''' <summary>
    ''' These values, together with the salt and hash-type constants, must match between AesEncrypt
    ''' in AddProfile and AesDecrypt in GetNetworkCredential.
    ''' </summary>
    Private Const i_Iterations As Int32 = 1000
    Private Const s_initVector As String = "YOUR-16-CHAR-IV!"
    Private Const i_KeySize As Int32 = 256

#End Region '' End of Variable Declaration

#Region " Generic Routines"
    ''' <summary>
    ''' Marks the entries created by AddProfile. AddProfile and GetProfiles repeat this text as a
    ''' literal, so all three must change together.
    ''' </summary>
    Private Const ProfileDescription As String = "Pelvera Stored Profile"
    Public Shared Function GetNetworkCredential(ByRef profileName As String) As System.Net.ICredentials


        Dim vCred As System.Net.ICredentials
        Dim pass As String
        Dim objStoredCredentials As Pelvera.Windows.Management.StoredCredential = Nothing
        ' The default credentials are returned unless every step below succeeds. A missing
        ' profile, or any load or decryption failure, keeps them.
        vCred = System.Net.CredentialCache.DefaultCredentials
        If Not IsProfileExists(profileName) Then
        Else
            Try
                objStoredCredentials = New Pelvera.Windows.Management.StoredCredential(profileName, Pelvera.Windows.Management.StoredCredentialType.Generic)
                objStoredCredentials.Load()

                '' doing memory protection....
                Dim PointerToPassword As IntPtr = Runtime.InteropServices.Marshal.SecureStringToBSTR(objStoredCredentials.Password)
                Try
                    pass = Runtime.InteropServices.Marshal.PtrToStringBSTR(PointerToPassword)
                    pass = Cryptographer.AesDecrypt(pass, s_Salt, s_HashType, i_Iterations, s_initVector, i_KeySize)
                Finally
                    Runtime.InteropServices.Marshal.FreeBSTR(PointerToPassword)
                End Try

                Dim UserName As String = objStoredCredentials.UserName
                vCred = New System.Net.NetworkCredential(userName:=UserName, password:=pass)
            Catch ex As Exception

            Finally
                ' Disposing in Finally releases the stored credential on both success and failure.
                If objStoredCredentials IsNot Nothing Then
                    objStoredCredentials.Dispose()
                    objStoredCredentials = Nothing
                End If
            End Try
        End If
        Return vCred

    End Function
    ''' <summary>
    ''' Returns True only when a generic credential with this target name exists, loads, and carries
    ''' the profile description, compared case-insensitively. A load failure counts as not existing.
    ''' </summary>
    Public Shared Function IsProfileExists(ByRef profileName As String) As Boolean
        Dim ProfileExists As Boolean = False
        Dim objCredentials As StoredCredential = Nothing

        If (StoredCredential.Exists(profileName, StoredCredentialType.Generic)) Then
            Try
                objCredentials = New Pelvera.Windows.Management.StoredCredential(profileName, Pelvera.Windows.Management.StoredCredentialType.Generic)
                objCredentials.Load()
                ProfileExists = String.Equals(objCredentials.Description, ProfileDescription, StringComparison.InvariantCultureIgnoreCase)

            Catch ex As Exception

            Finally
                If objCredentials IsNot Nothing Then
                    objCredentials.Dispose()
                    objCredentials = Nothing
                End If
            End Try
        End If
        Return ProfileExists
    End Function

    ''' <summary>
    ''' The user name serves as both target name and stored user name, so adding the same name again
    ''' replaces the old entry. Because password is ByRef, the caller's variable ends up holding the
    ''' encrypted text. The result is True only after Save succeeds, and any exception gives False.
    ''' </summary>
    Public Shared Function AddProfile(ByRef userName As String, ByRef password As String) As Boolean

        Dim objStoredCredentials As StoredCredential = Nothing
        Dim pass As SecureString = Nothing

        AddProfile = False
        Try
            If (StoredCredential.Exists(userName, StoredCredentialType.Generic)) Then
                StoredCredential.Delete(userName, StoredCredentialType.Generic)
            End If

            ' If the entry still exists after the delete, nothing is saved and the result stays
            ' False.
            If (Not StoredCredential.Exists(userName, StoredCredentialType.Generic)) Then
                pass = New SecureString()
                password = Cryptographer.AesEncrypt(password, s_Salt, s_HashType, i_Iterations, s_initVector, i_KeySize)

                ' The encrypted string, not the plain password, is what gets copied into the saved
                ' SecureString.
                For Each c As Char In password
                    pass.AppendChar(c)
                Next c

                objStoredCredentials = New StoredCredential(userName, StoredCredentialType.Generic, userName, pass, StoredCredentialPersistence.Enterprise, "Pelvera Stored Profile")
                objStoredCredentials.Save()
                AddProfile = True
            End If
        Catch ex As Exception
            AddProfile = False
        Finally
            If objStoredCredentials IsNot Nothing Then
                objStoredCredentials.Dispose()
                objStoredCredentials = Nothing
            End If
            If pass IsNot Nothing Then
                pass.Dispose()
                pass = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Lists the target names of generic credentials that carry the profile description. And
    ''' evaluates both conditions for every entry. A failure during enumeration is logged, and the
    ''' names gathered so far are still returned.
    ''' </summary>
    Public Shared Function GetProfiles() As String()
        Dim profiles As New List(Of String)
        Try
            Using objCredentialCache As New StoredCredentialCache("*")
                For Each objStoredCredential As StoredCredential In objCredentialCache

                    If (objStoredCredential.Type = StoredCredentialType.Generic And _
                        String.Equals(objStoredCredential.Description, "Pelvera Stored Profile", StringComparison.InvariantCultureIgnoreCase)) Then
                        profiles.Add(objStoredCredential.TargetName)
                    End If
                Next objStoredCredential
            End Using
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(0, ex.Message, "ProfileManagerBase", "GetProfiles")
        End Try
        profiles.TrimExcess()
        Return profiles.ToArray()
    End Function
    ''' <summary>
    ''' Reads the password from GetNetworkCredential's result. When the profile is missing, the
    ''' value comes from the default credentials. A failed cast or read is logged and gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetPasswordForProfile(strUserName As String) As String
        Dim netCred As Net.NetworkCredential

        Dim ret As String = String.Empty
        Try
            Dim vCred As System.Net.ICredentials = GetNetworkCredential(strUserName)
            netCred = CType(vCred, Net.NetworkCredential)
            ret = netCred.Password
        Catch ex As Exception
            DirectoryHelpers.WriteToLog(Err.Number, Err.Description, s_ClassName, "GetPasswordForProfile")
        End Try
        Return ret
    End Function
#End Region


End Class
End Namespace
