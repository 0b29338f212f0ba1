' Stand-in for the maker's assembly TORTERIO.Crypto: password-based AES encryption of short texts (AESCrypto).
Imports System.Security.Cryptography
Imports System.Text

Namespace TORTERIO.Crypto

    Public NotInheritable Class AESCrypto
        Private Sub New()
        End Sub

        ''' <summary>AES-256-CBC with key from PBKDF2(password, SHA-256 of salt); Base64 of a random IV followed by the cipher text. Nothing gives Nothing.</summary>
        Public Shared Function EncryptByPassword(ByVal text As String, ByVal password As String, ByVal salt As String) As String
            If text Is Nothing Then Return Nothing
            Using alg As Aes = CreateAes(password, salt)
                alg.GenerateIV()
                Dim data As Byte() = Encoding.UTF8.GetBytes(text)
                Using enc As ICryptoTransform = alg.CreateEncryptor()
                    Dim cipher As Byte() = enc.TransformFinalBlock(data, 0, data.Length)
                    Dim all(alg.IV.Length + cipher.Length - 1) As Byte
                    alg.IV.CopyTo(all, 0)
                    cipher.CopyTo(all, alg.IV.Length)
                    Return Convert.ToBase64String(all)
                End Using
            End Using
        End Function

        ''' <summary>The text EncryptByPassword encrypted with the same password and salt; Nothing for text it cannot decrypt.</summary>
        Public Shared Function DecryptByPassword(ByVal text As String, ByVal password As String, ByVal salt As String) As String
            Try
                Dim all As Byte() = Convert.FromBase64String(text)
                Using alg As Aes = CreateAes(password, salt)
                    Dim iv(alg.BlockSize \ 8 - 1) As Byte
                    If all.Length <= iv.Length Then Return Nothing
                    Array.Copy(all, iv, iv.Length)
                    alg.IV = iv
                    Using dec As ICryptoTransform = alg.CreateDecryptor()
                        Return Encoding.UTF8.GetString(dec.TransformFinalBlock(all, iv.Length, all.Length - iv.Length))
                    End Using
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Shared Function CreateAes(ByVal password As String, ByVal salt As String) As Aes
            ' Rfc2898DeriveBytes needs at least 8 salt bytes: the SHA-256 hash of the salt gives 32 for any salt.
            Dim saltBytes As Byte()
            Using sha As SHA256 = SHA256.Create()
                saltBytes = sha.ComputeHash(Encoding.UTF8.GetBytes(If(salt, "")))
            End Using
            Dim alg As Aes = Aes.Create()
            alg.Mode = CipherMode.CBC
            alg.Padding = PaddingMode.PKCS7
            Using kdf As New Rfc2898DeriveBytes(If(password, ""), saltBytes, 1000)
                alg.Key = kdf.GetBytes(32)
            End Using
            Return alg
        End Function
    End Class

End Namespace
