Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Pelvera.Windows.Application.Text
    ''' <summary>
    ''' AES (CBC, PKCS7) over a key derived from a pass phrase and salt with PBKDF2; the cipher
    ''' text travels as Base64.
    ''' </summary>
    Public NotInheritable Class Cryptographer

        ''' <summary>
        ''' Only shared members exist, so the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Encodes the text as UTF-8 and encrypts it in a single TransformFinalBlock call.
        ''' AesDecrypt restores it only when given the same pass phrase, salt, iteration count, IV
        ''' and key size.
        ''' </summary>
        Public Shared Function AesEncrypt(ByVal plainText As String, ByVal passPhrase As String, ByVal saltValue As String,
                                          ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String
            Using aes As Aes = CreateAes(passPhrase, saltValue, passwordIterations, initVector, keySize)
                Using encryptor As ICryptoTransform = aes.CreateEncryptor()
                    Dim plainBytes As Byte() = Encoding.UTF8.GetBytes(plainText)
                    Return Convert.ToBase64String(encryptor.TransformFinalBlock(plainBytes, 0, plainBytes.Length))
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Malformed Base64 throws FormatException. A wrong key or IV usually fails the PKCS7
        ''' padding check with a CryptographicException rather than returning text.
        ''' </summary>
        Public Shared Function AesDecrypt(ByVal cipherText As String, ByVal passPhrase As String, ByVal saltValue As String,
                                          ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String
            Using aes As Aes = CreateAes(passPhrase, saltValue, passwordIterations, initVector, keySize)
                Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                    Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length))
                End Using
            End Using
        End Function

        Private Shared Function CreateAes(ByVal passPhrase As String, ByVal saltValue As String, ByVal passwordIterations As Integer,
                                          ByVal initVector As String, ByVal keySize As Integer) As Aes
            ' The caller owns the returned Aes; both public methods dispose it through Using.
            Dim aes As Aes = Aes.Create()
            Using keyBytes As New Rfc2898DeriveBytes(passPhrase, Encoding.UTF8.GetBytes(saltValue), passwordIterations)
                ' KeySize must be a size AES accepts (128, 192 or 256) and is set before Key. The
                ' derived key is keySize \ 8 bytes, e.g. 256 gives 32.
                aes.KeySize = keySize
                aes.Key = keyBytes.GetBytes(keySize \ 8)
            End Using
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            ' The IV must come to 16 ASCII bytes, the AES block size; any other length throws when
            ' assigned.
            aes.IV = Encoding.ASCII.GetBytes(initVector)
            Return aes
        End Function
    End Class
End Namespace
